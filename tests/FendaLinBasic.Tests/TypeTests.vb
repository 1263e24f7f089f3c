''' <summary>
''' Pins down how resolved type wrappers report names, VT codes, aliases, kinds, creatability,
''' assignability and convertibility. Each test resolves a VB-style or .NET type name through
''' Resolve and asserts on the wrapper it returns. Two steps change type state, through
''' CreateAliasNetType and SetTypeDesc, and later Resolve calls on the same name see the change.
''' </summary>
Public Class TypeTests : Inherits BridgeTest

    <Fact>
    Public Sub TypeFactsOfAGenericList()
        Dim list = Resolve("System.Collections.Generic.List(Of Integer)")
        Assert.Equal("System.Collections.Generic.List(Of System.Int32)", list.Name())
        Assert.Equal("System.Collections.Generic.List(Of Integer)", list.VBName())
        ' LookupName gives the open generic name with its arity suffix rather than the closed
        ' type.
        Assert.Equal("System.Collections.Generic.List`1", list.LookupName())
        Assert.True(list.Createable())
        Assert.True(list.GetInterface(0).IsInterface())
        Assert.Null(list.GetInterface(999))
        ' Nested type lookup ignores case here, since "enumerator" finds Enumerator.
        Assert.Equal("System.Collections.Generic.List(Of System.Int32).Enumerator", list.GetNestedType("enumerator").Name())
        Assert.Equal("Integer(,)", Resolve("Integer").CreateArrayType(2).VBName())
        Assert.Equal(list.Name(), list.BoxedType().AsNetType().Name())
    End Sub

    <Theory>
    <InlineData("Boolean", 11)>
    <InlineData("Short", 2)>
    <InlineData("Integer", 3)>
    <InlineData("ULong", 21)>
    <InlineData("Double", 5)>
    <InlineData("Decimal", 14)>
    <InlineData("Date", 7)>
    <InlineData("String", 8)>
    <InlineData("Object", 12)>
    <InlineData("Char", 0)>
    <InlineData("System.DayOfWeek", 0)>
    Public Sub VTMap(name As String, vt As Integer)
        Assert.Equal(vt, Resolve(name).VT())
    End Sub

    <Fact>
    Public Sub AliasesNullableAndEnumVTs()
        Assert.Equal("Integer", Resolve("System.Int32").vbAlias())
        Assert.Equal("", Resolve("System.Text.StringBuilder").vbAlias())
        Assert.Equal(5, Resolve("System.Nullable(Of Double)").NullableVT())
        ' A type that is not nullable reports 0 from NullableVT, while Nullable(Of Double) reports
        ' the VT that Double maps to.
        Assert.Equal(0, Resolve("Double").NullableVT())
        Dim dayofweek = Resolve("System.DayOfWeek")
        Assert.Equal(2S, dayofweek.NetKind())
        ' EnumVT gives the VT that Integer maps to, even though the enum's own VT is 0.
        Assert.Equal(3, dayofweek.EnumVT())
        Dim aliased = Factory.CreateAliasNetType("System.Guid", "Guid", 72)
        ' Registering the alias changes what a later Resolve of System.Guid reports as its VB
        ' alias.
        Assert.Equal("Guid", Resolve("System.Guid").vbAlias())
        Assert.Equal(72, aliased.VT())
        Dim described = Resolve("System.TimeSpan")
        described.SetTypeDesc(99)
        ' SetTypeDesc overrides the VT, and a new Resolve of the same type sees the new value.
        Assert.Equal(99, Resolve("System.TimeSpan").VT())
    End Sub

    <Theory>
    <InlineData("System.IDisposable", 3)>
    <InlineData("System.DateTime", 1)>
    <InlineData("System.EventHandler", 4)>
    <InlineData("Microsoft.VisualBasic.Strings", 5)>
    <InlineData("System.Text.StringBuilder", 0)>
    Public Sub NetKindOfEachKind(name As String, kind As Short)
        Assert.Equal(kind, Resolve(name).NetKind())
    End Sub

    <Fact>
    Public Sub CreateableAndAssignability()
        Assert.False(Resolve("System.IDisposable").Createable())
        Assert.False(Resolve("System.IO.Stream").Createable())
        Assert.True(Resolve("System.DateTime").Createable())
        Assert.True(Resolve("String").IsA(Resolve("Object")))
        Assert.False(Resolve("Object").IsA(Resolve("String")))
    End Sub

    <Fact>
    Public Sub ConvertableThroughImplicitOperatorAndNullable()
        Assert.True(Resolve("Decimal").IsConvertableFrom(Resolve("Integer")))
        ' Convertibility carries through Nullable: Integer converts to Nullable(Of Decimal) just
        ' as it does to Decimal.
        Assert.True(Resolve("System.Nullable(Of Decimal)").IsConvertableFrom(Resolve("Integer")))
        Assert.True(Resolve("System.Nullable(Of Integer)").IsConvertableFrom(Resolve("Integer")))
        Assert.False(Resolve("Integer").IsConvertableFrom(Resolve("String")))
    End Sub

End Class
