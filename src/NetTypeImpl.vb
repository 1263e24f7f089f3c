''' <summary>
''' One .NET type as the host sees it, and the shared helpers that bind and convert.
''' </summary>
<Guid("FB58E7B6-31E5-1110-AD70-AF05701734BF")>
Public Class NetTypeImpl
    Inherits MarshalByRefObject

    ''' <summary>
    ''' The factory that owns the type cache; every NetTypeImpl, box and NetMemberImpl this class
    ''' hands out is made through it, so types found here share the factory's one-per-Type cache.
    ''' </summary>
    Private factoryimpl_ As NetFactoryImpl
    Private type_ As Type
    ''' <summary>
    ''' The VTs of host types by _TypeProxy index, or Nothing when the type has no proxies; it is
    ''' passed on to interfaces, nested types, array types and bound members, so they keep the same
    ''' proxy mapping.
    ''' </summary>
    Private typemap_ As Integer()
    ''' <summary>
    ''' An alias given by SetAlias; when set, VBAlias returns it even for a type that has a VB
    ''' keyword.
    ''' </summary>
    Private alias_ As String
    ' The VT that CreateAliasNetType or SetTypeDesc gave; Nothing: the VT map's.
    Private vt_ As Integer?

    ''' <summary>
    ''' Used in both directions: TypeName and VBAlias look up a type's keyword, VBType searches the
    ''' values, and TypeOfVT scans the keys, so only these types (plus codes 6 and 26) can come from
    ''' a VT.
    ''' </summary>
    Private Shared ReadOnly vbnames_ As New Dictionary(Of Type, String) From {
        {GetType(Boolean), "Boolean"}, {GetType(Byte), "Byte"}, {GetType(SByte), "SByte"}, {GetType(Short), "Short"},
        {GetType(UShort), "UShort"}, {GetType(Integer), "Integer"}, {GetType(UInteger), "UInteger"}, {GetType(Long), "Long"},
        {GetType(ULong), "ULong"}, {GetType(Single), "Single"}, {GetType(Double), "Double"}, {GetType(Decimal), "Decimal"},
        {GetType(Date), "Date"}, {GetType(Char), "Char"}, {GetType(String), "String"}, {GetType(Object), "Object"}}

    ''' <summary>
    ''' ValidateDyadicOp indexes this by Opnum, so the order is the operator numbering: Opnum 0
    ''' gives op_Addition, 19 op_Like, and 20 or more gives Nothing.
    ''' </summary>
    Private Shared ReadOnly opnames_ As String() = {"op_Addition", "op_Subtraction", "op_Multiply", "op_Division", "op_IntegerDivision",
        "op_Modulus", "op_Exponent", "op_Concatenate", "op_BitwiseAnd", "op_BitwiseOr", "op_ExclusiveOr", "op_LeftShift", "op_RightShift",
        "op_Equality", "op_Inequality", "op_LessThan", "op_LessThanOrEqual", "op_GreaterThan", "op_GreaterThanOrEqual", "op_Like"}

    ''' <summary>
    ''' FindOrCreateNetTypeImpl creates the cached instances with typemap Nothing and calls this
    ''' with a typemap only when deproxying that typemap changes the type.
    ''' </summary>
    Public Sub New(factoryimpl As NetFactoryImpl, type As Type, typemap As Integer())
        factoryimpl_ = factoryimpl
        type_ = type
        typemap_ = typemap
    End Sub

    ''' <summary>
    ''' The type as bound, which can still contain _TypeProxy types when typemap_ is set.
    ''' </summary>
    Friend ReadOnly Property SysType As Type
        Get
            Return type_
        End Get
    End Property

    ''' <summary>
    ''' vt overrides VTOf for VT(), so an alias type reports the host's code rather than the one
    ''' derived from its .NET type.
    ''' </summary>
    Friend Sub SetAlias(vbalias As String, vt As Integer)
        alias_ = vbalias
        vt_ = vt
    End Sub

