''' <summary>
''' The host's part in the tests: records what reaches it. Procedure 2 doubles its argument.
''' </summary>
Public Class TestHost : Implements ICOMCallback

    ''' <summary>
    ''' BridgeTest fills this in after creating the factory; Invoke needs it to build its result
    ''' box.
    ''' </summary>
    Public Factory As INetFactory
    ''' <summary>
    ''' One entry per call in the form target:name:args, with the args joined by commas; tests
    ''' compare against these strings.
    ''' </summary>
    Public ReadOnly Calls As New List(Of String)
    ''' <summary>
    ''' Collects DebugPrint text; DebugPrintLine adds "|" instead of a newline, so two printed lines
    ''' read as hi 42|1.
    ''' </summary>
    Public ReadOnly Output As New Text.StringBuilder()

    Public Sub DebugClear() Implements ICOMCallback.DebugClear
        Output.Clear()
    End Sub

    Public Sub DebugPrint(Text As String) Implements ICOMCallback.DebugPrint
        Output.Append(Text)
    End Sub

    Public Sub DebugPrintLine() Implements ICOMCallback.DebugPrintLine
        Output.Append("|")
    End Sub

    Public Function Invoke(Target As IntPtr, Name As String, Args() As INetBox) As INetBox Implements ICOMCallback.Invoke
        ' Every call is logged before the target check, including those that get Nothing back; a
        ' Nothing Args array is logged as an empty list.
        Calls.Add($"{Target}:{Name}:{String.Join(",", If(Args, {}).Select(Function(a) a.ToString()))}")
        ' Only target 2 answers, by doubling its first argument: 3 gives 6.
        If Target <> New IntPtr(2) Then Return Nothing
        Dim result = Factory.CreateBox()
        result.SetValue(CInt(Args(0).GetValue()) * 2)
        Return result
    End Function

End Class

''' <summary>
''' A factory made through NetUtil for a TestHost, and a context with the system assemblies.
''' </summary>
Public MustInherit Class BridgeTest

    ''' <summary>
    ''' The field initializer creates the host before the constructor hands it to CreateFactory.
    ''' </summary>
    Protected ReadOnly Host As New TestHost()
    Protected ReadOnly Factory As INetFactory
    Protected ReadOnly Context As INetContext

    Protected Sub New(Optional initdata As Object = Nothing)
        ' The factory needs the host, and the host then needs the factory back, so these two steps
        ' must stay in this order.
        Factory = New NetUtil().CreateFactory(Host, initdata)
        Host.Factory = Factory
        Context = Factory.CreateNetContext("test")
        ' AddSystemAssemblies belongs to the concrete NetContext and not to INetContext, hence the
        ' cast.
        DirectCast(Context, NetContext).AddSystemAssemblies(False)
    End Sub

    Protected Function Box(value As Object) As INetBox
        Dim result = Factory.CreateBox()
        result.SetValue(value)
        Return result
    End Function

    ''' <summary>
    ''' Imports go into the shared context and stay there, so later lookups in the same test see
    ''' them too; the match count is ignored.
    ''' </summary>
    Protected Function Resolve(name As String, ParamArray importnames() As String) As INetType
        For Each import In importnames
            Context.AddImport(import)
        Next
        Dim matches As Integer
        Return Context.ResolveNetType(name, matches)
    End Function

    ''' <summary>
    ''' A type of this test assembly, which the context then holds as a user assembly.
    ''' </summary>
    Protected Function Sample(name As String) As INetType
        ' Runs on every call; ContextTests shows that adding the same assembly again returns False
        ' rather than adding it twice.
        Context.AddAssembly(0, 1, Factory.LoadAssemblyFile(GetType(SampleApi).Assembly.Location))
        Return Resolve("FendaLin.Basic.Tests." & name)
    End Function

    Protected Function Bind(type As INetType, name As String, kind As Short, ParamArray args() As INetBox) As INetMember
        Dim latebound As Boolean
        ' Binding uses only the types of the argument boxes; the latebound result is ignored.
        Return type.Validate(Context, name, kind, args.Select(Function(a) a.GetNetType()).ToArray(), Nothing, Nothing, latebound)
    End Function

    ''' <summary>
    ''' Validate (a set without the value), then InvokeMember (New goes with the Shared flag: it
    ''' has no target); a failed call throws its exception.
    ''' </summary>
    Protected Function Invoke(type As INetType, target As INetBox, name As String, kind As Short, ParamArray args() As INetBox) As INetBox
        Dim byrefs As Integer
        Dim nullableresult As Boolean
        Dim ex As INetBox = Nothing
        ' The low four bits of kind choose the case, so a kind carrying flag 32 still matches: 1
        ' Or 32 = 33, and 33 And 15 = 1.
        Dim result = Bind(type, name, kind, If((kind And 15) = 2, {}, args)).InvokeMember(target, If((kind And 15) = 3, kind Or 32S, kind), args, byrefs, nullableresult, ex)
        If ex IsNot Nothing Then ex.ThrowException()
        Return result
    End Function

End Class

''' <summary>
''' A value type with a field and a property, so writes to a copy can be told apart from writes in
''' place.
''' </summary>
Public Structure SamplePoint
    Public X As Integer
    Public Property Y As Integer
End Structure

Public Class SampleApi
    ''' <summary>
    ''' With the default greeting, Greet("x") returns "Hi x".
    ''' </summary>
    Public Shared Function Greet(name As String, Optional greeting As String = "Hi") As String
        Return greeting & " " & name
    End Function

    ''' <summary>
    ''' The declared return type is Object, so callers see only Object and not DirectoryInfo.
    ''' </summary>
    Public Shared Function MakeDirectory() As Object
        Return New IO.DirectoryInfo(".")
    End Function
End Class


''' <summary>
''' Declares each operator that ValidateDyadicOp names, in opnum order.
''' </summary>
Public Class SampleOps
    ''' <summary>
    ''' Each operator takes SampleOps on the left and Integer on the right and returns its left
    ''' operand; only the operator's presence is checked.
    ''' </summary>
    Public Shared Operator +(a As SampleOps, b As Integer) As Object
        Return a
    End Operator
    Public Shared Operator -(a As SampleOps, b As Integer) As Object
        Return a
    End Operator
    Public Shared Operator *(a As SampleOps, b As Integer) As Object
        Return a
    End Operator
    Public Shared Operator /(a As SampleOps, b As Integer) As Object
        Return a
    End Operator
    Public Shared Operator \(a As SampleOps, b As Integer) As Object
        Return a
    End Operator
    Public Shared Operator Mod(a As SampleOps, b As Integer) As Object
        Return a
    End Operator
    Public Shared Operator ^(a As SampleOps, b As Integer) As Object
        Return a
    End Operator
    Public Shared Operator &(a As SampleOps, b As Integer) As Object
        Return a
    End Operator
    Public Shared Operator And(a As SampleOps, b As Integer) As Object
        Return a
    End Operator
    Public Shared Operator Or(a As SampleOps, b As Integer) As Object
        Return a
    End Operator
    Public Shared Operator Xor(a As SampleOps, b As Integer) As Object
        Return a
    End Operator
    Public Shared Operator <<(a As SampleOps, b As Integer) As Object
        Return a
    End Operator
    Public Shared Operator >>(a As SampleOps, b As Integer) As Object
        Return a
    End Operator
    Public Shared Operator =(a As SampleOps, b As Integer) As Object
        Return a
    End Operator
    Public Shared Operator <>(a As SampleOps, b As Integer) As Object
        Return a
    End Operator
    Public Shared Operator <(a As SampleOps, b As Integer) As Object
        Return a
    End Operator
    Public Shared Operator <=(a As SampleOps, b As Integer) As Object
        Return a
    End Operator
    Public Shared Operator >(a As SampleOps, b As Integer) As Object
        Return a
    End Operator
    Public Shared Operator >=(a As SampleOps, b As Integer) As Object
        Return a
    End Operator
    Public Shared Operator Like(a As SampleOps, b As Integer) As Object
        Return a
    End Operator
End Class
