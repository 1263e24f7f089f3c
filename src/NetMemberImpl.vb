' Binds one reflected constructor, method, property or field to boxed values and invokes it. An
' optional parameterless getter, method or field in memberinfo1_ can supply the real target. Each
' constructor first asks the factory whether the member is allowed, then stores it deproxied
' through typemap_ and records the result type, rank and nullability that ResultNetType reports.
' InvokeMember unpacks the boxes, calls InvokeMember_, copies by-ref values back and turns a
' thrown exception into an exception box. InvokeMember_ resolves the target, reshapes the
' arguments for optional and ParamArray parameters, calls through a _Binder and returns a bitmask
' of by-ref parameters.
Imports System.Reflection

<System.Runtime.InteropServices.Guid("B2DBC6B1-57CF-1110-8D99-2FA7D4D70EAB")>
Public Class NetMemberImpl
    Inherits MarshalByRefObject

    Private factoryimpl_ As NetFactoryImpl
    ''' <summary>
    ''' Map handed to Deproxy and _Binder; ResultNetType also indexes it to turn a proxy result type
    ''' into a VT code.
    ''' </summary>
    Private typemap_ As Integer()
    ''' <summary>
    ''' When set, this member is read first with no arguments on the box value, and its value
    ''' becomes the object memberinfo2_ is invoked on.
    ''' </summary>
    Private memberinfo1_ As MemberInfo
    Private memberinfo2_ As MemberInfo
    ''' <summary>
    ''' True when the box value is passed as the leading argument rather than as the target, which
    ''' shifts parameter indexes and the by-ref mask by one.
    ''' </summary>
    Private extension_ As Boolean
    ' Result fields
    Private resulttype_ As Type
    ''' <summary>
    ''' Left Nothing unless deproxying changes the result type.
    ''' </summary>
    Private resulttypemap_ As Integer()
    Private settingallowed_ As Boolean
    Private resultdim_ As Short
    Private nullableresult_ As Boolean

    ''' <summary>
    ''' Deproxies on assignment, so typemap_ must already be set; every constructor sets it.
    ''' </summary>
    Friend WriteOnly Property MemberInfo1 As MemberInfo
        Set(value As MemberInfo)
            memberinfo1_ = NetTypeImpl.Deproxy(value, typemap_)
        End Set
    End Property

    ''' <summary>
    ''' The permission check and the result type use the member as passed, before deproxying, so
    ''' InitResultType can still detect a proxied type. A Void return skips InitResultType, leaving
    ''' resulttype_ Nothing, so ResultNetType then returns Nothing.
    ''' </summary>
    Public Sub New(factoryimpl As NetFactoryImpl, type As Type, typemap As Integer(), memberinfo2 As MemberInfo, extension As Boolean)
        factoryimpl_ = factoryimpl
        memberinfo2_ = memberinfo2
        typemap_ = typemap
        extension_ = extension
        Dim resulttype As Type = Nothing
        If Not factoryimpl_.IsMemberAllowed(type, memberinfo2) Then
            If memberinfo2.MemberType = MemberTypes.Constructor Then Throw New Exception("New not allowed.") Else Throw New Exception("Call not allowed.")
        End If
        Select Case memberinfo2_.MemberType
            Case MemberTypes.Constructor
                resulttype = DirectCast(memberinfo2_, ConstructorInfo).DeclaringType
            Case MemberTypes.Method
                resulttype = DirectCast(memberinfo2_, MethodInfo).ReturnType
            Case MemberTypes.Field
                resulttype = DirectCast(memberinfo2_, FieldInfo).FieldType
            Case MemberTypes.Property
                resulttype = DirectCast(memberinfo2_, PropertyInfo).PropertyType
        End Select
        memberinfo2_ = NetTypeImpl.Deproxy(memberinfo2, typemap_)

        If resulttype IsNot GetType(Void) Then InitResultType(resulttype)
    End Sub

    Public Sub New(factoryimpl As NetFactoryImpl, type As Type, typemap As Integer(), pi As PropertyInfo)
        factoryimpl_ = factoryimpl
        typemap_ = typemap
        If Not factoryimpl_.IsMemberAllowed(type, pi) Then Throw New Exception("Call not allowed.")

        ' Assigned before InitResultType because that method reads memberinfo2_.MemberType to
        ' decide settingallowed_.
        memberinfo2_ = NetTypeImpl.Deproxy(pi, typemap_)
        InitResultType(pi.PropertyType)
    End Sub

    Public Sub New(factoryimpl As NetFactoryImpl, type As Type, typemap As Integer(), fi As FieldInfo)
        factoryimpl_ = factoryimpl
        typemap_ = typemap
        If Not factoryimpl_.IsMemberAllowed(type, fi) Then Throw New Exception("Call not allowed.")

        memberinfo2_ = NetTypeImpl.Deproxy(fi, typemap_)
        InitResultType(fi.FieldType)
    End Sub

    ''' <summary>
    ''' Arrays are reported by element type and rank. For example, Integer(,) gives resulttype_
    ''' Integer, resultdim_ 2 and a nullable result. Strings and Nullable(Of T) are nullable too.
    ''' settingallowed_ is set only for properties that have a setter and stays False otherwise.
    ''' </summary>
    Private Sub InitResultType(t As Type)
        resulttype_ = t
        If NetTypeImpl.Deproxy(resulttype_, typemap_) IsNot resulttype_ Then resulttypemap_ = typemap_

        If t.IsArray Then
            resulttype_ = t.GetElementType()
            resultdim_ = CShort(t.GetArrayRank())
            nullableresult_ = True
        ElseIf t Is GetType(String) Then
            nullableresult_ = True
        Else
            nullableresult_ = (NetTypeImpl.GetNullableUnderlyingType(resulttype_) IsNot Nothing)
        End If

        If memberinfo2_.MemberType = MemberTypes.Property Then
            Dim pi As PropertyInfo = DirectCast(memberinfo2_, PropertyInfo)
            settingallowed_ = (pi.GetSetMethod IsNot Nothing)
        End If
    End Sub

    Public Function Name() As String
        If memberinfo1_ Is Nothing Then Return memberinfo2_.Name
        Return memberinfo1_.Name
    End Function

    Public Function ResultNetType(IsSet As Boolean, ByRef Dim_ As Short, ByRef VT As Integer) As NetTypeImpl
        ' Rejects a set on a property without a setter before anything is reported.
        If IsSet AndAlso Not settingallowed_ AndAlso memberinfo2_.MemberType = MemberTypes.Property Then
            Throw New Exception("Property is read only.")
        End If
        Dim_ = resultdim_
        ' A proxy result type yields no NetTypeImpl. Instead, the text of its name from the
        ' eleventh character on is parsed as an index into resulttypemap_, and the entry found
        ' there is returned in VT.
        If resulttypemap_ IsNot Nothing AndAlso resulttype_ IsNot Nothing AndAlso resulttype_.BaseType Is GetType(_TypeProxy) Then
            Dim typeindex As Integer = CInt(Mid(resulttype_.Name, 11))
            VT = resulttypemap_(typeindex)
            Return Nothing
        End If
        Return If(resulttype_ Is Nothing, Nothing, factoryimpl_.FindOrCreateNetTypeImpl(resulttype_, resulttypemap_))
    End Function

    Public Function InvokeMember(boximpl As NetBoxImpl, invokekind As Short, ByRef Args() As NetBoxImpl, ByRef ByRefs As Integer, ByRef NullableResult As Boolean, ByRef Ex As NetBoxImpl) As NetBoxImpl
        ' For an extension member the box is passed along with Args, so its value can fill the
        ' leading parameter.
        Dim values() As Object = If(extension_, NetBoxImpl.Values(boximpl, Args), NetBoxImpl.Values(Args))
        Dim result As Object = Nothing
        Try
            result = InvokeMember_(boximpl, invokekind, values, ByRefs, NullableResult)
            If boximpl IsNot Nothing Then boximpl.FixIndexedArray()
            ' Runs only when the call returned normally; ByRefs comes back from InvokeMember_ as
            ' the mask of by-ref parameters.
            If ByRefs <> 0 Then factoryimpl_.CopyBack(Args, values, ByRefs, extension_)
        Catch exc As Exception
            ' The exception is returned through Ex rather than thrown, and result is still
            ' Nothing, so the returned box holds Nothing.
            Ex = factoryimpl_.CreateBoxImpl(exc)
        End Try
        Return factoryimpl_.CreateBoxImpl(result)
    End Function

    Public Function InvokeMember_(boximpl As NetBoxImpl, invokekind As Short, ByRef Values() As Object, ByRef ByRefs As Integer, ByRef NullableResult As Boolean) As Object
        ByRefs = 0
        NullableResult = False
        Dim result As Object = Nothing
        Dim setting As Boolean = False
        ' Only the low four bits select the kind, and kind 2 is a set; any other value is handled
        ' as a get or call.
        Select Case invokekind And 15
            Case 2
                setting = True
        End Select

        Dim obj As Object = Nothing
        ' A target is required unless the member is an extension or bit 32 of invokekind is set. A
        ' missing box or a Nothing value then throws NullReferenceException before anything is
        ' invoked.
        If Not extension_ AndAlso (invokekind And 32) = 0 Then
            If boximpl IsNot Nothing Then obj = boximpl.GetValueRaw()
            If obj Is Nothing Then Throw New NullReferenceException()
        End If

        Try
            ' memberinfo1_ is read without arguments whether it is a method, property or field,
            ' and the value it yields must pass IsResultAllowed before memberinfo2_ is used on it.
            If memberinfo1_ IsNot Nothing Then
                obj = NetTypeImpl.TryComCast(obj, memberinfo1_.DeclaringType)
                Dim vt As ValueType = TryCast(obj, ValueType)
                Select Case memberinfo1_.MemberType
                    Case MemberTypes.Method
                        Dim method As MethodInfo = DirectCast(memberinfo1_, MethodInfo)
                        If vt Is Nothing Then
                            obj = method.Invoke(obj, Nothing)
                        Else
                            obj = method.Invoke(vt, Nothing)
                        End If
                    Case MemberTypes.Property
                        Dim method As MethodInfo = DirectCast(memberinfo1_, PropertyInfo).GetGetMethod
                        If vt Is Nothing Then
                            obj = method.Invoke(obj, Nothing)
                        Else
                            obj = method.Invoke(vt, Nothing)
                        End If
                    Case MemberTypes.Field
                        Dim field As FieldInfo = DirectCast(memberinfo1_, FieldInfo)
                        If vt Is Nothing Then
                            obj = field.GetValue(obj)
                        Else
                            obj = field.GetValue(vt)
                        End If
                End Select
                If Not factoryimpl_.IsResultAllowed(obj) Then
                    Throw New Exception($"Type {obj.GetType.FullName} is not allowed.")
                End If
            End If

            ' One binder serves the invocation and also the conversion of ParamArray elements
            ' below.
            Dim binder As Binder = New _Binder(factoryimpl_, memberinfo2_.DeclaringType, typemap_)
            Select Case memberinfo2_.MemberType
                Case MemberTypes.Constructor, MemberTypes.Method, MemberTypes.Property
                    Dim constructor As ConstructorInfo = Nothing
                    Dim method As MethodInfo = Nothing
                    Dim params() As ParameterInfo = Nothing
                    Select Case memberinfo2_.MemberType
                        Case MemberTypes.Constructor
                            constructor = DirectCast(memberinfo2_, ConstructorInfo)
                            params = constructor.GetParameters()
                        Case MemberTypes.Method
                            method = DirectCast(memberinfo2_, MethodInfo)
                            params = method.GetParameters()
                        Case MemberTypes.Property
                            With DirectCast(memberinfo2_, PropertyInfo)
                                If setting Then
                                    method = .GetSetMethod()
                                Else
                                    method = .GetGetMethod()
                                End If
                                If method Is Nothing Then Throw New Exception(If(setting, "Property is read only.", "Property is write only."))
                                params = method.GetParameters()
                            End With
                    End Select

                    Dim valid As Boolean = True
                    Dim valuescount As Integer = If(Values Is Nothing, 0, Values.Length)
                    ' Packs the trailing values into a new array unless they already arrive as one
                    ' array of the parameter's own type, or as any array when the parameter is
                    ' Object(). Example: for (s As String, ParamArray r() As Integer) and Values
                    ' {"x", 1, 2, 3}, arr gets 4 - 1 = 3 elements and Values becomes {"x", {1, 2,
                    ' 3}}. valid is then False, so the packed shape is kept and no by-ref mask is
                    ' built.
                    If NetTypeImpl.IsParamArray(memberinfo2_) AndAlso (valuescount <> params.Length OrElse Values(UBound(Values)) Is Nothing OrElse Not Values(UBound(Values)).GetType.IsArray OrElse (params(UBound(params)).ParameterType IsNot GetType(Object()) AndAlso Values(UBound(Values)).GetType IsNot params(UBound(params)).ParameterType)) Then
                        valid = False
                        Dim typ As Type = params(UBound(params)).ParameterType.GetElementType
                        Dim arr As Array = Array.CreateInstance(typ, valuescount - UBound(params))
                        For idx As Integer = 0 To UBound(arr)
                            Dim value As Object = Values(UBound(params) + idx)
                            If typ IsNot GetType(Object) AndAlso value IsNot Nothing AndAlso value.GetType IsNot typ Then
                                value = binder.ChangeType(value, typ, Nothing)
                            End If
                            arr.SetValue(value, idx)
                        Next
                        If Values Is Nothing Then ReDim Values(UBound(params))
                        ReDim Preserve Values(UBound(params))
                        Values(UBound(params)) = arr
                    Else
                        ' Values is resized to the parameter count, and missing optional
                        ' parameters take their default values.
                        If valuescount <> params.Length Then
                            If Values Is Nothing Then ReDim Values(UBound(params))
                            ReDim Preserve Values(UBound(params))
                        End If
                        ' A setter's value arrives last but belongs in the final parameter, so it
                        ' is moved there and the gap is filled with defaults. Example: for Item(i,
                        ' Optional j = 0, value) and Values {5, v}, Values becomes {5, 0, v}.
                        If setting AndAlso valuescount - 1 < UBound(params) Then
                            Values(UBound(params)) = Values(valuescount - 1)
                            Values(valuescount - 1) = Nothing
                            For idx As Integer = valuescount - 1 To UBound(params) - 1
                                If params(idx).IsOptional Then Values(idx) = params(idx).DefaultValue
                            Next
                        Else
                            For idx As Integer = valuescount To UBound(params)
                                If params(idx).IsOptional Then Values(idx) = params(idx).DefaultValue
                            Next
                        End If
                    End If

                    obj = NetTypeImpl.TryComCast(obj, memberinfo2_.DeclaringType)
                    If constructor IsNot Nothing Then
                        result = constructor.Invoke(BindingFlags.Default, binder, Values, Nothing)
                    Else
                        Dim vt As ValueType = TryCast(obj, ValueType)
                        If vt Is Nothing Then
                            result = method.Invoke(obj, BindingFlags.Default, binder, Values, Nothing)
                        Else
                            result = method.Invoke(vt, BindingFlags.Default, binder, Values, Nothing)
                            ' Box was a primitive datatype. Assign the value after change, unless it
                            ' came from memberinfo1_ and is not the box's own.
                            If memberinfo1_ Is Nothing Then boximpl.SetValue(obj)
                        End If
                        ' Only methods declared to return Object have their result checked against
                        ' IsResultAllowed.
                        If method.ReturnType Is GetType(Object) AndAlso Not factoryimpl_.IsResultAllowed(result) Then
                            Throw New Exception($"Type {method.DeclaringType.FullName} is not allowed.")
                        End If
                    End If

                    ' The padding was only for the call, so Values is cut back to the caller's
                    ' count, or to Nothing when that count is zero, before CopyBack pairs it with
                    ' Args.
                    If valid AndAlso valuescount <> params.Length Then
                        If valuescount = 0 Then
                            Values = Nothing
                        Else
                            ReDim Preserve Values(valuescount - 1)
                        End If
                    End If
                    ' Bit idx marks by-ref parameter idx, counted after an extension's leading
                    ' parameter. Example: an extension (x, ByRef a, b, ByRef c) gives maxbyrefs 3
                    ' and ByRefs 5. With more than 31 parameters, only the first 31 are mapped and
                    ' the sign bit is set.
                    If valid Then
                        Dim maxbyrefs As Integer = params.Length
                        If extension_ Then maxbyrefs -= 1
                        If maxbyrefs > 31 Then
                            maxbyrefs = 31
                            ByRefs = Integer.MinValue
                        End If
                        Dim psidx As Integer = If(extension_, 1, 0)
                        For idx As Integer = 0 To maxbyrefs - 1
                            If params(psidx).ParameterType.IsByRef Then ByRefs = ByRefs Or (1 << idx)
                            psidx += 1
                        Next
                    End If
                Case MemberTypes.Field
                    Dim field As FieldInfo = DirectCast(memberinfo2_, FieldInfo)
                    ' A set takes its value from Values(0) and lets the binder convert it.
                    If setting Then
                        Dim vt As ValueType = TryCast(obj, ValueType)
                        If vt Is Nothing Then
                            field.SetValue(obj, Values(0), BindingFlags.Default, binder, Nothing)
                        Else
                            field.SetValue(vt, Values(0), BindingFlags.Default, binder, Nothing)
                            ' Box was a primitive datatype. Assign the value after change, unless it
                            ' came from memberinfo1_ and is not the box's own.
                            If memberinfo1_ Is Nothing Then boximpl.SetValue(obj)
                        End If
                    Else
                        result = field.GetValue(obj)
                    End If
            End Select
        Catch ex As TargetInvocationException
            ' Reflection wraps the member's own exception, so the inner one is rethrown and
            ' reaches InvokeMember's Ex unchanged.
            If ex.InnerException IsNot Nothing Then Throw ex.InnerException
            Throw
        End Try
        ' Reached only when no exception was thrown, so a failed call leaves NullableResult False.
        NullableResult = nullableresult_
        Return result
    End Function

    Public Function IsMethod() As Boolean
        ' Constructors, properties and fields all report False.
        Return (memberinfo2_.MemberType = MemberTypes.Method)
    End Function

    Public Function ParameterNetType(Index As Short) As NetTypeImpl
        ' The lookup uses resulttypemap_ and receives Nothing when GetParameterType finds no type.
        Dim type As Type = GetParameterType(Index)
        Return factoryimpl_.FindOrCreateNetTypeImpl(type, resulttypemap_)
    End Function

    Private Function GetParameterType(Index As Short) As Type
        ' Index counts caller-visible parameters, so an extension's leading parameter is skipped.
        If extension_ Then Index += CShort(1)
        Dim params() As ParameterInfo = Nothing
        Select Case memberinfo2_.MemberType
            Case MemberTypes.Constructor
                params = DirectCast(memberinfo2_, ConstructorInfo).GetParameters()
            Case MemberTypes.Method
                params = DirectCast(memberinfo2_, MethodInfo).GetParameters()
            Case MemberTypes.Property
                With DirectCast(memberinfo2_, PropertyInfo)
                    ' The setter is preferred because its parameters include the trailing value.
                    Dim method As MethodInfo = .GetSetMethod()
                    If method Is Nothing Then method = .GetGetMethod()
                    If method IsNot Nothing Then params = method.GetParameters()
                End With
            Case Else
                Return Nothing
        End Select
        If params Is Nothing Then Return Nothing
        ' Members with no caller-visible parameters give Nothing. Past the last parameter, a
        ' ParamArray member reports the array type itself; for example, Index 5 on (a, ParamArray
        ' b()) returns the type of b.
        If params.Length > If(extension_, 1, 0) Then
            If Index < params.Length Then
                Return params(Index).ParameterType
            ElseIf NetTypeImpl.IsParamArray(memberinfo2_) Then
                Return params(params.Length - 1).ParameterType
            End If
        End If
        Return Nothing
    End Function

End Class
