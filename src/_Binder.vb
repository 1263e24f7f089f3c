''' <summary>
''' Converts the script's values to the parameter types while a member is invoked (MethodBase.Invoke
''' and FieldInfo.SetValue call only ChangeType); _SearchCriteria picks the members, so the rest
''' hands on to Type.DefaultBinder.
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

    Public Overrides Function BindToMethod(bindingAttr As BindingFlags, match() As MethodBase, ByRef args() As Object, modifiers() As ParameterModifier, culture As CultureInfo, names() As String, ByRef state As Object) As MethodBase
        Return Type.DefaultBinder.BindToMethod(bindingAttr, match, args, modifiers, culture, names, state)
    End Function

    Public Overrides Function BindToField(bindingAttr As BindingFlags, match() As FieldInfo, value As Object, culture As CultureInfo) As FieldInfo
        Return Type.DefaultBinder.BindToField(bindingAttr, match, value, culture)
    End Function

    Public Overrides Function SelectMethod(bindingAttr As BindingFlags, match() As MethodBase, types() As Type, modifiers() As ParameterModifier) As MethodBase
        Return Type.DefaultBinder.SelectMethod(bindingAttr, match, types, modifiers)
    End Function

    Public Overrides Function SelectProperty(bindingAttr As BindingFlags, match() As PropertyInfo, returnType As Type, indexes() As Type, modifiers() As ParameterModifier) As PropertyInfo
        Return Type.DefaultBinder.SelectProperty(bindingAttr, match, returnType, indexes, modifiers)
    End Function

    Public Overrides Sub ReorderArgumentArray(ByRef args() As Object, state As Object)
        Type.DefaultBinder.ReorderArgumentArray(args, state)
    End Sub

End Class
