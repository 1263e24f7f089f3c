' Stand-in for a host's COM type library, which needs COM and is not on these machines. It gives
' its name and its attributes; nothing calls the other members.

''' <summary>
''' A COM type library made with a name, a guid and a version.
''' </summary>
Public Class TypeLib : Implements ITypeLib

    Private ReadOnly name_ As String
    Private ReadOnly attr_ As TYPELIBATTR

    Public Sub New(name As String, guid As Guid, major As Short, minor As Short)
        name_ = name
        attr_.guid = guid
        attr_.wMajorVerNum = major
        attr_.wMinorVerNum = minor
    End Sub

    ''' <summary>
    ''' Index -1 is the library itself: its name.
    ''' </summary>
    Public Sub GetDocumentation(index As Integer, ByRef strName As String, ByRef strDocString As String, ByRef dwHelpContext As Integer, ByRef strHelpFile As String) Implements ITypeLib.GetDocumentation
        If index <> -1 Then Throw New NotSupportedException()
        strName = name_
    End Sub

    ''' <summary>
    ''' A TYPELIBATTR in memory, which ReleaseTLibAttr frees.
    ''' </summary>
    Public Sub GetLibAttr(ByRef ppTLibAttr As IntPtr) Implements ITypeLib.GetLibAttr
        ppTLibAttr = Marshal.AllocHGlobal(Marshal.SizeOf(Of TYPELIBATTR)())
        Marshal.StructureToPtr(attr_, ppTLibAttr, False)
    End Sub

    Public Sub ReleaseTLibAttr(pTLibAttr As IntPtr) Implements ITypeLib.ReleaseTLibAttr
        Marshal.FreeHGlobal(pTLibAttr)
    End Sub

    Public Sub FindName(szNameBuf As String, lHashVal As Integer, ppTInfo() As ITypeInfo, rgMemId() As Integer, ByRef pcFound As Short) Implements ITypeLib.FindName
        Throw New NotSupportedException()
    End Sub

    Public Sub GetTypeComp(ByRef ppTComp As ITypeComp) Implements ITypeLib.GetTypeComp
        Throw New NotSupportedException()
    End Sub

    Public Sub GetTypeInfo(index As Integer, ByRef ppTI As ITypeInfo) Implements ITypeLib.GetTypeInfo
        Throw New NotSupportedException()
    End Sub

    Public Function GetTypeInfoCount() As Integer Implements ITypeLib.GetTypeInfoCount
        Throw New NotSupportedException()
    End Function

    Public Sub GetTypeInfoOfGuid(ByRef guid As Guid, ByRef ppTInfo As ITypeInfo) Implements ITypeLib.GetTypeInfoOfGuid
        Throw New NotSupportedException()
    End Sub

    Public Sub GetTypeInfoType(index As Integer, ByRef pTKind As TYPEKIND) Implements ITypeLib.GetTypeInfoType
        Throw New NotSupportedException()
    End Sub

    Public Function IsName(szNameBuf As String, lHashVal As Integer) As Boolean Implements ITypeLib.IsName
        Throw New NotSupportedException()
    End Function

End Class
