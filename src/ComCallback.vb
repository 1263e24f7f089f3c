''' <summary>
''' Wrapper side of the host's callback: boxes go out as INetBox and come back as NetBoxImpl.
''' After Detach no call reaches the host.
''' </summary>
Public Class ComCallback

    Private callback_ As ICOMCallback

    Friend Sub New(Callback As ICOMCallback)
        callback_ = Callback
    End Sub

    Friend Sub Detach()
        callback_ = Nothing
    End Sub

    Friend Sub DebugClear()
        If callback_ IsNot Nothing Then callback_.DebugClear()
    End Sub

    Friend Sub DebugPrint(Text As String)
        If callback_ IsNot Nothing Then callback_.DebugPrint(Text)
    End Sub

    Friend Sub DebugPrintLine()
        If callback_ IsNot Nothing Then callback_.DebugPrintLine()
    End Sub

    Friend Function Invoke(Target As IntPtr, Name As String, Args() As NetBoxImpl) As NetBoxImpl
        If callback_ Is Nothing Then Return Nothing
        Return NetBox.Impl(callback_.Invoke(Target, Name, NetBox.Wraps(Args)))
    End Function

End Class
