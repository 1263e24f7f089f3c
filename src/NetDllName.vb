Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' The Guid fixes the COM identity of this class. Changing it breaks clients registered against it.
''' </summary>
<Guid("964A8603-7799-46c2-A03E-61DC8249DA8F")>
Public Class NetDllName
    Inherits NetDef
    Implements INetDllName

    ''' <summary>
    ''' Returns 32 lowercase hex characters, so equal settings always give the same name part.
    ''' Encoding.Default is UTF-8 on .NET Core.
    ''' </summary>
    Private Function getMd5Hash(input As String) As String
        Using md5Hash As MD5 = MD5.Create()

            ' Convert the input string to a byte array and compute the hash. 
            Dim data As Byte() = md5Hash.ComputeHash(Encoding.Default.GetBytes(input))

            ' Create a new Stringbuilder to collect the bytes 
            ' and create a string.
            Dim sBuilder As New StringBuilder()

            ' Loop through each byte of the hashed data  
            ' and format each one as a hexadecimal string. 
            Dim i As Integer
            For i = 0 To data.Length - 1
                sBuilder.Append(data(i).ToString("x2"))
            Next i

            ' Return the hexadecimal string. 
            Return sBuilder.ToString()

        End Using

    End Function

    Private projectpath_ As String
    Private compileid_ As String
    Private libname_ As String
    Private wwversion_ As String
    Private entrypoint_ As String
    Private debug_ As Boolean
    Private codeid_ As Integer
    Private references_ As String
    Private hash_ As String

    Friend Sub New(ProjectPath As String, CompileId As String, LibName As String,
                   References As String, WWVersion As String, EntryPoint As String, debug As Boolean,
                   codeid As Integer)
        Me.projectpath_ = ProjectPath
        Me.compileid_ = CompileId
        Me.libname_ = LibName
        Me.references_ = References
        Me.wwversion_ = WWVersion
        Me.entrypoint_ = EntryPoint
        Me.debug_ = debug
        Me.codeid_ = codeid
        ' Only path, references, version, entry point and debug flag feed the hash. Compile id,
        ' library name and code id do not; the compile id appears in DllName instead.
        Me.hash_ = getMd5Hash(Me.projectpath_ & vbCrLf & Me.references_ & Me.wwversion_ & Me.entrypoint_ & Me.debug_)
    End Sub

    ''' <summary>
    ''' Format is LibName-hash-CompileId, plus "-X" when the entry point is not "." and "D" for
    ''' debug. Both give "-XD"; a debug build with entry point "." gives "-D".
    ''' </summary>
    Public Function DllName() As String Implements INetDllName.DllName
        Dim extra As String = Nothing
        If Me.entrypoint_ <> "." Then
            extra = "X"
        End If
        If Me.debug_ Then
            extra = extra & "D"
        End If
        If extra IsNot Nothing Then
            extra = "-" & extra
        End If
        Return Me.libname_ & "-" & hash_ & "-" & compileid_ & extra
    End Function

    Public Function ProjectPath() As String Implements INetDllName.ProjectPath
        Return projectpath_
    End Function

    Public Function CompileId() As String Implements INetDllName.CompileId
        Return Me.compileid_
    End Function

    Public Function LibName() As String Implements INetDllName.LibName
        Return Me.libname_
    End Function

    Public Function References() As String Implements INetDllName.References
        Return Me.references_
    End Function

    Public Function WWVersion() As String Implements INetDllName.WWVersion
        Return Me.wwversion_
    End Function

    Public Function EntryPoint() As String Implements INetDllName.EntryPoint
        Return Me.entrypoint_
    End Function

    Public Function Debug() As Boolean Implements INetDllName.Debug
        Return Me.debug_
    End Function

    Public Function CodeId() As Integer Implements INetDllName.CodeId
        Return Me.codeid_
    End Function

    Private Function DllPath() As String
        Return IO.Path.Combine(projectpath_, DllName() & ".dll")
    End Function

    ''' <summary>
    ''' Compiles the VB.NET sources (FileNames name them in messages) into DllPath, as a debug build
    ''' when debug_. References: the runtime's trusted platform assemblies, this bridge, and each
    ''' line of References (a path or an assembly name). "" on success, else the errors one a line,
    ''' a line of References that cannot be found among them.
    ''' </summary>
    Public Function Compile(Sources() As String, FileNames() As String) As String Implements INetDllName.Compile
        Dim trees = Sources.Select(Function(source, i) VisualBasicSyntaxTree.ParseText(source,
            path:=If(FileNames IsNot Nothing AndAlso i < FileNames.Length, FileNames(i), "")))
        Dim errors As New List(Of String)
        Dim paths = NetContextImpl.TrustedAssemblies().Concat({GetType(NetDef).Assembly.Location}).Concat(
            Split(If(references_, ""), vbCrLf).Where(Function(r) r.Trim() <> "").Select(Function(r) ReferencePath(r.Trim(), errors))).Where(Function(p) p IsNot Nothing).ToList()
        Dim options As New VisualBasicCompilationOptions(OutputKind.DynamicallyLinkedLibrary,
            optimizationLevel:=If(debug_, OptimizationLevel.Debug, OptimizationLevel.Release))
        Dim compilation = VisualBasicCompilation.Create(DllName(), trees, paths.Distinct().Select(Function(p) MetadataReference.CreateFromFile(p)), options)
        Using image As New IO.MemoryStream()
            Dim result = compilation.Emit(image)
            errors.AddRange(result.Diagnostics.Where(Function(d) d.Severity = DiagnosticSeverity.Error).Select(Function(d) d.ToString()))
            If errors.Count > 0 Then Return String.Join(vbCrLf, errors)
            IO.Directory.CreateDirectory(projectpath_)
            IO.File.WriteAllBytes(DllPath(), image.ToArray())
        End Using
        Return ""
    End Function

    ''' <summary>
    ''' The path of a References line (a path or an assembly name); Nothing, and its error in errors,
    ''' when it cannot be found.
    ''' </summary>
    Private Shared Function ReferencePath(reference As String, errors As List(Of String)) As String
        If IO.File.Exists(reference) Then Return reference
        Try
            Return Assembly.Load(reference).Location
        Catch ex As IO.IOException
            errors.Add($"error BC2017: could not find library '{reference}'")
            Return Nothing
        End Try
    End Function

    Public Function CompiledExists() As Boolean Implements INetDllName.CompiledExists
        Return IO.File.Exists(DllPath())
    End Function

End Class
