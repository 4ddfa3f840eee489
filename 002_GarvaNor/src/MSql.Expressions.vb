' Prepares SQL text for use by string scanning. It removes JOIN clauses that mention a given word,
' strips grouping parentheses from FROM and JOIN parts, and decides whether a piece of text is an
' expression or a plain value. When the expression test says no, it pads operators with spaces
' through ArrangeExpression and its Surround helpers and tests the padded text again; its text
' argument is ByRef, so the padded text replaces the caller's string.
' ReplaceContentInQuotesWithSpaces blanks quoted literals without shifting positions, and
' GetNumberContext picks out the number-like run around a position. Every routine runs under On
' Error Resume Next, so a failing statement is skipped and execution goes on with the values as
' they were.
#Region "Imports"

Imports System.Runtime.CompilerServices
Imports GarvaNor.MWords
Imports GarvaNor.MStrings
Imports GarvaNor.MNumbers
Imports GarvaNor.MDateTime
Imports GarvaNor.MIpAddresses
Imports GarvaNor.MErrorHandler
Imports GarvaNor.MMsgBox
Imports System.Data.SqlClient
Imports System.Data.Common
Imports GarvaNor.MSql.Enums
Imports GarvaNor.MFiles
Imports GarvaNor.MConnectionStrings
Imports GarvaNor.MArrays

#End Region

Partial Public Module MSql

