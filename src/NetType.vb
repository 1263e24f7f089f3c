''' <summary>
''' Exposes a type wrapper through a fixed-Guid interface by forwarding every INetType member to the
''' single NetTypeImpl it holds. Each member converts its INetBox, INetContext and INetType
''' arguments to their impls through the shared Impl helpers, calls the matching impl member, and
''' wraps any box, type or member result in a fresh wrapper. By-ref box arguments are unwrapped
''' before the call and replaced by new wrappers afterwards. Wrappers are built only through Wrap,
''' because the constructor is private.
''' </summary>
<System.Runtime.InteropServices.Guid("FB58E7B6-31E5-1110-AD70-AF05701734BE")>
Public Class NetType
    Inherits NetDef
    Implements INetType

#Region "NetType Members"
    ''' <summary>
    ''' Set once by the constructor and never reassigned here. Wrap refuses Nothing, so every
    ''' wrapper holds a real impl.
    ''' </summary>
    Private typeimpl_ As NetTypeImpl

    ''' <summary>
    ''' Private, so callers must go through Wrap, which turns a Nothing impl into a Nothing wrapper
    ''' instead of an empty one.
    ''' </summary>
    Private Sub New(typeimpl As NetTypeImpl)
        typeimpl_ = typeimpl
    End Sub

    ''' <summary>
    ''' Lets the shared overload below reach another instance's field. The two overloads differ only
    ''' in their parameter list.
    ''' </summary>
    Private Function Impl() As NetTypeImpl
        Return typeimpl_
    End Function

    ''' <summary>
    ''' DirectCast throws InvalidCastException for any INetType not created by this class.
    ''' </summary>
    Friend Shared Function Impl(Type As INetType) As NetTypeImpl
        ' Lets optional type arguments, such as those of IsA and ValidateDyadicOp, pass Nothing
        ' through without a cast.
        If Type Is Nothing Then Return Nothing
        Return DirectCast(Type, NetType).Impl()
    End Function

    ''' <summary>
    ''' Each call creates a new wrapper, so two wrappers for one impl are not reference-equal.
    ''' </summary>
    Friend Shared Function Wrap(typeimpl As NetTypeImpl) As INetType
        If typeimpl Is Nothing Then Return Nothing
        Return New NetType(typeimpl)
    End Function

    Function Name() As String Implements INetType.Name
        Return typeimpl_.Name
    End Function

    Function VT() As Integer Implements INetType.VT
        Return typeimpl_.VT
    End Function

    Sub SetTypeDesc(TypeDesc As Integer) Implements INetType.SetTypeDesc
        typeimpl_.SetTypeDesc(TypeDesc)
    End Sub

    Function Createable() As Boolean Implements INetType.Createable
        Return typeimpl_.Createable
    End Function

    Function vbAlias() As String Implements INetType.vbAlias
        Return typeimpl_.VBAlias
    End Function

    Function InvokeMember(Box As INetBox, Context As INetContext, MemberName As String, InvokeKind As Short, ByRef Args() As INetBox, Names() As String, ByRef Hint As Integer, ByRef Ex As INetBox) As INetBox Implements INetType.InvokeMember
        ' The unwrapped impls array is what the impl call sees. The caller's Args array of
        ' wrappers is updated afterwards only through CopyBack.
        Dim impls = NetBox.Impls(Args)
        ' Ex is unwrapped so the impl can write an exception box into the local, which is then
        ' rewrapped into the caller's variable.
        Dim impl = NetBox.Impl(Ex)
        Dim result = typeimpl_.InvokeMember(NetBox.Impl(Box), NetContext.Impl(Context), MemberName, InvokeKind, impls, Names, Hint, impl)
        ' Ex is replaced by a new wrapper even when the impl left it unchanged. A Nothing impl
        ' gives Nothing, which also skips the copy-back below.
        Ex = NetBox.Wrap(impl)
        ' Passes -1, with every bit of the mask set, whereas NetMember passes the mask its member
        ' computed. Sets (bit 2) never copy back. A call that succeeded has already written the
        ' by-ref values into these same boxes (NetMemberImpl).
        If Ex IsNot Nothing AndAlso (InvokeKind And 2) = 0 Then
            NetBox.CopyBack(Args, impls, -1)
        End If
        ' A Nothing result from the impl comes back as Nothing, not as an empty box wrapper.
        Return NetBox.Wrap(result)
    End Function

    Function Keywords() As String Implements INetType.Keywords
        Return typeimpl_.Keywords()
    End Function

    Function Validate(Context As INetContext, MemberName As String, InvokeKind As Short, NetTypes() As INetType, VTs() As Integer, Names() As String, ByRef LateBound As Boolean) As INetMember Implements INetType.Validate
        Dim nettypeimpls() As NetTypeImpl = Nothing
        ' Nothing and an empty array both reach the impl as Nothing. A Nothing element stays
        ' Nothing in the copy.
        If NetTypes IsNot Nothing AndAlso NetTypes.Length > 0 Then
            ReDim nettypeimpls(UBound(NetTypes))
            For idx As Integer = 0 To UBound(nettypeimpls)
                ' A type wrapper not created by this class throws InvalidCastException here,
                ' before the impl is consulted.
                nettypeimpls(idx) = NetType.Impl(NetTypes(idx))
            Next
        End If
        Dim impl = typeimpl_.Validate(NetContext.Impl(Context), MemberName, InvokeKind, nettypeimpls, VTs, Names, LateBound)
        Return NetMember.Wrap(impl)
    End Function

    Function IsA(NetType As INetType) As Boolean Implements INetType.IsA
        ' A Nothing argument reaches the impl as Nothing.
        Dim ti = Impl(NetType)
        Return typeimpl_.IsA(ti)
    End Function

    Function AssemblyQualifiedName() As String Implements INetType.AssemblyQualifiedName
        Return typeimpl_.AssemblyQualifiedName
    End Function

    Function BoxedType() As INetBox Implements INetType.BoxedType
        Return NetBox.Wrap(typeimpl_.BoxedType)
    End Function

    Function BoxCast(Box As INetBox, castop As Short) As INetBox Implements INetType.BoxCast
        ' castop is forwarded unchanged. Its meaning lives entirely in the impl.
        Return NetBox.Wrap(typeimpl_.BoxCast(NetBox.Impl(Box), castop))
    End Function

    Sub RedimArray(Box As INetBox, Lengths() As Integer) Implements INetType.RedimArray
        Dim boximpl = NetBox.Impl(Box)
        ' The impl works on the box impl in place. Unlike ManageNetDelegates, the caller's Box
        ' wrapper is not replaced, so the caller sees any change through the same wrapper.
        typeimpl_.RedimArray(boximpl, Lengths)
    End Sub

    Function ManageNetDelegates(ByRef Box As INetBox, ComDelegate As IntPtr, EventBox As INetBox) As INetBox Implements INetType.ManageNetDelegates
        Dim boximpl = NetBox.Impl(Box)
        Dim eventboximpl = NetBox.Impl(EventBox)
        Dim result = typeimpl_.ManageNetDelegates(boximpl, ComDelegate, eventboximpl)
        ' Box is always replaced by a new wrapper around boximpl after the call; a Nothing box
        ' stays Nothing.
        Box = NetBox.Wrap(boximpl)
        Return NetBox.Wrap(result)
    End Function

    Function CreateArrayType(Rank As Integer) As INetType Implements INetType.CreateArrayType
        ' Every call yields a new wrapper, so two calls with the same Rank give wrappers that are
        ' not reference-equal.
        Return Wrap(typeimpl_.CreateArrayNetTypeImpl(Rank))
    End Function

    Function LookupName() As String Implements INetType.LookupName
        Return typeimpl_.LookupName
    End Function

    Function NullableVT() As Integer Implements INetType.NullableVT
        Return typeimpl_.NullableVT
    End Function

    Function GetEventInfo(EventName As String) As INetBox Implements INetType.GetEventInfo
        Return NetBox.Wrap(typeimpl_.GetEventInfo(EventName))
    End Function

    Function IsInterface() As Boolean Implements INetType.IsInterface
        Return typeimpl_.IsInterface
    End Function

    Function GetInterface(Index As Integer) As INetType Implements INetType.GetInterface
        ' An index the impl answers with Nothing gives Nothing here, so a caller can probe
        ' interfaces until it gets Nothing.
        Return Wrap(typeimpl_.GetInterface(Index))
    End Function

    Function GetNestedType(TypeName As String) As INetType Implements INetType.GetNestedType
        Return Wrap(typeimpl_.GetNestedType(TypeName))
    End Function

    Function EnumVT() As Integer Implements INetType.EnumVT
        Return typeimpl_.EnumVT
    End Function

    Function ValidateDelegate(NetTypes() As INetType, VTs() As Integer) As Boolean Implements INetType.ValidateDelegate
        Dim nettypeimpls() As NetTypeImpl = Nothing
        ' Same conversion as in Validate: an empty array becomes Nothing.
        If NetTypes IsNot Nothing AndAlso NetTypes.Length > 0 Then
            ReDim nettypeimpls(UBound(NetTypes))
            For idx As Integer = 0 To UBound(nettypeimpls)
                nettypeimpls(idx) = Impl(NetTypes(idx))
            Next
        End If
        ' Unlike Validate, no context or member name is passed. Only the argument types and VTs
        ' reach the impl.
        Return typeimpl_.ValidateDelegate(nettypeimpls, VTs)
    End Function

    Function VBName() As String Implements INetType.VBName
        Return typeimpl_.VBName
    End Function

    Sub WrapAsNullable(Box As INetBox) Implements INetType.WrapAsNullable
        Dim netboximpl = NetBox.Impl(Box)
        ' The result is visible only through the box impl. The caller's Box wrapper is kept as it
        ' is.
        typeimpl_.WrapAsNullable(netboximpl)
    End Sub

    Function NetKind() As Short Implements INetType.NetKind
        Return typeimpl_.NetKind
    End Function

    Function IsConvertableFrom(NetType As INetType) As Boolean Implements INetType.IsConvertableFrom
        ' A foreign INetType throws InvalidCastException from Impl, while Nothing reaches the impl
        ' as Nothing.
        Dim ti = Impl(NetType)
        Return typeimpl_.IsConvertableFrom(ti)
    End Function

    Function ValidateMonadicOp(Opnum As Integer) As INetMember Implements INetType.ValidateMonadicOp
        Return NetMember.Wrap(typeimpl_.ValidateMonadicOp(Opnum))
    End Function

    Function ValidateDyadicOp(Opnum As Integer, NetType As INetType, VT As Integer) As INetMember Implements INetType.ValidateDyadicOp
        ' Opnum and VT are forwarded unchanged. Only the operand type is unwrapped, and a Nothing
        ' operand stays Nothing.
        Dim nettypeimpl = Impl(NetType)
        Return NetMember.Wrap(typeimpl_.ValidateDyadicOp(Opnum, nettypeimpl, VT))
    End Function

#End Region 'NetType Members
End Class
