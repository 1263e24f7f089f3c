''' <summary>
''' Impl side of the host's callback. Calls made on the thread that created it reach the host at
''' once; calls from other threads wait in a queue until the host calls FirePendingEvent.
''' </summary>
<Guid("5C0F3A21-6E4D-1110-9B52-3D1E7F20A0C2")>
Public Class ComCallbackImpl
    Inherits MarshalByRefObject

    Private factoryimpl_ As NetFactoryImpl
    Private callback_ As ComCallback
    Private threadid_ As Integer = System.Threading.Thread.CurrentThread.ManagedThreadId
    Private pending_ As New ConcurrentQueue(Of Action)

    Friend Sub New(factoryimpl As NetFactoryImpl)
        factoryimpl_ = factoryimpl
    End Sub

    Friend Sub AttachCallback(Callback As ComCallback)
        callback_ = Callback
    End Sub

    Friend Sub DebugClear()
        callback_.DebugClear()
    End Sub

    Friend Sub DebugPrint(Text As String)
        callback_.DebugPrint(Text)
    End Sub

    Friend Sub DebugPrintLine()
        callback_.DebugPrintLine()
    End Sub

    ''' <summary>
    ''' Sends a call to the host's procedure Target with the arguments in boxes; gives the raw value
    ''' of the host's answer. From another thread the call is queued and gives Nothing.
    ''' </summary>
    Friend Function Invoke(Target As IntPtr, Name As String, Args() As Object) As Object
        If System.Threading.Thread.CurrentThread.ManagedThreadId <> threadid_ Then
            pending_.Enqueue(Sub() Invoke_(Target, Name, Args))
            Return Nothing
        End If
        Return Invoke_(Target, Name, Args)
    End Function

    Private Function Invoke_(Target As IntPtr, Name As String, Args() As Object) As Object
        Dim boximpls = If(Args, New Object() {}).Select(Function(arg) factoryimpl_.CreateBoxImpl(arg)).ToArray()
        Return NetBoxImpl.Value(callback_.Invoke(Target, Name, boximpls))
    End Function

    ''' <summary>
    ''' Runs the oldest queued call; False when none waits.
    ''' </summary>
    Friend Function FirePendingEvent() As Boolean
        Dim pending As Action = Nothing
        If Not pending_.TryDequeue(pending) Then Return False
        pending()
        Return True
    End Function

    ''' <summary>
    ''' Drops the queued calls; True when there were any.
    ''' </summary>
    Friend Function ClearPending() As Boolean
        Dim any = Not pending_.IsEmpty
        pending_.Clear()
        Return any
    End Function

End Class
