' Evaluates the condition text of If/ElseIf lines as strings, and folds simple string
' concatenations in a code line into literal text. CompareLogicalLine splits a condition at AND/OR
' and strips keywords and a leading Not from each piece. It then resolves each side through
' PrepareCodeSideForCompare, which may call a named function or evaluate a math expression, a
' compare expression or a vb constant. Each piece is compared with CompareTwoValues, and the
' booleans plus the conjunction list go to CompareBooleansArray. TryRemoveSimpleConcatenations
' works separately and calls ParseFormatFunction to pull the value and format out of a Format(
' call that it inlines. Every routine runs under On Error Resume Next, so a failing step skips to
' the next statement.
Imports IxbeVex.MNumbers
Imports IxbeVex.MDatasets
Partial Public Module MVBScript

    ''' <summary>
    ''' Evaluates the received logical line (If..Then / ElseIf...) and returns the result of its logical expression.
    ''' </summary>
    ''' <remarks>uses <see cref="CompareTwoValues"/> for comparison of two code sides.</remarks>
    Public Function CompareLogicalLine(ByVal sCompareLine As String, Optional ByRef dicVarsTable As Object = Nothing) As Boolean

        ' A failing CompareTwoValues call leaves its result slot at the default False created by
        ' the ReDim below.
        On Error Resume Next

        Dim a_bResultOfCompare() As Boolean
        Dim a_sExpressions(), a_sConj() As String
        Dim bNot As Boolean
        Dim iIndex, iOperatorPos As Integer
        Dim sConjunctions As String = ""

        ' Blank or whitespace-only input returns False before any splitting.
        If Trim(sCompareLine) > "" Then
            Debug.Assert(True)
        Else
            Return False
        End If

        ' The pieces come back as an array, and the conjunctions between them come back through
        ' the ByRef sConjunctions as "|"-separated text. The assertion expects one fewer
        ' conjunction than pieces: "If a = 1 AND b = 2 Then" gives two pieces and one conjunction.
        a_sExpressions = MySplitExpressionByAndOr(sCompareLine, sConjunctions)
        a_sConj = Split(sConjunctions, "|")
        Debug.Assert(UBound(a_sExpressions) = UBound(a_sConj) + 1)
        ' There is one result slot per piece, indexed like a_sExpressions, so CompareBooleansArray
        ' can pair slot i with conjunction i-1.
        ReDim a_bResultOfCompare(UBound(a_sExpressions))

        For iIndex = 0 To UBound(a_sExpressions)
            Dim sExpression As String = ""
            Dim sLeftSide As String = ""
            Dim sRightSide As String = ""
            Dim sLeftSidePrepared As String = ""
            Dim sRightSidePrepared As String = ""
            Dim sOperator As String = ""
            bNot = False

            sExpression = a_sExpressions(iIndex)
            ' A piece may still carry its leading keyword or conjunction and the trailing " Then".
            ' These are removed so that only the comparison remains.
            sExpression = RemoveAllStartSubstrs(sExpression, False, New String() {"AND ", "OR ", "ElseIf ", "If "})
            sExpression = RemoveEndSubstr(sExpression, " Then", False, True)
            ' A leading "Not " sets bNot, and Mid from position 5 drops those four characters, so
            ' "Not bFlag" becomes "bFlag".
            bNot = StartsWith(sExpression, "Not ", False)
            If bNot Then
                sExpression = Trim(Mid(sExpression, 5))
            End If

            ' ContainsOperator returns the operator and its 1-based position through its ByRef
            ' arguments. In "x >= 5", ">=" at position 3 gives the left side "x" and the right
            ' side "5".
            If ContainsOperator(sExpression, True, True, True, sOperator, iOperatorPos, "", "") Then
                sLeftSide = Trim(Left(sExpression, iOperatorPos - 1))
                sRightSide = Trim(Mid(sExpression, iOperatorPos + Len(sOperator)))
                Debug.Assert(sOperator > "")
            Else
                ' A piece with no operator is treated as a bare boolean test, the same as "<side>
                ' = True".
                sLeftSide = sExpression
                sRightSide = "True"
                sOperator = "="
            End If

            sLeftSidePrepared = sLeftSide
            ' Without a variables table, both sides are compared as written; with one, each side
            ' is resolved first.
            If dicVarsTable IsNot Nothing Then
                sLeftSidePrepared = PrepareCodeSideForCompare(sLeftSide, dicVarsTable)
            End If
            sRightSidePrepared = sRightSide
            If dicVarsTable IsNot Nothing Then
                sRightSidePrepared = PrepareCodeSideForCompare(sRightSide, dicVarsTable)
            End If

            ' The negation is applied to the prepared left value alone, after the split, and is
            ' turned back into "True"/"False" text. So "Not bFlag" with bFlag true becomes "False"
            ' compared with "True".
            If bNot Then
                Debug.Assert(IsBoolean(sLeftSidePrepared))
                sLeftSidePrepared = CStr(Not CBoolPS(sLeftSidePrepared))
            End If

            ' When the whole line is "Else" (in any case), every piece counts as True, so the
            ' combined result is True.
            If UCase(sCompareLine) = "ELSE" Then
                a_bResultOfCompare(iIndex) = True
            Else
                a_bResultOfCompare(iIndex) = CompareTwoValues(sLeftSidePrepared, sRightSidePrepared, sOperator, "", False, Nothing)
            End If
        Next

        ' The results are combined in their original order, using the conjunctions returned by the
        ' split.
        CompareLogicalLine = CompareBooleansArray(a_bResultOfCompare, a_sConj)
    End Function

    ''' <summary>
    ''' Evaluates the received code side (procedure call, compare expression or vbCONSTANT) and returns its value without quotes.
    ''' </summary>
    ''' <param name="dicVarsTable">used for parsing the parameters of a procedure call.</param>
    Public Function PrepareCodeSideForCompare(ByVal sLeftOrRightCodePart As String, dicVarsTable As Object) As String

        On Error Resume Next

        Dim iOperatorPos As Integer
        Dim bContainsCompareOperator, bContainsMathOperator, bContainsParenthesis, bIsExpression, bCompareResult As Boolean
        Dim sTrimmed, sOperator, sLeftSide As String
        Dim sParams As String = ""
        Dim sProcName, sRightSide, sQuotesReplaced As String
        Dim a_oParams() As Object
        Dim oProcResult As Object = Nothing
        Dim oEvalResult As Object = Nothing

        sOperator = ""
        sTrimmed = MyTrim(sLeftOrRightCodePart, "")
        ' Text inside double quotes is masked with "X", so operators, parentheses or words inside
        ' string literals do not affect the detection checks that follow. The unmasked sTrimmed is
        ' what actually gets evaluated.
        sQuotesReplaced = ReplaceContentInQuotesWithChars(sTrimmed, True, """", "X", False)

        bIsExpression = IsExpression(sQuotesReplaced, False, "", "", "")
        bContainsCompareOperator = ContainsCompareOperator(sQuotesReplaced, sOperator, iOperatorPos, True)
        bContainsMathOperator = ContainsMathOperator(sQuotesReplaced, "", 0, False)
        bContainsParenthesis = ContainsParenthesis(sQuotesReplaced, "(", ")")

        ' The trimmed text is the default result, and each branch below replaces it only when its
        ' evaluation yields something non-empty.
        PrepareCodeSideForCompare = sTrimmed
        ' Text that starts with a letter and contains a parenthesised part is treated as a
        ' procedure call, and this check takes precedence over the expression checks.
        If PrepareCodeSideForCompare Like "[A-z]*(*)*" Then
            sProcName = BeforeSubstr(PrepareCodeSideForCompare, "(", False, 1, True, True, False, 0)
            ' The name is everything before the first "(" and must contain only letters, digits
            ' and underscores. Otherwise no branch evaluates anything, and the text goes straight
            ' to the quote stripping at the end.
            If Not sProcName Like "*[!A-z0-9_]*" Then
                DivideProcedureAndParams(PrepareCodeSideForCompare, sProcName, sParams)
                ' Parameters are parsed against the variables table, and only elements 0 to 3 of
                ' the parsed array are passed to the call.
                a_oParams = ParseParamsIntoArray(sParams, dicVarsTable)
                oProcResult = MyCallByNameStandardVbaFunction(sProcName, GetArrayElement(a_oParams, 0), GetArrayElement(a_oParams, 1), GetArrayElement(a_oParams, 2), GetArrayElement(a_oParams, 3))
                ' An empty call result keeps the call text itself as the value.
                If CStr(oProcResult) > "" Then
                    PrepareCodeSideForCompare = CStr(oProcResult)
                End If
            End If
        ElseIf bIsExpression Then
            ' A math operator wins over a compare operator, so all of "a + 1 = 2" goes to
            ' EvalVbConstant. Its result is accepted only when it is non-empty and differs from
            ' the input.
            If bContainsMathOperator Then
                oEvalResult = EvalVbConstant(PrepareCodeSideForCompare)
                If CStr(oEvalResult) > "" And Not CStr(oEvalResult) = PrepareCodeSideForCompare Then
                    PrepareCodeSideForCompare = CStr(oEvalResult)
                Else
                    Debug.Assert(Day(Now) = 6)
                End If
            ElseIf bContainsCompareOperator Then
                ' The side is cut at the operator position found on the masked text, and the two
                ' parts are compared. The boolean is returned as its CStr text.
                sLeftSide = Trim(Left(PrepareCodeSideForCompare, iOperatorPos - 1))
                Debug.Assert(sOperator > "")
                sRightSide = Trim(Mid(PrepareCodeSideForCompare, iOperatorPos + Len(sOperator)))
                bCompareResult = CompareTwoValues(sLeftSide, sRightSide, sOperator, "", False, Nothing)
                PrepareCodeSideForCompare = CStr(bCompareResult)
            End If
        ElseIf PrepareCodeSideForCompare Like "vb[A-Z][A-Za-z]*" And Not PrepareCodeSideForCompare Like "*[!A-z0-9]*" Then
            ' This is reached only for a single word of "vb", an upper-case letter and more letters,
            ' such as vbTab or vbOKCancel. An empty result keeps the name as text.
            oEvalResult = EvalVbConstant(PrepareCodeSideForCompare)
            If CStr(oEvalResult) > "" Then
                PrepareCodeSideForCompare = CStr(oEvalResult)
            End If
        End If

        ' A result wrapped in double quotes loses them, so a quoted literal compares by its bare
        ' content. This also applies to a call result that came back quoted.
        If IsInQuotes(PrepareCodeSideForCompare, True, False) Then
            PrepareCodeSideForCompare = RemoveQuotes(PrepareCodeSideForCompare, False, False)
        End If
    End Function


    ''' <summary>
    ''' Receives an array of booleans and an array of conjuctions ("AND" or "OR" ONLY to be inserted between each element of a_bResultOfCompare)
    ''' Returns the result of whether the received combination of comparison and conjuctions between them found True or False.
    ''' </summary>
    Public Function CompareBooleansArray(ByVal a_bResultOfCompare() As Boolean, ByVal a_sConj() As String) As Boolean

        On Error Resume Next

        Dim i, iCountCompareExprAndConj As Integer
        Dim sAndOrValue As String
        Dim sCompare As String = ""

        ' A zero-length results array has UBound -1 and yields False.
        iCountCompareExprAndConj = UBound(a_bResultOfCompare)
        If iCountCompareExprAndConj = -1 Then Return False

        ' The loop builds text such as "1 AND 0 OR 1", placing conjunction i-1 between results i-1
        ' and i. So a_sConj needs at least UBound(a_bResultOfCompare) entries.
        For i = 0 To iCountCompareExprAndConj

            If i > 0 Then
                sAndOrValue = Trim(a_sConj(i - 1))
                sCompare = sCompare & " " & sAndOrValue & " "
            End If

            '1 = True, 0 = False
            sCompare = sCompare & MyAbs(a_bResultOfCompare(i))

        Next

        ' The reduction is done by text replacement: all AND pairs first, then OR pairs, which
        ' gives AND precedence. "1 OR 0 AND 0" becomes "1 OR 0" after the AND step and "1" after
        ' the OR step.
        sCompare = DoCumulativeReplace(sCompare, "1 AND 1", "1", False, -1, 0)
        sCompare = DoCumulativeReplace(sCompare, "1 AND 0", "0", False, -1, 0)
        sCompare = DoCumulativeReplace(sCompare, "0 AND 1", "0", False, -1, 0)
        sCompare = DoCumulativeReplace(sCompare, "0 AND 0", "0", False, -1, 0)
        sCompare = DoCumulativeReplace(sCompare, "1 OR 1", "1", False, -1, 0)
        sCompare = DoCumulativeReplace(sCompare, "1 OR 0", "1", False, -1, 0)
        sCompare = DoCumulativeReplace(sCompare, "0 OR 1", "1", False, -1, 0)
        sCompare = DoCumulativeReplace(sCompare, "0 OR 0", "0", False, -1, 0)

        ' The remaining text, expected to be a single "1" or "0", is converted with CBoolPS.
        CompareBooleansArray = CBoolPS(sCompare)
        Debug.Assert(Not Contains(sCompare, " XOR ", False, 0))
    End Function

    ''' <summary>
    ''' Receives a date + format - &lt;Format(sDate-or-dateTime, Format)&gt;
    ''' </summary>
    ''' <param name="sExpression"></param>
    ''' <param name="sDateTimeValue_out">Output parameter</param>
    ''' <param name="sFormat_out">Output parameter</param>
    Public Sub ParseFormatFunction(ByVal sExpression As String, _
                                   ByRef sDateTimeValue_out As String, _
                                   ByRef sFormat_out As String)

        On Error Resume Next

        ' Both outputs are cleared first, so a failing step leaves them empty rather than holding
        ' the caller's earlier values.
        sDateTimeValue_out = ""
        sFormat_out = ""

        Dim iEndOfDateIndex As Integer
        Dim sCode As String = sExpression

        ' 'Format(dValue, "yyyy")' becomes 'dValue, "yyyy"'. The value is the text before the
        ' first comma, and the format is the rest.
        sCode = RemoveEndSubstr(RemoveStartSubstr(sCode, "Format(", False, False), ")", False, True)
        ' The last argument is expected to receive the comma position, which is then used to take
        ' the format text after it.
        sDateTimeValue_out = Trim(BeforeSubstr(sCode, ",", False, 1, True, True, False, iEndOfDateIndex))

        ' Surrounding double-quote, apostrophe or # delimiters are removed from the value.
        If IsSurrounded(sDateTimeValue_out, "", 0, False) Then _
            sDateTimeValue_out = RemoveSurround(sDateTimeValue_out, """", "'", "#")

        sFormat_out = Trim(Mid(sCode, iEndOfDateIndex + 1))
        If IsInQuotes(sFormat_out, True, False) Then
            sFormat_out = RemoveQuotes(sFormat_out, False, False)
        End If
    End Sub

    ''' <summary>
    ''' Checks whether the received code line contains simple strings concatenation (value &amp; "constant" / "constant" &amp; value)
    ''' AND excludes any other case, BUT returns any possible simpification of the line (in case of simpler concatenation).
    ''' </summary>
    ''' <param name="sCodeLine"></param>
    ''' <param name="sQuoteOrAp">Default is &quot;</param>
    ''' <param name="sConcatChar">Default is &amp;</param>
    Public Function TryRemoveSimpleConcatenations(ByVal sCodeLine As String, _
                                                  Optional ByVal sQuoteOrAp As String = """", _
                                                  Optional ByVal sConcatChar As String = "&") As String

        On Error Resume Next

        Dim bHasSimplifications As Boolean
        Dim iIndOpeningQuot As Integer
        Dim iCountOfEvenQuotes As Integer
        Dim sSearchQuotsConcat2QuotsAndStringBetween As String
        Dim sDateTimeValue, sFormatExpression, sFormat As String
        Dim sPart1, sPart2 As String
        Dim sPart2Simplification As String
        Dim sFirstFuncName, sFirstFuncParam, sFormattedDate As String
        Dim sTextFromFuncName As String
        Dim sCodeLineRetVal As String

        ' There are two paths. The first is a line that both starts and ends with the quote
        ' character. The second is any other line containing quote, space, concat char, space,
        ' quote.
        If StartsWith(sCodeLine, sQuoteOrAp, False) Then
            If EndsWith(sCodeLine, sQuoteOrAp, False) Then

                iCountOfEvenQuotes = SubstringCount(sCodeLine, sQuoteOrAp, False, Nothing)

                ' An odd quote count means an unbalanced literal. The line is then left unchanged
                ' here, and only the later pattern passes apply.
                If IsEvenNumber(iCountOfEvenQuotes) Then
                    sCodeLineRetVal = sCodeLine

                    ' Joins between adjacent literals are removed, so '"ab" & "cd"' becomes
                    ' '"abcd"'.
                    sCodeLineRetVal = Replace(sCodeLineRetVal, "'"" & ""'", "")
                    sCodeLineRetVal = Replace(sCodeLineRetVal,
                                              sQuoteOrAp & " " & sConcatChar &
                                              " " & sQuoteOrAp, "")

                    ' If no concatenation remains once quotes are ignored, the line was only
                    ' literals and its quotes are dropped: '"ab" & "cd"' ends as 'abcd'.
                    If Not Contains(RemoveSubstr(sCodeLineRetVal, sQuoteOrAp, False), " " & sConcatChar & " ", False, 0) Then
                        sCodeLineRetVal = RemoveSubstr(sCodeLineRetVal, sQuoteOrAp, False)
                        bHasSimplifications = True
                    Else
                        iIndOpeningQuot = 0
                        Do While True

                            ' Each search finds a literal closing before a concatenation. sPart2
                            ' starts 4 characters later, past the quote, space, concat char and
                            ' space.
                            iIndOpeningQuot = InStr(iIndOpeningQuot + 1, sCodeLineRetVal, sQuoteOrAp & " " & sConcatChar & " ")
                            If iIndOpeningQuot > 0 Then
                                sPart1 = Left(sCodeLineRetVal, iIndOpeningQuot - 1)
                                sPart2 = Mid(sCodeLineRetVal, iIndOpeningQuot + 4)

                                ' When the next part starts with a digit, its leading number
                                ' becomes the text that replaces the concatenation.
                                If Trim(sPart2) Like "#*" Then
                                    sPart2Simplification = GetStartingNumber(Trim(sPart2), False)
                                End If

                                ' The number must be followed by '& "', so that the shape is
                                ' literal, number, literal.
                                If Trim(RemoveStartNumbers(sPart2, "", "")) Like sConcatChar & " " & sQuoteOrAp & "*" Then

                                    sPart2 = Trim(RemoveStartSubstr(sPart2, sPart2Simplification, False, False))

                                    If Trim(sPart2) Like sConcatChar & " " & sQuoteOrAp & "*" Then

                                        ' Mid(sPart2, 4) drops '& "'. For '"id " & 42 & " ok"',
                                        ' sPart1 is '"id ', the number is 42 and the rest is '
                                        ' ok"', giving '"id 42 ok"'.
                                        sPart2 = Mid(sPart2, 4)

                                        sCodeLineRetVal = sPart1 & sPart2Simplification & sPart2

                                        ' Once no concat char is left, the quotes are stripped,
                                        ' turning '"id 42 ok"' into 'id 42 ok'.
                                        If Not Contains(sCodeLineRetVal, sConcatChar, False, 0) Then
                                            sCodeLineRetVal = RemoveSubstr(sCodeLineRetVal, sQuoteOrAp, False)
                                            bHasSimplifications = True
                                        End If
                                    End If
                                End If
                            Else
                                Exit Do
                            End If

                        Loop
                    End If
                End If
            End If

        Else
            ' For a line not starting with a quote, only the joins between adjacent literals are
            ' removed, and only when the quotes are balanced: 'x & "a" & "b"' becomes 'x & "ab"'.
            If Contains(sCodeLine, sQuoteOrAp & " " & sConcatChar & " " & sQuoteOrAp, False, 0) Then
                iCountOfEvenQuotes = SubstringCount(sCodeLine, sQuoteOrAp, False, Nothing)

                If IsEvenNumber(iCountOfEvenQuotes) Then
                    sCodeLineRetVal = sCodeLine
                    sCodeLineRetVal = RemoveSubstr(sCodeLineRetVal, sQuoteOrAp & " " & sConcatChar & " " & sQuoteOrAp, False)
                    bHasSimplifications = True
                End If
            End If
        End If

        ' From here on, the passes work on the simplified text if there is one, otherwise on the
        ' original.
        sCodeLineRetVal = IIf(bHasSimplifications, sCodeLineRetVal, sCodeLine)
        sSearchQuotsConcat2QuotsAndStringBetween = "*" & sQuoteOrAp & " " & sConcatChar & " # " & sConcatChar & " " & sQuoteOrAp & "*"
        ' In Like, # matches one digit, so this pass handles a one-digit number between two
        ' literals. Detection checks the original line, while searching and replacing run on
        ' sCodeLineRetVal.
        If Likes(sCodeLine, sSearchQuotsConcat2QuotsAndStringBetween, True) Then

            ' With the * wildcards stripped, the inner pattern is located by GetPatternIn. The
            ' position plus 4 is the first digit.
            sSearchQuotsConcat2QuotsAndStringBetween = RemoveStartAndEndSubstrs(sSearchQuotsConcat2QuotsAndStringBetween, "*", "*", True)
            iIndOpeningQuot = 0

            Do While True
                iIndOpeningQuot = GetPatternIn(sCodeLineRetVal,
                    sSearchQuotsConcat2QuotsAndStringBetween, True, 1)

                If iIndOpeningQuot > 0 Then
                    sPart1 = Left(sCodeLineRetVal, iIndOpeningQuot + 3)
                    sPart2 = Mid(sCodeLineRetVal, iIndOpeningQuot + 4)

                    sFirstFuncParam = GetStartingNumber(sPart2, False)
                    sFirstFuncName = Replace(sSearchQuotsConcat2QuotsAndStringBetween, "#", sFirstFuncParam)
                    ' The matched text, rebuilt with the actual number in place of #, is replaced
                    ' once by the bare number, so '"a" & 7 & "b"' becomes '"a7b"'. The loop
                    ' repeats until no match remains.
                    sCodeLineRetVal = Replace(sCodeLineRetVal, sFirstFuncName, sFirstFuncParam, , 1)
                    bHasSimplifications = True
                Else
                    Exit Do
                End If
            Loop
        End If

        ' This is the same pass for exactly two digits, with ## as the slot that is swapped for
        ' the number.
        sSearchQuotsConcat2QuotsAndStringBetween = "*" & sQuoteOrAp & " " & sConcatChar & " ## " & sConcatChar & " " & sQuoteOrAp & "*"
        If Likes(sCodeLine, sSearchQuotsConcat2QuotsAndStringBetween, True) Then

            sSearchQuotsConcat2QuotsAndStringBetween = RemoveStartAndEndSubstrs(sSearchQuotsConcat2QuotsAndStringBetween, "*", "*", True)

            iIndOpeningQuot = 0
            Do While True
                iIndOpeningQuot = GetPatternIn(sCodeLineRetVal,
                    sSearchQuotsConcat2QuotsAndStringBetween, True, 1)

                If iIndOpeningQuot > 0 Then
                    sPart1 = Left(sCodeLineRetVal, iIndOpeningQuot + 3)
                    sPart2 = Mid(sCodeLineRetVal, iIndOpeningQuot + 4)

                    sFirstFuncParam = GetStartingNumber(sPart2, False)
                    sFirstFuncName = Replace(sSearchQuotsConcat2QuotsAndStringBetween, "##", sFirstFuncParam)
                    sCodeLineRetVal = Replace(sCodeLineRetVal, sFirstFuncName, sFirstFuncParam, , 1)
                    bHasSimplifications = True
                Else
                    Exit Do
                End If
            Loop
        End If

        ' This is the same pass for exactly three digits.
        sSearchQuotsConcat2QuotsAndStringBetween = "*" & sQuoteOrAp & " " & sConcatChar & " ### " & sConcatChar & " " & sQuoteOrAp & "*"
        If Likes(sCodeLine, sSearchQuotsConcat2QuotsAndStringBetween, True) Then

            sSearchQuotsConcat2QuotsAndStringBetween = RemoveStartAndEndSubstrs(sSearchQuotsConcat2QuotsAndStringBetween, "*", "*", True)

            iIndOpeningQuot = 0
            Do While True
                iIndOpeningQuot = GetPatternIn(sCodeLineRetVal,
                    sSearchQuotsConcat2QuotsAndStringBetween, True, 1)
                If iIndOpeningQuot > 0 Then
                    sPart1 = Left(sCodeLineRetVal, iIndOpeningQuot + 3)
                    sPart2 = Mid(sCodeLineRetVal, iIndOpeningQuot + 4)

                    sFirstFuncParam = GetStartingNumber(sPart2, False)
                    sFirstFuncName = Replace(sSearchQuotsConcat2QuotsAndStringBetween, "###", sFirstFuncParam)
                    sCodeLineRetVal = Replace(sCodeLineRetVal, sFirstFuncName, sFirstFuncParam, , 1)
                    bHasSimplifications = True
                Else
                    Exit Do
                End If
            Loop
        End If

        sSearchQuotsConcat2QuotsAndStringBetween = " " & sConcatChar & " Format("
        ' The loop handles each ' & Format(' call: the text up to its closing parenthesis is split
        ' by ParseFormatFunction.
        If Contains(sCodeLine, sSearchQuotsConcat2QuotsAndStringBetween, False, iIndOpeningQuot) Then
            iIndOpeningQuot = 0
            Do While True
                iIndOpeningQuot = InStr(iIndOpeningQuot + 1, sCodeLineRetVal, sSearchQuotsConcat2QuotsAndStringBetween, CompareMethod.Text)
                If iIndOpeningQuot > 0 Then
                    sPart1 = Trim(Left(sCodeLineRetVal, iIndOpeningQuot - 1))
                    sTextFromFuncName = Trim(Mid(sCodeLineRetVal, iIndOpeningQuot))
                    sTextFromFuncName = Trim(RemoveStartSubstr(sTextFromFuncName, sConcatChar, False, False))
                    sFormatExpression = BeforeSubstr(sTextFromFuncName, ")", False, 1, True, True, True, 0)

                    ParseFormatFunction(sFormatExpression, sDateTimeValue, sFormat)

                    ' Only a value that MyIsDate accepts is formatted.
                    If MyIsDate(sDateTimeValue, Date.MinValue, False) Then
                        sFormattedDate = MyFormat(MyCDate(sDateTimeValue), sFormat, "")
                        sPart2 = sTextFromFuncName
                        sPart2 = Trim(RemoveStartSubstr(sPart2, sFormatExpression, False, False))

                        ' The formatted text is inlined only when the call sits between two
                        ' literals, as in '"on " & Format(d, f) & " end"'. The quote before the
                        ' call and the quote after it are dropped, so the text joins both
                        ' literals.
                        If StartsWith(sPart2, sConcatChar, False) Then
                            sPart2 = Trim(RemoveStartSubstr(sPart2, sConcatChar, False, False))

                            If EndsWith(sPart1, """", False) And StartsWith(sPart2, """", False) Then
                                ' The result is rebuilt from sPart1 and sPart2 alone, replacing
                                ' the previous working text.
                                sCodeLineRetVal = RemoveEndSubstr(sPart1, """", False, True) & sFormattedDate &
                                                  RemoveStartSubstr(sPart2, """", False, False)
                                bHasSimplifications = True
                            End If
                        Else
                            Debug.Assert(Day(Now) = 22)
                        End If
                    End If
                Else
                    Exit Do
                End If
            Loop
        End If

        ' A cleanup step removes joins written with one space missing, both '" &"' and '"& "'
        ' directly before a quote.
        sSearchQuotsConcat2QuotsAndStringBetween = sQuoteOrAp & " " & sConcatChar & sQuoteOrAp
        If Contains(sCodeLineRetVal, sSearchQuotsConcat2QuotsAndStringBetween, False, 0) Then
            sCodeLineRetVal = Replace(sCodeLineRetVal, sSearchQuotsConcat2QuotsAndStringBetween, "")
            bHasSimplifications = True
        End If

        sSearchQuotsConcat2QuotsAndStringBetween = sQuoteOrAp & sConcatChar & " " & sQuoteOrAp
        If Contains(sCodeLineRetVal, sSearchQuotsConcat2QuotsAndStringBetween, False, 0) Then
            sCodeLineRetVal = Replace(sCodeLineRetVal, sSearchQuotsConcat2QuotsAndStringBetween, "")
            bHasSimplifications = True
        End If

        ' The original line is returned unchanged when no pass made a change.
        Return IIf(bHasSimplifications, sCodeLineRetVal, sCodeLine)
    End Function

End Module