#Region "Type facts"

    ''' <summary>
    ''' "System.Collections.Generic.List(Of System.Int32)"; with vb the VB keywords for intrinsic
    ''' types, "Integer()" for arrays.
    ''' </summary>
    Friend Shared Function TypeName(t As Type, vb As Boolean) As String
        ' Trace: List(Of Integer) gives "System.Collections.Generic.List(Of System.Int32)", or
        ' "System.Collections.Generic.List(Of Integer)" with vb; a keyword type with vb returns at
        ' once.
        Dim keyword As String = Nothing
        If vb AndAlso vbnames_.TryGetValue(t, keyword) Then Return keyword
        ' The rank gives rank-1 commas, so a two-dimensional Integer array reads "Integer(,)" and
        ' a one-dimensional one "Integer()".
        If t.IsArray Then Return TypeName(t.GetElementType(), vb) & "(" & New String(","c, t.GetArrayRank() - 1) & ")"
        ' A ByRef parameter type reads as its element type, with no mark for the reference.
        If t.IsByRef Then Return TypeName(t.GetElementType(), vb)
        If t.IsGenericParameter Then Return t.Name
        ' A type nested in a generic type carries the outer type's arguments first.
        Dim args = t.GetGenericArguments()
        ' Trace: the constructed Dictionary(Of String, Integer).KeyCollection reports args
        ' {String, Int32}; the outer type is rebuilt from the first two and none are left, giving
        ' "...Dictionary(Of String, Integer).KeyCollection" with vb.
        Dim outer = t.DeclaringType
        If outer IsNot Nothing AndAlso outer.IsGenericTypeDefinition AndAlso t.IsConstructedGenericType Then
            outer = outer.MakeGenericType(args.Take(outer.GetGenericArguments().Length).ToArray())
            args = args.Skip(outer.GetGenericArguments().Length).ToArray()
        End If
        ' A nested type is named through its declaring type, so its namespace comes only from the
        ' outermost type.
        Dim name = If(outer IsNot Nothing, TypeName(outer, vb) & ".", If(String.IsNullOrEmpty(t.Namespace), "", t.Namespace & ".")) & t.Name
        ' Everything from the first backtick on is cut, so "List`1" with argument Int32 becomes
        ' "List(Of Int32)"; a name without a backtick keeps no "(Of" part.
        If name.Contains("`"c) Then name = name.Substring(0, name.IndexOf("`"c)) & "(Of " & String.Join(", ", args.Select(Function(a) TypeName(a, vb))) & ")"
        Return name
    End Function

    ''' <summary>
    ''' The type a VB keyword names (Integer, String...); Nothing for any other name.
    ''' </summary>
    Friend Shared Function VBType(name As String) As Type
        ' FirstOrDefault on a pair gives the default pair with Key Nothing when no value matches;
        ' the match ignores case, so "integer" gives Int32 and "date" gives DateTime.
        Return vbnames_.FirstOrDefault(Function(kv) String.Equals(kv.Value, name, StringComparison.OrdinalIgnoreCase)).Key
    End Function

    Friend Shared Function VTOf(t As Type) As Integer
        ' Enums return 0 before the TypeCode test would report their underlying type; EnumVT reads
        ' that type itself.
        If t Is Nothing OrElse t.IsEnum Then Return 0
        ' Object is tested first because its TypeCode.Object falls through the Select to 0.
        If t Is GetType(Object) Then Return 12
        Select Case Type.GetTypeCode(t)
            Case TypeCode.Boolean
                Return 11
            Case TypeCode.Byte
                Return 17
            Case TypeCode.SByte
                Return 16
            Case TypeCode.Int16
                Return 2
            Case TypeCode.UInt16
                Return 18
            Case TypeCode.Int32
                Return 3
            Case TypeCode.UInt32
                Return 19
            Case TypeCode.Int64
                Return 20
            Case TypeCode.UInt64
                Return 21
            Case TypeCode.Single
                Return 4
            Case TypeCode.Double
                Return 5
            Case TypeCode.Decimal
                Return 14
            Case TypeCode.DateTime
                Return 7
            Case TypeCode.String
                Return 8
        End Select
        ' Char, DBNull, TypeCode.Object types and anything else unlisted give 0.
        Return 0
    End Function

    Public Function Name() As String
        Return TypeName(type_, False)
    End Function

    Public Function VBName() As String
        Return TypeName(type_, True)
    End Function

    Public Function VBAlias() As String
        Dim keyword As String = Nothing
        ' Without an alias, a keyword type gives its keyword, e.g. Int32 gives "Integer"; any
        ' other type gives "".
        If alias_ Is Nothing AndAlso vbnames_.TryGetValue(type_, keyword) Then Return keyword
        Return If(alias_, "")
    End Function

    Public Function LookupName() As String
        ' A constructed generic gives its definition's name, so List(Of Integer) gives
        ' "System.Collections.Generic.List`1".
        Return If(type_.IsGenericType, type_.GetGenericTypeDefinition(), type_).FullName
    End Function

    Public Function AssemblyQualifiedName() As String
        Return type_.AssemblyQualifiedName
    End Function

    Public Function VT() As Integer
        ' An explicit VT from SetAlias or SetTypeDesc wins over the one derived from the type.
        Return If(vt_, VTOf(type_))
    End Function

    Public Sub SetTypeDesc(TypeDesc As Integer)
        vt_ = TypeDesc
    End Sub

    Public Function NullableVT() As Integer
        ' Nullable(Of Integer) gives 3; a type that is not Nullable gives no underlying type and
        ' so 0.
        Return VTOf(GetNullableUnderlyingType(type_))
    End Function

    Public Function EnumVT() As Integer
        Return If(type_.IsEnum, VTOf(type_.GetEnumUnderlyingType()), 0)
    End Function

    Public Function NetKind() As Short
        ' The order matters: enums are value types, so they are tested before IsValueType, and
        ' delegates are classes, so they come after the value-type tests.
        If type_.IsInterface Then Return 3
        If type_.IsEnum Then Return 2
        If type_.IsValueType Then Return 1
        If IsDelegate(type_) Then Return 4
        If type_.IsDefined(GetType(StandardModuleAttribute), False) Then Return 5
        Return 0
    End Function

    Public Function IsInterface() As Boolean
        Return type_.IsInterface
    End Function

    Public Function GetInterface(Index As Integer) As NetTypeImpl
        ' The index follows the order of GetInterfaces; an index outside it gives Nothing rather
        ' than throwing.
        Dim interfaces = type_.GetInterfaces()
        If Index < 0 OrElse Index >= interfaces.Length Then Return Nothing
        Return factoryimpl_.FindOrCreateNetTypeImpl(interfaces(Index), typemap_)
    End Function

    Public Function GetNestedType(TypeName As String) As NetTypeImpl
        ' Found case-insensitively among public nested types only; no match gives Nothing through
        ' FindOrCreateNetTypeImpl.
        Dim nested = type_.GetNestedType(TypeName, BindingFlags.Public Or BindingFlags.IgnoreCase)
        ' Reflection gives a generic type's nested type open: it takes this type's arguments.
        If nested IsNot Nothing AndAlso nested.IsGenericTypeDefinition AndAlso type_.IsConstructedGenericType AndAlso
            nested.GetGenericArguments().Length = type_.GetGenericArguments().Length Then nested = nested.MakeGenericType(type_.GetGenericArguments())
        Return factoryimpl_.FindOrCreateNetTypeImpl(nested, typemap_)
    End Function

    Public Function Createable() As Boolean
        ' Value types count as creatable even without a declared constructor; a class needs a
        ' public instance constructor, and a Shared class is abstract and so fails.
        Return Not (type_.IsAbstract OrElse type_.IsInterface) AndAlso (type_.IsValueType OrElse type_.GetConstructors().Length > 0)
    End Function

    ''' <summary>
    ''' The public member names, one a line, sorted.
    ''' </summary>
    Public Function Keywords() As String
        ' FlattenHierarchy adds inherited public Shared members to the inherited instance members.
        Dim members = type_.GetMembers(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.FlattenHierarchy)
        ' Constructors and special-name methods (property and event accessors, operators) are left
        ' out, so each property or event appears once by its own name.
        Dim names = members.Where(Function(m) m.MemberType <> MemberTypes.Constructor AndAlso Not (TypeOf m Is MethodInfo AndAlso DirectCast(m, MethodInfo).IsSpecialName)).Select(Function(m) m.Name)
        ' Distinct folds overloads into one name.
        Return String.Join(vbCrLf, names.Distinct().OrderBy(Function(n) n, StringComparer.OrdinalIgnoreCase))
    End Function

    Public Function IsA(NetType As NetTypeImpl) As Boolean
        ' True when a value of this type can go where NetType is expected; the check is
        ' IsAssignableFrom with NetType as the target.
        Return NetType IsNot Nothing AndAlso IsAssignableFrom(NetType.type_, type_)
    End Function

    Public Function IsConvertableFrom(NetType As NetTypeImpl) As Boolean
        ' The conversion runs from NetType to this type.
        Return NetType IsNot Nothing AndAlso IsConvertableFrom(type_, NetType.type_)
    End Function

    Public Function BoxedType() As NetBoxImpl
        ' The box holds the Type object itself, not an instance.
        Return factoryimpl_.CreateBoxImpl(type_)
    End Function

    Public Function CreateArrayNetTypeImpl(Rank As Integer) As NetTypeImpl
        ' Rank 1 uses MakeArrayType() for the ordinary zero-based vector; MakeArrayType(1) would
        ' give a distinct multi-dimensional type of rank 1.
        Return factoryimpl_.FindOrCreateNetTypeImpl(If(Rank = 1, type_.MakeArrayType(), type_.MakeArrayType(Rank)), typemap_)
    End Function

    Public Function GetEventInfo(EventName As String) As NetBoxImpl
        ' An event not found gives a box holding Nothing.
        Return factoryimpl_.CreateBoxImpl(type_.GetEvent(EventName, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.IgnoreCase))
    End Function

