' Exposes a COM-visible factory that passes most calls on to a NetFactoryImpl. It unwraps incoming
' interface arguments into their implementation objects and wraps returned implementations into
' COM-facing NetBox, NetType or NetContext objects. Instances come only from Wrap, and the
' constructor has the impl create its application domain. AttachCallback links a COM callback to
' the impl through a ComCallbackImpl. Passing Nothing later tears that link down and drops the
' impl, after which the forwarding members have nothing to call.
Imports System.Runtime.InteropServices

<Guid("D835F84A-CAE6-482b-895F-91A3CCF9E998")>
Public Class NetFactory
    Inherits NetDef
    Implements INetFactory

    ''' <summary>
    ''' Set by the constructor and cleared only when a callback is detached. Every forwarding member
    ''' dereferences it.
    ''' </summary>
    Private factoryimpl_ As NetFactoryImpl
    ''' <summary>
    ''' Kept so that a later AttachCallback(Nothing) can detach the same wrapper.
    ''' </summary>
    Private callback_ As ComCallback

    Private Sub New(factoryimpl As NetFactoryImpl)
        Me.factoryimpl_ = factoryimpl
        ' Each new wrapper makes the impl create an application domain, so wrapping one impl twice
        ' makes this call twice.
        factoryimpl_.CreateAppDomain(Nothing)
    End Sub

    Private Function Impl() As NetFactoryImpl
        Return factoryimpl_
    End Function

    Friend Shared Function Impl(Factory As INetFactory) As NetFactoryImpl
        If Factory Is Nothing Then
            Return Nothing
        End If
        ' CType to the class throws InvalidCastException for any INetFactory that Wrap did not
        ' create. Nothing maps to Nothing.
        Return CType(Factory, NetFactory).Impl
    End Function

    Friend Shared Function Wrap(factoryimpl As NetFactoryImpl) As INetFactory
        If factoryimpl Is Nothing Then
            Return Nothing
        End If
        Return New NetFactory(factoryimpl)
    End Function

    Friend Sub AttachCallback(Callback As ICOMCallback)
        If Callback IsNot Nothing Then
            ' The callback impl is bound to this factory's impl and given the wrapped COM callback
            ' before the impl registers it, so it is complete once registered.
            Dim cbkimpl As New ComCallbackImpl(factoryimpl_)
            callback_ = New ComCallback(Callback)
            cbkimpl.AttachCallback(callback_)
            factoryimpl_.AttachCallbackImpl(cbkimpl)
        Else
            ' Detaching with no callback attached does nothing. Otherwise the impl unregisters
            ' first, then the wrapper detaches and NetUtil drops the factory, and both references
            ' are released, which leaves this wrapper unusable.
            If callback_ IsNot Nothing Then
                factoryimpl_.AttachCallbackImpl(Nothing)
                callback_.Detach()
                factoryimpl_.NetUtil.DetachFactory()
                callback_ = Nothing
                factoryimpl_ = Nothing
            End If
        End If
    End Sub

    Private Sub INetFactory_AttachCallback(Callback As ICOMCallback) Implements INetFactory.AttachCallback
        Me.AttachCallback(Callback)
    End Sub

    Public Function Cleanup([stop] As Boolean) As Boolean Implements INetFactory.Cleanup
        Return factoryimpl_.Cleanup([stop])
    End Function

    Public Function CreateBox() As INetBox Implements INetFactory.CreateBox
        Return NetBox.Wrap(factoryimpl_.CreateBoxImpl())
    End Function

    Public Function CreateNetContext(Name As String) As INetContext Implements INetFactory.CreateNetContext
        Return NetContext.Wrap(factoryimpl_.CreateNetContextImpl(Name))
    End Function

    Public Function CreateNetDllName(ProjectPath As String, CompileId As String,
    LibName As String, References As String, WWVersion As String,
    EntryPoint As String, Debug As Boolean, CodeId As Integer) As INetDllName Implements INetFactory.CreateNetDllName
        ' Builds the name object directly without factoryimpl_, so this member still works after a
        ' detach.
        Return New NetDllName(ProjectPath, CompileId, LibName, References, WWVersion, EntryPoint, Debug, CodeId)
    End Function

    Public Function GetAssemblyName(Path As String, AppDir As String) As String Implements INetFactory.GetAssemblyName
        Return factoryimpl_.GetAssemblyName(Path, AppDir)
    End Function

    Public Function LoadAssembly(AssemblyName As String) As INetBox Implements INetFactory.LoadAssembly
        Return NetBox.Wrap(factoryimpl_.LoadAssembly(AssemblyName))
    End Function

    Public Function LoadAssemblyFile(Path As String) As INetBox Implements INetFactory.LoadAssemblyFile
        Return NetBox.Wrap(factoryimpl_.LoadAssemblyFile(Path))
    End Function

    Public Function LoadAssemblyCompiledDll(DllName As INetDllName) As INetBox Implements INetFactory.LoadAssemblyCompiledDll
        Return NetBox.Wrap(factoryimpl_.LoadAssemblyCompiledDll(DllName))
    End Function

    Public Sub UnloadAssemblyCompiledDll(DllName As INetDllName) Implements INetFactory.UnloadAssemblyCompiledDll
        factoryimpl_.UnloadAssemblyCompiledDll(DllName)
    End Sub

    Public Function CreateAliasNetType(name As String, vbalias As String, vt As Integer) As INetType Implements INetFactory.CreateAliasNetType
        Return NetType.Wrap(factoryimpl_.CreateAliasNetType(name, vbalias, vt))
    End Function

    Public Function CreateCOMException(err As Integer, source As String, message As String, helpfile As String, context As Integer) As INetBox Implements INetFactory.CreateCOMException
        Return NetBox.Wrap(factoryimpl_.CreateCOMException(err, source, message, helpfile, context))
    End Function

    Public Function COMInteropPath(typelib As ComTypes.ITypeLib, name As String) As String Implements INetFactory.COMInteropPath
        Return factoryimpl_.COMInteropPath(typelib, name)
    End Function

    Public Function FirePendingEvent() As Boolean Implements INetFactory.FirePendingEvent
        Return factoryimpl_.FirePendingEvent()
    End Function

    Public Function GetException(hresult As Integer, errinfo As IntPtr) As INetBox Implements INetFactory.GetException
        Return NetBox.Wrap(factoryimpl_.GetException(hresult, errinfo))
    End Function

    Public Function ModuleCast(punk As IntPtr, Type As INetType) As INetBox Implements INetFactory.ModuleCast
        ' The type is unwrapped to its implementation before it and the raw interface pointer
        ' reach the impl.
        Dim implType = NetType.Impl(Type)
        Return NetBox.Wrap(factoryimpl_.ModuleCast(punk, implType))
    End Function

    Public Function GetInitData() As Object Implements INetFactory.GetInitData
        Return factoryimpl_.GetInitData()
    End Function

    Public Function CreateDynamic(names As String, Args() As INetBox) As INetBox Implements INetFactory.CreateDynamic
        ' Each box in Args is unwrapped to its implementation, and the result is wrapped again for
        ' COM.
        Dim implArgs = NetBox.Impls(Args)
        Return NetBox.Wrap(factoryimpl_.CreateDynamic(names, implArgs))
    End Function

    Public Function IsTokenAllowed(name As String) As Boolean Implements INetFactory.IsTokenAllowed
        Return factoryimpl_.IsTokenAllowed(name)
    End Function

End Class
