' Provides string-level helpers that normalize, rewrite and inspect SQL text, with no shared
' state: every routine works only on the strings passed in and returns a new string or flag.
' PrepareSql and ReplaceWhere first upper-case keywords and tidy spacing, so their searches for "
' FROM ", " WHERE ", " GROUP BY " and " ORDER BY " match. ParseOtherTableFieldInfo splits a view's
' SQL with ParseSql, finds the select item for a field, then reads the join keys from the FROM
' part. The tbl/qdf prefix and ID-suffix guesses, the relationship-type words and the small value
' checks stand alone. Most routines use On Error Resume Next, so a failing helper call leaves the
' result as far as it had been built.
Partial Public Module MSql

    '**************************************************************************
    'Procedure:     ParseOtherTableFieldInfo
    'Description:   For a field of a view find the other table, its field
    '                and the keys of the join in the SQL of the view
    'Date:          01.04.10
    '**************************************************************************
    Public Sub ParseOtherTableFieldInfo(sView As String, sViewSql As String, _
                sField As String, _
                ByRef sOtherTable_out As String, ByRef sOtherTableField_out As String, _
                ByRef sForeignKey_out As String, ByRef sOtherTableKey_out As String)
        On Error Resume Next
        Debug.Assert(sViewSql > "")

        Dim f As Integer, i As Integer
        Dim sSelect As String
        Dim sWhere, sFrom, sTemp As String
        Dim asFields() As String
        Dim sTableAlias As String
        Dim s As String
        
        ' All four outputs are cleared first, so every early exit below returns empty strings for
        ' whatever was not yet found.
        sOtherTable_out = ""
        sOtherTableField_out = ""
        sForeignKey_out = ""
        sOtherTableKey_out = ""
        
        sSelect = "": sFrom = "": sWhere = ""
        sTableAlias = ""
        If (sViewSql = "") Then
            Exit Sub
        End If
        
        ' ParseSql fills the select list, FROM part and WHERE part; only the select list and FROM
        ' part are used below.
        Call ParseSql(sViewSql, sSelect, sFrom, sWhere, "", "", "", "", 0, True) 'get fields
        asFields = Split(sSelect, ",")
        
        For i = 0 To UBound(asFields)
            asFields(i) = Trim(asFields(i))
            ' An item matches when it is the bare field, ends with " AS field", or ends with
            ' ".field".
            If asFields(i) = sField Or asFields(i) Like "* AS " & sField Or asFields(i) Like "*." & sField Then
                ' Only items qualified with a table (containing a dot) go on; a bare or
                ' unqualified match is passed over and the loop keeps looking.
                If asFields(i) Like "*.* AS " & sField Or asFields(i) Like "*." & sField Then
                    ' Drops any " AS alias", keeping the source expression, e.g. "tblOrg.Name AS
                    ' OrgName" becomes "tblOrg.Name".
                    asFields(i) = MStrings.BeforeSubstr(asFields(i), " AS ", False, 1, True, True, False, 0)
                    ' The table is the text before the dot, after any opening parenthesis, so
                    ' "Nz(tblOrg.Name" gives "tblOrg".
                    sOtherTable_out = _
                        MStrings.AfterSubstr(MStrings.BeforeSubstr(asFields(i), ".", False, 1, True, True, False, 0), "(", False, 1, True, False, 1, 0)
                    
                    ' A single lowercase letter, or a name that follows " AS " in the view SQL, is
                    ' taken as a table alias. The real name is the word just before the last " x "
                    ' in the view SQL, with a trailing " AS" dropped.
                    If sOtherTable_out Like "[a-z]" Or InStr(1, sViewSql, " AS " & sOtherTable_out & " ", vbTextCompare) > 0 Then
                        ' Remembering the alias switches the join search below from " JOIN table
                        ' ON " to " alias ON ".
                        sTableAlias = sOtherTable_out
                        sOtherTable_out = Trim(MStrings.BeforeSubstrRev(sViewSql, " " & sOtherTable_out & " ", True, False))
                        'remove in Creation of tbl AS tbl, return last tbl only
                        If MStrings.EndsWith(sOtherTable_out, " AS", False) Then
                            sOtherTable_out = MStrings.RemoveEndSubstr(sOtherTable_out, " AS", False, True)
                        End If
                        ' Keeps only the last word, e.g. "... INNER JOIN tblOrg" gives "tblOrg".
                        sOtherTable_out = MWords.GetEndingWord(sOtherTable_out, "", "", "")
                    End If
                    ' The field is the text after the dot, cut at any closing parenthesis, e.g.
                    ' "Nz(o.Name)" gives "Name".
                    sOtherTableField_out = MStrings.BeforeSubstr(MStrings.AfterSubstr(asFields(i), ".", False, 1, False, False, 1, 0), ")", False, 1, True, True, False, 0)
                    
                    ' The first qualified match wins; later select items are not examined.
                    Exit For
                End If
            End If
        Next i
        ' Collapsing " = " lets the join condition be split on "=" below, e.g. "a.OrgID = b.ID"
        ' becomes "a.OrgID=b.ID".
        sFrom = Replace(sFrom, " = ", "=")
        
        ' If FROM begins with the other table, ignoring leading parentheses, that table is the
        ' view's main table rather than a joined one, so table and field are cleared and no keys
        ' are returned.
        If MStrings.StartsWith(MStrings.RemoveAllStartSubstr(sFrom, "(", False), sOtherTable_out, False) Then
            sOtherTable_out = ""
            sOtherTableField_out = ""
            Exit Sub
        End If
        If sTableAlias = "" Then
            f = InStr(1, sFrom, " JOIN " & sOtherTable_out & " ON ", vbTextCompare)
            If f = 0 Then
                ' When the join is not found, the prefix is swapped and the rest kept from the
                ' fourth character, e.g. "qdfOrganizations" is retried as "tblOrganizations" and
                ' "tblOrganizations" as "qdfOrganizations".
                sTemp = IIf(sOtherTable_out Like "tbl*", "qdf", "tbl") & Mid(sOtherTable_out, 4)
                f = InStr(1, sFrom, " JOIN " & sTemp & " ON ", vbTextCompare)
            End If
            
            If f > 0 Then
                ' f + 6 steps past " JOIN"; the text after " ON " then starts with the condition,
                ' e.g. "tblA.OrgID=tblOrg.ID) WHERE ...".
                s = MStrings.AfterSubstr(Mid(sFrom, f + 6), " ON ", False, 1, False, False, 1, 0)

                ' Cutting at the nearest ")" or space leaves only the condition, e.g.
                ' "tblA.OrgID=tblOrg.ID".
                s = MStrings.BeforeNearestSubstr(s, True, ")", " ")
                ' The foreign key is the column after the dot on the left of "=", "OrgID" in the
                ' example.
                sForeignKey_out = MStrings.AfterSubstr(MStrings.BeforeSubstr(s, "=", False, 1, True, True, False, 0), ".", False, 1, True, False, 1, 0)
                
                ' The other table's key is the column after the dot on the right of "=", "ID" in
                ' the example.
                sOtherTableKey_out = MStrings.AfterSubstr(MStrings.AfterSubstr(s, "=", False, 1, False, False, 1, 0), ".", False, 1, True, False, 1, 0)
                Debug.Assert(Len(sOtherTableKey_out) < 16)
            Else
                ' With no join found, the keys stay empty while table and field keep the values
                ' found above.
                Exit Sub
            End If
        Else
            
            ' Mid(sFrom, f) starts at the space before the alias, so the text after " ON " is the
            ' alias's join condition, handled like the branch above.
            f = InStr(1, sFrom, " " & sTableAlias & " ON ", vbTextCompare)
            If f > 0 Then
                s = MStrings.AfterSubstr(Mid(sFrom, f), " ON ", False, 1, False, False, 1, 0)
                
                s = MStrings.BeforeNearestSubstr(s, True, ")", " ")
                sForeignKey_out = MStrings.AfterSubstr(MStrings.BeforeSubstr(s, "=", False, 1, True, True, False, 0), ".", False, 1, True, False, 1, 0)

                sOtherTableKey_out = MWords.GetStartingFieldInExp(MStrings.AfterSubstr(MStrings.AfterSubstr(s, "=", False, 1, False, False, 1, 0), ".", False, 1, True, False, 1, 0), False)
            End If
        End If
    End Sub
    
    '**************************************************************************
    'Procedure:     RemoveDboFromExpression
    'Description:   Remove any dbo. in [dbo.Site].
    'Date:          10.06.2007
    '**************************************************************************
    Public Function RemoveDboFromExpression(sExpression As String) As String
        On Error Resume Next
        Dim f As Integer
        Dim sRight As String
        Dim sL As String
        Dim sTemp As String
        
        sTemp = sExpression

        ' Every "dbo." is found case-insensitively; it is dropped only when the following name
        ' starts with a letter pattern such as tbl or qdf, e.g. "[dbo.tblSite].Name" becomes
        ' "[tblSite].Name", while "dbo.FORMAT(...)" is kept.
        Do
            ' The search resumes one character after the last hit; after a removal that position
            ' holds the name that followed, so no "dbo." is skipped.
            f = InStr(f + 1, sTemp, "dbo.", vbTextCompare)
            If f > 0 Then
                sL = Left(sTemp, f - 1)
                sRight = Mid(sTemp, f + 4)
                ' A "dbo." at the very end of the expression is left in place.
                If sRight > "" Then 'skip expression
                    If MStrings.Likes(sRight, "[tq][bd][lf]*", False) Then
                        sTemp = sL & sRight
                    Else
                        Debug.Assert(MStrings.StartsWithAny(sRight, "FORMAT", "VAL"))
                    End If
                End If
            Else
                Exit Do
            End If
        Loop
        RemoveDboFromExpression = sTemp
    End Function
    
    '**************************************************************************
    'Procedure:     RemoveCreateView
    'Description:   Remove 'CREATE VIEW zvwXXX AS ' from 'sSQL'.
    '**************************************************************************
    Public Function RemoveCreateView(sSql As String) As String
        On Error Resume Next
        Dim sView As String
        Dim sTemp As String
        Dim nPos As Integer
        
        sTemp = sSql
        ' Text not starting with "CREATE VIEW " is only trimmed.
        If MStrings.StartsWith(sTemp, "CREATE VIEW ", False) Then
            ' Remove 'AS '
            nPos = InStr(1, sTemp, vbCr & "AS", vbTextCompare)
            ' A line break before AS is tried first, then " AS " and " AS" anywhere in the
            ' statement.
            If nPos = 0 Then nPos = InStr(1, sTemp, vbLf & "AS", vbTextCompare)
            If nPos = 0 Then nPos = InStr(1, sTemp, " AS ", vbTextCompare)
            If nPos = 0 Then nPos = InStr(1, sTemp, " AS", vbTextCompare)
            If nPos > 0 Then
                ' Skipping four characters drops the marker and the character after it, e.g. in
                ' "CREATE VIEW zvwA AS SELECT *" " AS " is at 17 and Mid from 21 gives "SELECT *".
                sTemp = Mid(sTemp, nPos + 4)
            End If
        End If

        RemoveCreateView = MStrings.MyTrim(sTemp, "")
    End Function
    
    '**************************************************************************
    'Procedure:     ReplaceWhere
    'Description:   Put sWhere as the WHERE clause of sSql.
    'Date:          07.11.2008
    '**************************************************************************
    Public Function ReplaceWhere(sSql As String, sWhere As String) As String
        On Error Resume Next
        Dim bSqlContainsWhere As Boolean
        Dim sFinalPart As String
        Dim sFromPart As String
        Dim sTailPart As String
        Dim nTailPos As Integer
        
        ' An empty statement returns sWhere as given and an empty condition returns sSql
        ' untouched, without the cleaning below.
        If sSql = "" Then
            ReplaceWhere = sWhere
        ElseIf sWhere = "" Then
            ReplaceWhere = sSql
        Else
            ReplaceWhere = sSql
            ' Cleaning and upper-casing keywords first make the upper-case, single-spaced searches
            ' below match.
            ReplaceWhere = CleanSql(ReplaceWhere)
            ReplaceWhere = AllSqlKeywordsToUpperCase(ReplaceWhere, True, True, False)
            ' Only the text after the last " FROM " is rewritten, so a FROM in an earlier subquery
            ' does not count.
            sFinalPart = MStrings.AfterSubstrRev(ReplaceWhere, " FROM ", True, True, True, -1, 0)
            Debug.Assert(MStrings.EndsWith(ReplaceWhere, sFinalPart, False))
    
            ' sFromPart is everything before that last part, e.g. "SELECT a FROM" for "SELECT a
            ' FROM t WHERE x=1 ORDER BY a".
            sFromPart = _
                MStrings.BeforeSubstrRev(ReplaceWhere, sFinalPart, False, False)
            bSqlContainsWhere = MStrings.Contains(sFinalPart, " WHERE ", False, 0)
            If bSqlContainsWhere Then
                ' With an existing WHERE, the new condition takes the place of the old condition,
                ' and any GROUP BY or ORDER BY after it is kept.
                sTailPart = Mid(sFinalPart, InStr(1, sFinalPart, " WHERE ", vbTextCompare) + 7)
                ' GROUP BY is looked for before ORDER BY, so with both present the kept tail
                ' starts at GROUP BY and still holds the ORDER BY.
                nTailPos = InStr(1, sTailPart, " GROUP BY ", vbTextCompare)
                If nTailPos = 0 Then nTailPos = InStr(1, sTailPart, " ORDER BY ", vbTextCompare)
                If nTailPos > 0 Then sTailPart = Mid(sTailPart, nTailPos) Else sTailPart = ""
                ' Tracing the example with sWhere "y=2": the tail is " ORDER BY a", the part
                ' before WHERE is "t", giving "t WHERE y=2 ORDER BY a".
                sFinalPart = MStrings.BeforeSubstr(sFinalPart, " WHERE ", False, 1, True, True, False, 0)
                ' "WHERE " is added only if sWhere does not already start with it.
                sFinalPart = sFinalPart & " " & IIf(MStrings.StartsWith(sWhere, "WHERE ", False), "", "WHERE ") & sWhere & sTailPart
            Else
                'does it contain group by
                If MStrings.Contains(sFinalPart, " GROUP BY ", False, 0) Then
                    ' The WHERE word is stripped from sWhere so it is not doubled; the condition
                    ' goes in front of every " GROUP BY " in the last part.
                    sFinalPart = Replace(sFinalPart, " GROUP BY ", " WHERE " & Trim(MWords.RemoveWholeWord(sWhere, "WHERE", False)) & " GROUP BY ", 1, -1, vbTextCompare)
                Else
                    'does it end with order by
                    If MStrings.Contains(sFinalPart, " ORDER BY ", False, 0) Then
                        sFinalPart = Replace(sFinalPart, " ORDER BY ", " WHERE " & Trim(MWords.RemoveWholeWord(sWhere, "WHERE", False)) & " ORDER BY ", 1, -1, vbTextCompare)
                    Else
                        sFinalPart = sFinalPart & " WHERE " & Trim(MWords.RemoveWholeWord(sWhere, "WHERE", False))
                    End If
                End If
            End If
            ' The two halves are joined with one space, e.g. "SELECT a FROM t WHERE y=2 ORDER BY
            ' a".
            ReplaceWhere = Trim(sFromPart) & " " & Trim(sFinalPart)
        End If
    End Function

    '**************************************************************************
    'Procedure:     ReplaceContentInBracketsWithChars
    'Description:   Replace every bracketed part of sText, brackets included,
    '                with spaces or with sSpaceOrChar.
    '**************************************************************************
    Public Function ReplaceContentInBracketsWithChars(sText As String, _
                Optional bExceptOuterBeackets As Boolean = True, _
                Optional sSpaceOrChar As String = " ", _
                Optional sLeftBracket As String = "[", _
                Optional sRightBracket As String = "]") As String
        On Error Resume Next
        Dim bOuterRemoved As Boolean
        Dim i As Integer, nClose As Integer, nOpen As Integer
        Dim sInside As String, sLeft As String, sReplacement As String, sRight As String

        ReplaceContentInBracketsWithChars = sText
        ' When the whole text is one bracketed part and the outer pair is to be kept, it is
        ' removed here and put back at the end, so only inner parts are blanked.
        If MStrings.IsInBrackets(ReplaceContentInBracketsWithChars, sLeftBracket, sRightBracket, True) And bExceptOuterBeackets Then
            ReplaceContentInBracketsWithChars = MStrings.RemoveBrackets(ReplaceContentInBracketsWithChars, sLeftBracket, sRightBracket)
            bOuterRemoved = True
        End If

        ' Each pass blanks one bracketed part; the loop ends when no opening bracket remains after
        ' nOpen, or after 10000 passes.
        For i = 0 To 9999
            nOpen = InStr(nOpen + 1, ReplaceContentInBracketsWithChars, sLeftBracket)
            If nOpen > 0 Then
                nClose = 0
                sLeft = ""
                sRight = ""
                sInside = ""
                sReplacement = ""
                ' A zero result means no closing bracket; that opening bracket stays and the
                ' search moves on past it.
                nClose = MStrings.GetClosingParenthesisIn(ReplaceContentInBracketsWithChars, nOpen, sLeftBracket, sRightBracket)
                If nClose > 0 Then
                    sLeft = Left(ReplaceContentInBracketsWithChars, nOpen - 1)
                    ' sInside includes both brackets, e.g. "a [b] c" becomes "a" followed by five
                    ' spaces and "c".
                    sInside = Mid(ReplaceContentInBracketsWithChars, nOpen, nClose - nOpen + 1)
                    sRight = Mid(ReplaceContentInBracketsWithChars, nClose + 1)
                    ' The replacement has the same length as the bracketed part, so positions in
                    ' the result line up with those in sText and nOpen stays valid for the next
                    ' search.
                    If sSpaceOrChar = " " Then
                        sReplacement = Space(Len(sInside))
                    Else
                        sReplacement = MStrings.RepeatSubstr(sSpaceOrChar, Len(sInside))
                    End If
                    ReplaceContentInBracketsWithChars = sLeft & sReplacement & sRight
                End If
            Else
                Exit For
            End If
        Next i

        If bOuterRemoved Then
            ReplaceContentInBracketsWithChars = sLeftBracket & ReplaceContentInBracketsWithChars & sRightBracket
        End If
    End Function

    '**************************************************************************
    'Procedure:     ReplaceContentInDblQuotesWithChars
    'Description:   Replace the content in double quotes of sText with sChar.
    '**************************************************************************
    Public Function ReplaceContentInDblQuotesWithChars(sText As String, _
                Optional bExceptOuterQuotes As Boolean = True, _
                Optional sChar As String = " ", _
                Optional bDontReplaceInParenthesis As Boolean = False) As String
        ' Delegates to the general quote routine with the double quote as the quote character.
        ReplaceContentInDblQuotesWithChars = MStrings.ReplaceContentInQuotesWithChars(sText, bExceptOuterQuotes, """", sChar, bDontReplaceInParenthesis)
    End Function

    '**************************************************************************
    'Procedure:     PrepareSql
    'Description:   Normalize keywords, spaces and brackets in sSql.
    'Date:          10.06.2007
    '**************************************************************************
    Public Function PrepareSql(sSql As String, Optional bDoPrepareForLike As Boolean = False) As String
        On Error Resume Next
        Dim nPos As Integer
        Dim sLeft As String, sLastChar As String
        Dim sRest As String

        PrepareSql = MStrings.MyTrim(sSql, "")
        ' Keywords are upper-cased first so the upper-case searches such as "SELECT " and " FROM"
        ' below match.
        PrepareSql = AllSqlKeywordsToUpperCase(PrepareSql, True, True, False)
        PrepareSql = MStrings.ReplaceCRsInSql(PrepareSql, True)
        ' Trailing semicolons are removed.
        PrepareSql = MStrings.RemoveEndSubstrs(PrepareSql, True, ";")
        PrepareSql = SurroundEqualSignWithSpaces(PrepareSql)
        PrepareSql = MStrings.CutSpacesBeforeSubstr(PrepareSql, " dbo.", 1, False)
        PrepareSql = MStrings.CutSpacesAfterSubstr(PrepareSql, "SELECT ", 1, False)
        PrepareSql = MStrings.CutSpacesBeforeSubstr(PrepareSql, " FROM", 1, False)
        PrepareSql = MStrings.CutSpacesAfterSubstr(PrepareSql, " FROM ", 1, False)
        PrepareSql = MStrings.CutSpacesBeforeSubstr(PrepareSql, " WHERE", 1, False)
        PrepareSql = MStrings.CutSpacesAfterSubstr(PrepareSql, " WHERE ", 1, False)
        PrepareSql = MStrings.CutSpacesAfterSubstr(PrepareSql, "UPDATE ", 1, False)
        PrepareSql = MStrings.CutSpacesBeforeSubstr(PrepareSql, " SET", 1, False)
        PrepareSql = MStrings.CutSpacesAfterSubstr(PrepareSql, " SET ", 1, False)
        ' Longest run first, so a comma followed by two to seven spaces ends as a comma and one
        ' space.
        PrepareSql = Replace(PrepareSql, ",       ", ", ")
        PrepareSql = Replace(PrepareSql, ",      ", ", ")
        PrepareSql = Replace(PrepareSql, ",     ", ", ")
        PrepareSql = Replace(PrepareSql, ",    ", ", ")
        PrepareSql = Replace(PrepareSql, ",   ", ", ")
        PrepareSql = Replace(PrepareSql, ",  ", ", ")
        ' Mask conversion for LIKE runs only when the caller asks for it.
        If bDoPrepareForLike Then
            PrepareSql = PrepareMaskForSql(PrepareSql)
        End If

        nPos = 0
        Do
            ' "IIf (" is joined into "IIF(" only when the preceding character is not a Latin or
            ' Cyrillic letter, digit or underscore, so a longer name ending in "iif (" is
            ' untouched; at the very start there is no preceding character and the text stays.
            nPos = InStr(nPos + 1, PrepareSql, "IIf (", vbTextCompare)
            If nPos > 0 Then
                sLeft = Left(PrepareSql, nPos - 1)
                sLastChar = Right(sLeft, 1)
                If sLastChar Like "[!A-zА-я0-9_]" Then
                    sRest = Mid(PrepareSql, nPos + 5)
                    ' Trim also removes spaces after the parenthesis, e.g. "IIf (  x" becomes
                    ' "IIF(x"; the result keeps the same start position, so the next search
                    ' continues after it.
                    PrepareSql = sLeft & "IIF(" & Trim(sRest)
                End If
            Else
                Exit Do
            End If
        Loop
        PrepareSql = Replace(PrepareSql, "IIf( ", "IIf(", 1, -1, vbTextCompare)
        PrepareSql = Replace(PrepareSql, "SWITCH (", "SWITCH(", 1, -1, vbTextCompare)
        PrepareSql = Replace(PrepareSql, "ISNULL (", "ISNULL(", 1, -1, vbTextCompare)

        nPos = 0
        Do
            ' Every "( " loses all following spaces, e.g. "(   a" becomes "(a".
            nPos = InStr(nPos + 1, PrepareSql, "( ")
            If nPos > 0 Then
                sLeft = Left(PrepareSql, nPos - 1)
                sRest = Mid(PrepareSql, nPos + 1)
                PrepareSql = sLeft & "(" & Trim(sRest)
            Else
                Exit Do
            End If
        Loop

        nPos = 0
        Do
            ' Every " )" loses all preceding spaces, e.g. "a   )" becomes "a)".
            nPos = InStr(nPos + 1, PrepareSql, " )")
            If nPos > 0 Then
                sLeft = Left(PrepareSql, nPos - 1)
                sRest = Mid(PrepareSql, nPos + 2)
                PrepareSql = Trim(sLeft) & ")" & sRest
            Else
                Exit Do
            End If
        Loop

        ' Comparisons with nulls are handled last, on the fully normalized text.
        PrepareSql = ProcessCompareWithNulls(PrepareSql)
    End Function

    '**************************************************************************
    'Procedure:     RemoveOrderByClause
    'Description:   Cut the last ORDER BY clause from sSql.
    '**************************************************************************
    Public Function RemoveOrderByClause(sSql As String) As String
        On Error Resume Next
        Dim nPos As Integer

        RemoveOrderByClause = sSql
        ' Only the last " ORDER BY " counts, and everything from it to the end is cut, e.g.
        ' "SELECT a FROM t ORDER BY a" gives "SELECT a FROM t".
        nPos = InStrRev(RemoveOrderByClause, " ORDER BY ", -1, vbTextCompare)
        If nPos > 0 Then
            RemoveOrderByClause = Left(RemoveOrderByClause, nPos - 1)
        End If
    End Function

    '**************************************************************************
    'Procedure:     GuessDbTableByForignKeyField
    'Description:   Guess on the base of the foreign key field=OrgID
    '                the table name of the other table
    'Date:          15.04.2007
    '**************************************************************************
    Public Function GuessDbTableByForignKeyField(sFKField As String) As String
        On Error Resume Next
        Dim sOtherTable As String
        
        sOtherTable = ""
        ' At least one character must precede "ID", so "ID" alone or a name without that ending
        ' returns an empty string.
        If sFKField Like "*?ID" Then
            sOtherTable = MStrings.RemoveEndSubstr(sFKField, "ID", False, True) 'Organization
            sOtherTable = MWords.Plural(sOtherTable)    'Organizations
            sOtherTable = "tbl" & sOtherTable            'tblOrganizations
        End If
        GuessDbTableByForignKeyField = sOtherTable
    End Function

    '**************************************************************************
    'Procedure:     GuessForeignKeyByDbTable
    'Description:   Guess on the base of the other dbTable=qdfOrganizations
    '                the foreign key in dbTable
    'Date:          15.04.2007
    '**************************************************************************
    Public Function GuessForeignKeyByDbTable(sDbTable As String) As String
        On Error Resume Next
        Dim sFK As String
        
        ' The first three characters are dropped without checking which prefix they are.
        sFK = Mid(sDbTable, 4)  'Organizations
        sFK = MWords.Singular(sFK) 'Organization
        sFK = sFK & "ID"
        GuessForeignKeyByDbTable = sFK
    End Function
    
    '**************************************************************************
    'Procedure:     GetSimpleSql
    'Description:   Return a very simple sql string
    'Parameters:    sSelect - The content to be selected
    '               sFrom - The table that the content is coming from
    '               sWhere - The where condition
    'Example:
    '       s = GetSimpleSql("SUM(*)", "tblActivities", "")
    'Date:          06.02.2007
    '**************************************************************************
    Public Function GetSimpleSql(sSelect As String, _
                                 sFrom As String, _
                                 Optional sWhere As String = "") As String
        On Error Resume Next
        
        ' sWhere is appended after the keyword as given, with no check for a leading WHERE; an
        ' empty sWhere adds no clause.
        GetSimpleSql = _
            "SELECT " & sSelect & _
            " FROM " & sFrom & _
            IIf(sWhere > "", " WHERE " & sWhere, "")
    End Function
    
    '**************************************************************************
    'Procedure:     RemoveCalc
    'Description:   Remove "Calc" at the end of the field name.
    '**************************************************************************
    Public Function RemoveCalc(sField As String) As String
        ' e.g. "TotalCalc" gives "Total".
        RemoveCalc = MStrings.RemoveEndSubstr(sField, "Calc", True, True)
    End Function

    'One-to-many relationship means that many related one-to-many rows exist for
    'every single row in this table.
    'Many-to-many relationship means that the relationship is established by storing
    'links in the other table. There can be links to multiple rows in this table per
    'each row in other table.
    
    '*****************************************************************************************
    'Procedure:     IsOneToManyRelationship
    'Description:   Return true if the relationship is one-to-many, else false.
    '*****************************************************************************************
    Public Function IsOneToManyRelationship(sRelationType As String) As Boolean
        Dim s As String
        
        ' Trimming and lower-casing let "One-To-Many " match; a blank relation type also counts as
        ' one-to-many, making it the default.
        s = LCase(Trim(sRelationType))
        IsOneToManyRelationship = _
            MStrings.EqualsAny(s, _
                               "onetomany", _
                               "one-to-many", _
                               "one to many", _
                               "один-ко-многим", _
                               "")
    End Function

    '*****************************************************************************************
    'Procedure:     IsManyToManyRelationship
    'Description:   Return true if the relationship is many-to-many, else false.
    '*****************************************************************************************
    Public Function IsManyToManyRelationship(sRelationType As String) As Boolean
        Dim s As String
        
        ' Unlike the one-to-many check, a blank type is not listed here and gives False.
        s = LCase(Trim(sRelationType))
        IsManyToManyRelationship = _
            MStrings.EqualsAny(s, _
                               "manytomany", _
                               "many-to-many", _
                               "many to many", _
                               "многие-ко-многим")
    End Function

    '*****************************************************
    'Name:          TranslateRelationshipInEng
    'Desc:          translate relationship to English
    '*****************************************************
    Public Function TranslateRelationshipInEng(sRelationType As String) As String
        Dim s As String

        s = sRelationType
        ' Each listed spelling is replaced by the English name; unlike the two checks above, the
        ' text is not trimmed or lower-cased first.
        s = MStrings.ReplaceAll(s, "OneToMany", False, _
                                "onetomany", _
                                "one-to-many", _
                                "one to many", _
                                "один-ко-многим")
        s = MStrings.ReplaceAll(s, "ManyToMany", False, _
                                "manytomany", _
                                "many-to-many", _
                                "many to many", _
                                "многие-ко-многим")
        TranslateRelationshipInEng = s
    End Function

    '**************************************************************************
    'Procedure:     AntiSqlInjection
    'Description:   Prevents SQL code inclusion attacks by cutting the value
    '                at the first quote or double quote.
    '**************************************************************************
    Public Function AntiSqlInjection(sValue As String) As String
        ' The value is cut at whichever quote comes first, e.g. "O'Brien" gives "O"; a value
        ' without quotes is returned whole.
        AntiSqlInjection = MStrings.BeforeNearestSubstr(sValue, True, _
                                 """", "'")
    End Function

    '*****************************************************************************************
    'Procedure:     IsFormula
    'Description:   Return true if sExp is a formula, an expression or an SQL command
    '*****************************************************************************************
    Public Function IsFormula(sExp As String) As Boolean
        On Error Resume Next
        
        ' Blank input returns the default False.
        If Trim(sExp) = "" Then
            Exit Function
        End If
        
        ' The checks run in order and the first true one decides: a FORMULA or SQL prefix, then an
        ' expression, then an SQL command.
        Select Case True
            Case MStrings.StartsWithAny(sExp, _
                                   "FORMULA:", _
                                   "ФОРМУЛА:", _
                                   "SQL:")
                IsFormula = True
            Case IsExpression(sExp, False, "", "", "")
                IsFormula = True
            Case IsSqlCommand(sExp, True, "")
                IsFormula = True
        End Select
    End Function
    
    '*****************************************************************************************
    'Procedure:     IsMsSqlDate
    'Description:   examine if the "21------" or "19-----" or .... is the date in MsSql
    'Date:          22.08.2009
    '*****************************************************************************************
    Public Function IsMsSqlDate(sValue As String) As Boolean
        On Error Resume Next
        
        Dim sY As String, sM As String, sD As String
    
        ' Exactly eight characters, the first being 1 or 2 and the rest digits, read as yyyymmdd.
        If sValue Like "[21]#######" Then
            sY = Left(sValue, 4)
            sM = Mid(sValue, 5, 2)
            sD = Mid(sValue, 7, 2)
            ' e.g. "20090822" gives year 2009, month 08, day 22 and returns True; "21000101" fails
            ' the year limit. The day range is 1 to 31 for every month.
            If Val(sY) < 2100 Then
                If Val(sM) >= 1 And Val(sM) <= 12 Then
                    If Val(sD) >= 1 And Val(sD) <= 31 Then
                        IsMsSqlDate = True
                    End If
                End If
            End If
        End If
            
    End Function

    ''' <summary>
    ''' CStr follows the current locale; a numeric value written with a decimal comma gets points in
    ''' place of its commas, e.g. "1,5" becomes "1.5". Non-numeric text is returned as CStr made it.
    ''' </summary>
    Public Function ConvertFractionalNumberForSql(vNumber As Object) As String
        On Error Resume Next
        
        ConvertFractionalNumberForSql = CStr(vNumber)
        If IsNumeric(ConvertFractionalNumberForSql) Then
            If ConvertFractionalNumberForSql Like "*#,#*" Then
                ConvertFractionalNumberForSql = Replace(ConvertFractionalNumberForSql, ",", ".")
            End If
        End If
    End Function

    '*****************************************************************************************
    'Procedure:     IsAggregateFunction
    'Description:   Return true if sExpression is an aggregate function such as 'SUM'.
    '*****************************************************************************************
    Public Function IsAggregateFunction(sExpression As String, _
                Optional ByRef sFunction_out As String = "", _
                Optional ByRef bNumeric_out As Boolean = False) As Boolean
        On Error Resume Next
                
        Dim i As Integer
        Dim s As String
        Dim v() As String
        Dim sItem As String
        
        sFunction_out = ""
        bNumeric_out = False
        ' The whole upper-cased expression must equal a name exactly, so "SUM" matches but
        ' "SUM(x)" does not.
        s = UCase(sExpression)
        v = Split("SUM|AVG|COUNT|MIN|MAX|FIRST|LAST", _
            Delimiter:="|")

        For i = 0 To UBound(v)
            sItem = v(i)
            If s = sItem Then
                IsAggregateFunction = True
                sFunction_out = sItem
                ' FIRST and LAST are reported as aggregates that are not numeric; the other five
                ' names set bNumeric_out.
                If MStrings.EqualsAny(sItem, "FIRST", "LAST") Then
                    Debug.Assert(True)
                Else
                    bNumeric_out = True
                End If
                Exit For
            End If
        Next i

    End Function


End Module