#End Region

#Region "Shared helpers"

    ''' <summary>
    ''' Each _TypeProxyN, also inside generic arguments, arrays and ByRef, becomes Object. No
    ''' typemap: unchanged.
    ''' </summary>
    Friend Shared Function Deproxy(t As Type, typemap As Integer()) As Type
        ' Only the presence of a typemap matters here; its values are not read.
        If typemap Is Nothing OrElse t Is Nothing Then Return t
        ' A proxy type is recognised as a direct subclass of _TypeProxy.
        If t.BaseType Is GetType(_TypeProxy) Then Return GetType(Object)
        If t.HasElementType Then
            Dim element = Deproxy(t.GetElementType(), typemap)
            ' The same Type object is returned when nothing changed, so callers such as
            ' FindOrCreateNetTypeImpl can compare by reference.
            If element Is t.GetElementType() Then Return t
            If t.IsByRef Then Return element.MakeByRefType()
            ' Trace: an array of List(Of proxy) deproxies its element to List(Of Object) and is
            ' rebuilt as an array of that, keeping vector versus rank.
            Return If(t.IsSZArray, element.MakeArrayType(), element.MakeArrayType(t.GetArrayRank()))
        End If
        If t.IsConstructedGenericType Then
            Dim args = t.GetGenericArguments().Select(Function(a) Deproxy(a, typemap)).ToArray()
            ' SequenceEqual compares the argument Types, so an unchanged list keeps the original
            ' type.
            If Not args.SequenceEqual(t.GetGenericArguments()) Then Return t.GetGenericTypeDefinition().MakeGenericType(args)
        End If
        Return t
    End Function

    ''' <summary>
    ''' The same member on the deproxied declaring type, with deproxied generic method arguments.
    ''' </summary>
    Friend Shared Function Deproxy(mi As MemberInfo, typemap As Integer()) As MemberInfo
        If typemap Is Nothing OrElse mi Is Nothing Then Return mi
        Dim declaring = Deproxy(mi.DeclaringType, typemap)
        Dim method = TryCast(mi, MethodInfo)
        If method IsNot Nothing AndAlso method.IsConstructedGenericMethod Then
            Dim args = method.GetGenericArguments().Select(Function(a) Deproxy(a, typemap)).ToArray()
            Dim definition = method.GetGenericMethodDefinition()
            ' When the declaring type changed, the generic definition is mapped onto the new
            ' declaring type before the new arguments are applied.
            If declaring IsNot mi.DeclaringType Then definition = DirectCast(declaring.GetMemberWithSameMetadataDefinitionAs(definition), MethodInfo)
            If declaring IsNot mi.DeclaringType OrElse Not args.SequenceEqual(method.GetGenericArguments()) Then Return definition.MakeGenericMethod(args)
            Return mi
        End If
        If declaring Is mi.DeclaringType Then Return mi
        ' A non-generic member is moved to the deproxied declaring type by its metadata
        ' definition.
        Return declaring.GetMemberWithSameMetadataDefinitionAs(mi)
    End Function

    Friend Shared Function GetNullableUnderlyingType(t As Type) As Type
        ' Nothing for Nothing and for any type that is not Nullable(Of T).
        Return If(t Is Nothing, Nothing, Nullable.GetUnderlyingType(t))
    End Function

    ''' <summary>
    ''' A _DynamicArray given for an array type gives its array; anything else is returned as it is.
    ''' </summary>
    Friend Shared Function TryComCast(obj As Object, t As Type) As Object
        ' Only an array target unwraps a _DynamicArray; for any other type the wrapper itself goes
        ' on.
        If TypeOf obj Is _DynamicArray AndAlso t IsNot Nothing AndAlso t.IsArray Then Return DirectCast(obj, _DynamicArray).Values
        Return obj
    End Function

    Friend Shared Function IsParamArray(mi As MemberInfo) As Boolean
        Dim params() As ParameterInfo = Nothing
        If TypeOf mi Is MethodBase Then
            params = DirectCast(mi, MethodBase).GetParameters()
        ElseIf TypeOf mi Is PropertyInfo Then
            params = DirectCast(mi, PropertyInfo).GetIndexParameters()
        End If
        ' Only the last parameter, or the last index parameter of a property, is checked; fields,
        ' events and parameterless members give False.
        Return params IsNot Nothing AndAlso params.Length > 0 AndAlso IsParamArray(params(UBound(params)))
    End Function

    Friend Shared Function IsParamArray(pi As ParameterInfo) As Boolean
        Return pi.IsDefined(GetType(ParamArrayAttribute), False)
    End Function

    Friend Shared Function IsDelegate(t As Type) As Boolean
        ' Delegate and MulticastDelegate themselves also count.
        Return t IsNot Nothing AndAlso GetType([Delegate]).IsAssignableFrom(t)
    End Function

    ''' <summary>
    ''' Also True for a same-named type from another copy of a library.
    ''' </summary>
    Friend Shared Function IsAssignableFrom([to] As Type, from As Type) As Boolean
        ' Two loads of the same library give distinct Type objects, so the plain test fails and
        ' the names are compared below.
        If [to].IsAssignableFrom(from) Then Return True
        ' Generic parameters and types built on them have no FullName; for them only real
        ' assignability counts.
        If [to].FullName Is Nothing Then Return False
        Dim t = from
        While t IsNot Nothing
            ' Walks from the source type up its base classes, comparing full names.
            If t.FullName = [to].FullName Then Return True
            t = t.BaseType
        End While
        ' Interfaces are compared by full name too, so an interface from another copy of the
        ' library still counts.
        Return from.GetInterfaces().Any(Function(i) i.FullName = [to].FullName)
    End Function

    ''' <summary>
    ''' An op_Implicit or op_Explicit from one to the other, or to the Nullable's underlying type.
    ''' </summary>
    Friend Shared Function IsConvertableFrom([to] As Type, from As Type) As Boolean
        Dim underlying = GetNullableUnderlyingType([to])
        ' Trace: Nullable(Of Integer) from Integer is True at once; Nullable(Of Decimal) from a
        ' type with an operator to Decimal is True through the recursive call.
        If underlying IsNot Nothing AndAlso (underlying Is from OrElse IsConvertableFrom(underlying, from)) Then Return True
        ' Operators are searched on both types but must match the return and parameter types
        ' exactly; no widening or base-type match is tried.
        Return {[to], from}.SelectMany(Function(t) t.GetMethods(BindingFlags.Public Or BindingFlags.Static)).Any(
            Function(m) (m.Name = "op_Implicit" OrElse m.Name = "op_Explicit") AndAlso m.ReturnType Is [to] AndAlso
                m.GetParameters().Length = 1 AndAlso m.GetParameters()(0).ParameterType Is from)
    End Function

    Private Shared Function DefaultMemberName(t As Type) As String
        ' Inherited attributes count; a type without one gives "", which Bind then searches as a
        ' member name.
        Dim attr = t.GetCustomAttribute(Of DefaultMemberAttribute)(True)
        Return If(attr Is Nothing, "", attr.MemberName)
    End Function

    ''' <summary>
    ''' The type a VT searches as: 6 Decimal, 26 _Delegate, the intrinsic codes their types, any
    ''' other code (0/1/9/12/13 and the host's types) Object.
    ''' </summary>
    Private Shared Function TypeOfVT(vt As Integer) As Type
        Select Case vt
            Case 6
                Return GetType(Decimal)
            Case 26
                Return GetType(_Delegate)
        End Select
        ' Trace: vt 3 finds Int32, whose VTOf is 3; the vt <> 0 guard keeps code 0 from matching
        ' keys such as Char whose VTOf is also 0.
        Dim t = vbnames_.Keys.FirstOrDefault(Function(k) VTOf(k) = vt AndAlso vt <> 0)
        ' Codes no key maps to, including the host's own, search as Object.
        Return If(t, GetType(Object))
    End Function

    ''' <summary>
    ''' A code of the host's types (none of 0/1/6/9/12/13/26 and no intrinsic code): a generic type
    ''' argument taken from it becomes a _TypeProxy.
    ''' </summary>
    Private Shared Function IsHostVT(vt As Integer) As Boolean
        ' Trace: vt 3 maps to Int32 and back to 3, so it is not a host code; vt 100 maps to
        ' Object, whose VTOf is 12, so it is.
        Return Not {0, 1, 6, 9, 12, 13, 26}.Contains(vt) AndAlso VTOf(TypeOfVT(vt)) <> vt
    End Function

