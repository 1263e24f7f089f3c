Imports System.Runtime.InteropServices
Imports RT = System.Runtime
Imports SIO = System.IO
Imports SR = System.Reflection

<Guid("876B6B47-D19E-1110-90D8-EBE5403FFF72")>
Public Class NetContext : Inherits NetDef : Implements INetContext

#Region "Private"

 ' ================================================================================
 '
 ' NetContext is the user's workspace for .NET classes in WW code.  The associated
 ' factory is used to build (and find) individual instances of .NET classes.
 '
 ' ================================================================================

 Private contextimpl_ As NetContextImpl

 Private parentcontext_ As NetContext

 ''' <summary>
 ''' Private, so Wrap is the only way to build one, and it never passes Nothing. Every public member
 ''' can therefore call contextimpl_ directly.
 ''' </summary>
 Private Sub New(contextimpl As NetContextImpl)

  contextimpl_ = contextimpl

 End Sub

 Private Overloads Function Impl() As NetContextImpl

  Return contextimpl_

 End Function

 Friend Overloads Shared Function Impl(Context As INetContext) As NetContextImpl

  If Context Is Nothing Then
   Return Nothing
  Else
   ' DirectCast throws InvalidCastException if the context is some other INetContext
   ' implementation.
   Return DirectCast(Context, NetContext).Impl()
  End If

 End Function

 ''' <summary>
 ''' Nothing maps to Nothing, so callers need no separate null check.
 ''' </summary>
 Friend Overloads Shared Function Wrap(contextimpl As NetContextImpl) As INetContext

  If contextimpl Is Nothing Then
   Return Nothing
  Else
   Return New NetContext(contextimpl)
  End if

 End Function

#End Region

#Region "Public"

 Public Sub AddSystemAssemblies(UseWPF As Boolean)

  contextimpl_.AddSystemAssemblies(UseWPF)

 End Sub

 Public Sub AttachParent(ParentContext As INetContext) Implements INetContext.AttachParent

  ' Cleared first so that passing Nothing detaches any earlier parent.
  parentcontext_ = Nothing
  If ParentContext IsNot Nothing Then
   parentcontext_ = DirectCast(ParentContext, NetContext)
   ' A factory mismatch does not stop anything: the parent stays recorded and is still passed to
   ' the implementation below.
   If parentcontext_.Impl().GetFactoryImpl() IsNot contextimpl_.GetFactoryImpl() Then
    ' If we get here, someone in the WW Basic realm (kernel) has called a (DotNetNuke)
    ' routine that is supplying NetContext's in connection with two (or more) different
    ' WW Basic factories.  This cannot work (as is) and needs to be flagged/corrected.
    parentcontext_ = parentcontext_  ' <line to support debugger stopping here>
   End If
  End If
  ' Hands over the parent's implementation, or Nothing when detaching.
  contextimpl_.AttachParent(NetContext.Impl(ParentContext))

 End Sub

 Public Function AddAssembly(Sys As Short, User As Short, AssemblyBox As INetBox) As Boolean Implements INetContext.AddAssembly

  Return contextimpl_.AddAssembly(Sys, User, NetBox.Impl(AssemblyBox))

 End Function

 Public Function AddImport(Prefix As String) As Boolean Implements INetContext.AddImport

  Return contextimpl_.AddImport(Prefix)

 End Function

 Public Function NetNames(Flags As Integer, Prefix As String) As String Implements INetContext.NetNames

  Return contextimpl_.NetNames(Flags, Prefix)

 End Function

 Public Function ResolveNetType(Name As String, ByRef Matches As Integer) As INetType Implements INetContext.ResolveNetType

  Return NetType.Wrap(contextimpl_.ResolveNetTypeImpl(Name, Matches))

 End Function

 Public Sub ClearCaches() Implements INetContext.ClearCaches

  contextimpl_.ClearCaches()

 End Sub

 Public Function GAC() As String Implements INetContext.GAC

  Return contextimpl_.GAC()

 End Function

#End Region

End Class

Friend Class _AmbiguousType

 Public Sub New()

 End Sub

End Class
