''' <summary>
''' Checks how an INetContext resolves type names through imports, aliases, generic arguments, a
''' parent context and user assemblies that can be added and removed, along with the match count it
''' reports. It also covers loading assemblies by name and by file and the name lists given to the
''' editor.
''' </summary>
Public Class ContextTests : Inherits BridgeTest

    ''' <summary>
    ''' Returns only the count that ResolveNetType writes by reference: 0 for no match, 1 for a
    ''' single match, and 2 for a name found in two imported namespaces.
    ''' </summary>
    Private Function Matches(name As String) As Integer
        Dim result As Integer
        Context.ResolveNetType(name, result)
        Return result
    End Function

    <Fact>
    Public Sub AssembliesLoadByNameAndByFile()
        Dim location = GetType(NetUtil).Assembly.Location
        ' GetAssemblyName takes the file name and the folder separately and returns the full
        ' assembly name.
        Assert.Equal(GetType(NetUtil).Assembly.FullName, Factory.GetAssemblyName(IO.Path.GetFileName(location), IO.Path.GetDirectoryName(location)))
        Assert.Equal("System.Console", DirectCast(Factory.LoadAssembly("System.Console").GetValueRaw(), Reflection.Assembly).GetName().Name)
        ' Loading a file that is already loaded returns the same Assembly object.
        Assert.Same(GetType(NetUtil).Assembly, Factory.LoadAssemblyFile(location).GetValueRaw())
    End Sub

    <Fact>
    Public Sub NamesResolveThroughImportsAliasesAndGenericArguments()
        Assert.Equal("System.Text.StringBuilder", Resolve("StringBuilder", "System.Text").Name())
        Assert.Equal(1, Matches("StringBuilder"))
        ' The alias SCG stands for the namespace; generic names print with Of and the full names
        ' of their arguments.
        Assert.Equal("System.Collections.Generic.List(Of System.Int32)", Resolve("SCG.List(Of Integer)", "SCG=System.Collections.Generic").Name())
        Context.AddImport("System.Collections.Generic")
        Assert.Equal("System.Collections.Generic.Dictionary(Of System.String, System.Collections.Generic.Dictionary(Of System.String, System.Int32))",
                     Resolve("Dictionary(Of String, Dictionary(Of String, Integer))").Name())
        Assert.Equal("System.Environment.SpecialFolder", Resolve("System.Environment.SpecialFolder").Name())
        Assert.Null(Resolve("NoSuchType"))
        Assert.Equal(0, Matches("NoSuchType"))
        ' One unresolvable generic argument makes the whole name fail with 0 matches.
        Assert.Equal(0, Matches("List(Of NoSuchType)"))
    End Sub

    <Fact>
    Public Sub NameInTwoImportedNamespacesIsAmbiguous()
        ' A name found in both imported namespaces resolves to the placeholder _AmbiguousType
        ' rather than to Nothing.
        Assert.Equal("FendaLin.Basic._AmbiguousType", Resolve("Extensions", "System.Xml.Linq", "System.Xml.XPath").Name())
        Assert.Equal(2, Matches("Extensions"))
    End Sub

    <Fact>
    Public Sub AliasShadowsTheNamespaceOfTheSameName()
        Assert.True(Context.AddImport("System"))
        Assert.NotNull(Resolve("Text.StringBuilder"))
        ' Once Text is an alias, it shadows the namespace System.Text reached through the System
        ' import, so Text.StringBuilder fails while Text.List resolves.
        Assert.True(Context.AddImport("Text=System.Collections.Generic"))
        Assert.Null(Resolve("Text.StringBuilder"))
        Assert.NotNull(Resolve("Text.List(Of String)"))
        ' An alias can name a generic type, which then takes its arguments.
        Assert.True(Context.AddImport("L=System.Collections.Generic.List"))
        Assert.Equal("System.Collections.Generic.List(Of System.Int32)", Resolve("L(Of Integer)").Name())
        Assert.False(Context.AddImport("No.Such.Namespace"))
    End Sub

    <Fact>
    Public Sub ChildContextAsksItsParent()
        Context.AddImport("System.Text")
        Dim child = Factory.CreateNetContext("child")
        Dim matches As Integer
        ' A new context sees none of the parent's imports until AttachParent, after which the
        ' lookup falls back to the parent.
        Assert.Null(child.ResolveNetType("StringBuilder", matches))
        child.AttachParent(Context)
        Assert.Equal("System.Text.StringBuilder", child.ResolveNetType("StringBuilder", matches).Name())
        Assert.Equal(1, matches)
    End Sub

    <Fact>
    Public Sub UserAssemblyResolvesOnlyWhileAdded()
        Dim user = Factory.LoadAssemblyFile(GetType(SampleApi).Assembly.Location)
        Assert.Null(Resolve("FendaLin.Basic.Tests.SampleApi"))
        Assert.True(Context.AddAssembly(0, 1, user))
        ' A second add of the same assembly returns False; passing 0 in place of 1 removes it, and
        ' its types stop resolving.
        Assert.False(Context.AddAssembly(0, 1, user))
        Assert.NotNull(Resolve("FendaLin.Basic.Tests.SampleApi"))
        Assert.True(Context.AddAssembly(0, 0, user))
        Assert.Null(Resolve("FendaLin.Basic.Tests.SampleApi"))
    End Sub

    <Fact>
    Public Sub NameListsForTheEditor()
        ' Results are CRLF-separated: kind 1 under System includes Collections, and an empty
        ' prefix gives top-level names such as System.
        Assert.Contains("Collections", Split(Context.NetNames(1, "System"), vbCrLf))
        Assert.Contains("System", Split(Context.NetNames(1, ""), vbCrLf))
        Dim types = Split(Context.NetNames(2, "System.Text"), vbCrLf)
        Assert.Contains("StringBuilder", types)
        ' Kind 2 under System.Text lists the type StringBuilder and is sorted case-insensitively;
        ' kind 1 there does not list the type Encoder.
        Assert.DoesNotContain("Encoder", Split(Context.NetNames(1, "System.Text"), vbCrLf))
        Assert.Equal(types.OrderBy(Function(n) n, StringComparer.OrdinalIgnoreCase), types)
        ' GAC lists assembly names, and Keywords lists a type's member names, such as Append.
        Assert.Contains("System.Runtime", Split(Context.GAC(), vbCrLf))
        Assert.Contains("Append", Split(Resolve("System.Text.StringBuilder").Keywords(), vbCrLf))
    End Sub

End Class