#Region " CREATE SQL FROM "

    ''' <summary>
    ''' Returns sFrom without the JOIN clauses that contain sContainedWholeWord. The text is split
    ''' at each " JOIN " into a base part (sResult) and one entry per join in sJoinLines, matching
    ''' entries are blanked, and the survivors are joined again. Example: "a LEFT JOIN b ON
    ''' a.id=b.id INNER JOIN c ON b.x=c.x" with word "c" gives sResult "a" and the lines "LEFT JOIN
    ''' b ON a.id=b.id" and "INNER JOIN c ON b.x=c.x". The second line is dropped, so the result is
    ''' "a LEFT JOIN b ON a.id=b.id".
    ''' </summary>
    Function RemoveJoinLineOutOfFrom(sFrom As String, sContainedWholeWord As String, bMSSQLCurrent As Boolean) As String

        On Error Resume Next

        Dim iEntering As Integer, iAt As Integer,
            sLeft As String, sRight As String, sJoin As String, sResLeft As String, sResJoin As String,
            sPerjil As String, sJoinLine As String, iArraySize As Integer, sJoinLines() As String, i As Integer,
            sFirst As String, sSecondAs As String,
            sTempResRight As String, bChanged As Boolean,
            sResult As String = ""


        ' Starts with an empty array, so iArraySize = -1 means that no join was found.
        ReDim sJoinLines(-1)

        Dim sFromChanged As String
        sFromChanged = sFrom


        sFromChanged = Replace(sFromChanged, " = ", "=") ' With " = " search breaks for field and join of same name.

        ' Each pair of spaces becomes one, so runs of spaces get shorter, but a run of four still
        ' leaves two.
        sFromChanged = Replace(sFromChanged, "  ", " ")

        ' RemoveSubstrs with [ and ] acts only on the working copy; when no join is found, the
        ' untouched sFrom is returned.
        sFromChanged = RemoveSubstrs(sFromChanged, True, "[", "]")

        iArraySize = -1
        iEntering = 0

        Do

            ' iAt starts at the Integer default 0, so the first search begins at position 1 and
            ' each later search starts after the previous match; text comparison finds "join" in
            ' any case.
            iAt = InStr(iAt + 1, sFromChanged, " JOIN ", vbTextCompare)


            If iAt > 0 Then


                sLeft = ""
                sRight = ""
                sJoin = ""
                sJoinLine = ""

                sLeft = Trim(Left(sFromChanged, iAt - 1))


                ' iAt points at the space before JOIN, so sRight begins with the word JOIN and
                ' runs to the end of the text, later joins included; those are cut off when the
                ' next join is found.
                sRight = Trim(Mid(sFromChanged, iAt + 1))


                ' LEFT, RIGHT, FULL, INNER and LEFT/RIGHT/FULL OUTER are moved into the join line.
                ' Any other word before JOIN stays at the end of the preceding text.
                If EndsWithAny(sLeft, " LEFT", " RIGHT", " FULL", " INNER") Then
                    ' Takes the last word, e.g. "a LEFT" gives "LEFT".
                    sJoin = AfterSubstrRev(sLeft, " ", False, False, False, -1, 0)
                ElseIf EndsWithAny(sLeft, " LEFT OUTER", " RIGHT OUTER", " FULL OUTER") Then
                    ' Drops the 6-character " OUTER" to reach the word before it, then adds it
                    ' back: "a LEFT OUTER" gives "LEFT OUTER".
                    sJoin = AfterSubstrRev(Left(sLeft, Len(sLeft) - 6), " ", False, False, False, -1, 0) & " OUTER"
                End If
                ' With no recognised prefix, sJoin is empty and the line starts with " JOIN".
                sJoinLine = sJoin & " " & sRight


                ' CREATE A JOIN ARRAY

                iArraySize = iArraySize + 1
                ReDim Preserve sJoinLines(iArraySize)
                sJoinLines(iArraySize) = sJoinLine
                If iEntering = 0 Then

                    ' Only the first match sets the base table text: sLeft without its join word
                    ' and without leading "(" characters.
                    sPerjil = RemoveEndSubstr(sLeft, sJoin, False, True)
                    sResult = RemoveAllStartSubstrs(sPerjil, True, "(")

                End If


                'CUT FROM SQL
                If iArraySize > 0 Then

                    ' The previous entry still holds everything after its own JOIN. Cutting it
                    ' just before the current line leaves only its own clause, and a trailing ")"
                    ' from nested syntax is dropped.
                    sJoinLines(iArraySize - 1) = Trim(BeforeSubstr(sJoinLines(iArraySize - 1), sJoinLine, False, 1, True, True, False, 0))
                    sJoinLines(iArraySize - 1) = Trim(RemoveEndSubstr(sJoinLines(iArraySize - 1), ")", False, True))

                End If

            Else
                Exit Do
            End If

            iEntering = iEntering + 1

            ' At most 100 join clauses are collected.
            If iEntering > 99 Then

                Exit Do


            End If

        Loop


        '=========================================================================================================

        For i = iArraySize To 0 Step -1


            sJoinLine = ""
            sResJoin = ""
            sTempResRight = ""
            sSecondAs = ""
            sResLeft = ""
            bChanged = False

            sJoinLine = sJoinLines(i)
            sResJoin = BeforeSubstr(sJoinLine, "JOIN", False, 1, True, True, False, 0)
            sTempResRight = Trim(BeforePattern(Trim(AfterSubstr(sJoinLine, "JOIN ", False, 1, False, False, 1, 0)), "[!A-zА-я0-9]", True, 0, 1, True, False))
            sResLeft = Trim(AfterSubstr(sJoinLine, sTempResRight, False, 1, False, False, 1, 0))

            If sResLeft Like "AS *" Or sResLeft Like "[A-z] *" Then

                sSecondAs = Trim(RemoveStartSubstr(sResLeft, "AS ", False, False))
                sFirst = BeforeSubstr(sSecondAs, " ", False, 1, True, True, False, 0)
                sTempResRight = sFirst
                Debug.Assert(sFirst > "")

            End If

            ' Only this test decides whether a join is dropped. A whole word is bounded by
            ' characters outside letters, digits and underscore, so "c" matches in "JOIN c ON" but
            ' not in "JOIN calc ON".
            If ContainsWholeWord(sJoinLine, sContainedWholeWord, False, "[!A-zА-я0-9_]", 0, "", "") Then

                sJoinLines(i) = ""

            End If

        Next i

        '=========================================================================================================

        sFromChanged = ""

        ' With no join at all, the original text is returned as given.
        If iArraySize = -1 Then

            sFromChanged = sFrom

        Else

            For i = 0 To iArraySize

                sJoinLine = sJoinLines(i)
                If sJoinLine > "" Then
                    If sFromChanged = "" Then
                        ' The first surviving join is attached to the base table text.
                        sFromChanged = Trim(sResult & " " & sJoinLine)
                    Else
                        ' For non-MSSQL output, the text built so far is passed through
                        ' Parentheses before each further join is added, giving the nested form
                        ' "(a LEFT JOIN b ON ...) INNER JOIN c ON ...". With bMSSQLCurrent, the
                        ' joins are chained flat.
                        If bMSSQLCurrent = False Then
                            sFromChanged = Parentheses(sFromChanged, "(", ")", True) & " " & sJoinLine
                        Else
                            sFromChanged = sFromChanged & " " & sJoinLine
                        End If
                    End If
                End If

            Next i

            ' Every join was removed, so only the base table text remains.
            If sFromChanged = "" Then sFromChanged = sResult

        End If

        ' A result enclosed by exactly one pair of parentheses loses them, e.g. "(a)" becomes "a";
        ' text with more parentheses is left alone because the counts exceed one.
        If Left(sFromChanged, 1) = "(" And Right(sFromChanged, 1) = ")" And SubstringCount(sFromChanged, "(", False, Nothing) = 1 And SubstringCount(sFromChanged, ")", False, Nothing) = 1 Then

            sFromChanged = RemoveParentheses(sFromChanged, "(", ")")

        End If

        RemoveJoinLineOutOfFrom = sFromChanged
        Debug.Assert(sFromChanged > "")

    End Function


    ''' <summary>
    ''' Returns sText with each single-quoted literal, quotes included, overwritten by the same
    ''' number of spaces, so positions found in the result match the original; e.g. in "a='x y' OR
    ''' b" the five characters 'x y' become five spaces. With bExceptOuterQuotes, a quote pair
    ''' enclosing the whole text is kept and only the inner literals are blanked.
    ''' </summary>
    Function ReplaceContentInQuotesWithSpaces(sText As String, Optional bExceptOuterQuotes As Boolean = True) As String


        On Error Resume Next

        Dim bWasExternalQuotes As Boolean

        Dim sColumn0 As String
        sColumn0 = sText

        If Left(sColumn0, 1) = "'" And Right(sColumn0, 1) = "'" And bExceptOuterQuotes = True Then

            sColumn0 = RemoveQuotes(sColumn0, False, False)
            bWasExternalQuotes = True

        End If

        Dim iLoop As Integer = 0
        Dim at As Integer
        Do
            ' A blanked span holds only spaces, so searching from at + 1 moves on to the next
            ' quote; an unpaired quote ends the loop and stays in the text.
            at = InStr(at + 1, sColumn0, "'")

            If at > 0 Then

                Dim iAtSecondQuotes As Integer = 0
                Dim sBeforeFirstQuotes As String = ""
                Dim sInBetweenQuotes As String = ""
                Dim sAfterSecondQuotes As String = ""
                iAtSecondQuotes = InStr(at + 1, sColumn0, "'")

                If iAtSecondQuotes > 0 Then

                    sBeforeFirstQuotes = Left(sColumn0, at - 1)
                    sInBetweenQuotes = Mid(sColumn0, at, iAtSecondQuotes - at + 1)
                    sAfterSecondQuotes = Mid(sColumn0, iAtSecondQuotes + 1)

                    sColumn0 = sBeforeFirstQuotes & Space(Len(sInBetweenQuotes)) & sAfterSecondQuotes

                Else

                    Exit Do

                End If

            Else

                Exit Do

            End If

            iLoop = iLoop + 1

            ' A cap of 10000 passes bounds the loop.
            If iLoop > 9999 Then

                Exit Do

            End If

        Loop

        ' Puts back the outer quotes stripped above.
        If bWasExternalQuotes = True Then

            sColumn0 = "'" & sColumn0 & "'"

        End If

        ReplaceContentInQuotesWithSpaces = sColumn0

    End Function

    ''' <summary>
    ''' Removes grouping parentheses in four passes, each repeated while it finds a match: after "
    ''' FROM (", after " JOIN (", and for groups ending in ") INNER " or ") ON ". Each removal takes
    ''' out one matched pair and keeps what was inside, so each pass ends once no pair is left. A
    ''' pass also stops when GetClosingParenthesisIn or GetOpenParenthesisIn finds no partner.
    ''' </summary>
    Function RemoveParenthesisOutOffFrom(sSql As String) As String

        On Error Resume Next

        Dim sResultSql As String
        sResultSql = sSql

        ' Text with none of the four markers is returned as given.
        If ContainsAny(sResultSql, False, " FROM (", " JOIN (", ") INNER ", ") ON ") Then

            Dim from_open_at As Integer, from_close_at As Integer,
                sLeft As String, sInBetween As String, sRight As String

            Dim i As Integer

            'With " FROM ("

            i = 0
            from_close_at = 0
            Do
                ' The search restarts at 1 because a removed pair no longer matches. A nested
                ' "FROM ((a ...) ...)" is peeled one layer per pass until FROM is followed
                ' directly by a name.
                i = InStr(1, sResultSql, " FROM (")

                If i > 0 Then

                    ' i is the space before FROM, so i + 6 is the "(" and i + 5 is the space that
                    ' sLeft keeps; sInBetween is the text strictly inside the pair.
                    from_close_at = GetClosingParenthesisIn(sResultSql, i + 6, "(", ")")
                    'IF THERE IS CLOSING PARENTHESIS NEXT
                    If from_close_at > 0 Then
                        sLeft = Left(sResultSql, i + 5)
                        sInBetween = Mid(sResultSql, i + 7, from_close_at - i - 7)
                        sRight = Mid(sResultSql, from_close_at + 1)

                        sResultSql = sLeft & sInBetween & sRight

                    Else
                        Exit Do
                    End If

                Else
                    Exit Do
                End If

            Loop

            'for all other join subqueries

            i = 0
            from_close_at = 0
            sLeft = ""
            sInBetween = ""
            sRight = ""
            Do

                ' Uses the same offsets as the FROM pass, since " JOIN (" also puts "(" six
                ' characters after the leading space; this search moves forward from the last
                ' match.
                i = InStr(i + 1, sResultSql, " JOIN (")

                If i > 0 Then

                    from_close_at = GetClosingParenthesisIn(sResultSql, i + 6, "(", ")")
                    If from_close_at > 0 Then

                        sLeft = Left(sResultSql, i + 5)
                        sInBetween = Mid(sResultSql, i + 7, from_close_at - i - 7)
                        sRight = Mid(sResultSql, from_close_at + 1)

                        sResultSql = sLeft & sInBetween & sRight

                    Else
                        Exit Do
                    End If

                Else
                    Exit Do
                End If

            Loop

            i = 0
            from_open_at = 0
            sLeft = ""
            sInBetween = ""
            sRight = ""
            Do

                ' Here the match position is the ")" itself. Its partner is found backwards, both
                ' are dropped, and the inner text and the " INNER ..." after it are kept.
                from_close_at = InStr(1, sResultSql, ") INNER ")

                If from_close_at > 0 Then

                    from_open_at = GetOpenParenthesisIn(sResultSql, from_close_at, "(", ")")
                    If from_open_at > 0 Then
                        sLeft = Left(sResultSql, from_open_at - 1)
                        sInBetween = Mid(sResultSql, from_open_at + 1, from_close_at - from_open_at - 1)
                        sRight = Mid(sResultSql, from_close_at + 1)

                        sResultSql = sLeft & sInBetween & sRight

                    Else
                        Exit Do
                    End If

                Else
                    Exit Do
                End If

            Loop

            i = 0
            from_open_at = 0
            sLeft = ""
            sInBetween = ""
            sRight = ""
            Do

                ' Works like the INNER pass, for a group that ends just before ON.
                from_close_at = InStr(1, sResultSql, ") ON ")

                If from_close_at > 0 Then

                    from_open_at = GetOpenParenthesisIn(sResultSql, from_close_at, "(", ")")
                    If from_open_at > 0 Then
                        sLeft = Left(sResultSql, from_open_at - 1)
                        sInBetween = Mid(sResultSql, from_open_at + 1, from_close_at - from_open_at - 1)
                        sRight = Mid(sResultSql, from_close_at + 1)

                        sResultSql = sLeft & sInBetween & sRight

                    Else
                        Exit Do
                    End If

                Else
                    Exit Do
                End If

            Loop

        End If

        RemoveParenthesisOutOffFrom = sResultSql

    End Function

    ''' <summary>
    ''' Decides whether sText is an expression rather than a plain value or word by testing ordered
    ''' branches and taking the first that fits. The verdict is held as "1", "0" or "" when no
    ''' branch decides, and CBoolPS converts it at the end. Branch order: spaced operators, bare
    ''' operators, comparisons, AND/OR, SELECT and aggregate calls, then parentheses, hyphens and
    ''' angle brackets. Afterwards the verdict can be changed by the bracket requirement, by Russian
    ''' text without quotes, and, for "0", by testing the operator-padded text again.
    ''' </summary>
    Function IsExpression(ByRef sText As String, _
                            Optional bOnlyIfWithBrackets As Boolean = False,
                            Optional sField As String = "",
                            Optional sDbTables As String = "",
                            Optional ByRef sMathOperator_out As String = "") _
                            As Boolean

        On Error Resume Next


        Dim iOpenBrackets As Integer,
            iClosedBrackets As Integer,
            iClosedBracketsAt As Integer, iOpenBracketsAt As Integer,
            sInBetweenBrackets As String,
            sLeftWith As String, sLeftChar As String, sRightWith As String, sRightChar As String,
            sIsExpression As String

        sIsExpression = ""

        ' Text shorter than three characters after trimming, such as "ab", and the lone keyword
        ' LIKE are not expressions.
        If Len(Trim(sText)) < 3 Or UCase(Trim(sText)) = "LIKE" Then

            sIsExpression = "0"

        ElseIf ContainsAny(sText, False, " + ", " - ", " * ", " / ", " ^ ", " & ") _
        Then

            sIsExpression = "1"

        ElseIf ContainsAny(sText, False, "+", "]-", "-[", "]/ ", "/[ ", "^") _
        Then
            ' Without spaces, "+" and "^" count anywhere, but "-" and "/" count only next to a
            ' square bracket, so hyphenated words and dates are not caught here.
            sIsExpression = "1"

        ElseIf ContainsAny(sText, False, " = ", " <> ", " > ", " < ", " >= ", " <= ", " LIKE ") _
        Then
            sIsExpression = "1"

        ElseIf ContainsAny(sText, False, "=", "<>", ">=", "<=") _
        Then
            sIsExpression = "1"

        ElseIf ContainsAny(sText, False, " AND ", " OR ") _
        Then

            sIsExpression = "1"

        ElseIf LikesAny(sText, False, "SELECT *", "* SUM(*", "* AVG(*", "* COUNT(*", "* MIN(*", "* MAX(*", "* LAST(*", "* FIRST(*", "NOW", "NOW()", "GETDATE*") _
        Then

            ' These are Like patterns: "* SUM(*" needs a word and a space before SUM, and NOW or
            ' NOW() match only as the whole text.
            sIsExpression = "1"

        ElseIf ContainsAll(sText, "(", ")") Then

            ' Text whose only content is parentheses and symbols, with no letter or digit, is not
            ' an expression.
            If sText Like "*[A-z0-9]*" Then

                ' Only the first "(" and its partner are examined.
                iOpenBracketsAt = InStr(sText, "(")
                iClosedBracketsAt = GetClosingParenthesisIn(sText, iOpenBracketsAt, "(", ")")
                sInBetweenBrackets = Mid(sText, iOpenBracketsAt + 1, iClosedBracketsAt - iOpenBracketsAt - 1)

                ' For text opening with "(", a list like "(a, b)" counts as an expression and
                ' "(5)" does not; other contents leave the verdict undecided.
                If iOpenBracketsAt = 1 Then

                    If sInBetweenBrackets Like "[A-z]*" Then

                        If sInBetweenBrackets Like "*, *" Then

                            sIsExpression = "1"

                        End If

                    ElseIf sInBetweenBrackets Like "#*" Then

                        sIsExpression = "0"

                    End If


                ElseIf iOpenBracketsAt > 0 Then

                    sLeftWith = Left(sText, iOpenBracketsAt - 1)
                    sRightWith = Mid(sText, iOpenBracketsAt)

                    ' A space before "(" reads as prose, e.g. "Smith (John)". A word right before
                    ' it that IsEngWord accepts reads as a call such as "Round(x)"; any other word
                    ' leaves the verdict undecided.
                    If sLeftWith Like "* " Then

                        sIsExpression = "0"


                    ElseIf IsEngWord(GetEndingWord(sLeftWith, "", "", ""), False, True) Then

                        sIsExpression = "1"


                    Else


                    End If

                End If

            Else

                sIsExpression = "0"

            End If

            ' finished dealing with cases in which "(" symbol is present


        ElseIf sText Like "*[A-z0-9]-[A-z0-9]*" Then

            ' DEALING WITH " - " OPERATOR, BUT IT MIGHT BE JUST HYPHEN IN WORD WITHOUT SPACES AROUND IT

            If MDateTime.MyIsDate(sText, Date.MinValue, False) Then

                ' 19-12-10 или 19.12.10 (дата, тоже, как и номер телефона, содержit дефис, но не обрабатывается как выражение)

                sIsExpression = "0"

            Else


                ' 19-12-10 в кавычках содержит текст а не дату, но содержит дефис и его не надо обрабатывать как выражение
                If MyIsDate(RemoveSurround(sText, """", "'", "#"), Date.MinValue, False) Then

                    sIsExpression = "0"

                Else

                    ' " 1970-80-х годов" (всем, кто работает с подобными текстами)

                    If bOnlyIfWithBrackets Then

                        ' With bOnlyIfWithBrackets, a hyphen counts only when the text has both [
                        ' and ], e.g. "[a]-[b]".
                        sIsExpression = If(ContainsAll(sText, "[", "]"), "1", "0")

                    ElseIf Left(sText, 1) = "«" And Right(sText, 1) = "»" Then

                        ' Text in « » quotes is a value.
                        sIsExpression = "0"

                    Else


                        Debug.Assert(Day(Now()) = 4)

                        ' The text is split at the first hyphen; iOpenBracketsAt is reused here to
                        ' hold the hyphen position.
                        iOpenBracketsAt = InStr(sText, "-")
                        sLeftWith = Trim(Left(sText, iOpenBracketsAt - 1))
                        sRightWith = Trim(Mid(sText, iOpenBracketsAt + 1))

                        sLeftChar = Right(sLeftWith, 1)
                        sRightChar = Left(sRightWith, 1)

                        ' A Russian letter on either side of the hyphen marks a hyphenated word. A
                        ' digit on either side, e.g. "x-1", marks subtraction, and every other
                        ' case is also taken as subtraction.
                        If IsRusChar(sLeftChar, False, "", "") Or IsRusChar(sRightChar, False, "", "") Then

                            sIsExpression = "0"

                        ElseIf IsNumeric(sLeftChar) Or IsNumeric(sRightChar) Then ' gone case without spaces around

                            sIsExpression = "1"

                        Else

                            ' "-" minus is already thrown out. What else can be with "-" minus?

                            Debug.Assert(Not sText Like "*[А-я]*")

                            sIsExpression = "1"


                        End If


                    End If
                End If
            End If

        ElseIf sText Like "*>*" Then

            ' Only the text before the first ">" is checked. With no "<" there, the text is a
            ' comparison such as "a>b". Tag-like text with exactly one "<" and one ">" also
            ' counts; more of either leaves the verdict undecided.
            iOpenBracketsAt = InStr(sText, ">")


            sLeftWith = Left(sText, iOpenBracketsAt - 1)

            If Not sLeftWith Like "*<*" Then

                'typical case. Not Html

                sIsExpression = "1"

            ElseIf sText Like "*<[!0-9]*>*" Then

                '333 Wednesday 19.May 2021 '
                iOpenBrackets = SubstringCount(sText, "<", False, Nothing)
                iClosedBrackets = SubstringCount(sText, ">", False, Nothing)

                If iOpenBrackets = 1 And iClosedBrackets = 1 Then

                    sIsExpression = "1"

                Else

                    Debug.Assert(Day(Now()) = 30)    ' never was False

                End If

            Else

            End If

        ElseIf sText Like "*<*" Then

            ' 18 Friday 02.December.2022
            Debug.Assert(Day(Now()) = 18)
            ' A bare "<" with no ">", e.g. "a<b", ends up as a value here, since a spaced " < "
            ' was caught earlier.
            sIsExpression = "0"

        End If

        ' The bracket requirement also applies to verdicts from the earlier branches.
        If sIsExpression = "1" And bOnlyIfWithBrackets = True Then

            If Not ContainsAll(sText, "[", "]") Then
                sIsExpression = "0"
            End If

        End If

        If sIsExpression = "1" Then
            ' Russian text that has an operator but no ' or " quote is treated as prose.
            If ContainsRusChar(sText) Then
                If Not ContainsAny(sText, True, "'", """") Then
                    sIsExpression = "0"
                End If
            End If
        End If

        ' Only a firm "0" is retried, not an undecided "". When the text has a math operator,
        ' sText receives the ArrangeExpression result, which stays in the caller's variable. If
        ' padding changed the text, the padded version is tested again.
        If sIsExpression = "0" Then

            If ContainsMathOperator(sText, "", 0, False) Then

                Dim sBeforeArrange As String = sText
                sText = ArrangeExpression(sText)
                If sText <> sBeforeArrange Then
                    sIsExpression = If(IsExpression(sText, False, "", "", ""), "1", "0")
                End If

            End If

        End If

        IsExpression = CBoolPS(sIsExpression)

    End Function


    ''' <summary>
    ''' Accepts any value. CStr yields a temporary string, so the ByRef rearrangement inside
    ''' IsExpression never reaches the caller.
    ''' </summary>
    Function IsExpressionEx(vText) As Boolean
        On Error Resume Next


        IsExpressionEx = IsExpression(CStr(vText), False, "", "", "")

    End Function

    ''' <summary>
    ''' Returns the run of digits and / . # - characters that covers position lIn, scanning back to
    ''' its start and then forward to its end. Example: in "Date #12/05/21# ok" with lIn on the 5,
    ''' the back scan stops at the space and the result is "#12/05/21#". If the character at lIn is
    ''' not part of a run, the scan starts just after it. Blank text or lIn = 0 gives "".
    ''' </summary>
    Private Function GetNumberContext(sText As String, lIn As Integer, Optional sPossibleChar As String = "") As String

        On Error Resume Next

        Dim i As Integer

        If Trim(sText) = "" Or lIn = 0 Then GetNumberContext = "" : Exit Function

        Dim sChar As String
        Dim iFirstWordCharAt As Integer = 1

        Dim sResultWord As String
        sResultWord = ""

        For i = lIn To 1 Step -1

            sChar = Mid(sText, i, 1)

            If IsNumeric(sChar) _
            Or sChar = "/" _
            Or sChar = "." _
            Or sChar = "#" _
            Or sChar = "-" Then

            Else

                ' If no stop character is met, iFirstWordCharAt stays 1 and the run starts at the
                ' beginning of the text.
                iFirstWordCharAt = i + 1
                Debug.Assert(Mid(sText, iFirstWordCharAt) > "")
                Exit For

            End If

        Next i

        For i = iFirstWordCharAt To Len(sText)

            sChar = Mid(sText, i, 1)

            If IsNumeric(sChar) _
                    Or sChar = "/" _
                    Or sChar = "." _
                    Or sChar = "#" _
                    Or sChar = "-" Then

                sResultWord = sResultWord & sChar

            Else

                Exit For

            End If

        Next i

        GetNumberContext = sResultWord

    End Function


    ''' <summary>
    ''' Applies the padding helpers in a fixed order; the two-character comparisons &lt;&gt;, &gt;=
    ''' and &lt;= are padded before the single &lt; and &gt; helpers run.
    ''' </summary>
    Function ArrangeExpression(sExpression As String) As String

        'Возвращает выражение с пробелами с обеих сторон всех математических и логических операторов
        'и '' вместо null

        On Error Resume Next

        Dim sRetrict As String
        sRetrict = sExpression

        sRetrict = SurroundASWithSpaces(sRetrict)

        sRetrict = SurroundANDWithSpaces(sRetrict)

        sRetrict = SurroundORWithSpaces(sRetrict)


        sRetrict = SurroundSignWithSpaces(sRetrict, "&")

        sRetrict = SurroundSignWithSpaces(sRetrict, "+")

        '            ЕСЛИ ПОТРЕБУЕТСЯ УДАЛИТЬ ПРОБЕЛЫ В ЦИФРАХ
        sRetrict = SurroundMinusSignWithSpaces(sRetrict)


        sRetrict = SurroundDividerSignWithSpaces(sRetrict)


        sRetrict = SurroundEqualSignWithSpaces(sRetrict)

        sRetrict = SurroundAsteriskSignWithSpaces(sRetrict)


        sRetrict = SurroundSignWithSpaces(sRetrict, "<>")

        sRetrict = SurroundSignWithSpaces(sRetrict, ">=")

        sRetrict = SurroundSignWithSpaces(sRetrict, "<=")


        sRetrict = SurroundLessSignWithSpaces(sRetrict)

        sRetrict = SurroundMoreSignWithSpaces(sRetrict)

        ' After padding, two empty literals multiplied together become 0 * 0.
        sRetrict = Replace(sRetrict, "'' * ''", "0 * 0")


        ArrangeExpression = sRetrict

    End Function

    ''' <summary>
    ''' Normalises the spacing around the case-sensitive " AS ": where either side has extra spaces,
    ''' both parts are trimmed and joined with single spaces, so "a  AS   b" becomes "a AS b". A
    ''' lowercase " as " or "aAS b" is not matched. Trim works on the whole left and right parts, so
    ''' leading and trailing spaces of the entire text are removed too.
    ''' </summary>
    Function SurroundASWithSpaces(sExp As String) As String

        On Error Resume Next

        Dim sBeforeAs As String

        Dim s_AND_s As String
        s_AND_s = sExp

        Dim at As Integer = 0
        Dim i As Integer = 0
        Do
            sBeforeAs = ""
            Dim sAfterAs As String = ""

            at = InStr(at + 1, s_AND_s, " AS ", vbBinaryCompare)
            If at > 0 Then

                sBeforeAs = Left(s_AND_s, at - 1)
                sAfterAs = Mid(s_AND_s, at + 4)

                If sBeforeAs Like "* " Or sAfterAs Like " *" Then

                    s_AND_s = Trim(sBeforeAs) & " AS " & Trim(sAfterAs)

                End If

            Else
                Exit Do
            End If

            i = i + 1

            ' A cap of 10000 passes bounds the loop.
            If i > 9999 Then

                Exit Do

            End If

        Loop

        SurroundASWithSpaces = s_AND_s

    End Function

    ''' <summary>
    ''' Works like SurroundASWithSpaces, for " AND " with offset 5, e.g. "x=1   AND y=2" becomes
    ''' "x=1 AND y=2".
    ''' </summary>
    Function SurroundANDWithSpaces(sExp As String) As String

        On Error Resume Next

        Dim sBeforeAnd As String

        Dim s_AND_s As String
        s_AND_s = sExp

        Dim at As Integer = 0
        Dim i As Integer = 0
        Do
            sBeforeAnd = ""
            Dim sAfterAnd As String = ""

            at = InStr(at + 1, s_AND_s, " AND ", vbBinaryCompare)
            If at > 0 Then

                sBeforeAnd = Left(s_AND_s, at - 1)
                sAfterAnd = Mid(s_AND_s, at + 5)

                If sBeforeAnd Like "* " Or sAfterAnd Like " *" Then

                    s_AND_s = Trim(sBeforeAnd) & " AND " & Trim(sAfterAnd)

                End If

            Else
                Exit Do
            End If

            i = i + 1

            If i > 9999 Then

                Exit Do

            End If

        Loop

        SurroundANDWithSpaces = s_AND_s

    End Function

    ''' <summary>
    ''' Works like SurroundASWithSpaces, for " OR " with offset 4; ArrangeExpression runs it after
    ''' the AND pass.
    ''' </summary>
    Function SurroundORWithSpaces(sExp As String) As String

        On Error Resume Next

        Dim sBeforeOr As String

        Dim s_OR_s As String
        s_OR_s = sExp

        Dim at As Integer = 0
        Dim i As Integer = 0
        Do
            sBeforeOr = ""
            Dim sAfterOr As String = ""

            at = InStr(at + 1, s_OR_s, " OR ", vbBinaryCompare)

            If at > 0 Then

                sBeforeOr = Left(s_OR_s, at - 1)
                sAfterOr = Mid(s_OR_s, at + 4)

                If sBeforeOr Like "* " Or sAfterOr Like " *" Then
                    s_OR_s = Trim(sBeforeOr) & " OR " & Trim(sAfterOr)
                End If

            Else
                Exit Do
            End If

            i = i + 1

            If i > 9999 Then

                Exit Do

            End If

        Loop

        SurroundORWithSpaces = s_OR_s

    End Function


#End Region

End Module
