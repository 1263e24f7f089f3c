' Stand-in for the type library importer, which .NET 10 does not have and no served package
' offers. It writes the interop assembly's frame (name, version, guid) and imports no type infos.

''' <summary>
''' Writes a type library's interop assembly.
''' </summary>
Friend NotInheritable Class TypeLibConverter

    ''' <summary>
    ''' Saves to path an assembly named "Interop." & name with the library's version and guid.
    ''' </summary>
    Public Shared Sub ConvertTypeLibToAssembly(typelib As ITypeLib, path As String, name As String)
        Dim attrptr As IntPtr
        typelib.GetLibAttr(attrptr)
        Dim attr = Marshal.PtrToStructure(Of TYPELIBATTR)(attrptr)
        typelib.ReleaseTLibAttr(attrptr)
        Dim asmname As New AssemblyName("Interop." & name) With {.Version = New Version(attr.wMajorVerNum, attr.wMinorVerNum, 0, 0)}
        Dim guidattr As New CustomAttributeBuilder(GetType(GuidAttribute).GetConstructor({GetType(String)}), {attr.guid.ToString()})
        Dim builder As New PersistedAssemblyBuilder(asmname, GetType(Object).Assembly, {guidattr})
        builder.DefineDynamicModule(asmname.Name)
        builder.Save(path)
    End Sub

End Class
