''' <summary>
''' Converts the script's values to the parameter types while a member is invoked, and picks
''' members through _SearchCriteria.
''' </summary>
Friend Class _Binder : Inherits Binder

    Private factoryimpl_ As NetFactoryImpl
    Private type_ As Type
    Private typemap_ As Integer()

    Public Sub New(factoryimpl As NetFactoryImpl, type As Type, typemap As Integer())
        factoryimpl_ = factoryimpl
        type_ = type
        typemap_ = typemap
    End Sub

    ''' <summary>
    ''' ByRef types by their element type, proxies as Object, a _DynamicArray as its array,
    ''' Nothing as the type's default, the rest by VB's conversion rules.
    ''' </summary>
    Friend Shared Function Convert(value As Object, type As Type) As Object
        If type.IsByRef Then type = type.GetElementType()
        If type.BaseType Is GetType(_TypeProxy) Then Return value
        If TypeOf value Is _DynamicArray AndAlso type IsNot GetType(Object) Then value = DirectCast(value, _DynamicArray).Values
        If value Is Nothing Then Return If(type.IsValueType, Activator.CreateInstance(type), Nothing)
        If type.IsInstanceOfType(value) Then Return value
        Return Conversions.ChangeType(value, type)
    End Function

    Public Overrides Function ChangeType(value As Object, type As Type, culture As CultureInfo) As Object
        Return Convert(value, type)
    End Function

    Private Shared Function TypesOf(values() As Object) As Type()
        Return If(values, New Object() {}).Select(Function(v) If(v Is Nothing, GetType(Object), v.GetType())).ToArray()
    End Function

    Public Overrides Function BindToMethod(bindingAttr As BindingFlags, match() As MethodBase, ByRef args() As Object, modifiers() As ParameterModifier, culture As CultureInfo, names() As String, ByRef state As Object) As MethodBase
        state = Nothing
        Return DirectCast(New _SearchCriteria(TypesOf(args), names, False, False).FindBest(match), MethodBase)
    End Function

    Public Overrides Function BindToField(bindingAttr As BindingFlags, match() As FieldInfo, value As Object, culture As CultureInfo) As FieldInfo
        Return DirectCast(New _SearchCriteria(Type.EmptyTypes, Nothing, False, False).FindBest(match), FieldInfo)
    End Function

    Public Overrides Function SelectMethod(bindingAttr As BindingFlags, match() As MethodBase, types() As Type, modifiers() As ParameterModifier) As MethodBase
        Return DirectCast(New _SearchCriteria(types, Nothing, False, False).FindBest(match), MethodBase)
    End Function

    Public Overrides Function SelectProperty(bindingAttr As BindingFlags, match() As PropertyInfo, returnType As Type, indexes() As Type, modifiers() As ParameterModifier) As PropertyInfo
        Return DirectCast(New _SearchCriteria(If(indexes, Type.EmptyTypes), Nothing, False, False).FindBest(match), PropertyInfo)
    End Function

    ''' <summary>
    ''' BindToMethod keeps the arguments in their order, so there is nothing to put back.
    ''' </summary>
    Public Overrides Sub ReorderArgumentArray(ByRef args() As Object, state As Object)
    End Sub

End Class
