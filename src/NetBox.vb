' Wraps a NetBoxImpl and exposes it to callers through the INetBox interface and IConvertible,
' with nearly every member forwarding to the single wrapped impl. Box arguments are unwrapped with
' Impl before forwarding, and box results are rewrapped with Wrap, so callers only ever handle
' INetBox while the impl works on NetBoxImpl directly. Shared helpers convert whole arrays in both
' directions. CopyBack writes results back into caller-held slots chosen by a bit mask. Equality,
' hashing and text all come from the impl, so two wrappers over equal impls compare equal.
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.CompilerServices
Imports System.Runtime.CompilerServices
Imports Decl = FendaLin.Basic

''' <summary>
''' The Guid attribute fixes the COM class identifier for this type, so it must stay the same for
''' COM clients that refer to it.
''' </summary>
<Guid("22B1F177-D133-1110-B704-F635BBA6BFFF")>
Public Class NetBox
    Inherits Basic.NetDef
    Implements Decl.INetBox
    Implements IConvertible

    ''' <summary>
    ''' This is the only state in the class, and it is set once in the constructor. Wrap and
    ''' CopyBack are the only shown creators, and both skip a Nothing impl, so this field is never
    ''' Nothing in any instance they create.
    ''' </summary>
    Private boximpl_ As NetBoxImpl

    ''' <summary>
    ''' The constructor is private, so new instances come only from the shared Wrap and CopyBack
    ''' helpers. Each of them checks the impl for Nothing first.
    ''' </summary>
    Private Sub New(boximpl As NetBoxImpl)
        Me.boximpl_ = boximpl
    End Sub

    ''' <summary>
    ''' A NetBox argument is routed to the typed overload, so the wrapped impls decide equality. Any
    ''' other object falls back to the base class comparison.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim objnetbox = TryCast(obj, NetBox)
        If objnetbox IsNot Nothing Then
            Return Me.Equals(objnetbox)
        Else
            Return MyBase.Equals(obj)
        End If
    End Function
    Public Overloads Function Equals(NetBox As NetBox) As Boolean
        ' Impl returns Nothing for a Nothing argument, so in that case boximpl_.Equals receives
        ' Nothing.
        Return boximpl_.Equals(Impl(NetBox))
    End Function
    Public Overrides Function GetHashCode() As Integer
        ' The hash comes from the impl so that it agrees with Equals: wrappers over equal impls
        ' hash alike.
        Return boximpl_.GetHashCode()
    End Function
    Public Overrides Function ToString() As String
        Return boximpl_.ToString()
    End Function

