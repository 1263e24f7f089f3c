' Wraps an Object array as a dynamic object that late-bound callers can index, enumerate and
' convert back to an array. Values written through the indexer pass through the factory's
' WrapObject first. Reads, enumeration and conversions hand out the same backing array without
' copying, so a change made through either side is seen by both.
Imports System
Imports System.Dynamic
Imports System.Collections
Imports System.Reflection

Friend Class _DynamicArray : Inherits DynamicObject : Implements IEnumerable

  Public Shared Function Create(factoryimpl As NetFactoryImpl, Args() As Object) As Object
    ' Construction goes through the factory's WrapArray rather than New, so the factory decides
    ' what object comes back.
    Return factoryimpl.WrapArray(Args)
  End Function

  Public Sub New(factoryimpl As NetFactoryImpl, Values() As Object)
    factoryimpl_ = factoryimpl
    values_ = Values
  End Sub

  Friend ReadOnly Property Values() As Object()
    Get
      Return values_
    End Get
  End Property

  Default Public Property Item(index As Integer) As Object
    Get
      Return values_(index)
    End Get
    Set(value As Object)
      values_(index) = factoryimpl_.WrapObject(value)
    End Set
  End Property

  Public Overrides Function TryConvert(binder As ConvertBinder, ByRef result As Object) As Boolean
    ' Hands back the backing array itself, not a copy, when the requested type is assignable from
    ' Object().
    If binder.Type.IsAssignableFrom(values_.GetType()) Then
      result = values_
      Return True
    Else
      Return MyBase.TryConvert(binder, result)
    End If
  End Function

  Public ReadOnly Property Length() As Integer
    Get
      Return values_.Length
    End Get
  End Property

  Public Overrides Function ToString() As String
    ' Gives the array's type name, such as System.Object[], not its elements.
    Return values_.ToString()
  End Function

  Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
    Return values_.GetEnumerator()
  End Function

  Public Shared Widening Operator CType(obj As _DynamicArray) As Array
    Return obj.values_
  End Operator

  Public Shared Widening Operator CType(obj As _DynamicArray) As Object()
    Return obj.values_
  End Operator

  Private factoryimpl_ As NetFactoryImpl
  Private values_() As Object

End Class
