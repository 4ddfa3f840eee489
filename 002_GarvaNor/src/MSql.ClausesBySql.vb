' Pulls pieces out of SQL text by searching strings rather than parsing it: the first or target
' table, the WHERE and ORDER BY clauses, the fields a WHERE tests, a calculated field's
' expression, a table's alias, and every table-like name. Subqueries and parenthesised content are
' removed or masked first, so keywords inside them are not matched: RemoveSubqueriesInParentheses
' runs RemoveDoubleParenthesesInSql before it cuts, and GetWhereClauseBySql searches a copy masked
' by ReplaceContentInParenthesesWithSpaces. The functions shown keep no state between calls. Most
' start with On Error Resume Next, so a failing step leaves the value built so far as the result.
Partial Public Module MSql
    Public Function RemoveSubqueriesInParentheses(sSql As String, Optional ByRef bSubqueriesFound_out As Boolean = False) As String
        ' With errors resumed, a failing helper call leaves sSqlOut as it was, and that text is
        ' still trimmed and returned.
        On Error Resume Next

        Dim i As Integer
        bSubqueriesFound_out = False

        Dim sSqlOut As String = sSql
        ' Normalised so the "(select " search below also finds subqueries written with a space
        ' after the parenthesis.
        sSqlOut = Replace(sSqlOut, "( select ", "(select ")
        ' Collapsing the double space lets RemoveDoubleParenthesesInSql match its ")) AS " marker.
        sSqlOut = Replace(sSqlOut, ")  AS ", ") AS ")
        sSqlOut = RemoveDoubleParenthesesInSql(sSqlOut)
        ' The cap of 1000 passes bounds the loop. Each pass removes the leftmost "(select ...)"
        ' span, and any subqueries nested inside it go with it.
        For i = 0 To 999
            Dim lStartPos = InStr(1, sSqlOut, "(select ", vbTextCompare)
            If lStartPos > 0 Then
                ' A zero means no matching close parenthesis, so the rest of the text is left
                ' unchanged.
                Dim lEndPos As Integer = GetClosingParenthesisIn(sSqlOut, lStartPos)
                If lEndPos > 0 Then
                    Dim sSubquery As String = Mid(sSqlOut, lStartPos, lEndPos - lStartPos + 1)
                    Dim sLeft As String = Left(sSqlOut, lStartPos - 1)
                    Dim sRight As String = Trim(Mid(sSqlOut, lEndPos + 1))
                    Dim sStartSubstrs = "AS "
                    Dim bCaseSensitive = False
                    Dim bOneWholeWordRequired = False
                    ' Example: "SELECT a FROM (select b FROM t) AS x WHERE c" gives sLeft "SELECT
                    ' a FROM " and sRight "AS x WHERE c". With its leading "AS " removed, the
                    ' result is "SELECT a FROM x WHERE c", so the alias takes the subquery's
                    ' place.
                    sSqlOut = sLeft & RemoveStartSubstr(sRight, sStartSubstrs, bCaseSensitive, bOneWholeWordRequired)
                    bSubqueriesFound_out = True
                Else
                    Exit For
                End If
            Else
                Exit For
            End If
        Next

        RemoveSubqueriesInParentheses = Trim(sSqlOut)
        ' Fires only when all 1000 passes ran without finding an end.
        Debug.Assert(i < 999)
    End Function

    Public Function RemoveDoubleParenthesesInSql(sSql As String) As String
        On Error Resume Next

        Dim bAddParentheses As Boolean
        Dim sLeft As String, lSelectStartPos As Integer, lTablesStartPos As Integer, sSelect As String, sFrom As String, i As Integer

        Dim sSqlOut As String = sSql
        For i = 0 To 999
            bAddParentheses = False
            ' lSelectStartPos carries over between passes, so each search resumes just after the
            ' last "((" found. A rewritten "((" becomes "(" plus text and is not matched again.
            lSelectStartPos = InStr(lSelectStartPos + 1, sSqlOut, "((")
            If lSelectStartPos > 0 Then
                ' The search starts at the "((", so the nearest following ")) AS " is taken as its
                ' partner.
                lTablesStartPos = InStr(lSelectStartPos, sSqlOut, ")) AS ", vbTextCompare)
                If lTablesStartPos > 0 Then
                    ' The +2 skips the "((" and the -2 drops it from the length, so sSelect is
                    ' only the text between "((" and ")) AS ".
                    sSelect = Mid(sSqlOut, lSelectStartPos + 2, lTablesStartPos - lSelectStartPos - 2)
                    If sSelect Like "*(*" Or sSelect Like "*)*" Then 'if not a subquery with parentheses like 'WHERE A IN (1,2,3)'
                        If SubstringCount(sSelect, "(", False) = 2 And SubstringCount(sSelect, ")", False) = 2 Then 'if all parentheses contains only between values of numbers or text constants - not one side (* or )*
                            bAddParentheses = True
                        End If
                    Else
                        bAddParentheses = True
                    End If
                    If bAddParentheses Then
                        sLeft = Left(sSqlOut, lSelectStartPos - 1)
                        sFrom = Mid(sSqlOut, lTablesStartPos + 6)
                        sSqlOut = sLeft & "(" & sSelect & ") AS " & sFrom
                    End If
                End If
            Else
                Exit For
            End If
        Next
        RemoveDoubleParenthesesInSql = sSqlOut
    End Function

    Public Function GetCalcFieldExp(sSql As String, sCalcField As String) As String
        ' Either input empty returns "" at once.
        If sSql = "" Or sCalcField = "" Then GetCalcFieldExp = "" : Exit Function
        GetCalcFieldExp = RemoveAllBrackets(sSql)
        ' Keeps the text before the alias, ended by a comma or a space. Example: "SELECT a, b+c AS
        ' Total, d FROM t" with "Total" gives "SELECT a, b+c", and the text after its last comma
        ' is "b+c".
        GetCalcFieldExp = BeforeAnySubstr(GetCalcFieldExp, False, " AS " & sCalcField & ",", " AS " & sCalcField & " ")
        If GetCalcFieldExp > "" Then
            GetCalcFieldExp = Trim(AfterSubstrRev(GetCalcFieldExp, ",", False))
            ' For a field placed first, such as "SELECT b+c AS Total", there is no comma before
            ' it, so the leading SELECT is stripped instead.
            GetCalcFieldExp = Trim(RemoveStartSubstr(GetCalcFieldExp, "SELECT ", False))
        End If
    End Function

    Public Function GetStartOperator(sExpression As String) As String
        On Error Resume Next

        GetStartOperator = Trim(sExpression)
        ' A leading comparison sign keeps everything up to the first letter, space or "(".
        ' Example: ">= 5" gives ">=" and "<>'x'" gives "<>'x'".
        If GetStartOperator Like "[<>=]*" Then
            GetStartOperator = Trim(BeforePattern(GetStartOperator, "[A-z (]"))
        ElseIf GetStartOperator Like "[A-z]*" Then
            GetStartOperator = Trim(BeforeSubstr(GetStartOperator, " ", True))
            If UCase(GetStartOperator) <> "LIKE" Then GetStartOperator = ""
        End If
    End Function

    Public Function GetEndingExp(sString As String, Optional bOnlyInParenthesis As Boolean = True) As String
        On Error Resume Next

        Dim lLen As Integer, lStartPos As Integer, sFunctionName As String, lCommPos As Integer, _
            sBefore As String
        Dim bIsSubquery As Boolean
        GetEndingExp = Trim(sString)
        ' Text ending in ")" returns the whole parenthesised group that closes it, found by
        ' scanning back from the last character.
        If GetEndingExp Like "*)" Then
            lLen = Len(GetEndingExp)
            lStartPos = GetOpenParenthesisIn(GetEndingExp, lLen)
            If lStartPos > 0 Then
                sBefore = Left(GetEndingExp, lStartPos - 1)
                GetEndingExp = Mid(GetEndingExp, lStartPos)
                bIsSubquery = StartsWith(GetEndingExp, "(select ")
                If bIsSubquery Then
                    Debug.Assert(True)
                ElseIf sBefore Like "*[A-z0-9]" Then
                    sFunctionName = GetEndingWord(sBefore)
                    If sFunctionName > "" Then
                        GetEndingExp = sFunctionName & GetEndingExp
                    End If
                End If
            End If
        Else
            ' Masks text in parentheses and quotes so their commas are not taken as separators.
            ' The comma position found in the masked copy is then used on Trim(sString), which
            ' only lines up if masking keeps the length.
            GetEndingExp = ReplaceContentInParenthesesWithChars(GetEndingExp)
            GetEndingExp = ReplaceContentInQuotesWithChars(GetEndingExp)
            lCommPos = InStrRev(GetEndingExp, ",")
            If lCommPos > 0 Then
                GetEndingExp = Trim(Mid(Trim(sString), lCommPos + 1)) 'send original string with in-parentheses content
            Else
                ' With no comma the whole input is the expression, minus any leading SELECT and
                ' TOP 1.
                GetEndingExp = RemoveAllStartSubstrs(sString, False, "SELECT ", "TOP 1")
            End If
        End If

        ' The result must hold more than parentheses and spaces.
        Debug.Assert(Trim(RemoveAllParentheses(GetEndingExp)) > "")
    End Function

    Public Function RemoveUnusedTablesOutOfFrom(sSelect As String, sFrom As String, sWhere As String) As String
        On Error Resume Next

        Dim lJoinPos As Integer, sTable As String, i As Integer
        Dim sPreviousTable As String = ""

        RemoveUnusedTablesOutOfFrom = sFrom
        ' Spacing and brackets are normalised first, so table names compare as bare words against
        ' sSelect and sWhere.
        RemoveUnusedTablesOutOfFrom = Replace(RemoveUnusedTablesOutOfFrom, " = ", "=")
        RemoveUnusedTablesOutOfFrom = Replace(RemoveUnusedTablesOutOfFrom, "  ", " ")

        RemoveUnusedTablesOutOfFrom = RemoveSubstrs(RemoveUnusedTablesOutOfFrom, True, "[", "]")

        ' Joins are examined from the last one backwards, for at most 34 passes. Pruning stops at
        ' the first joined table that sSelect or sWhere uses, so unused tables before it stay.
        For i = 0 To 33
            lJoinPos = InStrRev(RemoveUnusedTablesOutOfFrom, " JOIN ", , vbTextCompare)
            If lJoinPos > 0 Then
                sTable = Trim(Mid(RemoveUnusedTablesOutOfFrom, lJoinPos + 6))
                ' The table name runs until the first character that is not a Latin or Cyrillic
                ' letter or a digit.
                sTable = Trim(BeforePattern(sTable, "[!A-zА-я0-9]"))
                ' A join whose table equals the one just removed is left in place.
                If sTable <> sPreviousTable Then
                    If Not ContainsWholeWord(sSelect, sTable, True) And _
                        Not ContainsWholeWord(sWhere, sTable, True) Then
                        RemoveUnusedTablesOutOfFrom = Trim(Left(RemoveUnusedTablesOutOfFrom, lJoinPos))
                        ' Example: "t1 LEFT JOIN t2 ON t1.id=t2.id" with sSelect "t1.a" and no
                        ' WHERE cuts to "t1 LEFT", then drops the dangling "LEFT", giving "t1".
                        RemoveUnusedTablesOutOfFrom = Trim(RemoveEndSubstrs(RemoveUnusedTablesOutOfFrom, False, "LEFT", "RIGHT", "FULL"))
                        If SubstringCount(RemoveUnusedTablesOutOfFrom, "(", True) <> SubstringCount(RemoveUnusedTablesOutOfFrom, ")", True) Then 'if we cut of a subquery
                            Debug.Assert(Not RemoveUnusedTablesOutOfFrom Like "* *") 'no space between double parentheshes
                            RemoveUnusedTablesOutOfFrom = RemoveSubstrs(RemoveUnusedTablesOutOfFrom, True, "(", ")")
                        End If
                        ' Equal counts of "((" and "))" mean nesting pairs up evenly, so each is
                        ' collapsed to a single parenthesis.
                        If SubstringCount(RemoveUnusedTablesOutOfFrom, "((", True) = SubstringCount(RemoveUnusedTablesOutOfFrom, "))", True) Then
                            RemoveUnusedTablesOutOfFrom = Replace(RemoveUnusedTablesOutOfFrom, "((", "(")
                            RemoveUnusedTablesOutOfFrom = Replace(RemoveUnusedTablesOutOfFrom, "))", ")")
                        End If
                        sPreviousTable = sTable
                    Else
                        Exit For
                    End If
                End If
            Else
                Exit For
            End If
        Next

        ' A result wrapped in exactly one pair of parentheses, such as "(t1)", is unwrapped.
        If Left(RemoveUnusedTablesOutOfFrom, 1) = "(" And Right(RemoveUnusedTablesOutOfFrom, 1) = ")" Then
            If SubstringCount(RemoveUnusedTablesOutOfFrom, "(", False) = 1 And SubstringCount(RemoveUnusedTablesOutOfFrom, ")", False) = 1 Then
                RemoveUnusedTablesOutOfFrom = RemoveParentheses(RemoveUnusedTablesOutOfFrom)
            End If
        End If
    End Function

    Public Function GetFromClauseBySql(sSql As String, Optional bCutOffWhere As Boolean = True) As String
        If sSql = "" Then GetFromClauseBySql = "" : Exit Function

        GetFromClauseBySql = ""
        ' Line breaks become spaces and a trailing ";" is removed, so the searches below see one
        ' line.
        GetFromClauseBySql = Trim(ReplaceCRs(sSql, " "))
        GetFromClauseBySql = RemoveEndSubstrs(GetFromClauseBySql, True, ";")

        ' UPDATE statements yield the word after UPDATE. Example: "UPDATE tblA SET x=1" gives
        ' "tblA".
        If UCase(Left(sSql, 7)) = "UPDATE " Then
            GetFromClauseBySql = Trim(Mid(GetFromClauseBySql, 8))
            GetFromClauseBySql = Trim(BeforeSubstr(GetFromClauseBySql, " ", False))
        ElseIf UCase(Left(sSql, 14)) = "SELECT * FROM " Then
            GetFromClauseBySql = Trim(Mid(GetFromClauseBySql, 15))
            GetFromClauseBySql = BeforeSubstr(GetFromClauseBySql, " ", False)
            GetFromClauseBySql = AfterAndBeforeSubstr(GetFromClauseBySql, "[", "]", True, False, False, True, 1)
        ElseIf GetFromClauseBySql Like "* FROM (* JOIN *" Then
            GetFromClauseBySql = AfterAndBeforeSubstr(GetFromClauseBySql, " FROM (", " ", True, False, False, True, 1)
            GetFromClauseBySql = RemoveAllStartSubstrs(GetFromClauseBySql, True, "(")
        ElseIf LikesAny(GetFromClauseBySql, True, "* FROM [tq][bd][lf]*") Then
            GetFromClauseBySql = AfterPattern(GetFromClauseBySql, " FROM [tq][bd][lf]")
            GetFromClauseBySql = Trim(GetFromClauseBySql)
            GetFromClauseBySql = Trim(RemoveStartSubstr(GetFromClauseBySql, "FROM", False))
            GetFromClauseBySql = BeforeSubstr(GetFromClauseBySql, " ", False)
        ElseIf LikesAny(GetFromClauseBySql, False, "* FROM [[][tq][bd][lf]*") Then
            GetFromClauseBySql = AfterPattern(GetFromClauseBySql, " FROM [[][tq][bd][lf]")
            GetFromClauseBySql = Trim(GetFromClauseBySql)
            GetFromClauseBySql = Trim(RemoveStartSubstr(GetFromClauseBySql, "FROM", False))
            GetFromClauseBySql = AfterAndBeforeSubstr(GetFromClauseBySql, "[", "]", True, False, False, True, 1)
        Else
            If SubstringCount(GetFromClauseBySql, " from ", False) > 1 Then Debug.Assert(True)
            ' Otherwise, parenthesised content is removed first so that a FROM inside a subquery
            ' is not picked, and the text after the remaining FROM is used.
            GetFromClauseBySql = RemoveContentInParentheses(GetFromClauseBySql, False)
            Debug.Assert(SubstringCount(GetFromClauseBySql, "FROM ", False) <= 1 Or Contains(GetFromClauseBySql, "UNION "))
            GetFromClauseBySql = Trim(AfterSubstr(GetFromClauseBySql, "FROM ", False))
        End If
        ' A bracketed name ends at "]". A bare name ends at the nearest space, CR, LF, ";" or ",".
        If StartsWith(GetFromClauseBySql, "[") Then
            GetFromClauseBySql = Mid(BeforeSubstr(GetFromClauseBySql, "]", False), 2)
        Else
            GetFromClauseBySql = BeforeNearestSubstr(GetFromClauseBySql, True, " ", vbCr, vbLf, ";", ",")
        End If
        GetFromClauseBySql = MyTrim(RemoveBrackets(RemoveParentheses(GetFromClauseBySql)))

        Debug.Assert(bCutOffWhere) 'else need to cut of where clause
    End Function

    Public Function GetDbTableFromSql(sSql As String) As String
        On Error Resume Next

        If sSql = "" Then GetDbTableFromSql = "" : Exit Function

        GetDbTableFromSql = ""
        Dim sSqlOut As String = sSql
        ' PrepareSql normalises the text before the statement keyword is checked.
        sSqlOut = PrepareSql(sSqlOut, False)
        ' Example: "INSERT INTO tblX (a,b) VALUES ..." gives "tblX (a,b) ..." after skipping 12
        ' characters, and the starting field of that is the table.
        If StartsWith(sSqlOut, "INSERT INTO ") Then
            GetDbTableFromSql = Trim(Mid(sSqlOut, 13))
            GetDbTableFromSql = GetStartingFieldInExp(GetDbTableFromSql)
        ElseIf StartsWith(sSqlOut, "UPDATE ") Then
            GetDbTableFromSql = Trim(Mid(sSqlOut, 8))
            GetDbTableFromSql = GetStartingFieldInExp(GetDbTableFromSql)
        ElseIf StartsWithAny(sSqlOut, "CREATE ", "ALTER ") Then
            ' Starting at position 7 works for both keywords: for "CREATE " it lands on the space,
            ' for "ALTER " just after it, and Trim evens this out. Example: "CREATE TABLE [tblX]
            ' (id INT)" ends as "tblX".
            GetDbTableFromSql = Trim(Mid(sSqlOut, 7))
            GetDbTableFromSql = Trim(RemoveStartSubstrs(GetDbTableFromSql, False, "TABLE", "VIEW"))
            GetDbTableFromSql = BeforeNearestSubstr(GetDbTableFromSql, True, " ", "]")
            GetDbTableFromSql = RemoveStartSubstr(GetDbTableFromSql, "[", True)
        ElseIf StartsWithAny(sSqlOut, "SELECT ") Then
            If LikesAny(RemoveAllBrackets(sSqlOut), False, "*FROM [tq][bd][lf]*") Then
                GetDbTableFromSql = Trim(RemoveAllBrackets(sSqlOut))
                GetDbTableFromSql = AfterSubstr(GetDbTableFromSql, "FROM ", False)
                GetDbTableFromSql = BeforeSubstr(GetDbTableFromSql, " ", False)
            End If
        Else
            ' Any other statement, such as DELETE, uses the same check, also dropping trailing ")"
            ' characters.
            If Likes(RemoveAllBrackets(sSqlOut), "*FROM [tq][bd][lf]*", False) Then
                GetDbTableFromSql = RemoveAllBrackets(sSqlOut)
                GetDbTableFromSql = AfterSubstr(GetDbTableFromSql, "FROM ", False)
                GetDbTableFromSql = BeforeSubstr(GetDbTableFromSql, " ", False)
                GetDbTableFromSql = RemoveAllEndSubstr(GetDbTableFromSql, ")")
            End If
        End If

        Debug.Assert(Not GetDbTableFromSql Like "*)")
        ' Trailing ")" characters are removed from every branch's result.
        GetDbTableFromSql = RemoveAllEndSubstr(GetDbTableFromSql, ")")
    End Function

    Public Function GetWhereClauseBySql(sSql As String) As String
        On Error Resume Next

        GetWhereClauseBySql = RemoveEndSubstrs(sSql, True, ";")
        ' The last " WHERE " outside parentheses is used, so a WHERE inside a subquery is skipped, e.g.
        ' "SELECT a FROM t WHERE x=1 ORDER BY a;" gives "x=1".
        Dim lWherePos As Integer = InStrRev(ReplaceContentInParenthesesWithSpaces(GetWhereClauseBySql, False), " WHERE ", , vbTextCompare)
        If lWherePos > 0 Then
            ' The +7 skips the seven characters of " WHERE ". The masked copy has the same length
            ' as the original, so the position holds in both.
            GetWhereClauseBySql = Trim(Mid(GetWhereClauseBySql, lWherePos + 7))
        Else
            ' Reached when " WHERE " appears only inside parentheses. The last occurrence anywhere
            ' is then used.
            GetWhereClauseBySql = Trim(AfterSubstrRev(GetWhereClauseBySql, " WHERE ", False))
        End If
        GetWhereClauseBySql = BeforeNearestSubstr(GetWhereClauseBySql, False, _
            " ORDER BY ", " GROUP BY ", " HAVING ")
    End Function

    Public Function GetWhereFields(sWhere As String, Optional sDelim As String = ";") As String
        On Error Resume Next

        Dim i As Integer, sWhereParts() As String, sWherePart As String
        Dim sFldName As String, sAlias As String

        GetWhereFields = ""
        sWhere = Trim(RemoveStartSubstrs(sWhere, False, "WHERE"))
        ' The condition is split at AND and OR. Each part is trimmed and loses any leading AND or
        ' OR, and the field is the text before its operator.
        sWhereParts = SplitExpressionByAndOr(sWhere)
        For i = 0 To UBound(sWhereParts)
            sWherePart = ""
            sFldName = ""
            sAlias = ""
            sWherePart = MyTrim(sWhereParts(i))
            sWherePart = Trim(RemoveStartSubstrs(sWherePart, False, "AND ", "OR "))
            sFldName = Trim(BeforeOperator(sWherePart))
            If IsFieldOrTableName(sFldName) Then
                sAlias = sFldName
                ' Only the text after the first "." is kept, so "t.a" counts as "a".
                If Contains(sAlias, ".") Then
                    sAlias = AfterSubstr(sAlias, ".", False)
                End If
                ' Duplicates are skipped by a whole-word check on the list so far. Example: "WHERE
                ' t.a=1 AND b>2 AND t.a<5" gives "a;b".
                If Not ContainsWholeWord(GetWhereFields, sAlias, False) Then
                    GetWhereFields = IIf(GetWhereFields > "", GetWhereFields & sDelim, "") & sAlias
                End If
            End If
        Next
    End Function

    Public Function GetOrderByClauseBySql(sSql As String) As String
        On Error Resume Next

        Dim sSelect As String = "", sFromClause As String = "", sWhere As String = "", sOrderBy As String = ""
        Dim sTails As String = "", sTableName As String = "", sAlias As String = ""
        Dim lParenthPos As Integer

        ' Delegates all parsing to ParseSql and returns only its ORDER BY output, discarding the
        ' other parts.
        ParseSql(sSql, sSelect, sFromClause, sWhere, sOrderBy, sTails, sTableName, sAlias, lParenthPos, True)
        GetOrderByClauseBySql = sOrderBy
    End Function

    Public Function ReplaceContentInParenthesesWithSpaces(sText As String, Optional bExceptOuterParenthesis As Boolean = True, Optional sSpaceOrOtherChar As String = " ") As String
        On Error Resume Next

        Dim lStartPos As Integer, lEndPos As Integer, i As Integer, sLeft As String, sMid As String, sRight As String
        Dim sSpaces As String, bOuterParenthFound As Boolean

        ReplaceContentInParenthesesWithSpaces = sText
        If IsInParenthesis(ReplaceContentInParenthesesWithSpaces) And bExceptOuterParenthesis Then
            ReplaceContentInParenthesesWithSpaces = RemoveParentheses(ReplaceContentInParenthesesWithSpaces)
            bOuterParenthFound = True
        End If

        For i = 0 To 9999
            ' Each group, parentheses included, is replaced by filler of the same length, so
            ' positions found in the result index the original. Example: "a (b,c) d" becomes "a"
            ' plus six spaces plus "d". An unmatched "(" is left, and the search moves past it.
            lStartPos = InStr(lStartPos + 1, ReplaceContentInParenthesesWithSpaces, "(")
            If lStartPos > 0 Then
                lEndPos = 0
                sLeft = ""
                sMid = ""
                sRight = ""
                sSpaces = ""
                lEndPos = GetClosingParenthesisIn(ReplaceContentInParenthesesWithSpaces, lStartPos)
                If lEndPos > 0 Then
                    sLeft = Left(ReplaceContentInParenthesesWithSpaces, lStartPos - 1)
                    sMid = Mid(ReplaceContentInParenthesesWithSpaces, lStartPos, lEndPos - lStartPos + 1)
                    sRight = Mid(ReplaceContentInParenthesesWithSpaces, lEndPos + 1)
                    If sSpaceOrOtherChar = " " Then
                        sSpaces = Space(Len(sMid))
                    Else
                        ' A one-character filler keeps the length equal to the masked group.
                        sSpaces = RepeatSubstr(sSpaceOrOtherChar, Len(sMid))
                    End If
                    ReplaceContentInParenthesesWithSpaces = sLeft & sSpaces & sRight
                End If
            Else
                Exit For
            End If
        Next

        If bOuterParenthFound Then
            ReplaceContentInParenthesesWithSpaces = "(" & ReplaceContentInParenthesesWithSpaces & ")"
        End If
    End Function

    Public Function GetTableOfAlias(sSql As String, sAlias As String) As String
        On Error Resume Next

        If sSql = "" Or sAlias = "" Then GetTableOfAlias = "" : Exit Function

        Dim sFromClause As String, lPos As Integer
        GetTableOfAlias = ""
        sFromClause = GetFromClause(sSql)
        If sFromClause > "" Then
            ' Looks for the alias as a separate word inside the FROM clause, then at its very end.
            lPos = InStr(sFromClause, " " & sAlias & " ")
            If lPos = 0 Then
                lPos = InStr(sFromClause, " " & sAlias)
                ' At the end, the position becomes that of the space before the alias. Example:
                ' "tblA a" has length 6, and 6 - 1 = 5.
                If Right(sFromClause, Len(sAlias) + 1) = " " & sAlias Then lPos = Len(sFromClause) - Len(sAlias)
            End If
            If lPos > 0 Then
                sFromClause = Trim(Left(sFromClause, lPos))
                sFromClause = RemoveAllBrackets(sFromClause)
                ' The word just before the alias is its table. Example: "tblCustomers c INNER JOIN
                ' tblOrders o ON ..." with "o" gives "tblOrders".
                GetTableOfAlias = GetEndingWord(sFromClause)
            End If
        End If
    End Function

    Public Function GetTablesLineFromSql(sSql As String, Optional sDelim As String = " ") As String 'can be used for making sort of tables
        On Error Resume Next

        Dim i As Integer, lStartPos As Integer, sTable As String
        GetTablesLineFromSql = ""
        For i = 1 To Len(sSql)
            lStartPos = GetPatternIn(sSql, "[!A-z0-9А-я][tq][bd][lf]*", True, lStartPos + 1)
            If lStartPos > 0 Then
                sTable = Mid(sSql, lStartPos + 1)
                sTable = GetStartingWord(sTable)
                ' Wrapping the list in delimiters lets a whole-name match skip duplicates.
                ' Example: "FROM tblA INNER JOIN tblB ON tblA.id=tblB.id" gives "tblA tblB".
                If Not (sDelim & GetTablesLineFromSql & sDelim) Like "*" & sDelim & sTable & sDelim & "*" Then 'if not already contained
                    GetTablesLineFromSql = IIf(GetTablesLineFromSql > "", GetTablesLineFromSql & sDelim, "") & sTable
                End If
            Else
                Exit For
            End If
        Next
    End Function

End Module
