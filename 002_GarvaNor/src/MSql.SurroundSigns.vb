' Normalizes spacing around operators in SQL-style expression text and offers parsing helpers that
' find the FROM clause, split function arguments, list fields and change keyword case. Each
' Surround function walks its sign from left to right and splits the text at each hit. It judges
' from the neighbouring characters whether the hit is an operator, and if so rebuilds the text as
' trimmed left part, sign with one space each side, trimmed right part. That trimming shrinks
' space runs beside the sign to one and drops outer spaces of the whole text. Every function runs
' under On Error Resume Next, so a failing call does not stop it.
Partial Public Module MSql

#Region "surround symbols with spaces"

    ''' <summary>
    ''' Spaces each hyphen judged to be a subtraction and leaves the others attached, so 'a-b'
    ''' becomes 'a - b' while 'x-5' keeps its form. A hyphen with a quote, '#' or double quote
    ''' somewhere before it and one after it is also kept when the text between them, hyphen
    ''' included, passes MDateTime.MyIsDate.
    ''' </summary>
    Public Function SurroundMinusSignWithSpaces(ByVal sExp As String) As String
        '  minus sign can be unary minus or minus sign or hyphen
        On Error Resume Next
        Dim bIsMinusSign As Boolean, p As Integer, p1 As Integer, nStartQ As Integer, nEndQ As Integer
        Dim sLeftExp As String, sRightExp As String, sLastChrLeft As String, sFirstChrRight As String
        Dim sDateStr As String, sExpOut As String
        sExpOut = sExp
        p1 = 0
        Dim i As Integer
        ' At most 10000 hyphens are examined; the loop ends earlier once InStr finds no further
        ' hyphen.
        For i = 0 To 9999
            sLeftExp = ""
            sRightExp = ""
            sLastChrLeft = ""
            sFirstChrRight = ""
            bIsMinusSign = False
            sDateStr = ""
            ' p1 is not shifted after a rebuild, so the next search can meet the same hyphen again
            ' one place to the right; the rebuild then repeats but yields the same text, because
            ' both parts are trimmed before the single spaces are added.
            p1 = InStr(p1 + 1, sExpOut, "-", CompareMethod.Binary)
            If p1 > 0 Then
                sLeftExp = Left(sExpOut, p1 - 1)
                sRightExp = Mid(sExpOut, p1 + 1)
                sLastChrLeft = Right(sLeftExp, 1)
                sFirstChrRight = Left(sRightExp, 1)
                ' Only the first character after the hyphen decides; a digit there leaves the
                ' hyphen unspaced, so '2020-01' and 'a-5' stay as written.
                If sFirstChrRight = "1" Then ' "1-1", maybe with zero
                    bIsMinusSign = False
                ElseIf sFirstChrRight Like "#" Then ' "1-1", maybe with zero
                    bIsMinusSign = False
                Else
                    bIsMinusSign = True
                    '  date context actualy text value
                    p = GetNearestSubstrInRev(sLeftExp, True, "'", "#", Chr(34))
                    If p > 0 Then
                        nEndQ = GetNearestSubstrIn(sRightExp, True, "'", "#", Chr(34))
                        If nEndQ > 0 Then
                            ' The minus itself is part of the tested text, so for 'a-b'
                            ' MyIsDate sees "a-b". If it accepts that, the minus is kept as it is.
                            sDateStr = Mid(sLeftExp, p + 1) & "-" & Left(sRightExp, nEndQ - 1)
                            If MDateTime.MyIsDate(sDateStr, Nothing, False) Then
                                bIsMinusSign = False
                            End If
                        End If
                    End If
                End If
                If bIsMinusSign Then
                    ' Trimming both parts gives the same result whatever spacing was there: 'a -b'
                    ' and 'a- b' both become 'a - b'.
                    sExpOut = Trim(sLeftExp) & " - " & Trim(sRightExp)
                End If
            Else
                Exit For
            End If
        Next
        SurroundMinusSignWithSpaces = sExpOut
    End Function

    ''' <summary>
    ''' Spaces every occurrence of sSign with no context test, and works for multi-character signs
    ''' because the right part starts Len(sSign) after the hit; e.g. 'a&lt;&gt;b' with '&lt;&gt;'
    ''' gives 'a &lt;&gt; b'.
    ''' </summary>
    Public Function SurroundSignWithSpaces(sString As String, sSign As String) As String
        On Error Resume Next
        ' trims all spaces, puts one space left and one space right
        ' substitutes sign with spaces, with one space only
        ' no need to check for presence of the substing before the call - important!
        Dim p As Integer
        Dim sLeftExp As String, sRightExp As String, sLastChrLeft As String, sFirstChrRight As String
        Dim sString1 As String
        sString1 = sString
        ' The loop ends once InStr finds no sign at or after p + 1; p rises by at least one on
        ' every pass.
        Do
            p = InStr(p + 1, sString1, sSign, CompareMethod.Binary)
            If p > 0 Then
                sLeftExp = ""
                sRightExp = ""
                sLastChrLeft = ""
                sFirstChrRight = ""
                sLeftExp = Left(sString1, p - 1)
                sRightExp = Mid(sString1, p + Len(sSign))
                sLastChrLeft = Right(sLeftExp, 1)
                sFirstChrRight = Left(sRightExp, 1)
                sString1 = Trim(sLeftExp) & " " & sSign & " " & Trim(sRightExp)
            Else
                Exit Do
            End If
        Loop
        SurroundSignWithSpaces = sString1
    End Function

    ''' <summary>
    ''' Spaces a slash only when its neighbours mark it as division: spaces on both sides, ')'
    ''' before or '(' after, or two letters on one side with two letters or a digit on the other. So
    ''' 'Qty/Price' becomes 'Qty / Price' and 'ab/2' becomes 'ab / 2'.
    ''' </summary>
    Public Function SurroundDividerSignWithSpaces(ByVal sExp As String) As String
        On Error Resume Next
        Dim bHasTriggerChraractersAround As Boolean
        Dim p As Integer, p2 As Integer, i As Integer
        Dim sLeftExp As String, sRightExp As String, sLastChrLeft As String, sFirstChrRight As String
        Dim sDateStr As String, sExpOut As String
        sExpOut = sExp
        p2 = 0
        For i = 0 To 9999
            sLeftExp = ""
            sRightExp = ""
            sLastChrLeft = ""
            sFirstChrRight = ""
            bHasTriggerChraractersAround = False
            p2 = InStr(p2 + 1, sExpOut, "/", CompareMethod.Binary)
            If p2 > 0 Then
                sLeftExp = Left(sExpOut, p2 - 1)
                sRightExp = Mid(sExpOut, p2 + 1)
                sLastChrLeft = Right(sLeftExp, 1)
                sFirstChrRight = Left(sRightExp, 1)
                ' Already spaced slashes are rebuilt too, which reduces runs of spaces on either
                ' side to one, e.g. 'a  /  b' gives 'a / b'.
                If sLastChrLeft = " " And sFirstChrRight = " " Then
                    bHasTriggerChraractersAround = True
                ElseIf sLastChrLeft = ")" Or sFirstChrRight = "(" Then
                    bHasTriggerChraractersAround = True
                ElseIf sLeftExp Like "*[A-z][A-z]" And sFirstChrRight Like "#" Then
                    bHasTriggerChraractersAround = True
                ElseIf sLastChrLeft Like "#" And sRightExp Like "[A-z][A-z]*" Then
                    bHasTriggerChraractersAround = True
                ElseIf sLeftExp Like "*[A-z][A-z]" And sRightExp Like "[A-z][A-z]*" Then
                    bHasTriggerChraractersAround = True
                Else
                    ' Reached when neither side gives a clear sign: the text from GetNumberContext
                    ' is tested against the layouts ##/##/## and ####-##-## (dot, slash or
                    ' hyphen), and a match keeps the slash unspaced; anything else not matched
                    ' stays unspaced too.
                    sDateStr = GetNumberContext(sExpOut, p2, "")
                    If LikesAny(sDateStr, True, "*##[./]##[./]##*") Then
                        bHasTriggerChraractersAround = False
                    ElseIf LikesAny(sDateStr, True, "*####[./-]##[./-]##*") Then
                        bHasTriggerChraractersAround = False
                    ElseIf sLeftExp Like "*)" Or sRightExp Like "(*" Then
                        bHasTriggerChraractersAround = True
                    Else
                        bHasTriggerChraractersAround = False
                    End If

                End If
                If bHasTriggerChraractersAround Then
                    sExpOut = Trim(sLeftExp) & " / " & Trim(sRightExp)
                End If
            Else
                Exit For
            End If
        Next
        SurroundDividerSignWithSpaces = sExpOut
    End Function

    ''' <summary>
    ''' Spaces '*' used as multiplication and leaves wildcards alone; the tests run in order and the
    ''' first that applies decides.
    ''' </summary>
    Public Function SurroundAsteriskSignWithSpaces(ByVal sExp As String) As String
        On Error Resume Next
        ' multiplication sign
        Dim bHasTriggerChraractersAround As Boolean
        Dim p As Integer, P2 As Integer, i As Integer
        Dim sLeftExp As String, sRightExp As String, sLastChrLeft As String, sFirstChrRight As String
        Dim sDateStr As String, sExpOut As String
        sExpOut = sExp
        P2 = 0
        For i = 0 To 9999
            sLeftExp = ""
            sRightExp = ""
            sLastChrLeft = ""
            sFirstChrRight = ""
            bHasTriggerChraractersAround = False
            P2 = InStr(P2 + 1, sExpOut, "*", CompareMethod.Binary)
            If P2 > 0 Then
                sLeftExp = Left(sExpOut, P2 - 1)
                sRightExp = Mid(sExpOut, P2 + 1)
                sLastChrLeft = Right(sLeftExp, 1)
                sFirstChrRight = Left(sRightExp, 1)
                ' The whole left part is searched, not just the nearest word, so once ' LIKE '
                ' appears every later asterisk stays as written, whether it is a pattern wildcard
                ' or a multiplication.
                If MStrings.Contains(sLeftExp, " LIKE ", False, 0) Then
                    bHasTriggerChraractersAround = False
                ElseIf sLastChrLeft = " " And sFirstChrRight = " " Then
                    bHasTriggerChraractersAround = True
                ElseIf sLastChrLeft = ")" Or sFirstChrRight = "(" Then
                    bHasTriggerChraractersAround = True
                ElseIf sLeftExp Like "*[A-z][A-z]" And sFirstChrRight Like "#" Then
                    bHasTriggerChraractersAround = True
                ElseIf sLastChrLeft Like "#" And sRightExp Like "[A-z][A-z]*" Then
                    bHasTriggerChraractersAround = True
                ElseIf sLeftExp Like "*[A-z][A-z]" And sRightExp Like "[A-z][A-z]*" Then
                    bHasTriggerChraractersAround = True
                ElseIf sLastChrLeft = "]" And sFirstChrRight = "[" Then
                    If MStrings.Contains(sLeftExp, " LIKE ", False, 0) Then
                        bHasTriggerChraractersAround = False
                    Else
                        bHasTriggerChraractersAround = True
                    End If
                ElseIf sLastChrLeft = "." Then
                    bHasTriggerChraractersAround = False
                ElseIf sLastChrLeft Like "[A-z0-9)]" Or sFirstChrRight Like "[A-z0-9(]" Then
                    bHasTriggerChraractersAround = True
                ElseIf Trim(sLeftExp) Like "*'" Or Trim(sRightExp) Like "'*" Then '  between date signes means not mult sign but ""
                    bHasTriggerChraractersAround = True
                Else
                    bHasTriggerChraractersAround = False
                End If
                If bHasTriggerChraractersAround Then
                    sExpOut = Trim(sLeftExp) & " * " & Trim(sRightExp)
                End If
            Else
                Exit For
            End If
        Next
        SurroundAsteriskSignWithSpaces = sExpOut
    End Function

    ''' <summary>
    ''' Spaces a '&lt;' used as comparison, so 'a&lt;5' becomes 'a &lt; 5'. It stays unchanged when
    ''' it starts '&lt;=' or '&lt;&gt;', or when the text up to the next '&gt;' is non-empty and
    ''' passes ContainsOnlyCharsNumbersOrUnderscore, as in '&lt;Param_1&gt;'.
    ''' </summary>
    Public Function SurroundLessSignWithSpaces(ByVal sExp As String) As String
        On Error Resume Next
        ' less than sign
        Dim bIsLessSign As Boolean, p As Integer, p2 As Integer
        Dim sLeftExp As String, sRightExp As String, sLastChrLeft As String, sFirstChrRight As String
        Dim sStringFromFld As String, sExpOut As String
        sExpOut = sExp
        p2 = 0
        Dim i As Integer
        For i = 0 To 9999
            sLeftExp = ""
            sRightExp = ""
            sLastChrLeft = ""
            sFirstChrRight = ""
            sStringFromFld = ""
            p = 0
            bIsLessSign = False
            p2 = InStr(p2 + 1, sExpOut, "<", CompareMethod.Binary)
            If p2 > 0 Then
                sLeftExp = Left(sExpOut, p2 - 1)
                sRightExp = Mid(sExpOut, p2 + 1)
                sLastChrLeft = Right(sLeftExp, 1)
                sFirstChrRight = Left(sRightExp, 1)
                If sFirstChrRight = "=" Then
                    bIsLessSign = False
                ElseIf sFirstChrRight = ">" Then
                    bIsLessSign = False
                Else
                    ' Only the first '>' after the sign is looked at; when none follows, the '<'
                    ' is spaced.
                    p = InStr(1, sRightExp, ">", CompareMethod.Binary)
                    If p > 0 Then
                        sStringFromFld = Left(sRightExp, p - 1)
                        If sStringFromFld > "" Then
                            If sStringFromFld.ContainsOnlyCharsNumbersOrUnderscore Then ' true negative i.e not to proceed with putting one space left and one space right
                                bIsLessSign = False
                            Else
                                bIsLessSign = True ' false negative i.e. surround '<' with spaces
                            End If
                        Else
                            bIsLessSign = False
                        End If
                    Else
                        bIsLessSign = True
                    End If
                End If
                If bIsLessSign Then
                    sExpOut = Trim(sLeftExp) & " < " & Trim(sRightExp)
                End If
            Else
                Exit For
            End If
        Next
        SurroundLessSignWithSpaces = sExpOut
    End Function

    ''' <summary>
    ''' Mirror of SurroundLessSignWithSpaces for '&gt;': it leaves '&gt;=' and the '&gt;' of
    ''' '&lt;&gt;' alone, and keeps '&gt;' unspaced when the text after the nearest '&lt;' before it
    ''' passes ContainsOnlyCharsNumbersOrUnderscore, as at the end of '&lt;Param_1&gt;'. With no
    ''' '&lt;' before it, 'x&gt;3' becomes 'x &gt; 3'.
    ''' </summary>
    Public Function SurroundMoreSignWithSpaces(ByVal sExp As String) As String
        On Error Resume Next
        Dim bIsMoreSign As Boolean, p As Integer, p2 As Integer
        Dim sLeftExp As String, sRightExp As String, sLastChrLeft As String, sFirstChrRight As String
        Dim sStringFromFld As String, sExpOut As String
        sExpOut = sExp
        p2 = 0
        Dim i As Integer
        For i = 0 To 9999
            sLeftExp = ""
            sRightExp = ""
            sLastChrLeft = ""
            sFirstChrRight = ""
            sStringFromFld = ""
            p = 0
            bIsMoreSign = False
            p2 = InStr(p2 + 1, sExpOut, ">", CompareMethod.Binary)
            If p2 > 0 Then
                sLeftExp = Left(sExpOut, p2 - 1)
                sRightExp = Mid(sExpOut, p2 + 1)
                sLastChrLeft = Right(sLeftExp, 1)
                sFirstChrRight = Left(sRightExp, 1)
                If sFirstChrRight = "=" Then
                    bIsMoreSign = False
                ElseIf sLastChrLeft = "<" Then
                    bIsMoreSign = False
                Else
                    ' InStrRev with start -1 searches the whole left part from its end, so the
                    ' closest '<' is taken.
                    p = InStrRev(sLeftExp, "<", -1, CompareMethod.Binary)
                    If p > 0 Then
                        sStringFromFld = Mid(sLeftExp, p + 1)
                        If sStringFromFld > "" Then
                            If sStringFromFld.ContainsOnlyCharsNumbersOrUnderscore Then ' true negative i.e not to proceed with putting one space left and one space right
                                bIsMoreSign = False
                            Else
                                bIsMoreSign = True ' false negative i.e. surround '>' with spaces
                            End If
                        Else
                            bIsMoreSign = False
                        End If
                    Else
                        bIsMoreSign = True
                    End If
                End If
                If bIsMoreSign Then
                    sExpOut = Trim(sLeftExp) & " > " & Trim(sRightExp)
                End If
            Else
                Exit For
            End If
        Next
        SurroundMoreSignWithSpaces = sExpOut
    End Function

    ''' <summary>
    ''' Spaces '=' so that 'x=5' becomes 'x = 5'. The text is returned unchanged when IsInQuotes
    ''' accepts it or when it contains '|', '~' or 'tblSettings'. Inside the scan, '&lt;=' and
    ''' '&gt;=' are left alone, as is an '=' followed by '+', '-' or '*', so 'a=-1' stays.
    ''' </summary>
    Public Function SurroundEqualSignWithSpaces(sExp As String) As String
        On Error Resume Next
        Dim bHasTriggerChraractersAround As Boolean
        Dim p As Integer, p2 As Integer, i As Integer
        Dim sLeftExp As String, sRightExp As String, sLastChrLeft As String, sFirstChrRight As String
        Dim sExpOut As String
        If IsInQuotes(sExp, False, True) Then
            SurroundEqualSignWithSpaces = sExp
            Exit Function
        ElseIf sExp.ContainsAny(True, "|", "~", "tblSettings") Then
            SurroundEqualSignWithSpaces = sExp
            Exit Function
        End If
        sExpOut = sExp
        ' The scan runs only if some '=' lacks a space on one side; 'a  =  b' is therefore kept
        ' with its double spaces, but once the scan runs every spaced '=' is normalized as well.
        If sExpOut Like "*[! ]=*" Or sExpOut Like "*=[! ]*" Then
            p2 = 0
            i = 0
            Do
                bHasTriggerChraractersAround = False
                p2 = InStr(p2 + 1, sExpOut, "=", CompareMethod.Binary)
                If p2 > 0 Then
                    sLeftExp = Left(sExpOut, p2 - 1)
                    sRightExp = Mid(sExpOut, p2 + 1)
                    sLastChrLeft = Right(sLeftExp, 1)
                    sFirstChrRight = Left(sRightExp, 1)
                    If sLastChrLeft = "<" Or sLastChrLeft = ">" Then
                        bHasTriggerChraractersAround = False
                    ElseIf sFirstChrRight = " " And sLastChrLeft = " " Then ' typical Sql statement
                        bHasTriggerChraractersAround = True
                    ElseIf sFirstChrRight = "+" Or sFirstChrRight = "-" Or sFirstChrRight = "*" Then
                        ' possibility to compare two fields and may be by subtracting fld5-fld1
                        ' =fld2-fld1 and don't proceed in this situation
                    ElseIf sLastChrLeft = "]" And sFirstChrRight = "[" Then
                        bHasTriggerChraractersAround = True
                    ElseIf sLastChrLeft Like "[A-z0-9)]" Or sFirstChrRight Like "[A-z0-9(]" Then
                        bHasTriggerChraractersAround = True
                    ElseIf Trim(sLeftExp) Like "*'" Or Trim(sRightExp) Like "'*" Then '  between date signes means not mult sign but ""
                        bHasTriggerChraractersAround = True
                    Else
                        bHasTriggerChraractersAround = False
                    End If
                    If bHasTriggerChraractersAround Then
                        sExpOut = Trim(sLeftExp) & " = " & Trim(sRightExp)
                    End If
                Else
                    Exit Do
                End If
                ' The counter caps the Do loop at 10000 passes, like the For loops of the other
                ' Surround functions.
                i = i + 1 : If i > 9999 Then Exit Do
            Loop
        End If
        SurroundEqualSignWithSpaces = sExpOut
    End Function

    ''' <summary>
    ''' The seven prefixes passed to StartsWithAny each end in '(', so a name like 'SUM(Qty)' is
    ''' what the check looks for.
    ''' </summary>
    Public Function StrartsWithAgregateFunction(sExp As String) As Boolean
        On Error Resume Next
        StrartsWithAgregateFunction = sExp.StartsWithAny(
                                "SUM(", "AVG(", "MIN(", "MAX(", "COUNT(", "FIRST(", "LAST(")
    End Function

    ''' <summary>
    ''' Counts '(' and ')' separately, so the result is True only with exactly one of each; their
    ''' order is not compared, and any other count leaves the default False.
    ''' </summary>
    Public Function OnePairOfParenthesis(ByVal sExp As String) As Boolean
        On Error Resume Next
        Dim i As Integer
        If sExp.SubstringCount("(", True, Nothing) = 1 Then
            If sExp.SubstringCount(")", True, Nothing) = 1 Then
                OnePairOfParenthesis = True
            End If
        End If
    End Function

    ''' <summary>
    ''' Splits the argument list of the first function call in sExp into up to four trimmed
    ''' parameters. Commas inside nested parentheses or quotes are hidden in a masked copy, and
    ''' comma positions found there cut the original text, so the masking must keep every character
    ''' in place. E.g. 'Left(Name, 3)' gives 'Name' and '3' with lEndIn_out 13. With four or more
    ''' commas no parameter is set.
    ''' </summary>
    Public Sub FillParamsByExp(ByVal sExp As String, ByRef sParam1_out As String _
                    , Optional ByRef sParam2_out As String = "", Optional ByRef sParam3_out As String = "" _
                    , Optional ByRef sParam4_out As String = "", Optional ByRef lEndIn_out As Integer = 0)
        On Error Resume Next
        Dim n As Integer, lEndIn As Integer, pc As Integer, p As Integer
        Dim sFuncParam As String = ""
        ' Blank input returns at once and leaves every output as the caller passed it.
        If Trim(sExp) = "" Then Exit Sub
        ' When IsInParenthesis accepts the text, RemoveParentheses supplies the argument text and
        ' lEndIn stays 0, so lEndIn_out reports 0.
        If IsInParenthesis(sExp, "(", ")", False, False) Then
            sFuncParam = RemoveParentheses(sExp, "(", ")")
        Else
            p = InStr(1, sExp, "(")
            lEndIn = GetClosingParenthesisIn(sExp, p, "(", ")")
            ' lEndIn is the position of the matching ')' in sExp; the argument text lies strictly
            ' between the two parentheses.
            If lEndIn > 0 And lEndIn > p Then
                sFuncParam = Mid(sExp, p + 1, lEndIn - p - 1)
            End If
        End If
        '  ignore commas in quotes
        Dim sFuncParam2 As String = ReplaceContentInParenthesesWithChars(sFuncParam, True, " ")
        sFuncParam2 = ReplaceContentInQuotesWithSpaces(sFuncParam2, True)
        n = SubstringCount(sFuncParam2, ",", False, Nothing)
        If n = 0 Then
            ' A single parameter is passed on without trimming, unlike the comma-split cases.
            sParam1_out = sFuncParam
        ElseIf n = 1 Then
            pc = InStr(1, sFuncParam2, ",", CompareMethod.Binary)
            sParam1_out = Trim(Left(sFuncParam, pc - 1))
            sParam2_out = Trim(Mid(sFuncParam, pc + 1))
        ElseIf n = 2 Then
            Dim pc1 As Integer, pc2 As Integer
            pc1 = InStr(1, sFuncParam2, ",", CompareMethod.Binary)
            pc2 = InStr(pc1 + 1, sFuncParam2, ",", CompareMethod.Binary)
            sParam1_out = Trim(Left(sFuncParam, pc1 - 1))
            sParam2_out = Trim(Mid(sFuncParam, pc1 + 1, pc2 - pc1 - 1))
            sParam3_out = Trim(Mid(sFuncParam, pc2 + 1))
        ElseIf n = 3 Then  ' has 4 parameters
            Dim pc1 As Integer, pc2 As Integer, pc3 As Integer
            pc1 = InStr(1, sFuncParam2, ",", CompareMethod.Binary)
            pc2 = InStr(pc1 + 1, sFuncParam2, ",", CompareMethod.Binary)
            pc3 = InStr(pc2 + 1, sFuncParam2, ",", CompareMethod.Binary)
            sParam1_out = Trim(Left(sFuncParam, pc1 - 1))
            sParam2_out = Trim(Mid(sFuncParam, pc1 + 1, pc2 - pc1 - 1))
            sParam3_out = Trim(Mid(sFuncParam, pc2 + 1, pc3 - pc2 - 1))
            sParam4_out = Trim(Mid(sFuncParam, pc3 + 1))
        End If
        '  IIF( 20<30 THEN True ELSE False)
        If sFuncParam Like "* THEN *" And n = 0 Then
            sParam1_out = BeforeSubstr(sFuncParam, " THEN ", True, 1, True, True, False, 0)
            sParam2_out = AfterSubstr(sFuncParam, " THEN ", True, 1, False, False, 1, 0)
        End If
        lEndIn_out = lEndIn
    End Sub

    ''' <summary>
    ''' Returns the position of 'FROM' in the outer statement, or 0. Parenthesized content is
    ''' blanked first so a subquery FROM is not found, and the search ignores case. The +1 steps
    ''' past the leading space: for 'SELECT a FROM t' InStr returns 9 and the result is 10, the 'F'.
    ''' </summary>
    Public Function GetFromClauseIn(sSql As String) As Integer
        On Error Resume Next
        Dim strCopy As String
        strCopy = ReplaceContentInParenthesesWithChars(sSql, True, " ")
        GetFromClauseIn = InStr(1, strCopy, " FROM ", CompareMethod.Text)
        If GetFromClauseIn > 0 Then
            GetFromClauseIn = GetFromClauseIn + 1
        End If
    End Function

    ''' <summary>
    ''' Lists the fields that MWords.GetFirstFieldInExp finds, joined by ';'. When ' AS ' occurs in
    ''' any case, BeforeSubstrRev first cuts the text down to the part before it, so an alias is not
    ''' listed.
    ''' </summary>
    Public Function GetFieldsInExpression(sExp As String) As String
        On Error Resume Next
        Dim strFldName As String, lEndFld As Integer, Str1 As String
        Dim i As Integer
        GetFieldsInExpression = ""
        Str1 = sExp
        If UCase(Str1) Like "* AS *" Then
            Str1 = Trim(BeforeSubstrRev(Str1, " AS ", False, False))
        End If
        ' At most 100 fields are collected; the scan stops early when no field is found or the end
        ' position is 0.
        For i = 0 To 99
            strFldName = ""
            lEndFld = 0
            strFldName = MWords.GetFirstFieldInExp(Str1, 0, lEndFld)
            If strFldName > "" Then
                GetFieldsInExpression = IIf(GetFieldsInExpression > "", GetFieldsInExpression & ";", "") _
                        & strFldName
                If lEndFld > 0 Then
                    ' The rest restarts at lEndFld itself, so the character at that position is
                    ' examined again by the next call.
                    Str1 = Mid(Str1, lEndFld)
                Else
                    Exit For
                End If
            Else
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Sets SQL keywords to upper case, or to lower case when bToUpperOrLower is False, by
    ''' replacing each entry of a '|' separated list regardless of case. E.g. 'select a from t'
    ''' becomes 'SELECT a FROM t'. Quoted text is not skipped, so a literal holding ' and ' changes
    ''' case too.
    ''' </summary>
    Public Function AllSqlKeywordsToCase(sSql As String _
            , Optional ByVal bToUpperOrLower As Boolean = True _
            , Optional ByVal bSubqueryToLower As Boolean = False) As Object
        On Error Resume Next
        ' first seperate to words wthout any characters as are (){}[]...
        Dim aUpperWords() As String, Flds() As String, iPOpen As Integer, iPClose As Integer
        Dim sColonCommaItem As String, FoundPosU As Integer, FoundPosL As Integer, i As Integer
        Dim FoundWordU As String, FoundWordL As String
        Dim sKeyWords_Separator As String = "SELECT TOP |SELECT | FROM | WHERE | ORDER BY | GROUP BY | HAVING | LEFT JOIN | RIGHT JOIN | FULL JOIN | JOIN | ON | AS |"
        sKeyWords_Separator = sKeyWords_Separator & "INSERT INTO |INSERT |INTO |UPDATE | SET |DELETE | NOT EXISTS | EXISTS | UNION |"
        sKeyWords_Separator = sKeyWords_Separator & "CREATE |ALTER | TABLE | VIEW | COLUMN | IS NOT NULL | IS NULL | NOT NULL | NULL |"
        sKeyWords_Separator = sKeyWords_Separator & " DISTINCT | DISTINCTROW | SUM(| AVG(| COUNT(| FIRST(| LAST(| MIN(| MAX(|"
        sKeyWords_Separator = sKeyWords_Separator & " AND NOT | OR NOT | AND | OR "
        Dim sTwin1 As String, sTwin2 As String, Seperator As String, lPos As Integer, NextWord As String, sBetweenSubQuery As String
        Dim sTableName As String, StrAll As String
        StrAll = sSql
        ' setting the seperator
        Seperator = "|"
        ' Each entry keeps its own spaces, so ' AND ' matches only as a separate word and not
        ' inside 'BRAND', while 'SELECT ' can match at the very start.
        aUpperWords = Split(sKeyWords_Separator, Seperator)
        Dim j As Integer
        For j = 0 To UBound(aUpperWords)
            sTwin1 = aUpperWords(j)
            If bToUpperOrLower Then
                sTwin2 = sTwin1
            Else
                sTwin2 = LCase(sTwin1)
            End If
            ' CompareMethod.Text makes the match ignore case; the replacement is the entry as
            ' listed or its lower-case form, so only case changes and text length and positions
            ' stay the same.
            StrAll = Replace(StrAll, sTwin1, sTwin2, 1, -1, CompareMethod.Text)
        Next

        ' ' desc' is not in the keyword list and is set to the chosen case through
        ' ReplaceAfterSubstrs, keyed on ' ORDER BY '.
        StrAll = ReplaceAfterSubstrs(StrAll, " desc", IIf(bToUpperOrLower, " DESC", " desc"), " ORDER BY ", False)
        ' Each '(select ' span up to its matching ')' is passed back through this function in
        ' lower-case mode, which lowers nested subqueries inside it as well; the outer text keeps
        ' its case. At most 1000 spans are handled.
        If bSubqueryToLower Then
            For i = 0 To 999
                sBetweenSubQuery = ""
                sTableName = ""
                NextWord = ""
                ' lPos is not reset between passes; since lowering keeps the length, the next
                ' search from lPos + 1 resumes just after the current '(' and may meet a nested
                ' subquery that is already lowered.
                lPos = InStr(lPos + 1, StrAll, "(select ", CompareMethod.Text)
                If lPos > 0 Then
                    iPClose = GetClosingParenthesisIn(StrAll, lPos, "(", ")")
                    If iPClose > 0 Then ' there are some params or function
                        NextWord = Mid(StrAll, lPos, iPClose - lPos + 1)
                        sTableName = Left(StrAll, lPos - 1)
                        sBetweenSubQuery = Mid(StrAll, iPClose + 1)
                        NextWord = AllSqlKeywordsToCase(NextWord, False, False)
                        StrAll = sTableName & NextWord & sBetweenSubQuery
                    Else
                        Exit For
                    End If
                Else
                    Exit For
                End If
            Next
        End If
        ' Runs in both modes and, with Replace's default binary compare, matches only lower-case
        ' 'iif(', so IIF ends up upper case even when lowering.
        StrAll = Replace(StrAll, "iif(", "IIF(")
        AllSqlKeywordsToCase = StrAll
    End Function

#End Region

End Module
