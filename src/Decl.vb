' The interfaces through which the host (the Basic script engine) drives .NET, and ICOMCallback,
' through which the bridge calls the host back. Each member is the one its wrapper implements.

<Guid("0F1E2D3C-4B5A-1110-8A01-0C0D0E0F1001")>
Public Interface INetDef
End Interface

''' <summary>
''' The example host reads RuntimeVersion by casting the INetFactory it gets from NetUtil to this
''' interface.
''' </summary>
<Guid("0F1E2D3C-4B5A-1110-8A01-0C0D0E0F1002")>
Public Interface INetCore
    ReadOnly Property RuntimeVersion() As String
End Interface

<Guid("0F1E2D3C-4B5A-1110-8A01-0C0D0E0F1003")>
Public Interface INetFactory
    ''' <summary>
    ''' The example host calls this with Nothing as its final step, after Cleanup(True), and
    ''' attaches its own ICOMCallback through NetUtil.CreateFactory rather than through this method.
    ''' </summary>
    Sub AttachCallback(Callback As ICOMCallback)
    Function Cleanup([stop] As Boolean) As Boolean
    ''' <summary>
    ''' The box starts empty, and the host fills it with SetValue; the example's Box helper builds
    ''' every argument this way.
    ''' </summary>
    Function CreateBox() As INetBox
    Function CreateNetContext(Name As String) As INetContext
    ''' <summary>
    ''' CallMain later splits EntryPoint at its last dot into a type name and a method name:
    ''' "Example.Main" gives type Example and method Main.
    ''' </summary>
    Function CreateNetDllName(ProjectPath As String, CompileId As String, LibName As String, References As String, WWVersion As String, EntryPoint As String, Debug As Boolean, CodeId As Integer) As INetDllName
    Function GetAssemblyName(Path As String, AppDir As String) As String
    Function LoadAssembly(AssemblyName As String) As INetBox
    Function LoadAssemblyFile(Path As String) As INetBox
    ''' <summary>
    ''' Takes the same INetDllName that Compile was called on, and the example then passes that name
    ''' again to CallMain on the returned box.
    ''' </summary>
    Function LoadAssemblyCompiledDll(DllName As INetDllName) As INetBox
    Sub UnloadAssemblyCompiledDll(DllName As INetDllName)
    ' vt: see INetType.VT.
    Function CreateAliasNetType(name As String, vbalias As String, vt As Integer) As INetType
    Function CreateCOMException(err As Integer, source As String, message As String, helpfile As String, context As Integer) As INetBox
    ''' <summary>
    ''' The example passes the returned path to AssemblyName.GetAssemblyName, so the result is the
    ''' path of an assembly file.
    ''' </summary>
    Function COMInteropPath(typelib As ComTypes.ITypeLib, name As String) As String
    Function FirePendingEvent() As Boolean
    Function GetException(hresult As Integer, errinfo As IntPtr) As INetBox
    ''' <summary>
    ''' In the example, punk is a host procedure number (2), and calls made through the returned box
    ''' reach Host.Invoke with that Target: CompareTo with Box(3) runs 3.CompareTo(5) in the host
    ''' and gives -1.
    ''' </summary>
    Function ModuleCast(punk As IntPtr, Type As INetType) As INetBox
    Function GetInitData() As Object
    Function CreateDynamic(names As String, Args() As INetBox) As INetBox
    Function IsTokenAllowed(name As String) As Boolean
End Interface

<Guid("0F1E2D3C-4B5A-1110-8A01-0C0D0E0F1004")>
Public Interface INetContext
    Sub AttachParent(ParentContext As INetContext)
    ' Sys and User both 0 removes the assembly.
    Function AddAssembly(Sys As Short, User As Short, AssemblyBox As INetBox) As Boolean
    ''' <summary>
    ''' Once System.Text is imported, ResolveNetType finds StringBuilder by its short name.
    ''' </summary>
    Function AddImport(Prefix As String) As Boolean
    ' Flags: 1 namespaces, 2 types. Lists: one name a line (vbCrLf), sorted.
    Function NetNames(Flags As Integer, Prefix As String) As String
    ''' <summary>
    ''' Matches is an output that the example's Resolve helper ignores. Names may be short through
    ''' an import ("StringBuilder"), VB generic syntax ("List(Of Integer)"), a VB keyword
    ''' ("Integer") or fully qualified.
    ''' </summary>
    Function ResolveNetType(Name As String, ByRef Matches As Integer) As INetType
    Sub ClearCaches()
    Function GAC() As String
End Interface

<Guid("0F1E2D3C-4B5A-1110-8A01-0C0D0E0F1005")>
Public Interface INetType
    Function Name() As String
    ' VT (VarEnum): Boolean 11, Byte 17, SByte 16, Short 2, UShort 18, Integer 3, UInteger 19,
    ' Long 20, ULong 21, Single 4, Double 5, Decimal 14, Date 7, String 8, Object 12, else 0.
    Function VT() As Integer
    Sub SetTypeDesc(TypeDesc As Integer)
    Function Createable() As Boolean
    Function vbAlias() As String
    ' InvokeKind: low four bits 1 = call or get, 2 = set, 3 = New; flag 32 = Shared (no target).
    Function InvokeMember(Box As INetBox, Context As INetContext, MemberName As String, InvokeKind As Short, ByRef Args() As INetBox, Names() As String, ByRef Hint As Integer, ByRef Ex As INetBox) As INetBox
    Function Keywords() As String
    ' VTs: 6 searches as Decimal, 0/1/9/12/13 as Object, 26 an AddressOf argument (_Delegate),
    ' any other non-intrinsic code a host type (Object, or a _TypeProxy type argument).
    Function Validate(Context As INetContext, MemberName As String, InvokeKind As Short, NetTypes() As INetType, VTs() As Integer, Names() As String, ByRef LateBound As Boolean) As INetMember
    Function IsA(NetType As INetType) As Boolean
    Function AssemblyQualifiedName() As String
    Function BoxedType() As INetBox
    ' castop: 0 CType, 1 DirectCast, 2 TryCast.
    Function BoxCast(Box As INetBox, castop As Short) As INetBox
    Sub RedimArray(Box As INetBox, Lengths() As Integer)
    ''' <summary>
    ''' The example calls this with Box Nothing and host procedure 1 to get a handler of this
    ''' delegate type, then attaches it with INetBox.AddRemoveHandler, so raising the event reaches
    ''' Host.Invoke with Target 1.
    ''' </summary>
    Function ManageNetDelegates(ByRef Box As INetBox, ComDelegate As IntPtr, EventBox As INetBox) As INetBox
    Function CreateArrayType(Rank As Integer) As INetType
    Function LookupName() As String
    Function NullableVT() As Integer
    Function GetEventInfo(EventName As String) As INetBox
    Function IsInterface() As Boolean
    Function GetInterface(Index As Integer) As INetType
    Function GetNestedType(TypeName As String) As INetType
    Function EnumVT() As Integer
    Function ValidateDelegate(NetTypes() As INetType, VTs() As Integer) As Boolean
    Function VBName() As String
    Sub WrapAsNullable(Box As INetBox)
    ' NetKind: 0 class, 1 structure, 2 enum, 3 interface, 4 delegate, 5 module.
    Function NetKind() As Short
    Function IsConvertableFrom(NetType As INetType) As Boolean
    ' Opnum: see INetBox.ExecMonadicOp and INetBox.ExecDyadicOp.
    Function ValidateMonadicOp(Opnum As Integer) As INetMember
    Function ValidateDyadicOp(Opnum As Integer, NetType As INetType, VT As Integer) As INetMember
