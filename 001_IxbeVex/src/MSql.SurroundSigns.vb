' Puts spaces around SQL operators and offers a few small helpers for parsing SQL text. Each
' Surround routine scans its working string with InStr for one sign, reads the text and the single
' character on each side, and decides from those whether to rebuild the string as trimmed left,
' space, sign, space, trimmed right. Each routine has its own rules for cases that must stay
' tight, such as negative numbers, date-like literals, <=, <>, >=, LIKE wildcards and bracketed
' <token> forms. The other routines check for aggregate calls, split function arguments, find the
' FROM keyword, collect field names and change the case of SQL keywords.
Imports System.Web
Imports System.Text.RegularExpressions
Imports System.Data.SqlClient
Partial Public Module MSql
    ''' <summary>
    ''' Spaces out a minus used as an operator. A minus followed by a digit is left alone, and so is
    ''' one inside a quoted or #-delimited value that MyIsDate accepts. For example, "a-b" becomes
    ''' "a - b" and "x-5" stays as it is.
    ''' </summary>
    Public Function SurroundMinusSignWithSpaces(ByVal sExp As String) As String
        'On Error Resume Next
        Dim sLeft As String, sRight As String, sLeftChar As String, sRightChar As String
        Dim sAfterEq As String, i As Integer, idx As Integer, idxFirstQute As Integer, idxEndQute As Integer
        ' The function's own return variable holds the working string, so each rebuild changes the
        ' text that the next InStr searches.
        SurroundMinusSignWithSpaces = sExp
        Dim bSurroundWithSpaces As Boolean
        i = 0
        idx = 0
        Do
            sLeft = "" : sRight = "" : sLeftChar = "" : sRightChar = "" : sAfterEq = "" : bSurroundWithSpaces = False
            ' The search restarts at i + 1 in the rebuilt string. Since a spaced sign moves one
            ' place right, the same minus can be found again; its neighbours are then spaces, and
            ' rebuilding gives back the same string.
            i = InStr(i + 1, SurroundMinusSignWithSpaces, "-")
            If i > 0 Then
                sLeft = Left(SurroundMinusSignWithSpaces, i - 1)
                sRight = Mid(SurroundMinusSignWithSpaces, i + 1)
                sLeftChar = Right(sLeft, 1)
                sRightChar = Left(sRight, 1)
                ' Any digit to the right keeps the minus tight, so negative literals and date
                ' parts such as "-05" are not split.
                If sRightChar = "1" Then
                    bSurroundWithSpaces = False
                ElseIf sRightChar Like "#" Then
                    bSurroundWithSpaces = False
                Else
                    bSurroundWithSpaces = True
                    ' Checks for a delimiter before and after the minus. The text between the two
                    ' positions, with the minus put back, is passed to MyIsDate, and if it is
                    ' taken as a date the minus stays tight.
                    idxFirstQute = GetNearestSubstrInRev(sLeft, True, New String() {"'", "#", """"})
                    If idxFirstQute > 0 Then
                        idxEndQute = GetNearestSubstrIn(sRight, True, New String() {"'", "#", """"})
                        If idxEndQute > 0 Then
                            sAfterEq = Mid(sLeft, idxFirstQute + 1) & "-" & Left(sRight, idxEndQute - 1)
                            If MyIsDate(sAfterEq, Date.MinValue, False) Then
                                bSurroundWithSpaces = False
                            End If
                        End If
                    End If
                End If
                ' Trim removes all spaces next to the sign, and also any at the very start and end
                ' of the whole string.
                If bSurroundWithSpaces Then SurroundMinusSignWithSpaces = Trim(sLeft) & " - " & Trim(sRight)
            Else : Exit Do
            End If
            ' Caps the loop at about ten thousand passes, so the repeated finds described above
            ' cannot run without end.
            If idx > 9999 Then Exit Do
            idx = idx + 1
        Loop
    End Function

    ''' <summary>
    ''' Puts one space on each side of every sSign, with no further checks. After each rebuild, i is
    ''' set to the sign's last character, so the next search starts past it. Unlike the other
    ''' routines, this loop has no pass cap.
    ''' </summary>
    Public Function SurroundSignWithSpaces(ByVal sString As String, ByVal sSign As String) As String
        'On Error Resume Next
        Dim i As Integer, sLeft As String, sRight As String, sLeftChar As String, sRightChar As String
        SurroundSignWithSpaces = sString
        Do
            i = InStr(i + 1, SurroundSignWithSpaces, sSign)
            If i > 0 Then
                sLeft = "" : sRight = "" : sLeftChar = "" : sRightChar = ""
                sLeft = Left(SurroundSignWithSpaces, i - 1)
                sRight = Mid(SurroundSignWithSpaces, i + Len(sSign))
                sLeftChar = Right(sLeft, 1)
                sRightChar = Left(sRight, 1)
                SurroundSignWithSpaces = Trim(sLeft) & " " & sSign & " " & Trim(sRight)
                ' For example, with "a+b" and sign "+": Trim(sLeft) is "a" with length 1, and the
                ' new string is "a + b". So i = 1 + 1 + 1 = 3, which is where the "+" now sits.
                i = Len(Trim(sLeft)) + 1 + Len(sSign)
            Else : Exit Do
            End If
        Loop
    End Function

    ''' <summary>
    ''' Spaces out a slash used as division while keeping date-like slashes such as "##/##/##"
    ''' tight.
    ''' </summary>
    Public Function SurroundDividerSignWithSpaces(ByVal sExp As String) As String
        'On Error Resume Next
        Dim i As Integer, sLeft As String, sRight As String, idx As Integer, sLeftChar As String, sRightChar As String
        Dim sNumberCnt As String, bSurroundWithSpaces As Boolean
        SurroundDividerSignWithSpaces = sExp
        i = 0
        idx = 0
        Do
            sLeft = "" : sRight = "" : sLeftChar = "" : sRightChar = "" : bSurroundWithSpaces = False
            i = InStr(i + 1, SurroundDividerSignWithSpaces, "/")
            If i > 0 Then
                sLeft = Left(SurroundDividerSignWithSpaces, i - 1)
                sRight = Mid(SurroundDividerSignWithSpaces, i + 1)
                sLeftChar = Right(sLeft, 1)
                sRightChar = Left(sRight, 1)
                ' Cases that clearly need spaces: the slash already has spaces on both sides, it
                ' touches a parenthesis, or it sits between two letters and a digit or between
                ' letters on both sides. For example, "Qty/Price" becomes "Qty / Price".
                If sLeftChar = " " And sRightChar = " " Then
                    bSurroundWithSpaces = True
                ElseIf sLeftChar = ")" Or sRightChar = "(" Then
                    bSurroundWithSpaces = True
                ElseIf sLeft Like "*[A-z][A-z]" And sRightChar Like "#" Then
                    bSurroundWithSpaces = True
                ElseIf sLeftChar Like "#" And sRight Like "[A-z][A-z]*" Then
                    bSurroundWithSpaces = True
                ElseIf sLeft Like "*[A-z][A-z]" And sRight Like "[A-z][A-z]*" Then
                    bSurroundWithSpaces = True
                Else
                    ' In other cases the number text around the slash is matched against date
                    ' shapes; two-digit and four-digit-year forms keep the slash tight.
                    sNumberCnt = GetNumberContext(SurroundDividerSignWithSpaces, i, "")
                    If LikesAny(sNumberCnt, True, New String() {"*##[./]##[./]##*"}) Then
                        bSurroundWithSpaces = False
                    ElseIf LikesAny(sNumberCnt, True, New String() {"*####[./-]##[./-]##*"}) Then
                        bSurroundWithSpaces = False
                    ElseIf sLeft Like "*)" Or sRight Like "(*" Then
                        bSurroundWithSpaces = True
                    Else : bSurroundWithSpaces = False
                    End If
                End If
                If bSurroundWithSpaces Then SurroundDividerSignWithSpaces = Trim(sLeft) & " / " & Trim(sRight)
            Else : Exit Do
            End If
            If idx > 9999 Then Exit Do
            idx = idx + 1
        Loop
    End Function

    ''' <summary>
    ''' Spaces out a multiplication asterisk while leaving wildcard and star-select uses alone.
    ''' </summary>
    Public Function SurroundAsteriskSignWithSpaces(ByVal sExp As String) As String
        'On Error Resume Next
        Dim i As Integer, sLeft As String, sRight As String, idx As Integer, sLeftChar As String, sRightChar As String
        Dim bSurroundWithSpaces As Boolean
        SurroundAsteriskSignWithSpaces = sExp
        i = 0
        idx = 0
        Do
            sLeft = "" : sRight = "" : sLeftChar = "" : sRightChar = "" : bSurroundWithSpaces = False
            i = InStr(i + 1, SurroundAsteriskSignWithSpaces, "*")
            If i > 0 Then
                sLeft = Left(SurroundAsteriskSignWithSpaces, i - 1)
                sRight = Mid(SurroundAsteriskSignWithSpaces, i + 1)
                sLeftChar = Right(sLeft, 1)
                sRightChar = Left(sRight, 1)
                ' If " LIKE " appears anywhere to the left, the asterisk is treated as a pattern
                ' wildcard and left tight. This check comes first, so it overrides every rule
                ' below.
                If Contains(sLeft, " LIKE ", False, 0) Then
                    bSurroundWithSpaces = False
                ElseIf sLeftChar = " " And sRightChar = " " Then
                    bSurroundWithSpaces = True
                ElseIf sLeftChar = ")" Or sRightChar = "(" Then
                    bSurroundWithSpaces = True
                ElseIf sLeft Like "*[A-z][A-z]" And sRightChar Like "#" Then
                    bSurroundWithSpaces = True
                ElseIf sLeftChar Like "#" And sRight Like "[A-z][A-z]*" Then
                    bSurroundWithSpaces = True
                ElseIf sLeft Like "*[A-z][A-z]" And sRight Like "[A-z][A-z]*" Then
                    bSurroundWithSpaces = True
                ElseIf sLeftChar = "]" And sRightChar = "[" Then
                    If Contains(sLeft, " LIKE ", False, 0) Then bSurroundWithSpaces = False Else bSurroundWithSpaces = True
                ElseIf sLeftChar = "." Then
                    bSurroundWithSpaces = False
                ElseIf sLeftChar Like "[A-z0-9)]" Or sRightChar Like "[A-z0-9(]" Then
                    bSurroundWithSpaces = True
                ElseIf Trim(sLeft) Like "*'" Or Trim(sRight) Like "'*" Then
                    bSurroundWithSpaces = True
                Else : bSurroundWithSpaces = False
                End If
                If bSurroundWithSpaces Then SurroundAsteriskSignWithSpaces = Trim(sLeft) & " * " & Trim(sRight)
            Else : Exit Do
            End If
            If idx > 9999 Then Exit Do
            idx = idx + 1
        Loop
    End Function

    ''' <summary>
    ''' Spaces out a less-than comparison. It leaves "&lt;=" and "&lt;&gt;" alone, and also a "&lt;"
    ''' that opens a bracketed run of word characters closed by "&gt;".
    ''' </summary>
    Public Function SurroundLessSignWithSpaces(ByVal sExp As String) As String
        'On Error Resume Next
        Dim i As Integer, idxGr As Integer, sLeft As String, sRight As String, idx As Integer, sLeftChar As String
        Dim sRightChar As String, sAfterGreat As String, bSurroundWithSpaces As Boolean
        SurroundLessSignWithSpaces = sExp
        i = 0
        idx = 0
        Do
            sLeft = "" : sRight = "" : sLeftChar = "" : sRightChar = "" : sAfterGreat = "" : idxGr = 0 : bSurroundWithSpaces = False
            i = InStr(i + 1, SurroundLessSignWithSpaces, "<")
            If i > 0 Then
                sLeft = Left(SurroundLessSignWithSpaces, i - 1)
                sRight = Mid(SurroundLessSignWithSpaces, i + 1)
                sLeftChar = Right(sLeft, 1)
                sRightChar = Left(sRight, 1)
                If sRightChar = "=" Then
                    bSurroundWithSpaces = False
                ElseIf sRightChar = ">" Then
                    bSurroundWithSpaces = False
                Else
                    ' Looks for the next ">" to the right. If the text between is non-empty and
                    ' ContainsOnlyCharsNumbersOrUnderscore accepts it, the pair is taken as a
                    ' token and not spaced. With no ">" at all, "a<b" becomes "a < b".
                    idxGr = InStr(1, sRight, ">")
                    If idxGr > 0 Then
                        sAfterGreat = Left(sRight, idxGr - 1)
                        If sAfterGreat > "" Then
                            If ContainsOnlyCharsNumbersOrUnderscore(sAfterGreat) Then
                                bSurroundWithSpaces = False
                            Else : bSurroundWithSpaces = True
                            End If
                        Else : bSurroundWithSpaces = False
                        End If
                    Else : bSurroundWithSpaces = True
                    End If
                End If
                If bSurroundWithSpaces Then SurroundLessSignWithSpaces = Trim(sLeft) & " < " & Trim(sRight)
            Else : Exit Do
            End If
            If idx > 9999 Then Exit Do
            idx = idx + 1
        Loop
    End Function

    ''' <summary>
    ''' Mirrors the less-than routine for "&gt;". It skips "&gt;=", the "&gt;" of "&lt;&gt;", and
    ''' the closing "&gt;" of a bracketed run of word characters.
    ''' </summary>
    Public Function SurroundMoreSignWithSpaces(ByVal sExp As String) As String
        'On Error Resume Next
        Dim i As Integer, idxLess As Integer, sLeft As String, sRight As String, idx As Integer, sLeftChar As String
        Dim sRightChar As String, sBeforeLess As String, bSurroundWithSpaces As Boolean
        SurroundMoreSignWithSpaces = sExp
        i = 0
        idx = 0
        Do
            sLeft = "" : sRight = "" : sLeftChar = "" : sRightChar = "" : sBeforeLess = "" : idxLess = 0 : bSurroundWithSpaces = False
            i = InStr(i + 1, SurroundMoreSignWithSpaces, ">")
            If i > 0 Then
                sLeft = Left(SurroundMoreSignWithSpaces, i - 1)
                sRight = Mid(SurroundMoreSignWithSpaces, i + 1)
                sLeftChar = Right(sLeft, 1)
                sRightChar = Left(sRight, 1)
                If sRightChar = "=" Then
                    bSurroundWithSpaces = False
                ElseIf sLeftChar = "<" Then
                    bSurroundWithSpaces = False
                Else
                    ' InStrRev finds the nearest "<" to the left, and the text after it is the
                    ' candidate token body. If there is no "<", the ">" is always spaced.
                    idxLess = InStrRev(sLeft, "<")
                    If idxLess > 0 Then
                        sBeforeLess = Mid(sLeft, idxLess + 1)
                        If sBeforeLess > "" Then
                            If ContainsOnlyCharsNumbersOrUnderscore(sBeforeLess) Then
                                bSurroundWithSpaces = False
                            Else : bSurroundWithSpaces = True
                            End If
                        Else : bSurroundWithSpaces = False
                        End If
                    Else : bSurroundWithSpaces = True
                    End If
                End If
                If bSurroundWithSpaces Then SurroundMoreSignWithSpaces = Trim(sLeft) & " > " & Trim(sRight)
            Else : Exit Do
            End If
            If idx > 9999 Then Exit Do
            idx = idx + 1
        Loop
    End Function

    ''' <summary>
    ''' Spaces out "=" while leaving "&lt;=", "&gt;=" and signs such as "=-" tight. The routine
    ''' returns the input unchanged when IsInQuotes reports a quoted expression, or when the text
    ''' contains "|", "~" or "tblSettings".
    ''' </summary>
    Public Function SurroundEqualSignWithSpaces(ByVal sExp As String) As String
        'On Error Resume Next
        SurroundEqualSignWithSpaces = sExp
        If IsInQuotes(sExp, False, True) Then Exit Function
        If ContainsAny(sExp, True, New String() {"|", "~", "tblSettings"}) Then Exit Function
        Dim sLeft As String, sRight As String, i As Integer, idx As Integer, sLeftChar As String, sRightChar As String
        Dim bSurroundWithSpaces As Boolean
        SurroundEqualSignWithSpaces = sExp
        ' The loop only runs when at least one "=" has a non-space neighbour. So "a = 1" is
        ' returned at once, while "a=1" goes on to become "a = 1".
        If sExp Like "*[! ]=*" Or sExp Like "*=[! ]*" Then
            i = 0
            idx = 0
            Do
                bSurroundWithSpaces = False
                i = InStr(i + 1, SurroundEqualSignWithSpaces, "=")
                If i > 0 Then
                    sLeft = Left(SurroundEqualSignWithSpaces, i - 1)
                    sRight = Mid(SurroundEqualSignWithSpaces, i + 1)
                    sLeftChar = Right(sLeft, 1)
                    sRightChar = Left(sRight, 1)
                    ' Both GoTo jumps reach the label with the flag still False, since it is reset
                    ' at the top of each pass, so nothing is rebuilt for that sign.
                    If sLeftChar = "<" Or sLeftChar = ">" Then
                        bSurroundWithSpaces = False
                        GoTo DoNotSurroundThisSignWithSpaces
                    ElseIf sRightChar = " " And sLeftChar = " " Then
                        bSurroundWithSpaces = True
                    ElseIf sRightChar = "+" Or sRightChar = "-" Or sRightChar = "*" Then
                        GoTo DoNotSurroundThisSignWithSpaces
                    ElseIf sLeftChar = "]" And sRightChar = "[" Then
                        bSurroundWithSpaces = True
                    ElseIf sLeftChar Like "[A-z0-9)]" Or sRightChar Like "[A-z0-9(]" Then
                        bSurroundWithSpaces = True
                    ElseIf Trim(sLeft) Like "*'" Or Trim(sRight) Like "'*" Then
                        bSurroundWithSpaces = True
                    Else : bSurroundWithSpaces = False
                    End If