#Region "Creation Functions"
    ''' <summary>
    ''' Stores one result in a caller's by-reference slot. If the slot already holds a box, that box
    ''' is updated in place through SetValue, so every other reference to it sees the new value. If
    ''' the slot is empty, a new wrapper is placed in it. If both the slot and the impl are Nothing,
    ''' the slot stays Nothing.
    ''' </summary>
    Private Shared Sub CopyBack(ByRef box As Decl.INetBox, boximpl As NetBoxImpl)
        If box IsNot Nothing Then
            box.SetValue(NetBoxImpl.Value(boximpl))
        ElseIf boximpl IsNot Nothing Then
            box = New NetBox(boximpl)
        End If
    End Sub
    ''' <summary>
    ''' ByRefs is a bit mask in which bit i marks argument i for copy-back. For example, ByRefs = 5
    ''' (binary 101) copies back only indexes 0 and 2. Indexes above 31 have no bit in an Integer,
    ''' so they are always copied back. The OrElse short-circuit means the shift is only evaluated
    ''' for i up to 31. Any exception for one element is swallowed, so the remaining elements are
    ''' still processed.
    ''' </summary>
    Friend Shared Sub CopyBack(boxes() As Decl.INetBox, boximpls() As NetBoxImpl, ByRefs As Integer)
        If boximpls IsNot Nothing AndAlso boximpls.Length <> 0 Then
            For i = 0 To UBound(boximpls)
                If i > 31 OrElse (ByRefs And (1 << i)) <> 0 Then
                    Try
                        CopyBack(boxes(i), boximpls(i))
                    Catch
                    End Try
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Instance accessor that the shared Impl reaches after its DirectCast.
    ''' </summary>
    Private Function Impl() As NetBoxImpl
        Return boximpl_
    End Function
    ''' <summary>
    ''' Unwraps an interface reference, and Nothing maps to Nothing. DirectCast throws
    ''' InvalidCastException when given an INetBox implementation that is not a NetBox.
    ''' </summary>
    Friend Shared Function Impl(Box As Decl.INetBox) As NetBoxImpl
        If Box Is Nothing Then
            Return Nothing
        Else
            Return DirectCast(Box, NetBox).Impl
        End If
    End Function
    ''' <summary>
    ''' A Nothing or empty array yields Nothing rather than an empty array. Otherwise the result has
    ''' the same upper bound, and Nothing elements stay Nothing.
    ''' </summary>
    Friend Shared Function Impls(Boxes() As Decl.INetBox) As NetBoxImpl()
        If Boxes Is Nothing OrElse Boxes.Length = 0 Then
            Return Nothing
        Else
            Dim boximpls() As NetBoxImpl = Nothing
            ReDim boximpls(UBound(Boxes))
            For i = 0 To UBound(Boxes)
                boximpls(i) = Impl(Boxes(i))
            Next
            Return boximpls
        End If
    End Function
    ''' <summary>
    ''' A Nothing impl yields Nothing, so callers never receive a wrapper around no impl.
    ''' </summary>
    Friend Shared Function Wrap(boximpl As NetBoxImpl) As Decl.INetBox
        If boximpl Is Nothing Then
            Return Nothing
        Else
            Return New NetBox(boximpl)
        End If
    End Function
    ''' <summary>
    ''' Mirror of Impls: a Nothing or empty input gives Nothing, and each element is wrapped by
    ''' position.
    ''' </summary>
    Friend Shared Function Wraps(boximpls() As NetBoxImpl) As Decl.INetBox()
        If boximpls Is Nothing OrElse boximpls.Length = 0 Then
            Return Nothing
        Else
            Dim Boxes() As Decl.INetBox = Nothing
            ReDim Boxes(UBound(boximpls))
            For i = 0 To UBound(boximpls)
                Boxes(i) = Wrap(boximpls(i))
            Next
            Return Boxes
        End If
    End Function

#End Region

    ''' <summary>
    ''' From here on, each INetBox member forwards to boximpl_. It unwraps box parameters with Impl
    ''' and wraps box results with Wrap, so a Nothing result from the impl reaches the caller as
    ''' Nothing.
    ''' </summary>
    Public Function GetValue() As Object Implements Decl.INetBox.GetValue
        Return boximpl_.GetValue()
    End Function
    Public Sub SetValue(value As Object) Implements Decl.INetBox.SetValue
        boximpl_.SetValue(value)
    End Sub
    Public Function IsArray() As Boolean Implements Decl.INetBox.IsArray
        Return boximpl_.IsArray()
    End Function
    Public Function IsComObject() As Boolean Implements Decl.INetBox.IsComObject
        Return boximpl_.IsComObject()
    End Function
    Public Function IsError() As Boolean Implements Decl.INetBox.IsError
        Return boximpl_.IsError()
    End Function
    Public Function IsMissing() As Boolean Implements Decl.INetBox.IsMissing
        Return boximpl_.IsMissing()
    End Function
    Public Function IsNothing() As Boolean Implements Decl.INetBox.IsNothing
        Return boximpl_.IsNothing()
    End Function
    Public Function IsReference() As Boolean Implements Decl.INetBox.IsReference
        Return boximpl_.IsReference()
    End Function
    Public Function IsString() As Boolean Implements Decl.INetBox.IsString
        Return boximpl_.IsString()
    End Function
    Public Function GetLBound(i As Short) As Integer Implements Decl.INetBox.GetLBound
        Return boximpl_.GetLbound(i)
    End Function
    Public Function GetUBound(i As Short) As Integer Implements Decl.INetBox.GetUBound
        Return boximpl_.GetUbound(i)
    End Function
    Public Function ExecMonadicOp(Opnum As Short) As Decl.INetBox Implements Decl.INetBox.ExecMonadicOp
        ' A new wrapper is created on each call, so repeated calls return distinct NetBox objects,
        ' which still compare equal through the impls.
        Return Wrap(boximpl_.ExecMonadicOp(Opnum))
    End Function
    Public Function ExecDyadicOp(Opnum As Short, Box As Decl.INetBox) As Decl.INetBox Implements Decl.INetBox.ExecDyadicOp
        ' A Nothing Box is passed on as a Nothing impl rather than rejected here.
        Return Wrap(boximpl_.ExecDyadicOp(Opnum, Impl(Box)))
    End Function
    Public Function ExecBooleanOp(Opnum As Short, Box As Decl.INetBox) As Boolean Implements Decl.INetBox.ExecBooleanOp
        Return boximpl_.ExecBooleanOp(Opnum, Impl(Box))
    End Function
    Public Sub ExecAssignOp(Opnum As Short, Box As Decl.INetBox) Implements Decl.INetBox.ExecAssignOp
        boximpl_.ExecAssignOp(Opnum, Impl(Box))
    End Sub
    ''' <summary>
    ''' Kept separate from the overridden ToString, which forwards to the impl's own ToString.
    ''' </summary>
    Public Function ToString2() As String Implements Decl.INetBox.ToString2
        Return boximpl_.ToString2()
    End Function
    Public Sub Dispose() Implements Decl.INetBox.Dispose
        boximpl_.Dispose()
    End Sub
    Public Function GetTypeName(Raw As Boolean) As String Implements Decl.INetBox.GetTypeName
        Return boximpl_.GetTypeName(Raw)
    End Function
    Public Function GetIndexed(indexes() As Integer) As Decl.INetBox Implements Decl.INetBox.GetIndexed
        Return Wrap(boximpl_.GetIndexed(indexes))
    End Function
    Public Sub SetIndexed(indexes() As Integer, Box As Decl.INetBox) Implements Decl.INetBox.SetIndexed
        boximpl_.SetIndexed(indexes, Impl(Box))
    End Sub
    Public Function GetRank() As Integer Implements Decl.INetBox.GetRank
        Return boximpl_.GetRank()
    End Function
    Public Function GetEnumerator() As Decl.INetBox Implements Decl.INetBox.GetEnumerator
        ' The enumerator comes back as another box, and callers drive it through that box's
        ' Enumerator members.
        Return Wrap(boximpl_.GetEnumerator)
    End Function
    Public Sub EnumeratorReset() Implements Decl.INetBox.EnumeratorReset
        boximpl_.EnumeratorReset()
    End Sub
    Public Function EnumeratorMoveNext() As Boolean Implements Decl.INetBox.EnumeratorMoveNext
        Return boximpl_.EnumeratorMoveNext
    End Function
    Public Function EnumeratorCurrent() As Decl.INetBox Implements Decl.INetBox.EnumeratorCurrent
        Return Wrap(boximpl_.EnumeratorCurrent)
    End Function
    ''' <summary>
    ''' Copy wraps whatever new impl the impl's Copy returns, so this wrapper and boximpl_ are left
    ''' untouched.
    ''' </summary>
    Public Function Copy() As Decl.INetBox Implements Decl.INetBox.Copy
        Return Wrap(boximpl_.Copy())
    End Function
    Public Sub AddRemoveHandler(EventInfoBox As Decl.INetBox, NetDelegateBox As Decl.INetBox, Add As Boolean) Implements Decl.INetBox.AddRemoveHandler
        ' Both the event-info box and the delegate box are unwrapped here, and either may be
        ' Nothing.
        boximpl_.AddRemoveHandler(Impl(EventInfoBox), Impl(NetDelegateBox), Add)
    End Sub
    Public Function GetNetType() As Decl.INetType Implements Decl.INetBox.GetNetType
        ' Type results go through NetType.Wrap because they are INetType values, not boxes.
        Return Basic.NetType.Wrap(boximpl_.GetNetTypeImpl)
    End Function
    Public Function GetEventInfo(EventName As String) As Decl.INetBox Implements Decl.INetBox.GetEventInfo
        Return Wrap(boximpl_.GetEventInfo(EventName))
    End Function
    Public Sub ReleaseNetDelegates() Implements Decl.INetBox.ReleaseNetDelegates
        boximpl_.ReleaseNetDelegates()
    End Sub
    Public Function CallMain(DllName As Decl.INetDllName) As String Implements Decl.INetBox.CallMain
        Return boximpl_.CallMain(DllName)
    End Function
    Public Sub ThrowException() Implements Decl.INetBox.ThrowException
        boximpl_.ThrowException()
    End Sub
    ''' <summary>
    ''' Box is by-reference. Its impl is held in a local variable and passed to the impl method.
    ''' Afterwards Box is always replaced with a fresh wrapper of that local variable, so the caller
    ''' gets a new NetBox object, or Nothing when the local impl is Nothing.
    ''' </summary>
    Public Function ManageNetDelegates(ByRef Box As Decl.INetBox, ComDelegate As System.IntPtr, EventBox As Decl.INetBox) As Decl.INetBox Implements Decl.INetBox.ManageNetDelegates
        Dim boximpl As NetBoxImpl = Impl(Box)
        Dim eventboximpl As NetBoxImpl = Impl(EventBox)
        Dim result_impl = boximpl_.ManageNetDelegates(boximpl, ComDelegate, eventboximpl)
        Box = Wrap(boximpl)
        Return Wrap(result_impl)
    End Function
    Public Function AsNetType() As Decl.INetType Implements Decl.INetBox.AsNetType
        ' NetType here is the same type that GetNetType reaches as Basic.NetType.
        Return NetType.Wrap(boximpl_.AsNetType())
    End Function
    Public Function GetIndexed2(indexes() As Integer) As Decl.INetBox Implements Decl.INetBox.GetIndexed2
        ' Same wrapping as GetIndexed, but forwarded to the impl's GetIndexed2.
        Return Wrap(boximpl_.GetIndexed2(indexes))
    End Function
    Public Function IsDynamic() As Boolean Implements Decl.INetBox.IsDynamic
        Return boximpl_.IsDynamic()
    End Function
    Public Function GetDynamic() As Decl.INetBox Implements Decl.INetBox.GetDynamic
        ' Dynamic members follow the same pattern: box results are wrapped, and the Box argument
        ' of SetDynamicField is unwrapped.
        Return Wrap(boximpl_.GetDynamic())
    End Function
    Public Function GetDynamicField(FieldName As String) As Decl.INetBox Implements Decl.INetBox.GetDynamicField
        Return Wrap(boximpl_.GetDynamicField(FieldName))
    End Function
    Public Function GetDynamicIndexed(Index As Integer) As Decl.INetBox Implements Decl.INetBox.GetDynamicIndexed
        Return Wrap(boximpl_.GetDynamicIndexed(Index))
    End Function
    Public Function GetDynamicLength() As Integer Implements Decl.INetBox.GetDynamicLength
        Return boximpl_.GetDynamicLength()
    End Function
    Public Function GetDynamicNames() As String Implements Decl.INetBox.GetDynamicNames
        Return boximpl_.GetDynamicNames()
    End Function
    Public Sub SetDynamicField(FieldName As String, Box As Decl.INetBox) Implements Decl.INetBox.SetDynamicField
        boximpl_.SetDynamicField(FieldName, Impl(Box))
    End Sub
    Public Function Formatted() As String Implements Decl.INetBox.Formatted
        Return boximpl_.Formatted()
    End Function
    Public Function GetElementNetType() As Decl.INetType Implements Decl.INetBox.GetElementNetType
        Return Basic.NetType.Wrap(boximpl_.GetElementNetTypeImpl())
    End Function
    Public Function AsArray() As Decl.INetBox Implements Decl.INetBox.AsArray
        ' AsArray forwards to AsArrayImpl, and the result is wrapped like any other box.
        Return Wrap(boximpl_.AsArrayImpl())
    End Function
    Public Function GetValueRaw() As Object Implements Decl.INetBox.GetValueRaw
        Return boximpl_.GetValueRaw()
    End Function
    Public Function GetExceptionDesc() As String Implements Decl.INetBox.GetExceptionDesc
        Return boximpl_.GetExceptionDesc()
    End Function
    Public Function GetStringBuilderCapacity() As Integer Implements Decl.INetBox.GetStringBuilderCapacity
        Return boximpl_.GetStringBuilderCapacity()
    End Function
    Public Sub SetStringBuilderValue(Value As String) Implements Decl.INetBox.SetStringBuilderValue
        ' Only the string is passed on, and whatever the impl does with it is the whole effect.
        boximpl_.SetStringBuilderValue(Value)
    End Sub
    Public Function Format(Style As String) As String Implements Decl.INetBox.Format
        Return boximpl_.Format(Style)
    End Function

    ''' <summary>
    ''' Implementing IConvertible lets Convert functions and other framework conversions accept a
    ''' NetBox directly. Each member forwards to the impl method of the same name.
    ''' </summary>
    Public Function GetTypeCode() As TypeCode Implements IConvertible.GetTypeCode
        Return boximpl_.GetTypeCode()
    End Function
    Public Function ToBoolean(provider As IFormatProvider) As Boolean Implements IConvertible.ToBoolean
        Return boximpl_.ToBoolean(provider)
    End Function
    Public Function ToByte(provider As IFormatProvider) As Byte Implements IConvertible.ToByte
        Return boximpl_.ToByte(provider)
    End Function
    Public Function ToChar(provider As IFormatProvider) As Char Implements IConvertible.ToChar
        Return boximpl_.ToChar(provider)
    End Function
    Public Function ToDateTime(provider As IFormatProvider) As Date Implements IConvertible.ToDateTime
        Return boximpl_.ToDateTime(provider)
    End Function
    Public Function ToDecimal(provider As IFormatProvider) As Decimal Implements IConvertible.ToDecimal
        Return boximpl_.ToDecimal(provider)
    End Function
    Public Function ToDouble(provider As IFormatProvider) As Double Implements IConvertible.ToDouble
        Return boximpl_.ToDouble(provider)
    End Function
    Public Function ToInt16(provider As IFormatProvider) As Short Implements IConvertible.ToInt16
        Return boximpl_.ToInt16(provider)
    End Function
    Public Function ToInt32(provider As IFormatProvider) As Integer Implements IConvertible.ToInt32
        Return boximpl_.ToInt32(provider)
    End Function
    Public Function ToInt64(provider As IFormatProvider) As Long Implements IConvertible.ToInt64
        Return boximpl_.ToInt64(provider)
    End Function
    Public Function ToSByte(provider As IFormatProvider) As SByte Implements IConvertible.ToSByte
        Return boximpl_.ToSByte(provider)
    End Function
    Public Function ToSingle(provider As IFormatProvider) As Single Implements IConvertible.ToSingle
        Return boximpl_.ToSingle(provider)
    End Function
    Public Overloads Function ToString(provider As IFormatProvider) As String Implements IConvertible.ToString
        ' Forwards to ToString1, which is distinct from the parameterless ToString that forwards
        ' to the impl's ToString.
        Return boximpl_.ToString1(provider)
    End Function
    Public Function ToType(conversionType As Type, provider As IFormatProvider) As Object Implements IConvertible.ToType
        ' The target type and provider are passed through unchanged, so the impl decides which
        ' conversions succeed.
        Return boximpl_.ToType(conversionType, provider)
    End Function
    Public Function ToUInt16(provider As IFormatProvider) As UShort Implements IConvertible.ToUInt16
        Return boximpl_.ToUInt16(provider)
    End Function
    Public Function ToUInt32(provider As IFormatProvider) As UInteger Implements IConvertible.ToUInt32
        Return boximpl_.ToUInt32(provider)
    End Function
    Public Function ToUInt64(provider As IFormatProvider) As ULong Implements IConvertible.ToUInt64
        ' The unsigned conversions forward with the provider, like the signed ones.
        Return boximpl_.ToUInt64(provider)
    End Function

End Class