End Interface

<Guid("0F1E2D3C-4B5A-1110-8A01-0C0D0E0F1006")>
Public Interface INetMember
    Function Name() As String
    Function ResultNetType(IsSet As Boolean, ByRef Dim_ As Short, ByRef VT As Integer) As INetType
    ''' <summary>
    ''' Ex receives the exception as a box instead of the call raising it. The example rethrows it
    ''' with ThrowException, which is how Integer.Parse("x") reaches its Catch. ByRefs and
    ''' NullableResult are outputs the example ignores.
    ''' </summary>
    Function InvokeMember(Box As INetBox, invokekind As Short, ByRef Args() As INetBox, ByRef ByRefs As Integer, ByRef NullableResult As Boolean, ByRef Ex As INetBox) As INetBox
    Function IsMethod() As Boolean
    Function ParamterNetType(Index As Short) As INetType
End Interface

<Guid("0F1E2D3C-4B5A-1110-8A01-0C0D0E0F1007")>
Public Interface INetBox
    ''' <summary>
    ''' NetBoxImpl.GetValue returns a Char as a String and an enum as its underlying number;
    ''' GetValueRaw returns the value unchanged.
    ''' </summary>
    Function GetValue() As Object
    Sub SetValue(value As Object)
    Function IsArray() As Boolean
    Function IsComObject() As Boolean
    Function IsError() As Boolean
    Function IsMissing() As Boolean
    Function IsNothing() As Boolean
    ''' <summary>
    ''' False for Nothing, for value types and for String.
    ''' </summary>
    Function IsReference() As Boolean
    Function IsString() As Boolean
    ' Dimensions counted from 1.
    Function GetLBound(i As Short) As Integer
    ''' <summary>
    ''' Counted from 1, like GetLBound.
    ''' </summary>
    Function GetUBound(i As Short) As Integer
    ' Opnum, monadic: 0 negate (op_UnaryNegation), 1 plus (op_UnaryPlus), 2 Not (op_OnesComplement).
    Function ExecMonadicOp(Opnum As Short) As INetBox
    ' Opnum, dyadic (also ExecBooleanOp, ExecAssignOp and INetType.ValidateDyadicOp):
    ' 0 + op_Addition, 1 - op_Subtraction, 2 * op_Multiply, 3 / op_Division, 4 \ op_IntegerDivision,
    ' 5 Mod op_Modulus, 6 ^ op_Exponent, 7 & op_Concatenate, 8 And op_BitwiseAnd, 9 Or op_BitwiseOr,
    ' 10 Xor op_ExclusiveOr, 11 << op_LeftShift, 12 >> op_RightShift, 13 = op_Equality,
    ' 14 <> op_Inequality, 15 < op_LessThan, 16 <= op_LessThanOrEqual, 17 > op_GreaterThan,
    ' 18 >= op_GreaterThanOrEqual, 19 Like op_Like, 20 Is, 21 IsNot (reference tests).
    Function ExecDyadicOp(Opnum As Short, Box As INetBox) As INetBox
    ''' <summary>
    ''' The Dyadic result is converted with CBool, so it uses the same opnums as ExecDyadicOp.
    ''' </summary>
    Function ExecBooleanOp(Opnum As Short, Box As INetBox) As Boolean
    ''' <summary>
    ''' Replaces the box's own value with the result. In the example's sum, opnum 0 runs 0+1, +2,
    ''' +3, +4 and ends at 10.
    ''' </summary>
    Sub ExecAssignOp(Opnum As Short, Box As INetBox)
    ''' <summary>
    ''' Uses CStr, where ToString uses the value's own ToString and gives "" for Nothing.
    ''' </summary>
    Function ToString2() As String
    ''' <summary>
    ''' Disposes the held value when it is IDisposable; the box itself stays usable.
    ''' </summary>
    Sub Dispose()
    Function GetTypeName(Raw As Boolean) As String
    ''' <summary>
    ''' Returns a box of the element. GetIndexed2 also remembers the array and the indexes so that
    ''' the element can be written back.
    ''' </summary>
    Function GetIndexed(indexes() As Integer) As INetBox
    Sub SetIndexed(indexes() As Integer, Box As INetBox)
    Function GetRank() As Integer
    ''' <summary>
    ''' The example's For Each loop calls GetEnumerator once, then EnumeratorMoveNext and
    ''' EnumeratorCurrent on the returned box until MoveNext gives False.
    ''' </summary>
    Function GetEnumerator() As INetBox
    Sub EnumeratorReset()
    Function EnumeratorMoveNext() As Boolean
    Function EnumeratorCurrent() As INetBox
    Function Copy() As INetBox
    Sub AddRemoveHandler(EventInfoBox As INetBox, NetDelegateBox As INetBox, Add As Boolean)
    Function GetNetType() As INetType
    Function GetEventInfo(EventName As String) As INetBox
    Sub ReleaseNetDelegates()
    ''' <summary>
    ''' Returns "" when the entry point ran, and otherwise the text of the error.
    ''' </summary>
    Function CallMain(DllName As INetDllName) As String
    Sub ThrowException()
    Function ManageNetDelegates(ByRef Box As INetBox, ComDelegate As IntPtr, EventBox As INetBox) As INetBox
    Function AsNetType() As INetType
    Function GetIndexed2(indexes() As Integer) As INetBox
    Function IsDynamic() As Boolean
    Function GetDynamic() As INetBox
    Function GetDynamicField(FieldName As String) As INetBox
    Function GetDynamicIndexed(Index As Integer) As INetBox
    Function GetDynamicLength() As Integer
    Function GetDynamicNames() As String
    Sub SetDynamicField(FieldName As String, Box As INetBox)
    ''' <summary>
    ''' Strings are shown in quotes with inner quotes doubled, dates between # signs, and Nothing as
    ''' the word Nothing.
    ''' </summary>
    Function Formatted() As String
    Function GetElementNetType() As INetType
    Function AsArray() As INetBox
    Function GetValueRaw() As Object
    Function GetExceptionDesc() As String
    Function GetStringBuilderCapacity() As Integer
    Sub SetStringBuilderValue(Value As String)
    Function Format(Style As String) As String
End Interface

<Guid("0F1E2D3C-4B5A-1110-8A01-0C0D0E0F1008")>
Public Interface INetDllName
    Function DllName() As String
    Function ProjectPath() As String
    Function CompileId() As String
    Function LibName() As String
    Function References() As String
    Function WWVersion() As String
    Function EntryPoint() As String
    Function Debug() As Boolean
    Function CodeId() As Integer
    ''' <summary>
    ''' Returns the error text, or "" on success; the example prints it only when it is not empty.
    ''' </summary>
    Function Compile(Sources() As String, FileNames() As String) As String
    Function CompiledExists() As Boolean
End Interface

<Guid("0F1E2D3C-4B5A-1110-8A01-0C0D0E0F1009")>
Public Interface ICOMCallback
    Sub DebugClear()
    Sub DebugPrint(Text As String)
    Sub DebugPrintLine()
    ''' <summary>
    ''' Target names the host procedure to run. Args are boxed, and the host may return Nothing, as
    ''' the example's Sub OnChanged does.
    ''' </summary>
    Function Invoke(Target As IntPtr, Name As String, Args() As INetBox) As INetBox
End Interface
