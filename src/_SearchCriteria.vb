' Scores reflected members against a list of argument types to pick the overload that a late-bound
' call should bind to. Search filters a type's members through Match, which also records in
' AnyPossible that some member scored zero. FindBest takes the highest positive score from Match__
' and, if none is positive, retries with every argument treated as Object. Scores start at two
' billion and lose points for each widening, conversion, param-array expansion and declared
' parameter; IntrinsicScore walks the Shared promote and demote tables.
Imports System
Imports System.Reflection

Friend Class _SearchCriteria

  Public ReadOnly Property AnyPossible() As Boolean
    Get
      Return anypossible_
    End Get
  End Property

  Public ReadOnly Property Types() As Type()
    Get
      Return types_
    End Get
  End Property

  Public Sub New(ts() As Type, Names() As String, StrictEnum As Boolean, NeedParams As Boolean)
    types_ = ts
    names_ = Names
    strictenum_ = StrictEnum
    needparams_ = NeedParams
  End Sub

  ''' <summary>
  ''' Zero means no match; ties keep the earlier member, because only a strictly higher score
  ''' replaces the best.
  ''' </summary>
  Public Function FindBest(mis() As MemberInfo) As MemberInfo
    Dim score As Integer
    Dim bestscore As Integer
    Dim bestmi As MemberInfo
    Dim origts() As Type
    Dim mi As MemberInfo

    bestscore = 0

    bestmi = Nothing
    For Each mi In mis
      score = Match_(mi)
      If score > bestscore Then
        bestscore = score
        bestmi = mi
      End If
    Next mi
    If bestmi IsNot Nothing Then
      Return bestmi
    End If

    ' Try again using Object arguments.
    ReDim origts(types_.Length - 1)
    System.Array.Copy(types_, origts, types_.Length)
    For i As Integer = 0 To types_.Length - 1
      types_(i) = GetType(Object)
    Next

    For Each mi In mis
      score = Match_(mi)
      If score > bestscore Then
        bestscore = score
        bestmi = mi
      End If
    Next mi

    types_ = origts
    Return bestmi
  End Function

  ''' <summary>
  ''' True only for a positive score; a zero score with needparams off sets AnyPossible, which then
  ''' stays set for later calls.
  ''' </summary>
  Public Function Match(mi As MemberInfo) As Boolean
    If Match_(mi) > 0 Then
      Return True
    ElseIf needparams_ Then
      Return False
    Else
      anypossible_ = True
      Return False
    End If
  End Function

  Public Function Match_(mi As MemberInfo) As Integer
    ' Any non-empty names list makes every member score zero, so named arguments never match.
    If names_ IsNot Nothing AndAlso names_.Length > 0 Then
      Return 0 ' SearchCriteria needs to use ParameterInfo Names
    Else
      Return Match__(mi, types_, strictenum_, needparams_)
    End If
  End Function

  ''' <summary>
  ''' Returns 0 for no match, else a score where higher is better; strictenum rejects every enum
  ''' parameter whose type differs from the argument's.
  ''' </summary>
  Public Shared Function Match__(ByVal mi As MemberInfo, ByVal types() As Type, Optional ByVal strictenum As Boolean = False, Optional ByVal needparams As Boolean = False) As Integer
    Dim pis() As ParameterInfo
    pis = Nothing
    Select Case mi.MemberType
      Case MemberTypes.Constructor
        pis = CType(mi, ConstructorInfo).GetParameters()
      Case MemberTypes.Method
        Dim mtd As MethodInfo
        mtd = CType(mi, MethodInfo)
        ' Special-name methods (accessors, operators, event methods) and open generic methods are
        ' skipped.
        If mtd.IsSpecialName Then
          Return 0
        ElseIf mtd.ContainsGenericParameters Then
          Return 0
        End If
        pis = CType(mi, MethodInfo).GetParameters()
      ' A field takes no arguments, so it is scored like a parameterless member.
      Case MemberTypes.Field
        pis = New ParameterInfo() {}
      Case MemberTypes.Property
        Dim pinfo As PropertyInfo
        pinfo = CType(mi, PropertyInfo)
        If pinfo.IsSpecialName Then
          Return 0
        End If
        pis = pinfo.GetIndexParameters()
    End Select
    ' Events, nested types and other member kinds leave pis Nothing and score zero.
    If pis Is Nothing Then
      Return 0
    End If

    ' With needparams set, only whether the member takes any parameter counts: 1 or 0.
    If needparams Then
      Return If(pis.Length > 0, 1, 0)
    End If

    Dim [paramarray] As Boolean
    Dim maxpis As Integer
    Dim origts() As Type
    Dim dests() As Type

    [paramarray] = ((pis.Length > 0) AndAlso NetTypeImpl.IsParamArray(pis(UBound(pis))))
    If (Not [paramarray]) AndAlso (types.Length > pis.Length) Then
      Return 0
    End If

    maxpis = pis.Length
    If ([paramarray]) Then
      maxpis -= 1
    End If
    ' Only the first unfilled parameter is checked for Optional; e.g. one argument against (a,
    ' Optional b) passes because pis(1) is optional.
    If types.Length < maxpis AndAlso Not pis(types.Length).IsOptional Then
      Return 0
    End If

    origts = Nothing
    dests = Nothing
    ' Both arrays are sized by the argument count, so each extra param-array argument gets its own
    ' slot.
    ReDim origts(UBound(types))
    ReDim dests(UBound(origts))

    Dim i As Integer
    For i = 0 To Math.Min(UBound(origts), maxpis - 1)
      origts(i) = types(i)
      dests(i) = pis(i).ParameterType
      ' A ByRef parameter is compared by its element type unless the argument type is itself
      ' ByRef.
      If dests(i).IsByRef AndAlso Not origts(i).IsByRef Then
        dests(i) = dests(i).GetElementType()
      End If
    Next i

    Dim score As Integer
    score = 2000000000

    If [paramarray] Then
      ' A single array in the param-array slot binds to the array parameter directly; otherwise
      ' each trailing argument is compared with the element type, at a cost of 10,000,000. E.g.
      ' (String, ParamArray Object()) called with (String, Int32, Int32) fills slots 1 and 2 with
      ' Object.
      If UBound(origts) = maxpis AndAlso types(maxpis).IsArray Then
        origts(maxpis) = types(maxpis)
        dests(maxpis) = pis(maxpis).ParameterType
      ElseIf UBound(origts) >= maxpis Then
        score -= 10000000

        Dim paramtype As Type
        paramtype = pis(maxpis).ParameterType.GetElementType()

        For i = maxpis To UBound(origts)
          origts(i) = types(i)
          dests(i) = paramtype
        Next i
      End If
    End If

    For i = 0 To UBound(origts)
      Dim parameterType As Type
      Dim argType As Type
      parameterType = dests(i)
      argType = origts(i)
      ' Identical types cost nothing; any other pairing is accepted free (delegates), rejected, or
      ' charged one of the deductions below.
      If (argType IsNot parameterType) OrElse ((argType IsNot GetType(Object)) AndAlso (parameterType Is GetType(Object))) Then
        If strictenum AndAlso parameterType.IsEnum Then
          Return 0
        End If
        If NetTypeImpl.IsDelegate(parameterType) Then
          If (argType Is GetType(Object)) OrElse NetTypeImpl.IsDelegate(argType) OrElse (argType.FullName = "FendaLin.Basic._Delegate") Then
            Continue For
          Else
            Return 0
          End If
        ElseIf argType.FullName = "FendaLin.Basic._Delegate" Then
          ' A _Delegate argument never matches a non-delegate parameter.
          Return 0
        ElseIf argType Is GetType(Object) Then
          Dim tcs As Integer
          ' An Object argument prefers wider parameters: Double costs 1,000,000 - 800 = 999,200,
          ' String 999,950; codes with no table entry, such as Object or DateTime, cost the full
          ' 1,000,000.
          tcs = typecodescore_(Type.GetTypeCode(parameterType))
          score += (tcs - 1000000) ' more generic the better
        ElseIf (parameterType IsNot GetType(Object)) AndAlso NetTypeImpl.IsAssignableFrom(parameterType, argType) Then
          ' classes in different libs
          score += -100
        ElseIf NetTypeImpl.IsConvertableFrom(parameterType, argType) Then
          ' Deductions rank the fits: assignable -100, convertible -20,000, Array to array
          ' -1,000,000, Object parameter -2,000,000, and intrinsic promotion or demotion in
          ' between.
          score += -20000
        ElseIf (argType Is GetType(Array)) AndAlso parameterType.IsArray Then
          ' arrays encoded as objects
          score += -1000000
        ElseIf parameterType Is GetType(Object) Then
          score += -2000000
        Else
          Dim intscore As Integer
          intscore = IntrinsicScore(parameterType, argType)
          If intscore = 0 Then
            Return 0
          Else
            score += intscore
          End If
        End If
      End If
    Next i

    ' Each declared parameter costs one point, so (Int32) beats (Int32, Optional String) for a
    ' single Int32 argument.
    score -= pis.Length

    Return score
  End Function

  Public Function Search(t As Type, MemberName As String, bf As BindingFlags) As MemberInfo()
    ' A CreateInstance lookup searches constructors by their metadata name; an empty name on an
    ' array type looks up GetValue.
    If (bf And BindingFlags.CreateInstance) <> 0 Then
      MemberName = ".ctor"
    ElseIf MemberName = "" AndAlso t.IsArray Then
      MemberName = "GetValue"
    End If

    Dim mis As MemberInfo() = t.GetMember(MemberName, bf)
    ' Each candidate goes through Match, so this call may also set AnyPossible.
    Return Array.FindAll(mis, Function(mi As MemberInfo) Match(mi))
  End Function

  Shared Sub New()
    ' Each entry names the next wider type code, e.g.
    ' Boolean→SByte→Int16→Int32→Int64→Decimal→Double; upromote_ and udemote_ serve unsigned
    ' parameters, and unset entries stay Empty.
    promote_(TypeCode.Boolean) = TypeCode.SByte
    promote_(TypeCode.Char) = TypeCode.String
    promote_(TypeCode.SByte) = TypeCode.Int16
    promote_(TypeCode.Byte) = TypeCode.Int16
    promote_(TypeCode.Int16) = TypeCode.Int32
    promote_(TypeCode.UInt16) = TypeCode.Int32
    promote_(TypeCode.Int32) = TypeCode.Int64
    promote_(TypeCode.UInt32) = TypeCode.Int64
    promote_(TypeCode.Int64) = TypeCode.Decimal
    promote_(TypeCode.UInt64) = TypeCode.Decimal
    promote_(TypeCode.Single) = TypeCode.Double
    promote_(TypeCode.Decimal) = TypeCode.Double

    upromote_(TypeCode.Byte) = TypeCode.UInt16
    upromote_(TypeCode.UInt16) = TypeCode.UInt32
    upromote_(TypeCode.UInt32) = TypeCode.UInt64

    demote_(TypeCode.Byte) = TypeCode.SByte
    demote_(TypeCode.Int16) = TypeCode.SByte
    demote_(TypeCode.UInt16) = TypeCode.Int16
    demote_(TypeCode.Int32) = TypeCode.Int16
    demote_(TypeCode.UInt32) = TypeCode.Int32
    demote_(TypeCode.Int64) = TypeCode.Int32
    demote_(TypeCode.UInt64) = TypeCode.Int64
    demote_(TypeCode.Single) = TypeCode.Int64
    demote_(TypeCode.Double) = TypeCode.Single
    demote_(TypeCode.Decimal) = TypeCode.Int64
    demote_(TypeCode.String) = TypeCode.Char

    udemote_(TypeCode.SByte) = TypeCode.Byte
    udemote_(TypeCode.Int16) = TypeCode.UInt16
    udemote_(TypeCode.UInt16) = TypeCode.Byte
    udemote_(TypeCode.Int32) = TypeCode.UInt32
    udemote_(TypeCode.UInt32) = TypeCode.UInt16
    udemote_(TypeCode.Int64) = TypeCode.UInt64
    udemote_(TypeCode.UInt64) = TypeCode.UInt32
    udemote_(TypeCode.Single) = TypeCode.UInt64
    udemote_(TypeCode.Double) = TypeCode.UInt64
    udemote_(TypeCode.Decimal) = TypeCode.UInt64

    ' Used only for Object arguments; a higher value means a more preferred parameter type code.
    typecodescore_(TypeCode.Boolean) = 100
    typecodescore_(TypeCode.Char) = 25
    typecodescore_(TypeCode.SByte) = 200
    typecodescore_(TypeCode.Byte) = 200
    typecodescore_(TypeCode.Int16) = 300
    typecodescore_(TypeCode.UInt16) = 300
    typecodescore_(TypeCode.Int32) = 400
    typecodescore_(TypeCode.UInt32) = 400
    typecodescore_(TypeCode.Int64) = 500
    typecodescore_(TypeCode.UInt64) = 500
    typecodescore_(TypeCode.Single) = 700
    typecodescore_(TypeCode.Double) = 800
    typecodescore_(TypeCode.Decimal) = 600

    typecodescore_(TypeCode.String) = 50
  End Sub

  ''' <summary>
  ''' Negative result means a match: promotions cost 10,000 plus 100 per step, demotions 100,000
  ''' plus 100 per step; 0 means no path.
  ''' </summary>
  Private Shared Function IntrinsicScore(paramtype As Type, argtype As Type) As Integer
    ' Enums are passed as Underlying.
    ' this could disable compiler via StrictEnum
    If argtype.IsEnum Then
      argtype = argtype.GetEnumUnderlyingType()
    End If

    Dim paramcd As TypeCode
    Dim argcd As TypeCode

    paramcd = Type.GetTypeCode(paramtype)
    argcd = Type.GetTypeCode(argtype)

    Dim ns As Boolean
    Dim promote() As TypeCode
    Dim demote() As TypeCode
    Dim score As Integer

    ns = IsUnsigned(paramcd)
    promote = If(ns, upromote_, promote_)

    ' E.g. Int16 to an Int64 parameter takes two steps, -200, and returns -10,200; Int32 to an
    ' Int16 parameter demotes one step, -100, and returns -100,100.
    score = PromoteScore(promote, argcd, paramcd)
    If score < 0 Then
      Return score - 10000
    Else
      demote = If(ns, udemote_, demote_)

      score = PromoteScore(demote, argcd, paramcd)
      If score < 0 Then
        Return score - 100000
      Else
        Select Case argcd
          Case TypeCode.Char, TypeCode.String
          Case Else
            ' Numeric arguments with no chain to Single or Double still match at -101,000, e.g.
            ' UInt64 to Single; Char and String arguments do not.
            If paramcd = TypeCode.Single OrElse paramcd = TypeCode.Double Then
              Return score - 101000
            End If
        End Select
        Return 0
      End If
    End If
  End Function

  Private Shared Function IsUnsigned(typecodex As TypeCode) As Boolean
    Select Case typecodex
      Case TypeCode.Byte, TypeCode.UInt16, TypeCode.UInt32, TypeCode.UInt64
        Return True
      Case Else
        Return False
    End Select
  End Function

  Private Shared Function PromoteScore(promote() As TypeCode, fromtypecode As TypeCode, totypecode As TypeCode) As Integer
    ' Equal codes give -1 so the pair still counts as a match, e.g. an enum argument whose
    ' underlying type equals the parameter's; 0 means the chain reached Empty.
    If totypecode = fromtypecode Then
      Return -1
    Else
      Dim score As Integer
      score = 0
      While totypecode <> fromtypecode
        fromtypecode = promote(fromtypecode)
        If fromtypecode = TypeCode.Empty Then
          Return 0
        End If
        score -= 100
      End While
      Return score
    End If
  End Function

  ''' <summary>
  ''' Indexed by TypeCode value 0 to 18; an unset entry is TypeCode.Empty, which ends a chain in
  ''' PromoteScore.
  ''' </summary>
  Private Shared promote_(18) As TypeCode
  Private Shared upromote_(18) As TypeCode
  Private Shared demote_(18) As TypeCode
  Private Shared udemote_(18) As TypeCode
  Private Shared typecodescore_(18) As Integer
  Private types_() As Type
  Private names_() As String
  Private strictenum_ As Boolean
  Private needparams_ As Boolean
  Private anypossible_ As Boolean

End Class
