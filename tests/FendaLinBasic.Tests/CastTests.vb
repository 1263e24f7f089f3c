''' <summary>
''' Checks BoxCast with castops 0, 1 and 2, nullable wrapping, a host object seen as a .NET
''' interface, failed calls reporting through ex, exceptions made for the host, and dynamic records
''' made from names and boxes. Each test builds its values through the shared factory and checks the
''' raw result.
''' </summary>
Public Class CastTests : Inherits BridgeTest

    <Fact>
    Public Sub EachCastop()
        ' Castop 0 converts "42" to 42, while castop 1 to Integer throws for the same string and
        ' castop 1 to Object passes the string through.
        Assert.Equal(42, CInt(Resolve("Integer").BoxCast(Box("42"), 0).GetValueRaw()))
        Assert.Equal("s", CStr(Resolve("Object").BoxCast(Box("s"), 1).GetValueRaw()))
        Assert.Throws(Of InvalidCastException)(Function() Resolve("Integer").BoxCast(Box("42"), 1))
        ' Castop 2 gives Nothing for a value of the wrong type instead of throwing.
        Assert.True(Resolve("System.Text.StringBuilder").BoxCast(Box("s"), 2).IsNothing())
        Assert.Equal({1, 2}, DirectCast(Resolve("Object").CreateArrayType(1).BoxCast(Factory.CreateDynamic("", {Box(1), Box(2)}), 1).GetValueRaw(), Object()).Cast(Of Integer)())
        Dim nullable = Resolve("System.Nullable(Of Integer)")
        Dim value = Box(5S)
        ' WrapAsNullable changes the box in place: the Short 5 becomes the Integer 5, and a
        ' Nothing box stays Nothing.
        nullable.WrapAsNullable(value)
        Assert.IsType(Of Integer)(value.GetValueRaw())
        Dim nothingvalue = Box(Nothing)
        nullable.WrapAsNullable(nothingvalue)
        Assert.True(nothingvalue.IsNothing())
    End Sub

    <Fact>
    Public Sub HostObjectSeenAsAnInterface()
        Dim comparabletype = Resolve("System.IComparable")
        ' Host pointer 2 is wrapped as IComparable, so CompareTo(3) goes to TestHost.Invoke, which
        ' doubles 3 to 6 and logs 2:CompareTo:3.
        Dim comparable = Factory.ModuleCast(New IntPtr(2), comparabletype)
        Assert.Equal(6, CInt(Invoke(comparabletype, comparable, "CompareTo", 1, Box(3)).GetValue()))
        Assert.Equal({"2:CompareTo:3"}, Host.Calls)
    End Sub

    <Fact>
    Public Sub FailedCallFillsEx()
        Dim args = {Box("x")}
        Dim byrefs As Integer
        Dim nullableresult As Boolean
        Dim ex As INetBox = Nothing
        ' The call to Integer.Parse("x") fails, and its exception is stored in ex instead of being
        ' thrown.
        Bind(Resolve("Integer"), "Parse", 1 Or 32S, args).InvokeMember(Nothing, 1 Or 32S, args, byrefs, nullableresult, ex)
        Assert.True(ex.IsError())
        Assert.Equal("The input string 'x' was not in a correct format.", ex.GetExceptionDesc())
        Assert.Throws(Of FormatException)(Sub() ex.ThrowException())
    End Sub

    <Fact>
    Public Sub ExceptionsForTheHost()
        ' The help file and context 7 are joined into the HelpLink help.chm#7.
        Dim com = DirectCast(Factory.CreateCOMException(&H80004005, "src", "msg", "help.chm", 7).GetValueRaw(), Runtime.InteropServices.COMException)
        Assert.Equal(&H80004005, com.ErrorCode)
        Assert.Equal("src", com.Source)
        Assert.Equal("msg", com.Message)
        Assert.Equal("help.chm#7", com.HelpLink)
        Assert.IsType(Of NotImplementedException)(Factory.GetException(&H80004001, IntPtr.Zero).GetValueRaw())
    End Sub

    <Fact>
    Public Sub NamedAndIndexedDynamicAccess()
        ' Names arrive as one CRLF-separated string that pairs with the boxes by position;
        ' GetDynamicNames returns them without the trailing CRLF.
        Dim record = Factory.CreateDynamic("A" & vbCrLf & "B" & vbCrLf, {Box(1), Box("x")})
        Assert.True(record.IsDynamic())
        Assert.Equal("A" & vbCrLf & "B", record.GetDynamicNames())
        Assert.Equal("x", CStr(record.GetDynamicField("B").GetValue()))
        ' A field set to an Object array reads back as a nested dynamic list of length 2.
        record.SetDynamicField("B", Box(New Object() {7, 8}))
        Dim nested = record.GetDynamicField("B")
        Assert.Equal(2, nested.GetDynamicLength())
        Assert.Equal(8, CInt(nested.GetDynamicIndexed(1).GetValue()))
        Dim list = Factory.CreateDynamic("", {Box(1), Box(2), Box(3)})
        Assert.Equal({1, 2, 3}, DirectCast(list.AsArray().GetValueRaw(), Object()).Cast(Of Integer)())
        ' A dynamic made without names holds a raw Object array.
        Assert.IsType(Of Object())(CTypeDynamic(list.GetValueRaw(), GetType(IList)))
        Assert.Equal(2, Box(New Object() {1, 2}).GetDynamic().GetDynamicLength())
    End Sub

End Class
