' Turns filter pieces and SQL text into SQL fragments. It maps Russian filter operators to SQL,
' maps aggregate names to Russian captions, normalises statements, lists the tables of a FROM
' clause, splits pipe-delimited filter lines and joins conditions with AND. CleanSql is the shared
' normaliser: ArrangeSql returns its result, and AddExpToWhere runs it before splicing a condition
' into the outer WHERE. ConcatenateExpressions builds on ConcatenateTwoExp and puts parts that
' contain OR in parentheses. GetFromClauseTables calls itself for a parenthesised sub-select and
' for each UNION branch, collecting names into one delimiter-joined string without repeats.
Imports GarvaNor.MStrings
Imports Microsoft.VisualBasic.Compatibility
Imports System.Reflection

Partial Public Module MSql

    Private a As String

    ''' <summary>
    ''' Matches Russian operator captions after trimming and upper-casing. The "contains", "starts
    ''' with" and "ends with" captions all give LIKE, and their negations all give NOT LIKE, so the
    ''' result alone does not tell these kinds apart.
    ''' </summary>
    Public Function TranslateOperator(sOp As String) As String

        Dim sOpUC As String

        sOpUC = UCase(Trim(sOp))
        If (sOpUC = "СОДЕРЖИТ") Then
            TranslateOperator = " LIKE "
        ElseIf (sOpUC = "НЕ СОДЕРЖИТ") Then
            TranslateOperator = " NOT LIKE "
        ElseIf (sOpUC = "НАЧИНАЕТСЯ С") Then
            TranslateOperator = " LIKE "
        ElseIf (sOpUC = "НЕ НАЧИНАЕТСЯ С") Then
            TranslateOperator = " NOT LIKE "
        ElseIf (sOpUC = "КОНЧАЕТСЯ НА") Then
            TranslateOperator = " LIKE "
        ElseIf (sOpUC = "НЕ КОНЧАЕТСЯ НА") Then
            TranslateOperator = " NOT LIKE "
        ElseIf (sOpUC = "=" OrElse sOpUC = "<>" OrElse sOpUC = ">" OrElse sOpUC = "<" OrElse sOpUC = ">=" OrElse sOpUC = "<=" OrElse sOpUC = "LIKE" OrElse sOpUC = "NOT LIKE") Then
            ' Pads the caller's own text rather than sOpUC, so case and any outer spaces are kept:
            ' "like" gives " like " and " = " gives "  =  ".
            TranslateOperator = " " & sOp & " "
        Else
            ' Any other text, including empty, is returned unchanged and without padding.
            TranslateOperator = sOp
        End If

    End Function

    Public Function TranslateGroupOperation(sGroupOperation As String) As String

        ' Seeds the result with the input, so a name outside the five cases, or an empty one,
        ' comes back exactly as given. Matching ignores case and outer spaces, so " sum" gives
        ' "Сумма".
        TranslateGroupOperation = sGroupOperation
        Select Case UCase(Trim(TranslateGroupOperation))
            Case "SUM"
                TranslateGroupOperation = "Сумма"
            Case "AVG"
                TranslateGroupOperation = "Среднее арифметическое"
            Case "MIN"
                TranslateGroupOperation = "Минимальное значение"
            Case "MAX"
                TranslateGroupOperation = "Максимальное значение"
            Case "COUNT"
                TranslateGroupOperation = "Общее количество"
        End Select

    End Function

    Public Function CleanSql(sSql As String) As String

        Dim sRet As String

        sRet = sSql
        sRet = Trim(ReplaceCRs(sSql, " ", True))
        ' Semicolons are stripped from the end after line breaks have become spaces, so a
        ' statement ending in ";" plus a newline loses both.
        sRet = MyTrim(RemoveEndSubstrs(sRet, True, ";"), "")

        ' Only the exact prefix "SELECT* " is repaired, and Mid from 9 keeps everything after
        ' those 8 characters: "SELECT* FROM t" becomes "SELECT * FROM t".
        If Left(sRet, 8) = "SELECT* " Then sRet = "SELECT * " & Mid(sRet, 9)

        CleanSql = sRet

    End Function

    '       Calls CleanSql: Replaces carriage returns with spaces; Removes extra spaces; Removes ";"
    Public Function ArrangeSql(sSql As String _
            , Optional bDoPrepareForLike As Boolean = False _
            , Optional bDoReplaceCRs As Boolean = True _
            , Optional bDoArrangeQuotes As Boolean = True _
            , Optional sDbms As String = "" _
            , Optional sCalledFrom As String = "" _
            , Optional ByRef sFirstWord_out As String = "") As String

        ' The result depends only on sSql and is exactly what CleanSql returns for it.
        ArrangeSql = CleanSql(sSql)

    End Function

    Public Function IsReplicaField(sFieldName As String) As Boolean
        ' In Like, "_" is a literal character and "*" matches the rest, so "s_Guid" and "Gen_Id"
        ' give True while "sName" gives False.
        IsReplicaField = sFieldName Like "s_*" Or sFieldName Like "Gen_*"
    End Function

    Public Function GetFromClauseTables(Optional sSql As String = "" _
                                        , Optional sFromExp As String = "" _
                                        , Optional sDelim As String = ";" _
                                        , Optional bRemoveTableAliases As Boolean = True _
                                        , Optional bUniqueSet As Boolean = False _
                                        , Optional ByRef sFirstFromClauseTable_out As String = "") As String
        '       Note: May call GetStartingTableInExp() which gets the first table in sFromExp, the From Clause

        On Error Resume Next

        Dim aParts As String()
        Dim sTable As String
        Dim lFromPosIn As Integer
        Dim sSubsql As String
        Dim sExps As String
        Dim sCurrCompleteFromString As String
        Dim sFromClauseExp As String
        Dim sFirstSelectExp As String
        Dim i As Integer

        ' Cleared before any exit, so the early returns leave it empty. It is set only on the
        ' empty-FROM path and at the end.
        sFirstFromClauseTable_out = ""

        '   Handle unanticipatable or erroneous values
        If Trim(sSql) = "" And Trim(sFromExp) = "" Then GetFromClauseTables = "" : Exit Function

        ' Like "SELECT *" means "starts with SELECT" here. Any other non-empty text, such as a
        ' bare table name, goes to GetFromClauseTable instead.
        If sSql > "" And Not UCase(sSql) Like "SELECT *" Then
            GetFromClauseTables = GetFromClauseTable(sSql, True)
            Exit Function
        End If
        sFirstSelectExp = ""
        sCurrCompleteFromString = ""

        ' The FROM text is cut from the FROM position to the end, so WHERE and ORDER BY come
        ' along. Whenever FROM is found, the explicit-FROM branch below runs rather than ParseSql.
        If sFromExp = "" Then
            lFromPosIn = GetFromClauseIn(sSql)
            If lFromPosIn > 0 Then
                sFromExp = Mid(sSql, lFromPosIn)
            Else
                Debug.Assert(True)
            End If
        End If

        sFromClauseExp = Trim(sFromExp)
        sFromClauseExp = Trim(RemoveStartSubstr(sFromClauseExp, "FROM ", False, False))

        ' A derived table such as "(select …" loses its opening character and is processed
        ' recursively. Its tables seed the list, so they come first, always without aliases.
        If StartsWithAny(LCase(sFromClauseExp), New String() {"(select ", "[select "}) Then
            sFromClauseExp = Mid(sFromClauseExp, 2)

            sCurrCompleteFromString = GetFromClauseTables(sFromClauseExp, "", sDelim, True, False, "")
        End If

        ' The whole-word test uses the pattern of characters that are not letters, digits or
        ' underscore. Occurrences are rewritten as "UNION" so the case-sensitive Split finds each
        ' one.
        If ContainsWholeWord(sSql, "UNION", False, "[!A-zА-я0-9_]", 0, "", "") Then

            sSql = ReplaceWholeWord(sSql, "UNION", "UNION", False, False, 50, "[!A-zА-я0-9_]")
            aParts = Split(sSql, "UNION")
            Debug.Assert(UBound(aParts) > 0)
            For i = 0 To UBound(aParts)
                sSubsql = MyTrim(aParts(i), "")
                ' Removes the "ALL " of UNION ALL so each branch starts with SELECT and is
                ' recursed. A branch's list is appended only when the accumulated string doesn't
                ' already contain it as a whole word.
                sSubsql = Trim(RemoveStartSubstr(sSubsql, "ALL ", False, False))
                If StartsWith(sSubsql, "SELECT", False) Then

                    sExps = GetFromClauseTables(sSubsql, "", sDelim, bRemoveTableAliases, False, "")

                    If Not ContainsWholeWord(sCurrCompleteFromString, sExps, False, "[!A-zА-я0-9_]", 0, "", "") Then
                        sCurrCompleteFromString = IIf(sCurrCompleteFromString > "", sCurrCompleteFromString & sDelim, "") _
                                & sExps
                    End If
                End If

            Next
            ' Returns at once, so on this path bUniqueSet is not applied and
            ' sFirstFromClauseTable_out stays empty.
            GetFromClauseTables = sCurrCompleteFromString
            Exit Function
        End If

        If sFromExp > "" Then

            sFromClauseExp = RemoveAllStartSubstrs(Trim(sFromExp), False _
                    , "FROM " _
                    , "dbo." _
                    )

            sFromClauseExp = RemoveAllBrackets(sFromClauseExp)

            ' A single word left after stripping "FROM ", "dbo." and brackets is returned
            ' directly: "FROM dbo.[tblOrders]" gives "tblOrders".
            If Not ContainsSpaces(sFromClauseExp) And sFromClauseExp > "" Then
                GetFromClauseTables = sFromClauseExp
                Exit Function
            End If
        Else
            If sSql > "" Then

                ParseSql(sSql, sFirstSelectExp, sFromClauseExp, "", "", "", "", "", 0, True)

                Debug.Assert(Not ContainsBrackets(sFromClauseExp, "[", "]"))
                sFromClauseExp = RemoveAllBrackets(sFromClauseExp)

            End If
        End If

        sFromClauseExp = RemoveAllParentheses(sFromClauseExp)

        ' Replace compares case-sensitively by default, so only upper-case " AS " becomes a space.
        ' "tblA AS a" then reads "tblA a" for the alias test below.
        sFromClauseExp = Replace(sFromClauseExp, " AS ", " ")

        ' An empty FROM part with no JOIN in sSql ends here. Whatever GetStartingTableInExp
        ' returns for empty text becomes both the result and the first-table output.
        If sFromClauseExp = "" Then
            If Not ContainsWholeWord(sSql, "JOIN", False, "[!A-zА-я0-9_]", 0, "", "") Then
                sTable = GetStartingTableInExp(sFromClauseExp)
                sFirstFromClauseTable_out = sTable
                GetFromClauseTables = sTable
                Exit Function
            End If
        End If
        ' Prefixing " JOIN " lets the first table go through the same loop as joined ones. "tblA a
        ' INNER JOIN tblB b ON …" gives tblA on pass one and tblB on pass two. Pass three finds no
        ' text and exits. At most 100 tables are read.
        sFromClauseExp = " JOIN " & sFromClauseExp

        For i = 0 To 99
            sFromClauseExp = Trim(AfterSubstr(sFromClauseExp, " JOIN ", False, 1, False, False, 1, 0))

            If sFromClauseExp > "" Then

                sTable = GetStartingDbTableInExp(sFromClauseExp, False)

                ' The word after the table name is tested Like "[a-z]", a single character. So
                ' only one-letter aliases are seen, and they are kept ("tblB b") when
                ' bRemoveTableAliases is False.
                If AfterAndBeforeSubstr(sFromClauseExp, sTable & " ", " ", True, False, False, True, 1, "") Like "[a-z]" Then
                    If Not bRemoveTableAliases Then
                        sTable = sTable & " " & AfterAndBeforeSubstr(sFromClauseExp, sTable & " ", " ", True, False, False, True, 1, "")
                    End If
                End If

                ' Empty names and a leading SELECT are not listed.
                If LikesAny(sTable, False, New String() {"", "SELECT"}) Then
                    Debug.Assert(True)
                Else
                    ' The whole-word check skips a repeated table, so "tblA;tblB" gets nothing new
                    ' when tblA appears again.
                    If Not ContainsWholeWord(sCurrCompleteFromString, sTable, False, "[!A-zА-я0-9_]", 0, "", "") Then

                        sCurrCompleteFromString = IIf(sCurrCompleteFromString > "", sCurrCompleteFromString & sDelim, "") _
                                & sTable
                    End If
                End If
            Else
                Exit For
            End If
        Next

        If bUniqueSet Then
            sCurrCompleteFromString = GetUniqueItems(sCurrCompleteFromString, ";")
        End If

        ' The first table output is the first entry of the final list, taken after any
        ' de-duplication.
        sFirstFromClauseTable_out = BeforeSubstr(sCurrCompleteFromString, sDelim, False, 1, True, True, False, 0)

        ' A list that is only the word FROM is returned as empty.
        If UCase(Trim(sCurrCompleteFromString)) = "FROM" Then sCurrCompleteFromString = ""

        GetFromClauseTables = sCurrCompleteFromString

    End Function

    Public Sub FillFilterParams(sFilterLine As String _
            , Optional ByRef sTurnOn_out As String = "" _
            , Optional ByRef sConj_out As String = "" _
            , Optional ByRef sLeftBracket_out As String = "" _
            , Optional ByRef sFieldCaption_out As String = "" _
            , Optional ByRef sOp_out As String = "" _
            , Optional ByRef sValue_out As String = "" _
            , Optional ByRef sRightBracket_out As String = "" _
            )

        Dim aParts() As String

        ' All outputs are reset first, so a line with a field count other than 3, 5 or 7 leaves
        ' every output empty.
        sTurnOn_out = ""
        sConj_out = ""
        sLeftBracket_out = ""
        sFieldCaption_out = ""
        sOp_out = ""
        sValue_out = ""
        sRightBracket_out = ""

        aParts = Split(sFilterLine, "|")

        ' UBound - 2 selects the layout: 3 fields (field|op|value), 5 fields
        ' (on|conj|field|op|value) or 7 fields with brackets around the field. "Цена|>|100" gives
        ' turn-on "1", conjunction "AND", field Цена, operator ">" and value 100. A "|" inside a
        ' value changes the count.
        Select Case UBound(aParts) - 2

            Case 0
                sTurnOn_out = "1"
                sConj_out = "AND"
                sFieldCaption_out = aParts(0)
                sOp_out = aParts(1)
                ' An empty operator becomes "=". In the longer layouts an empty turn-on becomes
                ' "1" and an empty conjunction becomes "AND" before translation.
                If sOp_out = "" Then sOp_out = "="
                sValue_out = aParts(2)

            Case 2
                sTurnOn_out = aParts(0)
                If sTurnOn_out = "" Then sTurnOn_out = "1"
                sConj_out = TranslateConjInEng(IIf(aParts(1) = "", "AND", aParts(1)))
                sFieldCaption_out = aParts(2)
                sOp_out = aParts(3)
                If sOp_out = "" Then sOp_out = "="
                sValue_out = aParts(4)

            Case 4

                sTurnOn_out = aParts(0)
                If sTurnOn_out = "" Then sTurnOn_out = "1"
                sConj_out = TranslateConjInEng(IIf(aParts(1) = "", "AND", aParts(1)))
                sLeftBracket_out = aParts(2)
                sFieldCaption_out = aParts(3)
                sOp_out = aParts(4)
                If sOp_out = "" Then sOp_out = "="
                sValue_out = aParts(5)
                sRightBracket_out = aParts(6)
        End Select

    End Sub

    Public Function ConcatenateTwoExp(sExp1 As String, sExp2 As String, Optional sJoiner As String = " AND ") As String

        On Error Resume Next

        ' Both parts are trimmed, and the joiner goes in only when both are non-empty: "  a=1 "
        ' and "" gives "a=1".
        If Trim(sExp1) > "" And Trim(sExp2) > "" Then

            ConcatenateTwoExp = Trim(sExp1) & sJoiner & Trim(sExp2)

        ElseIf Trim(sExp1) > "" And Trim(sExp2) = "" Then

            ConcatenateTwoExp = Trim(sExp1)

        ElseIf Trim(sExp1) = "" And Trim(sExp2) > "" Then

            ConcatenateTwoExp = Trim(sExp2)

        ElseIf Trim(sExp1) = "" And Trim(sExp2) = "" Then

            ConcatenateTwoExp = ""

        Else
            ConcatenateTwoExp = Trim(sExp1)
        End If

    End Function

    Public Function ConcatenateExpressions(sExp1 As String, sExp2 As String _
            , Optional sExp3 As String = "" _
            , Optional sExp4 As String = "" _
            , Optional sExp5 As String = "" _
            , Optional sJoiner As String = " AND " _
            , Optional bParenthesisIfContainsOR As Boolean = True) As String

        Dim sRet As String

        ' A lone sExp1 is returned untrimmed when it is not wrapped. Every later part passes
        ' through ConcatenateTwoExp, which trims.
        sRet = ""
        If sExp1 > "" Then
            ' An expression with " OR " outside parentheses is put in parentheses so AND joining
            ' keeps its meaning. "x=1 OR y IN (1,2)" becomes "(x=1 OR y IN (1,2))", while
            ' "(x=1 OR y=2)" is not wrapped again.
            If Contains(ReplaceContentInParenthesesWithSpaces(sExp1, False, "~"), " OR ", False, 0) And bParenthesisIfContainsOR Then
                sRet = "(" & Trim(sExp1) & ")"
            Else
                sRet = sExp1
            End If
        End If

        ' Each part is tested on its own, and the joined result is never wrapped again. ("a=1",
        ' "b=2 OR c=3") gives "a=1 AND (b=2 OR c=3)", and empty parts are skipped.
        If sExp2 > "" Then
            If Contains(ReplaceContentInParenthesesWithSpaces(sExp2, False, "~"), " OR ", False, 0) And bParenthesisIfContainsOR Then
                sRet = ConcatenateTwoExp(sRet, "(" & Trim(sExp2) & ")", sJoiner)
            Else
                sRet = ConcatenateTwoExp(sRet, sExp2, sJoiner)
            End If
        End If

        If sExp3 > "" Then
            If Contains(ReplaceContentInParenthesesWithSpaces(sExp3, False, "~"), " OR ", False, 0) And bParenthesisIfContainsOR Then
                sRet = ConcatenateTwoExp(sRet, "(" & Trim(sExp3) & ")", sJoiner)
            Else
                sRet = ConcatenateTwoExp(sRet, sExp3, sJoiner)
            End If
        End If

        If sExp4 > "" Then
            If Contains(ReplaceContentInParenthesesWithSpaces(sExp4, False, "~"), " OR ", False, 0) And bParenthesisIfContainsOR Then
                sRet = ConcatenateTwoExp(sRet, "(" & Trim(sExp4) & ")", sJoiner)
            Else
                sRet = ConcatenateTwoExp(sRet, sExp4, sJoiner)
            End If
        End If

        If sExp5 > "" Then
            If Contains(ReplaceContentInParenthesesWithSpaces(sExp5, False, "~"), " OR ", False, 0) And bParenthesisIfContainsOR Then
                sRet = ConcatenateTwoExp(sRet, "(" & Trim(sExp5) & ")", sJoiner)
            Else
                sRet = ConcatenateTwoExp(sRet, sExp5, sJoiner)
            End If
        End If

        ConcatenateExpressions = sRet

    End Function

    Public Function AddExpToWhere(sSql As String, sWhere As String) As String

        Dim sPreGroupBy As String
        Dim sPostGroupBy As String
        Dim sSqlClean As String
        Dim sSqlNoSubqueries As String
        Dim bHasWhereClause As Boolean
        Dim sOldWhere As String
        Dim lPos As Integer

        ' An empty statement returns empty rather than a bare WHERE clause.
        If sSql = "" Then
            AddExpToWhere = ""
            Exit Function
        End If

        ' Makes sWhere a full clause: "b=2" becomes " WHERE b=2". Text already starting with WHERE
        ' is kept as it is.
        If Not StartsWith(Trim(sWhere), "WHERE ", False) Then
            sWhere = " WHERE " & Trim(sWhere)
        End If

        sSqlClean = sSql
        sSqlClean = CleanSql(sSqlClean)

        sSqlNoSubqueries = RemoveSubqueriesInParentheses(sSqlClean, False)

        ' The reverse search takes the part from the last top-level " FROM ". Head and tail are
        ' then cut from the cleaned text at that place, so subqueries on either side stay whole.
        sPostGroupBy = AfterSubstrRev(sSqlNoSubqueries, " FROM ", False, False, True, -1, 0)
        sPreGroupBy = BeforeSubstrRev(sSqlClean, sPostGroupBy, False, False)
        lPos = FindOuterSubstr(sSqlClean, " FROM ", True)
        If lPos > 0 Then
            sPreGroupBy = Left(sSqlClean, lPos + Len(" FROM ") - 1)
            sPostGroupBy = Mid(sSqlClean, lPos + Len(" FROM "))
        End If

        ' Subqueries are removed first, so a WHERE inside a subquery does not count as the outer
        ' one.
        bHasWhereClause = Contains(sSqlNoSubqueries, " WHERE ", False, 0)
        If bHasWhereClause Then
            ' If the same clause text is already in the tail, nothing is added. A second call with
            ' the same condition therefore leaves the statement unchanged.
            If Not Contains(sPostGroupBy, sWhere, False, 0) Then

                ' The new condition is placed before the existing one. For example, "… FROM t
                ' WHERE a=1" with "b=2" becomes "… FROM t WHERE b=2 AND a=1". An existing condition
                ' with OR is put in parentheses first.
                sOldWhere = GetWhereClauseBySql(sPostGroupBy)
                sPostGroupBy = Replace(sPostGroupBy, sOldWhere, ConcatenateExpressions(sOldWhere, ""), 1, 1)
                lPos = FindOuterSubstr(sPostGroupBy, " WHERE ", False)
                ' Left up to lPos - 1 drops the old " WHERE ", and the new clause plus " AND "
                ' goes in its place, ahead of the old condition.
                If lPos > 0 Then sPostGroupBy = Left(sPostGroupBy, lPos - 1) & " " & Trim(sWhere) & " AND " & Mid(sPostGroupBy, lPos + Len(" WHERE "))
            End If
        Else
            ' Without a WHERE, the clause goes before a top-level GROUP BY, otherwise before ORDER
            ' BY, otherwise at the end. "SELECT a FROM t ORDER BY a" with "b=2" gives "SELECT a
            ' FROM t WHERE b=2 ORDER BY a".
            lPos = FindOuterSubstr(sPostGroupBy, " GROUP BY ", False)
            If lPos = 0 Then lPos = FindOuterSubstr(sPostGroupBy, " ORDER BY ", False)
            If lPos > 0 Then
                sPostGroupBy = Left(sPostGroupBy, lPos - 1) & " " & Trim(sWhere) & Mid(sPostGroupBy, lPos)
            Else
                sPostGroupBy = sPostGroupBy & " " & Trim(sWhere)
            End If
        End If

        sSqlClean = sPreGroupBy & sPostGroupBy

        AddExpToWhere = sSqlClean

    End Function

    ' Returns the position of sSub in sText outside any parentheses, ignoring case; the last such
    ' position when bLast is True, else the first; 0 when there is none.
    Private Function FindOuterSubstr(sText As String, sSub As String, bLast As Boolean) As Integer

        ' Parenthesised groups are blanked with "~" of the same length, so positions match sText.
        Dim sOuter As String = ReplaceContentInParenthesesWithSpaces(sText, False, "~")

        If bLast Then
            FindOuterSubstr = InStrRev(sOuter, sSub, , vbTextCompare)
        Else
            FindOuterSubstr = InStr(1, sOuter, sSub, vbTextCompare)
        End If

    End Function

    '   Return value's meaning: it's starting position in sString
    Public Function GetStartFieldExpIn(sString As String, lEndIn As Integer) As Integer

        Dim sChar As String
        Dim i As Integer

        Dim lParentheseCount As Integer

        GetStartFieldExpIn = 1

        ' Walks back from lEndIn and stops after a prefix ending in ", " or matching "SELECT ",
        ' but only at parenthesis depth zero. It returns 1 when none is found.
        For i = lEndIn To 1 Step -1

            sChar = Mid(sString, i, 1)
            ' The prefix test comes before the character at i is counted, so depth reflects the
            ' characters right of i. In "SELECT a, f(b, c)" from 17, the comma inside f(…) is at
            ' depth 1, and the result is 11, where f starts.
            If LikesAny(Left(sString, i), False, New String() {"*, ", "SELECT "}) And lParentheseCount = 0 Then
                GetStartFieldExpIn = i + 1
                Exit Function

            ElseIf sChar = ")" Then
                ' Going backwards, ")" opens a group and "(" closes it.
                lParentheseCount = lParentheseCount + 1
            ElseIf sChar = "(" Then
                lParentheseCount = lParentheseCount - 1
            End If
        Next

    End Function

    Public Function IsDbTable(sString As String) As Boolean
        '   Tests whether a given component denotes a Db Table

        Dim sString_noSqBrackets As String

        sString_noSqBrackets = RemoveBrackets(sString, "[", "]")
        ' After square brackets are removed, the name must start with "tbl" or "qdf" and contain
        ' none of the listed characters. "[tblOrders]" gives True, "tblA.id" gives False and any
        ' other name stays False.
        If LikesAny(sString_noSqBrackets, True, New String() {"tbl*", "qdf*"}) Then
            If Not ContainsAny(sString_noSqBrackets, True, " ", ".", " - ", "+", "*", "/") Then
                IsDbTable = True
            End If
        End If

    End Function

End Module
