''' <summary>
''' A context's assemblies, imports and aliases, optional parent and name cache.
''' </summary>
<Guid("876B6B47-D19E-1110-90D8-EBE5403FFF73")>
Public Class NetContextImpl
    Inherits MarshalByRefObject

    Private factoryimpl_ As NetFactoryImpl
    Private name_ As String
    ' Each assembly with its {Sys, User} flags.
    Private assemblies_ As New Dictionary(Of Assembly, Short())
    Private imports_ As New ImportDefs("", True)
    Private parent_ As NetContextImpl
    Private cache_ As New Dictionary(Of String, Tuple(Of NetTypeImpl, Integer))(StringComparer.OrdinalIgnoreCase)

    Private Shared ReadOnly systemassemblies_ As String() = {"System.Runtime", "System.Collections", "System.ObjectModel", "System.Linq",
        "System.Private.Xml", "System.Private.Xml.Linq", "System.Console", "System.Text.RegularExpressions", "Microsoft.VisualBasic.Core"}

    Public Sub New(factoryimpl As NetFactoryImpl, Name As String)
        factoryimpl_ = factoryimpl
        name_ = Name
    End Sub

    Public Function GetFactoryImpl() As NetFactoryImpl
        Return factoryimpl_
    End Function

    Public Sub AttachParent(parentimpl As NetContextImpl)
        parent_ = parentimpl
        ClearCaches()
    End Sub

    Public Sub ClearCaches()
        cache_.Clear()
    End Sub

    ''' <summary>
    ''' The framework's assemblies for System, collections, Linq, Xml, Console, regular expressions
    ''' and Microsoft.VisualBasic; with UseWPF also the WPF assemblies that load here.
    ''' </summary>
    Public Sub AddSystemAssemblies(UseWPF As Boolean)
        assemblies_(GetType(Object).Assembly) = {1, 0}
        Dim names = systemassemblies_.AsEnumerable()
        If UseWPF Then names = names.Concat({"PresentationCore", "PresentationFramework", "WindowsBase"})
        For Each name In names
            Try
                assemblies_(Assembly.Load(name)) = {1, 0}
            Catch ex As IO.FileNotFoundException
                ' Not on this machine.
            End Try
        Next
        ClearCaches()
    End Sub

    ''' <summary>
    ''' Adds the box's Assembly, or with both flags 0 removes it; True when the list changed.
    ''' </summary>
    Public Function AddAssembly(Sys As Short, User As Short, AssemblyBox As NetBoxImpl) As Boolean
        Dim asm = DirectCast(AssemblyBox.GetValueRaw(), Assembly)
        Dim flags As Short() = Nothing
        Dim changed As Boolean
        If Sys = 0 AndAlso User = 0 Then
            changed = assemblies_.Remove(asm)
        Else
            changed = Not assemblies_.TryGetValue(asm, flags) OrElse flags(0) <> Sys OrElse flags(1) <> User
            assemblies_(asm) = {Sys, User}
        End If
        ClearCaches()
        Return changed
    End Function

    ''' <summary>
    ''' An import or an alias ("Name=Target"); True when it names a namespace or type that the
    ''' context knows.
    ''' </summary>
    Public Function AddImport(Prefix As String) As Boolean
        imports_.Add(Prefix)
        ClearCaches()
        Return Knows(Trim(Mid(Prefix, InStr(Prefix, "=") + 1)))
    End Function

    Private Function Knows(name As String) As Boolean
        Return ExportedTypes().Any(Function(t) t.Namespace IsNot Nothing AndAlso (String.Equals(t.Namespace, name, StringComparison.OrdinalIgnoreCase) OrElse
            t.Namespace.StartsWith(name & ".", StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals(Split(t.FullName, "`")(0), name, StringComparison.OrdinalIgnoreCase))) OrElse
            FindTypes(name).Count > 0 OrElse (parent_ IsNot Nothing AndAlso parent_.Knows(name))
    End Function

    Private Function ExportedTypes() As IEnumerable(Of Type)
        Return assemblies_.Keys.SelectMany(Function(asm) asm.GetExportedTypes())
    End Function

    ''' <summary>
    ''' Extension methods named name in the imported namespaces, here and in the parent.
    ''' </summary>
    Friend Function ExtensionMethods(name As String) As IEnumerable(Of MemberInfo)
        Dim methods = ExportedTypes().Where(Function(t) t.IsDefined(GetType(ExtensionAttribute), False) AndAlso
            imports_.Imps.Exists(Function(i) i <> "" AndAlso String.Equals(i, t.Namespace, StringComparison.OrdinalIgnoreCase))).
            SelectMany(Function(t) t.GetMember(name, MemberTypes.Method, BindingFlags.Public Or BindingFlags.Static Or BindingFlags.IgnoreCase)).
            Where(Function(m) m.IsDefined(GetType(ExtensionAttribute), False))
        Return If(parent_ Is Nothing, methods, methods.Concat(parent_.ExtensionMethods(name)))
    End Function

    ''' <summary>
    ''' Matches is how many types fit the name; more than one gives _AmbiguousType; none here asks
    ''' the parent.
    ''' </summary>
    Public Function ResolveNetTypeImpl(Name As String, ByRef Matches As Integer) As NetTypeImpl
        Dim cached As Tuple(Of NetTypeImpl, Integer) = Nothing
        If Not cache_.TryGetValue(Name, cached) Then
            Dim types = FindTypes(Name.Trim())
            Dim typeimpl As NetTypeImpl = Nothing
            Matches = types.Count
            If Matches = 1 Then
                typeimpl = factoryimpl_.FindOrCreateNetTypeImpl(types(0))
            ElseIf Matches > 1 Then
                typeimpl = factoryimpl_.FindOrCreateNetTypeImpl(GetType(_AmbiguousType))
            ElseIf parent_ IsNot Nothing Then
                typeimpl = parent_.ResolveNetTypeImpl(Name, Matches)
            End If
            cached = Tuple.Create(typeimpl, Matches)
            cache_(Name) = cached
        End If
        Matches = cached.Item2
        Return cached.Item1
    End Function

    ''' <summary>
    ''' The public types that the name gives through the aliases, or else the imports, over every
    ''' assembly: VB keywords, "(Of ...)" arguments and nested types with ".".
    ''' </summary>
    Private Function FindTypes(Name As String) As List(Of Type)
        Dim found As New List(Of Type)
        Dim keywordtype = NetTypeImpl.VBType(Name)
        If keywordtype IsNot Nothing Then
            found.Add(keywordtype)
            Return found
        End If
        Dim args() As Type = Nothing
        Dim ofpos = Name.IndexOf("(Of ", StringComparison.OrdinalIgnoreCase)
        If ofpos > 0 AndAlso Name.EndsWith(")") Then
            Dim argnames = SplitArguments(Name.Substring(ofpos + 4, Name.Length - ofpos - 5))
            ReDim args(argnames.Count - 1)
            For i = 0 To argnames.Count - 1
                Dim argmatches As Integer
                Dim arg = ResolveNetTypeImpl(argnames(i).Trim(), argmatches)
                If argmatches <> 1 Then Return found
                args(i) = arg.SysType
            Next
            Name = Name.Substring(0, ofpos).TrimEnd() & "`" & args.Length
        End If
        For Each candidate In Candidates(Name)
            For Each asm In assemblies_.Keys
                Dim t = FindNested(asm, candidate)
                If t IsNot Nothing AndAlso args IsNot Nothing Then t = t.MakeGenericType(args)
                If t IsNot Nothing AndAlso Not found.Contains(t) Then found.Add(t)
            Next
        Next
        Return found
    End Function

    ''' <summary>
    ''' An alias that names the first part of Name gives the only candidate; else Name under each
    ''' import, the bare name included.
    ''' </summary>
    Private Function Candidates(Name As String) As List(Of String)
        ' A generic name "L`1" goes by its alias "L".
        Dim first = Split(Split(Name, ".")(0), "`")(0)
        For Each [alias] In imports_.Aliases
            Dim parts = Split([alias], "=")
            If String.Equals(parts(0).Trim(), first, StringComparison.OrdinalIgnoreCase) Then Return New List(Of String) From {parts(1).Trim() & Mid(Name, first.Length + 1)}
        Next
        Return New ImportDefs(imports_, Name).Imps
    End Function

    ''' <summary>
    ''' The public type of that name, trying each "." from the right as a nesting "+".
    ''' </summary>
    Private Shared Function FindNested(asm As Assembly, name As String) As Type
        Do
            Dim t = asm.GetType(name, False, True)
            If t IsNot Nothing AndAlso t.IsVisible Then Return t
            Dim dot = name.LastIndexOf("."c)
            If dot < 0 Then Return Nothing
            name = name.Substring(0, dot) & "+" & name.Substring(dot + 1)
        Loop
    End Function

    Private Shared Function SplitArguments(text As String) As List(Of String)
        Dim parts As New List(Of String)
        Dim depth = 0
        Dim start = 0
        For i = 0 To text.Length - 1
            Select Case text(i)
                Case "("c
                    depth += 1
                Case ")"c
                    depth -= 1
                Case ","c
                    If depth = 0 Then
                        parts.Add(text.Substring(start, i - start))
                        start = i + 1
                    End If
            End Select
        Next
        parts.Add(text.Substring(start))
        Return parts
    End Function

    ''' <summary>
    ''' Flags 1: the child namespaces under Prefix ("" = top level); 2: the types in Prefix. One a
    ''' line, sorted.
    ''' </summary>
    Public Function NetNames(Flags As Integer, Prefix As String) As String
        Dim names As New SortedSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each t In ExportedTypes().Where(Function(x) Not x.IsNested)
            Dim ns = If(t.Namespace, "")
            If (Flags And 1) <> 0 AndAlso ns <> "" Then
                If Prefix = "" Then
                    names.Add(Split(ns, ".")(0))
                ElseIf ns.StartsWith(Prefix & ".", StringComparison.OrdinalIgnoreCase) Then
                    names.Add(Split(ns.Substring(Prefix.Length + 1), ".")(0))
                End If
            End If
            If (Flags And 2) <> 0 AndAlso String.Equals(ns, Prefix, StringComparison.OrdinalIgnoreCase) Then
                names.Add(Split(t.Name, "`")(0))
            End If
        Next
        Return String.Join(vbCrLf, names)
    End Function

    ''' <summary>
    ''' The paths of the assemblies that can be loaded by name (the runtime's trusted platform
    ''' assemblies).
    ''' </summary>
    Friend Shared Function TrustedAssemblies() As String()
        Return CStr(AppContext.GetData("TRUSTED_PLATFORM_ASSEMBLIES")).Split(IO.Path.PathSeparator, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Public Function GAC() As String
        Return String.Join(vbCrLf, TrustedAssemblies().Select(Function(p) IO.Path.GetFileNameWithoutExtension(p)).Distinct().OrderBy(Function(n) n, StringComparer.OrdinalIgnoreCase))
    End Function

End Class
