''' <summary>
''' Exposes a reflected member through the INetMember interface by forwarding each call to the
''' NetMemberImpl held in memberimpl_, converting INetBox and INetType values to and from their
''' implementation objects with NetBox and NetType on the way in and out. Instances come only from
''' Wrap, because the constructor is private, and Wrap maps Nothing to Nothing.
''' </summary>
<System.Runtime.InteropServices.Guid("B2DBC6B1-57CE-1110-8D99-2FA7D4D70EAB")>
Public Class NetMember
    Inherits NetDef
    Implements INetMember

#Region "NetMember Interface"
    Private memberimpl_ As NetMemberImpl

    Private Sub New(memberimpl As NetMemberImpl)
        memberimpl_ = memberimpl
    End Sub

    Private Function Impl() As NetMemberImpl
        Return memberimpl_
    End Function

    Friend Shared Function Wrap(memberimpl As NetMemberImpl) As NetMember
        If memberimpl Is Nothing Then Return Nothing
        Return New NetMember(memberimpl)
    End Function

    Function Name() As String Implements INetMember.Name
        Return memberimpl_.Name
    End Function
    Function ResultNetType(IsSet As Boolean, ByRef Dim_ As Short, ByRef VT As Integer) As INetType Implements INetMember.ResultNetType
        Return NetType.Wrap(memberimpl_.ResultNetType(IsSet, Dim_, VT))
    End Function
    Function InvokeMember(Box As INetBox, invokekind As Short, ByRef Args() As INetBox, ByRef ByRefs As Integer, ByRef NullableResult As Boolean, ByRef Ex As INetBox) As INetBox Implements INetMember.InvokeMember
        ' The impls array is kept so that CopyBack can match each entry of Args with the
        ' implementation box at the same position.
        Dim impls = NetBox.Impls(Args)
        Dim impl = NetBox.Impl(Ex)
        Dim result = memberimpl_.InvokeMember(NetBox.Impl(Box), invokekind, impls, ByRefs, NullableResult, impl)
        ' Ex is passed by reference, so an exception box set by the implementation replaces the
        ' caller's Ex here.
        Ex = NetBox.Wrap(impl)
        ' Bit 2 of invokekind marks a set, and a set never copies by-ref values back into Args.
        ' A call that succeeded has already written them into these same boxes (NetMemberImpl).
        If Ex IsNot Nothing AndAlso (invokekind And 2) = 0 AndAlso ByRefs <> 0 Then
            NetBox.CopyBack(Args, impls, ByRefs)
        End If
        Return NetBox.Wrap(result)
    End Function
    Function IsMethod() As Boolean Implements INetMember.IsMethod
        Return memberimpl_.IsMethod
    End Function
    Function ParamterNetType(Index As Short) As INetType Implements INetMember.ParamterNetType
        Return NetType.Wrap(memberimpl_.ParameterNetType(Index))
    End Function
#End Region 'NetMember Interface

End Class
