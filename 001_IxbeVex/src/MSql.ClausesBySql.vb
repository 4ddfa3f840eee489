' Pulls pieces out of SQL text by string scanning, not by parsing: the FROM clause's first table,
' the table a statement targets, the WHERE clause and the field names it tests, an alias's table,
' and the trailing expression of a select list. Several functions first normalise or mask the text
' and then search it. RemoveSubqueriesInParentheses calls RemoveDoubleParenthesesInSql, and
' RemoveUnusedTablesOutOfFrom needs the SELECT and WHERE text, for instance from
' GetWhereClauseBySql. Table names are recognised by a prefix pattern whose first three letters
' come from t/q, b/d and l/f, for example "tbl" or "qdf". Most functions use On Error Resume Next,
' so a failing helper call is skipped and the partial result is returned.
Partial Public Module MSql

    ''' <summary>
    ''' Replaces each "(select ...)" block with whatever followed it, minus a leading "AS ". For
    ''' example "x, (select a from t) AS s" becomes "x, s". The ByRef flag tells the caller whether
    ''' any block was removed.
    ''' </summary>
    Public Function RemoveSubqueriesInParentheses(sSql As String, Optional ByRef bSubqueriesFound_out As Boolean = False) As String
        On Error Resume Next

        Dim lParenthesesOpen As Integer
        Dim lParenthesesClose As Integer
        Dim sSubqueryCandidate As String
        Dim lCount As Integer
        Dim lPos As Integer
        Dim sBefore As String
        Dim sAfter As String
        Dim sSubquery As String
        Dim sAlias As String
        Dim sRes As String

        bSubqueriesFound_out = False

        sRes = sSql
        ' These spacing fixes let the "(select " search and the ")) AS " search in
        ' RemoveDoubleParenthesesInSql match text that was written with extra spaces.
        sRes = Replace(sRes, "( select ", "(select ")
        sRes = Replace(sRes, ")  AS ", ") AS ")
        sRes = RemoveDoubleParenthesesInSql(sRes)

        ' The search always restarts at position 1 because each removal shortens the string. The
        ' cap of 1000 passes stops an endless loop when a closing position is never found.
        For lCount = 0 To 999
            lPos = InStr(1, sRes, "(select ", vbTextCompare)
            If lPos > 0 Then
                lParenthesesClose = GetClosingParenthesisIn(sRes, lPos, "(", ")")
                If lParenthesesClose > 0 Then
                    sSubqueryCandidate = Mid(sRes, lPos, lParenthesesClose - lPos + 1)
                    sBefore = Strings.Left(sRes, lPos - 1)
                    sAfter = Strings.Trim(Mid(sRes, lParenthesesClose + 1))
                    ' A subquery with no alias just disappears, and the text after it is kept.
                    sAlias = RemoveStartSubstr(sAfter, "AS ", False, False)
                    sRes = sBefore & sAlias
                    bSubqueriesFound_out = True
                    Continue For
                End If
            End If
            Exit For
        Next
        RemoveSubqueriesInParentheses = Trim(sRes)

        Debug.Assert(lCount < 999)

    End Function

    ''' <summary>
    ''' Collapses "((...)) AS " to "(...) AS ". For example "((x.a)) AS RA" becomes "(x.a) AS RA".
    ''' </summary>
    Public Function RemoveDoubleParenthesesInSql(sSql As String) As String
        On Error Resume Next

        Dim sRes As String
        Dim lCount As Integer
        Dim lPos As Integer
        Dim sContent As String
        Dim sBefore As String
        Dim sAfter As String
        Dim bRep As Boolean
        Dim lPos2 As Integer

        sRes = sSql

        For lCount = 0 To 999
            bRep = False
            ' lPos is not reset after a rewrite, so each pass looks for "((" only after the
            ' previous hit, and the loop ends once no further "((" exists.
            lPos = InStr(lPos + 1, sRes, "((", vbBinaryCompare)
            If lPos > 0 Then
                ' The closing pair is the first ")) AS " at or after the opening pair, not a
                ' matched closing parenthesis. That is why the content is checked before any
                ' rewrite is made.
                lPos2 = InStr(lPos, sRes, ")) AS ", vbTextCompare)
                If lPos2 > 0 Then
                    ' This skips the two opening characters and stops before the two closing ones.
                    ' The later Mid at lPos2 + 6 skips the six characters of ")) AS ".
                    sContent = Mid(sRes, lPos + 2, lPos2 - lPos - 2)
                    If sContent Like "*(*" Or sContent Like "*)*" Then
                        'if we have 2 opening & 2 closing parentheses inside, then we assume it is in proper dual parentheses and we may remove it
                        If SubstringCount(sContent, "(", False, Nothing) = 2 And SubstringCount(sContent, ")", False, Nothing) = 2 Then
                            bRep = True
                        End If
                    Else
                        'if there are not parentheses inside, then we MUST remove the dual parentheses - because it may be the case of "((xMacro.fldRAuka) AS RA ... "
                        bRep = True
                    End If
                    If bRep Then
                        sBefore = Strings.Left(sRes, lPos - 1)
                        sAfter = Mid(sRes, lPos2 + 6)
                        sRes = sBefore & "(" & sContent & ") AS " & sAfter
                    End If
                End If
            Else
                Exit For
            End If
        Next
        Return sRes
    End Function

    ''' <summary>
    ''' Returns the expression that a SELECT list gives the alias sCalcField. For example "SELECT a,
    ''' b+c AS Tot, d" with "Tot" gives "b+c".
    ''' </summary>
    Public Function GetCalcFieldExp(sSql As String, sCalcField As String) As String
        'From "Manager.mOptimiz.GetFieldExp()"
        'Similar of mFields.GetFieldExp()

        If sSql = "" Or sCalcField = "" Then Return ""

        Dim sRes As String

        ' Brackets are stripped first, so "[Tot]" and "Tot" match the same " AS " search.
        sRes = RemoveAllBrackets(sSql)
        ' The alias must be followed by a comma or a space. This stops "Tot" from matching inside
        ' "Total".
        sRes = BeforeAnySubstr(sRes, False, " AS " & sCalcField & ",", " AS " & sCalcField & " ")
        If sRes > "" Then
            'The following additional calculation is as the calculation of Fields conventions.
            sRes = Trim(AfterSubstrRev(sRes, ",", False, False, False, -1, 0))
            sRes = Trim(RemoveStartSubstr(sRes, "SELECT ", False, False))
        End If
        GetCalcFieldExp = sRes

    End Function

    ''' <summary>
    ''' Returns the comparison operator at the start of a condition fragment. For example "  &gt;=
    ''' 5" gives "&gt;=", "LIKE 'a*'" gives "LIKE", and "IS NULL" gives "".
    ''' </summary>
    Public Function GetStartOperator(sExpression As String) As String
        'From SaveExtractionEn.GetOperatorOfEndChar()
        'From Manager.Optimiz.GetOperatorOfEndChar()

        On Error Resume Next

        Dim sRes As String

        sRes = Trim(sExpression)
        If sRes Like "[<>=]*" Then
            ' Symbol operators end at the first letter, space or "(". So "<>(1)" gives "<>".
            sRes = Trim(BeforePattern(sRes, "[A-z (]", True, 0, 1, True, False)) ' "A" - "z", " ", "(" - open parenthesis
        ElseIf sRes Like "[A-z]*" Then
            '"LIKE ..." or "IS NULL" or NOT LIKE "..." or NOT IN "..."
            sRes = Trim(BeforeSubstr(sRes, " ", True, 1, True, True, False, 0))
            ' Of the word operators, only LIKE is returned; any other leading word yields an empty
            ' string.
            If UCase(sRes) <> "LIKE" Then sRes = ""
        End If
        GetStartOperator = sRes

    End Function

    ''' <summary>
    ''' Returns the last item of an expression or select list. It is either a trailing parenthesised
    ''' group together with the word before it, or the text after the last top-level comma.
    ''' </summary>
    <Extension()>
    Public Function GetEndingExp(sString As String, Optional bOnlyInParenthesis As Boolean = True) As String
        'from Manager.vbtools.GetEndingExp()

        On Error Resume Next

        Dim sRes As String
        Dim sPrevalExp As String
        Dim lLen As Integer
        Dim lOpenParentheses As Integer
        Dim lPos As Integer
        Dim lLastComma As Integer
        Dim sBefore As String

        sRes = Trim(sString)
        If sRes Like "*)" Then
            lLen = Len(sRes)
            ' Finds where the parenthesis that closes the text was opened. For "a, Nz(x,0)" that
            ' is the "(" after "Nz".
            lOpenParentheses = GetOpenParenthesisIn(sRes, lLen, "(", ")")
            If lOpenParentheses > 0 Then
                sBefore = Strings.Left(sRes, lOpenParentheses - 1)
                sRes = Mid(sRes, lOpenParentheses)
                ' A trailing subquery is returned as it stands, starting at its "(". No preceding
                ' word is added.
                If StartsWith(sRes, "(select ", False) Then
                    '20-AUG-2018:
                    Debug.Assert(True)
                ElseIf sBefore Like "*[A-z0-9]" Then
                    '20-AUG-2018:
                    sPrevalExp = GetEndingWord(sBefore, "", "", "")
                    ' A word directly before the "(" is a function name, so it is put back in
                    ' front. "Nz(x,0)" stays whole instead of becoming "(x,0)".
                    If sPrevalExp > "" Then sRes = sPrevalExp & sRes
                End If
            End If
        Else
            '20-AUG-2018: Bug - if last comma is inside parentheses or inside quotes, than may happend the expression to be bad (as in tbl_Orders form - rfqCounterpart."
            sRes = ReplaceContentInParenthesesWithChars(sRes, True, " ")
            sRes = ReplaceContentInQuotesWithChars(sRes, True, "'", " ", False)
            ' The comma position found in the masked copy is then used on the trimmed original. So
            ' "a, Mid(s,1,2) & 'x,y'" gives "Mid(s,1,2) & 'x,y'".
            lPos = InStrRev(sRes, ",")
            If lPos > 0 Then
                sRes = Trim(Mid(Trim(sString), lPos + 1))
            Else
                ' With no separating comma, the whole text is the expression once its leading
                ' "SELECT " or "TOP 1" is removed.
                sRes = RemoveAllStartSubstrs(sString, False, "SELECT ", "TOP 1")
            End If
        End If
        GetEndingExp = sRes

        Debug.Assert(Trim(RemoveAllParentheses(sRes)) > "")

    End Function

    ''' <summary>
    ''' Cuts trailing JOINs from a FROM clause while the joined table is named neither in sSelect
    ''' nor in sWhere. For example "A LEFT JOIN B ON A.id=B.id" with select "A.x" and an empty where
    ''' gives "A".
    ''' </summary>
    Public Function RemoveUnusedTablesOutOfFrom(sSelect As String, sFrom As String, sWhere As String) As String
        On Error Resume Next

        Dim lPos As Integer
        Dim lCount As Integer
        Dim sUsedt As String
        Dim sLastRemovedTable As String
        Dim sEndTable As String
        Dim sRes As String

        sLastRemovedTable = ""
        RemoveUnusedTablesOutOfFrom = sFrom
        sRes = sFrom

        ' Normalising "=" spacing, double spaces and brackets makes the JOIN search and the
        ' table-name cut work on one layout.
        sRes = Replace(sRes, " = ", "=")
        sRes = Replace(sRes, "  ", " ")
        sRes = RemoveSubstrs(sRes, True, "[", "]")

        ' Joins are taken from the end backwards, at most 34 times. The first joined table that is
        ' still referenced ends the loop, so joins before it are kept even if they are unused.
        For lCount = 0 To 33
            lPos = InStrRev(sRes, " JOIN ", , vbTextCompare)
            If lPos > 0 Then

                sEndTable = Trim(Mid(sRes, lPos + 6))
                ' The table name ends at the first character that is not a Latin or Cyrillic
                ' letter or a digit. So "B ON ..." gives "B".
                sEndTable = Trim(BeforePattern(sEndTable, "[!A-zА-я0-9]", True, 0, 1, True, False))
                ' The whole-word tests against sSelect and sWhere decide whether this join can go.
                ' A repeat of the table just removed skips the test on that pass.
                If sEndTable <> sLastRemovedTable Then
                    'it is normal that some joins remain, as in "DESTSIMUL & INVANTAR"

                    If Not ContainsWholeWord(sSelect, sEndTable, True, "[!A-zА-я0-9_]", 0, "", "") And Not ContainsWholeWord(sWhere, sEndTable, True, "[!A-zА-я0-9_]", 0, "", "") Then
                        ' Left up to lPos keeps everything before " JOIN ", and the trailing join
                        ' type is dropped next. "A LEFT JOIN B ..." becomes "A".
                        sRes = Trim(Left(sRes, lPos))
                        sRes = Trim(RemoveEndSubstrs(sRes, False, "LEFT", "RIGHT", "FULL"))
                        ' Cutting a join out of nested Access-style "(A JOIN B) JOIN C" text can
                        ' leave unmatched parentheses. Then all parentheses are removed.
                        If SubstringCount(sRes, "(", True, Nothing) <> SubstringCount(sRes, ")", True, Nothing) Then
                            Debug.Assert(Not sRes Like "* *")
                            sRes = RemoveSubstrs(sRes, True, "(", ")")
                        End If
                        ' When doubled parentheses still pair up, they are reduced to single ones.
                        If SubstringCount(sRes, "((", True, Nothing) = SubstringCount(sRes, "))", True, Nothing) Then
                            sRes = Replace(sRes, "((", "(")
                            sRes = Replace(sRes, "))", ")")
                        End If
                        sLastRemovedTable = sEndTable
                    Else
                        Exit For
                    End If
                End If
            Else
                Exit For
            End If
        Next

        ' A clause left as exactly one parenthesised group, such as "(A)", is unwrapped to "A".
        If Strings.Left(sRes, 1) = "(" And Strings.Right(sRes, 1) = ")" And SubstringCount(sRes, "(", False, Nothing) = 1 And SubstringCount(sRes, ")", False, Nothing) = 1 Then sRes = RemoveParentheses(sRes, "(", ")")
        RemoveUnusedTablesOutOfFrom = sRes

    End Function

    ''' <summary>
    ''' Returns the first table named after FROM, or the target of an UPDATE, with brackets,
    ''' parentheses and any alias removed. For example "SELECT a FROM Orders o WHERE x=1" gives
    ''' "Orders".
    ''' </summary>
    Public Function GetFromClauseBySql(sSql As String, Optional bCutOffWhere As Boolean = True) As String
        '23-AUG-2018: From Manager.vbtools.GetFromClause() and "GetFromClaus1()" with many changes

        If sSql = "" Then Return ""

        Dim sRes As String
        Dim lPos As Integer

        sRes = ""
        'Clears first SQL words:
        sRes = RemoveEndSubstrs(Trim(ReplaceCRs(sSql, " ", True)), True, ";")

        ' This tests the trimmed copy with line breaks replaced.
        If UCase(Left(sRes, 7)) = "UPDATE " Then    '"UPDATE ...
            sRes = Trim(BeforeSubstr(Trim(Mid(sRes, 8)), " ", False, 1, True, True, False, 0))

        ElseIf UCase(Left(sSql, 14)) = "SELECT * FROM " Then
            ' This case matches only when the raw input itself starts with "SELECT * FROM ". The
            ' name is the next word with its brackets removed.
            sRes = Trim(Mid(sRes, 15))
            sRes = BeforeSubstr(sRes, " ", False, 1, True, True, False, 0)
            sRes = AfterAndBeforeSubstr(sRes, "[", "]", True, False, False, True, 1, "")

        ElseIf sRes Like "* FROM (* JOIN *" Then
            ' In a parenthesised join list the first table follows " FROM (", and any further "("
            ' of deeper nesting is stripped.
            sRes = AfterAndBeforeSubstr(sRes, " FROM (", " ", True, False, False, True, 1, "")
            sRes = RemoveAllStartSubstrs(sRes, True, "(")

        ElseIf LikesAny(sRes, True, "* FROM [tq][bd][lf]*") Then ' "... FROM TblNajava n JOIN ..
            ' These two branches take a table whose name has the recognised prefix and that
            ' follows FROM directly, with or without brackets.
            sRes = AfterPattern(sRes, " FROM [tq][bd][lf]", True, 0, 1, False, True)
            sRes = Trim(RemoveStartSubstr(Trim(sRes), "FROM", False, False))
            sRes = BeforeSubstr(sRes, " ", False, 1, True, True, False, 0)
        ElseIf LikesAny(sRes, False, "* FROM [[][tq][bd][lf]*") Then ' "... FROM [TblNajava] n JOIN ..
            sRes = AfterPattern(sRes, " FROM [[][tq][bd][lf]", True, 0, 1, False, True)
            sRes = Trim(RemoveStartSubstr(Trim(sRes), "FROM", False, False))
            sRes = AfterAndBeforeSubstr(sRes, "[", "]", True, False, False, True, 1, "")
        Else
            If SubstringCount(sRes, " from ", False, Nothing) > 1 Then Debug.Assert(True)

            'LIKE: UPDATE xRAuka SET [A_Strategic_Supplier] = Yes, IsManual = 0 WHERE (((xRAuka.IDAukRow) In (29092,29085)));
            sRes = RemoveContentInParentheses(sRes, False)  'As in: "SELECT xSDocsByLots.lot_no AS LotId, 2 AS cls0 FROM xSDocsByLots WHERE (((xSDocsByLots.ID_DocD)=[Current Ord no]!id_sod));"
            Debug.Assert(SubstringCount(sRes, "FROM ", False, Nothing) <= 1 Or Contains(sRes, "UNION ", False, 0))
            ' Parenthesised content was removed first, so the FROM of a subquery or of a WHERE
            ' condition cannot be picked up ahead of the main one.
            sRes = Trim(AfterSubstr(sRes, "FROM ", False, 1, False, False, 1, 0))
        End If

        ' A bracketed name may contain spaces, so it is cut at "]" rather than at the first space.
        If StartsWith(sRes, "[", False) Then
            sRes = Mid(BeforeSubstr(sRes, "]", False, 1, True, True, False, 0), 2)
            'LIKE "[Address Sets].[ASetName]" ... OR
            'LIKE "[001C4]"...
        Else
            ' An unbracketed name ends at whichever comes first of a space, line break, ";" or
            ' ",".
            sRes = BeforeNearestSubstr(sRes, True, Chr(32), Chr(13), Chr(10), ";", ",")
        End If
        'LIKE "Bill)", "Ass_Sk], rsSort" [, rsSort],...
        'LIKE " Positions LEFT JOIN (Select spArtType, spArtGroup, spMarginProc, spSalPriceNeto As spBuyPrice"
        sRes = MyTrim(RemoveBrackets(RemoveParentheses(sRes, "(", ")"), "[", "]"), "")

        Debug.Assert(bCutOffWhere)

        GetFromClauseBySql = sRes

    End Function

    ''' <summary>
    ''' Returns the table a statement writes to or reads from. It covers INSERT INTO, UPDATE, CREATE
    ''' or ALTER TABLE/VIEW, and SELECT or other text naming a prefixed table after FROM. Any other
    ''' statement gives "".
    ''' </summary>
    Public Function GetDbTableFromSql(sSql As String) As String
        'It MUST NOT make any changes in the input source data.

        Dim sRes As String
        Dim sSqlCopy As String
        Dim lPos As Integer

        On Error Resume Next

        If sSql = "" Then Return ""

        sRes = ""
        sSqlCopy = sSql

        'if there are no brackets around the table name, they cause miss-reading of the table, because if there are spaces inside the table name, they stop the following "BeforeSubstr" extractions.
        sSqlCopy = PrepareSql(sSqlCopy, False)

        ' The work is done on sSqlCopy, so the caller's sSql is never reassigned.
        If StartsWith(sSqlCopy, "INSERT INTO ", False) Then
            sRes = Trim(Mid(sSqlCopy, 13))
            sRes = GetStartingFieldInExp(sRes, False)
        ElseIf StartsWith(sSqlCopy, "UPDATE ", False) Then
            sRes = Trim(Mid(sSqlCopy, 8))
            sRes = GetStartingFieldInExp(sRes, False)
        ElseIf StartsWithAny(sSqlCopy, "CREATE ", "ALTER ") Then
            ' Mid from 7 suits both keywords: after "CREATE " it starts at the trailing space,
            ' which Trim removes, and after "ALTER " it starts at the name.
            sRes = Trim(Mid(sSqlCopy, 7))
            sRes = Trim(RemoveStartSubstrs(sRes, False, "TABLE", "VIEW"))
            sRes = BeforeNearestSubstr(sRes, True, " ", "]")
            sRes = RemoveStartSubstr(sRes, "[", True, False)
        ElseIf StartsWithAny(sSqlCopy, "SELECT ") Then
            'note: here can be far more complicated "FROM" clause as the following:
            ', 1 FROM Tahalyka] AS [t compare 0] UNION SELECT IIF(tq1>VAL(tq2),tq1,CInt([tq2])+1) AS Broj FROM [Tahalyka] AS [t compare n];"
            If LikesAny(RemoveAllBrackets(sSqlCopy), False, "*FROM [tq][bd][lf]*") Then
                ' A SELECT is answered only when a prefixed table follows FROM. Other SELECTs
                ' return "".
                sRes = Trim(RemoveAllBrackets(sSqlCopy))
                sRes = AfterSubstr(sRes, "FROM ", False, 1, False, False, 1, 0)
                sRes = BeforeSubstr(sRes, " ", False, 1, True, True, False, 0)
            End If
        ElseIf Likes(RemoveAllBrackets(sSqlCopy), "*FROM [tq][bd][lf]*", False) Then
            sRes = RemoveAllBrackets(sSqlCopy)
            sRes = AfterSubstr(sRes, "FROM ", False, 1, False, False, 1, 0)
            sRes = BeforeSubstr(sRes, " ", False, 1, True, True, False, 0)
            sRes = RemoveAllEndSubstr(sRes, ")")
        End If

        Debug.Assert(Not sRes Like "*)")

        ' Closing parentheses are stripped from every result, for example "tblA)" taken from "FROM
        ' (tblA) ...".
        sRes = RemoveAllEndSubstr(sRes, ")")

        GetDbTableFromSql = sRes

    End Function

    ''' <summary>
    ''' Returns the WHERE condition without the keyword, a trailing ";" or later clauses. For
    ''' example "SELECT * FROM t WHERE a=1 ORDER BY b" gives "a=1".
    ''' </summary>
    Public Function GetWhereClauseBySql(sSql As String) As String
        '02-SEP-2018: From vbtools.GetWhereClause

        On Error Resume Next

        Dim sRes As String
        Dim lPos As Integer

        sRes = RemoveEndSubstrs(sSql, True, ";")

        ' The last " WHERE " outside parentheses is used, so with subqueries the outer condition
        ' is taken. It ends at ORDER BY, GROUP BY or HAVING.
        lPos = FindOuterSubstr(sRes, " WHERE ", True)
        If lPos > 0 Then
            ' Adding 7 skips the whole " WHERE ".
            sRes = Trim(Mid(sRes, lPos + 7))
        Else
            sRes = Trim(AfterSubstrRev(sRes, " WHERE ", False, False, False, -1, 0))
        End If
        ' If none of the three clauses follows, the rest of the text is kept.
        sRes = BeforeNearestSubstr(sRes, False, " ORDER BY ", " GROUP BY ", " HAVING ")

        GetWhereClauseBySql = sRes

    End Function

    ''' <summary>
    ''' Lists, once each, the field names tested in a WHERE condition, without table qualifiers,
    ''' joined by sDelim. For example "a.X=1 AND Y&gt;2" would give "X;Y".
    ''' </summary>
    Public Function GetWhereFields(sWhere As String, Optional sDelim As String = ";") As String

        'From: Manager.MOptimizSql.GetWhereFields()

        On Error Resume Next

        'sWhere is like the following whereExtensions:

        'LIKE: "TblSaveExtraction.flgNotConfirmed = -1) AND ((xRAuka.TblName) ="Articles") AND ((xRAuka.PrimaryKey)=1295)";
        'LIKE: "((PurchAgressAs5.AsTYPe)="Raw-Mat.") AND (AsYear=2009) AND ((PurchAgressAs5.Id_Aser)=1025)";

        Dim saExp() As String
        Dim lCount As Integer
        Dim sExp As String
        Dim sField As String
        Dim sOper As String

        Dim sRes As String

        sRes = ""
        sWhere = Trim(RemoveStartSubstrs(sWhere, False, "WHERE"))
        ' Each AND/OR part is handled on its own. Its field is the text before its comparison
        ' operator.
        saExp = SplitExpressionByAndOr(sWhere, "")

        For lCount = 0 To UBound(saExp)
            sExp = ""
            sField = ""
            sOper = ""
            sExp = MyTrim(saExp(lCount), "")
            sExp = Trim(RemoveStartSubstrs(sExp, False, "AND ", "OR "))
            sField = Trim(BeforeOperator(sExp, "", 0))
            ' Parts whose left side is not a plain field or table name, such as literals or
            ' expressions, add nothing.
            If IsFieldOrTableName(sField, "", "") Then
                sField = sField
                If Contains(sField, ".", False, 0) Then sField = AfterSubstr(sField, ".", False, 1, False, False, 1, 0)
                ' The whole-word check against the names gathered so far keeps repeats out, even
                ' when they come with different table qualifiers.
                If Not ContainsWholeWord(sRes, sField, False, "[!A-zА-я0-9_]", 0, "", "") Then
                    sRes = IIf(sRes > "", sRes & sDelim, "") & sField
                End If
            End If
        Next lCount

        GetWhereFields = sRes

    End Function

    ''' <summary>
    ''' Returns the ORDER BY part that ParseSql writes into sOrder. The other parsed parts are
    ''' discarded, and if ParseSql raises, the empty initial value is returned.
    ''' </summary>
    Public Function GetOrderByClauseBySql(sSql As String) As String
        On Error Resume Next

        Dim sSelect As String
        Dim sFrom As String
        Dim sOrder As String
        Dim sWhere As String

        sSelect = ""
        sFrom = ""
        sOrder = ""
        sWhere = ""
        ParseSql(sSql, sSelect, sFrom, sWhere, sOrder, "", "", "", 0, True)
        GetOrderByClauseBySql = sOrder
    End Function

    ''' <summary>
    ''' Overwrites every parenthesised span, brackets included, with spaces or a given fill. For
    ''' example "f(a,b), c" becomes "f     , c". The text keeps its length, so positions found in
    ''' the result still index the input.
    ''' </summary>
    Public Function ReplaceContentInParenthesesWithSpaces(ByVal sText As String, Optional ByVal bExceptOuterParenthesis As Boolean = True, Optional ByVal sSpaceOrOtherChar As String = " ") As String
        'From "extractBracket"

        On Error Resume Next

        Dim lPos1 As Integer
        Dim lPos2 As Integer
        Dim lRetPos As Integer
        Dim lCount As Integer
        Dim sLeft As String
        Dim sRight As String
        Dim sBefore As String
        Dim sContent As String
        Dim sAfter As String
        Dim sRes As String
        Dim sSpaces As String
        Dim bExtracted As Boolean

        sRes = sText

        ' When the whole text is one parenthesised group and the flag is set, the outer pair is
        ' set aside here and restored at the end. Only the inner spans are masked.
        If IsInParenthesis(sRes, "(", ")", False, False) And bExceptOuterParenthesis Then
            sRes = RemoveParentheses(sRes, "(", ")")
            bExtracted = True
        End If

        'The following loop replaces the content of each parentheses extent, including the parentheses themselves.
        '  So all parentheses are substituted with i.e; spaces excluding these of external brackets.
        For lCount = 0 To 9999
            ' The search resumes just after the last "(" found. Once a span is masked, its inner
            ' "(" characters are gone, so nested parentheses are covered by their outermost span.
            lPos1 = InStr(lPos1 + 1, sRes, "(")
            If lPos1 > 0 Then

                lPos2 = 0
                sBefore = ""
                sAfter = ""
                sContent = ""
                sSpaces = ""

                ' If no closing position is returned, the "(" is left as it is and the scan moves
                ' past it.
                lPos2 = GetClosingParenthesisIn(sRes, lPos1, "(", ")")
                If lPos2 > 0 Then

                    sBefore = Strings.Left(sRes, lPos1 - 1)
                    sContent = Mid(sRes, lPos1, lPos2 - lPos1 + 1)
                    sAfter = Mid(sRes, lPos2 + 1)
                    If sSpaceOrOtherChar = " " Then
                        sSpaces = Strings.Space(Len(sContent))
                    Else
                        sSpaces = RepeatSubstr(sSpaceOrOtherChar, Len(sContent))
                    End If
                    sRes = sBefore & sSpaces & sAfter

                End If

            Else
                Exit For
            End If
        Next
        If bExtracted Then sRes = "(" & sRes & ")"
        ReplaceContentInParenthesesWithSpaces = sRes

    End Function

    ''' <summary>
    ''' Returns the table name written just before sAlias in the FROM clause. For example "Orders o
    ''' JOIN Items i ON ..." with "i" gives "Items".
    ''' </summary>
    Public Function GetTableOfAlias(sSql As String, sAlias As String) As String
        'From Manager.MOptimiz.FF0()

        On Error Resume Next

        Dim sRes As String
        Dim iPos As Integer
        Dim sSqlFrom As String
        Dim sLastTable As String

        If sSql = "" Or sAlias = "" Then Return ""

        sRes = ""
        sSqlFrom = GetFromClause(sSql, "")

        If sSqlFrom > "" Then
            iPos = InStr(sSqlFrom, " " & sAlias & " ")
            ' The fallback without a trailing space also matches an alias that is only the start
            ' of a longer word, unless the alias ends the clause. Both searches are case-sensitive.
            If iPos = 0 Then iPos = InStr(sSqlFrom, " " & sAlias)
            ' When the clause ends with the alias, this points at the space before it. For
            ' example, in "Orders o" with "o", 8 - 1 = 7.
            If Strings.Right(sSqlFrom, Len(sAlias) + 1) = " " & sAlias And InStr(sSqlFrom, " " & sAlias & " ") = 0 Then iPos = Len(sSqlFrom) - Len(sAlias)
            If iPos > 0 Then
                ' Everything up to and including that space is kept, so the last word left is the
                ' table name.
                sSqlFrom = Trim(Strings.Left(sSqlFrom, iPos))
                sSqlFrom = RemoveAllBrackets(sSqlFrom)
                sRes = GetEndingWord(sSqlFrom, "", "", "")

            End If
        End If
        GetTableOfAlias = sRes

    End Function

    ''' <summary>
    ''' Collects, in order of appearance and without repeats, every word that starts with the
    ''' table-name prefix, joined by sDelim.
    ''' </summary>
    Public Function GetTablesLineFromSql(sSql As String, Optional sDelim As String = " ") As String

        'This function returns a line of string, containing a source table-line divided by delyms.
        'From Manager.vbtools.GetStringOfLineTables()

        On Error Resume Next

        Dim iPos1 As Integer
        Dim iPos2 As Integer
        Dim iCount As Integer
        Dim sTbl As String
        Dim sRes As String

        sRes = ""
        ' A pass per character of sSql only caps the loop. It ends as soon as no further match
        ' follows iPos2.
        For iCount = 1 To Len(sSql)

            ' The pattern needs one character before the prefix, so a name at the very start of
            ' sSql is not found. The word starts right after that character.
            iPos2 = GetPatternIn(sSql, "[!A-z0-9А-я][tq][bd][lf]*", True, iPos2 + 1)
            If iPos2 > 0 Then
                sTbl = Mid(sSql, iPos2 + 1)
                sTbl = GetStartingWord(sTbl, "", "", False)
                ' Wrapping the list in delimiters lets the first and last entries match as whole
                ' items, so "tblA" is not counted as present because "tblAB" is.
                If Not (sDelim & sRes & sDelim Like "*" & sDelim & sTbl & sDelim & "*") Then _
                  sRes = IIf(sRes > "", sRes & sDelim, "") & sTbl
            Else
                Exit For
            End If
        Next
        GetTablesLineFromSql = sRes

    End Function

End Module
