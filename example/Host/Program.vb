' The example host. The real host, the Basic script engine, is another program and is not in this
' repository: this program plays its part. It implements ICOMCallback, creates the factory through
' NetUtil and drives the bridge the way a script engine would.
Module Program

    Private factory As INetFactory

    ''' <summary>
    ''' The host's side: the immediate window is the console, and Invoke runs the host "procedure"
    ''' that its IntPtr names.
    ''' </summary>
    Private Class Host : Implements ICOMCallback

        Public Sub DebugClear() Implements ICOMCallback.DebugClear
            Console.WriteLine("(immediate window cleared)")
        End Sub

        Public Sub DebugPrint(Text As String) Implements ICOMCallback.DebugPrint
            Console.Write(Text)
        End Sub

        Public Sub DebugPrintLine() Implements ICOMCallback.DebugPrintLine
            Console.WriteLine()
        End Sub

        Public Function Invoke(Target As IntPtr, Name As String, Args() As INetBox) As INetBox Implements ICOMCallback.Invoke
            Select Case Target.ToInt32()
                Case 1 ' Sub OnChanged(sender, e)
                    Console.WriteLine("Event handled: " & Args(1).GetTypeName(False))
                    Return Nothing
                Case 2 ' Function CompareTo(other) for a host object seen as IComparable
                    Return Box(CInt(Args(0).GetValue()).CompareTo(5))
            End Select
            Return Nothing
        End Function

    End Class

    Private Function Box(value As Object) As INetBox
        Dim result = factory.CreateBox()
        result.SetValue(value)
        Return result
    End Function

    Private Function Resolve(context As INetContext, name As String) As INetType
        Dim matches As Integer
        Return context.ResolveNetType(name, matches)
    End Function

    ''' <summary>
    ''' Early binding: Validate, then InvokeMember, as compiled script code does.
    ''' </summary>
    Private Function Invoke(context As INetContext, type As INetType, target As INetBox, name As String, kind As Short, ParamArray args() As INetBox) As INetBox
        Dim latebound As Boolean
        Dim member = type.Validate(context, name, kind, args.Select(Function(a) a.GetNetType()).ToArray(), Nothing, Nothing, latebound)
        Dim byrefs As Integer
        Dim nullableresult As Boolean
        Dim ex As INetBox = Nothing
        ' New has no target, so it goes with the Shared flag (32).
        Dim result = member.InvokeMember(target, If((kind And 15) = 3, kind Or 32S, kind), args, byrefs, nullableresult, ex)
        If ex IsNot Nothing Then ex.ThrowException()
        Return result
    End Function

    Sub Main()
        factory = New NetUtil().CreateFactory(New Host())
        Console.WriteLine("RuntimeVersion: " & DirectCast(factory, INetCore).RuntimeVersion)
        Console.WriteLine("Boxed value: " & Box(42).Formatted())

        ' A context with the system assemblies resolves a type through an import.
        Dim context = factory.CreateNetContext("example")
        DirectCast(context, NetContext).AddSystemAssemblies(False)
        context.AddImport("System.Text")
        context.AddImport("System.Collections.Generic")
        context.AddImport("System.Collections.ObjectModel")
        Dim sbtype = Resolve(context, "StringBuilder")
        Console.WriteLine("Resolved: " & sbtype.Name())

        ' Dim sb As New StringBuilder("Hello") : sb.Append(", world") : sb.ToString()
        Dim sb = Invoke(context, sbtype, Nothing, "", 3, Box("Hello"))
        Invoke(context, sbtype, sb, "Append", 1, Box(", world"))
        Console.WriteLine("StringBuilder: " & Invoke(context, sbtype, sb, "ToString", 1).ToString())

        ' For Each n In list : sum += n : Next
        Dim listtype = Resolve(context, "List(Of Integer)")
        Dim list = Invoke(context, listtype, Nothing, "", 3)
        For n = 1 To 4
            Invoke(context, listtype, list, "Add", 1, Box(n))
        Next
        Dim sum = Box(0)
        Dim enumerator = list.GetEnumerator()
        While enumerator.EnumeratorMoveNext()
            sum.ExecAssignOp(0, enumerator.EnumeratorCurrent())
        End While
        Console.WriteLine("Sum: " & sum.ToString())

        ' A failed call's message.
        Try
            Invoke(context, Resolve(context, "Integer"), Nothing, "Parse", 1 Or 32, Box("x"))
        Catch ex As Exception
            Console.WriteLine("Failed call: " & ex.Message)
        End Try

        ' AddHandler items.CollectionChanged, AddressOf OnChanged (host procedure 1)
        Dim items = Invoke(context, Resolve(context, "ObservableCollection(Of String)"), Nothing, "", 3)
        Dim eventinfo = items.GetEventInfo("CollectionChanged")
        Dim handlertype = Resolve(context, "System.Collections.Specialized.NotifyCollectionChangedEventHandler")
        Dim handler = handlertype.ManageNetDelegates(Nothing, New IntPtr(1), Nothing)
        items.AddRemoveHandler(eventinfo, handler, True)
        Invoke(context, items.GetNetType(), items, "Add", 1, Box("a"))

        ' A host object seen as IComparable.
        Dim comparable = factory.ModuleCast(New IntPtr(2), Resolve(context, "System.IComparable"))
        Console.WriteLine("Host CompareTo(3): " & Invoke(context, comparable.GetNetType(), comparable, "CompareTo", 1, Box(3)).ToString())

        ' Compile and run a tiny module.
        Dim dllname = factory.CreateNetDllName(IO.Path.Combine(IO.Path.GetTempPath(), "fendalin-example"), "1", "Example", "", "1.0", "Example.Main", False, 0)
        Dim errors = dllname.Compile({"Module Example" & vbCrLf & "Public Debug As FendaLin.Basic._Debug" & vbCrLf &
            "Sub Main()" & vbCrLf & "Debug.Print(""Compiled code says "" & 6 * 7)" & vbCrLf & "End Sub" & vbCrLf & "End Module"}, {"Example.vb"})
        If errors <> "" Then Console.WriteLine(errors)
        Dim assembly = factory.LoadAssemblyCompiledDll(dllname)
        assembly.CallMain(dllname)

        ' The interop assembly of a COM type library (a stand-in library: no COM here).
        Dim interop = factory.COMInteropPath(New TypeLib("Shop", New Guid("5B0F1C64-2F3A-4D8E-9C71-0A6E3D2B4F10"), 2, 1), "Shop")
        Console.WriteLine("Interop assembly: " & Reflection.AssemblyName.GetAssemblyName(interop).FullName)

        factory.Cleanup(True)
        factory.AttachCallback(Nothing)
    End Sub

End Module
