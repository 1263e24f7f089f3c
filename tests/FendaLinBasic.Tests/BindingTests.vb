''' <summary>
''' Tests that drive the bridge's binding through the shared test base: types come from Resolve or
''' Sample, members are bound with Bind or Validate, and are run with Invoke or InvokeMember on
''' boxed values. BindingTests covers overload choice, Optional and ParamArray arguments, ByRef
''' copy-back, writes into boxed structures, extension and default members, host-typed generic
''' arguments and late binding. SandboxTests builds the base with a list of blocked names and checks
''' that tokens, calls, New and whole types under them are refused with fixed messages.
''' </summary>
Public Class BindingTests : Inherits BridgeTest

    ''' <summary>
    ''' Each raw argument is boxed and Nothing is passed as the target, and GetValueRaw unwraps the
    ''' result so callers compare plain values.
    ''' </summary>
    Private Function InvokeShared(type As INetType, name As String, ParamArray args() As Object) As Object
        Return Invoke(type, Nothing, name, 1 Or 32S, args.Select(Function(a) Box(a)).ToArray()).GetValueRaw()
    End Function

    <Fact>
    Public Sub EarlyBindingBuildsAndCallsAStringBuilder()
        Dim sbtype = Resolve("StringBuilder", "System.Text")
        ' An empty name with flags 3 is the form that the sandbox test reports as New, so this
        ' builds a StringBuilder from "Hello".
        Dim sb = Invoke(sbtype, Nothing, "", 3, Box("Hello"))
        ' The lowercase "append" binds to "Append", so member lookup ignores case.
        Dim append = Bind(sbtype, "append", 1, Box(", world"))
        Assert.Equal("Append", append.Name())
        Assert.True(append.IsMethod())
        Assert.Equal("System.String", append.ParamterNetType(0).Name())
        Dim dimensions As Short
        Dim vt As Integer
        Assert.Equal("System.Text.StringBuilder", append.ResultNetType(False, dimensions, vt).Name())
        Invoke(sbtype, sb, "Append", 1, Box(", world"))
        Assert.Equal("Hello, world", CStr(Invoke(sbtype, sb, "ToString", 1).GetValue()))
    End Sub

    <Fact>
    Public Sub OverloadChoiceAndArgumentsThatFitNothing()
        ' Max(3, 7.5) returns 7.5, so the Integer and Double pair resolves to an overload that
        ' keeps the fraction.
        Assert.Equal(7.5, CDbl(InvokeShared(Resolve("System.Math"), "Max", 3, 7.5)))
        Dim latebound As Boolean
        ' For the codes {8, 8} no Max overload fits, so Validate returns Nothing and latebound
        ' stays False instead of deferring to run time.
        Assert.Null(Resolve("System.Math").Validate(Context, "Max", 1 Or 32S, Nothing, {8, 8}, Nothing, latebound))
        Assert.False(latebound)
    End Sub

    <Fact>
    Public Sub OptionalAndParamArrayArguments()
        ' Three values after the format string have to be gathered into a ParamArray.
        Assert.Equal("1-2-3", CStr(InvokeShared(Resolve("String"), "Format", "{0}-{1}-{2}", 1, 2, 3)))
        ' Greet is called with and without its second argument, so its default and an explicit
        ' "Bye" are both checked.
        Assert.Equal("Hi Ann", CStr(InvokeShared(Sample("SampleApi"), "Greet", "Ann")))
        Assert.Equal("Bye Ann", CStr(InvokeShared(Sample("SampleApi"), "Greet", "Ann", "Bye")))
    End Sub

    <Fact>
    Public Sub ByRefArgumentsAreCopiedBack()
        Dim args() As INetBox = {Box("42"), Box(0)}
        Dim byrefs As Integer
        Dim nullableresult As Boolean
        Dim ex As INetBox = Nothing
        ' TryParse("42", 0) reports 2 ByRef slots and writes 42 back into args(1), so outputs land
        ' in the caller's own boxes.
        Dim result = Bind(Resolve("Integer"), "TryParse", 1 Or 32S, args).InvokeMember(Nothing, 1 Or 32S, args, byrefs, nullableresult, ex)
        Assert.True(CBool(result.GetValue()))
        Assert.Equal(2, byrefs)
        Assert.Equal(42, CInt(args(1).GetValue()))
        Dim sorted = Box(New SortedDictionary(Of String, Integer) From {{"a", 7}})
        args = {Box("a"), Box(0)}
        ' The two-argument Remove copies the removed value 7 out through its ByRef parameter.
        Bind(Resolve("SortedDictionary(Of String, Integer)", "System.Collections.Generic"), "Remove", 1, args).InvokeMember(sorted, 1, args, byrefs, nullableresult, ex)
        Assert.Equal(7, CInt(args(1).GetValue()))
    End Sub

    <Fact>
    Public Sub SetsOnAStructureAreWrittenBackIntoItsBox()
        Dim pointtype = Sample("SamplePoint")
        Dim point = Box(New SamplePoint())
        ' Each set goes to the structure inside the box, and the GetValueRaw checks below show
        ' that the box now holds the changed copy.
        Invoke(pointtype, point, "X", 2, Box(5))
        Invoke(pointtype, point, "Y", 2, Box(6))
        Assert.Equal(5, DirectCast(point.GetValueRaw(), SamplePoint).X)
        Assert.Equal(6, DirectCast(point.GetValueRaw(), SamplePoint).Y)
        Dim pair = Box(New KeyValuePair(Of String, ArraySegment(Of Integer))("k", New ArraySegment(Of Integer)({4, 5})))
        ' Value(1) indexes ArraySegment {4, 5} and gives 5, and the box still holds the
        ' KeyValuePair afterwards.
        Assert.Equal(5, CInt(Invoke(pair.GetNetType(), pair, "Value", 1, Box(1)).GetValue()))
        Assert.IsType(Of KeyValuePair(Of String, ArraySegment(Of Integer)))(pair.GetValueRaw())
    End Sub

    <Fact>
    Public Sub SetOfAReadOnlyPropertyFails()
        Dim dimensions As Short
        Dim vt As Integer
        ' Count has no setter, so asking for the set form's result type throws.
        Assert.Throws(Of Exception)(Sub() Bind(Resolve("System.Collections.Generic.List(Of Integer)"), "Count", 2).ResultNetType(True, dimensions, vt))
    End Sub

    <Fact>
    Public Sub ExtensionAndDefaultMembers()
        Dim listtype = Resolve("List(Of Integer)", "System.Collections.Generic", "System.Linq")
        Dim list = Box(New List(Of Integer) From {1, 2, 3})
        ' Sum comes only from the System.Linq import, as an extension on List: 1 + 2 + 3 = 6.
        Assert.Equal(6, CInt(Invoke(listtype, list, "Sum", 1).GetValue()))
        Dim dict = Box(New Dictionary(Of String, Integer) From {{"a", 7}})
        ' The empty name with flags 1 reaches the dictionary's default member, so key "a" reads 7.
        Assert.Equal(7, CInt(Invoke(Resolve("Dictionary(Of String, Integer)"), dict, "", 1, Box("a")).GetValue()))
        Dim sbtype = Resolve("System.Text.StringBuilder")
        Assert.Equal("ToString", Bind(sbtype, "ToString", 1, Box(0)).Name())
        ' "H" is the first character of "Hi", so the 0 indexes the string that ToString returns.
        Assert.Equal("H", CStr(Invoke(sbtype, Box(New Text.StringBuilder("Hi")), "ToString", 1, Box(0)).GetValue()))
        ' Dictionary has no constructor that takes a String, so binding New gives Nothing.
        Assert.Null(Bind(Resolve("Dictionary(Of String, Integer)"), "", 3, Box("a")))
    End Sub

    <Fact>
    Public Sub HostTypedGenericArgumentComesBackAsItsVT()
        Dim latebound As Boolean
        Dim dimensions As Short
        Dim vt As Integer
        Dim objectcreate = Resolve("System.Tuple").Validate(Context, "Create", 1 Or 32S, Nothing, {9}, Nothing, latebound)
        ' The code 9 makes the generic argument Object.
        Assert.Equal("System.Tuple(Of System.Object)", objectcreate.ResultNetType(False, dimensions, vt).Name())
        Dim create = Resolve("System.Tuple").Validate(Context, "Create", 1 Or 32S, Nothing, {40}, Nothing, latebound)
        Dim tupletype = create.ResultNetType(False, dimensions, vt)
        Dim item1 = tupletype.Validate(Context, "Item1", 1, Nothing, Nothing, Nothing, latebound)
        Assert.Null(item1.ResultNetType(False, dimensions, vt))
        ' With code 40, Item1 has no .NET result type and vt carries the 40 back instead.
        Assert.Equal(40, vt)
        Dim args = {Box("host object")}
        Dim byrefs As Integer
        Dim nullableresult As Boolean
        Dim ex As INetBox = Nothing
        Dim tuple = create.InvokeMember(Nothing, 1 Or 32S, args, byrefs, nullableresult, ex)
        Assert.Equal("host object", CStr(item1.InvokeMember(tuple, 1, Nothing, byrefs, nullableresult, ex).GetValue()))
    End Sub

    <Fact>
    Public Sub LateBindingUsesTheRunTimeTypes()
        Dim objecttype = Resolve("Object")
        Dim latebound As Boolean
        ' On Object, Append cannot bind early, so Validate returns Nothing and sets latebound to
        ' defer to the run-time type.
        Assert.Null(objecttype.Validate(Context, "Append", 1, Nothing, {8}, Nothing, latebound))
        Assert.True(latebound)
        Dim sb = Box(New Text.StringBuilder("a"))
        Dim args = {Box("b")}
        Dim hint As Integer
        Dim ex As INetBox = Nothing
        ' At run time the call goes to StringBuilder, and the lowercase name still finds Append.
        objecttype.InvokeMember(sb, Context, "append", 1, args, Nothing, hint, ex)
        Assert.Equal("ab", CStr(objecttype.InvokeMember(sb, Context, "ToString", 1, Nothing, Nothing, hint, ex).GetValue()))
        Assert.Equal(8, hint)
        Assert.Null(ex)
        objecttype.InvokeMember(sb, Context, "Capacity", 2, {Box(100)}, Nothing, hint, ex)
        Assert.Equal(100, DirectCast(sb.GetValueRaw(), Text.StringBuilder).Capacity)
        Assert.Null(ex)
        ' The trailing Nothing takes the place of InStr's optional compare argument, and "b" is
        ' found at position 2.
        Dim instr = Resolve("Microsoft.VisualBasic.Strings").InvokeMember(Nothing, Context, "InStr", 1 Or 32S, {Box(1), Box("abc"), Box("b"), Nothing}, Nothing, hint, ex)
        Assert.Equal(2, CInt(instr.GetValue()))
        ' An unknown member is returned through ex as a MissingMemberException, not thrown.
        objecttype.InvokeMember(sb, Context, "NoSuchMember", 1, Nothing, Nothing, hint, ex)
        Assert.IsType(Of MissingMemberException)(ex.GetValueRaw())
    End Sub

