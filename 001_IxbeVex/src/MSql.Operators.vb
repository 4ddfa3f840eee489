' Helpers that read and rewrite SQL text or expressions around comparison operators. They count
' select fields, force float division, find or strip a leading or trailing comparison operator,
' and replace NULL, 0, 1 or -1 in comparisons with a value that fits the other operand.
' ProcessCompareWithNulls and ProcessCompareWithZero scan their input with InStr in a GoTo loop
' and check word boundaries around each hit. They then call EndsWithOperator or StartsWithOperator
' to find the operator, and RemoveEndingOperator or RemoveStartingOperator (through
' GetEndingOperator and GetStartingOperator) to reach the operand. The operand's shape (quoted,
' ending or starting with a digit, or wrapped in #) picks the replacement. Every function uses On
' Error Resume Next, so a failing helper leaves its variable at its previous or default value
' instead of raising.
Imports System.Data.SqlClient
Imports System.Web
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Partial Public Module MSql

''' <summary>
''' Returns the number of comma-separated items in the select list: 0 for empty input, an empty
''' select clause or "*". For "select a, max(b, c) from t", the comma count is taken on the clause
''' after ReplaceContentInParenthesesWithChars has filled parenthesized content with spaces, so a
''' comma it replaces is not counted. That gives 1 comma + 1 = 2.
''' </summary>
Function CountFieldsInSelect(ByVal sSql As String) As Integer
'counts the fields in the select part only

    On Error Resume Next

    ' Exit Function returns here before any assignment, so the result is the Integer default 0.
    If sSql = "" Then Exit Function

    Dim iOut As Integer
    Dim sSelect As String: sSelect = GetSelectClause(sSql, -1, True)  '"select FirstName as First, LastName as Last
    If sSelect > "" Then '---------------------------------------------------------------------------------------->>
        If sSelect = "*" Then
            iOut = 0
        Else
            Dim sSelectProcessed As String: sSelectProcessed = ReplaceContentInParenthesesWithChars(sSelect, True, " ")
            ' Items are one more than the separating commas, so a single field with no comma gives
            ' 1.
            iOut = SubstringCount(sSelectProcessed, ",", False, Nothing) + 1
        End If
    End If '----------------------------------------------------------------------------------------------------<<


    CountFieldsInSelect = iOut

End Function
''' <summary>
''' Appends ".00" to each plain integer that directly follows a "/", so the division is not done on
''' two integers. For example, "a / 3 + 1" becomes "a / 3.00 + 1", while "a / 3.5" and "a / b" are
''' left as they are. Whitespace after the slash is trimmed and replaced by a single space only if a
''' space was there, so "a /   3" becomes "a / 3.00".
''' </summary>
Function ReplaceDigitsForFloatWhenDividing(sExp As String) As String

    On Error Resume Next

    Dim sOut As String = sExp

    Dim iPosOfDiv As Integer,  bSpace As Boolean
    Dim sLeft As String, sRight As String, sNumber As String
NextDiv:
    ' The search resumes one character after the last slash found, starting at 1 on the first
    ' pass, and the loop ends when InStr returns 0. The inserted ".00" contains a period, so a
    ' number already rewritten is not extended again.
    iPosOfDiv = InStr(iPosOfDiv + 1, sOut, "/", vbBinaryCompare)
    If iPosOfDiv > 0 Then
        sLeft = Left(sOut, iPosOfDiv)
        sRight = Mid(sOut, iPosOfDiv + 1)
        ' Records whether a space followed the slash before Trim removes it, so the rebuilt text
        ' can restore one space.
        bSpace = (Left(sRight, 1) = " ")
        sRight = Trim(sRight)
        ' In Like, "#" matches one digit, so only text that starts with a digit after the slash is
        ' considered.
        If sRight Like "#*" Then
            sNumber = GetStartingNumber(sRight, False)
            ' A leading number that already holds a comma or period is treated as non-integer and
            ' left unchanged.
            If Not ContainsAny(sNumber, True, ",", ".") Then
                If IsNumeric(sNumber) Then
                    sRight = sNumber & ".00" & Mid(sRight, Len(sNumber) + 1)
                    sOut = sLeft & IIf(bSpace, " ", "") & sRight
                End If
            End If

        End If

        GoTo NextDiv
    End If
    ReplaceDigitsForFloatWhenDividing = sOut
End Function
''' <summary>
''' Returns True and puts the operator into sOperator_out when the trimmed expression begins with a
''' comparison operator. Two-character operators are tested before their one-character prefixes, so
''' "&gt;= 5" yields "&gt;=" and not "&gt;". A leading "&lt;" is handled after the Select, because
''' "&lt;word&gt;" is also allowed as a placeholder.
''' </summary>
Public Function StartsWithOperator(ByVal sExpression As String, _
                    Optional ByRef sOperator_out As String = "", _
                               Optional ByVal bAdvanced As Boolean = True) As Boolean
'compare operators allowed : < <= > >= = <> LIKE IS
'has no parameters: IN NOT? EXISTS ALL ANY ISNULL ALL SOME BETWEEN
'if bAdvanced, whole words can be used, too: LIKE, NOT LIKE, IS;
'	so if bAdvanced, the function will return True for sExpression = "IS NOT"
'Example if sExpression = "<> 3"
' then it  has starting operator "<>" and sOperator_out will be "<>"

    On Error Resume Next

    ' Cleared first so a caller never reads an operator left from an earlier call when the result
    ' is False.
    sOperator_out = ""


    Dim sExp As String: sExp = Trim(sExpression)
    Select Case True
    Case StartsWith(sExp, ">=", False)
        StartsWithOperator = True:  sOperator_out = ">="
    Case StartsWith(sExp, "<=", False)
        StartsWithOperator = True:  sOperator_out = "<="
    Case StartsWith(sExp, "=", False)
        StartsWithOperator = True:  sOperator_out = "="
    Case StartsWith(sExp, "<>", False)
        StartsWithOperator = True:  sOperator_out = "<>"
    Case StartsWith(sExp, ">", False)
        StartsWithOperator = True:  sOperator_out = ">"

    ' Reached only when none of the symbol cases matched. The word operators must be followed by a
    ' space, so "LIKEWISE" is not taken for LIKE, while "IS NOT NULL" yields "IS".
    Case bAdvanced = True
        Select Case True
        Case StartsWith(sExp, "LIKE ", False)
            StartsWithOperator = True:  sOperator_out = "LIKE"

        Case StartsWith(sExp, "NOT LIKE ", False)
            StartsWithOperator = True:  sOperator_out = "NOT LIKE"

        Case StartsWith(sExp, "IS ", False)
            StartsWithOperator = True:  sOperator_out = "IS"

        End Select
    End Select

    If Not StartsWithOperator Then

        ' "<<" would reach here as well, and "<>" never does, because it was matched above.
        If StartsWith(sExp, "<", False) Then '--------------------------------------------------------------------------
            ' Text after the "<": a leading space means a plain less-than, such as "< 23".
            Dim sAfterAngle As String: sAfterAngle = Mid(sExp, 2)
            'If not the operator is "<",
            '(if sExp =  "< 23")
            'but could be "<this>"  a user defined field or a word like this:
            If sAfterAngle Like " *" Then
                StartsWithOperator = True:  sOperator_out = "<"
            Else
                ' Position of the ">" that closes the angle opened at position 1. For "<abc> x"
                ' this is 5, and Mid(sExp, 2, 3) takes "abc".
                Dim iClBr As Integer: iClBr = GetClosingAnglesIn(sExp, 1)
                Dim sInsideAngles As String
                If iClBr > 0 Then
                    sInsideAngles = Mid(sExp, 2, iClBr - 2)
                    If sInsideAngles > "" Then
                        ' A single English word between the angles, as in "<Price>", is read as a
                        ' placeholder and not as an operator. Any other content makes the "<" an
                        ' operator. When the angles are empty, the result stays False.
                        If IsEngWord(sInsideAngles, False, True) Then '<ENG_WORD_WHOLE>
                            StartsWithOperator = False
                        Else
                            StartsWithOperator = True:  sOperator_out = "<"
                        End If
                    End If
                Else
                    'the usual operator < with something else afterwards:
                    StartsWithOperator = True:  sOperator_out = "<"
                End If
            End If

        End If
    End If '---------------------------------------------------------------------------------------------------------<</
    ' Debug builds stop when the trimmed expression begins with "NOT ".
    Debug.Assert(Not StartsWith(sExp, "NOT ", False))
End Function
''' <summary>
''' Mirror of StartsWithOperator for the end of the trimmed expression. "&lt;&gt;" is tested before
''' "&lt;" and "&gt;=" / "&lt;=" before "=". In advanced mode " NOT LIKE" is tested before " LIKE",
''' so "x NOT LIKE" yields "NOT LIKE" and not "LIKE". The word operators need a space in front of
''' them, so "BETWEEN" and "UNLIKE" are not matched. A trailing "&gt;" is decided after the Select,
''' because it may close a "&lt;word&gt;".
''' </summary>
Public Function EndsWithOperator(ByVal sExpression As String, _
                    Optional ByRef sOperator_out As String = "", _
                    Optional ByVal bAdvanced As Boolean = True) As Boolean
'compare operators allowed : < <= > >= = <> LIKE IS
'has no parameters: IN NOT? EXISTS ALL ANY ISNULL ALL SOME BETWEEN
'if bAdvanced, these whole words can be used, too: LIKE, NOT LIKE, IS;
'Note: sExpression = "BETWEEN "   returns False

    On Error Resume Next

    sOperator_out = ""

    Dim sExp As String: sExp = Trim(sExpression)
    Select Case True
    Case EndsWith(sExp, ">=", False)
        EndsWithOperator = True:  sOperator_out = ">="
    Case EndsWith(sExp, "<=", False)
        EndsWithOperator = True:  sOperator_out = "<="
    Case EndsWith(sExp, "=", False)
        EndsWithOperator = True:  sOperator_out = "="
    Case EndsWith(sExp, "<>", False)
        EndsWithOperator = True:  sOperator_out = "<>"
    Case EndsWith(sExp, "<", False)
        EndsWithOperator = True:  sOperator_out = "<"

    ' Evaluated only when no symbol case matched; callers in this module pass False, so for them
    ' only symbol operators count.
    Case bAdvanced
        Select Case True
        Case EndsWith(sExp, " NOT LIKE", False)
            EndsWithOperator = True:  sOperator_out = "NOT LIKE"

        Case EndsWith(sExp, " LIKE", False)
            EndsWithOperator = True:  sOperator_out = "LIKE"

        Case EndsWith(sExp, " IS", False)
            EndsWithOperator = True:  sOperator_out = "IS"

        End Select
    End Select

    If Not EndsWithOperator Then

        If EndsWith(sExp, ">", False) Then '- ">" may also close a <word>
            ' Position of the last "<". If there is none, the ">" can only be a comparison.
            Dim iAngleOpningPos As Integer: iAngleOpningPos = InStrRev(sExp, "<")
            If iAngleOpningPos = 0 Then '-------------------------------------sExp contains no <
                EndsWithOperator = True:  sOperator_out = ">"
            Else
                ' Takes the characters between that "<" and the final ">". For "x <ab>", Len is 6
                ' and the position is 3, so Mid(sExp, 4, 2) gives "ab".
                Dim sInside As String: sInside = Mid(sExp, iAngleOpningPos + 1, Len(sExp) - iAngleOpningPos - 1)

                ' Letters (Latin or Cyrillic), digits and underscore mark a "<word>" placeholder.
                ' Any other character, such as the spaces in "a < b >", makes the ">" an operator.
                If sInside Like "*[!A-zА-я0-9_]*" Then '---- the angles hold a non-word char
                    EndsWithOperator = True:  sOperator_out = ">"
                Else
                    EndsWithOperator = False:  sOperator_out = ""
                End If
            End If
        End If
    End If

End Function

''' <summary>
''' Rewrites each whole-word NULL (matched case-insensitively) that is compared by a symbol
''' operator. In a WHERE context, "Name = NULL" becomes "Name IS NULL" and "&lt;&gt;" becomes IS NOT
''' NULL. When the other operand is a literal, NULL is instead replaced by a value of its kind:
''' "'abc' = NULL" gives "'abc' = ''" and "5 = NULL" gives "5 = 0". NULL before an operator, and
''' Str(NULL) or CStr(NULL) before one, are replaced the same way from the right operand.
''' </summary>
Function ProcessCompareWithNulls(ByVal sSqlOrExp As String) As String
'changes all data like  "field = NULL" into "field IS NULL"
'changes all data like  "field <> NULL" into "field IS NOT NULL"

    On Error Resume Next

    Dim sOut As String: sOut = sSqlOrExp
    Dim iPosOfNull As Integer
    Dim iPos_where As Integer, iPos_Set As Integer
    Dim sAfterNull As String, sOp As String, sBeforeOp As String
    Dim sAfterOp As String, sCharBeforeZero As String
    Dim bItsOk As Boolean
NextNull:
        ' VB re-runs an initializer each time execution passes the declaration, so this and the
        ' resets below clear the previous occurrence's values on every loop pass.
        Dim sBeforeNull As String = ""
        sAfterNull = ""
        sOp = ""
        sBeforeOp = ""
        sAfterOp = ""
        sCharBeforeZero = ""
        bItsOk = False
        ' vbTextCompare makes the search case-insensitive. The scan continues one character after
        ' the previous hit in the text that may already have been rewritten.
        iPosOfNull = InStr(iPosOfNull + 1, sOut, "NULL", vbTextCompare)
        If iPosOfNull > 0 Then
            sOp = ""
            sBeforeNull = Left(sOut, iPosOfNull - 1)
            sAfterNull = Mid(sOut, iPosOfNull + 4)
            ' Word-boundary test: NULL must be preceded and followed by a non-word character or by
            ' the string edge. This excludes ISNULL and NULLIF, for example.
            If sBeforeNull Like "*[!A-zА-я0-9_]" Or sBeforeNull = "" Then
                If sAfterNull Like "[!A-zА-я0-9_]*" Or sAfterNull = "" Then

                    ' With bAdvanced False, IS and LIKE are never taken as operators. Text already
                    ' rewritten to IS NULL or IS NOT NULL therefore matches no branch and is left
                    ' as it is when the scan meets it.
                    If EndsWithOperator(Trim(sBeforeNull), sOp, False) Then
                        ' sBeforeOp is the left operand and everything before it, without the
                        ' operator; it decides which replacement fits.
                        sBeforeOp = Trim(RemoveEndingOperator(Trim(sBeforeNull)))
                        If sOp > "" Then '-------------------------------------------

                            Select Case True
                            Case sOp = "=" Or sOp = "<>" '--(CASE #1)-----


                                ' The last " where " and the last " set " before NULL decide
                                ' whether "= NULL" is a condition or an assignment. Both searches
                                ' need spaces around the word.
                                iPos_where = InStrRev(sBeforeNull, " where ", , CompareMethod.Text)
                                iPos_Set = InStrRev(sBeforeNull, " set ", , CompareMethod.Text)
                                Select Case True
                                Case iPos_where > iPos_Set
                                    bItsOk = True
                                ' Only SET precedes, so "SET a = NULL" is an assignment and must
                                ' keep "= NULL".
                                Case iPos_where = 0 And iPos_Set > 0
                                    bItsOk = False
                                Case iPos_where = 0 And iPos_Set = 0
                                    bItsOk = True
                                Case Else
                                    bItsOk = True
                                    Debug.Assert(Day(Now) = 13)
                                End Select

                                ' An UPDATE such as "UPDATE t SET a = NULL WHERE id = 1" has its
                                ' WHERE after NULL, so that NULL is also left alone.
                                If iPos_Set > 0 And ContainsWholeWord(sAfterNull, "WHERE", False, "[!A-zА-я0-9_]", 0, "", "") Then
                                    bItsOk = False
                                End If


                                If bItsOk Then '-------------------------------------where cond<>NULL
                                    ' The left operand is a quoted literal. The text between its
                                    ' last two quotes is checked: a date gives "'0'", anything
                                    ' else gives "''". For "WHERE 'abc' = NULL", "abc" is not a
                                    ' date, so NULL becomes "''".
                                    If EndsWith(sBeforeOp, "'", False) Then
                                        Dim sBeforeQuote As String: sBeforeQuote = RemoveEndSubstr(sBeforeOp, "'", False, True)
                                        Dim sAfterQuote As String: sAfterQuote = AfterSubstrRev(sBeforeQuote, "'", False, False, False, -1, 0)
                                        If MyIsDate(sAfterQuote, Date.MinValue, False) Then
                                            sCharBeforeZero = "'0'"
                                        Else
                                            sCharBeforeZero = "''"
                                        End If
    '----------------------------------------------------------------------------<<where cond ends with closing quotes
                                    ElseIf sBeforeOp Like "*#" Then '==========>>where cond ends with a digit
                                        sCharBeforeZero = "0"
                                    ElseIf EndsWith(sBeforeOp, "#", False) Then
                                        Dim sBeforeAngleBr As String: sBeforeAngleBr = RemoveEndSubstr(sBeforeOp, "#", False, True)
                                        Dim sAfterAngleBr As String: sAfterAngleBr = AfterSubstrRev(sBeforeAngleBr, "#", False, False, False, -1, 0)
                                        If MyIsDate(sAfterAngleBr, Date.MinValue, False) Then
                                            sCharBeforeZero = "0"
                                        End If
    'NOTE that UNLIKE the DATE where RDBMS require the date and separators between the parts of date to be single quoted, the time is NOT surrounded by single quotes!!!!
                                    End If '(CASE #1)====>>

                                    ' A literal type was found, so the operator is kept and NULL
                                    ' is replaced: "WHERE 5 = NULL" gives "WHERE 5 = 0".
                                    If sCharBeforeZero > "" Then
                                        sOut = RemoveEndSubstr(Trim(sBeforeNull), sOp, False, True) _
                                               & " " & sOp & " " & sCharBeforeZero & sAfterNull


                                    ElseIf sOp = "=" Then
                                        ' No literal on the left, so "WHERE Name = NULL" becomes
                                        ' "WHERE Name IS NULL " followed by the rest of the text.
                                        sOut = RemoveEndSubstr(Trim(sBeforeNull), sOp, False, True) _
                                               & " IS NULL " & sAfterNull

                                    ElseIf sOp = "<>" Then
                                        sOut = RemoveEndSubstr(Trim(sBeforeNull), sOp, False, True) _
                                               & " IS NOT NULL " & sAfterNull


                                    End If
                                End If

                            ' The remaining operators (<, >, <=, >=) have no IS form, so NULL is
                            ' always replaced by a value. An operand of unknown kind defaults to
                            ' 0.
                            Case Else


                                If EndsWith(sBeforeOp, "'", False) Then
                                    Dim sBeforeQuote As String: sBeforeQuote = RemoveEndSubstr(sBeforeOp, "'", False, True)
                                    Dim sAfterQuote As String: sAfterQuote = AfterSubstrRev(sBeforeQuote, "'", False, False, False, -1, 0)
                                    If MyIsDate(sAfterQuote, Date.MinValue, False) Then
                                        sCharBeforeZero = "'0'"
                                    Else
                                        sCharBeforeZero = "''"
                                    End If
                                ElseIf sBeforeOp Like "*#" Then
                                    sCharBeforeZero = "0"
                                ElseIf EndsWith(sBeforeOp, "#", False) Then
                                    Dim sBeforeAngleBr As String: sBeforeAngleBr = RemoveEndSubstr(sBeforeOp, "#", False, True)
                                    Dim sAfterAngleBr As String: sAfterAngleBr = AfterSubstrRev(sBeforeAngleBr, "#", False, False, False, -1, 0)
                                    If MyIsDate(sAfterAngleBr, Date.MinValue, False) Then
                                        sCharBeforeZero = "0"
                                    Else
                                        sCharBeforeZero = "0"
                                    End If

                                Else 'comparison with 0 when sBeforeOp ends with neither ' nor # - probably property or smth else
                                    sCharBeforeZero = "0"
                                End If

                                ' The left side is trimmed, and the operator is removed and then
                                ' written back with single spaces around it before the
                                ' replacement.
                                sOut = RemoveEndSubstr(Trim(sBeforeNull), sOp, False, True) _
                                       & " " & sOp & " " & sCharBeforeZero & sAfterNull


                            End Select
                        End If '------------------------------------------------------------sOp>"
                    ElseIf StartsWithOperator(Trim(sAfterNull), sOp, False) Or _
                            StartsWithMathOperator(Trim(sAfterNull), "+|-|*|/|^|&", "") Then
                        sAfterOp = Trim(RemoveStartingOperator(Trim(sAfterNull)))
                        If StartsWith(sAfterOp, "'", False) Then '-quoted
                            ' Text between the first pair of quotes on the right, such as "abc" in
                            ' "NULL = 'abc'", which becomes "'' = 'abc'".
                            Dim sAfterQuoteBefore As String: sAfterQuoteBefore = _
                                AfterAndBeforeSubstr(sAfterOp, "'", "'", True, False, False, True, 1, "")

                            If MyIsDate(sAfterQuoteBefore, Date.MinValue, False) Then
                                sCharBeforeZero = "'0'"
                            Else
                                sCharBeforeZero = "''"
                            End If


                        ElseIf sAfterOp Like "#*" Then '==========>>where cond starts with a digit
                            sCharBeforeZero = "0"

                        ElseIf StartsWith(sAfterOp, "#", False) Then
                            'The RDBMS require the date and separators between the parts of date to be single quoted
                            'The time  mostly not surrounded by single quotes, but this is NOT a standard!
                            Dim sAfterHashBefore As String: sAfterHashBefore = _
                                AfterAndBeforeSubstr(sAfterOp, "#", "#", True, False, False, True, 1, "")
                            If MyIsDate(sAfterHashBefore, Date.MinValue, False) Then
                                sCharBeforeZero = "0"
                            Else
                                'zero compared to time
                                sCharBeforeZero = "0"
                            End If
                        Else
                            sCharBeforeZero = "0"
                        End If

                        ' The right side is rebuilt without its operator, which is written back
                        ' between the replacement and the operand.
                        sOut = sBeforeNull & sCharBeforeZero & " " & sOp & " " & _
                                "" & Trim(RemoveStartSubstr(Trim(sAfterNull), sOp, False, False))
                    ElseIf EndsWith(sBeforeNull, "Str(", False) Then
                        If StartsWith(sAfterNull, ")", False) Then
                            sAfterNull = Mid(sAfterNull, 2)
                            If StartsWithOperator(Trim(sAfterNull), sOp, False) Or _
                                    StartsWithMathOperator(Trim(sAfterNull), "+|-|*|/|^|&", "") Then
                                sAfterOp = Trim(RemoveStartingOperator(Trim(sAfterNull)))
                                If StartsWith(sAfterOp, "'", False) Then '-quoted
                                    Dim sAfterQuoteBefore As String: sAfterQuoteBefore = _
                                        AfterAndBeforeSubstr(sAfterOp, "'", "'", True, False, False, True, 1, "")

                                    If MyIsDate(sAfterQuoteBefore, Date.MinValue, False) Then
                                        sCharBeforeZero = "'0'"
                                    Else
                                        sCharBeforeZero = "''"
                                    End If


                                ElseIf sAfterOp Like "#*" Then '==========>>where cond starts with a digit
                                    sCharBeforeZero = "0"

                                ElseIf StartsWith(sAfterOp, "#", False) Then
                                    Dim sAfterHashBefore As String: sAfterHashBefore = _
                                        AfterAndBeforeSubstr(sAfterOp, "#", "#", True, False, False, True, 1, "")
                                    If MyIsDate(sAfterHashBefore, Date.MinValue, False) Then
                                        sCharBeforeZero = "0"
                                    Else
                                        'zero compared to time
                                        sCharBeforeZero = "0"
                                    End If
                                Else
                                    sCharBeforeZero = "0"
                                End If

                                sOut = RemoveEndSubstrs(sBeforeNull, False, "CStr(", "Str(") _
                                        & sCharBeforeZero & sAfterNull

                            End If

                        End If

                    End If '=========================================== EndsWithOperator

                End If '---------------------------------------------------sAfterNull
            End If '---------------------------------------------------sBeforeNull
            ' Loops until InStr finds no further NULL; the result is the text after all rewrites.
            GoTo NextNull
        End If')iPosOfNull
    ProcessCompareWithNulls = sOut
End Function
''' <summary>
''' Same scan as ProcessCompareWithNulls, for a whole-word sZeroOrOtherChar compared by a symbol
''' operator. The token becomes "''" when the other operand is a non-date quoted literal, or is
''' wrapped in quotes when that literal is a date. Otherwise it stays the same, though the spacing
''' around the operator is normalized. Unlike NULL, a token with only a math operator after it is
''' not rewritten.
''' </summary>
Public Function ProcessCompareWithZero(ByVal sSqlOrExp As String, _
                            Optional ByVal sZeroOrOtherChar As String = "0") As String
'changes a 0 compared to quoted text into '', e.g.  'abc' = 0 into 'abc' = ''
'sZeroOrOtherChar is a param here, i.e can be other digit or char

    On Error Resume Next

    Dim sOut As String: sOut = sSqlOrExp
    Dim iPosOfZero As Integer
    Dim sAfterZero As String, sOp As String
    Dim sCharBeforeZeroModified As String, sCharBeforeZero As String
    Dim bItsOk As Boolean, bWasModified As Boolean
    ' Working copy with quoted content overwritten by "X", so a 0 inside a string literal is not
    ' found. Positions found here index into sOut, so the two must keep the same length; the copy
    ' is rebuilt after each rewrite.
    Dim sSuspectStripped As String: sSuspectStripped = ReplaceContentInQuotesWithChars(sOut, True, "'", "X", False)
NextZero:
        bWasModified = False
        bItsOk = False
        sOp = ""
        sCharBeforeZeroModified = ""
        iPosOfZero = InStr(iPosOfZero + 1, sSuspectStripped, sZeroOrOtherChar, vbTextCompare)
        If iPosOfZero > 0 Then
            sOp = ""
            ' Despite its name, this holds all the text before the matched token.
            sCharBeforeZero = Left(sOut, iPosOfZero - 1)
            sAfterZero = Mid(sOut, iPosOfZero + Len(sZeroOrOtherChar))
            Dim sBeforeZero As String
            ' Same word-boundary test as for NULL, so the 0 in "10" or "x0" is skipped.
            If sCharBeforeZero Like "*[!A-zА-я0-9_]" Or sCharBeforeZero = "" Then
                If sAfterZero Like "[!A-zА-я0-9_]*" Or sAfterZero = "" Then
                    If EndsWithOperator(Trim(sCharBeforeZero), sOp, False) Then

                        sBeforeZero = Trim(RemoveEndingOperator(Trim(sCharBeforeZero)))

                        If sOp > "" Then '--------------------------------------------------------------------\\ sOp>""

                            ' For "'abc' = 0", the text between the last two quotes is "abc",
                            ' which is not a date, so the 0 becomes "''".
                            If EndsWith(sBeforeZero, "'", False) Then
                                Dim sBeforeQuote As String: sBeforeQuote = RemoveEndSubstr(sBeforeZero, "'", False, True)
                                Dim sAfterQuote As String: sAfterQuote = AfterSubstrRev(sBeforeQuote, "'", False, False, False, -1, 0)
                                If MyIsDate(sAfterQuote, Date.MinValue, False) Then
                                    sCharBeforeZeroModified = "'" & sZeroOrOtherChar & "'"
                                Else
                                    sCharBeforeZeroModified = "''"
                                End If
                            ElseIf sBeforeZero Like "*#" Then
                                sCharBeforeZeroModified = sZeroOrOtherChar
                            ElseIf EndsWith(sBeforeZero, "#", False) Then
                                'NOTE that UNLIKE the DATE where RDBMS require the date and separators between the parts of date to be single quoted, the time is NOT surrounded by single quotes!!!!
                                Dim sBeforeAngleBr As String: sBeforeAngleBr = RemoveEndSubstr(sBeforeZero, "#", False, True)
                                Dim sAfterAngleBr As String: sAfterAngleBr = AfterSubstrRev(sBeforeAngleBr, "#", False, False, False, -1, 0)
                                If MyIsDate(sAfterAngleBr, Date.MinValue, False) Then
                                    sCharBeforeZeroModified = sZeroOrOtherChar
                                Else
                                    'zero compared to time
                                    sCharBeforeZeroModified = sZeroOrOtherChar
                                End If
                            Else
                                'zero compared to non char type
                                sCharBeforeZeroModified = sZeroOrOtherChar
                            End If
                            ' Rebuilt with single spaces around the operator, even when the token
                            ' itself is unchanged, as in "5 = 0".
                            sOut = RemoveEndSubstr(Trim(sCharBeforeZero), sOp, False, True) _
                                   & " " & sOp & " " & sCharBeforeZeroModified & sAfterZero
                            bWasModified = True
                        End If '------------------------------------------------------------sOp>""

                    ElseIf StartsWithOperator(Trim(sAfterZero), sOp, False) Or _
                            StartsWithMathOperator(Trim(sAfterZero), "+|-|*|/|^|&", "") Then
                        ' Here an operator is required; a math operator alone leaves the text as
                        ' it is.
                        If sOp > "" Then '**************************************************
                            Dim sAfterOp As String: sAfterOp = Trim(RemoveStartingOperator(Trim(sAfterZero)))
                            If StartsWith(sAfterOp, "'", False) Then '-quoted
                                Dim sAfterQuoteBefore As String: sAfterQuoteBefore = _
                                    AfterAndBeforeSubstr(sAfterOp, "'", "'", True, False, False, True, 1, "")

                                If MyIsDate(sAfterQuoteBefore, Date.MinValue, False) Then
                                    sCharBeforeZeroModified = "'" & sZeroOrOtherChar & "'"
                                Else
                                    sCharBeforeZeroModified = "''"
                                End If


                            ElseIf sAfterOp Like "#*" Then '==========>>where cond starts with a digit
                                sCharBeforeZeroModified = sZeroOrOtherChar

                            ElseIf StartsWith(sAfterOp, "#", False) Then
                                'The RDBMS require the date and separators between the parts of date to be single quoted
                                'The time  mostly not surrounded by single quotes, but this is NOT a standard!
                                Dim sAfterHashBefore As String: sAfterHashBefore = _
                                    AfterAndBeforeSubstr(sAfterOp, "#", "#", True, False, False, True, 1, "")
                                If MyIsDate(sAfterHashBefore, Date.MinValue, False) Then
                                    sCharBeforeZeroModified = sZeroOrOtherChar
                                Else
                                    'zero compared to time
                                    sCharBeforeZeroModified = sZeroOrOtherChar
                                End If
                            Else

                                sCharBeforeZeroModified = sZeroOrOtherChar
                            End If

                            ' For "0 = 'abc'", this yields "'' = 'abc'".
                            sOut = sCharBeforeZero & sCharBeforeZeroModified & " " & sOp & " " & _
                                "" & Trim(RemoveStartSubstr(Trim(sAfterZero), sOp, False, False))
                            bWasModified = True
                        End If '======================================================

                    End If
                End If

            End If

            If bWasModified Then
                ' Rewriting shifts positions, so the quote-masked copy is rebuilt to keep it
                ' aligned with sOut.
                sSuspectStripped = ReplaceContentInQuotesWithChars(sOut, True, "'", "X", False)
            End If
            GoTo NextZero
        End If')iPosOfZero

        ' Final cleanups turn the literal '0' beside a quoted operand into '' whatever
        ' sZeroOrOtherChar is. They match only " = " with single spaces; for example, "'0' =
        ' 'abc'" becomes "'' = 'abc'".
        sOut = Replace(sOut, "'' = '0'", "'' = ''")
        sOut = Replace(sOut, "'0' = ''", "'' = ''")
        sOut = Replace(sOut, "' = '0'", "' = ''") 'case "'2 = '0' where "

        sOut = Replace(sOut, "'0' = '", "'' = '")

        ' The pattern has no wildcards, so this fires only when the whole text is exactly "1 =
        ' '0'".
        If sOut Like "1 = '0'" Then sOut = "1 = 0"


        ProcessCompareWithZero = sOut
End Function
''' <summary>
''' The same rewriting for the token 1, so "'abc' = 1" becomes "'abc' = ''".
''' </summary>
Public Function ProcessCompareWithOne(ByVal sSqlOrExp As String) As String
    ProcessCompareWithOne = ProcessCompareWithZero(sSqlOrExp, "1")
End Function
''' <summary>
''' The same for -1. The boundary test runs on the character before "-", so "x = -1" qualifies.
''' </summary>
Public Function ProcessCompareWithMinusOne(ByVal sSqlOrExp As String) As String
    ProcessCompareWithMinusOne = ProcessCompareWithZero(sSqlOrExp, "-1")
End Function

''' <summary>
''' Removes the operator found by GetStartingOperator and returns the trimmed remainder, so "&gt;=
''' 5" gives "5". Debug builds stop on input that contains " NOT ".
''' </summary>
Function RemoveStartingOperator(sExpression As String) As String
    On Error Resume Next

    Debug.Assert(Not sExpression Like "* NOT *")
    Dim sOut As String: sOut = Trim(sExpression)
    Dim sStartingOp As String: sStartingOp = GetStartingOperator(sOut)
    If sStartingOp > "" Then
        sOut = RemoveStartSubstr(sOut, sStartingOp, False, False)
    End If

    RemoveStartingOperator = Trim(sOut)
End Function
Public Function GetStartingOperator(ByVal sExpression As String) As String

    On Error Resume Next

    Debug.Assert(Not sExpression Like "* NOT *" Or Day(Now) = 29)
    Dim sOut As String: sOut = Trim(sExpression)
    ' A leading <, > or = starts a symbol operator, which is taken as the text before the first
    ' letter, space or "(" that BeforePattern finds. For ">= 5" this gives ">=".
    If sOut Like "[<>=]*" Then
        sOut = Trim(BeforePattern(sOut, "[A-z (]", True, 0, 1, True, False))
    ElseIf sOut Like "[A-z]*" Then
        ' A leading letter counts only when the first word is LIKE, in any case; other words give
        ' "".
        sOut = Trim(BeforeSubstr(sOut, " ", True, 1, True, True, False, 0))
        If UCase(sOut) <> "LIKE" Then sOut = ""
    End If

    GetStartingOperator = sOut
End Function
''' <summary>
''' Returns the operator at the end of the trimmed text: LIKE (in upper case) when the text ends
''' with " LIKE" in any case, otherwise the longest symbol operator, otherwise "". "Name &lt;="
''' gives "&lt;=", and "x NOT LIKE" gives only "LIKE".
''' </summary>
Public Function GetEndingOperator(ByVal sExpression As String) As String
    On Error Resume Next

    Dim sOut As String: sOut = Trim(sExpression)
    If UCase(sOut) Like "* LIKE" Then
        sOut = "LIKE"

    ElseIf sOut Like "*[<>]=" Or sOut Like "*<>" Then
        sOut = Right(sOut, 2)

    ElseIf sOut Like "*[<>=]" Then
        sOut = Right(sOut, 1)

    Else
        ' The last word is returned only when it is LIKE.
        sOut = Trim(AfterSubstrRev(sOut, " ", True, False, False, -1, 0))
        If UCase(sOut) = "LIKE" Then
            GetEndingOperator = sOut
            Exit Function
        End If
        sOut = ""
    End If

    GetEndingOperator = sOut
End Function
''' <summary>
''' Removes the operator from GetEndingOperator off the trimmed text, so "Name &lt;=" gives "Name".
''' ProcessCompareWithNulls and ProcessCompareWithZero use this to reach the left operand.
''' </summary>
Function RemoveEndingOperator(ByVal sExpression As String) As String
    On Error Resume Next


    Dim sOut As String: sOut = Trim(sExpression)
    Dim sEndingOp As String: sEndingOp = GetEndingOperator(sOut)
    If sEndingOp > "" Then
        sOut = RemoveEndSubstr(sOut, sEndingOp, False, True)
    End If

    RemoveEndingOperator = sOut
End Function


End Module