DoNotSurroundThisSignWithSpaces:
                    If bSurroundWithSpaces Then SurroundEqualSignWithSpaces = Trim(sLeft) & " = " & Trim(sRight)
                Else : Exit Do
                End If
                If idx > 9999 Then Exit Do
                idx = idx + 1
            Loop
        End If
    End Function

    ''' <summary>
    ''' Each prefix includes its opening parenthesis, so only a call form such as "SUM(" counts, as
    ''' StartsWithAny decides.
    ''' </summary>
    Public Function StrartsWithAgregateFunction(ByVal sExp As String) As Boolean
        'On Error Resume Next
        StrartsWithAgregateFunction = StartsWithAny(sExp, New String() {"SUM(", "AVG(", "MIN(", "MAX(", "COUNT(", "FIRST(", "LAST("})
    End Function

    ''' <summary>
    ''' True only when the expression holds exactly one "(" and exactly one ")". Any other count
    ''' leaves the default False.
    ''' </summary>
    Public Function OnePairOfParenthesis(ByVal sExp As String) As Boolean
        'On Error Resume Next
        If SubstringCount(sExp, "(", True, Nothing) = 1 Then
            If SubstringCount(sExp, ")", True, Nothing) = 1 Then
                OnePairOfParenthesis = True
            End If
        End If
    End Function

    ''' <summary>
    ''' Splits the argument list of a call into up to four trimmed parameters. Commas inside nested
    ''' parentheses or quotes do not count. For example, "IIF(a&gt;1, 'x,y', b)" gives "a&gt;1",
    ''' "'x,y'" and "b". Outputs that a given comma count does not reach keep the values the caller
    ''' passed in, and with four or more commas none of the outputs are set.
    ''' </summary>
    Public Sub FillParamsByExp(ByVal sExp As String, ByRef sParam1_out As String, Optional ByRef sParam2_out As String = "", _
                   Optional ByRef sParam3_out As String = "", Optional ByRef sParam4_out As String = "", Optional ByRef lEndIn_out As Integer = 0)
        'On Error Resume Next
        If Trim(sExp) = "" Then Exit Sub
        Dim idxEnd As Integer, sData As String = "", sClean As String
        Dim nCntComma As Integer, idxStart As Integer, idxComma1 As Integer, idxComma2 As Integer, idxComma3 As Integer
        ' When the whole expression is wrapped in parentheses, their content is used and idxEnd
        ' stays 0. Otherwise the text between the first "(" and its matching ")" is used.
        If IsInParenthesis(sExp, "(", ")", False, False) Then
            sData = RemoveParentheses(sExp, "(", ")")
        Else
            idxStart = InStr(1, sExp, "(")
            idxEnd = GetClosingParenthesisIn(sExp, idxStart, "(", ")")
            If idxEnd > 0 And idxEnd > idxStart Then sData = Mid(sExp, idxStart + 1, idxEnd - idxStart - 1)
        End If
        ' Masks nested parentheses and quoted text so that only top-level commas remain in sClean
        ' for counting and locating.
        sClean = ReplaceContentInParenthesesWithChars(sData, True, " ")
        sClean = ReplaceContentInQuotesWithSpaces(sClean, True)
        nCntComma = SubstringCount(sClean, ",", False, Nothing)
        If nCntComma = 0 Then
            sParam1_out = sData
        ElseIf nCntComma = 1 Then
            idxComma1 = InStr(1, sClean, ",")
            ' Comma positions found in sClean are used to cut sData. This relies on the masking
            ' keeping every character at its original position.
            sParam1_out = Trim(Left(sData, idxComma1 - 1))
            sParam2_out = Trim(Mid(sData, idxComma1 + 1))
        ElseIf nCntComma = 2 Then
            idxComma1 = InStr(1, sClean, ",")
            idxComma2 = InStr(idxComma1 + 1, sClean, ",")
            sParam1_out = Trim(Left(sData, idxComma1 - 1))
            sParam2_out = Trim(Mid(sData, idxComma1 + 1, idxComma2 - idxComma1 - 1))
            sParam3_out = Trim(Mid(sData, idxComma2 + 1))
        ElseIf nCntComma = 3 Then
            idxComma1 = InStr(1, sClean, ",")
            idxComma2 = InStr(idxComma1 + 1, sClean, ",")
            idxComma3 = InStr(idxComma2 + 1, sClean, ",")
            sParam1_out = Trim(Left(sData, idxComma1 - 1))
            sParam2_out = Trim(Mid(sData, idxComma1 + 1, idxComma2 - idxComma1 - 1))
            sParam3_out = Trim(Mid(sData, idxComma2 + 1, idxComma3 - idxComma2 - 1))
            sParam4_out = Trim(Mid(sData, idxComma3 + 1))
        End If
        ' With no commas, a "cond THEN value" form is split at " THEN " into the first two
        ' parameters, which replaces the single parameter set above.
        If sData Like "* THEN *" And nCntComma = 0 Then
            sParam1_out = BeforeSubstr(sData, " THEN ", True, 1, True, True, False, 0)
            sParam2_out = AfterSubstr(sData, " THEN ", True, 1, False, False, 1, 0)
        End If
        ' Reports where the argument list closed in sExp, or 0 when the expression was fully
        ' wrapped in parentheses.
        lEndIn_out = idxEnd
    End Sub

    ''' <summary>
    ''' Finds the top-level FROM keyword by first masking parenthesised text, so that a FROM inside
    ''' a subquery is not matched. The search ignores case and needs a space on both sides, so a
    ''' FROM at the very start is not found and 0 is returned.
    ''' </summary>
    Public Function GetFromClauseIn(ByVal sSql As String) As Integer
        'On Error Resume Next
        Dim sCleanSql As String
        sCleanSql = ReplaceContentInParenthesesWithChars(sSql, True, " ")
        GetFromClauseIn = InStr(1, sCleanSql, " FROM ", vbTextCompare)
        ' The +1 moves from the leading space to the "F". For "SELECT a FROM t", InStr gives 9 and
        ' the result is 10.
        If GetFromClauseIn > 0 Then GetFromClauseIn = GetFromClauseIn + 1
    End Function

    ''' <summary>
    ''' Collects the field references of an expression into a string joined by ";", such as "a;b".
    ''' Repeated fields are appended again.
    ''' </summary>
    Public Function GetFieldsInExpression(ByVal sExp As String) As String
        'On Error Resume Next
        Dim idx As Integer, idxField As Integer, sField As String, sRestOfExp As String
        GetFieldsInExpression = ""
        sRestOfExp = sExp
        ' Removes an alias by keeping only the text before " AS ".
        If UCase(sRestOfExp) Like "* AS *" Then sRestOfExp = Trim(BeforeSubstrRev(sRestOfExp, " AS ", False, False))
        idx = 0
        Do
            sField = "" : idxField = 0
            ' GetFirstFieldInExp returns the next field and, through idxField, the position where
            ' the rest of the expression continues. If that position is 0 or no field is found,
            ' the scan ends.
            sField = GetFirstFieldInExp(sRestOfExp, 0, idxField)
            If sField > "" Then
                GetFieldsInExpression = GetFieldsInExpression & IIf(GetFieldsInExpression > "", ";", "") & sField
                If idxField > 0 Then
                    sRestOfExp = Mid(sRestOfExp, idxField)
                Else : Exit Do
                End If
            Else : Exit Do
            End If
            ' Caps the scan at about one hundred fields.
            If idx > 99 Then Exit Do
            idx = idx + 1
        Loop
    End Function

    ''' <summary>
    ''' Changes the case of known SQL keywords, either to the upper-case forms in the list or to
    ''' lower case. It can also lower-case every parenthesised subquery as a whole.
    ''' </summary>
    Public Function AllSqlKeywordsToCase(ByVal sSql As String, Optional ByVal bToUpperOrLower As Boolean = True, Optional ByVal bSubqueryToLower As Boolean = False)
        'On Error Resume Next
        Dim aWords() As String, idx As Integer, sKeyWord As String, sKeyWordReplace As String, sSubq As String
        Dim idxP1 As Integer, idxP2 As Integer, sLeft As String, sRight As String
        ' Most entries carry spaces or "(" so that they only match whole words or calls, not parts
        ' of column names.
        Dim sKeywords As String = "SELECT TOP |SELECT | FROM | WHERE | ORDER BY | GROUP BY | HAVING | LEFT JOIN | RIGHT JOIN | FULL JOIN | JOIN | ON | AS |"
        sKeywords = sKeywords & "INSERT INTO |INSERT |INTO |UPDATE | SET |DELETE | NOT EXISTS | EXISTS | UNION |"
        sKeywords = sKeywords & "CREATE |ALTER | TABLE | VIEW | COLUMN | IS NOT NULL | IS NULL | NOT NULL | NULL |"
        sKeywords = sKeywords & " DISTINCT | DISTINCTROW | SUM(| AVG(| COUNT(| FIRST(| LAST(| MIN(| MAX(|"
        sKeywords = sKeywords & " AND NOT | OR NOT | AND | OR "
        AllSqlKeywordsToCase = sSql
        aWords = Split(sKeywords, "|")
        For idx = 0 To UBound(aWords)
            sKeyWord = aWords(idx)
            If bToUpperOrLower Then sKeyWordReplace = sKeyWord Else sKeyWordReplace = LCase(sKeyWord)
            ' The search ignores case, so "Select" or "select" is replaced by the list's spelling
            ' or its lower-case form. Every replacement keeps the same length, which keeps later
            ' positions valid.
            AllSqlKeywordsToCase = Replace(AllSqlKeywordsToCase, sKeyWord, sKeyWordReplace, , , vbTextCompare)
        Next
        ' Only a " desc" that follows " ORDER BY " is recased, as ReplaceAfterSubstrs handles it.
        AllSqlKeywordsToCase = ReplaceAfterSubstrs(AllSqlKeywordsToCase, " desc", IIf(bToUpperOrLower, " DESC", " desc"), " ORDER BY ", False)
        If bSubqueryToLower Then
            For idx = 0 To 999
                sSubq = "" : sLeft = "" : sRight = ""
                ' Each pass searches after the last subquery found. Since recasing never changes
                ' length, idxP1 and the matching close found for it still point at the same text
                ' after each rebuild.
                idxP1 = InStr(idxP1 + 1, AllSqlKeywordsToCase, "(select ", vbTextCompare)
                If idxP1 > 0 Then
                    idxP2 = GetClosingParenthesisIn(AllSqlKeywordsToCase, idxP1, "(", ")")
                    If idxP2 > 0 Then
                        sSubq = Mid(AllSqlKeywordsToCase, idxP1, idxP2 - idxP1 + 1)
                        sLeft = Left(AllSqlKeywordsToCase, idxP1 - 1)
                        sRight = Mid(AllSqlKeywordsToCase, idxP2 + 1)
                        ' The recursive call lower-cases the whole subquery slice, including any
                        ' nested subqueries. When those are found later they are lowered again,
                        ' which changes nothing.
                        sSubq = AllSqlKeywordsToCase(sSubq, False, False)
                        AllSqlKeywordsToCase = sLeft & sSubq & sRight
                    Else : Exit For
                    End If
                Else : Exit For
                End If
            Next
        End If
        ' This Replace is case-sensitive and runs in both modes, so a lower-case "iif(" always
        ' ends up upper case.
        AllSqlKeywordsToCase = Replace(AllSqlKeywordsToCase, "iif(", "IIF(")
    End Function

End Module
