''' <summary>
''' Compiles Visual Basic source into a DLL inside a temp folder for each instance, then loads, runs
''' and unloads it, and checks the error text returned for bad code, a missing library and a missing
''' entry point. It also builds a COM interop assembly from a TypeLib and checks that a second
''' request returns the same file.
''' </summary>
Public Class CompileTests : Inherits BridgeTest

    ''' <summary>
    ''' The Guid name keeps the DLLs of separate test instances apart.
    ''' </summary>
    Private ReadOnly folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "fendalin-" & Guid.NewGuid().ToString("N"))

    Private Function DllName(entrypoint As String, Optional debug As Boolean = False) As INetDllName
        ' Every name shares module Hello and version 1.0 and has no libraries; only the entry
        ' point and debug flag change.
        Return Factory.CreateNetDllName(folder, "7", "Hello", "", "1.0", entrypoint, debug, 0)
    End Function

    ''' <summary>
    ''' The module declares a Debug field of FendaLin.Basic._Debug, so Print and Write reach the
    ''' host: Print ends its line, which TestHost writes as "|", giving hi 42|1.
    ''' </summary>
    Private Const Source As String = "Module Hello" & vbCrLf & "Public Debug As FendaLin.Basic._Debug" & vbCrLf &
        "Sub Main()" & vbCrLf & "Debug.Print(""hi "" & 6 * 7)" & vbCrLf & "Debug.Write(1)" & vbCrLf & "End Sub" & vbCrLf & "End Module"

    <Fact>
    Public Sub CompiledModuleRunsAndPrintsToTheHost()
        Dim name = DllName("Hello.Main")
        Assert.False(name.CompiledExists())
        ' Compile returns its error text, empty on success, and only after a success does
        ' CompiledExists turn true.
        Assert.Equal("", name.Compile({Source}, {"Hello.vb"}))
        Assert.True(name.CompiledExists())
        Dim assembly = Factory.LoadAssemblyCompiledDll(name)
        Assert.Equal(name.DllName(), DirectCast(assembly.GetValueRaw(), Reflection.Assembly).GetName().Name)
        Assert.Equal("", assembly.CallMain(name))
        Assert.Equal("hi 42|1", Host.Output.ToString())
        Dim fullname = DirectCast(assembly.GetValueRaw(), Reflection.Assembly).FullName
        ' While the DLL is loaded, loading by full name returns the same assembly; after
        ' unloading, the name no longer loads.
        Assert.Same(assembly.GetValueRaw(), Reflection.Assembly.Load(fullname))
        Factory.UnloadAssemblyCompiledDll(name)
        Assert.Throws(Of IO.FileNotFoundException)(Function() Reflection.Assembly.Load(fullname))
    End Sub

    <Fact>
    Public Sub ErrorsNameTheirFile()
        Dim name = DllName("Broken.Main", True)
        Dim errors = name.Compile({"Module Broken" & vbCrLf & "Sub Main()" & vbCrLf & "NoSuchThing()" & vbCrLf & "End Sub" & vbCrLf & "End Module"}, {"Broken.vb"})
        ' Each error starts with the file name given for that source and a line within it, here 3
        ' for NoSuchThing.
        Assert.StartsWith("Broken.vb(3) : error BC30451", errors)
        Assert.False(name.CompiledExists())
        Dim missing = Factory.CreateNetDllName(folder, "7", "Hello", "/no/such/Lib.dll", "1.0", ".", False, 0)
        Assert.Equal("error BC2017: could not find library '/no/such/Lib.dll'", missing.Compile({Source}, {"Hello.vb"}))
    End Sub

    <Fact>
    Public Sub MissingEntryPointIsReported()
        Dim name = DllName("Hello.Start")
        name.Compile({Source}, {"Hello.vb"})
        ' A missing entry point is reported as text returned by CallMain, not as an exception.
        Assert.Equal("Entry point Hello.Start not found.", Factory.LoadAssemblyCompiledDll(name).CallMain(name))
    End Sub

    <Fact>
    Public Sub InteropAssemblyIsMadeOnceAndResolves()
        Dim name = "Shop" & Guid.NewGuid().ToString("N")
        Dim libguid = Guid.NewGuid()
        ' The file is named Interop.<name>.dll and takes its version 2.1 and its GuidAttribute
        ' from the TypeLib.
        Dim path = Factory.COMInteropPath(New TypeLib("Shop", libguid, 2, 1), name)
        Assert.EndsWith("Interop." & name & ".dll", path)
        Dim assembly = Reflection.Assembly.Load(Reflection.AssemblyName.GetAssemblyName(path))
        Assert.Equal(New Version(2, 1, 0, 0), assembly.GetName().Version)
        Assert.Equal(libguid.ToString(), DirectCast(assembly.GetCustomAttributes(GetType(GuidAttribute), False)(0), GuidAttribute).Value)
        ' A second request with version 3.0 returns the same path and leaves the version at 2.1,
        ' so the existing file is reused.
        Assert.Equal(path, Factory.COMInteropPath(New TypeLib("Shop", libguid, 3, 0), name))
        Assert.Equal(New Version(2, 1, 0, 0), Reflection.AssemblyName.GetAssemblyName(path).Version)
        IO.File.Delete(path)
    End Sub

End Class
