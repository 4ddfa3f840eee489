Imports IxbeVex.MArraysAndCollections
Imports IxbeVex.MSql
Imports IxbeVex.MStrings
Imports IxbeVex.MVBScript
Imports IxbeVex.MWords
Imports CymeVia.MDatasets

Public Module MSql

    ''' <summary>
    ''' Finds the table that holds sField in a SQL statement, or in an expression that embeds one,
    ''' by trying a series of strategies in a fixed order. Each later block runs only while
    ''' sTableOfField is still empty, so the first strategy that produces a value wins. Returns ""
    ''' when nothing is found. When bReturnAliasIfThereIs is True, the result may also be an alias
    ''' or an aliased expression, and sFieldExpOfAlias_out then receives that expression.
    ''' </summary>
    Public Function GetTableOfFieldBySql(ByVal sSqlOrExp As String, ByVal sField As String, Optional ByVal bReturnAliasIfThereIs As Boolean = False, Optional ByRef sFieldExpOfAlias_out As String = "") As String
        'EXAMPLE: GetTableOfFieldBySql("SELECT Say FROM (SELECT Say AS s FROM tblA GROUP BY Say HAVING Sum(zzz) > 5 OR 1 = 2)", "Say")
        On Error Resume Next
        Dim sTableOfField As String, sExceptionMessage As String, sAllTables As String
        Dim sPart1 As String, sTailPart As String, sOpenT As String, sTail As String
        Dim sSql As String, sOpenStack As String, sEndingExp As String
        Dim sFromPart As String, sStartTable As String
        Dim iClose As Integer
        Dim i As Integer, iStartInnerSql As Integer
        Dim vTables() As String, vT() As String
        Dim sTablesLine As String
        Dim iPos As Integer, sLongExp As String

        System.Diagnostics.Debug.Assert(sField <> "CurrentUser")

        ' The out parameter is cleared up front so callers never see a value left over from an
        ' earlier call, even on the early returns below.
        sFieldExpOfAlias_out = ""
        ' Empty SQL or an empty field name gives "" without any parsing.
        If sSqlOrExp = "" Or sField = "" Then Return ""

        ' A field name that contains parentheses is a function call or an expression, not a
        ' column, so it never has a table here.
        If ContainsAny(sField, True, "(", ")") Then Return ""
        sTableOfField = ""
        sTablesLine = ""
        sLongExp = ""
        sTailPart = ""
        If IsInBrackets(sField, "[", "]", True) Then
            sField = RemoveBrackets(sField, "[", "]")
            System.Diagnostics.Debug.Assert(Not ContainsBrackets(sField, "[", "]"))
        End If
        sSql = sSqlOrExp
        ' Input that does not start with a command keyword is treated as an expression with a
        ' statement inside it; the statement is cut out so the later steps parse plain SQL.
        If Not StartsWithAnySubstrOfLine(sSql, "SELECT|INSERT|UPDATE|DELETE|CREATE|ALTER|DROP|TRUNCATE", "|", "", "") Then

            ' iPos receives the position of the command keyword that was found; the character just
            ' before it decides how far the embedded statement reaches.
            If ContainsAnySubstrOfLine(sSql, False, "SELECT|INSERT|UPDATE|DELETE|CREATE|ALTER|DROP|TRUNCATE", "|", True, iPos, sLongExp) Then
                'The char before the command: we need it
                sOpenT = Mid(sSql, iPos - 1, 1)

                ' For "(SELECT ...)" the statement ends at the matching closing parenthesis, so
                ' nested parentheses inside the subquery stay part of it.
                If sOpenT = "(" Then
                    iClose = GetClosingParenthesisIn(sSql, iPos - 1, "(", ")")
                    sSql = MyMid(sSql, iPos, iClose - 1, False)
                Else

                    ' For a statement held in double quotes, everything from the keyword up to the
                    ' next double quote is kept; if there is no closing quote, the rest of the
                    ' text is kept.
                    If sOpenT = """" Then
                        sPart1 = Left(sSql, iPos - 1)
                        sSql = Mid(sSql, iPos)
                        iClose = InStr(1, sSql, sOpenT)
                        If iClose > 0 Then sSql = Left(sSql, iClose - 1)
                    Else
                        ' Apostrophe-quoted statements get the same treatment as double-quoted
                        ' ones.
                        If sOpenT = "'" Then
                            sPart1 = Left(sSql, iPos - 1)
                            sSql = Mid(sSql, iPos)
                            iClose = InStr(1, sSql, sOpenT)
                            If iClose > 0 Then sSql = Left(sSql, iClose - 1)
                        Else
                            ' With any other preceding character, the statement runs from the
                            ' keyword to the end of the input.
                            sPart1 = Left(sSql, iPos - 1)
                            sSql = Mid(sSql, iPos)
                        End If
                    End If
                End If
                System.Diagnostics.Debug.Assert(OpenCloseParenthesisEqual(sSql, 0, 0, False, "", True))
            End If
        End If

        ' The statement is normalised and stripped of square brackets, so that the Like patterns
        ' and whole-word searches below match plain identifiers.
        sSql = ArrangeSql(sSql, False, True, True, "", "", "")
        sSql = RemoveAllBrackets(sSql)

        ' When a parenthesised subquery is present, sTailPart gets the result of
        ' RemoveSubqueriesInParentheses; if the field occurs there as a whole word, the lookup
        ' recurses on that text with the same flags and out parameter.
        If Contains(sSql, "(select ", False, 0) Then
            sTailPart = RemoveSubqueriesInParentheses(sSql, False)
        End If

        ' The boundary class "[!A-zА-я0-9_]" treats any non-letter, non-digit, non-underscore
        ' character as a word edge, so "Say" does not match inside "Says".
        If ContainsWholeWord(sTailPart, sField, False, "[!A-zА-я0-9_]", 0, "", "") Then
            sTableOfField = GetTableOfFieldBySql(sTailPart, sField, bReturnAliasIfThereIs, sFieldExpOfAlias_out) 'Recursive
        ElseIf ContainsWholeWord(sSql, sField, False, "[!A-zА-я0-9_]", 0, "", "") Then
            System.Diagnostics.Debug.Assert(True)
        Else
            System.Diagnostics.Debug.Assert(True)
        End If

        ' Qualified field names are resolved straight from their prefix before any statement
        ' scanning.
        If sTableOfField = "" Then

            ' Parentheses are kept when aliases are wanted, so aliased expressions such as "Sum(x)
            ' AS s" stay intact for the alias search.
            If Not bReturnAliasIfThereIs Then
                sSql = RemoveAllParentheses(sSql)
            End If

            ' Spacing around "=" lets patterns such as "* SET Fld = *" match "SET Fld=1".
            sSql = SurroundEqualSignWithSpaces(sSql)

            ' A prefix such as tbl, qdf or tdf marks a table name, so "tblA.ID" yields "tblA"
            ' directly.
            If sField Like "[tq][bd][lf]*.?*" Then 'ie. tblA.ID
                sTableOfField = BeforeSubstr(sField, ".", False, 1, True, True, False, iPos)
            ElseIf sField Like "*?.?*" Then 'Like:  Alias.Field
                sExceptionMessage = BeforeSubstr(sField, ".", False, 1, True, True, False, iPos)
                System.Diagnostics.Debug.Assert(sExceptionMessage > "")
                System.Diagnostics.Debug.Assert(Not bReturnAliasIfThereIs)
                sField = Mid(sField, iPos + 1)
                sTableOfField = GetTableOfAlias(sSql, sExceptionMessage)
            End If

        End If

        If sTableOfField = "" Then

            ' UPDATE branch. Mid(...,8) skips the seven characters of "UPDATE ", so for "UPDATE
            ' tblA SET Qty = 1" the first word, "tblA", becomes the default target table.
            If Likes(sSql, "UPDATE [tq][bd][lf]*", False) Then
                Dim sTableOrAlias As String = Mid(RemoveAllBrackets(sSql), 8)
                sExceptionMessage = BeforeSubstr(sTableOrAlias, " ", False, 1, True, True, False, 0)

                If ContainsWholeWord(sSql, sField, False, "[!A-zА-я0-9_]", 0, "", "") Then
                    ' The three patterns cover the field being the first SET assignment, or a
                    ' later one written with ", " or "," before it.
                    If LikesAny(sSql, False, "* SET " & sField & " = *", "* SET *, " & sField & " =*", "* SET *," & sField & " =*") Then
                        'Take the table of the Set line associated to sField
                        sPart1 = BeforeSubstr(sSql, sField, False, 1, True, True, False, 0)
                        ' A qualified SET target such as "tblB.Qty =" names its table in the word
                        ' before the dot; that name is kept only if the schema confirms the field.
                        If sPart1 Like "*." Then
                            sTableOfField = GetEndingWord(RemoveEndSubstr(sPart1, ".", False, True), "", "", "")
                            System.Diagnostics.Debug.Assert(sTableOfField Like "[tq][bd][lf]*")

                            If Not CDb.FieldExistsInDbTable(sTableOfField, sField, "", "") Then
                                sTableOfField = ""
                            End If

                        Else
                            ' An unqualified SET target belongs to the UPDATE target table.
                            sTableOfField = sExceptionMessage
                        End If

                        If Not CDb.FieldExistsInDbTable(sTableOfField, sField, "", "") Then
                            sTableOfField = ""
                        End If

                    End If

                    ' As a last resort for UPDATE, every table in the statement is tried in the
                    ' order GetAllDbTablesInSql returns them, and the first one that holds the
                    ' field wins.
                    If sTableOfField = "" Then
                        sAllTables = GetAllDbTablesInSql(sSql, ";", False)
                        If sAllTables > "" Then
                            vT = Split(sAllTables, ";")
                            For i = 0 To UBound(vT)
                                sExceptionMessage = vT(i)
                                If CDb.FieldExistsInDbTable(sExceptionMessage, sField, "", "") Then
                                    sTableOfField = sExceptionMessage
                                    Exit For
                                End If
                            Next i
                        End If
                    End If

                End If
            End If
        End If

        ':::EXAMPLES:	1.- Select ColA from tblA
        ':::			2.- Select tblA.ColA from tblA
        ':::			3.- Select Col1, (Select ColB from tblB) as ColC from tblA
        If sTableOfField = "" Then
        ' Each case-insensitive occurrence of the field text is visited in turn; starting at
        ' iPos+1 guarantees progress, and the loop ends when InStr returns 0.
        iPos = 0
        Do
            iPos = InStr(iPos + 1, sSql, sField, vbTextCompare)
            If iPos > 0 Then
                sPart1 = Left(sSql, iPos - 1)
                sTailPart = Mid(sSql, iPos)
                sOpenT = Right(sPart1, 1)

                ' Only occurrences preceded by a non-word character count. An occurrence at
                ' position 1 has an empty prefix, which fails this pattern, so it is skipped.
                If sOpenT Like "[!0-9A-zА-я]" Then
                    ' "expr AS Field" means the field is an alias, so the expression before AS
                    ' decides the result.
                    If EndsWith(Trim(sPart1), " AS", False) Then
                        sPart1 = BeforePattern(sSql, " AS " & sField & "[!0-9A-zА-я]", False, 0, 1, True, False)
                        sEndingExp = GetEndingExp(sPart1, True)

                        ' An alias of a parenthesised subquery or of a quoted literal has no
                        ' source table, so the whole function returns "" at once.
                        If IsSelectQuery(sEndingExp, False, 0, "") And Left(sEndingExp, 1) = "(" Then
                            Return ""
                        End If
                        If IsInQuotesOrInApostrophes(sEndingExp, False) Then
                            Return ""
                        End If

                        ' The last token before AS is taken, for example "tblA.Qty" from "SELECT
                        ' Id, tblA.Qty".
                        sPart1 = AfterAnySubstrRev(Trim(sPart1), True, " ", ",")

                        ' Exactly one dot means table.column. An existing table is returned;
                        ' otherwise, when aliases are wanted, the expression itself is returned in
                        ' both the result and the out parameter.
                        If SubstringCount(sPart1, ".", False, Nothing) = 1 Then

                            If IsDbTable(BeforeSubstr(sPart1, ".", True, 1, True, True, False, 0)) Then
                                sTableOfField = BeforeSubstr(sPart1, ".", True, 1, True, True, False, 0)
                                Exit Do
                            ElseIf IsExpression(sPart1, False, "", "", "") And bReturnAliasIfThereIs Then
                                sTableOfField = sPart1
                                sFieldExpOfAlias_out = sPart1
                                Exit Do
                            End If
                        End If

                    End If

                    ' Otherwise the text after the last " FROM " before this occurrence is
                    ' examined; when it has no parentheses, its first table is checked for the
                    ' field. The loop keeps scanning, so a later occurrence whose FROM table also
                    ' holds the field replaces this result.
                    sFromPart = Trim(AfterSubstrRev(sPart1, " FROM ", False, False, False, -1, 0))
                    If Not ContainsAny(sFromPart, True, "(", ")") Then
                        sStartTable = GetStartingDbTableInExp(sFromPart, False)
                        If CDb.FieldExistsInDbTable(sStartTable, sField, "", "") Then
                            sTableOfField = sStartTable
                        End If
                    End If
                End If

            Else
                Exit Do
            End If
        Loop
        End If

        ' Handles "X.Col AS Field" anywhere in the statement: the word before the single dot is
        ' returned without any schema check.
        If sTableOfField = "" Then 'Ie. Customer: Select Customer from ProductsCust AS D ORDER BY Customer
            If Likes(sSql, "* AS " & sField & "[!0-9A-zА-я]*", False) Then
                sPart1 = BeforePattern(sSql, " AS " & sField & "[!0-9A-zА-я]", False, 0, 1, True, False)
                sPart1 = AfterAnySubstrRev(Trim(sPart1), True, " ", ",")

                If SubstringCount(sPart1, ".", False, Nothing) = 1 Then
                    sTableOfField = BeforeSubstr(sPart1, ".", True, 1, True, True, False, 0)
                End If
            End If
        End If

        'No From Statement, a selection of a field of a currentDb table:
        If sTableOfField = "" Then
            sSql = sSqlOrExp
            sSql = ArrangeSql(sSql, False, True, True, "", "", "")
            sSql = RemoveAllBrackets(sSql)

            ' Only the first whole-word occurrence of the field is examined in this step.
            iPos = GetWholeWordIn(sSql, sField, 1)
            If iPos > 0 Then
                sPart1 = Left(sSql, iPos - 1)
                sTailPart = Mid(sSql, iPos)

                ' For "x.Field", names of three characters or fewer are treated as aliases and
                ' resolved to their table unless aliases are wanted; longer names are kept as
                ' table names.
                If sPart1 Like "*." Then
                    sTableOfField = GetEndingWord(RemoveEndSubstr(sPart1, ".", False, True), "", "", "")
                    If Len(sTableOfField) <= 3 Then
                        If bReturnAliasIfThereIs Then
                            System.Diagnostics.Debug.Assert(True)
                        Else
                            sTableOfField = GetTableOfAlias(sSql, sTableOfField)
                        End If
                    Else
                        System.Diagnostics.Debug.Assert(LikesAny(sTableOfField, True, "tbl*", "qdf*"))
                    End If
                ElseIf Likes(sPart1, "* from *", False) Then
                    sTail = Trim(AfterSubstrRev(sPart1, " from ", False, False, False, -1, 0))
                    sTableOfField = GetStartingFieldInExp(sTail, False)
                ElseIf Likes(sTailPart, "* from *", False) Then 'Ie. Select Let from Info tblA
                    sTail = Trim(AfterSubstr(sTailPart, " from ", False, 1, False, False, 1, 0))
                    sTableOfField = GetStartingFieldInExp(sTail, False)
                Else
                    System.Diagnostics.Debug.Assert(Contains(sSqlOrExp, "Remind", False, 0) Or Day(Now) = 23)
                End If
            End If
        End If

        'Regardless of how many tables they are using in the select: Now find it in the From line:
        If sTableOfField = "" Then
            ' The FROM clause is read as ";"-separated entries of the form "table alias". The
            ' first entry whose table holds the field, or the field with a trailing "Calc" removed
            ' (for example TotalCalc checks Total), gives the text after its first space.
            sTablesLine = GetFromClauseTables(sSql, sTablesLine, ";", True, False, "")

            If sTablesLine > "" Then
                vTables = Split(sTablesLine, ";")
                For i = 0 To UBound(vTables)
                    sExceptionMessage = BeforeSubstr(vTables(i), " ", False, 1, True, True, False, 0)
                    If sExceptionMessage > "" Then
                        If CDb.AnyFieldExistsInDbTable(sExceptionMessage, New String() {sField, RemoveEndSubstr(sField, "Calc", False, True)}) Then
                            sTableOfField = AfterSubstr(vTables(i), " ", False, 1, True, False, 1, 0)
                            Exit For
                        End If
                    End If
                Next i
            End If
        End If

        'Parse for where: eg: From Facturas WHERE Facturas.ID = @IDParam1
        If sTableOfField = "" Then
            ' WHERE-style qualified references. In "WHERE Facturas.ID = @IDParam1", the text
            ' before ".ID " is taken, and its last word, "Facturas", is the result. The field must
            ' be followed by "," or a space, so a reference at the very end of the statement does
            ' not match.
            sSql = RemoveAllBrackets(sSql)

            If sSql Like ("*." & sField & ",*") Then
                sTableOfField = BeforeSubstr(sSql, "." & sField & ",", False, 1, True, True, False, 0)
            ElseIf sSql Like ("*." & sField & " *") Then
                sTableOfField = BeforeSubstr(sSql, "." & sField & " ", False, 1, True, True, False, 0)
            End If

            If sTableOfField > "" Then
                sTableOfField = AfterAnySubstrRev(Trim(sTableOfField), True, " ", ",")
            End If
        End If

        'JoinLine:
        ':::EXAMPLES:	1.- SELECT RECON_LOCATION.RESORT_ID FROM RECON_LOCATION LEFT JOIN RRR ON RECON_LOCATION_1
        If sTableOfField = "" Then
            ' Dropping " AS " makes "tblA AS T" read "tblA T", so the alias is always the word
            ' right after the table.
            sSql = Replace(sSql, " AS ", " ")
            iStartInnerSql = 0
            ' Each pass moves past the next " from " and tests the first word after it, with any
            ' "dbo." prefix removed. The loop stops at the first prefixed table that holds the
            ' field, when no FROM remains, or after 100 passes.
            Do

                sSql = Trim(AfterSubstr(sSql, " from ", False, 1, False, False, 1, 0))

                If sSql > "" Then
                    sOpenT = BeforeSpace(sSql)
                    sOpenT = RemoveAllStartSubstrs(sOpenT, False, "dbo.")
                    If sOpenT Like "[tq][bd][lf]*" Then

                        If CDb.FieldExistsInDbTable(sOpenT, sField, "", "") Then

                            ' The pattern "tbl ? *" matches only a one-character word after the
                            ' table; that word is returned as the alias when aliases are wanted,
                            ' and the table is returned otherwise.
                            If sSql Like (sOpenT & " ? *") Then
                                If bReturnAliasIfThereIs Then
                                    sTableOfField = AfterAndBeforeSubstr(sSql, sOpenT & " ", " ", True, False, False, True, 1, "")
                                Else
                                    sTableOfField = sOpenT
                                End If

                            Else 'ie Customer: Select Customer from ProductsCust AS D ORDER BY Customer
                                sTableOfField = sOpenT
                            End If

                            System.Diagnostics.Debug.Assert(Day(Now) = 28)
                            Exit Do

                        End If
                    End If

                Else
                    Exit Do
                End If

                iStartInnerSql = iStartInnerSql + 1
                If iStartInnerSql > 99 Then
                    Exit Do
                End If
            Loop
        End If

        'Looking for alias between the from and the field
        If sTableOfField = "" Then
            ' The tables line is built from the text before the field's first whole-word
            ' occurrence, and its last space-separated word is taken. fNoLess keeps the length at
            ' 0 when the field is not found, which gives an empty prefix.
            sSql = RemoveAllBrackets(sSql)
            sOpenStack = Left(sSql, fNoLess(GetWholeWordIn(sSql, sField, 1) - 1, 0))

            sPart1 = GetTablesLineFromSql(sOpenStack, " ")

            sTableOfField = AfterSubstrRev(sPart1, " ", False, True, False, -1, 0)
        End If

        ' Final filter: a result without a tbl/qdf-style prefix is kept only when aliases were
        ' requested. Without that flag, the function therefore returns either "" or a name that
        ' matches "[tq][bd][lf]*".
        If sTableOfField > "" Then
            If sTableOfField Like "[tq][bd][lf]*" Then
                System.Diagnostics.Debug.Assert(True) 'ie. tblA
            Else
                If bReturnAliasIfThereIs Then
                    Debug.Assert(IsExpression(sTableOfField, False, "", "", "") Or Day(Now) = 10)

                    System.Diagnostics.Debug.Assert(Day(Now) = 10)
                Else 'SELECT PRECIO.PRECIO FROM Combos_A_TasaCombo
                    System.Diagnostics.Debug.Assert(Day(Now) = 6)

                    sTableOfField = ""

                End If
            End If
        End If

        If IxbeVex.MDatasets.IsCalcField(sField) Then
            Debug.Assert(Day(Now) = 25)
        Else
            Debug.Assert(Len(sTableOfField) > 0 Or Contains(sSqlOrExp, "Remind", False, 0) Or Not Contains(sSqlOrExp, sField, False, 0) Or Day(Now) = 6)
        End If

        Debug.Assert(UCase(sTableOfField) <> "SELECT")
        Return sTableOfField
    End Function

    ''' <summary>
    ''' Lists the existing database tables of a statement's FROM and JOIN chain, each followed by "
    ''' alias" when an alias follows the table name.
    ''' </summary>
    Public Function GetFromClauseTablesBySql(ByVal sSql As String) As String()

        Dim sOpenT As String
        Dim i As Integer, k As Integer
        Dim sLastTail As String
        Dim vTables() As String, sTable As String

        sOpenT = ""
        sLastTail = ""
        ' ReDim to -1 gives a zero-length array, so a statement with no tables returns an empty
        ' array (UBound -1) rather than Nothing.
        ReDim vTables(-1)
        k = -1

        ' ParseSql fills sLastTail, which the rest of the method treats as the FROM and JOIN text;
        ' brackets, parentheses and " AS " are then removed so that table and alias are adjacent
        ' words.
        ParseSql(sSql, sOpenT, sLastTail, "", "", "", "", "", 0, True)
        sLastTail = RemoveAllBrackets(sLastTail)
        sLastTail = RemoveAllParentheses(sLastTail)
        sLastTail = Replace(sLastTail, " AS ", " ") 'ie. select t1.ID from tblASK AS T1

        'ie. "RECON_LOCATION LEFT JOIN RRR ON RECON_LOCATION_1 INNER JOIN RECON_LOCATION_2 ON RECON_LOCATION.RESORT_ID =  RECON_LOCATION_1.RESORT_ID "
        sLastTail = " JOIN " & sLastTail

        i = 0
        Do

            ' Each pass keeps the text after the next " JOIN "; a pass whose first word is not an
            ' existing table is simply skipped. The loop stops when no JOIN remains or after 100
            ' passes.
            sLastTail = Trim(AfterSubstr(sLastTail, " JOIN ", False, 1, False, False, 1, 0))

            If sLastTail > "" Then
                sTable = BeforeSubstr(sLastTail, " ", False, 1, True, True, False, 0)
                If CDb.DbTableExists(sTable, False) Then
                    k = k + 1
                    ReDim Preserve vTables(k)
                    vTables(k) = sTable
                    ' The word after the table counts as an alias only if it starts with a letter
                    ' and IsReservedWord rejects it. So "tblA T1 INNER JOIN tblB ON ..." yields
                    ' "tblA T1" and "tblB".
                    If AfterAndBeforeSubstr(sLastTail, sTable & " ", " ", True, False, False, True, 1, "") Like "[A-zА-я]*" And Not IsReservedWord(AfterAndBeforeSubstr(sLastTail, sTable & " ", " ", True, False, False, True, 1, ""), False) Then 'Alias
                        vTables(k) = vTables(k) & " " & AfterAndBeforeSubstr(sLastTail, sTable & " ", " ", True, False, False, True, 1, "")
                    End If
                End If
            Else
                Exit Do
            End If

            i = i + 1
            If i > 99 Then
                Exit Do
            End If
        Loop

        Return vTables
    End Function

    ''' <summary>
    ''' Qualifies each unqualified field of a comma-separated ORDER BY list with its table or alias,
    ''' found by GetTableOfFieldBySql, and rejoins the items with ", ".
    ''' </summary>
    Public Function AddFieldTableForSort(ByVal sSql As String, ByVal sSortExp As String) As String
        'Make sure all sort fields are preceded by table

        Dim vFlds() As String, i As Integer, sSortField As String, sFldTable As String

        vFlds = Split(sSortExp, ",")
        For i = 0 To UBound(vFlds)
            sSortField = ""
            sFldTable = ""
            ' The first word of each item is the field, which drops a trailing ASC or DESC from
            ' the lookup.
            sSortField = BeforeSubstr(Trim(vFlds(i)), " ", False, 1, True, True, False, 0)

            If Not ContainsAny(sSortField, True, ".", "(", ")") Then
                ' Items that already contain a dot or parentheses are left unchanged; aliases are
                ' allowed, so the prefix may be an alias rather than a table.
                sFldTable = GetTableOfFieldBySql(sSql, sSortField, True)
            End If

            If sFldTable > "" Then
                ' Replace works on the single item only, so "Qty DESC" becomes "tblA.Qty DESC"
                ' without touching the other sort items.
                vFlds(i) = Trim(Replace(vFlds(i), sSortField, sFldTable & "." & sSortField))
            End If
        Next i
        AddFieldTableForSort = Join(vFlds, ", ")
    End Function

    ''' <summary>
    ''' Builds the SELECT that lists the subtable rows related to one main record. The relationship
    ''' comes either from the arguments or from CDb.GetSubTables, and the ORDER BY comes from the
    ''' grid sort settings.
    ''' </summary>
    Public Function GetSubTableSql(ByVal sUserIdOrRole As String, ByVal sMainTable As String, ByVal sSubTable As String,
                                   Optional ByVal sRelationType As String = "", Optional ByVal sBoundField As String = "",
                                       Optional ByVal sMainTableField As String = "", Optional ByVal sMainTableFieldText As String = "", Optional ByVal sAdditionalCondition As String = "",
                                       Optional ByVal sBaseDbTable As String = "", Optional ByVal bWithExtraRowsInSub As Boolean = False) As String

        Dim vSubTblInfo() As String 'SubTable - Ie. fstAssignsToDo
        Dim bIdVisible As Boolean

        If sMainTable = "" Or sSubTable = "" Then Return ""

        Dim sBoundTblForManyToMany As String, sSelectPart As String, sFromPart As String, sDbTblName As String, sWherePart As String, sOrderPart As String
        Dim bNotFound As Boolean
        Dim dtRelationships As DataTable, sSubTables As String

        ' The relationship settings are looked up only when any of the three key parameters is
        ' missing. The looked-up values then replace the passed relation type and bound field, and
        ' the additional condition is replaced only when that entry has a sixth item.
        If sRelationType = "" Or sBoundField = "" Or sMainTableField = "" Then

            sSubTables = CDb.GetSubTables(sUserIdOrRole, sMainTable, False, dtRelationships)

            ' The text from the subtable's entry to the next vbCr is split on "|": item 0 is the
            ' subtable, 1 the relation type, 2 the bound field, 4 the main-table field and 5 the
            ' optional extra condition. Item 3 is not read.
            sSubTables = AfterSubstr(sSubTables, sSubTable & "|", False, 1, False, True, 1, 0)
            sSubTables = BeforeSubstr(sSubTables, vbCr, False, 1, True, True, False, 0)

            ' A subtable with no entry in the relationship list produces "".
            If Trim(sSubTables) = "" Then Return ""
            vSubTblInfo = Split(sSubTables, "|")

            System.Diagnostics.Debug.Assert(vSubTblInfo(0) = sSubTable)

            sRelationType = vSubTblInfo(1)
            sBoundField = vSubTblInfo(2)

            System.Diagnostics.Debug.Assert(Not sBoundField Like "*[А-я]*")

            sMainTableField = vSubTblInfo(4)
            If UBound(vSubTblInfo) >= 5 Then
                sAdditionalCondition = vSubTblInfo(5)
            End If

        End If 'Any function needs these three parameters: relationship, boundfield, maintablefield

        'Get the SELECT, the FROM and the WHERE parts of the sql for the subtable
        sSelectPart = ""
        sFromPart = ""
        sWherePart = ""

        ' Many-to-many relations go through a link table named "<main base>_<sub base>", or the
        ' reverse, for example tblASK_FieldList.
        If IsManyToManyRelationship(sRelationType) Then
            sBoundTblForManyToMany = CDb.GetBaseDbTable(sMainTable, "", "")
            If sBaseDbTable = "" Then sBaseDbTable = CDb.GetBaseDbTable(sSubTable, "", "")

            If CDb.DbTableExists(sBoundTblForManyToMany & "_" & sBaseDbTable, False) Then
                'Ie. tblASK and tblFieldList: Child table: BaseOptTblname + "_" + OptionList for the subtable name. In this case tblASK_FieldList
                sDbTblName = sBoundTblForManyToMany & "_" & sBaseDbTable
                sSelectPart = "SELECT " & Brackets(sSubTable, "[", "]") & ".*, " & Brackets(sDbTblName, "[", "]") & ".*"
                sFromPart = " FROM " & Brackets(sDbTblName, "[", "]") & " INNER JOIN " & Brackets(sSubTable, "[", "]")
                sFromPart = sFromPart & " ON " & Brackets(sSubTable, "[", "]") & "." & Brackets(sBoundField, "[", "]") & " = " & Brackets(sDbTblName, "[", "]") & ".[BoundID]"
                sWherePart = Brackets(sDbTblName, "[", "]") & ".[MainTableID] = " & Surround3(sMainTableFieldText, sSubTable, sBoundField)
                ' The extra condition is joined with " AND " unless it already starts with "AND "
                ' or "OR ".
                sWherePart = sWherePart & IIf(sAdditionalCondition > "", IIf(StartsWithAny(Trim(sAdditionalCondition), "AND ", "OR "), " ", " AND ") & Trim(sAdditionalCondition), "")

            ElseIf CDb.DbTableExists(sBaseDbTable & "_" & sBoundTblForManyToMany, False) Then
                'Ie. tblASK and tblFieldList: Child table: fieldlist + "_" + BaseOptTblname for the subtable name. In this case FieldList_tblASK

                sDbTblName = sBaseDbTable & "_" & sBoundTblForManyToMany
                sSelectPart = "SELECT " & Brackets(sSubTable, "[", "]") & ".*, " & Brackets(sDbTblName, "[", "]") & ".*"
                sFromPart = " FROM " & Brackets(sDbTblName, "[", "]")

                sFromPart = sFromPart & " INNER JOIN " & Brackets(sSubTable, "[", "]")
                ' In the reversed naming, the link columns swap roles: MainTableID joins the
                ' subtable, and BoundID is filtered by the main record value.
                sFromPart = sFromPart & " ON " & Brackets(sSubTable, "[", "]") & "." & Brackets(sBoundField, "[", "]") & " = " & Brackets(sDbTblName, "[", "]") & ".[MainTableID]"

                sWherePart = Brackets(sDbTblName, "[", "]") & ".[BoundID] = " & Surround3(sMainTableFieldText, sSubTable, sBoundField)

                sWherePart = sWherePart & IIf(sAdditionalCondition > "", IIf(StartsWithAny(Trim(sAdditionalCondition), "AND ", "OR "), " ", " AND ") & Trim(sAdditionalCondition), "")

            Else
                ' When neither link table exists, the relation is handled below as one-to-many.
                bNotFound = True
            End If
        End If

        If IsOneToManyRelationship(sRelationType) Or bNotFound Then

            ' The visible grid columns become the SELECT list. If the list does not already start
            ' with "ID,", ID is put in front when it is visible; otherwise "*" is used, so the ID
            ' column is always present in the result.
            sSelectPart = CDb.GetGridColVisible(sUserIdOrRole, sSubTable, sMainTable, False, False, "")
            bIdVisible = ContainsWholeWord(sSelectPart, "ID", False, "[!A-zА-я0-9_]", 0, "", "")
            sSelectPart = ConvertToVisibleFieldsEnum(sSelectPart, True, sSubTable, "")

            If sSelectPart > "" Then
                If Not StartsWith(sSelectPart, "ID,", False) Then
                    If bIdVisible Then sSelectPart = "ID, " & Trim(sSelectPart) Else sSelectPart = "*"
                End If
            Else
                sSelectPart = "*"
            End If

            sSelectPart = "SELECT " & sSelectPart

            sFromPart = " FROM " & Brackets(sSubTable, "[", "]")

            ' The WHERE is added only when the subtable really has the bound field; otherwise
            ' every subtable row is selected.
            If CDb.FieldExistsInDbTable(sSubTable, sBoundField, "", "") Then
                If bWithExtraRowsInSub Then
                    'It should give 10 below and above
                    Debug.Assert(True)
                    ' The extra-rows mode selects a window of 10 around the main value, so for
                    ' "57" the range is 47 to 67. CDbl requires sMainTableFieldText to be numeric
                    ' here.
                    sWherePart = sBoundField & " >= " & Surround3(CStr(CDbl(sMainTableFieldText) - 10), sSubTable, sBoundField) & " AND "
                    sWherePart = sWherePart & sBoundField & " <= " & Surround3(CStr(CDbl(sMainTableFieldText) + 10), sSubTable, sBoundField)
                    Debug.Assert(True)

                Else
                    sWherePart = sBoundField & " = " & Surround3(sMainTableFieldText, sSubTable, sBoundField)
                End If
            End If
        End If

        sOrderPart = CDb.GetGridSort(sUserIdOrRole, sMainTable, sSubTable, "")

        ' Without a stored grid sort, "ORDER BY 1" sorts on the first selected column.
        Return sSelectPart & sFromPart & IIf(sWherePart > "", " WHERE " & sWherePart, "") & " ORDER BY " & IIf(sOrderPart = "", "1", sOrderPart)

    End Function

    ''' <summary>
    ''' Expands every "table.*" whose table name carries a tbl/qdf-style prefix into a
    ''' comma-separated list of qualified fields taken from the database schema.
    ''' </summary>
    Public Function ReplaceAsteriskForFieldsEnum(ByVal sSql As String, Optional ByVal bNoRepeated As Boolean = False) As String

        Dim vFldsOfTable() As String, sTable As String, i As Integer, sFld As String
        Dim sFullsForShown As String
        Dim sTailPart As String
        Dim sEndPart As String
        Dim sFlds As String
        Dim iStarPos As Integer

        sFullsForShown = ""
        sTailPart = sSql
        Do
            ' iStarPos starts at 0 and each search resumes after the previous hit. A ".*" whose
            ' preceding name lacks the prefix is left as it is.
            iStarPos = InStr(iStarPos + 1, sTailPart, ".*")
            If iStarPos > 0 Then

                sEndPart = Left(sTailPart, iStarPos - 1)

                sTable = GetEndingFieldInExp(sEndPart, False)
                If sTable Like "[tq][bd][lf]*" Then

                    sFlds = CDb.GetDbTableFields(sTable, ";", False, False, "", False, False, False)
                    vFldsOfTable = Split(sFlds, ";")

                    sFlds = ""
                    For i = 0 To UBound(vFldsOfTable)
                        sFld = vFldsOfTable(i)
                        ' With bNoRepeated, field names already emitted are skipped for later
                        ' tables. The list is kept as "|ID|Name", and the test wraps it as
                        ' "||ID|Name|" against "*|ID|*", so ID appears only for the first table
                        ' that has it.
                        If bNoRepeated Then
                            If Not ("|" & sFullsForShown & "|") Like ("*|" & sFld & "|*") Then
                                sFlds = IIf(sFlds > "", sFlds & ", ", "") & sTable & "." & sFld
                                sFullsForShown = sFullsForShown & "|" & sFld
                            End If
                        Else
                            sFlds = IIf(sFlds > "", sFlds & ", ", "") & sTable & "." & sFld

                        End If
                    Next i

                    ' The table name at the end of the prefix, bracketed or plain, is replaced by
                    ' the field list, and the two characters ".*" are dropped when the text is
                    ' rebuilt.
                    sEndPart = ReplaceEndSubstr(sEndPart, True, Brackets(sTable, "[", "]"), sFlds)
                    sEndPart = ReplaceEndSubstr(sEndPart, True, sTable, sFlds)

                    sTailPart = sEndPart & Mid(sTailPart, iStarPos + 2)
                End If

            Else
                Exit Do
            End If
        Loop

        ReplaceAsteriskForFieldsEnum = sTailPart

    End Function

    ''' <summary>
    ''' Checks a SELECT, UPDATE or DELETE against the database schema and returns the first problem
    ''' found as a message, or "" when none is found. sErrorFull is passed ByVal, so the message
    ''' reaches the caller only through the return value; MsgBox shows it only when bShowMessage is
    ''' set.
    ''' </summary>
    Public Function AnalyseSql(ByVal sSql As String, Optional ByVal bShowMessage As Boolean = False, Optional ByVal sErrorFull As String = "") As String

        On Error Resume Next
        If sSql = "" Then Return ""

        Dim vAggregateFns() As String, vSelect() As String, vConds() As String, vTTables() As String
        Dim sMsgTitle As String
        Dim bInnerQueryInParentheses As Boolean
        Dim i As Integer, iCloseCount As Integer, iLen As Integer, iOpenCount As Integer, iPos As Integer
        Dim sAggregateFn As String, sWord As String, sInsidePart As String, sFieldExp As String, sCmd As String
        Dim sFirstFromTable As String, sAllFromClauseTables As String, sPart1 As String, sCond As String, sOp As String
        Dim sRight As String, sField As String, sAliasTable As String, sPart2 As String, sWrdTbl As String
        Dim sSelectPart As String, sFromOrClauseTables As String, sWhereStatement As String, sPart0 As String
        Dim sSqlWork As String, sSql1 As String

        sErrorFull = ""
        sWrdTbl = ""
        sSelectPart = ""
        sFromOrClauseTables = ""
        sWhereStatement = ""
        sPart0 = ""
        sMsgTitle = "Анализ SQL"

        sSqlWork = sSql
        ' The working copy has upper-case keywords, no brackets and no parenthesised subqueries,
        ' so that the later searches for "SELECT", "WHERE" and "SUM(" match consistently.
        sSqlWork = AllSqlKeywordsToUpperCase(sSqlWork, True, True, False)
        sSqlWork = RemoveAllBrackets(sSqlWork)
        sSqlWork = RemoveSubqueriesInParentheses(sSqlWork, bInnerQueryInParentheses)

        iOpenCount = SubstringCount(sSqlWork, "(", False, Nothing)
        iCloseCount = SubstringCount(sSqlWork, ")", False, Nothing)
        ' On an imbalance, the count is repeated on the original SQL with apostrophe-quoted
        ' contents blanked out, so that a "(" inside a literal is not reported.
        If iOpenCount <> iCloseCount Then

            'Parentheses inside quoted text don't count
            sSql1 = ReplaceContentInQuotesWithChars(sSql, True, "'", " ", False)
            iOpenCount = SubstringCount(sSql1, "(", False, Nothing)
            iCloseCount = SubstringCount(sSql1, ")", False, Nothing)
            If iOpenCount <> iCloseCount Then

                sErrorFull = "Количество открывающих и закрывающих скобок должно быть одинаково! Проверьте выражение SQL!"
                If bShowMessage Then
                    MsgBox(sErrorFull, vbExclamation, sMsgTitle)
                End If

                AnalyseSql = sErrorFull
                Exit Function
            End If
        End If

        ' The first word picks the kind of check; commands other than SELECT, UPDATE and DELETE
        ' get no schema checks and return "".
        sCmd = UCase(BeforeSubstr(sSqlWork, " ", False, 1, True, True, False, 0))

        ' The FROM tables are kept as a ";"-separated list, which the field checks use to search
        ' for column owners.
        sAllFromClauseTables = GetFromClauseTables(sSqlWork, "", ";", True, False, "")
        sFirstFromTable = BeforeSubstr(sAllFromClauseTables, ";", False, 1, True, True, False, 0)
        iLen = SubstringCount(sAllFromClauseTables, ";", False, Nothing) + 1

        ' "SELECT ... INTO" statements are excluded from the SELECT checks.
        If sCmd = "SELECT" And Not Likes(sSqlWork, "SELECT * INTO * FROM *", False) Then

            ParseSql(sSqlWork, sSelectPart, sFromOrClauseTables, sWhereStatement, sPart0, "", "", "", 0, True)
            vSelect = GetSelectArray(sSqlWork, False, "", "", False)

            ' Each select item is checked, and the loop stops at the first failure, which leaves
            ' its message in sErrorFull.
            For i = 0 To UBound(vSelect)
                sFieldExp = vSelect(i)
                If Not AnalyseFieldExp(sFieldExp, sAllFromClauseTables, "", "", sErrorFull) Then
                    Exit For
                End If
            Next i

            If sErrorFull = "" Then

                vAggregateFns = Split("SUM|AVG|COUNT|MIN|MAX|FIRST|LAST", "|")

                For i = 0 To UBound(vAggregateFns)
                    sAggregateFn = vAggregateFns(i)
                    ' Only the first occurrence of each aggregate name is examined, and its
                    ' argument runs up to the first ")".
                    If Contains(sSqlWork, sAggregateFn & "(", False, iPos) Then

                        sInsidePart = AfterAndBeforeSubstr(sSqlWork, sAggregateFn & "(", ")", True, False, False, True, 1, "")

                        ' Arguments that are a single digit or "*", as in COUNT(*) or COUNT(1),
                        ' have no field to check.
                        If sInsidePart Like "#" Or sInsidePart = "*" Then
                            Debug.Assert(True)
                        Else
                            sPart1 = Left(sSqlWork, iPos - 1)
                            ' The character before the name must be a non-word character, so
                            ' "XMAX(" is not treated as MAX.
                            If sPart1 Like "*[!A-zА-я0-9_]" Then
                                If Not AnalyseFieldExp(sInsidePart, sAllFromClauseTables, "", "", sErrorFull) Then
                                    Exit For
                                End If
                            End If
                        End If
                    End If
                Next i

            End If
            If sErrorFull = "" Then
                'Every table of the from clause must exist
                If sAllFromClauseTables > "" Then

                    ' Every FROM table must exist in the database; the first missing one produces
                    ' the message.
                    vTTables = Split(sAllFromClauseTables, ";")
                    For i = 0 To UBound(vTTables)
                        sWord = vTTables(i)
                        If Not CDb.DbTableExists(sWord, False) Then
                            sErrorFull = "Таблица " & sWord & " в базе данных не существует."
                            Exit For
                        End If
                    Next i

                End If
            End If
            If sErrorFull = "" Then
                sWhereStatement = GetWhereClauseFromSql(sSqlWork, 0, 0, False)
                If sWhereStatement > "" Then
                    ' The WHERE clause is split into AND/OR conditions, and each is checked once
                    ' its wrapping parentheses are removed.
                    vConds = MySplitExpressionByAndOr(sWhereStatement, "")
                    For i = 0 To UBound(vConds)
                        ':::Reset vars
                        sCond = "" : sPart1 = "" : sRight = "" : sOp = "" : iPos = 0

                        sCond = MyTrim(vConds(i), "")

                        sCond = RemoveStartAndEndSubstrs(sCond, "(", ")", False)

                        ' ContainsCompareOperator returns the operator and its position. The left
                        ' side loses any leading AND, OR or NOT, and is checked together with the
                        ' right side and operator so that a numeric-versus-text comparison can be
                        ' detected.
                        If ContainsCompareOperator(sCond, sOp, iPos, True) Then

                            sPart1 = Trim(Left(sCond, iPos - 1))
                            sPart1 = RemoveAllStartSubstrs(sPart1, True, "AND ", "OR ", "NOT ")

                            'The right side of the statement
                            sRight = Trim(Mid(sCond, iPos + Len(sOp)))

                            If Not AnalyseFieldExp(sPart1, sAllFromClauseTables, sRight, sOp, sErrorFull) Then
                                Exit For
                            End If

                            ' The right side is checked on its own; on failure, the full SQL is
                            ' appended after a blank line to give context.
                            If Not AnalyseFieldExp(sRight, sAllFromClauseTables, "", "", sErrorFull) Then
                                sErrorFull = sErrorFull & vbCr & vbCr & sSql
                                Exit For
                            End If

                        End If
                    Next i
                End If
            End If

        ElseIf sCmd = "UPDATE" Then

            sPart2 = sSqlWork
            sPart2 = Trim(RemoveStartSubstr(sPart2, sCmd, False, False))
            ' For UPDATE, the table is the first word after the command, and it must exist before
            ' the SET target is examined.
            sFirstFromTable = GetStartingWord(RemoveAllBrackets(sPart2), "", "", False)
            If Not CDb.DbTableExists(sFirstFromTable, False) Then
                sErrorFull = "Таблица " & sFirstFromTable & " в базе данных не существует."
            End If

            If sErrorFull = "" Then

                sPart2 = Trim(RemoveStartSubstr(sPart2, sFirstFromTable, False, False))
                ' The SET target is the text between "SET " and the first "="; a qualified target
                ' is resolved through its alias when the prefix is not a table.
                sPart2 = Trim(AfterSubstr(sPart2, "SET ", False, 1, False, False, 1, 0))
                sPart2 = Trim(BeforeSubstr(sPart2, "=", False, 1, True, True, False, 0))
                If sPart2 Like "*.*" Then
                    sAliasTable = BeforeSubstr(sPart2, ".", False, 1, True, True, False, 0)
                    If Not IsDbTable(sAliasTable) Then
                        sAliasTable = GetTableOfAlias(sSqlWork, sAliasTable)
                    End If
                    sField = AfterSubstr(sPart2, ".", False, 1, False, False, 1, 0)
                    If sField > "" And sAliasTable > "" Then
                        If Not CDb.FieldExistsInDbTable(sAliasTable, sField, "", "") Then
                            sErrorFull = "Поле " & sField & " отсутствует в таблице " & sAliasTable & "."
                        End If
                    End If
                Else
                    sField = sPart2
                    If sField > "" Then
                        If Not CDb.FieldExistsInDbTable(sFirstFromTable, sField, "", "") Then
                            sErrorFull = "Поле " & sField & " отсутствует в таблице " & sFirstFromTable & "."
                        End If
                    End If
                End If
            End If

            If sErrorFull = "" Then
                If ContainsWholeWord(sSql, "WHERE", False, "[!A-zА-я0-9_]", 0, "", "") Then
                    sWhereStatement = GetWhereClauseFromSql(sSql, 0, 0, False)
                    sWhereStatement = RemoveAllBrackets(sWhereStatement)
                    If sWhereStatement Like "*=*" Then
                        sPart1 = Trim(BeforeSubstr(sWhereStatement, "=", False, 1, True, True, False, 0))
                        sRight = Trim(AfterSubstr(sWhereStatement, "=", False, 1, False, False, 1, 0))
                        ' Only the first "=" of the WHERE text is examined. The qualified branch
                        ' takes the first dot anywhere in the whole statement, not only in the
                        ' WHERE.
                        If sSqlWork Like "*.*" Then
                            iPos = InStr(1, sSqlWork, ".")
                            sAliasTable = GetEndingWord(BeforeSubstr(sSqlWork, ".", False, 1, True, True, False, 0), "", "", "")
                            If Not IsDbTable(sAliasTable) Then
                                sAliasTable = GetTableOfAlias(sSqlWork, sAliasTable)
                            End If
                            sField = Mid(sSqlWork, iPos + 1)
                            sField = GetStartingFieldInExp(sField, False)
                            If sField > "" And sAliasTable > "" Then
                                If Not CDb.FieldExistsInDbTable(sAliasTable, sField, "", "") Then
                                    sErrorFull = "Поле " & sField & " отсутствует в таблице " & sAliasTable & "."
                                End If
                            End If
                        Else
                            If IsFieldName(sPart1) Then
                                sField = sPart1
                            Else
                                sField = ""
                            End If
                            If sField > "" And sFirstFromTable > "" Then
                                If Not CDb.FieldExistsInDbTable(sFirstFromTable, sField, "", "") Then
                                    sErrorFull = "Поле " & sField & " отсутствует в таблице " & sFirstFromTable & "."
                                End If
                            End If
                        End If
                    End If

                    If sErrorFull = "" Then
                        ' Every dotted reference in the statement is checked: the word before each
                        ' dot is resolved to a table (through its alias if needed), the word after
                        ' it must be a field of that table, and the scan stops at the first
                        ' missing field.
                        iPos = 0
                        Do
                            iPos = InStr(iPos + 1, sSqlWork, ".")
                            If iPos > 0 Then
                                sPart1 = Left(sSqlWork, iPos - 1)
                                sRight = Mid(sSqlWork, iPos + 1)
                                sAliasTable = GetEndingWord(sPart1, "", "", "")
                                If Not IsDbTable(sAliasTable) Then
                                    sAliasTable = GetTableOfAlias(sSqlWork, sAliasTable)
                                End If
                                sField = GetStartingFieldInExp(sRight, False)
                                If sField > "" And sAliasTable > "" Then
                                    If Not CDb.FieldExistsInDbTable(sAliasTable, sField, "", "") Then
                                        sErrorFull = "Поле " & sField & " отсутствует в таблице " & sAliasTable & "."
                                        Exit Do
                                    End If
                                End If
                            Else
                                Exit Do
                            End If
                        Loop
                    End If
                End If
            End If

        ElseIf sCmd = "DELETE" Then

            ' "DELETE" and "FROM" are stripped, so the first remaining word is the target table,
            ' and after removing it and "WHERE" the first field of the condition is checked
            ' against it.
            sSqlWork = Trim(RemoveStartSubstr(sSqlWork, sCmd, False, False))
            sSqlWork = Trim(RemoveStartSubstr(sSqlWork, "FROM", False, False))
            sFirstFromTable = GetStartingWord(RemoveAllBrackets(sSqlWork), "", "", False)
            If Not CDb.DbTableExists(sFirstFromTable, False) Then
                sErrorFull = "Таблица " & sFirstFromTable & " в базе данных не существует."
            End If

            If sErrorFull = "" Then
                sSqlWork = Trim(RemoveStartSubstr(sSqlWork, sFirstFromTable, False, False))
                sSqlWork = Trim(RemoveStartSubstr(sSqlWork, "WHERE", False, False))
                sField = GetFirstFieldInExp(sSqlWork, 0, 0)
                If sField > "" Then
                    If Not CDb.FieldExistsInDbTable(sFirstFromTable, sField, "", "") Then
                        sErrorFull = "Поле " & sField & " отсутствует в таблице " & sFirstFromTable & "."
                    End If
                End If
            End If

            If sErrorFull = "" Then

                If ContainsWholeWord(sSql, "WHERE", False, "[!A-zА-я0-9_]", 0, "", "") Then
                    sWhereStatement = GetWhereClauseFromSql(sSql, 0, 0, False)
                    sWhereStatement = RemoveAllBrackets(sWhereStatement)
                    ' The left side of the first "=" in the WHERE is checked. Both branches end by
                    ' checking sField against the DELETE target as well.
                    sSqlWork = Trim(BeforeSubstr(sWhereStatement, "=", False, 1, True, True, False, 0))
                    If sSqlWork Like "*.*" Then
                        sWrdTbl = GetEndingFieldInExp(BeforeSubstr(sSqlWork, ".", False, 1, True, True, False, 0), False)
                        sField = GetStartingFieldInExp(AfterSubstr(sSqlWork, ".", False, 1, False, False, 1, 0), False)
                        If Not CDb.FieldExistsInDbTable(sWrdTbl, sField, "", "") Then
                            sErrorFull = "Поле " & sField & " отсутствует в таблице " & sWrdTbl & "."
                        End If
                    Else
                        sField = Trim(GetFirstFieldInExp(sSqlWork, 0, 0))
                    End If

                    If Not CDb.FieldExistsInDbTable(sFirstFromTable, sField, "", "") Then
                        sErrorFull = "Поле " & sField & " отсутствует в таблице " & sFirstFromTable & "."
                    End If
                End If
            End If

        Else
            ' Other commands pass through with no checks.
            Debug.Assert(Day(Now) = 30)
        End If

        If sErrorFull > "" Then
            If bShowMessage Then
                MsgBox(sErrorFull, vbExclamation, sMsgTitle)
            End If
        End If

        AnalyseSql = sErrorFull

    End Function

    ''' <summary>
    ''' Checks one expression or comparison side and returns True when no problem is found, putting
    ''' any message in sMsg_out. Function calls, single-dotted "table.field" references and plain
    ''' field names are checked; numbers and other shapes produce no message.
    ''' </summary>
    Private Function AnalyseFieldExp(ByVal sFieldExpOrLeftPart As String, Optional ByVal sFromClaseTables As String = "",
                                     Optional ByVal sRightPart As String = "", Optional ByVal sOp As String = "", Optional ByRef sMsg_out As String = "") As Boolean

        On Error Resume Next
        sMsg_out = ""

        ' An empty expression is accepted, which also covers calls whose right side is missing.
        If sFieldExpOrLeftPart = "" Then
            AnalyseFieldExp = True
            Exit Function
        End If

        Dim bAliasFound As Boolean
        Dim i As Integer, iDots As Integer, iScanRt As Integer, iFieldType As Integer
        Dim sTbl1 As String, sTbl As String, sFld As String, sTbl2 As String, sSql2 As String
        Dim vFrmTbls() As String

        ' "TOP 1 Consul.ID" becomes "1 Consul.ID" after the four characters of "TOP " are dropped,
        ' and then "Consul.ID" once the count is removed.
        If StartsWith(sFieldExpOrLeftPart, "TOP ", False) Then 'Ie: TOP 1 Consul.ID FROM Consul
            Debug.Assert(True)
            sFieldExpOrLeftPart = Trim(Mid(sFieldExpOrLeftPart, 5))

            sFieldExpOrLeftPart = Trim(AfterSubstr(sFieldExpOrLeftPart, " ", False, 1, False, False, 1, 0))

        End If

        ' The number of FROM tables picks the singular or plural message. An empty list still
        ' counts as 1, because "" contains no ";".
        iScanRt = SubstringCount(sFromClaseTables, ";", False, Nothing) + 1

        ' For a call such as sum(Visits.Ceil + Visits.InitialTax), only the first field inside the
        ' parentheses, Visits.Ceil, is checked, and only when the name before "(" is an aggregate
        ' or a reserved word.
        If sFieldExpOrLeftPart Like "*(*)*" Then 'If it is a function
            sTbl = Trim(BeforeSubstr(sFieldExpOrLeftPart, "(", False, 1, True, True, False, 0))

            If IsAggregateFunction(sTbl, "", False) Or IsReservedWord(sTbl, False) Then

                sFld = AfterSubstr(sFieldExpOrLeftPart, "(", False, 1, False, False, 1, 0)

                sFld = GetStartingFieldInExp(sFld, False)

                iDots = SubstringCount(sFld, ".", False, Nothing)

                System.Diagnostics.Debug.Assert(iDots <= 1)

                If sFld Like "*.*" And iDots = 1 Then
                    'Ie SELECT sum(Visits.Ceil + Visits.InitialTax) AS Ds FROM Visits
                    sTbl = BeforeSubstr(sFld, ".", False, 1, True, True, False, 0)
                    sFld = AfterSubstr(sFld, ".", False, 1, False, False, 1, 0)
                    If Not CDb.FieldExistsInDbTable(sTbl, sFld, "", "") Then
                        sMsg_out = "Поле " & sFld & " не существует в таблице " & sTbl & "!"
                        Debug.Assert(Day(Now) = 20)
                    End If
                ElseIf IsFieldName(sFld) Then
                    ' An unqualified argument must belong to one of the FROM tables, unless it is
                    ' a reserved word.
                    If Not IsReservedWord(sFld, False) Then
                        If CDb.GetTableOfFieldByTablesLine(sFld, sFromClaseTables, ";") = "" Then
                            If iScanRt > 1 Then
                                sMsg_out = "Поле " & sFld & " не обнаружено ни в одной из таблиц " & sFromClaseTables & "!"
                                Debug.Assert(Day(Now) = 20)
                            Else
                                sMsg_out = "Поле " & sFld & " не обнаружено в таблице " & sFromClaseTables & "!"
                                Debug.Assert(Day(Now) = 25)
                            End If
                        End If
                    End If
                Else
                    Debug.Assert(Day(Now) = 20)
                End If

            Else
                Debug.Assert(sTbl = "" Or Day(Now) = 17)
            End If

        ElseIf sFieldExpOrLeftPart Like "*.*" And SubstringCount(sFieldExpOrLeftPart, ".", False, Nothing) = 1 And Not (sFieldExpOrLeftPart Like "#*") Then

            ' The branch is reached for text with exactly one dot that does not start with a
            ' digit, so "1.5" is not taken as table.field; IsTableName then decides whether the
            ' prefix is checked.
            sTbl = BeforeSubstr(sFieldExpOrLeftPart, ".", False, 1, True, True, False, 0)
            If IsTableName(sTbl) Then

                sFld = AfterSubstr(sFieldExpOrLeftPart, ".", False, 1, False, False, 1, 0)
                If Not CDb.FieldExistsInDbTable(sTbl, sFld, "", "") Then

                    sMsg_out = "Поле " & sFld & " не существует в таблице " & sTbl & "!"

                    Debug.Assert(Day(Now) = 9)

                End If

                ' When the table is not named in the FROM list, it may still be an alias inside a
                ' stored query of that list.
                If ContainsWholeWord(sFromClaseTables, sTbl, False, "[!A-zА-я0-9_]", 0, "", "") Then
                    Debug.Assert(True)
                Else
                    'Recover the table from the stored queries of the from clause:
                    vFrmTbls = Split(sFromClaseTables, ";")

                    For i = 0 To UBound(vFrmTbls)
                        sTbl1 = ""
                        sSql2 = ""
                        sTbl2 = ""
                        'vFrmTbls(i) could be a Db table or a stored query
                        sTbl1 = vFrmTbls(i)
                        ' Only entries with the "qdf" prefix are looked into: the reference counts
                        ' as found when their SQL contains the name as a whole word, or when
                        ' GetViewSql returns it in sTbl2.
                        If sTbl1 Like "qdf*" Then
                            sSql2 = CDb.GetViewSql(sTbl1, True, sTbl2)

                            If ContainsWholeWord(sSql2, sTbl, False, "[!A-zА-я0-9_]", 0, "", "") Then
                                bAliasFound = True
                            ElseIf sTbl2 = sTbl Then
                                bAliasFound = True
                            Else
                                Debug.Assert(True)
                            End If
                        End If
                    Next i
                    If Not bAliasFound Then

                        sMsg_out = "Таблица " & sTbl & ", указанная вы выражении " & sFieldExpOrLeftPart & " отсутствует в части FROM выражения SQL!"

                        Debug.Assert(Day(Now) = 9)
                    End If
                End If
            Else
                Debug.Assert(Day(Now) = 1)
            End If

        ElseIf IsFieldName(sFieldExpOrLeftPart) Then
            ' A plain field name must be found in one of the FROM tables, unless it is a reserved
            ' word.
            sFld = sFieldExpOrLeftPart
            If Not IsReservedWord(sFld, False) Then
                sTbl = CDb.GetTableOfFieldByTablesLine(sFld, sFromClaseTables, ";")

                If sTbl = "" Then

                    If iScanRt > 1 Then
                        sMsg_out = "Поле " & sFld & " не обнаружено ни в одной из таблиц " & sFromClaseTables & "!"
                        Debug.Assert(Day(Now) = 20)
                    Else
                        sMsg_out = "Поле " & sFld & " не обнаружено в таблице " & sFromClaseTables & "!"
                        Debug.Assert(Day(Now) = 8)
                    End If
                Else

                    iFieldType = CInt(CDb.GetFieldType(sTbl, sFieldExpOrLeftPart, False, False))

                    ' A field type of 0 skips the type check. A numeric field compared with a
                    ' quoted right side, such as Qty = '5', is reported.
                    If iFieldType > 0 Then
                        'A numeric field can't be compared to a quoted text
                        If IxbeVex.MDatasets.NumericFieldType(CStr(iFieldType), False, False, False) And IsInQuotes(sRightPart, False, False) Then
                            sMsg_out = "Не корректное сравнение " & sFieldExpOrLeftPart & " " & sOp & " " & sRightPart & " приводит к ошибке, так как нельзя сравнивать числовой тип с текстом!"
                            Debug.Assert(Day(Now) = 29)
                        End If
                    End If
                End If
            End If

        Else
            ' Numeric literals such as the 1 in "Select 1" are accepted without a message.
            If IsNumeric(sFieldExpOrLeftPart) Then
                If sRightPart = "" Then
                    Debug.Assert(True) 'Ie. Select Count(*) from tblA
                End If
            Else
                Debug.Assert(Day(Now) = 30)
            End If

        End If

        AnalyseFieldExp = (sMsg_out = "")
    End Function

    ''' <summary>
    ''' Reports whether the expression holds a placeholder written as sLeftChar name sRightChar,
    ''' such as "WHERE ID=&lt;ID&gt;". Unless bIncludeFigureBrackets is False, it then repeats the
    ''' check once with "{" and "}".
    ''' </summary>
    Public Function ContainsBookmarksInAngles(ByVal sExpression As String, Optional sLeftChar As String = "<", Optional sRightChar As String = ">",
                                           Optional bIgnoreGlobalConstants As Boolean = False, Optional bIncludeFigureBrackets As Boolean = True) As Boolean
        'Ie. SELECT PRECIO FROM Combos_A_TasaCombo WHERE ID=< VALUE >
        Static sInFigureBracketsCheck As String

        On Error Resume Next

        If sExpression = "" Then Return False
        Dim iOpenT As Integer, iCloseT As Integer, sBookmark As String
        Dim sAuxChar As String, sName As String

        Dim sExpClean As String
        sExpClean = sExpression

        ' Comparison operators written with spaces are removed first, so "x > 1 AND x < 5" is not
        ' read as a placeholder.
        sExpClean = Replace(sExpClean, " > ", "")
        sExpClean = Replace(sExpClean, " < ", "")

        Do
            ' iOpenT starts at 0, and every left character is tried in turn; after a rejected
            ' candidate, the search continues right after it.
            iOpenT = InStr(iOpenT + 1, sExpClean, sLeftChar)
            If iOpenT > 0 Then

                sAuxChar = Mid(sExpClean, iOpenT + 1, 1)
                ' A left character followed by "=" or ">" is the start of "<=" or "<>", not a
                ' placeholder.
                If Not EqualsAny(sAuxChar, "=", ">") Then

                    iCloseT = InStr(iOpenT + 1, sExpClean, sRightChar)
                    If iCloseT > 0 Then
                        sBookmark = Mid(sExpClean, iOpenT + 1, iCloseT - iOpenT - 1)
                        ' Candidates containing a space, and candidates starting with "txt" (text
                        ' labels), are ignored, and the scan moves on.
                        If Contains(sBookmark, " ", False, 0) Then
                            Debug.Assert(True)
                        Else

                            If Likes(sBookmark, "txt*", False) Then
                                'ie. < txt Save cancel >Are you sure you want to save?
                                Debug.Assert(True)
                            Else
                                Debug.Assert(Len(sBookmark) <= 75 Or Day(Now) = 20)

                                If sBookmark > "" Then
                                    ' A candidate holding any character other than a letter, digit
                                    ' or underscore is not a placeholder.
                                    If sBookmark Like "*[!A-zА-я0-9_]*" Then
                                        'Spaces or invalid chars: a #, a parenthesis, squarebrace or any operator
                                        ContainsBookmarksInAngles = False
                                    Else

                                        ' With bIgnoreGlobalConstants, a name that
                                        ' CDb.GlobalConstantExists recognises does not count as a
                                        ' placeholder.
                                        If bIgnoreGlobalConstants Then
                                            sName = ""
                                            If CDb.GlobalConstantExists(sBookmark, sName) Then
                                                ContainsBookmarksInAngles = False
                                            Else
                                                ContainsBookmarksInAngles = True
                                            End If
                                        Else
                                            ContainsBookmarksInAngles = True
                                        End If

                                        If ContainsBookmarksInAngles Then
                                            Exit Do
                                        End If
                                    End If
                                End If

                            End If
                        End If
                    Else
                        ' An opening character with no closing character after it ends the scan
                        ' with the current result.
                        Exit Do 'SELECT ... WHERE x > 1 AND x < 5
                    End If

                End If

            Else
                Exit Do
            End If
        Loop

        ' The Static flag lets the brace check run once per outer call, because the nested call
        ' passes True again and would otherwise keep recursing. The flag is shared by all calls
        ' for the life of the program.
        If bIncludeFigureBrackets Then
            If Not ContainsBookmarksInAngles And sInFigureBracketsCheck = "" Then
                sInFigureBracketsCheck = "1"
                If ContainsBookmarksInAngles(sExpression, "{", "}", bIgnoreGlobalConstants, True) Then
                    ContainsBookmarksInAngles = True
                End If
                sInFigureBracketsCheck = ""
            End If
        End If

    End Function

    ''' <summary>
    ''' Square brackets are used as the delimiters, so a bracketed name with only word characters
    ''' counts as a placeholder, and the brace check still follows.
    ''' </summary>
    Public Function ContainsBookmarksInBrackets(ByVal sExpression As String, Optional bIgnoreGlobalConstants As Boolean = False) As Boolean
        Return ContainsBookmarksInAngles(sExpression, "[", "]", bIgnoreGlobalConstants, True)
    End Function

End Module
