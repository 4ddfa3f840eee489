' Rewrites SQL statements or bare expressions by plain string scanning rather than a parser. The
' select-clause helpers add or replace a TOP count and count the top-level fields. The comparison
' rewriters find a standalone NULL, 0, 1 or -1 token and ask EndsWithOperator about the text
' before it, or StartsWithOperator about the text after it, which comparison it belongs to. They
' then rebuild the string with a value chosen from the other operand's look.
' RemoveStartingOperator leans on GetStartingOperator, and most functions use On Error Resume
' Next, so runtime errors inside helpers are skipped instead of raised.
#Region "Imports"


#End Region

Partial Public Module MSql

    ''' <summary>
    ''' Changes the select clause of a select sql.
    ''' If select clause has TOP clause then replaces count with lTop input.
    ''' Otherwise adds lTop input as top.
    ''' </summary>
    ''' <param name="sSql">Input sql statement</param>
    ''' <param name="lTop">Count to replace</param>
    ''' <returns>Sql statement with changed select clause</returns>
    ''' <remarks></remarks>
    Public Function ChangeSelectClauseAddTop(ByVal sSql As String, ByVal lTop As Integer) As String

        ' sRes starts as the input and is returned unchanged when the text does not begin with the
        ' select prefix, e.g. an UPDATE statement.
        Dim sRes As String
        Dim sFirstSelectPart, sTopPart As String
        Dim blnWasChanged As Boolean
        Dim sTopCount As String

        'Check if clause exists
        sFirstSelectPart = "SELECT "

        sRes = sSql
        If MStrings.StartsWith(sRes, sFirstSelectPart, False) Then
            ' Removing the prefix and trimming leaves only the select list, so "SELECT TOP 5 a, b"
            ' becomes "TOP 5 a, b".
            sRes = Trim(MStrings.RemoveStartSubstr(sRes, sFirstSelectPart, False, blnWasChanged))
            'check if select part starts with TOP
            If MStrings.StartsWith(sRes, "TOP ", False) Then
                ' Mid from position 5 skips the four characters "TOP ", so the example gives "5 a,
                ' b".
                sTopPart = Trim(Mid(sRes, 5))
                ' sTopCount is the leading number, "5" in the example; the assert below only
                ' checks in debug builds that a positive count was found.
                sTopCount = MStrings.GetStartingIntegerNumber(sTopPart)
                Debug.Assert(Val(sTopCount) > 0)
                ' Stripping the old count leaves the field list, so with lTop = 10 the example
                ' ends as "SELECT TOP 10 a, b".
                sTopPart = Trim(MStrings.RemoveStartSubstr(sTopPart, sTopCount, False, False))
                sRes = "SELECT TOP " & lTop & " " & sTopPart
            Else
                ' Without an existing TOP the count is inserted before the list: "SELECT a" with
                ' lTop = 3 gives "SELECT TOP 3 a".
                sRes = "SELECT TOP " & lTop & " " & sRes
            End If
        Else
        End If

        ChangeSelectClauseAddTop = sRes

    End Function

    ''' <summary>
    ''' Returns count of fields in select clause
    ''' </summary>
    ''' <param name="sSql"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CountFieldsInSelect(ByVal sSql As String) As Integer

        ' Errors raised by the helpers are skipped, and the function returns whatever count was
        ' assigned so far, 0 by default.
        On Error Resume Next

        Dim sSelectClause, sTempSel As String

        ' Empty input returns 0 before any parsing is attempted.
        If sSql = "" Then Return 0

        ' When the select list comes back empty nothing is assigned below, so the result is 0.
        sSelectClause = GetSelectClause(sSql, -1, True)

        If sSelectClause > "" Then
            ' A bare star also yields 0, so callers can't tell "all columns" from "no select list"
            ' by the count alone.
            If sSelectClause = "*" Then
                CountFieldsInSelect = 0
            Else
                ' Commas inside parentheses, as in "Max(b, c)", are masked first so that only
                ' top-level separators are counted.
                sTempSel = ReplaceContentInParenthesesWithChars(sSelectClause, True, " ")
                ' Field count is top-level commas plus one: "a, Max(b, c), d" keeps two commas
                ' after masking and gives 3.
                CountFieldsInSelect = MStrings.SubstringCount(sTempSel, ",", False, Nothing) + 1
            End If
        End If

    End Function

    ''' <summary>
    ''' Replaces digits with floats for calculations with divisions to preserve rounding.
    ''' </summary>
    ''' <param name="sExp">Expresiion containing digits</param>
    ''' <returns>Expression with changed digits</returns>
    ''' <remarks></remarks>
    Public Function ReplaceDigitsForFloatWhenDividing(ByVal sExp As String) As String

        ' Errors are skipped and the expression as rebuilt so far is returned.
        On Error Resume Next

        Dim lSlInd As Integer 'SlashIndex
        Dim sLeft, sRight, sExpr As String
        Dim sNumber As String
        Dim blnIsSpace As Boolean


        sExpr = sExp

        ' Each pass searches from just after the previous slash; lSlInd starts at 0, so the first
        ' search begins at position 1.
        While True
            lSlInd = InStr(lSlInd + 1, sExpr, "/")

            If lSlInd > 0 Then
                ' sLeft keeps everything up to and including the slash, so the slash position
                ' stays valid after the right side is rebuilt.
                sLeft = Left(sExpr, lSlInd)
                sRight = Mid(sExpr, lSlInd + 1)
                ' Whether a space followed the slash is remembered so it can be put back after the
                ' trim below.
                blnIsSpace = Left(sRight, 1) = " "
                sRight = Trim(sRight)

                ' Only divisors starting with a digit are touched; a divisor such as "(a + b)" or
                ' a field name is left alone.
                If sRight Like "#*" Then
                    sNumber = MWords.GetStartingNumber(sRight, False)
                    ' A number already holding a point or comma is skipped, so "x / 2.5" is not
                    ' changed a second time.
                    If Not MStrings.ContainsAny(sNumber, True, ",", ".") Then
                        If IsNumeric(sNumber) Then
                            ' The integer divisor gets ".00" appended: "a / 3 + 1" becomes "a /
                            ' 3.00 + 1", so the divisor is written as a decimal literal.
                            sRight = sNumber & ".00" & Mid(sRight, Len(sNumber) + 1)
                            sExpr = sLeft & IIf(blnIsSpace, " ", "") & sRight
                        End If
                    End If
                End If
            Else
                Exit While
            End If
        End While

        Return sExpr

    End Function

    ''' <summary>
    ''' Checks if a string starts with a comparison operator
    ''' </summary>
    ''' <param name="sExpression">Sting to check</param>
    ''' <returns>True or false (default)</returns>
    ''' <remarks></remarks>
    Public Function StartsWithOperator(ByVal sExpression As String, _
                                       Optional ByRef sOperator_out As String = "", _
                                       Optional ByVal bAdvanced As Boolean = True) As Boolean

        On Error Resume Next
        Dim sExpression_Trimmed As String
        Dim sExpression_CharsAfterLessThan, sExpression_InBrackets As String
        Dim blnStartsWithOperator As Boolean
        Dim lClosingAngle As Integer
        ' The out parameter is cleared first, so a non-match always reports an empty operator.
        sOperator_out = ""
        blnStartsWithOperator = False
        sExpression_Trimmed = Trim(sExpression)
        ' Two-character operators are tested before "=" and ">", otherwise ">=" would be reported
        ' as ">"; a lone "<" is left for the check further down because it may open a tag.
        If MStrings.StartsWith(sExpression_Trimmed, ">=", False) Then
            blnStartsWithOperator = True : sOperator_out = ">="
        ElseIf MStrings.StartsWith(sExpression_Trimmed, "<=", False) Then
            blnStartsWithOperator = True : sOperator_out = "<="
        ElseIf MStrings.StartsWith(sExpression_Trimmed, "=", False) Then
            blnStartsWithOperator = True : sOperator_out = "="
        ElseIf MStrings.StartsWith(sExpression_Trimmed, "<>", False) Then
            blnStartsWithOperator = True : sOperator_out = "<>"
        ElseIf MStrings.StartsWith(sExpression_Trimmed, ">", False) Then
            blnStartsWithOperator = True : sOperator_out = ">"
        ElseIf bAdvanced Then
            If MStrings.StartsWith(sExpression_Trimmed, "LIKE ", False) Then
                blnStartsWithOperator = True : sOperator_out = "LIKE"
            ElseIf MStrings.StartsWith(sExpression_Trimmed, "NOT LIKE ", False) Then
                blnStartsWithOperator = True : sOperator_out = "NOT LIKE"
            ElseIf MStrings.StartsWith(sExpression_Trimmed, "IS ", False) Then
                blnStartsWithOperator = True : sOperator_out = "IS"
            End If
        End If

        ' A leading "<" is ambiguous with placeholder tags such as "<name>"; a "<" followed by a
        ' space is taken as the operator at once.
        If Not blnStartsWithOperator Then
            If MStrings.StartsWith(sExpression_Trimmed, "<", False) Then
                sExpression_CharsAfterLessThan = Mid(sExpression_Trimmed, 2)
                If sExpression_CharsAfterLessThan Like " *" Then
                    blnStartsWithOperator = True : sOperator_out = "<"
                Else
                    ' When a closing angle exists, the text between the angles decides: for
                    ' "<abc>" with the closing angle at position 5, Mid takes 3 characters from
                    ' position 2, giving "abc".
                    lClosingAngle = MStrings.GetClosingAnglesIn(sExpression_Trimmed, 1)
                    If lClosingAngle > 0 Then
                        sExpression_InBrackets = Mid(sExpression_Trimmed, 2, lClosingAngle - 2)
                        If sExpression_InBrackets > "" Then
                            ' A single word between the angles is treated as a tag, so the result
                            ' stays False; any other content, such as "< 5 and b >", counts as the
                            ' "<" operator.
                            If MStrings.IsEngWord(sExpression_InBrackets, False, True) Then
                                blnStartsWithOperator = False
                            Else
                                blnStartsWithOperator = True : sOperator_out = "<"
                            End If
                        End If
                    Else
                        ' With no closing angle the "<" cannot open a tag, so text like "<5"
                        ' reports "<".
                        blnStartsWithOperator = True : sOperator_out = "<"
                    End If
                End If
            End If
        End If
        StartsWithOperator = blnStartsWithOperator
        Debug.Assert(Not MStrings.StartsWith(sExpression_Trimmed, "NOT ", False))

    End Function

    ''' <summary>
    ''' DOES HANDLE NOT operator
    ''' </summary>
    ''' <param name="sExpression"></param>
    ''' <param name="sOperator_out"></param>
    ''' <param name="bAdvanced"></param>
    ''' <returns></returns>
    ''' <remarks>Used by ProcessAdvancedTest</remarks>
    Public Function EndsWithOperator(ByVal sExpression As String, _
                                 Optional ByRef sOperator_out As String = "", _
                                 Optional ByVal bAdvanced As Boolean = True) As Boolean

        On Error Resume Next

        Dim sExpression_Trimmed As String
        Dim sChunkFromPrevLastAngle As String
        Dim lIndPrevLast As Integer
        Dim bEndsWithOperator As Boolean

        sOperator_out = ""
        bEndsWithOperator = False

        sExpression_Trimmed = Trim(sExpression)
        ' Mirrors StartsWithOperator for the end of the text, except that here "<" is tested
        ' directly while a trailing ">" is deferred because it may close a tag.
        If MStrings.EndsWith(sExpression_Trimmed, ">=", False) Then
            bEndsWithOperator = True : sOperator_out = ">="
        ElseIf MStrings.EndsWith(sExpression_Trimmed, "<=", False) Then
            bEndsWithOperator = True : sOperator_out = "<="
        ElseIf MStrings.EndsWith(sExpression_Trimmed, "=", False) Then
            ' ">=" and "<=" are tested first because both also end with "="; "<>" is not caught
            ' here since it ends with ">".
            bEndsWithOperator = True : sOperator_out = "="
        ElseIf MStrings.EndsWith(sExpression_Trimmed, "<>", False) Then
            bEndsWithOperator = True : sOperator_out = "<>"
        ElseIf MStrings.EndsWith(sExpression_Trimmed, "<", False) Then
            bEndsWithOperator = True : sOperator_out = "<"
        ElseIf bAdvanced Then
            ' " NOT LIKE" must be tested before " LIKE", since any text ending in " NOT LIKE" also
            ' ends in " LIKE" and would leave NOT inside the left operand.
            If MStrings.EndsWith(sExpression_Trimmed, " NOT LIKE", False) Then
                bEndsWithOperator = True : sOperator_out = "NOT LIKE"
            ElseIf MStrings.EndsWith(sExpression_Trimmed, " LIKE", False) Then
                bEndsWithOperator = True : sOperator_out = "LIKE"
            ElseIf MStrings.EndsWith(sExpression_Trimmed, " IS", False) Then
                bEndsWithOperator = True : sOperator_out = "IS"
            End If
        End If

        If Not bEndsWithOperator Then
            If MStrings.EndsWith(sExpression_Trimmed, ">", False) Then
                lIndPrevLast = InStrRev(sExpression_Trimmed, "<")
                ' With no "<" anywhere, a trailing ">" can only be the operator, as in "x >".
                If lIndPrevLast = 0 Then
                    bEndsWithOperator = True : sOperator_out = ">"
                Else
                    ' The chunk is the text between the last "<" and the final ">": for "<name>"
                    ' the length is 6 - 1 - 1 = 4, giving "name".
                    sChunkFromPrevLastAngle = Mid(sExpression_Trimmed, lIndPrevLast + 1, Len(sExpression_Trimmed) - lIndPrevLast - 1)
                    ' Any character outside letters, digits and underscore in the chunk, such as
                    ' the spaces in "a < 5 and b >", makes the ">" an operator; a plain word like
                    ' "<name>" is a tag and returns False.
                    If sChunkFromPrevLastAngle Like "*[!A-zА-я0-9_]*" Then
                        bEndsWithOperator = True : sOperator_out = ">"
                    Else
                        bEndsWithOperator = False : sOperator_out = ""
                    End If
                End If
            End If
        End If
        EndsWithOperator = bEndsWithOperator

    End Function


    ''' <summary>
    ''' Changes <male=asd> and "name = Null" => "name is null"
    ''' </summary>
    ''' <param name="sSqlOrExp">String to process</param>
    ''' <returns>Sql or expresion</returns>
    ''' <remarks>
    ''' Used by MClass.ProcessMyFile sub and MClass.GetMyMdbSelectRes
    ''' sSql = ProcessCompareWithZero(ProcessCompareWithNulls(ProcessGreaterThanWithUnderscoreZeroOrNoll(sSql)))
    ''' </remarks>
    Public Function ProcessCompareWithNulls(ByVal sSqlOrExp As String) As String

        On Error Resume Next
        Dim sStartsWith, sEndsWith, sOperator, sValue As String
        Dim sNewOperator, sNewValue As String
        Dim lINull, lWhere, lSet As Integer
        Dim bProcessed As Boolean
        Dim sTemp As String

        ' Work is done on a copy; after each rewrite the search resumes one character past the
        ' previous match in the new text.
        sTemp = sSqlOrExp
        lINull = 0
        While True
            sStartsWith = ""
            sEndsWith = ""
            sOperator = ""
            sValue = ""
            sNewOperator = ""
            sNewValue = ""
            bProcessed = False
            ' Text comparison finds "null", "Null" and "NULL" alike.
            lINull = InStr(lINull + 1, sTemp, "NULL", CompareMethod.Text)
            If lINull > 0 Then
                sOperator = ""
                sStartsWith = Left(sTemp, lINull - 1)
                sEndsWith = Mid(sTemp, lINull + 4)

                ' The characters on both sides must be non-word characters or the string edge, so
                ' NULL is matched only as a whole word and names such as "IsNullable" are skipped.
                If sStartsWith Like "*[!A-zА-я0-9_]" Or sStartsWith = "" Then
                    If sEndsWith Like "[!A-zА-я0-9_]*" Or sEndsWith = "" Then
                        ' First case, NULL as right operand, e.g. "name = NULL"; word operators
                        ' are off, so text already written as "x IS NULL" matches no operator and
                        ' is left as it is.
                        If EndsWithOperator(Trim(sStartsWith), sOperator, False) Then
                            sValue = Trim(RemoveEndingOperator(Trim(sStartsWith)))
                            If sOperator > "" Then
                                ' For "=" and "<>" the code decides whether the comparison is a
                                ' condition or a SET assignment by the last " where " and " set "
                                ' before the NULL.
                                If sOperator = "=" Or sOperator = "<>" Then
                                    lWhere = InStrRev(sStartsWith, " where ", , vbTextCompare)
                                    lSet = InStrRev(sStartsWith, " set ", , vbTextCompare)
                                    ' Example "UPDATE t SET a = NULL WHERE b = NULL": the first
                                    ' NULL has a SET before it and no WHERE, so it stays an
                                    ' assignment; the second has WHERE after SET, so it is
                                    ' rewritten.
                                    If lWhere > lSet Then
                                        bProcessed = True
                                    ElseIf lWhere = 0 And lSet > 0 Then
                                        bProcessed = False
                                    ElseIf lWhere = 0 And lSet = 0 Then
                                        bProcessed = True
                                    Else
                                        bProcessed = True
                                        Debug.Assert(Day(Now) = 13)
                                    End If
                                    ' An assignment that still has a WHERE after it is never
                                    ' rewritten, whatever the positional test above decided.
                                    If lSet > 0 And MStrings.ContainsWholeWord(sEndsWith, "WHERE", False, "[!A-zА-я0-9_]", 0, "", "") Then
                                        bProcessed = False
                                    End If
                                    If bProcessed Then
                                        ' The left operand picks the replacement: a quoted literal
                                        ' gives "''", or "'0'" when its content parses as a date;
                                        ' "name = NULL" matches nothing and falls to the IS NULL
                                        ' form.
                                        If MStrings.EndsWith(sValue, "'", False) Then
                                            ' The content of the last quoted literal is taken by
                                            ' dropping its closing quote and keeping what follows
                                            ' the quote before it.
                                            sValue = MStrings.AfterSubstrRev(MStrings.RemoveEndSubstr(sValue, "'", False, True), "'", False, False, False, -1, 0)
                                            If MDateTime.MyIsDate(sValue, Date.MinValue, False) Then
                                                sNewValue = "'0'"
                                            Else
                                                sNewValue = "''"
                                            End If
                                        ElseIf sValue Like "*#" Then
                                            sNewValue = "0"
                                        ElseIf MStrings.EndsWith(sValue, "#", False) Then
                                            sValue = MStrings.AfterSubstrRev(MStrings.RemoveEndSubstr(sValue, "#", False, True), "#", False, False, False, -1, 0)
                                            If MDateTime.MyIsDate(sValue, Date.MinValue, False) Then
                                                sNewValue = "0"
                                            End If
                                        End If
                                        'sNewValue replacements
                                        If sNewValue > "" Then
                                            ' The operator is cut off the trimmed left side and
                                            ' put back with single spaces, so "'a'=NULL" becomes
                                            ' "'a' = ''".
                                            sTemp = MStrings.RemoveEndSubstr(Trim(sStartsWith), sOperator, False, True) & " " & sOperator & " " & sNewValue & sEndsWith
                                        ElseIf sOperator = "=" Then
                                            ' "name = NULL" becomes "name IS NULL", and "<>" below
                                            ' gives "name IS NOT NULL"; the text after NULL is
                                            ' appended as it was.
                                            sTemp = MStrings.RemoveEndSubstr(Trim(sStartsWith), sOperator, False, True) & " IS NULL " & sEndsWith
                                        ElseIf sOperator = "<>" Then
                                            sTemp = MStrings.RemoveEndSubstr(Trim(sStartsWith), sOperator, False, True) & " IS NOT NULL " & sEndsWith
                                        End If
                                    End If
                                Else
                                    ' Other operators, such as "<" or ">=", are rewritten
                                    ' regardless of WHERE or SET, always with a value: "''" or
                                    ' "'0'" for quoted operands and "0" otherwise.
                                    If MStrings.EndsWith(sValue, "'", False) Then
                                        sValue = MStrings.AfterSubstrRev(MStrings.RemoveEndSubstr(sValue, "'", False, True), "'", False, False, False, -1, 0)
                                        If MDateTime.MyIsDate(sValue, Date.MinValue, False) Then
                                            sNewValue = "'0'"
                                        Else
                                            sNewValue = "''"
                                        End If
                                    ElseIf sValue Like "*#" Then
                                        sNewValue = "0"
                                    ElseIf MStrings.EndsWith(sValue, "#", False) Then
                                        sValue = MStrings.AfterSubstrRev(MStrings.RemoveEndSubstr(sValue, "#", False, True), "#", False, False, False, -1, 0)
                                        If MDateTime.MyIsDate(sValue, Date.MinValue, False) Then
                                            sNewValue = "0"
                                        Else
                                            sNewValue = "0"
                                        End If
                                    Else
                                        sNewValue = "0"
                                    End If
                                    'sNewValue replacements
                                    sTemp = MStrings.RemoveEndSubstr(Trim(sStartsWith), sOperator, False, True) & " " & sOperator & " " & sNewValue & sEndsWith
                                End If
                            Else
                            End If
                        Else
                            ' Second case, NULL as left operand, as in "NULL = name" or "NULL +
                            ' 1"; an arithmetic or concatenation operator also qualifies, and then
                            ' sOperator stays empty.
                            If StartsWithOperator(Trim(sEndsWith), sOperator, False) Or _
                                StartsWithMathOperator(Trim(sEndsWith), "+|-|*|/|^|&", "") Then

                                sValue = Trim(RemoveStartingOperator(Trim(sEndsWith)))
                                If MStrings.StartsWith(sValue, "'", False) Then
                                    ' The content of the first quoted literal after the operator
                                    ' is tested as a date, so "NULL = 'abc'" becomes "'' = 'abc'".
                                    sNewValue = MStrings.AfterAndBeforeSubstr(sValue, "'", "'", True, False, False, True, 1, "")
                                    If MDateTime.MyIsDate(sNewValue, Date.MinValue, False) Then
                                        sNewValue = "'0'"
                                    Else
                                        sNewValue = "''"
                                    End If
                                ElseIf sValue Like "#*" Then
                                    sNewValue = "0"
                                ElseIf MStrings.StartsWith(sValue, "#", False) Then
                                    sNewValue = MStrings.AfterAndBeforeSubstr(sValue, "#", "#", True, False, False, True, 1, "")
                                    If MDateTime.MyIsDate(sNewValue, Date.MinValue, False) Then
                                        sNewValue = "0"
                                    Else
                                        sNewValue = "0"
                                    End If
                                Else
                                    sNewValue = "0"
                                End If
                                'sNewValue replacements
                                sTemp = sStartsWith & sNewValue & " " & sOperator & " " & Trim(MStrings.RemoveStartSubstr(Trim(sEndsWith), sOperator, False, False))

                            ElseIf MStrings.EndsWith(sStartsWith, "Str(", False) Then
                                If MStrings.StartsWith(sEndsWith, ")", False) Then
                                    sEndsWith = Mid(sEndsWith, 2)
                                    If StartsWithOperator(Trim(sEndsWith), sOperator, False) Or _
                                        StartsWithMathOperator(Trim(sEndsWith), "+|-|*|/|^|&", "") Then
                                        sValue = Trim(RemoveStartingOperator(Trim(sEndsWith)))
                                        If MStrings.StartsWith(sValue, "'", False) Then
                                            sNewValue = MStrings.AfterAndBeforeSubstr(sValue, "'", "'", True, False, False, True, 1, "")
                                            If MDateTime.MyIsDate(sNewValue, Date.MinValue, False) Then
                                                sNewValue = "'0'"
                                            Else
                                                sNewValue = "''"
                                            End If
                                        ElseIf sValue Like "#*" Then
                                            sNewValue = "0"
                                        ElseIf MStrings.StartsWith(sValue, "#", False) Then
                                            sNewValue = MStrings.AfterAndBeforeSubstr(sValue, "#", "#", True, False, False, True, 1, "")
                                            If MDateTime.MyIsDate(sNewValue, Date.MinValue, False) Then
                                                sNewValue = "0"
                                            Else
                                                sNewValue = "0"
                                            End If
                                        Else
                                            sNewValue = "0"
                                        End If
                                        'sNewValue replacements
                                        sTemp = MStrings.RemoveEndSubstrs(sStartsWith, False, "CStr(", "Str(") & sNewValue & sEndsWith
                                    Else
                                    End If
                                Else
                                End If
                            End If
                        End If
                    End If
                End If
            Else
                Exit While
            End If
        End While

        ProcessCompareWithNulls = sTemp

    End Function

    ''' <summary>
    ''' Changes <male=asd> and "name = 0" => "name = ''" (a zero is changed when compared against any string (or not started with 1 or numeric))
    ''' </summary>
    ''' <param name="sSqlOrExp">String to process</param>
    ''' <param name="sZeroOrOtherChar">Char to process (if 1 then only ones will be processed)</param>
    ''' <returns>String processed</returns>
    ''' <remarks></remarks>
    Public Function ProcessCompareWithZero(ByVal sSqlOrExp As String, Optional ByVal sZeroOrOtherChar As String = "0") As String

        On Error Resume Next
        Dim sStartsWith, sEndsWith, sOperator, sValue, sTempContent As String
        Dim sNewValue, sReplacedWith, sTemp As String
        Dim lInd As Integer = 0
        Dim blnProcessed, blnWasChanged As Boolean

        ' The return value starts as the input, so it is defined even if processing stops early.
        ProcessCompareWithZero = sSqlOrExp

        sTemp = ProcessCompareWithZero
        ' Characters inside single quotes are masked with "X" so that a token inside a string
        ' literal, such as the 0 in 'a0', is never matched; positions found in the mask are used
        ' to split sTemp.
        sTempContent = MStrings.ReplaceContentInQuotesWithChars(sTemp, True, "'", "X", False)
        While True
            blnProcessed = False
            blnWasChanged = False
            sOperator = ""
            sReplacedWith = ""
            ' sZeroOrOtherChar is the token searched for, "0" by default, and the search resumes
            ' after the previous hit.
            lInd = InStr(lInd + 1, sTempContent, sZeroOrOtherChar, CompareMethod.Text)
            If lInd > 0 Then
                sOperator = ""
                sStartsWith = Left(sTemp, lInd - 1)
                sEndsWith = Mid(sTemp, lInd + Len(sZeroOrOtherChar))
                ' The whole-token test means "10" or "x0" are not matched.
                If sStartsWith Like "*[!A-zА-я0-9_]" Or sStartsWith = "" Then
                    If sEndsWith Like "[!A-zА-я0-9_]*" Or sEndsWith = "" Then
                        ' Token as right operand: a quoted left operand gives "''", or the token
                        ' in quotes when the quoted text is a date; every other case keeps the
                        ' token itself and only normalizes spacing.
                        If EndsWithOperator(Trim(sStartsWith), sOperator, False) Then
                            sValue = Trim(RemoveEndingOperator(Trim(sStartsWith)))
                            If sOperator > "" Then
                                If MStrings.EndsWith(sValue, "'", False) Then
                                    sNewValue = MStrings.AfterSubstrRev(MStrings.RemoveEndSubstr(sValue, "'", False, True), "'", False, False, False, -1, 0)
                                    If MDateTime.MyIsDate(sNewValue, Date.MinValue, False) Then
                                        sReplacedWith = "'" & sZeroOrOtherChar & "'"
                                    Else
                                        sReplacedWith = "''"
                                    End If
                                ElseIf sValue Like "*#" Then
                                    sReplacedWith = sZeroOrOtherChar
                                ElseIf MStrings.EndsWith(sValue, "#", False) Then
                                    sNewValue = MStrings.AfterSubstrRev(MStrings.RemoveEndSubstr(sValue, "#", False, True), "#", False, False, False, -1, 0)
                                    If MDateTime.MyIsDate(sNewValue, Date.MinValue, False) Then
                                        sReplacedWith = sZeroOrOtherChar
                                    Else
                                        sReplacedWith = sZeroOrOtherChar
                                    End If
                                Else
                                    sReplacedWith = sZeroOrOtherChar
                                End If
                                'sNewValue replacements
                                sTemp = MStrings.RemoveEndSubstr(Trim(sStartsWith), sOperator, False, True) & " " & _
                                        sOperator & " " & _
                                        sReplacedWith & sEndsWith
                                ' The change flag makes the mask be rebuilt from the new text
                                ' before the next search.
                                blnWasChanged = True
                            Else
                            End If
                        Else
                            ' Token as left operand: an arithmetic operator passes this test but
                            ' leaves sOperator empty, so the check below skips it unchanged.
                            If StartsWithOperator(Trim(sEndsWith), sOperator, False) Or _
                                StartsWithMathOperator(Trim(sEndsWith), "+|-|*|/|^|&", "") Then
                                If sOperator > "" Then
                                    sValue = Trim(RemoveStartingOperator(Trim(sEndsWith)))
                                    If MStrings.StartsWith(sValue, "'", False) Then
                                        sNewValue = MStrings.AfterAndBeforeSubstr(sValue, "'", "'", True, False, False, True, 1, "")
                                        If MDateTime.MyIsDate(sNewValue, Date.MinValue, False) Then
                                            sReplacedWith = "'" & sZeroOrOtherChar & "'"
                                        Else
                                            sReplacedWith = "''"
                                        End If
                                    ElseIf sValue Like "#*" Then
                                        sReplacedWith = sZeroOrOtherChar
                                    ElseIf MStrings.StartsWith(sValue, "#", False) Then
                                        sNewValue = MStrings.AfterAndBeforeSubstr(sValue, "#", "#", True, False, False, True, 1, "")
                                        If MDateTime.MyIsDate(sNewValue, Date.MinValue, False) Then
                                            sReplacedWith = sZeroOrOtherChar
                                        Else
                                            sReplacedWith = sZeroOrOtherChar
                                        End If
                                    Else
                                        sReplacedWith = sZeroOrOtherChar
                                    End If
                                    'sNewValue replacements
                                    sTemp = sStartsWith & sReplacedWith & " " & sOperator & " " & _
                                            Trim(MStrings.RemoveStartSubstr(Trim(sEndsWith), sOperator, False, False))
                                    blnWasChanged = True
                                End If
                            End If
                        End If
                    End If
                End If
                ' After a rewrite the masked copy is rebuilt so that later positions match the new
                ' text.
                If blnWasChanged Then sTempContent = MStrings.ReplaceContentInQuotesWithChars(sTemp, True, "'", "X", False)
            Else
                Exit While
            End If
        End While

        ' These fixed replacements always target a quoted "0", whatever token was searched for: a
        ' quoted zero compared with a string literal on either side becomes an empty string.
        sTemp = Replace(sTemp, "'' = '0'", "'' = ''")
        sTemp = Replace(sTemp, "'0' = ''", "'' = ''")
        sTemp = Replace(sTemp, "' = '0'", "' = ''")
        sTemp = Replace(sTemp, "'0' = '", "'' = '")
        ' Like with no wildcards is an exact match here, so only the whole text "1 = '0'" becomes
        ' "1 = 0".
        If sTemp Like "1 = '0'" Then sTemp = "1 = 0"
        ProcessCompareWithZero = sTemp

    End Function

    ''' <summary>
    ''' Changes <male=asd> and "name = 1" => "name = '1'" (a one is changed when compared against any string (or not started with number))
    ''' </summary>
    ''' <param name="sSqlOrExp">String to process</param>
    ''' <returns>String processed</returns>
    ''' <remarks></remarks>
    Public Function ProcessCompareWithOne(ByVal sSqlOrExp As String) As String
        ' Runs the zero logic for the token "1": "'abc' = 1" becomes "'abc' = ''", and a quoted
        ' date operand gives "'1'".
        ProcessCompareWithOne = ProcessCompareWithZero(sSqlOrExp, "1")
    End Function

    ''' <summary>
    ''' Changes <male=asd> and "name = -1" => "name = ''" (-1 replaced with ''))
    ''' </summary>
    ''' <param name="sSqlOrExp">String to process</param>
    ''' <returns>String processed</returns>
    ''' <remarks></remarks>
    Public Function ProcessCompareWithMinusOne(ByVal sSqlOrExp As String) As String
        ' Runs the zero logic for "-1"; the whole-token test needs a non-word character before the
        ' minus sign, which "x = -1" provides.
        ProcessCompareWithMinusOne = ProcessCompareWithZero(sSqlOrExp, "-1")
    End Function

#Region "Operator get/replace"

    ''' <summary>
    ''' Removes comparison operator from string start
    ''' </summary>
    ''' <param name="sExpression">String to remove from</param>
    ''' <returns>String without operator</returns>
    ''' <remarks></remarks>
    Public Function RemoveStartingOperator(ByVal sExpression As String) As String

        On Error Resume Next

        Dim sRes, sResOp As String

        Debug.Assert(Not sExpression Like "* NOT *")

        sRes = Trim(sExpression)
        ' The operator text found is cut from the front and the rest trimmed, so " >= 5" returns
        ' "5"; when no operator is found the trimmed input is returned.
        sResOp = GetStartingOperator(sRes)
        If sResOp > "" Then
            sRes = MStrings.RemoveStartSubstr(sRes, sResOp, False, False)
        End If
        Return Trim(sRes)

    End Function

    ''' <summary>
    ''' Gets comparison operator if expression starts with
    ''' </summary>
    ''' <param name="sExpression">Expression to return operator for</param>
    ''' <returns>Operator string</returns>
    ''' <remarks></remarks>
    Public Function GetStartingOperator(ByVal sExpression As String) As String

        On Error Resume Next
        Dim sRes As String

        Debug.Assert(Not sExpression Like "* NOT *" Or Day(Now) = 29)
        sRes = Trim(sExpression)

        ' Symbol operators are taken as everything before the first letter, space or "(", so ">=
        ' x" gives ">=".
        If sRes Like "[<>=]*" Then
            sRes = Trim(MStrings.BeforePattern(sRes, "[A-z (]", True, 0, 1, True, False))
        ElseIf sRes Like "[A-z]*" Then
            sRes = Trim(MStrings.BeforeSubstr(sRes, " ", True, 1, True, True, False, 0))
            If UCase(sRes) <> "LIKE" Then sRes = ""
        End If
        Return sRes

    End Function

#End Region


End Module
