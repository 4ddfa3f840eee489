' Helpers that work on SQL text held as plain strings: they remove one JOIN from a FROM clause,
' blank out quoted literals, strip parentheses around FROM and JOIN sources, guess whether a
' fragment is an expression, and normalise spaces around keywords and operators. Every routine
' runs under On Error Resume Next, so a failing statement is skipped and the routine carries on.
' IsExpression relies on ArrangeExpression, which chains the Surround helpers in a fixed order.
' When spacing changes, IsExpression writes the rearranged text back through its ByRef argument
' and checks it again.
#Region "Imports"
Imports System.Web.HttpUtility
#End Region

Partial Public Module MSql

    ''' <summary>
    ''' Splits the FROM text into one entry per JOIN, blanks every entry containing
    ''' sContainedWholeWord as a whole word, then rebuilds the clause from the leading table and the
    ''' remaining entries.
    ''' </summary>
    Public Function RemoveJoinLineOutOfFrom(sFrom As String, sContainedWholeWord As String, bMSSQLCurrent As Boolean) As String
        On Error Resume Next

        Dim bIsJoin As Boolean
        Dim lPos As Integer

        Dim I As Integer
        Dim sJoinType, sAfterAlias, sAliasAfterAs As String
        Dim sLeadingTable As String = ""

        Dim sarrJoins(-1) As String
        Dim lJoinsIn As Integer = -1

        Dim sNewFrom, sBeforeJoin, sJoined, sJoinedWhole, sTablx, sAlias As String

        sNewFrom = sFrom
        ' Collapses " = " and one pass of double spaces, and drops square brackets, so the
        ' substring matching below sees one spelling; these changes remain in any rebuilt result.
        sNewFrom = Replace(sNewFrom, " = ", "=")
        sNewFrom = Replace(sNewFrom, "  ", " ")

        sNewFrom = RemoveSubstrs(sNewFrom, True, New String() {"[", "]"})

        'твори sarrJoins
        lPos = 0
        ' Handles at most 100 joins. InStr here is case-insensitive, and each search starts one
        ' character past the previous JOIN.
        For I = 0 To 99

            lPos = InStr(lPos + 1, sNewFrom, " JOIN ", vbTextCompare)

            If lPos > 0 Then

                sBeforeJoin = ""
                sJoined = ""
                sJoinType = ""
                sJoinedWhole = ""
                sBeforeJoin = Trim(Left(sNewFrom, lPos - 1))
                sJoined = Trim(Mid(sNewFrom, lPos + 1)) 'спочатку AS з ім'ям табл, потім ON з Inner

                ' The join type is read from the words just before JOIN. "LEFT OUTER" ends in "
                ' OUTER", so it falls to the second branch; a plain JOIN leaves sJoinType empty.
                If EndsWithAny(sBeforeJoin, New String() {" LEFT", " RIGHT", " FULL", " INNER"}) Then
                    sJoinType = AfterSubstrRev(sBeforeJoin, " ")
                ElseIf EndsWithAny(sBeforeJoin, New String() {" LEFT OUTER", " RIGHT OUTER", " FULL OUTER"}) Then
                    ' Cuts the six characters of " OUTER", takes the word before them and
                    ' re-appends OUTER, e.g. "A LEFT OUTER" gives "LEFT OUTER".
                    sJoinType = AfterSubstrRev(Left(sBeforeJoin, Len(sBeforeJoin) - 6), " ") & " OUTER"
                End If
                ' At this point the entry runs from its join type to the end of the whole string;
                ' it is cut back once the next JOIN is found.
                sJoinedWhole = sJoinType & " " & sJoined

                lJoinsIn = lJoinsIn + 1
                ReDim Preserve sarrJoins(lJoinsIn)

                sarrJoins(lJoinsIn) = sJoinedWhole
                ' Only the first join yields the leading table: the text before it minus the join
                ' type and any opening parentheses.
                If I = 0 Then
                    sLeadingTable = RemoveEndSubstr(sBeforeJoin, sJoinType)
                    sLeadingTable = RemoveAllStartSubstrs(sLeadingTable, True, New String() {"("})
                End If
                ' Trims the previous entry to end just before this one and drops a trailing ")".
                ' Example: "A LEFT JOIN B ON A.x=B.x INNER JOIN C ON B.y=C.y" gives entries "LEFT
                ' JOIN B ON A.x=B.x" and "INNER JOIN C ON B.y=C.y".
                If lJoinsIn > 0 Then
                    sarrJoins(lJoinsIn - 1) = Trim(BeforeSubstr(sarrJoins(lJoinsIn - 1), sJoinedWhole))
                    sarrJoins(lJoinsIn - 1) = Trim(RemoveEndSubstr(sarrJoins(lJoinsIn - 1), ")"))
                End If

            Else
                Exit For
            End If
        Next

        For I = lJoinsIn To 0 Step -1
            sJoinedWhole = ""
            sTablx = ""
            sAlias = ""
            sAfterAlias = ""
            sAliasAfterAs = ""
            bIsJoin = False

            sJoinedWhole = sarrJoins(I)

            'таблиця
            sTablx = BeforeSubstr(sJoinedWhole, "JOIN")
            ' The alias starts as the run of letters and digits after "JOIN ". If "AS " or a
            ' single letter and a space follows it, the next word replaces it.
            sAlias = Trim(BeforePattern(Trim(AfterSubstr(sJoinedWhole, "JOIN ")), "[!A-zА-я0-9]", True, 0, 1, True, False))
            sAfterAlias = Trim(AfterSubstr(sJoinedWhole, sAlias))
            If sAfterAlias Like "AS *" Or sAfterAlias Like "[A-z] *" Then
                sAliasAfterAs = BeforeSubstr(Trim(RemoveStartSubstr(sAfterAlias, "AS ")), " ") 'шукається пробіл та виокремлюється ім'я таблиці
                sAlias = sAliasAfterAs
                Debug.Assert(sAliasAfterAs > "")
            End If

            ' An entry is dropped by emptying it, so array positions and lJoinsIn stay valid for
            ' the rebuild.
            If sJoinedWhole.ContainsWholeWord(sContainedWholeWord) Then
                sarrJoins(I) = ""
            End If

        Next

        sNewFrom = ""
        ' With no JOIN found, the caller's original text comes back unnormalised.
        If lJoinsIn = -1 Then
            sNewFrom = sFrom
        Else
            For I = 0 To lJoinsIn
                sJoinedWhole = sarrJoins(I)
                If sJoinedWhole > "" Then
                    Select Case sNewFrom
                        Case ""
                            ' The first surviving entry is attached to the leading table. Removing
                            ' B in the example above yields "A INNER JOIN C ON B.y=C.y".
                            sNewFrom = Trim(sLeadingTable & " " & sJoinedWhole)
                        Case Else
                            ' For MSSQL, later entries are simply appended. Otherwise, the text
                            ' built so far goes through Parentheses first.
                            If bMSSQLCurrent Then
                                sNewFrom = sNewFrom & " " & sJoinedWhole
                            Else
                                sNewFrom = Parentheses(sNewFrom, "(", ")") & " " & sJoinedWhole
                            End If
                    End Select
                End If
            Next

            ' If every join was removed, only the leading table remains.
            If sNewFrom = "" Then : sNewFrom = sLeadingTable
            End If
        End If

        ' Unwraps the result only when it is exactly one outer pair with no other parentheses
        ' inside.
        If Left(sNewFrom, 1) = "(" And Right(sNewFrom, 1) = ")" And SubstringCount(sNewFrom, "(") = 1 And SubstringCount(sNewFrom, ")") = 1 Then
            sNewFrom = RemoveParentheses(sNewFrom)
        End If

        RemoveJoinLineOutOfFrom = sNewFrom
        Debug.Assert(sNewFrom > "")

    End Function

    ''' <summary>
    ''' Replaces each quoted literal, quotes included, with the same number of spaces, so the length
    ''' and character positions match the input.
    ''' </summary>
    Public Function ReplaceContentInQuotesWithSpaces(sText As String, Optional bExceptOuterQuotes As Boolean = True) As String
        On Error Resume Next

        Dim bWasOuterQuotes As Boolean
        Dim sSql As String
        Dim i, lPos1, lPos2 As Integer

        Dim sArrival, sJoined, sDeparture As String

        sSql = sText

        ' If the whole text is one quoted string, the outer quotes are kept aside and restored at
        ' the end, so only inner literals are blanked.
        If Left(sSql, 1) = "'" And Right(sSql, 1) = "'" And bExceptOuterQuotes Then
            sSql = RemoveQuotes(sSql)
            bWasOuterQuotes = True
        End If

        For i = 0 To 9999

            ' Binary compare. The next search starts just after the previous opening quote, which
            ' is now a space, so it finds the quote after the literal just blanked.
            lPos1 = InStr(lPos1 + 1, sSql, "'", 0)
            If lPos1 > 0 Then

                lPos2 = 0
                sArrival = ""
                sJoined = ""
                sDeparture = ""
                lPos2 = InStr(lPos1 + 1, sSql, "'", 0)
                If lPos2 > 0 Then
                    sArrival = Left(sSql, lPos1 - 1)
                    sJoined = Mid(sSql, lPos1, lPos2 - lPos1 + 1)
                    sDeparture = Mid(sSql, lPos2 + 1)
                    ' Example: "a='x' AND b" becomes "a=    AND b". An unpaired quote stops the
                    ' scan and leaves the rest untouched.
                    sSql = sArrival & Space(Len(sJoined)) & sDeparture 'заміна вмісту в лапках на пробіли
                Else
                    Exit For
                End If
            Else
                Exit For
            End If
        Next

        If bWasOuterQuotes Then
            sSql = "'" & sSql & "'"
        End If

        Return sSql

    End Function

    ''' <summary>
    ''' Removes matched parentheses that wrap FROM and JOIN sources and join groups, in four passes:
    ''' "FROM (", "JOIN (", ") INNER" and ") ON".
    ''' </summary>
    Public Function RemoveParenthesisOutOffFrom(sSql As String) As String
        On Error Resume Next
        'вилучення ()з FROM & JOIN + INNER

        Dim I, lPos4 As Integer

        Dim sArrival, sJoined, sDeparture As String

        sSql = sSql

        ' Text with none of the four patterns comes back unchanged.
        If sSql.ContainsAny(False, " FROM " & Chr(40), " JOIN " & Chr(40), ")" & " INNER ", ")" & " ON ") Then

            I = 0
            lPos4 = 0

            Do
                ' Always searches from the start. Once a pair is removed, an inner "(" now follows
                ' " FROM " and is removed on the next pass: "FROM ((A INNER JOIN B ON ...) INNER
                ' JOIN C ON ...)" ends as "FROM A INNER JOIN B ON ... INNER JOIN C ON ...". With
                ' no matching ")" the loop exits instead of spinning.
                I = InStr(1, sSql, " FROM " & Chr(40), 0)
                If I > 0 Then

                    lPos4 = GetClosingParenthesisIn(sSql, I + 6, Chr(40), Chr(41))
                    If lPos4 > 0 Then
                        sArrival = Left(sSql, I + 5)
                        sJoined = Mid(sSql, I + 7, lPos4 - I - 7)
                        sDeparture = Mid(sSql, lPos4 + 1)
                        sSql = sArrival & sJoined & sDeparture
                    Else
                        Exit Do
                    End If
                Else
                    Exit Do
                End If
            Loop
            'прибрано дужку для ... FROM (...

            I = 0
            lPos4 = 0
            sArrival = ""
            sJoined = ""
            sDeparture = ""

            Do
                ' This pass resumes just after the previous hit rather than from the start.
                I = InStr(I + 1, sSql, " JOIN " & Chr(40), 0)
                If I > 0 Then

                    lPos4 = GetClosingParenthesisIn(sSql, I + 6, Chr(40), Chr(41))
                    If lPos4 > 0 Then
                        sArrival = Left(sSql, I + 5)
                        sJoined = Mid(sSql, I + 7, lPos4 - I - 7)
                        sDeparture = Mid(sSql, lPos4 + 1)
                        sSql = sArrival & sJoined & sDeparture
                    Else
                        Exit Do
                    End If
                Else
                    Exit Do
                End If
            Loop
            'прибрано дужку для ... JOIN (...

            I = 0
            lPos4 = 0
            sArrival = ""
            sJoined = ""
            sDeparture = ""

            Do
                ' lPos4 is the ")" before " INNER ". GetOpenParenthesisIn finds its opening
                ' partner, and the pair is cut out while " INNER ..." is kept.
                lPos4 = InStr(1, sSql, ")" & " INNER ", 0)
                If lPos4 > 0 Then

                    I = GetOpenParenthesisIn(sSql, lPos4, Chr(40), Chr(41))
                    If I > 0 Then
                        ' Text before the "(", the inner text, then everything after the ")", so
                        ' both brackets are lost and nothing else.
                        sArrival = Left(sSql, I - 1)
                        sJoined = Mid(sSql, I + 1, lPos4 - I - 1)
                        sDeparture = Mid(sSql, lPos4 + 1)
                        sSql = sArrival & sJoined & sDeparture
                    Else
                        Exit Do
                    End If
                Else
                    Exit Do
                End If
            Loop
            'прибрано дужку для ... ) INNER ...

            I = 0
            lPos4 = 0
            sArrival = ""
            sJoined = ""
            sDeparture = ""

            Do
                ' Same as the INNER pass but for ") ON ", which unwraps a parenthesised join group
                ' followed by its ON condition.
                lPos4 = InStr(1, sSql, ")" & " ON ", 0)
                If lPos4 > 0 Then

                    I = GetOpenParenthesisIn(sSql, lPos4, Chr(40), Chr(41))
                    If I > 0 Then
                        sArrival = Left(sSql, I - 1)
                        sJoined = Mid(sSql, I + 1, lPos4 - I - 1)
                        sDeparture = Mid(sSql, lPos4 + 1)
                        sSql = sArrival & sJoined & sDeparture
                    Else
                        Exit Do
                    End If
                Else
                    Exit Do
                End If
            Loop
            'прибрано дужку для ... ) ON ...
        End If

        Return sSql

    End Function

    ''' <summary>
    ''' Heuristic test with tri-state bIsExpr: "1" yes, "0" no, "" undecided. Each rule, in order,
    ''' either decides and jumps to Report or falls through. sText is ByRef because the fallback at
    ''' the end may replace it with its rearranged form.
    ''' </summary>
    Public Function IsExpression(ByRef sText As String, Optional bOnlyIfWithBrackets As Boolean = False, Optional sField As String = "", Optional sDbTables As String = "", Optional ByRef sMathOperator_out As String = "") As Boolean
        On Error Resume Next
        'uses: MyIsNumeric (MStr), GetClosingParenthesisIn (Mstr4->MStr8),

        Dim bIsExpr As String = ""
        Dim lPos1, lPos2, lOpeningAngles, lClosingAngles As Integer
        Dim sStr3, sArrival, sDeparture, sCharLeft, sCharRight As String

        ' Anything under three characters after trimming, or the bare word LIKE, is never an
        ' expression.
        If Len(Trim(sText)) < 3 Or UCase(Trim(sText)) = "LIKE" Then
            bIsExpr = "0"
            GoTo Report
        End If

        If sText.ContainsAny(False, " + ", " - ", " * ", " / ", " ^ ", " & ") Then
            bIsExpr = "1"
            GoTo Report
        End If


        ' Unspaced operators count only in forms unlikely in names, such as "-" touching a
        ' bracketed field name.
        If sText.ContainsAny(False, "+", "]" & "-", "-" & "[", "]" & "/ ", "/[ ", "^") Then
            bIsExpr = "1"
            GoTo Report
        End If


        If sText.ContainsAny(False, " = ", " <> ", " > ", " < ", " >= ", " <= ", " LIKE ") Then
            bIsExpr = "1"
            GoTo Report
        End If

        If sText.ContainsAny(False, "=", "<>", ">=", "<=") Then
            bIsExpr = "1"
            GoTo Report
        End If

        If sText.ContainsAny(False, " AND ", " OR ") Then
            bIsExpr = "1"
            GoTo Report
        End If

        ' SELECT at the start, aggregate calls preceded by other text, NOW and GETDATE count as
        ' expressions.
        If sText.LikesAny(False, "SELECT *", "* SUM(*", "* AVG(*", "* COUNT(*", "* MIN(*", "* MAX(*", "* LAST(*", "* FIRST(*",
                                "NOW",
                                "NOW()",
                                "GETDATE*") Then
            bIsExpr = "1"
            GoTo Report
        End If


        ' This branch always ends at Report, whatever it decides. sStr3 is the text inside the
        ' first "(" and its matching ")".
        If ContainsAll(sText, New String() {"(", ")"}) Then
            If sText Like "*[A-z0-9]*" Then
                lPos1 = InStr(sText, "(")
                lPos2 = GetClosingParenthesisIn(sText, lPos1, Chr(40), Chr(41))
                'sSubstr3 is inner substr enclused within first encountered ()
                sStr3 = Mid(sText, lPos1 + 1, lPos2 - lPos1 - 1)

                ' A leading "(" counts if its content starts with a letter and holds ", ". Content
                ' starting with a digit does not count, and anything else stays undecided.
                If lPos1 = 1 Then
                    If sStr3 Like "[A-z]*" Then
                        If sStr3 Like "*, *" Then
                            bIsExpr = "1"
                        End If
                    ElseIf sStr3 Like "#*" Then
                        bIsExpr = "0"
                    End If
                ElseIf lPos1 > 0 Then
                    sArrival = Left(sText, lPos1 - 1)
                    sDeparture = Mid(sText, lPos1)

                    ' A space before "(" means no expression. A recognised English word right
                    ' before it, as in a function call, means an expression.
                    If sArrival Like "* " Then
                        bIsExpr = "0"
                    ElseIf IsEngWord(GetEndingWord(sArrival)) Then
                        bIsExpr = "1"
                    End If

                End If
            Else
                bIsExpr = "0"
            End If
            GoTo Report
        End If

        ' A hyphen between letters or digits: dates, with or without surrounding quotes or #, and
        ' «...» text are excluded first.
        If sText Like "*[A-z0-9]-[A-z0-9]*" Then
            If MyIsDate(sText) Then
                bIsExpr = "0"
                GoTo Report
            End If

            If MyIsDate(RemoveSurround(sText, """", "'", "#")) Then
                bIsExpr = "0"
                GoTo Report
            End If

            If bOnlyIfWithBrackets Then
                bIsExpr = ContainsAll(sText, New String() {"[", "]"})
                GoTo Report
            End If

            If Left(sText, 1) = "«" And
                Right(sText, 1) = "»" Then
                bIsExpr = "0"
                GoTo Report
            End If

            Debug.Assert(Day(Now) = 4)
            ' Splits at the first hyphen and looks at the characters touching it. "Qty-1" has a
            ' digit on the right, so it is an expression.
            lPos1 = InStr(sText, "-")
            sArrival = Trim(Left(sText, lPos1 - 1))
            sDeparture = Trim(Mid(sText, lPos1 + 1))
            sCharLeft = Right(sArrival, 1)
            sCharRight = Left(sDeparture, 1)

            ' A Cyrillic character on either side means no expression.
            If IsRusChar(sCharLeft) Or
                    IsRusChar(sCharRight) Then
                bIsExpr = "0"
                GoTo Report
            End If

            If IsNumeric(sCharLeft) Or
                     IsNumeric(sCharRight) Then
                bIsExpr = "1"
                GoTo Report
            End If

            'or other alpha-situations
            Debug.Assert(Not sText Like "*[А-я]*")
            bIsExpr = "1"
            GoTo Report
        End If

        'рідкісний кейс
        If sText Like ("*" & ">" & "*") Then
            ' A ">" with no "<" before it, as in "a>5", is an expression.
            lPos1 = InStr(sText, ">")
            sArrival = Left(sText, lPos1 - 1)

            If Not sArrival Like ("*" & "<" & "*") Then
                bIsExpr = "1"
                GoTo Report
            End If

            ' One "<" followed by a non-digit and one ">" counts; more of either leaves the result
            ' undecided.
            If sText Like ("*<[!0-9]*>*") Then
                lOpeningAngles = SubstringCount(sText, "<")
                lClosingAngles = SubstringCount(sText, ">")

                If lOpeningAngles = 1 And
                    lClosingAngles = 1 Then
                    bIsExpr = "1"
                Else
                    Debug.Assert(Day(Now) = 30)
                End If
                GoTo Report

            End If

        ElseIf sText Like ("*" & "<" & "*") Then
            Debug.Assert(Day(Now) = 18)
            ' A lone "<" that reached this rule is not an expression.
            bIsExpr = "0"
        End If


Report:

        ' With bOnlyIfWithBrackets, a "1" stands only if the text has both "[" and "]".
        If bIsExpr = "1" And bOnlyIfWithBrackets Then
            If Not ContainsAll(sText, New String() {"[", "]"}) Then
                bIsExpr = "0"
            End If
        End If

        If bIsExpr = "1" Then
            'виключити рос букви
            If sText.ContainsRusChar Then
                If Not sText.ContainsAny(True, "'", Chr(34)) Then
                    bIsExpr = "0"
                End If
            End If
        End If

        ' Only a definite "0" gets the fallback; an undecided "" does not.
        If bIsExpr = "0" Then
            If ContainsMathOperator(sText, , , False) Then
                'при в'їзному прогоні шукається математичний оператор, бо можливий пробіл перед/за ньб
                sStr3 = ArrangeExpression(sText)
                ' Writes the rearranged text back to the caller and retests it with default
                ' options, so bOnlyIfWithBrackets does not apply to the retest.
                If sStr3 <> sText Then sText = sStr3 : bIsExpr = If(IsExpression(sText), "1", "0")
            End If
        End If

        IsExpression = CBoolPS(bIsExpr)

    End Function

    ''' <summary>
    ''' If CStr fails, On Error Resume Next skips the call and False is returned.
    ''' </summary>
    Public Function IsExpressionEx(vText As Object) As Boolean
        On Error Resume Next
        IsExpressionEx = IsExpression(CStr(vText))

    End Function

    ''' <summary>
    ''' Returns the run of digits, "/", ".", "#" and "-" that surrounds position lIn. Empty text or
    ''' lIn = 0 gives "".
    ''' </summary>
    Private Function GetNumberContext(sText As String,
        lIn As Integer,
        Optional sPossibleChar As String = ""
    ) As String
        On Error Resume Next

        If (Trim(sText) = "") Or
            (lIn = 0) Then : Return ""
        End If

        Dim sChar, sPart As String
        Dim lLeftClosure, lRightClosure As Integer

        sPart = ""

        'search at left
        For lLeftClosure = lIn To 1 Step -1

            ' Scans left until a character outside the set is found, and the run then starts one
            ' position to its right. If lIn itself is outside the set, the run starts after lIn.
            sChar = Mid(sText, lLeftClosure, 1)

            If IsNumeric(sChar) Or
                sChar = "/" Or
                sChar = "." Or
                sChar = "#" Or
                sChar = "-" Then : Continue For
            End If

            lLeftClosure = lLeftClosure + 1
            Debug.Assert(Mid(sText, lLeftClosure) > "")

            Exit For
        Next lLeftClosure

        ' If the scan never stopped, the loop leaves lLeftClosure at 0, so it is clamped to the
        ' first character.
        If lLeftClosure < 1 Then lLeftClosure = 1

        'search at right
        For lRightClosure = lLeftClosure To Len(sText)

            ' Collects rightward while characters stay in the set. For "Qty>12.5 AND" with lIn on
            ' the "2", the run starts after ">" and "12.5" is returned.
            sChar = Mid(sText, lRightClosure, 1)
            If IsNumeric(sChar) Or
                sChar = "/" Or
                sChar = "." Or
                sChar = "#" Or
                sChar = "-" Then

                sPart = sPart & sChar
            Else
                Exit For
            End If
        Next lRightClosure

        Return sPart

    End Function

    ''' <summary>
    ''' Normalises spacing so operator rules in IsExpression can match. The worded operators come
    ''' first, then the single signs.
    ''' </summary>
    Public Function ArrangeExpression(sExpression As String) As String
        On Error Resume Next

        Dim sText As String = sExpression

        sText = SurroundASWithSpaces(sText)
        sText = SurroundANDWithSpaces(sText)
        sText = SurroundORWithSpaces(sText)

        sText = SurroundSignWithSpaces(sText, "&")
        sText = SurroundSignWithSpaces(sText, "+") '!care about string concatination
        sText = SurroundMinusSignWithSpaces(sText)
        sText = SurroundDividerSignWithSpaces(sText)
        sText = SurroundEqualSignWithSpaces(sText)
        sText = SurroundAsteriskSignWithSpaces(sText)

        ' Two-character comparisons run before "<" and ">" so that, for example, "<>" is handled
        ' as one operator and not split into two.
        sText = SurroundSignWithSpaces(sText, "<>") 'NEQ
        sText = SurroundSignWithSpaces(sText, ">=") 'GTE
        sText = SurroundSignWithSpaces(sText, "<=") 'LTE
        sText = SurroundLessSignWithSpaces(sText) 'LT
        sText = SurroundMoreSignWithSpaces(sText) 'GT

        'при подвійному к-тві оператор не спрацьовується
        sText = Replace(sText, "'' * ''", "0 * 0")

        Return sText

    End Function

    ''' <summary>
    ''' Collapses extra spaces around an existing " AS " (binary, so uppercase only) to one on each
    ''' side, e.g. "x   AS  y" gives "x AS y". Text without a space on each side is left alone.
    ''' </summary>
    Public Function SurroundASWithSpaces(sExp As String) As String
        On Error Resume Next

        Dim sBefore, sDeparture As String
        Dim sText, sAfter As String
        Dim I, lPos4 As Integer

        sText = sExp
        lPos4 = 0

        For I = 0 To 9999 'ugly but to avoid infinite loop

            sBefore = ""
            sAfter = ""
            lPos4 = InStr(lPos4 + 1, sText, " AS ", 0)

            If lPos4 > 0 Then
                sBefore = Left(sText, lPos4 - 1)
                sAfter = Mid(sText, lPos4 + 4)

                ' The rebuild trims only when an extra space is present. Trim also drops leading
                ' spaces of the whole text and trailing ones of the rest. Rebuilding moves " AS "
                ' left, so the next search from lPos4+1 goes past it; the loop is capped at 10000
                ' passes.
                If sBefore Like "* " Or
                    sAfter Like " *" Then
                    sText = Trim(sBefore) & " AS " & Trim(sAfter)
                End If
            Else
                Exit For
            End If
        Next

        SurroundASWithSpaces = sText

    End Function

    ''' <summary>
    ''' Same logic as SurroundASWithSpaces for " AND ", skipping its five characters.
    ''' </summary>
    Public Function SurroundANDWithSpaces(sExp As String) As String
        On Error Resume Next

        Dim sBefore, sDeparture As String
        Dim sText, sAfter As String
        Dim I, lPos4 As Integer

        sText = sExp
        lPos4 = 0

        For I = 0 To 9999 'ugly but to avoid infinite loop

            sBefore = ""
            sAfter = ""
            lPos4 = InStr(lPos4 + 1, sText, " AND ", 0)

            If lPos4 > 0 Then
                sBefore = Left(sText, lPos4 - 1)
                sAfter = Mid(sText, lPos4 + 5)

                If sBefore Like "* " Or
                    sAfter Like " *" Then
                    sText = Trim(sBefore) & " AND " & Trim(sAfter)
                End If
            Else
                Exit For
            End If
        Next

        SurroundANDWithSpaces = sText

    End Function

    ''' <summary>
    ''' Same logic as SurroundASWithSpaces for " OR ". Only uppercase OR with a space on each side
    ''' is touched.
    ''' </summary>
    Public Function SurroundORWithSpaces(sExp As String) As String
        On Error Resume Next

        Dim sBefore, sDeparture As String
        Dim sText, sAfter As String
        Dim I, lPos4 As Integer

        sText = sExp
        lPos4 = 0

        For I = 0 To 9999 'ugly but to avoid infinite loop

            sBefore = ""
            sAfter = ""
            lPos4 = InStr(lPos4 + 1, sText, " OR ", 0)

            If lPos4 > 0 Then
                sBefore = Left(sText, lPos4 - 1)
                sAfter = Mid(sText, lPos4 + 4)

                If sBefore Like "* " Or
                    sAfter Like " *" Then
                    sText = Trim(sBefore) & " OR " & Trim(sAfter)
                End If
            Else
                Exit For
            End If
        Next

        SurroundORWithSpaces = sText

    End Function



End Module
