' Returns the CLR version string recorded in the image of the assembly that declares INetDef.
Imports System
Imports System.Reflection

Public Class NetDef : Implements INetDef : Implements INetCore

  Public ReadOnly Property RuntimeVersion() As String Implements INetCore.RuntimeVersion
    Get
      Return GetType(INetDef).Assembly.ImageRuntimeVersion
    End Get
  End Property

End Class 'NetDef
