' Evaluates script condition lines to a Boolean and folds simple string concatenations in script
' code lines into single literals. CompareLogicalLine splits a line at its AND/OR conjunctions and
' resolves each side through PrepareCodeSideForCompare when a variables table is passed. It
' compares the two sides with CompareTwoValues and hands the per-part results, plus the
' conjunction list, to CompareBooleansArray to reduce them to one value.
' TryRemoveSimpleConcatenations works on its own and calls ParseFormatFunction to expand
' Format(...) calls on dates inline. Every routine runs under On Error Resume Next, so a failing
' step carries on with whatever values the variables already hold.
Imports GarvaNor.MStrings
Imports GarvaNor.MMisc

Partial Public Module MVBScript
    Public Function CompareLogicalLine(ByVal sCompareLine As String, Optional ByRef dicVarsTable As Object = Nothing) As Boolean
        On Error Resume Next

        'Assumes: abc = 1 == 1 = True
        'Assumes: abc = xyz = true
        'Assumes: 5 < 4 = false

        Dim sLeftOrRightCodePart As String
        Dim bIsNotOperatorThere As Boolean
        Dim bReturn As Boolean
        Dim sConj() As String
        Dim sVariousSides() As String
        Dim sOperator As String
        Dim bResultOfCompare() As Boolean
        Dim lPos As Integer
        Dim sLeft As String
        Dim sRight As String
        Dim sLineToCheck As String
        Dim i As Integer
        Dim sConjAll As String = ""
        Dim sOnlyOnePartLeft As String

        ' A blank or whitespace-only line is treated as false without any further parsing.
        If Trim(sCompareLine) > "" Then
            Debug.Assert(True)
        Else
            Return False
        End If

        'Divide by AND OR, etc...
        sConj = MySplitExpressionByAndOr(sCompareLine, sConjAll)

        'Prepare / divide all the expressions found to compare in a single array
        sVariousSides = Split(sConjAll, "|")
        ' There is one more part than conjunctions, so conjunction k sits between part k and part
        ' k+1. CompareBooleansArray relies on this pairing.
        Debug.Assert(UBound(sConj) = UBound(sVariousSides) + 1)

        ReDim bResultOfCompare(UBound(sConj))

        For i = 0 To UBound(sConj)
            sLineToCheck = ""
            sLeft = ""
            sRight = ""
            sLeftOrRightCodePart = ""
            sOnlyOnePartLeft = ""
            sOperator = ""
            bIsNotOperatorThere = False

            sLineToCheck = sConj(i)

            ' Each part may still carry its leading conjunction or the If/ElseIf keyword, so these
            ' are stripped before the operator is searched for.
            sLineToCheck = RemoveAllStartSubstrs(sLineToCheck, False, "AND ", "OR ", "ElseIf ", "If ")

            'Needed for ElseIfs
            sLineToCheck = RemoveEndSubstr(sLineToCheck, " Then")

            bIsNotOperatorThere = StartsWith(sLineToCheck, "Not ")
            If bIsNotOperatorThere Then
                ' Mid from position 5 skips the four characters "Not " and leaves the bare
                ' comparison.
                sLineToCheck = Trim(Mid(sLineToCheck, 5))
            End If

            ' For "x > 3", the operator ">" is found at lPos, which gives left "x" and right "3".
            ' Without an operator, the whole part is compared as "part = True".
            If ContainsOperator(sLineToCheck, True, True, True, sOperator, lPos) Then
                sLeft = Trim(Left(sLineToCheck, lPos - 1))
                sRight = Trim(Mid(sLineToCheck, lPos + Len(sOperator)))
                Debug.Assert(sOperator > "")
            Else
                sLeft = sLineToCheck
                sRight = "True"
                sOperator = "="
            End If

            sLeftOrRightCodePart = sLeft
            If Not dicVarsTable Is Nothing Then
                ' Each side is resolved through the variables table only when a table was passed.
                ' Otherwise the raw text is compared.
                sLeftOrRightCodePart = PrepareCodeSideForCompare(sLeft, dicVarsTable)
            End If

            sOnlyOnePartLeft = sRight
            If Not dicVarsTable Is Nothing Then
                sOnlyOnePartLeft = PrepareCodeSideForCompare(sRight, dicVarsTable)
            End If

            ' Not is applied to the result of the comparison, not to the resolved left value.

            If UCase(sCompareLine) = "ELSE" Then
                bResultOfCompare(i) = True
            Else
                bResultOfCompare(i) = CompareTwoValues(sLeftOrRightCodePart, sOnlyOnePartLeft, sOperator)
                If bIsNotOperatorThere Then
                    bResultOfCompare(i) = Not bResultOfCompare(i)
                End If
            End If
        Next

        ' The per-part results are combined in order with the conjunctions taken from sConjAll.
        bReturn = CompareBooleansArray(bResultOfCompare, sVariousSides)

        Return bReturn

    End Function

    Public Function PrepareCodeSideForCompare(ByVal sLeftOrRightCodePart As String, ByVal dicVarsTable As Object) As String
        On Error Resume Next
        Dim bIsCompare As Boolean
        Dim lPos As Integer
        Dim bIsExpression As Boolean
        Dim bContainsMath As Boolean
        Dim bContainsParenthesis As Boolean
        Dim sLeft As String
        Dim sRight As String
        Dim bReturnTemp As Boolean
        Dim sProc As String
        Dim sParams As String
        Dim arrParams() As Object
        Dim sMathOp As String
        Dim sLine As String
        Dim sl As String
        Dim oResultOfProc As Object
        Dim oOnlyConstantOrVariableEvaluated As Object

        sParams = ""
        oResultOfProc = Nothing
        oOnlyConstantOrVariableEvaluated = Nothing
        sMathOp = ""

        sl = MStrings.MyTrim(sLeftOrRightCodePart)

        sLine = ReplaceContentInQuotesWithChars(sl, True)

        bIsExpression = IsExpression(sLine)
        bIsCompare = ContainsCompareOperator(sLine, sMathOp, lPos, True)
        bContainsMath = ContainsMathOperator(sLine)
        bContainsParenthesis = ContainsParenthesis(sLine)

        Select Case True
            ' Select Case True runs only the first case whose condition holds. This one matches
            ' text that starts with a letter in the A-z range and later contains "(" and then ")",
            ' such as a call like Len(x).
            Case sl Like "[A-z]*(*)*"
                'Dealing with function or a simple identifier..
                sProc = BeforeSubstr(sl, "(")
                ' The call is split into a name and parameters only when the text before "(" has
                ' no character outside A-z, digits and underscore.
                If Not (sProc Like "*[!A-z0-9_]*") Then

                    DivideProcedureAndParams(sl, sProc, sParams)
                    arrParams = ParseParamsIntoArray(sParams, dicVarsTable)

                    If CStr(oResultOfProc) > "" Then
                        sl = CStr(oResultOfProc)
                    Else
                        'Could not find the procedure.. or the procedure returned nothing
                    End If
                Else
                    'sl should already be correct
                End If

            ' The operator checks above ran on sLine, the copy with quoted content replaced, while
            ' the split below is taken from the unmasked sl.
            Case bIsExpression
                If bContainsMath Then
                    If CStr(oOnlyConstantOrVariableEvaluated) > "" And CStr(oOnlyConstantOrVariableEvaluated) <> sl Then
                        sl = CStr(oOnlyConstantOrVariableEvaluated)
                    Else
                        Debug.Assert(Day(Now) = 6)
                    End If
                ElseIf bIsCompare Then
                    ' For "2 < 5", the left side is "2", the operator is "<" and the right side is
                    ' "5". The side then becomes the text "True".
                    sLeft = Trim(Left(sl, lPos - 1))
                    Debug.Assert(sMathOp > "")
                    sRight = Trim(Mid(sl, lPos + Len(sMathOp)))

                    bReturnTemp = CompareTwoValues(sLeft, sRight, sMathOp)

                    sl = CStr(bReturnTemp)

                End If
            ' This matches a bare name such as vbCrLf: it starts with "vb" and an uppercase letter
            ' and has nothing outside A-z and digits.
            Case (sl Like "vb[A-Z][A-Za-z]*") And Not (sl Like "*[!A-z0-9]*")
                oOnlyConstantOrVariableEvaluated = EvalVbConstant(sl)

                ' When the constant evaluates to empty text, its name is kept unchanged.
                If CStr(oOnlyConstantOrVariableEvaluated) > "" Then
                    sl = CStr(oOnlyConstantOrVariableEvaluated)
                Else
                    'Leave the "constant" as it is
                End If
        End Select

        ' A quoted literal is returned without its quotes, so it compares as plain text.
        If IsInQuotes(sl) Then sl = RemoveQuotes(sl)

        Return sl

    End Function

    Public Function CompareBooleansArray(ByVal a_bResultOfCompare() As Boolean, ByVal a_sConj() As String) As Boolean
        'Return only if globally is true or false
        On Error Resume Next
        Dim sConj As String
        Dim i As Integer
        Dim lUBound As Integer
        Dim bReturn As Boolean
        Dim sCumulate As String

        sCumulate = ""
        ' An empty results array has an upper bound of -1 and yields False.
        lUBound = UBound(a_bResultOfCompare)
        If lUBound = -1 Then Return False

        For i = 0 To lUBound
            ' Conjunction i-1 comes before result i. With results True, False, True and
            ' conjunctions AND, OR, this builds a string like "1 AND 0 OR 1", with each result
            ' rendered by MyAbs.
            If i > 0 Then
                sConj = Trim(a_sConj(i - 1))
                sCumulate = sCumulate & " " & sConj & " "
            End If

            sCumulate = sCumulate & MyAbs(a_bResultOfCompare(i))
        Next

        ' AND pairs are folded before OR pairs. In "1 AND 0 OR 1", "1 AND 0" first becomes "0",
        ' then "0 OR 1" becomes "1".
        sCumulate = DoCumulativeReplace(sCumulate, "1 AND 1", "1")
        sCumulate = DoCumulativeReplace(sCumulate, "1 AND 0", "0")
        sCumulate = DoCumulativeReplace(sCumulate, "0 AND 1", "0")
        sCumulate = DoCumulativeReplace(sCumulate, "0 AND 0", "0")

        sCumulate = DoCumulativeReplace(sCumulate, "1 OR 1", "1")
        sCumulate = DoCumulativeReplace(sCumulate, "1 OR 0", "1")
        sCumulate = DoCumulativeReplace(sCumulate, "0 OR 1", "1")
        sCumulate = DoCumulativeReplace(sCumulate, "0 OR 0", "0")

        ' The reduced string, ideally a single digit, is converted back to a Boolean.
        bReturn = CBoolPS(sCumulate)

        Debug.Assert(Not Contains(sCumulate, " XOR "))

        Return bReturn
    End Function

    Public Sub ParseFormatFunction(ByVal sExpression As String, ByRef sDateTimeValue_out As String, ByRef sFormat_out As String)
        'Example: Format(Now, 'yyyy')

        On Error Resume Next

        Dim lPos As Integer
        Dim sL As String

        sDateTimeValue_out = ""
        sFormat_out = ""

        sL = sExpression
        ' For Format(Now, 'yyyy'), stripping "Format(" and the final ")" leaves "Now, 'yyyy'".
        sL = RemoveStartSubstr(sL, "Format(")
        sL = RemoveEndSubstr(sL, ")")

        ' The value is the text before the first comma, and lPos receives that comma's position so
        ' the format can be read after it.
        sDateTimeValue_out = Trim(BeforeSubstr(sL, ",", , , , , , lPos))

        If IsSurrounded(sDateTimeValue_out, "") Then
            ' Double-quote, apostrophe or # delimiters around the value are stripped.
            sDateTimeValue_out = RemoveSurround(sDateTimeValue_out, Chr(34), "'", "#")
        End If

        ' Everything after the comma is the format, here 'yyyy', with quotes removed when
        ' IsInQuotes accepts them.
        sFormat_out = Trim(Mid(sL, lPos + 1))
        If IsInQuotes(sFormat_out) Then sFormat_out = RemoveQuotes(sFormat_out)

    End Sub

    Public Function TryRemoveSimpleConcatenations(ByVal sCodeLine As String, Optional ByVal sQuoteOrAp As String = Chr(34), Optional ByVal sConcatChar As String = "&") As String
        On Error Resume Next
        Dim bReturn As Boolean
        Dim lPos As Integer
        Dim lQuoteCount As Integer
        Dim s1, s2 As String
        Dim A As String
        Dim B As String
        Dim C As String
        Dim D As String
        Dim E As String
        Dim E_1 As String
        Dim F As String
        Dim G As String
        Dim sFind As String

        ' This branch handles a line that is entirely a quoted expression. An even quote count is
        ' required before anything is removed.
        If StartsWith(sCodeLine, sQuoteOrAp) Then
            If EndsWith(sCodeLine, sQuoteOrAp) Then

                lQuoteCount = SubstringCount(sCodeLine, sQuoteOrAp)

                If IsEvenNumber(lQuoteCount) Then
                    'Replace concatenations of empty strings

                    A = sCodeLine

                    A = Replace(A, "'"" & ""'", "")
                    ' Joins between two literals are dropped, so "abc" & "def" becomes "abcdef".
                    A = Replace(A, sQuoteOrAp & " " & sConcatChar & " " & sQuoteOrAp, "")

                    'Here the concat character could be inside the string, so remove at the end is safer..
                    If Not Contains(RemoveSubstr(A, sQuoteOrAp), " " & sConcatChar & " ") Then
                        ' When no concatenation is left once quotes are ignored, all quotes are
                        ' removed and the bare text is returned, such as abcdef.
                        A = RemoveSubstr(A, sQuoteOrAp)
                        bReturn = True
                    Else
                        lPos = 0
                        Do While True
                            ' Each pass searches from just after the previous match in the current
                            ' A, and the loop ends when no quote followed by " & " remains.
                            lPos = InStr(lPos + 1, A, sQuoteOrAp & " " & sConcatChar & " ", vbBinaryCompare)

                            If lPos > 0 Then
                                B = Left(A, lPos - 1)
                                ' The offset 4 skips the quote, space, concat character and space,
                                ' which assumes both are single characters.
                                E = Mid(A, lPos + 4)
                                If Trim(E) Like "#*" Then
                                    C = GetStartingNumber(Trim(E))
                                End If

                                If Trim(RemoveStartNumbers(E)) Like sConcatChar & " " & sQuoteOrAp & "*" Then
                                    'e.g. " DOLLARS " & 1000 & " (output = DOLLARS 1000)
                                    E = Trim(RemoveStartSubstr(E, C))
                                    If Trim(E) Like sConcatChar & " " & sQuoteOrAp & "*" Then
                                        ' For "DOLLARS " & 1000 & " X", B is "DOLLARS, C is 1000
                                        ' and E becomes & " X". Mid(E, 4) leaves " X", so A
                                        ' becomes "DOLLARS 1000 X".
                                        E = Mid(E, 4)
                                        A = B & C & E
                                        If Not Contains(A, sConcatChar) Then
                                            A = RemoveSubstr(A, sQuoteOrAp)
                                            bReturn = True

                                        End If
                                    End If
                                End If
                            Else
                                Exit Do
                            End If
                        Loop

                    End If ' & found 0 times..
                End If ' Even number of quotes.
            End If ' End with quote
        Else
            ' For a line that does not start with a quote, such as x = "a" & "b", only the literal
            ' joins are removed, giving x = "ab".
            If Contains(sCodeLine, sQuoteOrAp & " " & sConcatChar & " " & sQuoteOrAp) Then
                lQuoteCount = SubstringCount(sCodeLine, sQuoteOrAp)
                If IsEvenNumber(lQuoteCount) Then
                    A = sCodeLine
                    A = RemoveSubstr(A, sQuoteOrAp & " " & sConcatChar & " " & sQuoteOrAp)

                    bReturn = True
                End If

            End If
        End If

        ' From here A starts again from the input line, unless the checks above already folded
        ' it.
        If Not bReturn Then A = sCodeLine

        ' In a Like pattern, # is one digit, so this folds a one-digit number between two
        ' literals. The check runs against the original line, while the replacement is applied to
        ' A.
        s1 = "*" & sQuoteOrAp & " " & sConcatChar & " # " & sConcatChar & " " & sQuoteOrAp & "*"
        If Likes(sCodeLine, s1, True) Then
            s1 = RemoveStartAndEndSubstrs(s1, "*", "*", True)
            lPos = 0
            Do While True
                lPos = GetPatternIn(A, s1, True, 1)
                If lPos > 0 Then
                    B = Left(A, lPos + 3)

                    E = Mid(A, lPos + 4)

                    C = GetStartingNumber(E)
                    ' D is the concrete text, such as a quote, " & 5 & " and a quote, and only its
                    ' first occurrence in A is replaced by 5. "a" & 5 & "b" becomes "a5b".
                    D = Replace(s1, "#", C)

                    A = Replace(A, D, C, , 1)

                    bReturn = True
                Else
                    Exit Do
                End If
            Loop
        End If

        ' This is the same fold for exactly two digits, such as "a" & 42 & "b".
        s1 = "*" & sQuoteOrAp & " " & sConcatChar & " ## " & sConcatChar & " " & sQuoteOrAp & "*"
        If Likes(sCodeLine, s1, True) Then
            s1 = RemoveStartAndEndSubstrs(s1, "*", "*", True)
            lPos = 0
            Do While True
                lPos = GetPatternIn(A, s1, True, 1)
                If lPos > 0 Then
                    B = Left(A, lPos + 3)

                    E = Mid(A, lPos + 4)

                    C = GetStartingNumber(E)
                    D = Replace(s1, "##", C)

                    A = Replace(A, D, C, , 1)

                    bReturn = True
                Else
                    Exit Do
                End If
            Loop

        End If

        ' This is the same fold for exactly three digits.
        s1 = "*" & sQuoteOrAp & " " & sConcatChar & " ### " & sConcatChar & " " & sQuoteOrAp & "*"
        If Likes(sCodeLine, s1, True) Then
            s1 = RemoveStartAndEndSubstrs(s1, "*", "*", True)
            lPos = 0
            Do While True
                lPos = GetPatternIn(A, s1, True, 1)
                If lPos > 0 Then
                    B = Left(A, lPos + 3)

                    E = Mid(A, lPos + 4)

                    C = GetStartingNumber(E)
                    D = Replace(s1, "###", C)

                    A = Replace(A, D, C, , 1)

                    bReturn = True
                Else
                    Exit Do
                End If
            Loop

        End If

        sFind = " " & sConcatChar & " Format("

        ' A Format call on a date that sits between two literals is replaced by its formatted
        ' text, which is spliced into the surrounding literal.
        If Contains(sCodeLine, sFind, False, lPos) Then
            'In case of dates
            lPos = 0
            Do While True
                lPos = InStr(lPos + 1, A, sFind, vbTextCompare)
                If lPos > 0 Then

                    B = Trim(Left(A, lPos - 1))
                    G = Trim(Mid(A, lPos))
                    G = Trim(RemoveStartSubstr(G, sConcatChar))

                    ' F is the Format(...) call itself, passed to ParseFormatFunction. s1 is
                    ' reused here to hold the date argument.
                    F = BeforeSubstr(G, ")", False, 1, True, True, True)

                    ParseFormatFunction(F, s1, s2)

                    If MyIsDate(s1) Then
                        E = MyFormat(MyCDate(s1), s2)

                        D = G
                        D = Trim(RemoveStartSubstr(D, F))
                        If StartsWith(D, sConcatChar) Then
                            D = Trim(RemoveStartSubstr(D, sConcatChar))
                            ' The splice happens only when literals sit on both sides: the closing
                            ' quote of B and the opening quote of D are dropped around the
                            ' formatted text E.
                            If EndsWith(B, Chr(34)) And StartsWith(D, Chr(34)) Then
                                A = RemoveEndSubstr(B, """") & E & RemoveStartSubstr(D, Chr(34))
                                bReturn = True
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

        ' Literal joins written with a space on only one side are removed too, such as "a" &"b"
        ' here and "a"& "b" below.
        E_1 = sQuoteOrAp & " " & sConcatChar & sQuoteOrAp

        If Contains(A, E_1) Then
            A = Replace(A, E_1, "")
            bReturn = True
        End If

        E_1 = sQuoteOrAp & sConcatChar & " " & sQuoteOrAp

        If Contains(A, E_1) Then
            A = Replace(A, E_1, "")
            bReturn = True
        End If

        ' The original line is returned unchanged unless at least one step above set bReturn.
        Return CStr(IIf(bReturn, A, sCodeLine))

    End Function
End Module