End Class

Public Class SandboxTests : Inherits BridgeTest

    Public Sub New()
        ' Blocked names are separated by vbCrLf, one prefix per line.
        MyBase.New("System.IO" & vbCrLf & "System.Diagnostics.Process" & vbCrLf & "System.Collections.Generic.List" & vbCrLf & "System.Collections.ObjectModel.Collection")
    End Sub

    <Fact>
    Public Sub BlockedNamesStopTokensCallsNewAndResults()
        Assert.False(Factory.IsTokenAllowed("System.IO.File"))
        Assert.False(Factory.IsTokenAllowed("system.io"))
        ' Matching ignores case and works on whole dotted segments: "system.io" is blocked but
        ' "System.IOX" is allowed, and Stopwatch passes although Process is blocked.
        Assert.True(Factory.IsTokenAllowed("System.IOX"))
        Assert.True(Factory.IsTokenAllowed("System.Diagnostics.Stopwatch"))
        Dim ex = Assert.Throws(Of Exception)(Function() Bind(Resolve("System.IO.File"), "Exists", 1 Or 32S, Box("x")))
        Assert.Equal("Call not allowed.", ex.Message)
        ex = Assert.Throws(Of Exception)(Function() Bind(Resolve("System.IO.DirectoryInfo"), "", 3, Box(".")))
        Assert.Equal("New not allowed.", ex.Message)
        ex = Assert.Throws(Of Exception)(Function() Bind(Resolve("System.Collections.Generic.List(Of Integer)"), "", 3))
        Assert.Equal("New not allowed.", ex.Message)
        ' ObservableCollection derives from the blocked Collection, so a call on it is refused.
        ex = Assert.Throws(Of Exception)(Function() Bind(Resolve("System.Collections.ObjectModel.ObservableCollection(Of Integer)"), "Add", 1, Box(1)))
        Assert.Equal("Call not allowed.", ex.Message)
        ' The refusal names the whole SampleApi type rather than the call.
        ex = Assert.Throws(Of Exception)(Function() Invoke(Sample("SampleApi"), Nothing, "MakeDirectory", 1 Or 32S))
        Assert.Equal("Type FendaLin.Basic.Tests.SampleApi is not allowed.", ex.Message)
    End Sub

End Class