#End Region

#Region "Binding"

    ''' <summary>
    ''' The arguments' types, from NetTypes or else the VT map; hostvts gets the host types' VTs.
    ''' </summary>
    Private Shared Function ArgTypes(NetTypes() As NetTypeImpl, VTs() As Integer, ByRef hostvts() As Integer) As Type()
        ' The longer array sets the count; positions missing from either array are taken as
        ' Nothing or VT 0.
        Dim count = Math.Max(If(NetTypes Is Nothing, 0, NetTypes.Length), If(VTs Is Nothing, 0, VTs.Length))
        Dim ts(count - 1) As Type
        ReDim hostvts(count - 1)
        For i = 0 To count - 1
            Dim nettype = If(NetTypes IsNot Nothing AndAlso i < NetTypes.Length, NetTypes(i), Nothing)
            Dim vt = If(VTs IsNot Nothing AndAlso i < VTs.Length, VTs(i), 0)
            ts(i) = If(nettype IsNot Nothing, nettype.type_, TypeOfVT(vt))
            ' hostvts stays 0 wherever a NetTypeImpl was given or the code is not a host code,
            ' which Instantiate reads as "no proxy".
            If nettype Is Nothing AndAlso IsHostVT(vt) Then hostvts(i) = vt
        Next
        Return ts
    End Function

    Public Function Validate(Context As NetContextImpl, MemberName As String, InvokeKind As Short, NetTypes() As NetTypeImpl, VTs() As Integer, Names() As String, ByRef LateBound As Boolean) As NetMemberImpl
        Dim hostvts() As Integer = Nothing
        Dim ts = ArgTypes(NetTypes, VTs, hostvts)
        ' The binding is done on types derived from the host's static information, before any
        ' value exists.
        Return Bind(Context, MemberName, InvokeKind, ts, hostvts, Names, LateBound)
    End Function

    ''' <summary>
    ''' Finds the member that the arguments' types fit; Nothing when none does.
    ''' </summary>
    Friend Function Bind(Context As NetContextImpl, MemberName As String, InvokeKind As Short, ts() As Type, hostvts() As Integer, Names() As String, ByRef LateBound As Boolean) As NetMemberImpl
        LateBound = False
        Dim typemap = typemap_
        ' Shared members are always searched, case-insensitively and with inherited Shared
        ' members.
        Dim bf = BindingFlags.Public Or BindingFlags.IgnoreCase Or BindingFlags.FlattenHierarchy Or BindingFlags.Static
        ' Low bits 3 bind a constructor: the name becomes ".ctor" and only public instance
        ' constructors are searched.
        If (InvokeKind And 15) = 3 Then
            bf = BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.CreateInstance
            MemberName = ".ctor"
        ElseIf (InvokeKind And 32) = 0 Then
            bf = bf Or BindingFlags.Instance
        End If
        ' An empty name binds the type's default member, such as an indexer; arrays skip this.
        If MemberName = "" AndAlso Not type_.IsArray Then MemberName = DefaultMemberName(type_)

        Dim sc As New _SearchCriteria(ts, Names, False, False)
        Dim mis = sc.Search(type_, MemberName, bf)
        ' Only when plain search finds nothing are generic method definitions instantiated;
        ' typemap is a local copy, and any proxy VTs that Instantiate adds go only into that copy,
        ' which is passed to the returned member.
        If mis.Length = 0 Then mis = Instantiate(sc, type_.GetMember(MemberName, bf), ts, hostvts, typemap)
        Dim mi = sc.FindBest(mis)
        ' False marks a member that is not an extension method.
        If mi IsNot Nothing Then Return New NetMemberImpl(factoryimpl_, type_, typemap, mi, False)

        ' Extension methods from the context's imported namespaces.
        If Context IsNot Nothing AndAlso (InvokeKind And 15) = 1 Then
            ' The instance type is prepended as the extension's first argument, with host VT 0 so
            ' the target never becomes a proxy.
            Dim extts = {type_}.Concat(ts).ToArray()
            Dim exthostvts = {0}.Concat(hostvts).ToArray()
            Dim extsc As New _SearchCriteria(extts, Names, False, False)
            mi = extsc.FindBest(Instantiate(extsc, Context.ExtensionMethods(MemberName), extts, exthostvts, typemap))
            If mi IsNot Nothing Then Return New NetMemberImpl(factoryimpl_, type_, typemap, mi, True)
        End If

        ' A member without parameters given arguments: its result type's default member.
        If ts.Length > 0 AndAlso (InvokeKind And 15) = 1 Then
            ' Trace: for obj.Items(0), Items is bound with no arguments, then the default member
            ' of its result type with (0).
            Dim noargs As New _SearchCriteria(Type.EmptyTypes, Nothing, False, False)
            Dim mi1 = noargs.FindBest(noargs.Search(type_, MemberName, bf))
            If mi1 IsNot Nothing Then
                ' The inner bind has no context, so no extension methods are tried on the result
                ' type.
                Dim member = factoryimpl_.FindOrCreateNetTypeImpl(ResultType(mi1), typemap).Bind(Nothing, "", 1, ts, hostvts, Names, LateBound)
                ' MemberInfo1 records the parameterless member that yields the object.
                If member IsNot Nothing Then member.MemberInfo1 = mi1
                ' Its result, Nothing included, is returned without the late-bound test below.
                Return member
            End If
        End If

        ' A name that the type lacks but a value could have.
        If (type_ Is GetType(Object) OrElse type_.IsInterface OrElse GetType(IDynamicMetaObjectProvider).IsAssignableFrom(type_)) AndAlso
            type_.GetMember(MemberName, bf).Length = 0 Then LateBound = True
        Return Nothing
    End Function

    Private Shared Function ResultType(mi As MemberInfo) As Type
        Select Case mi.MemberType
            Case MemberTypes.Method
                Return DirectCast(mi, MethodInfo).ReturnType
            Case MemberTypes.Property
                Return DirectCast(mi, PropertyInfo).PropertyType
            Case MemberTypes.Field
                Return DirectCast(mi, FieldInfo).FieldType
        End Select
        ' Constructors, events and nested types give Nothing.
        Return Nothing
    End Function

    ''' <summary>
    ''' The members of mis that the arguments fit, generic method definitions made with type
    ''' arguments taken from the arguments' types; an argument of a host type gives the next
    ''' _TypeProxy, its VT going into typemap at the proxy's index.
    ''' </summary>
    Private Function Instantiate(sc As _SearchCriteria, mis As IEnumerable(Of MemberInfo), ts() As Type, hostvts() As Integer, ByRef typemap As Integer()) As MemberInfo()
        ' One proxy slot per argument position, shared by every candidate, so a host-typed
        ' argument adds one proxy and one typemap entry however many generic overloads use it.
        Dim proxies(ts.Length - 1) As Type
        Dim result As New List(Of MemberInfo)
        For Each mi In mis
            Dim method = TryCast(mi, MethodInfo)
            ' Non-generic members and already constructed methods are only matched, never
            ' instantiated.
            If method Is Nothing OrElse Not method.IsGenericMethodDefinition Then
                If sc.Match(mi) Then result.Add(mi)
                Continue For
            End If
            Dim targs = method.GetGenericArguments()
            Dim inferred(targs.Length - 1) As Type
            Dim params = method.GetParameters()
            ' Only positions that have both an argument and a parameter take part in inference.
            For i = 0 To Math.Min(ts.Length, params.Length) - 1
                Dim argtype = ts(i)
                ' A proxy stands in only when the parameter is itself a type parameter; a host
                ' type nested in a generic parameter type infers from Object.
                If hostvts(i) <> 0 AndAlso params(i).ParameterType.IsGenericParameter Then
                    If proxies(i) Is Nothing Then
                        Dim proxyindex = If(typemap Is Nothing, 0, typemap.Length)
                        proxies(i) = _TypeProxy.GetNextProxyType(proxyindex)
                        ' The typemap is resized to the proxy index after GetNextProxyType, and
                        ' the host VT goes into its last slot.
                        ReDim Preserve typemap(proxyindex - 1)
                        typemap(proxyindex - 1) = hostvts(i)
                    End If
                    argtype = proxies(i)
                End If
                Infer(params(i).ParameterType, argtype, inferred)
            Next
            ' A type parameter that no argument fixes, such as one used only in the return type,
            ' leaves the method out.
            If inferred.All(Function(t) t IsNot Nothing) Then
                Try
                    ' MakeGenericMethod throws ArgumentException when the inferred types break a
                    ' constraint; the method is then skipped.
                    Dim instance = method.MakeGenericMethod(inferred)
                    If sc.Match(instance) Then result.Add(instance)
                Catch ex As ArgumentException
                    ' The inferred types break the method's constraints.
                End Try
            End If
        Next
        Return result.ToArray()
    End Function

    Private Shared Sub Infer(paramtype As Type, argtype As Type, inferred() As Type)
        ' A ByRef parameter infers from its element type.
        If paramtype.IsByRef Then paramtype = paramtype.GetElementType()
        If paramtype.IsGenericMethodParameter Then
            ' The first inference for a type parameter wins; a later conflicting one is ignored
            ' and left to Match.
            If inferred(paramtype.GenericParameterPosition) Is Nothing Then inferred(paramtype.GenericParameterPosition) = argtype
        ElseIf paramtype.IsArray AndAlso argtype.IsArray Then
            Infer(paramtype.GetElementType(), argtype.GetElementType(), inferred)
        ElseIf paramtype.IsGenericType AndAlso paramtype.ContainsGenericParameters Then
            Dim definition = paramtype.GetGenericTypeDefinition()
            ' Candidates are the argument type, then its interfaces, then its base classes; the
            ' first with the same generic definition wins.
            Dim candidates = {argtype}.Concat(argtype.GetInterfaces())
            Dim t = argtype.BaseType
            While t IsNot Nothing
                candidates = candidates.Append(t)
                t = t.BaseType
            End While
            Dim match = candidates.FirstOrDefault(Function(c) c.IsGenericType AndAlso c.GetGenericTypeDefinition() Is definition)
            If match IsNot Nothing Then
                ' Trace: a parameter IEnumerable(Of T) with an Integer array finds IEnumerable(Of
                ' Int32) among the array's interfaces, so T is Int32.
                For i = 0 To paramtype.GetGenericArguments().Length - 1
                    Infer(paramtype.GetGenericArguments()(i), match.GetGenericArguments()(i), inferred)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Late binding: the same search on the values' run-time types (the box's value's type, else
    ''' this type), then the member's InvokeMember. Hint gets the result's VT.
    ''' </summary>
    Public Function InvokeMember(Box As NetBoxImpl, Context As NetContextImpl, MemberName As String, InvokeKind As Short, ByRef Args() As NetBoxImpl, Names() As String, ByRef Hint As Integer, ByRef Ex As NetBoxImpl) As NetBoxImpl
        Try
            Dim value = NetBoxImpl.Value(Box)
            ' A Nothing value, as for a Shared call, searches this type; otherwise the value's
            ' run-time type decides.
            Dim typeimpl = If(value Is Nothing, Me, factoryimpl_.FindOrCreateNetTypeImpl(value.GetType()))
            ' Nothing and Type.Missing arguments search as Object.
            Dim ts = NetBoxImpl.Values(Args).Select(Function(v) If(v Is Nothing OrElse v Is Type.Missing, GetType(Object), v.GetType())).ToArray()
            ' A set's value is the last argument; the search goes without it.
            If (InvokeKind And 15) = 2 Then ts = ts.Take(ts.Length - 1).ToArray()
            Dim latebound As Boolean
            ' Run-time types are real .NET types, so every host VT is 0 and no proxies are made.
            Dim member = typeimpl.Bind(Context, MemberName, InvokeKind, ts, New Integer(ts.Length - 1) {}, Names, latebound)
            ' This also covers a late-bound miss; the exception is boxed into Ex below.
            If member Is Nothing Then Throw New MissingMemberException(typeimpl.Name(), MemberName)
            Dim byrefs As Integer
            Dim nullableresult As Boolean
            Dim result = member.InvokeMember(Box, InvokeKind, Args, byrefs, nullableresult, Ex)
            Dim resultvalue = NetBoxImpl.Value(result)
            ' Hint is left as it was when the result is Nothing.
            If resultvalue IsNot Nothing Then Hint = VTOf(resultvalue.GetType())
            Return result
        Catch exc As Exception
            ' Every failure, the member's own included, comes back boxed in Ex with a Nothing
            ' result.
            Ex = factoryimpl_.CreateBoxImpl(exc)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The operator method on either type that the operands fit or convert to; Nothing when there
    ''' is none.
    ''' </summary>
    Private Function FindOperator(opname As String, operands() As Type) As NetMemberImpl
        ' Operators declared on each distinct operand type are candidates.
        Dim candidates = operands.Distinct().SelectMany(Function(t) t.GetMethods(BindingFlags.Public Or BindingFlags.Static))
        ' The first candidate in reflection order that fits is taken, with no ranking; Decimal
        ' plus Integer fits Decimal's op_Addition because Decimal has op_Implicit from Int32.
        Dim op = candidates.FirstOrDefault(Function(m) m.Name = opname AndAlso m.GetParameters().Length = operands.Length AndAlso
            m.GetParameters().Select(Function(p, i) IsAssignableFrom(p.ParameterType, operands(i)) OrElse IsConvertableFrom(p.ParameterType, operands(i))).All(Function(fits) fits))
        Return If(op Is Nothing, Nothing, New NetMemberImpl(factoryimpl_, type_, typemap_, op, False))
    End Function

    Public Function ValidateMonadicOp(Opnum As Integer) As NetMemberImpl
        ' Opnum 0 is negation, 1 unary plus, 2 ones' complement; above 2 gives Nothing.
        If Opnum > 2 Then Return Nothing
        Return FindOperator({"op_UnaryNegation", "op_UnaryPlus", "op_OnesComplement"}(Opnum), {type_})
    End Function

    Public Function ValidateDyadicOp(Opnum As Integer, NetType As NetTypeImpl, VT As Integer) As NetMemberImpl
        If Opnum >= opnames_.Length Then Return Nothing
        ' Without a NetTypeImpl, the right operand's type comes from its VT, e.g. 5 gives Double.
        Return FindOperator(opnames_(Opnum), {type_, If(NetType Is Nothing, TypeOfVT(VT), NetType.type_)})
    End Function

#End Region

#Region "Values"

    ''' <summary>
    ''' castop: 0 CType, 1 DirectCast, 2 TryCast.
    ''' </summary>
    Public Function BoxCast(Box As NetBoxImpl, castop As Short) As NetBoxImpl
        ' A _DynamicArray is unwrapped first, so casting it to an array type works on its values
        ' array.
        Dim value = TryComCast(NetBoxImpl.Value(Box), type_)
        Select Case castop
            Case 0
                value = _Binder.Convert(value, type_)
            Case 1
                ' DirectCast lets Nothing through and converts nothing; a value of the wrong type
                ' throws.
                If value IsNot Nothing AndAlso Not type_.IsInstanceOfType(value) Then
                    Throw New InvalidCastException($"Unable to cast object of type '{value.GetType().FullName}' to type '{type_.FullName}'.")
                End If
            Case 2
                ' IsInstanceOfType is False for Nothing, so Nothing stays Nothing.
                If Not type_.IsInstanceOfType(value) Then value = Nothing
        End Select
        Return factoryimpl_.CreateBoxImpl(value)
    End Function

    Public Sub WrapAsNullable(Box As NetBoxImpl)
        Dim underlying = GetNullableUnderlyingType(type_)
        ' A box holding Nothing stays Nothing; any other value is converted to the underlying
        ' type, e.g. a Short for Nullable(Of Integer) becomes an Integer.
        If underlying IsNot Nothing AndAlso Box.GetValueRaw() IsNot Nothing Then Box.SetValue(_Binder.Convert(Box.GetValueRaw(), underlying))
    End Sub

    ''' <summary>
    ''' A new array of this element type with the given lengths, stored into the box.
    ''' </summary>
    Public Sub RedimArray(Box As NetBoxImpl, Lengths() As Integer)
        ' Lengths {3, 4} give a new zero-based 3 by 4 array; the box's old contents are not kept.
        Box.SetValue(Array.CreateInstance(type_, Lengths))
    End Sub

#End Region

#Region "Delegates"

    ''' <summary>
    ''' No EventBox: this delegate type's delegate for the host's procedure (AddressOf). With an
    ''' EventBox: moves the host's handler of this type's Shared event.
    ''' </summary>
    Public Function ManageNetDelegates(ByRef Box As NetBoxImpl, ComDelegate As IntPtr, EventBox As NetBoxImpl) As NetBoxImpl
        ' The factory makes one delegate per delegate type and host procedure and reuses it.
        If EventBox Is Nothing Then Return factoryimpl_.CreateBoxImpl(factoryimpl_.GetNetDelegate(type_, ComDelegate))
        ' Both objects Nothing mean a Shared event; ComDelegate 0 only removes that procedure's
        ' handlers and gives Nothing.
        Return factoryimpl_.MoveHandler(Nothing, Nothing, DirectCast(EventBox.GetValueRaw(), EventInfo), ComDelegate)
    End Function

    ''' <summary>
    ''' True when the handler's types or VTs take this delegate's Invoke parameters, same count.
    ''' </summary>
    Public Function ValidateDelegate(NetTypes() As NetTypeImpl, VTs() As Integer) As Boolean
        ' The delegate type's Invoke method carries its parameter list.
        Dim params = type_.GetMethod("Invoke").GetParameters()
        Dim hostvts() As Integer = Nothing
        Dim handlertypes = ArgTypes(NetTypes, VTs, hostvts)
        ' Each handler parameter must accept the delegate's parameter: an EventHandler fits a
        ' handler taking Object, Object, because Object takes EventArgs.
        Return handlertypes.Length = params.Length AndAlso params.Select(Function(p, i) IsAssignableFrom(handlertypes(i), p.ParameterType)).All(Function(fits) fits)
    End Function

#End Region

End Class
