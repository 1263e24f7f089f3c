' Keeps, for one application domain, the assemblies loaded from raw bytes, so that its
' AssemblyResolve handler can return them by full name. Interop assemblies converted from COM type
' libraries and compiled dlls share one case-insensitive dictionary keyed by the caller's name.
' EnableAssemblyResolve(True) must run before ResolveAssembly is consulted. Loading a compiled dll
' also hooks its _Debug fields to the callback and passes the assembly to the factory.
Imports System
Imports System.Reflection
Imports System.Collections.Generic
Imports System.Runtime.InteropServices.ComTypes

Friend Class _AppDomain : Inherits MarshalByRefObject

  Public Sub New(factoryimpl As NetFactoryImpl, appdom As AppDomain)
    factoryimpl_ = factoryimpl
    ' With no domain given, the current domain is used and Name stays Nothing; only an explicit
    ' domain sets Name from its friendly name.
    If appdom Is Nothing Then
      appdomain_ = AppDomain.CurrentDomain
    Else
      appdomain_ = appdom
      name_ = appdomain_.FriendlyName
    End If
  End Sub

  Public ReadOnly Property Name() As String
    Get
      Return name_
    End Get
  End Property

  ''' <summary>
  ''' The path of the type library's interop assembly, made from the library when missing, loaded
  ''' and registered for ResolveAssembly under name.
  ''' </summary>
  Public Function COMInteropPath(typelib As ITypeLib, name As String) As String
    Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "FendaLin", "Interop." & name & ".dll")
    If Not IO.File.Exists(path) Then
      IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
      TypeLibConverter.ConvertTypeLibToAssembly(typelib, path, name)
    End If
    ' An assembly loaded from bytes has no location to be probed from, so this entry is what lets
    ' ResolveAssembly find it; an existing entry under the same name keeps its earlier assembly.
    If Not dynassembs_.ContainsKey(name) Then dynassembs_(name) = Assembly.Load(IO.File.ReadAllBytes(path))
    Return path
  End Function

  Public Sub EnableAssemblyResolve(enable As Boolean)
    If enable Then
      AddHandler appdomain_.AssemblyResolve, AddressOf ResolveAssembly
    Else
      RemoveHandler appdomain_.AssemblyResolve, AddressOf ResolveAssembly
    End If
  End Sub

  ''' <summary>
  ''' Loads the compiled dll, registers it for ResolveAssembly and points every public Shared _Debug
  ''' field in it at the host's immediate window.
  ''' </summary>
  Public Function LoadAssemblyCompiledDll(ByVal DllName As INetDllName, CallBackImpl As ComCallbackImpl) As NetBoxImpl
    Dim asm = Assembly.Load(IO.File.ReadAllBytes(IO.Path.Combine(DllName.ProjectPath, DllName.DllName & ".dll")))
    dynassembs_(DllName.DllName) = asm
    For Each t In asm.GetTypes()
      For Each fi In t.GetFields(BindingFlags.Public Or BindingFlags.Static)
        If fi.FieldType Is GetType(_Debug) Then fi.SetValue(Nothing, New _Debug(CallBackImpl))
      Next
    Next
    Return factoryimpl_.CreateBoxImpl(asm)
  End Function

  Public Sub UnloadAssemblyCompiledDll(ByVal DllName As INetDllName)
    ' Only drops the resolve entry; the assembly stays loaded in the domain.
    dynassembs_.Remove(DllName.DllName)
  End Sub

  Private Function ResolveAssembly(ByVal sender As Object, ByVal args As ResolveEventArgs) As Assembly
    ' A request for this library's own full name gets the executing assembly, before the dynamic
    ' entries are searched by exact full name.
    If args.Name = System.Reflection.Assembly.GetExecutingAssembly.FullName Then
      Return System.Reflection.Assembly.GetExecutingAssembly
    Else
      For Each pair As KeyValuePair(Of String, Assembly) In dynassembs_
        If pair.Value.FullName = args.Name Then
          Return pair.Value
        End If
      Next
      Return Nothing
    End If
  End Function

  Private factoryimpl_ As NetFactoryImpl
  Private appdomain_ As AppDomain
  Private name_ As String
  Private dynassembs_ As New Dictionary(Of String, Assembly)(StringComparer.OrdinalIgnoreCase)

End Class
