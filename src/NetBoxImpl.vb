''' <summary>
''' Holds one value for the host.
''' </summary>
<Guid("22B1F177-D133-1110-B704-F635BBA6BF00")>
Public Class NetBoxImpl
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Each box that these methods return is made with this factory's CreateBoxImpl, and each type
    ''' lookup goes through its FindOrCreateNetTypeImpl.
    ''' </summary>
    Private factoryimpl_ As NetFactoryImpl
    ''' <summary>
    ''' May hold Nothing, Type.Missing, an Exception, an Assembly, an EventInfo, an enumerator or
    ''' any other object; every member reads it at the time of the call.
    ''' </summary>
    Private value_ As Object
    ' Set by GetIndexed2: the array box and the indexes that FixIndexedArray writes back to.
    Private arraybox_ As NetBoxImpl
    Private indexes_ As Integer()

    Public Sub New(factoryimpl As NetFactoryImpl, value As Object)
        factoryimpl_ = factoryimpl
        value_ = value
    End Sub

    ''' <summary>
    ''' A Nothing box gives Nothing, so the operator methods take a missing right operand as
    ''' Nothing.
    ''' </summary>
    Public Shared Function Value(box As NetBoxImpl) As Object
        Return If(box Is Nothing, Nothing, box.value_)
    End Function

    ''' <summary>
    ''' The raw values; a missing box gives Type.Missing.
    ''' </summary>
    Public Shared Function Values(Args() As NetBoxImpl) As Object()
        ' A Nothing array gives no values, which is the same as a call with no arguments.
        If Args Is Nothing Then Return New Object() {}
        ' A Nothing entry becomes Type.Missing, which marks an omitted argument in place of a
        ' Nothing value.
        Return Args.Select(Function(box) If(box Is Nothing, Type.Missing, box.value_)).ToArray()
    End Function

    Public Shared Function Values(box As NetBoxImpl, Args() As NetBoxImpl) As Object()
        ' The target's value comes first. A box of 7 with Args {box of 1, Nothing} gives {7, 1,
        ' Type.Missing}. A Nothing target gives Nothing, not Type.Missing.
        Return {Value(box)}.Concat(Values(Args)).ToArray()
    End Function

#Region "Value"

    ''' <summary>
    ''' The value as the host takes it: a Char as String, an enum as its underlying number.
    ''' </summary>
    Public Function GetValue() As Object
        If TypeOf value_ Is Char Then Return value_.ToString()
        ' DayOfWeek.Monday, for example, comes back as the Integer 1.
        If value_ IsNot Nothing AndAlso value_.GetType().IsEnum Then Return Convert.ChangeType(value_, value_.GetType().GetEnumUnderlyingType())
        Return value_
    End Function

    Public Function GetValueRaw() As Object
        Return value_
    End Function

    Public Sub SetValue(value As Object)
        value_ = value
    End Sub

    Public Function IsMissing() As Boolean
        ' A reference comparison with the single Type.Missing object.
        Return value_ Is Type.Missing
    End Function

    Public Function IsNothing() As Boolean
        Return value_ Is Nothing
    End Function

    Public Function IsString() As Boolean
        Return TypeOf value_ Is String
    End Function

    Public Function IsReference() As Boolean
        ' 5 gives False, "x" gives False, a List gives True, and Nothing gives False.
        Return value_ IsNot Nothing AndAlso Not value_.GetType().IsValueType AndAlso Not TypeOf value_ Is String
    End Function

    Public Function IsError() As Boolean
        Return TypeOf value_ Is Exception
    End Function

    Public Function IsComObject() As Boolean
        ' The Nothing test comes first because Marshal.IsComObject throws on Nothing.
        Return value_ IsNot Nothing AndAlso Marshal.IsComObject(value_)
    End Function

    Public Function IsArray() As Boolean
        Return TypeOf value_ Is Array
    End Function

    Public Function IsDynamic() As Boolean
        Return TypeOf value_ Is IDynamicMetaObjectProvider
    End Function

    ''' <summary>
    ''' The .NET full name when Raw, else the VB name.
    ''' </summary>
    Public Function GetTypeName(Raw As Boolean) As String
        If value_ Is Nothing Then Return "Nothing"
        ' The Raw flag is inverted on its way into TypeName's second argument.
        Return NetTypeImpl.TypeName(value_.GetType(), Not Raw)
    End Function

    Public Overrides Function ToString() As String
        Return If(value_ Is Nothing, "", value_.ToString())
    End Function

    Public Function ToString2() As String
        ' Unlike ToString, CStr applies VB conversion rules and throws for a value that has no
        ' conversion to String.
        Return CStr(value_)
    End Function

    ''' <summary>
    ''' As the immediate window shows it: strings in quotes, dates in #, Nothing as Nothing.
    ''' </summary>
    Public Function Formatted() As String
        If value_ Is Nothing Then Return "Nothing"
        ' a"b is shown as "a""b".
        If TypeOf value_ Is String Then Return """" & CStr(value_).Replace("""", """""") & """"
        ' The invariant culture keeps the output the same on every machine, with a 12-hour clock
        ' and AM or PM.
        If TypeOf value_ Is Date Then Return "#" & CDate(value_).ToString("M/d/yyyy h:mm:ss tt", CultureInfo.InvariantCulture) & "#"
        Return ToString()
    End Function

    Public Function Format(Style As String) As String
        ' Strings.Format applies a VB format style such as "0.00" to the value.
        Return Strings.Format(value_, Style)
    End Function

    ''' <summary>
    ''' A structure is copied, so the copy is independent.
    ''' </summary>
    Public Function Copy() As NetBoxImpl
        ' GetObjectValue copies a boxed structure, so changes to one box do not reach the other.
        ' Reference values are shared between both boxes.
        Return factoryimpl_.CreateBoxImpl(RuntimeHelpers.GetObjectValue(value_))
    End Function

    Public Sub Dispose()
        If TypeOf value_ Is IDisposable Then DirectCast(value_, IDisposable).Dispose()
    End Sub

    Public Overrides Function Equals(obj As Object) As Boolean
        ' Compares the held values, so two separate boxes of 42 are equal; GetHashCode matches
        ' this and gives 0 for Nothing.
        Return TypeOf obj Is NetBoxImpl AndAlso Object.Equals(value_, DirectCast(obj, NetBoxImpl).value_)
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return If(value_ Is Nothing, 0, value_.GetHashCode())
    End Function

    Public Function GetNetTypeImpl() As NetTypeImpl
        ' Nothing has no type, so the result is Nothing.
        Return If(value_ Is Nothing, Nothing, factoryimpl_.FindOrCreateNetTypeImpl(value_.GetType()))
    End Function

    Public Function AsNetType() As NetTypeImpl
        ' A value that is not a Type becomes Nothing through TryCast, and that Nothing is passed
        ' on to FindOrCreateNetTypeImpl.
        Return factoryimpl_.FindOrCreateNetTypeImpl(TryCast(value_, Type))
    End Function

    Public Function GetStringBuilderCapacity() As Integer
        ' The value must be a StringBuilder; anything else throws InvalidCastException.
        Return DirectCast(value_, Text.StringBuilder).Capacity
    End Function

    Public Sub SetStringBuilderValue(Value As String)
        ' Clear followed by Append keeps the same StringBuilder instance, so every holder of it
        ' sees the new text.
        DirectCast(value_, Text.StringBuilder).Clear().Append(Value)
    End Sub

    Public Sub ThrowException()
        ' The value must be an Exception. The held exception object itself is thrown.
        Throw DirectCast(value_, Exception)
    End Sub

    Public Function GetExceptionDesc() As String
        Return DirectCast(value_, Exception).Message
    End Function

#End Region

#Region "IConvertible"

    Public Function GetTypeCode() As TypeCode
        ' Each member of this region hands value_ to the Convert method of the same name.
        ' Convert.GetTypeCode gives TypeCode.Empty for Nothing.
        Return Convert.GetTypeCode(value_)
    End Function
    Public Function ToBoolean(provider As IFormatProvider) As Boolean
        Return Convert.ToBoolean(value_, provider)
    End Function
    Public Function ToByte(provider As IFormatProvider) As Byte
        Return Convert.ToByte(value_, provider)
    End Function
    Public Function ToChar(provider As IFormatProvider) As Char
        Return Convert.ToChar(value_, provider)
    End Function
    Public Function ToDateTime(provider As IFormatProvider) As Date
        Return Convert.ToDateTime(value_, provider)
    End Function
    Public Function ToDecimal(provider As IFormatProvider) As Decimal
        Return Convert.ToDecimal(value_, provider)
    End Function
    Public Function ToDouble(provider As IFormatProvider) As Double
        Return Convert.ToDouble(value_, provider)
    End Function
    Public Function ToInt16(provider As IFormatProvider) As Short
        Return Convert.ToInt16(value_, provider)
    End Function
    Public Function ToInt32(provider As IFormatProvider) As Integer
        Return Convert.ToInt32(value_, provider)
    End Function
    Public Function ToInt64(provider As IFormatProvider) As Long
        Return Convert.ToInt64(value_, provider)
    End Function
    Public Function ToSByte(provider As IFormatProvider) As SByte
        Return Convert.ToSByte(value_, provider)
    End Function
    Public Function ToSingle(provider As IFormatProvider) As Single
        Return Convert.ToSingle(value_, provider)
    End Function
    Public Function ToString1(provider As IFormatProvider) As String
        ' Named ToString1 so that it does not clash with the ToString override.
        Return Convert.ToString(value_, provider)
    End Function
    Public Function ToType(conversionType As Type, provider As IFormatProvider) As Object
        Return Convert.ChangeType(value_, conversionType, provider)
    End Function
    Public Function ToUInt16(provider As IFormatProvider) As UShort
        Return Convert.ToUInt16(value_, provider)
    End Function
    Public Function ToUInt32(provider As IFormatProvider) As UInteger
        Return Convert.ToUInt32(value_, provider)
    End Function
    Public Function ToUInt64(provider As IFormatProvider) As ULong
        Return Convert.ToUInt64(value_, provider)
    End Function

#End Region

#Region "Operators"

    ''' <summary>
    ''' Opnum, monadic: 0 negate, 1 plus, 2 Not.
    ''' </summary>
    Public Function ExecMonadicOp(Opnum As Short) As NetBoxImpl
        Select Case Opnum
            Case 0
                ' These use the VB runtime's late-bound operators: NegateObject turns 5 into -5,
                ' and NotObject turns 5 into -6 and True into False.
                Return factoryimpl_.CreateBoxImpl(Operators.NegateObject(value_))
            Case 1
                Return factoryimpl_.CreateBoxImpl(Operators.PlusObject(value_))
            Case 2
                Return factoryimpl_.CreateBoxImpl(Operators.NotObject(value_))
        End Select
        ' Any opnum other than 0, 1 or 2 throws.
        Throw New ArgumentOutOfRangeException(NameOf(Opnum))
    End Function

    ''' <summary>
    ''' The dyadic opnum numbering of INetBox.ExecDyadicOp.
    ''' </summary>
    Private Shared Function Dyadic(Opnum As Short, left As Object, right As Object) As Object
        ' The VB runtime operators widen mixed operands the way VB does: opnum 0 on Integer 7 and
        ' Double 0.5 gives 7.5.
        Select Case Opnum
            Case 0
                Return Operators.AddObject(left, right)
            Case 1
                Return Operators.SubtractObject(left, right)
            Case 2
                Return Operators.MultiplyObject(left, right)
            Case 3
                ' 7 / 2 gives 3.5, while opnum 4 below gives 7 \ 2 = 3.
                Return Operators.DivideObject(left, right)
            Case 4
                Return Operators.IntDivideObject(left, right)
            Case 5
                Return Operators.ModObject(left, right)
            Case 6
                Return Operators.ExponentObject(left, right)
            Case 7
                ' 1 & 2 gives the String "12".
                Return Operators.ConcatenateObject(left, right)
            Case 8
                Return Operators.AndObject(left, right)
            Case 9
                Return Operators.OrObject(left, right)
            Case 10
                Return Operators.XorObject(left, right)
            Case 11
                Return Operators.LeftShiftObject(left, right)
            Case 12
                Return Operators.RightShiftObject(left, right)
            Case 13
                ' False selects binary comparison for strings, so "a" = "A" is False.
                Return Operators.CompareObjectEqual(left, right, False)
            Case 14
                Return Operators.CompareObjectNotEqual(left, right, False)
            Case 15
                Return Operators.CompareObjectLess(left, right, False)
            Case 16
                Return Operators.CompareObjectLessEqual(left, right, False)
            Case 17
                Return Operators.CompareObjectGreater(left, right, False)
            Case 18
                Return Operators.CompareObjectGreaterEqual(left, right, False)
            Case 19
                ' Binary compare, so "abc" Like "a*" is True and "ABC" Like "a*" is False.
                Return LikeOperator.LikeObject(left, right, CompareMethod.Binary)
            Case 20
                ' Is and IsNot compare object identity, not values.
                Return left Is right
            Case 21
                Return left IsNot right
        End Select
        Throw New ArgumentOutOfRangeException(NameOf(Opnum))
    End Function

    Public Function ExecDyadicOp(Opnum As Short, Box As NetBoxImpl) As NetBoxImpl
        ' The result goes into a new box and this box is unchanged; ExecAssignOp below changes
        ' this box instead.
        Return factoryimpl_.CreateBoxImpl(Dyadic(Opnum, value_, Value(Box)))
    End Function

    Public Function ExecBooleanOp(Opnum As Short, Box As NetBoxImpl) As Boolean
        ' For the arithmetic opnums the result is converted: 1 + -1 gives 0 and so False.
        Return CBool(Dyadic(Opnum, value_, Value(Box)))
    End Function

    Public Sub ExecAssignOp(Opnum As Short, Box As NetBoxImpl)
        value_ = Dyadic(Opnum, value_, Value(Box))
    End Sub

#End Region

#Region "Arrays and enumerators"

    Public Function GetRank() As Integer
        Return DirectCast(value_, Array).Rank
    End Function

    ''' <summary>
    ''' Dimension i counted from 1.
    ''' </summary>
    Public Function GetLbound(i As Short) As Integer
        ' Converts the host's 1-based dimension to the 0-based dimension of Array: i = 1 reads
        ' dimension 0.
        Return DirectCast(value_, Array).GetLowerBound(i - 1)
    End Function

    Public Function GetUbound(i As Short) As Integer
        Return DirectCast(value_, Array).GetUpperBound(i - 1)
    End Function

    Public Function GetIndexed(indexes() As Integer) As NetBoxImpl
        ' The indexes array needs one entry per dimension of the array.
        Return factoryimpl_.CreateBoxImpl(DirectCast(value_, Array).GetValue(indexes))
    End Function

    ''' <summary>
    ''' A box that remembers this array and the indexes, so FixIndexedArray can write it back.
    ''' </summary>
    Public Function GetIndexed2(indexes() As Integer) As NetBoxImpl
        Dim element = GetIndexed(indexes)
        ' The element box keeps a reference to this array box, so a later FixIndexedArray can
        ' store an edited element, such as a changed structure copy, back into its slot.
        element.arraybox_ = Me
        element.indexes_ = indexes
        Return element
    End Function

    Public Sub FixIndexedArray()
        ' Writes the element box's current value back at the remembered indexes.
        If arraybox_ IsNot Nothing Then DirectCast(arraybox_.value_, Array).SetValue(value_, indexes_)
    End Sub

    Public Sub SetIndexed(indexes() As Integer, Box As NetBoxImpl)
        Dim arr = DirectCast(value_, Array)
        ' The value is converted to the array's element type before it is stored.
        arr.SetValue(_Binder.Convert(Value(Box), arr.GetType().GetElementType()), indexes)
    End Sub

    Public Function GetElementNetTypeImpl() As NetTypeImpl
        ' For a value that is not an array, GetElementType gives Nothing, and that is passed on.
        Return If(value_ Is Nothing, Nothing, factoryimpl_.FindOrCreateNetTypeImpl(value_.GetType().GetElementType()))
    End Function

    ''' <summary>
    ''' An array, a _DynamicArray's array, or the items of an IEnumerable as Object().
    ''' </summary>
    Public Function AsArrayImpl() As NetBoxImpl
        If TypeOf value_ Is Array Then Return factoryimpl_.CreateBoxImpl(value_)
        If TypeOf value_ Is _DynamicArray Then Return factoryimpl_.CreateBoxImpl(DirectCast(value_, _DynamicArray).Values)
        ' Copies the items into a new Object(), so a List(Of Integer) {1, 2} becomes Object() {1,
        ' 2} as it stands at this moment, and later changes to the list do not show in it.
        Return factoryimpl_.CreateBoxImpl(DirectCast(value_, IEnumerable).Cast(Of Object)().ToArray())
    End Function

    Public Function GetEnumerator() As NetBoxImpl
        Return factoryimpl_.CreateBoxImpl(DirectCast(value_, IEnumerable).GetEnumerator())
    End Function

    Public Sub EnumeratorReset()
        DirectCast(value_, IEnumerator).Reset()
    End Sub

    Public Function EnumeratorMoveNext() As Boolean
        Return DirectCast(value_, IEnumerator).MoveNext()
    End Function

    Public Function EnumeratorCurrent() As NetBoxImpl
        ' Each call boxes Current anew, so the host gets a fresh box for each item.
        Return factoryimpl_.CreateBoxImpl(DirectCast(value_, IEnumerator).Current)
    End Function

#End Region

#Region "Events"

    Public Function GetEventInfo(EventName As String) As NetBoxImpl
        ' IgnoreCase lets "collectionchanged" find CollectionChanged. Both instance and Shared
        ' events are searched, and no match gives a box of Nothing.
        Return factoryimpl_.CreateBoxImpl(value_.GetType().GetEvent(EventName, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.IgnoreCase))
    End Function

    Public Sub AddRemoveHandler(EventInfoBox As NetBoxImpl, NetDelegateBox As NetBoxImpl, Add As Boolean)
        ' EventInfoBox must hold an EventInfo, as GetEventInfo returns, and NetDelegateBox must
        ' hold a Delegate, as ManageNetDelegates returns.
        factoryimpl_.AddRemoveHandler(value_, DirectCast(EventInfoBox.value_, EventInfo), DirectCast(NetDelegateBox.value_, [Delegate]), Add)
    End Sub

    ''' <summary>
    ''' Moves the host's handler ComDelegate for the event from Box's object to this one; Box then
    ''' holds this one. ComDelegate 0 only removes.
    ''' </summary>
    Public Function ManageNetDelegates(ByRef Box As NetBoxImpl, ComDelegate As IntPtr, EventBox As NetBoxImpl) As NetBoxImpl
        Dim result = factoryimpl_.MoveHandler(Value(Box), value_, DirectCast(EventBox.value_, EventInfo), ComDelegate)
        ' The caller's Box now refers to this box, so its next call moves the handler from here.
        Box = Me
        Return result
    End Function

    Public Sub ReleaseNetDelegates()
        factoryimpl_.ReleaseHandlers(value_)
    End Sub

#End Region

#Region "Dynamic"

    ''' <summary>
    ''' The value as a dynamic object: an Object() becomes a _DynamicArray.
    ''' </summary>
    Public Function GetDynamic() As NetBoxImpl
        ' SetDynamicField wraps its value with the same WrapObject call.
        Return factoryimpl_.CreateBoxImpl(factoryimpl_.WrapObject(value_))
    End Function

    Public Function GetDynamicField(FieldName As String) As NetBoxImpl
        ' A late-bound property or field get with no arguments.
        Return factoryimpl_.CreateBoxImpl(NewLateBinding.LateGet(value_, Nothing, FieldName, New Object() {}, Nothing, Nothing, Nothing))
    End Function

    Public Sub SetDynamicField(FieldName As String, Box As NetBoxImpl)
        NewLateBinding.LateSet(value_, Nothing, FieldName, {factoryimpl_.WrapObject(Value(Box))}, Nothing, Nothing)
    End Sub

    Public Function GetDynamicIndexed(Index As Integer) As NetBoxImpl
        Return factoryimpl_.CreateBoxImpl(NewLateBinding.LateIndexGet(value_, {Index}, Nothing))
    End Function

    Public Function GetDynamicLength() As Integer
        ' Reads the Length member late-bound and converts it with CInt.
        Return CInt(NewLateBinding.LateGet(value_, Nothing, "Length", New Object() {}, Nothing, Nothing, Nothing))
    End Function

    Public Function GetDynamicNames() As String
        Dim provider = DirectCast(value_, IDynamicMetaObjectProvider)
        ' The parameter expression only serves to build the meta object that lists the member
        ' names.
        Dim names = provider.GetMetaObject(Expression.Parameter(GetType(Object))).GetDynamicMemberNames()
        ' Names are sorted case-insensitively and joined with vbCrLf, one per line.
        Return String.Join(vbCrLf, names.OrderBy(Function(n) n, StringComparer.OrdinalIgnoreCase))
    End Function

#End Region

    ''' <summary>
    ''' Runs the entry point "Type.Method" (DllName.EntryPoint) of the assembly in this box; "" when
    ''' it ran, else the error's text.
    ''' </summary>
    Public Function CallMain(DllName As INetDllName) As String
        Try
            Dim entrypoint = DllName.EntryPoint()
            ' For "Example.Main", dot is 7, so the type is "Example" and the method is "Main".
            ' With no dot, dot is -1, so the type name is "" and the method name is the whole
            ' string.
            Dim dot = entrypoint.LastIndexOf("."c)
            ' False, True: a missing type gives Nothing instead of throwing, and the name is
            ' matched ignoring case.
            Dim type = DirectCast(value_, Assembly).GetType(entrypoint.Substring(0, Math.Max(dot, 0)), False, True)
            Dim method = If(type Is Nothing, Nothing, type.GetMethod(entrypoint.Substring(dot + 1), BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static Or BindingFlags.IgnoreCase))
            If method Is Nothing Then Return $"Entry point {entrypoint} not found."
            ' A Main with parameters is passed one empty String() as its arguments; a Main without
            ' parameters gets none.
            method.Invoke(Nothing, If(method.GetParameters().Length = 0, Nothing, New Object() {New String() {}}))
            Return ""
        Catch ex As TargetInvocationException
            ' Reflection wraps the exception thrown inside the entry point, so the inner
            ' exception's message is the one reported.
            Return ex.InnerException.Message
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

End Class
