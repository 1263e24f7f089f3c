''' <summary>
''' The factory's own state: the init data, the host's callback, the type cache, the delegates made
''' for the host and the handlers attached for it, and the sandbox.
''' </summary>
<Guid("D835F84A-CAE6-482b-895F-91A3CCF9E999")>
Public Class NetFactoryImpl
    Inherits MarshalByRefObject

    Private netutil_ As NetUtil
    Private initdata_ As Object
    Private appdomain_ As _AppDomain
    Private callbackimpl_ As ComCallbackImpl
    Private types_ As New Dictionary(Of Type, NetTypeImpl)
    Private delegates_ As New Dictionary(Of _DelegateTarget, [Delegate])
    ' Handlers attached for the host: (object, or Nothing for a Shared event; event; delegate).
    Private handlers_ As New List(Of Tuple(Of Object, EventInfo, [Delegate]))
    ' Sandbox: blocked namespaces and types, from init data that is a String.
    Private blocked_ As New List(Of String)

    Public Sub New(netutil As NetUtil, initdata As Object)
        netutil_ = netutil
        initdata_ = initdata
        If TypeOf initdata Is String Then
            For Each line In Split(CStr(initdata), vbCrLf)
                If line.Trim() <> "" Then blocked_.Add(line.Trim())
            Next
        End If
    End Sub

    Public ReadOnly Property NetUtil As NetUtil
        Get
            Return netutil_
        End Get
    End Property

    Public Sub CreateAppDomain(appdom As AppDomain)
        appdomain_ = New _AppDomain(Me, appdom)
        appdomain_.EnableAssemblyResolve(True)
    End Sub

    Friend Sub AttachCallbackImpl(cbkimpl As ComCallbackImpl)
        callbackimpl_ = cbkimpl
    End Sub

    Public Function GetInitData() As Object
        Return initdata_
    End Function

    Public Function CreateBoxImpl(Optional value As Object = Nothing) As NetBoxImpl
        Return New NetBoxImpl(Me, value)
    End Function

    Public Function CreateNetContextImpl(Name As String) As NetContextImpl
        Return New NetContextImpl(Me, Name)
    End Function

    ''' <summary>
    ''' One NetTypeImpl per Type; a typemap that changes the type under Deproxy goes with a type of
    ''' its own.
    ''' </summary>
    Public Function FindOrCreateNetTypeImpl(type As Type, Optional typemap As Integer() = Nothing) As NetTypeImpl
        If type Is Nothing Then Return Nothing
        If typemap IsNot Nothing AndAlso NetTypeImpl.Deproxy(type, typemap) IsNot type Then Return New NetTypeImpl(Me, type, typemap)
        Dim typeimpl As NetTypeImpl = Nothing
        If Not types_.TryGetValue(type, typeimpl) Then
            typeimpl = New NetTypeImpl(Me, type, Nothing)
            types_(type) = typeimpl
        End If
        Return typeimpl
    End Function

    Public Function CreateAliasNetType(name As String, vbalias As String, vt As Integer) As NetTypeImpl
        Dim type = System.Type.GetType(name, False, True)
        If type Is Nothing Then
            type = AppDomain.CurrentDomain.GetAssemblies().Select(Function(asm) asm.GetType(name, False, True)).FirstOrDefault(Function(t) t IsNot Nothing)
        End If
        Dim typeimpl = FindOrCreateNetTypeImpl(type)
        If typeimpl IsNot Nothing Then typeimpl.SetAlias(vbalias, vt)
        Return typeimpl
    End Function

    Public Function LoadAssembly(AssemblyName As String) As NetBoxImpl
        Return CreateBoxImpl(Assembly.Load(AssemblyName))
    End Function

    Public Function LoadAssemblyFile(Path As String) As NetBoxImpl
        Return CreateBoxImpl(Assembly.LoadFrom(Path))
    End Function

    ''' <summary>
    ''' The full assembly name of the file; a relative Path is taken from AppDir.
    ''' </summary>
    Public Function GetAssemblyName(Path As String, AppDir As String) As String
        If Not IO.Path.IsPathRooted(Path) Then Path = IO.Path.Combine(AppDir, Path)
        Return AssemblyName.GetAssemblyName(Path).FullName
    End Function

    Public Function LoadAssemblyCompiledDll(DllName As INetDllName) As NetBoxImpl
        Return appdomain_.LoadAssemblyCompiledDll(DllName, callbackimpl_)
    End Function

    Public Sub UnloadAssemblyCompiledDll(DllName As INetDllName)
        appdomain_.UnloadAssemblyCompiledDll(DllName)
    End Sub

    Public Function COMInteropPath(typelib As ComTypes.ITypeLib, name As String) As String
        Return appdomain_.COMInteropPath(typelib, name)
    End Function

    Public Function CreateCOMException(err As Integer, source As String, message As String, helpfile As String, context As Integer) As NetBoxImpl
        Dim ex As New COMException(message, err)
        ex.Source = source
        ex.HelpLink = helpfile & "#" & context
        Return CreateBoxImpl(ex)
    End Function

    Public Function GetException(hresult As Integer, errinfo As IntPtr) As NetBoxImpl
        Return CreateBoxImpl(Marshal.GetExceptionForHR(hresult, errinfo))
    End Function

    ''' <summary>
    ''' The host object punk seen as the interface typeimpl: each call goes to the host.
    ''' </summary>
    Public Function ModuleCast(punk As IntPtr, typeimpl As NetTypeImpl) As NetBoxImpl
        Dim proxy = DirectCast(DispatchProxy.Create(typeimpl.SysType, GetType(_ModuleProxy)), _ModuleProxy)
        proxy.factoryimpl_ = Me
        proxy.punk_ = punk
        Return CreateBoxImpl(proxy)
    End Function

    ''' <summary>
    ''' Calls the host's procedure Target and converts its answer to returntype.
    ''' </summary>
    Friend Function InvokeHost(Target As IntPtr, Name As String, returntype As Type, Args() As Object) As Object
        Dim cbkimpl = callbackimpl_
        Dim result = If(cbkimpl Is Nothing, Nothing, cbkimpl.Invoke(Target, Name, Args))
        If returntype Is GetType(Void) Then Return Nothing
        Return _Binder.Convert(result, returntype)
    End Function

    ''' <summary>
    ''' The delegate of handlertype that calls the host's procedure ComDelegate, made once per
    ''' _DelegateTarget.
    ''' </summary>
    Friend Function GetNetDelegate(handlertype As Type, ComDelegate As IntPtr) As [Delegate]
        Dim target As New _DelegateTarget(handlertype, ComDelegate)
        Dim netdelegate As [Delegate] = Nothing
        If Not delegates_.TryGetValue(target, netdelegate) Then
            Dim params = target.MethodInfo.GetParameters().Select(Function(p) Expression.Parameter(p.ParameterType, p.Name)).ToArray()
            Dim args = Expression.NewArrayInit(GetType(Object), params.Select(Function(p) Expression.Convert(p, GetType(Object))))
            Dim returntype = target.MethodInfo.ReturnType
            Dim body As Expression = Expression.Call(Expression.Constant(Me), GetType(NetFactoryImpl).GetMethod("InvokeHost", BindingFlags.NonPublic Or BindingFlags.Instance),
                Expression.Constant(ComDelegate), Expression.Constant(Nothing, GetType(String)), Expression.Constant(returntype, GetType(Type)), args)
            If returntype IsNot GetType(Void) Then body = Expression.Convert(body, returntype)
            netdelegate = Expression.Lambda(handlertype, body, params).Compile()
            delegates_(target) = netdelegate
        End If
        Return netdelegate
    End Function

    Friend Sub AddRemoveHandler(obj As Object, ei As EventInfo, netdelegate As [Delegate], add As Boolean)
        If add Then
            ei.AddEventHandler(obj, netdelegate)
            handlers_.Add(Tuple.Create(obj, ei, netdelegate))
        Else
            ei.RemoveEventHandler(obj, netdelegate)
            ' .NET detaches one of the same handler a removal: one record goes.
            Dim index = handlers_.FindIndex(Function(h) h.Item1 Is obj AndAlso h.Item2.Equals(ei) AndAlso h.Item3 Is netdelegate)
            If index >= 0 Then handlers_.RemoveAt(index)
        End If
    End Sub

    ''' <summary>
    ''' Moves the host's handler ComDelegate for the event from one object to another (Nothing for a
    ''' Shared event); ComDelegate 0 only removes the event's handlers. Gives the delegate's box.
    ''' </summary>
    Friend Function MoveHandler(fromobj As Object, toobj As Object, ei As EventInfo, ComDelegate As IntPtr) As NetBoxImpl
        Dim netdelegate = If(ComDelegate = IntPtr.Zero, Nothing, GetNetDelegate(ei.EventHandlerType, ComDelegate))
        RemoveHandlers(Function(h) h.Item1 Is fromobj AndAlso h.Item2.Equals(ei) AndAlso (netdelegate Is Nothing OrElse h.Item3 Is netdelegate))
        If netdelegate Is Nothing Then Return Nothing
        AddRemoveHandler(toobj, ei, netdelegate, True)
        Return CreateBoxImpl(netdelegate)
    End Function

    ''' <summary>
    ''' Removes the attached handlers that match; True when there were any.
    ''' </summary>
    Private Function RemoveHandlers(match As Predicate(Of Tuple(Of Object, EventInfo, [Delegate]))) As Boolean
        Dim released = handlers_.FindAll(match)
        For Each h In released
            AddRemoveHandler(h.Item1, h.Item2, h.Item3, False)
        Next
        Return released.Count > 0
    End Function

    Friend Function ReleaseHandlers(obj As Object) As Boolean
        Return RemoveHandlers(Function(h) h.Item1 Is obj)
    End Function

    Public Function FirePendingEvent() As Boolean
        Return callbackimpl_ IsNot Nothing AndAlso callbackimpl_.FirePendingEvent()
    End Function

    ''' <summary>
    ''' Removes every handler attached for the host, empties the delegate cache and the pending
    ''' events; with stop also ends assembly resolving. True when anything was released.
    ''' </summary>
    Public Function Cleanup([stop] As Boolean) As Boolean
        Dim released = delegates_.Count > 0
        If RemoveHandlers(Function(h) True) Then released = True
        delegates_.Clear()
        If callbackimpl_ IsNot Nothing AndAlso callbackimpl_.ClearPending() Then released = True
        If [stop] Then appdomain_.EnableAssemblyResolve(False)
        Return released
    End Function

    ''' <summary>
    ''' Writes values back into the ByRef boxes: bit i of ByRefs marks Args(i); Integer.MinValue
    ''' marks all. An extension method's values start with its target.
    ''' </summary>
    Public Sub CopyBack(Args() As NetBoxImpl, values() As Object, ByRefs As Integer, extension As Boolean)
        If Args Is Nothing OrElse values Is Nothing Then Return
        Dim offset = If(extension, 1, 0)
        For i = 0 To Math.Min(UBound(Args), UBound(values) - offset)
            If Args(i) IsNot Nothing AndAlso ((ByRefs And Integer.MinValue) <> 0 OrElse (i < 31 AndAlso (ByRefs And (1 << i)) <> 0)) Then
                Args(i).SetValue(values(i + offset))
            End If
        Next
    End Sub

    Friend Function WrapArray(values() As Object) As Object
        Return New _DynamicArray(Me, values)
    End Function

    Friend Function WrapObject(value As Object) As Object
        If TypeOf value Is Object() Then Return WrapArray(DirectCast(value, Object()))
        Return value
    End Function

    ''' <summary>
    ''' No names: a _DynamicArray of the values. Else an ExpandoObject with one field a name (one a
    ''' line) set from Args in order.
    ''' </summary>
    Public Function CreateDynamic(names As String, Args() As NetBoxImpl) As NetBoxImpl
        Dim values = NetBoxImpl.Values(Args)
        If String.IsNullOrEmpty(names) Then Return CreateBoxImpl(_DynamicArray.Create(Me, values))
        Dim expando As IDictionary(Of String, Object) = New ExpandoObject()
        Dim fields = Split(names, vbCrLf)
        For i = 0 To UBound(fields)
            If fields(i) <> "" Then expando(fields(i)) = If(i <= UBound(values), WrapObject(values(i)), Nothing)
        Next
        Return CreateBoxImpl(expando)
    End Function

#Region "Sandbox"

    Private Function IsBlocked(name As String) As Boolean
        Return blocked_.Exists(Function(b) String.Equals(name, b, StringComparison.OrdinalIgnoreCase) OrElse name.StartsWith(b & ".", StringComparison.OrdinalIgnoreCase))
    End Function

    Private Function IsBlocked(type As Type) As Boolean
        ' A constructed generic type goes by its name without the "(Of ...)" part.
        Return type IsNot Nothing AndAlso IsBlocked(Split(NetTypeImpl.TypeName(type, False), "(Of ")(0))
    End Function

    Public Function IsTokenAllowed(name As String) As Boolean
        Return Not IsBlocked(name)
    End Function

    Public Function IsMemberAllowed(type As Type, member As MemberInfo) As Boolean
        Return Not (IsBlocked(type) OrElse IsBlocked(member.DeclaringType))
    End Function

    Public Function IsResultAllowed(obj As Object) As Boolean
        Return obj Is Nothing OrElse Not IsBlocked(obj.GetType())
    End Function

#End Region

End Class
