' Pairs a delegate type's Invoke method with a COM-side pointer, so that the pair can act as a
' value key. Equality and hashing use only the Invoke method and the pointer, so two targets with
' the same both are equal whatever HandlerType holds.
Imports System
Imports System.Reflection

Friend Structure _DelegateTarget

  Public Sub New(HandlerType As Type, ComDelegate As IntPtr)
    m_HandlerType = HandlerType
    ' For a delegate type this is its signature method; the hash, the equality test and the text
    ' form all read it.
    m_MethodInfo = HandlerType.GetMethod("Invoke")
    m_ComDelegate = ComDelegate
  End Sub

  Public ReadOnly Property ComDelegate() As IntPtr
    Get
      Return m_ComDelegate
    End Get
  End Property

  Public ReadOnly Property HandlerType() As Type
    Get
      Return m_HandlerType
    End Get
  End Property

  Public ReadOnly Property MethodInfo() As MethodInfo
    Get
      Return m_MethodInfo
    End Get
  End Property

  Public Overrides Function GetHashCode() As Integer
    Return (m_MethodInfo.GetHashCode() Xor m_ComDelegate.GetHashCode())
  End Function

  Public Overrides Function Equals(obj As [Object]) As Boolean
    Return ((TypeOf obj Is _DelegateTarget) AndAlso Equals(DirectCast(obj, _DelegateTarget)))
  End Function

  Public Overloads Function Equals(d As _DelegateTarget) As Boolean
    Return (m_MethodInfo.Equals(d.MethodInfo) AndAlso m_ComDelegate.Equals(d.ComDelegate))
  End Function

  Public Overrides Function ToString() As String
    ' The pointer is shown in hexadecimal after the method signature, e.g. a pointer of 255 ends
    ' the text with "(0xFF)".
    Return (m_MethodInfo.ToString() + " (0x" + Hex(m_ComDelegate.ToInt64()) + ")")
  End Function

  Private m_HandlerType As Type
  Private m_MethodInfo As MethodInfo
  Private m_ComDelegate As IntPtr

End Structure
