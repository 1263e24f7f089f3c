''' <summary>
''' Checks the INetBox that BridgeTest.Box builds around a value: how it reports type names and
''' formats values, how opnums select operators, how operator methods are looked up, how arrays are
''' indexed and resized, and how an enumerator walks a list. Each test creates boxes through the
''' shared factory and reads results back. GetValueRaw returns the stored object as it is, while
''' GetValue of a Char box yields a String.
''' </summary>
Public Class BoxTests : Inherits BridgeTest

    <Fact>
    Public Sub BoxedValuesAsTheHostSeesThem()
        ' True asks for the CLR full name and False for the Visual Basic keyword, so the same
        ' boxed Integer gives "System.Int32" and "Integer".
        Assert.Equal("System.Int32", Box(5).GetTypeName(True))
        Assert.Equal("Integer", Box(5).GetTypeName(False))
        ' Formatted writes a string as a source literal with inner quotes doubled, so a"b comes
        ' out as "a""b".
        Assert.Equal("""a""""b""", Box("a""b").Formatted())
        Assert.Equal("Nothing", Box(Nothing).Formatted())
        Assert.Equal("#12/15/2026 1:30:00 PM#", Box(#12/15/2026 1:30 PM#).Formatted())
        Assert.Equal("2.5", Box(2.5).ToString2())
        ' A Nothing box formats as the keyword Nothing but converts with ToString to an empty
        ' string.
        Assert.Equal("", Box(Nothing).ToString())
        ' Format applies a .NET format string, so the pattern 0.00 pads 2.5 to 2.50.
        Assert.Equal("2.50", Box(2.5).Format("0.00"))
        Assert.IsType(Of String)(Box("x"c).GetValue())
        Assert.Equal(3, CInt(Box(DayOfWeek.Wednesday).GetValue()))
        Assert.True(Box(Type.Missing).IsMissing())
        ' A String passes IsString but not IsReference, which holds for a plain Object and not for
        ' an Integer.
        Assert.True(Box("s").IsString() AndAlso Not Box("s").IsReference())
        Assert.True(Box(New Object()).IsReference() AndAlso Not Box(1).IsReference())
        ' The box itself implements IConvertible, so the string "42" converts to the Integer 42
        ' through it.
        Assert.Equal(42, DirectCast(Box("42"), IConvertible).ToInt32(Nothing))
        Assert.True(Box(5).Equals(Box(5)))
        ' The StringBuilder is created with capacity 40, which is read back before
        ' SetStringBuilderValue replaces its contents.
        Dim sb = Box(New Text.StringBuilder("old", 40))
        Assert.Equal(40, sb.GetStringBuilderCapacity())
        sb.SetStringBuilderValue("new")
        Assert.Equal("new", sb.ToString())
    End Sub

    <Fact>
    Public Sub CopyOfAStructureIsIndependent()
        ' Copy gives an independent structure: setting field X to 9 on the copy with kind 2 leaves
        ' the original at 1.
        Dim point = Box(New SamplePoint With {.X = 1})
        Dim copy = point.Copy()
        Invoke(Sample("SamplePoint"), copy, "X", 2, Box(9))
        Assert.Equal(1, DirectCast(point.GetValueRaw(), SamplePoint).X)
        Assert.Equal(9, DirectCast(copy.GetValueRaw(), SamplePoint).X)
    End Sub

    <Fact>
    Public Sub OperatorsFollowTheOpnumNumbering()
        ' Expected results of 7 op 2 for opnums 0 to 21: / gives the Double 3.5, \ gives 3, ^
        ' gives the Double 49.0, & gives the String "72", And, Or and Xor give 2, 7 and 5, << and
        ' >> give 28 and 1, and from opnum 13 on the results are Booleans.
        Dim dyadic As Object() = {9, 5, 14, 3.5, 3, 1, 49.0, "72", 2, 7, 5, 28, 1, False, True, False, False, True, True, False, False, True}
        For opnum As Short = 0 To 21
            Assert.Equal(dyadic(opnum), Box(7).ExecDyadicOp(opnum, Box(2)).GetValueRaw())
            ' For opnums 13 and up, ExecBooleanOp returns the same Boolean directly instead of a
            ' box.
            If opnum >= 13 Then Assert.Equal(dyadic(opnum), Box(7).ExecBooleanOp(opnum, Box(2)))
        Next
        ' Monadic opnums 0, 1 and 2 applied to 7 give -7, 7 and -8, that is negation, unary plus
        ' and bitwise Not.
        Assert.Equal({-7, 7, -8}, {0S, 1S, 2S}.Select(Function(opnum) CInt(Box(7).ExecMonadicOp(opnum).GetValue())))
        ' Opnum 19 is Like, so "abc" matches the pattern a*.
        Assert.True(Box("abc").ExecBooleanOp(19, Box("a*")))
        Dim obj = New Object()
        ' Opnum 20 is True when both boxes hold the same object instance.
        Assert.True(Box(obj).ExecBooleanOp(20, Box(obj)))
        Dim five = Box(5)
        ' ExecAssignOp changes the box in place: opnum 0 adds 2.5 to 5 and widens the stored value
        ' to the Double 7.5.
        five.ExecAssignOp(0, Box(2.5))
        Assert.Equal(7.5, CDbl(five.GetValue()))
    End Sub

    <Fact>
    Public Sub OperatorMethodsAreFoundOnEitherType()
        Dim datetype = Resolve("System.DateTime")
        ' DateTime plus TimeSpan resolves to the op_Addition method that DateTime declares.
        Dim addition = datetype.ValidateDyadicOp(0, Resolve("System.TimeSpan"), 0)
        Assert.Equal("op_Addition", addition.Name())
        Dim dimensions As Short
        Dim vt As Integer
        ' ResultNetType also fills dimensions and vt by reference; only the VT of the returned
        ' type is checked.
        Assert.Equal(7, addition.ResultNetType(False, dimensions, vt).VT())
        ' DateTime has no operator that adds two DateTimes, so validation returns Nothing.
        Assert.Null(datetype.ValidateDyadicOp(0, datetype, 0))
        Assert.Equal("op_UnaryNegation", Resolve("System.TimeSpan").ValidateMonadicOp(0).Name())
        ' Opnum 20 finds no operator method on TimeSpan and returns Nothing.
        Assert.Null(Resolve("System.TimeSpan").ValidateDyadicOp(20, Nothing, 12))
        Dim names = {"Addition", "Subtraction", "Multiply", "Division", "IntegerDivision", "Modulus", "Exponent", "Concatenate", "BitwiseAnd",
            "BitwiseOr", "ExclusiveOr", "LeftShift", "RightShift", "Equality", "Inequality", "LessThan", "LessThanOrEqual", "GreaterThan", "GreaterThanOrEqual", "Like"}
        ' SampleOps declares one operator for each name, so opnum n must resolve to op_ followed
        ' by names(n).
        For opnum = 0 To 19
            Assert.Equal("op_" & names(opnum), Sample("SampleOps").ValidateDyadicOp(opnum, Nothing, 3).Name())
        Next
    End Sub

    <Fact>
    Public Sub OperatorOperandsConvertAndTheRightTypeDeclares()
        ' System.Runtime.Numerics is loaded into the context so that BigInteger can be resolved.
        Context.AddAssembly(1, 0, Factory.LoadAssembly("System.Runtime.Numerics"))
        Dim bigint = Resolve("System.Numerics.BigInteger")
        Assert.Equal("op_Addition", bigint.ValidateDyadicOp(0, Nothing, 3).Name())
        ' With Integer on the left and BigInteger on the right, op_Multiply is still found,
        ' because BigInteger declares it and Integer converts to BigInteger.
        Assert.Equal("op_Multiply", Resolve("Integer").ValidateDyadicOp(2, bigint, 0).Name())
        ' Monadic opnum 3 has no BigInteger operator, so validation returns Nothing.
        Assert.Null(bigint.ValidateMonadicOp(3))
    End Sub

    <Fact>
    Public Sub ArraysCountDimensionsFromOne()
        ' New Integer(2, 3) has upper bounds 2 and 3, and dimensions are numbered from 1, so
        ' GetUBound(2) returns 3.
        Dim arr = Box(New Integer(2, 3) {})
        Assert.True(arr.IsArray())
        Assert.Equal(2, arr.GetRank())
        Assert.Equal(0, arr.GetLBound(1))
        Assert.Equal(3, arr.GetUBound(2))
        ' The Short 7 is converted to Integer when it is stored.
        arr.SetIndexed({1, 2}, Box(7S))
        Assert.Equal(7, CInt(arr.GetIndexed({1, 2}).GetValue()))
        Assert.Equal("Integer", arr.GetElementNetType().VBName())
        ' RedimArray takes an element count and its element type from the type it is called on:
        ' {4} turns arr into a String array with bounds 0 to 3.
        Resolve("String").RedimArray(arr, {4})
        Assert.Equal(3, arr.GetUBound(1))
        Assert.IsType(Of String())(arr.GetValueRaw())
        ' AsArray copies the items of a List into an Object array.
        Assert.Equal({1, 2}, DirectCast(Box(New List(Of Integer) From {1, 2}).AsArray().GetValueRaw(), Object()).Cast(Of Integer)())
    End Sub

    <Fact>
    Public Sub FieldSetOnAnIndexedElementIsWrittenBack()
        Dim points = Box(New SamplePoint(1) {})
        ' GetIndexed2 writes a field set back into the array, so element 1 gets X = 4; GetIndexed
        ' hands out a copy, so element 0 keeps X = 0.
        Invoke(Sample("SamplePoint"), points.GetIndexed2({1}), "X", 2, Box(4))
        Assert.Equal(4, DirectCast(points.GetValueRaw(), SamplePoint())(1).X)
        Invoke(Sample("SamplePoint"), points.GetIndexed({0}), "X", 2, Box(4))
        Assert.Equal(0, DirectCast(points.GetValueRaw(), SamplePoint())(0).X)
    End Sub

    <Fact>
    Public Sub ForEachOverAList()
        Dim enumerator = Box(New List(Of String) From {"a", "b"}).GetEnumerator()
        Dim seen = ""
        While enumerator.EnumeratorMoveNext()
            seen &= enumerator.EnumeratorCurrent().ToString()
        End While
        ' After EnumeratorReset, the first MoveNext lands on "a" again, which makes the combined
        ' text "ab" plus "a".
        enumerator.EnumeratorReset()
        Assert.True(enumerator.EnumeratorMoveNext())
        Assert.Equal("ab" & "a", seen & enumerator.EnumeratorCurrent().ToString())
    End Sub

End Class
