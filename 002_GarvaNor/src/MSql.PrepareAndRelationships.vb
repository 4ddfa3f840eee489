' Rewrites and inspects SQL held as plain strings. It flattens a query to one normalized line,
' swaps or adds its WHERE clause, strips CREATE VIEW headers, "dbo." prefixes and trailing
' operators, and traces a view column back through a JOIN to its lookup table, foreign key and
' key. The functions keep no shared state, but several steps rely on earlier normalization:
' ReplaceWhere cleans the text and upper-cases keywords before searching for " FROM ", and
' ParseOtherTableFieldInfo needs the view's SQL text already in hand. Smaller predicates classify
' relationship names, aggregate names, eight-digit dates and formula strings, and two naming
' helpers guess a table from a foreign key and back. Most functions use On Error Resume Next, so a
' failing statement is skipped and the function goes on with the values it has.
Partial Public Module MSql

    ''' <summary>
    ''' Returns the comparison operator at the end of a condition fragment, trying two-character
    ''' operators before single ones so that "Цена &gt;=" gives "&gt;=" rather than "="; "x&lt;&gt;"
    ''' gives "&lt;&gt;", "x&lt;" gives "&lt;", and a trailing " like" in any case gives "LIKE".
    ''' </summary>
    Public Function GetEndingOperator(ByVal sExpression As String) As String
        ' returns "" for "ТоварID"
        On Error Resume Next
        Dim sCut As String

        sCut = Trim(sExpression)

        If UCase(sCut) Like "* LIKE" Then
            sCut = "LIKE"
        ElseIf sCut Like "*[<>]=" Or sCut Like "*<>" Then
            sCut = Right(sCut, 2)
        ElseIf sCut Like "*[<>=]" Then
            sCut = Right(sCut, 1)
        Else
            ' Last resort: the text after the last space is kept only when it reads LIKE in some
            ' letter case, and it is then returned in that case as written; any other ending gives
            ' an empty string.
            sCut = Trim(AfterSubstrRev(sCut, " ", True, False, False, -1, 0))
            If UCase(sCut) = "LIKE" Then
                'Do Nothing
            Else
                sCut = ""
            End If
        End If

        GetEndingOperator = sCut
    End Function

    ''' <summary>
    ''' Strips the operator found by GetEndingOperator from the trimmed expression, e.g. "Цена
    ''' &gt;=" loses "&gt;="; with no operator found, the trimmed input comes back unchanged.
    ''' </summary>
    Public Function RemoveEndingOperator(ByVal sExpression As String) As String
        On Error Resume Next
        Dim sOper As String

        RemoveEndingOperator = Trim(sExpression)
        sOper = GetEndingOperator(RemoveEndingOperator)
        If sOper > "" Then RemoveEndingOperator = RemoveEndSubstr(RemoveEndingOperator, sOper, False, True)
    End Function

    ''' <summary>
    ''' Finds, for one view column, the lookup table and field it comes from and the pair of key
    ''' columns joining it; every output starts empty and stays empty when the column is not a
    ''' dotted name or no matching JOIN ... ON text is found.
    ''' </summary>
    Public Sub ParseOtherTableFieldInfo(ByVal sView As String, ByVal sViewSql As String, ByVal sField As String, _
                ByRef sOtherTable_out As String, ByRef sOtherTableField_out As String, _
                ByRef sForeignKey_out As String, ByRef sOtherTableKey_out As String)
        ' sField - is View Field
        ' sViewSql - is View Query
        '
        ' Example: sView="qdfОбъекты", sViewSql="SELECT ..., LkpПользователи.Фамилия AS Пользователь FROM ... LEFT JOIN tblПользователи AS LkpПользователи ON ОбъектыTbl.КтоЗаписалID = LkpПользователи.ПользовательID ...",
        '           sField="Пользователь".
        ' The function should return next results:
        ' sOtherTable_out="tblПользователи"
        ' sOtherTableField_out="Фамилия"
        ' sForeignKey_out="КтоЗаписалID"
        ' sOtherTableKey_out="ПользовательID"
        ' Very important: View Query should be saved to sViewSql before calling of this function!
        ' The function can process only simplified queries which have Left Join.

        On Error Resume Next
        Dim S As String, sLeftJoin As String
        Dim Pos1 As Integer
        Dim sOneFieldPart As String, ColumnNames() As String, m As Integer

        Debug.Assert(sViewSql > "")
        sOtherTable_out = ""
        sOtherTableField_out = ""
        sForeignKey_out = ""
        sOtherTableKey_out = ""
        Dim a As String = ""
        Dim sEq As String = ""
        Dim sWhere As String = ""
        Dim sOtherTableAlias As String = ""
        If sViewSql = "" Then
            Exit Sub
        End If
        ' ParseSql splits the view query; its first output is the select list, split on commas
        ' below, and its second, sEq, holds the FROM text that is searched for "JOIN ... ON"
        ' further down.
        ParseSql(sViewSql, a, sEq, sWhere, "", "", "", "", 0, True)

        ColumnNames = Split(a, ",")
        For m = 0 To UBound(ColumnNames)
            ColumnNames(m) = Trim(ColumnNames(m))
            ' A column matches when it is the field itself, ends with " AS field", or ends with
            ' ".field"; only the two dotted forms go on, so a plain "x AS Пользователь" column
            ' without a dot yields nothing.
            If ColumnNames(m) = sField Or ColumnNames(m) Like "* AS " & sField Or ColumnNames(m) Like "*." & sField Then
                If ColumnNames(m) Like "*.* AS " & sField Or ColumnNames(m) Like "*." & sField Then
                    ColumnNames(m) = BeforeSubstr(ColumnNames(m), " AS ", False, 1, True, True, False, 0)
                    ' The table part is what precedes the first dot, taken after any opening
                    ' parenthesis, so that a wrapped column such as "Nz(t.F)" still gives "t".
                    sOtherTable_out = AfterSubstr(BeforeSubstr(ColumnNames(m), ".", False, 1, True, True, False, 0), "(", False, 1, True, False, 1, 0)
                    ' A single letter from a to z, or a name that follows " AS " in the view
                    ' query, is taken as an alias. The real table is then
                    ' read as the last word before " alias " in the view query, with a
                    ' trailing " AS" dropped, e.g. "LEFT JOIN tblA AS t" gives "tblA".
                    If sOtherTable_out Like "[a-z]" Or InStr(1, sViewSql, " AS " & sOtherTable_out & " ", vbTextCompare) > 0 Then
                        sOtherTableAlias = sOtherTable_out
                        sOtherTable_out = Trim(BeforeSubstrRev(sViewSql, " " & sOtherTable_out & " ", True, False))
                        If EndsWith(sOtherTable_out, " AS", False) Then sOtherTable_out = RemoveEndSubstr(sOtherTable_out, " AS", False, True)
                        sOtherTable_out = GetEndingWord(sOtherTable_out, "", "", "")
                    End If
                    ' The field name is the text after the first dot, cut before any ")", e.g.
                    ' "LkpПользователи.Фамилия" gives "Фамилия".
                    sOtherTableField_out = BeforeSubstr(AfterSubstr(ColumnNames(m), ".", False, 1, False, False, 1, 0), ")", False, 1, True, True, False, 0)
                    Exit For
                End If
            End If
        Next m

        ' Spaces around "=" are removed first so that an ON condition like "A.X = B.Y" becomes the
        ' single token "A.X=B.Y", which the cut at the nearest space or ")" below then keeps
        ' whole.
        sEq = Replace(sEq, " = ", "=")
        ' When the FROM text, ignoring leading "(", begins with the found table, the column
        ' belongs to the view's own base table rather than a lookup, so table and field are
        ' cleared and no keys are looked for.
        If StartsWith(RemoveAllStartSubstr(sEq, "(", False), sOtherTable_out, False) Then
            sOtherTable_out = ""
            sOtherTableField_out = ""
            Exit Sub
        End If

        If sOtherTableAlias = "" Then
            Pos1 = InStr(1, sEq, " JOIN " & sOtherTable_out & " ON ", vbTextCompare)
            If Pos1 = 0 Then
                ' Without a direct match, the name is tried with its first three characters
                ' swapped: "tblX" is searched as "qdfX", and any other name, e.g. "qdfX", as
                ' "tblX".
                sLeftJoin = IIf(sOtherTable_out Like "tbl*", "qdf", "tbl") & Mid(sOtherTable_out, 4)
                Pos1 = InStr(1, sEq, " JOIN " & sLeftJoin & " ON ", vbTextCompare)
            End If
            If Pos1 > 0 Then
                ' Pos1 + 6 skips " JOIN "; the first term after " ON ", up to the nearest ")" or
                ' space, is the join condition, whose left side after the dot becomes the foreign
                ' key and whose right side after the dot becomes the lookup key.
                S = Mid(sEq, Pos1 + 6)
                sOneFieldPart = AfterSubstr(S, " ON ", False, 1, False, False, 1, 0)
                sOneFieldPart = BeforeNearestSubstr(sOneFieldPart, True, ")", " ")
                sForeignKey_out = AfterSubstr(BeforeSubstr(sOneFieldPart, "=", False, 1, True, True, False, 0), ".", False, 1, True, False, 1, 0)
                sOtherTableKey_out = AfterSubstr(AfterSubstr(sOneFieldPart, "=", False, 1, False, False, 1, 0), ".", False, 1, True, False, 1, 0)
                Debug.Assert(Len(sOtherTableKey_out) < 16)
            Else
                'RIGHT_JOIN: ... Not supported Yet
            End If
        Else
            ' With an alias, the join is located by " alias ON " instead of the table name, and
            ' the lookup key also goes through GetStartingFieldInExp, which the table-name branch
            ' does not use.
            Pos1 = InStr(1, sEq, " " & sOtherTableAlias & " ON ", vbTextCompare)
            If Pos1 > 0 Then
                S = Mid(sEq, Pos1)
                sOneFieldPart = AfterSubstr(S, " ON ", False, 1, False, False, 1, 0)
                sOneFieldPart = BeforeNearestSubstr(sOneFieldPart, True, ")", " ")
                sForeignKey_out = AfterSubstr(BeforeSubstr(sOneFieldPart, "=", False, 1, True, True, False, 0), ".", False, 1, True, False, 1, 0)
                sOtherTableKey_out = GetStartingFieldInExp(AfterSubstr(AfterSubstr(sOneFieldPart, "=", False, 1, False, False, 1, 0), ".", False, 1, True, False, 1, 0), False)
            Else
                'RIGHT_JOIN: ... Not supported Yet
            End If
        End If
    End Sub

    ''' <summary>
    ''' Drops each "dbo." (any letter case) that is followed by a name matching "[tq][bd][lf]*", so
    ''' "dbo.tblA" becomes "tblA"; other uses, such as "dbo." before a function name, are left in
    ''' place.
    ''' </summary>
    Public Function RemoveDboFromExpression(ByVal sExpression As String) As String
        On Error Resume Next
        Dim S As String, pos As Integer
        Dim NewExp As String, Prefix As String

        NewExp = sExpression
check_next_dbo:
        ' The search restarts one past the last hit; after a removal the text is four characters
        ' shorter, so that position lies just after where the prefix began and no later "dbo." is
        ' skipped.
        pos = InStr(pos + 1, NewExp, "dbo.", vbTextCompare)
        If pos > 0 Then
            Prefix = Left(NewExp, pos - 1)
            S = Mid(NewExp, pos + 4)
            If S > "" Then
                If Likes(S, "[tq][bd][lf]*", False) Then
                    NewExp = Prefix & S
                Else
                    Debug.Assert(StartsWithAny(S, "FORMAT", "VAL"))
                End If
            End If
            GoTo check_next_dbo
        End If

        RemoveDboFromExpression = NewExp
    End Function

    ''' <summary>
    ''' Cuts a leading "CREATE VIEW name AS" header, leaving the query body; e.g. for "CREATE VIEW v
    ''' AS SELECT 1" the match " AS " is at position 14, and Mid from 18 gives "SELECT 1".
    ''' </summary>
    Public Function RemoveCreateView(ByVal sSql As String) As String
        On Error Resume Next
        Dim S As String, pos As Integer

        S = sSql

        If StartsWith(S, "CREATE VIEW ", False) Then
            ' An "AS" right after a line break is preferred over one after a space; in each case
            ' four characters from the match are skipped, covering the break or space, "AS" and
            ' one following character.
            pos = InStr(1, S, vbCr & "AS", vbTextCompare)
            If pos = 0 Then pos = InStr(1, S, vbLf & "AS", vbTextCompare)
            If pos = 0 Then pos = InStr(1, S, " AS ", vbTextCompare)
            If pos = 0 Then pos = InStr(1, S, " AS", vbTextCompare)
            If pos > 0 Then
                S = Mid(S, pos + 4)
            End If
        End If

        RemoveCreateView = MyTrim(S, "")
    End Function

    ''' <summary>
    ''' Puts sWhere in place of the query's WHERE clause or adds one; an empty sSql returns sWhere
    ''' alone, and an empty sWhere returns sSql untouched, without the cleanup below.
    ''' </summary>
    Public Function ReplaceWhere(ByVal sSql As String, ByVal sWhere As String) As String
        On Error Resume Next
        Dim sOrder As String, BeginOfQuery As String, sRest As String, pos As Integer

        If sSql = "" Then
            ReplaceWhere = sWhere
        ElseIf sWhere = "" Then
            ReplaceWhere = sSql
        Else
            ReplaceWhere = sSql
            ' Remove carriage returns ...
            ReplaceWhere = CleanSql(ReplaceWhere)
            ' and get words like " FROM " in the corret Upper/Lower Case ...
            ReplaceWhere = AllSqlKeywordsToUpperCase(ReplaceWhere, True, True, False)

            ' Only the tail after " FROM " that AfterSubstrRev returns is edited; the assert
            ' checks that this tail really ends the query, and BeginOfQuery keeps everything
            ' before it unchanged.
            sOrder = AfterSubstrRev(ReplaceWhere, " FROM ", True, True, True, -1, 0)
            ' Dispose All Except Order ...
            Debug.Assert(EndsWith(ReplaceWhere, sOrder, False))
            BeginOfQuery = BeforeSubstrRev(ReplaceWhere, sOrder, False, False)

            If Contains(sOrder, " WHERE ", False, 0) Then
                ' Replace Existing WHERE Clause
                sRest = Mid(sOrder, InStr(1, sOrder, " WHERE ", vbTextCompare) + 7)
                ' sRest starts as the old condition after " WHERE "; only a following " GROUP BY
                ' ..." or, failing that, " ORDER BY ..." tail survives. For example, "t WHERE x=1
                ' ORDER BY a" with sWhere "y=2" becomes "t WHERE y=2 ORDER BY a".
                pos = InStr(1, sRest, " GROUP BY ", vbTextCompare)
                If pos = 0 Then pos = InStr(1, sRest, " ORDER BY ", vbTextCompare)
                If pos > 0 Then sRest = Mid(sRest, pos) Else sRest = ""
                sOrder = BeforeSubstr(sOrder, " WHERE ", False, 1, True, True, False, 0)
                ' Here a leading "WHERE " in sWhere is accepted as written; the other branches
                ' instead strip the word WHERE with RemoveWholeWord and insert their own.
                sOrder = sOrder & " " & IIf(StartsWith(sWhere, "WHERE ", False), "", "WHERE ") & sWhere & sRest
            ElseIf Contains(sOrder, " GROUP BY ", False, 0) Then
                ' Set a New WHERE Clause (before GROUP BY)
                sOrder = Replace(sOrder, " GROUP BY ", " WHERE " & Trim(RemoveWholeWord(sWhere, "WHERE", False)) & " GROUP BY ", 1, -1, vbTextCompare)
            ElseIf Contains(sOrder, " ORDER BY ", False, 0) Then
                ' Set a New WHERE Clause (before ORDER BY)
                sOrder = Replace(sOrder, " ORDER BY ", " WHERE " & Trim(RemoveWholeWord(sWhere, "WHERE", False)) & " ORDER BY ", 1, -1, vbTextCompare)
            Else
                ' Set a New WHERE Clause ...
                sOrder = sOrder & " WHERE " & Trim(RemoveWholeWord(sWhere, "WHERE", False))
            End If

            ReplaceWhere = Trim(BeginOfQuery) & " " & Trim(sOrder)
        End If
    End Function

    ''' <summary>
    ''' Overwrites every bracketed span, brackets included, with filler, so that with a space filler
    ''' the result keeps the input's length and positions; "a [b c] d" becomes "a", seven spaces,
    ''' "d". A nested span is covered by its outer pair.
    ''' </summary>
    Public Function ReplaceContentInBracketsWithChars(ByVal sText As String, Optional ByVal bExceptOuterBeackets As Boolean = True, _
            Optional ByVal sSpaceOrChar As String = " ", Optional ByVal sLeftBracket As String = "[", Optional ByVal sRightBracket As String = "]") As String
        On Error Resume Next
        Dim a As String, ind As Integer, def As String, abc As String, sLeft As String, sRight As String
        Dim bRemovedOuterBrackets As Boolean, pos1 As Integer, pos2 As Integer

        ' When the whole text is one bracketed group and bExceptOuterBeackets is set, the outer
        ' pair is taken off first and put back at the end, so only the inner spans are blanked.
        a = sText

        ' Remove Surrounding parentheses ...
        If IsInBrackets(a, sLeftBracket, sRightBracket, True) And bExceptOuterBeackets Then
            a = RemoveBrackets(a, sLeftBracket, sRightBracket)
            bRemovedOuterBrackets = True
        End If

        ' The loop handles up to 10000 opening brackets; a matched span turns into filler, so the
        ' next search from pos1 + 1 cannot find it again, and an opening bracket with no close
        ' (GetClosingParenthesisIn gives 0) is left and passed over.
        For ind = 0 To 9999
            pos1 = InStr(pos1 + 1, a, sLeftBracket)
            If pos1 > 0 Then
                pos2 = 0
                sLeft = ""
                def = ""
                sRight = ""
                abc = ""
                pos2 = GetClosingParenthesisIn(a, pos1, sLeftBracket, sRightBracket)
                If pos2 > 0 Then
                    sLeft = Left(a, pos1 - 1)
                    def = Mid(a, pos1, pos2 - pos1 + 1)
                    sRight = Mid(a, pos2 + 1)
                    If sSpaceOrChar = " " Then
                        abc = Space(Len(def))
                    Else
                        abc = RepeatSubstr(sSpaceOrChar, Len(def))
                    End If
                    a = sLeft & abc & sRight
                Else
                    'ERROR: No first parenthesis
                End If
            Else
                Exit For
            End If
        Next ind

        If bRemovedOuterBrackets Then a = sLeftBracket & a & sRightBracket

        ReplaceContentInBracketsWithChars = a
    End Function

    ''' <summary>
    ''' The same masking for text inside double quotes: the quote character is passed to
    ''' ReplaceContentInQuotesWithChars along with the other options unchanged.
    ''' </summary>
    Public Function ReplaceContentInDblQuotesWithChars(ByVal sText As String, Optional ByVal bExceptOuterQuotes As Boolean = True, _
            Optional ByVal sChar As String = " ", Optional ByVal bDontReplaceInParenthesis As Boolean = False) As String
        ReplaceContentInDblQuotesWithChars = ReplaceContentInQuotesWithChars(sText, bExceptOuterQuotes, """", sChar, bDontReplaceInParenthesis)
    End Function

    ''' <summary>
    ''' The steps run in a fixed order: keywords are upper-cased before line breaks are replaced and
    ''' before the space trimming around "SELECT ", " FROM", " WHERE", "UPDATE " and " SET", which
    ''' searches for these words as written in upper case.
    ''' </summary>
    Public Function PrepareSql(ByVal sSql As String, Optional ByVal bDoPrepareForLike As Boolean = False) As String
        'It creates a One-Line Query and Trims Spaces, Adds spaces around equal signs, etc.
        On Error Resume Next
        Dim a As String, ind As Integer, BeforePart As String, AfterPar As String, lngLastChr As String

        a = MyTrim(sSql, "")
        ' Replace all sql keywords with upper case ones,
        ' don't modify substrings in double quotes,
        ' remove double quotes around single words,
        ' put brackets around field names with spaces ...
        a = AllSqlKeywordsToUpperCase(a, True, True, False)
        ' Replace Carriage Returns with spaces ...
        a = ReplaceCRsInSql(a, True)
        a = RemoveEndSubstrs(a, True, ";")
        a = SurroundEqualSignWithSpaces(a)
        ' Removing Extra Spaces ...
        a = CutSpacesBeforeSubstr(a, " dbo.", 1, False)
        a = CutSpacesAfterSubstr(a, "SELECT ", 1, False)
        a = CutSpacesBeforeSubstr(a, " FROM", 1, False)
        a = CutSpacesAfterSubstr(a, " FROM ", 1, False)
        a = CutSpacesBeforeSubstr(a, " WHERE", 1, False)
        a = CutSpacesAfterSubstr(a, " WHERE ", 1, False)
        a = CutSpacesAfterSubstr(a, "UPDATE ", 1, False)
        a = CutSpacesBeforeSubstr(a, " SET", 1, False)
        a = CutSpacesAfterSubstr(a, " SET ", 1, False)
        ' Runs of two to seven spaces after a comma become one, longest first; a pass of the
        ' two-space rule alone on a comma plus four spaces would leave a comma plus three, while
        ' the longer rules reduce each such run in one match.
        a = Replace(a, ",       ", ", ")
        a = Replace(a, ",      ", ", ")
        a = Replace(a, ",     ", ", ")
        a = Replace(a, ",    ", ", ")
        a = Replace(a, ",   ", ", ")
        a = Replace(a, ",  ", ", ")
        If bDoPrepareForLike Then
            a = PrepareMaskForSql(a)
        End If

Check_next_condition:
        ' "IIf (" preceded by a non-word character becomes "IIF(" with the spaces after it
        ' trimmed; at the very start of the text BeforePart is empty, the Like test fails, and the
        ' text is left as is.
        ind = InStr(ind + 1, a, "IIf (", vbTextCompare)
        If ind > 0 Then
            BeforePart = Left(a, ind - 1)
            lngLastChr = Right(BeforePart, 1)
            If lngLastChr Like "[!A-zА-я0-9_]" Then
                AfterPar = Mid(a, ind + 5)
                a = BeforePart & "IIF(" & Trim(AfterPar)
            End If
            GoTo Check_next_condition
        End If

        ' These fixed replacements close up "IIf( ", "SWITCH (" and "ISNULL (" in any letter case.
        a = Replace(a, "IIf( ", "IIf(", 1, -1, vbTextCompare)
        a = Replace(a, "SWITCH (", "SWITCH(", 1, -1, vbTextCompare)
        a = Replace(a, "ISNULL (", "ISNULL(", 1, -1, vbTextCompare)

Check_next_open_parenth:
        ' Every "( " loses all spaces after the parenthesis, e.g. "(  x" becomes "(x"; ind is 0
        ' here, because the IIf loop only ends when InStr finds nothing.
        ind = InStr(ind + 1, a, "( ")
        If ind > 0 Then
            BeforePart = Left(a, ind - 1)
            AfterPar = Mid(a, ind + 1)
            a = BeforePart & "(" & Trim(AfterPar)
            GoTo Check_next_open_parenth
        End If

Check_next_cloing_parenth:
        ' Every " )" loses all spaces before it, e.g. "x  )" becomes "x)".
        ind = InStr(ind + 1, a, " )")
        If ind > 0 Then
            BeforePart = Left(a, ind - 1)
            AfterPar = Mid(a, ind + 2)
            a = Trim(BeforePart) & ")" & AfterPar
            GoTo Check_next_cloing_parenth
        End If

        ' Comparisons with NULL are handled last, on the fully normalized one-line text.
        a = ProcessCompareWithNulls(a)

        PrepareSql = a
    End Function

    Public Function RemoveOrderByClause(ByVal sSql As String) As String
        'Remove from a New Sql the existing Sort Order (if it is)
        On Error Resume Next
        Dim pos As Integer, a As String

        a = sSql

        ' Only the last " ORDER BY ", in any letter case, counts, and everything from its leading
        ' space onward is dropped.
        pos = InStrRev(a, " ORDER BY ", -1, vbTextCompare)
        If pos > 0 Then
            a = Left(a, pos - 1)
        End If

        RemoveOrderByClause = a
    End Function

    Public Function GuessDbTableByForignKeyField(ByVal sFKField As String) As String
        'VERY IMPORTANT: FOREIGN KEY should be ending with ID
        '                else the function returns ""
        'sFKField="ПользовательID" -> RETURNS "tblПользователи"
        'sFKField="АвторID" -> RETURNS "tblАвторы"
        On Error Resume Next
        Dim a As String

        a = ""

        ' "*?ID" needs at least one character before "ID", so "ID" alone returns "".
        If sFKField Like "*?ID" Then
            a = RemoveEndSubstr(sFKField, "ID", False, True)
            a = Plural(a)
            a = "tbl" & a
        End If

        GuessDbTableByForignKeyField = a
    End Function

    ''' <summary>
    ''' Works in the reverse direction of GuessDbTableByForignKeyField: the first three characters,
    ''' a prefix such as "tbl", are dropped, the rest is made singular, and "ID" is appended, e.g.
    ''' "tblАвторы" gives Singular("Авторы") &amp; "ID".
    ''' </summary>
    Public Function GuessForeignKeyByDbTable(ByVal sDbTable As String) As String
        On Error Resume Next
        Dim a As String

        a = Mid(sDbTable, 4)
        a = Singular(a)
        a = a & "ID"

        GuessForeignKeyByDbTable = a
    End Function

    ''' <summary>
    ''' For example, "a, b", "t", "x=1" gives "SELECT a, b FROM t WHERE x=1"; an empty sWhere adds
    ''' no WHERE.
    ''' </summary>
    Public Function GetSimpleSql(ByVal sSelect As String, ByVal sFrom As String, Optional ByVal sWhere As String = "") As String
        On Error Resume Next
        Dim a As String

        a = "SELECT " & sSelect & " FROM " & sFrom & _
                IIf(sWhere > "", " WHERE " & sWhere, "")

        GetSimpleSql = a
    End Function

    Public Function RemoveCalc(ByVal sField As String) As String
        RemoveCalc = RemoveEndSubstr(sField, "Calc", True, True)
    End Function

    Public Function IsOneToManyRelationship(ByVal sRelationType As String) As Boolean
        ' Matching is done on the trimmed, lower-cased text, and "" is one of the accepted names,
        ' so a blank relation type counts as one-to-many.
        IsOneToManyRelationship = EqualsAny(LCase(Trim(sRelationType)), _
            "onetomany", "one-to-many", "one to many", _
            "один-ко-многим", "")
    End Function

    Public Function IsManyToManyRelationship(ByVal sRelationType As String) As Boolean
        ' Uses the same trimmed, lower-cased comparison as the one-to-many check, but blank text
        ' does not count as many-to-many.
        IsManyToManyRelationship = EqualsAny(LCase(Trim(sRelationType)), _
            "manytomany", "many-to-many", "many to many", _
            "многие-ко-многим")
    End Function

    Public Function TranslateRelationshipInEng(ByVal sRelationType As String) As String
        TranslateRelationshipInEng = sRelationType
        ' Each spelling variant is rewritten through ReplaceAll to the canonical "OneToMany" or
        ' "ManyToMany".
        TranslateRelationshipInEng = ReplaceAll(TranslateRelationshipInEng, "OneToMany", False, _
            "onetomany", "one-to-many", "one to many", _
            "один-ко-многим")
        TranslateRelationshipInEng = ReplaceAll(TranslateRelationshipInEng, "ManyToMany", False, _
            "manytomany", "many-to-many", "many to many", _
            "многие-ко-многим")
    End Function

    Public Function AntiSqlInjection(ByVal sValue As String) As String
        ' The value is cut with BeforeNearestSubstr at whichever of a double or a single quote
        ' comes first.
        AntiSqlInjection = BeforeNearestSubstr(sValue, True, """", "'")
    End Function

    ''' <summary>
    ''' Checks run in order: blank text is never a formula, a "FORMULA:", "ФОРМУЛА:" or "SQL:"
    ''' prefix is enough, then IsExpression and IsSqlCommand are tried; if none succeeds, the
    ''' default False is returned.
    ''' </summary>
    Public Function IsFormula(ByVal sExp As String) As Boolean
        On Error Resume Next
        ' Formula is an Expression or SQL Command ...

        ' VERY IMPORTANT: Empty string is not a formula/expression/sql ...
        If Trim(sExp) = "" Then
            IsFormula = False
        ElseIf StartsWithAny(sExp, "FORMULA:", "ФОРМУЛА:", "SQL:") Then
            IsFormula = True
        ElseIf IsExpression(sExp, False, "", "", "") Then
            IsFormula = True
        ElseIf IsSqlCommand(sExp, True, "") Then
            IsFormula = True
        End If
    End Function

    Public Function IsMsSqlDate(ByVal sValue As String) As Boolean
        On Error Resume Next
        Dim sDay As String, sMonth As String, sYear As String

        ' 19741118
        ' 20131231
        If sValue Like "[21]#######" Then
            sYear = Left(sValue, 4)
            sMonth = Mid(sValue, 5, 2)
            sDay = Mid(sValue, 7, 2)
            If Val(sYear) < 2100 Then
                If Val(sMonth) >= 1 And Val(sMonth) <= 12 Then
                    If Val(sDay) >= 1 And Val(sDay) <= 31 Then
                        IsMsSqlDate = True
                    End If
                End If
            End If
        End If
    End Function

    Public Function ConvertFractionalNumberForSql(ByVal vNumber As Object) As String
        On Error Resume Next
        Dim a As String

        ' Text that counts as numeric and has a comma between digits gets every comma turned into
        ' a dot, e.g. "3,5" becomes "3.5"; other values come back as their string form.
        a = vNumber
        If IsNumeric(a) Then
            If a Like "*#,#*" Then
                a = Replace(a, ",", ".")
            End If
        End If

        ConvertFractionalNumberForSql = a
    End Function

    ''' <summary>
    ''' The whole expression must equal one of the names, in any letter case, so "sum" matches but
    ''' "SUM(x)" does not.
    ''' </summary>
    Public Function IsAggregateFunction(ByVal sExpression As String, Optional ByRef sFunction_out As String = "", Optional ByRef bNumeric_out As Boolean = False) As Boolean
        ' sExpression= SUM, AVG, COUNT, MIN, MAX, FIRST, LAST
        On Error Resume Next
        Dim aryAggrFuncs() As String, aggr_func As String, ind As Integer

        sFunction_out = ""
        bNumeric_out = False

        aryAggrFuncs = Split("SUM|AVG|COUNT|MIN|MAX|FIRST|LAST", "|")
        For ind = 0 To UBound(aryAggrFuncs)
            aggr_func = aryAggrFuncs(ind)
            If UCase(sExpression) = aggr_func Then
                IsAggregateFunction = True
                sFunction_out = aggr_func
                ' FIRST and LAST match but leave bNumeric_out False, while the other five names
                ' set it to True.
                If EqualsAny(aggr_func, "FIRST", "LAST") Then
                    Debug.Assert(True)
                Else
                    bNumeric_out = True
                End If
                Exit For
            End If
        Next ind
    End Function

End Module
