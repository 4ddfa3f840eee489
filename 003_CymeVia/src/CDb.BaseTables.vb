Imports IxbeVex.MStrings

Partial Public Class CDb

#Region "Database Queries"

#Region "Functions"

    ''' <summary>
    ''' Computes one value over the rows chosen by sFrom and sWhere, either as an aggregate of
    ''' sField or as a formula query. A NULL aggregate is returned as "", and an empty formula
    ''' returns Nothing.
    ''' </summary>
    Private Shared Function GetGroupOperationValue(sField As String, _
                                            sGroupOperation As String, _
                                            sFrom As String, _
                                            sWhere As String) As Object
        Dim sBaseTable As String
        Dim sDbTable As String
        Dim sValueSql As String
        Dim oValue As Object
        Dim sOperator As String

        sValueSql = ""
        oValue = Nothing

        If Not LikesAny(sGroupOperation, True, New String() {"Формула: *", "FORMULA: *"}) Then

            Select Case sGroupOperation
            Case Is = "SUM", "Сумма"
                sOperator = "SUM"
            Case Is = "AVG", "Среднее арифметическое"
                sOperator = "AVG"
            Case Is = "MIN", "Минимальное значение"
                sOperator = "MIN"
            Case Is = "MAX", "Максимальное значение"
                sOperator = "MAX"
            Case Is = "COUNT", "Общее количество"
                sOperator = "COUNT"
            ' An unrecognised operation name falls back to SUM instead of raising an error.
            Case Else
                sOperator = "SUM"
            End Select

            If sOperator > "" Then
                ' The parts are joined verbatim, so sFrom must carry the FROM keyword and a
                ' non-empty sWhere the WHERE keyword. Example: "SUM(Price) AS Value1 FROM tblSales
                ' WHERE Qty > 0".
                sValueSql = "SELECT " & sOperator & _
                    "(" & sField & ") AS Value1 " & sFrom & " " & sWhere
                oValue = MDatasets.ExecSqlQuery(sValueSql)
                ' SUM, AVG, MIN and MAX over zero rows return NULL.
                If IsDBNull(oValue) Then
                    oValue = "" ' Для того чтобы было совместимо со старыми версиями Calc.pmc и т.п.
                End If
            End If

        Else

            '*** Формула: SQL-выражение после префикса.
            sValueSql = Mid(sGroupOperation, 10)
            ' Both "FORMULA: " and "Формула: " are 9 characters, so the text from character 10 on
            ' is the formula. Leading ".", ">" and ":" are then removed.
            sValueSql = Trim(RemoveAllStartSubstrs(sValueSql, True, ".", ">", ":"))
            If sValueSql > "" Then
                sBaseTable = IxbeVex.MSql.GetDbTableFromSql(sFrom)
                sDbTable = IxbeVex.MSql.GetDbTableFromSql(sValueSql)
                ' The report filter is appended only when the formula reads from the same base
                ' table as sFrom, with a tbl/qdf pair counting as the same. Otherwise the formula
                ' runs unfiltered.
                If GetBaseDbTable(sBaseTable) = GetBaseDbTable(sDbTable) Then
                    sValueSql = IxbeVex.MSql.AppendExpression(sValueSql, sWhere)
                End If
                oValue = MDatasets.ExecSqlQuery(sValueSql)
            End If

        End If

        Return (oValue)

    End Function ' GetGroupOperationValue()


    '************
    '* Функция:     GetFieldOrdinalPosition().
    '*
    '* Назначение:  Рассчитывает номер поля в структуре полей исходной таблицы данных.
    '*
    '* Примечание:  Нумерация от 0.
    '*
    Private Shared Function GetFieldOrdinalPosition(sBaseDbTable As String, _
                                                  sField As String) As Integer

        Dim oTable As DataTable
        Dim oColumn As DataColumn
        Dim iColumn As Integer
        Dim iColumnCount As Integer
        Dim iFieldOrdinalPosition As Integer
        Dim sSql As String
        Dim bIsTableOpen As Boolean


        ' The value 0 is also returned for empty input, for a table that fails to open and for a
        ' field that is not found. These cases look the same as a match on the first column.
        If sBaseDbTable = "" Or sField = "" Then
            iFieldOrdinalPosition = 0
            GoTo ExitFunction
        End If


        '*** Присоединяемся к источнику данных приёмника.

        sSql = "SELECT * FROM " & Brackets(sBaseDbTable) & " WHERE 0 = 1"
        ' "WHERE 0 = 1" returns the column schema without any rows.
        oTable = MDatasets.MyOpenDataTable(sSql)

        '*** Проверяем, соединение установлено. 
        bIsTableOpen = IxbeVex.MDatasets.DataTableIsOpen(oTable, True, False, 0)
        If bIsTableOpen = False Then
            iFieldOrdinalPosition = 0
            GoTo ExitFunction
        End If


        iColumnCount = oTable.Columns.Count
        For iColumn = 0 To iColumnCount - 1
            oColumn = oTable.Columns.Item(iColumn)
            If oColumn.ColumnName = sField Then
                iFieldOrdinalPosition = iColumn
                GoTo CloseRelations
            End If
        Next


' This is reached both after a match and after the loop ends without one, so the table is disposed
' in both cases.
CloseRelations:
        oTable.Dispose()
        oTable = Nothing


ExitFunction:
        GetFieldOrdinalPosition = iFieldOrdinalPosition

    End Function


    '************
    '* Функция:     RemoveFieldFromSql().
    '*
    '* Назначение:  Удаляет поле из SQL-выражения SELECT.
    '*
    Private Shared Function RemoveFieldFromSql(sSql As String, _
                                        sDeletedField As String, _
                                        sTableOfField As String _
                                        ) As String


        Dim sFromClause As String
        Dim sSelectFields As String
        Dim sSelectFields2 As String
        Dim sSelectFields3 As String
        Dim sSql2 As String
        Dim sWhere As String
        Dim sGroupBy As String


        sSelectFields2 = ""
        sFromClause = ""
        sWhere = ""

        IxbeVex.MSql.ParseSql(sSql, sSelectFields2, sFromClause, sWhere, "", "", "", "", 0, True)
        Debug.Assert(sFromClause > "")

        ' The first pass prunes tables against the full select list, before the deleted field's
        ' join line is searched for.
        sFromClause = RemoveUnusedTablesOutOfFrom(sSelectFields2, _
            sFromClause, sWhere, sSql) ' Убираем неиспользуемые таблицы.
        Debug.Assert(sFromClause > "")

        ' GROUP BY sits at the end of the FROM text that ParseSql returns. It is split off so that
        ' join and field removal work on the joins alone.
        sGroupBy = AfterSubstrRev(sFromClause, " GROUP BY ")
        If sGroupBy > "" Then
            sFromClause = BeforeSubstrRev(sFromClause, " GROUP BY ", False, False)
        End If

        sSelectFields3 = RemoveFieldFromEnum(sSelectFields2, ",", sDeletedField)
        ' This removes a comma left at either end when the deleted field was first or last in the
        ' list.
        sSelectFields3 = Trim(RemoveAllStartAndEndSubstrs(Trim(sSelectFields3), True, ","))

        '*** Если поле служило объединяющим для целой группы таблиц - удаляем и
        '*** таблицы.
        If Contains(sFromClause, sTableOfField & "." & sDeletedField, False) _
            Then
            ' When the FROM uses table.field in a join, the join line using it is removed,
            ' together with the tables joined through it.
            sFromClause = IxbeVex.MSql.RemoveJoinLineOutOfFrom(sFromClause, _
                sTableOfField & "." & sDeletedField, MApp.g_oConfig.MsSqlCurrent)
        End If

        If sGroupBy > "" Then
            sSelectFields = RemoveFieldFromEnum(sGroupBy, ",", sDeletedField)
            If sSelectFields > "" Then
                sFromClause = sFromClause & " GROUP BY " & sSelectFields
            End If
        End If

        ' The second pass uses the reduced select list, so tables whose only use was the deleted
        ' field are dropped as well.
        sFromClause = RemoveUnusedTablesOutOfFrom(sSelectFields3, _
            sFromClause, sWhere, sSql)

        sSql2 = "SELECT " & sSelectFields3 & " FROM " & sFromClause

        If sWhere > "" Then
            ' The whole WHERE is dropped if the deleted field appears anywhere in it as a whole
            ' word, including as another table's column of the same name.
            If ContainsWholeWord(sWhere, sDeletedField, False, "[!A-zА-я0-9_]") _
                Then
                sWhere = ""
            End If
            sSql2 = sSql2 & IIf(sWhere > "", " WHERE " & sWhere, "")
        End If

        RemoveFieldFromSql = sSql2


    End Function

    '*************
    '* Функция:     RemoveUnusedTablesOutOfFrom().
    '*
    '* Назначение:  Возвращает оптимизированный вариант оператора FROM для SQL-выражения SELECT, 
    '*              в котором присутствует фраза LEFT OUTER JOIN, без использованных таблиц.
    '* 
    '* Замечание 1:  !!! НЕ ИСПОЛЬЗОВАТЬ ДЛЯ ФРАЗ типа:
    '*                               ...
    '*                           INNER JOIN (Table1 INNER JOIN Table2 ON Table1.Field1 = Table2.Field1)
    '*                           ON Table0.Field0 = Table1.Field0
    '*
    '* Замечание 2:  Обрабатывает только внешние фразы JOIN и работает по циклу, то есть, проверяет только таблицы,  
    '*               которые теоретически должны быть удалены, затем если хотя бы одной уже удалено - проверяет следующие этапы.
    '* 
    Private Shared Function RemoveUnusedTablesOutOfFrom(sSelect As String, _
                                                       sFrom As String, _
                                                       sWhere As String, _
                                                       sViewSql As String, _
                                                       Optional bAllowRemoveFromMiddle As _
                                                       Boolean = True _
                                                       ) As String


        '*** One join corresponds to one table.
        Dim sMembersForJoinTablesLeftRight() As String = New String() {}
        '*** If is true then remove table: only in case when a table has no usage at all - and from select expression, and from where expression...
        Dim bRemoveTable As Boolean
        Dim iPos1 As Integer
        Dim iPos2 As Integer
        Dim iLastJoinMemberCount As Integer
        Dim sLastCheckedTable As String
        Dim sLastCheckedTableOwner As String
        '*** Search string on wholeword basis.
        Dim sSearchTable As String
        Dim sSession As String
        Dim sMemberOfJoinTablesLeftRight As String
        Dim sRightPartOfJoinExpressionForm As String
        Dim sLeftPartOfJoinExpressionForm As String
        Dim sFirstJoinTable As String = ""
        Dim sGroupBy As String
        Dim sOrderBy As String
        Dim sHaving As String


        '*** Strip all additional template brackets.
        '***
        sSession = sFrom
        ' Spacing is normalised and square brackets are removed so that members and table names
        ' match textually. As a result, the rebuilt FROM has no brackets. A single pass turns four
        ' spaces into two.
        sSession = Replace(sSession, " = ", "=")
        sSession = Replace(sSession, "  ", " ")
        sSession = RemoveSubstrs(sSession, False, "[", "]")

        ' These tails are taken from the original text and serve only as extra places where a
        ' table counts as used. Only GROUP BY is re-appended at the end.
        sGroupBy = AfterSubstrRev(sFrom, " GROUP BY ")
        sOrderBy = AfterSubstrRev(sFrom, " ORDER BY ")
        sHaving = AfterSubstrRev(sFrom, " HAVING ")


        ' The value -1 means no JOIN was found, and 429 then returns sFrom unchanged.
        iLastJoinMemberCount = -1

        ' The loop handles at most 100 JOIN keywords.
        For iPos1 = 0 To 99 ' !!!

            ' iPos2 starts at 0, so the first search begins at position 1. The search ignores
            ' case, and each later search starts just past the previous match.
            iPos2 = InStr(iPos2 + 1, sSession, " JOIN ", vbTextCompare)

            If iPos2 > 0 Then

                sMemberOfJoinTablesLeftRight = ""
                sLastCheckedTable = ""
                sLeftPartOfJoinExpressionForm = ""
                sRightPartOfJoinExpressionForm = ""

                '*** Get part with joins on table BEFORE the considered table.
                '***

                sMemberOfJoinTablesLeftRight = Trim(Left(sSession, iPos2 - 1))

                '*** Get the considered and Joined table as it is written in
                '*** its SQL-unit (i.e. with "AS <Alias>" or without it)
                '*** as well as the table on which it joins.
                '***
                sLastCheckedTable = Trim(Mid(sSession, iPos2 + 1))

                '*** Join attribute can be not in the beginning: for example "SELECT..."
                '*** or after a part with joins on table BEFORE the considered table:
                '*** for example: /... ...\ JOIN...
                '***
                If EndsWithAny(sMemberOfJoinTablesLeftRight, _
                    New String() {" LEFT", " RIGHT", " FULL", " INNER"}) Then
                    ' The LEFT, RIGHT, FULL or INNER word before JOIN becomes part of this member. This
                    ' lets the member be removed or re-attached as one unit.
                    sLeftPartOfJoinExpressionForm = AfterSubstrRev(sMemberOfJoinTablesLeftRight, " ")
                ElseIf EndsWithAny(sMemberOfJoinTablesLeftRight, _
                    New String() {" LEFT OUTER", " RIGHT OUTER", " FULL OUTER"}) Then
                    sLeftPartOfJoinExpressionForm = AfterSubstrRev(Left(sMemberOfJoinTablesLeftRight, _
                        Len(sMemberOfJoinTablesLeftRight) - 6), " ") & " OUTER"
                End If

                sRightPartOfJoinExpressionForm = sLeftPartOfJoinExpressionForm & " " & _
                    sLastCheckedTable
                iLastJoinMemberCount = iLastJoinMemberCount + 1
                ReDim Preserve sMembersForJoinTablesLeftRight(iLastJoinMemberCount)
                sMembersForJoinTablesLeftRight(iLastJoinMemberCount) = sRightPartOfJoinExpressionForm


                '*** Get the first table of the FROM clause.
                '***
                If iPos1 = 0 Then
                    ' Only on the first JOIN is the text before it taken as the first table. The
                    ' join-type word and any leading "(" are removed, so "(tblA LEFT" gives
                    ' "tblA".
                    sFirstJoinTable = RemoveAllStartSubstrs( _
                        RemoveEndSubstr(sMemberOfJoinTablesLeftRight, _
                            sLeftPartOfJoinExpressionForm, False, True), False, "(")
                End If


                '*** Remove the Join-on part on the previous Join-left table.
                '***
                If iLastJoinMemberCount > 0 Then
                    ' Each member is cut back to the text before the next member. Example: "tblA
                    ' LEFT JOIN tblB ON tblA.k=tblB.k LEFT JOIN tblC ON tblB.m=tblC.m" gives
                    ' member 0 "LEFT JOIN tblB ON tblA.k=tblB.k" and member 1 "LEFT JOIN tblC ON
                    ' tblB.m=tblC.m".
                    sMembersForJoinTablesLeftRight(iLastJoinMemberCount - 1) = _
                        Trim(BeforeSubstr( _
                            sMembersForJoinTablesLeftRight(iLastJoinMemberCount - 1), _
                            sRightPartOfJoinExpressionForm))

                    ' A trailing ")" that closed the previous nested group is dropped. The groups
                    ' are rebuilt at 444, so this parenthesis must not stay inside the member
                    ' text.
                    sMembersForJoinTablesLeftRight(iLastJoinMemberCount - 1) = _
                        Trim(RemoveEndSubstr(sMembersForJoinTablesLeftRight( _
                        iLastJoinMemberCount - 1), ")", False, True))
                End If

            Else

                '*** Нет больше Join'ов, прерываем цикл.
                '***
                Exit For
            End If


        Next


        '*** Theoretical check which table (from back to front) could be absent in a FROM expression.
        '***
        For iPos1 = iLastJoinMemberCount To 0 Step -1


            sRightPartOfJoinExpressionForm = ""
            sLeftPartOfJoinExpressionForm = ""
            sSearchTable = ""
            sLastCheckedTable = ""
            sLastCheckedTableOwner = ""
            bRemoveTable = False


            sRightPartOfJoinExpressionForm = _
                sMembersForJoinTablesLeftRight(iPos1)

            '*** Join attribute can be not in the beginning: for example "SELECT..."
            '*** or after a part with joins on table BEFORE the considered table:
            '*** for example: /... ...\ JOIN...
            '***
            sLeftPartOfJoinExpressionForm = BeforeSubstr( _
                sRightPartOfJoinExpressionForm, "JOIN")


            '*** Take everything after "JOIN".
            '***
            sSearchTable = Trim(BeforePattern( _
                Trim(AfterSubstr( _
                    sRightPartOfJoinExpressionForm, _
                        "JOIN ")), _
                    "[!A-zА-я0-9]", True, 0, 1, True, False))

            sLastCheckedTable = Trim(AfterSubstr( _
                sRightPartOfJoinExpressionForm, sSearchTable))

            ' When the table has an alias, written "AS x" or as a one-letter word, the alias is
            ' searched instead, because the other clauses refer to it.
            If sLastCheckedTable Like "AS *" Or _
                sLastCheckedTable Like "[A-z] *" Then

                sLastCheckedTableOwner = BeforeSubstr(Trim(RemoveStartSubstr( _
                    sLastCheckedTable, "AS ")), " ")

                sSearchTable = sLastCheckedTableOwner

                Debug.Assert(sLastCheckedTableOwner > "")
            End If


            ' A table is removed only when its search word is absent, as a whole word, from the
            ' joined members text and from the select list, WHERE, GROUP BY, ORDER BY and HAVING.
            ' Letters, digits and "_" count as word characters, so "tblB" does not match "tblB2".
            If Not ContainsWholeWord(IxbeVex.MArraysAndCollections.MyJoin( _
                sMembersForJoinTablesLeftRight, " ", iPos1), sSearchTable, _
                True, "[!A-zА-я0-9_]") Then

                '*** Любая из таблиц запроса с вложениями в FROM (например тип:
                '***
                '*** table1 LEFT JOIN (Table2 LEFT JOIN Table3 ON Table2.Field2 = Table3.Field2)
                '*** ON table1.Field1 = Table3.Field3
                '***
                '*** может подлежать удалению, если её поля не участвуют в SQL-выражениях SELECT, WHERE etc.
                '***
                If Not ContainsWholeWord(sSelect, sSearchTable, True, "[!A-zА-я0-9_]") Then
                    If Not ContainsWholeWord(sWhere, sSearchTable, True, "[!A-zА-я0-9_]") Then
                        If Not ContainsWholeWord(sGroupBy, sSearchTable, True, "[!A-zА-я0-9_]") Then
                            If Not ContainsWholeWord(sOrderBy, sSearchTable, True, "[!A-zА-я0-9_]") Then
                                If Not ContainsWholeWord(sHaving, sSearchTable, True, "[!A-zА-я0-9_]") Then
                                    bRemoveTable = True
                                End If
                            End If
                        End If
                    End If
                End If


            End If


            '*** Clear this item if necessary.
            '*** (If TRUE then remove this table.)
            '***
            If bRemoveTable Then
                If iPos1 = iLastJoinMemberCount Then
                    ' Members are checked from last to first, and a cleared member contributes no
                    ' text. A table used only by a later join that was already removed can
                    ' therefore go too.
                    sMembersForJoinTablesLeftRight(iPos1) = ""
                Else
                    Debug.Assert(Day(Now) = 21) ' !!! для дебага
                    ' The last member can always be cleared. Earlier members are cleared only when
                    ' bAllowRemoveFromMiddle is set, which is the default.
                    If bAllowRemoveFromMiddle Then
                        sMembersForJoinTablesLeftRight(iPos1) = ""
                    End If
                End If
            End If


        Next


        sSession = ""
        If iLastJoinMemberCount = -1 Then
            sSession = sFrom
            GoTo ExitFunction
        End If

        For iPos1 = 0 To iLastJoinMemberCount
            sRightPartOfJoinExpressionForm = _
                sMembersForJoinTablesLeftRight(iPos1)

            If sRightPartOfJoinExpressionForm > "" Then
                If sSession = "" Then
                    sSession = Trim(sFirstJoinTable & " " & _
                        sRightPartOfJoinExpressionForm)
                Else
                    ' For the non-MsSql dialect, the result so far is wrapped before each further
                    ' join, for example "(tblA LEFT JOIN tblB ON ...) LEFT JOIN tblC ON ...". The
                    ' MsSql dialect gets a flat chain.
                    If Not MApp.g_oConfig.MsSqlCurrent Then
                        sSession = Parentheses(sSession) & " " & _
                            sRightPartOfJoinExpressionForm
                    Else
                        sSession = sSession & " " & _
                            sRightPartOfJoinExpressionForm
                    End If
                End If
            End If
        Next
        ' When every join was removed, only the first table remains.
        If sSession = "" Then
            sSession = sFirstJoinTable
        End If
ExitFunction:

        '*** Remove unnecessary parentheses.
        '***
        Debug.Assert(OpenCloseParenthesisEqual(sSession))
        ' An outer pair is removed only when it is the sole pair of parentheses. Text with nested
        ' groups is left as it is.
        If Left(sSession, 1) = "(" And Right(sSession, 1) = ")" And _
            SubstringCount(sSession, "(") = 1 And _
            SubstringCount(sSession, ")") = 1 _
            Then
            sSession = RemoveParentheses(sSession)
        End If

        ' GROUP BY travels inside the last member's text, so it is cut there and appended once at
        ' the end.
        If sGroupBy > "" Then
            sSession = BeforeSubstrRev(sSession, " GROUP BY ", False, True) & _
                    " GROUP BY " & sGroupBy
        End If

        RemoveUnusedTablesOutOfFrom = sSession

        Debug.Assert(sSession > "")

        End Function ' RemoveUnusedTablesOutOfFrom


    '************
    '* Function:     CDb.GetBaseDbTable()
    '*
    '* Purpose:      For given table returns '[base table]' for 'view', and 'table' for table.
    '*
    Public Shared Function GetBaseDbTable(Optional sDbTableOrView As String = "", _
                                    Optional sViewSql As String = "", _
                                    Optional ByRef sBaseView_out As String = "" _
                                    ) As String

        Dim sBaseDbTable As String


        If Trim(sDbTableOrView) = "" And sViewSql = "" Then
            sBaseDbTable = ""
            GoTo ExitFunction
        End If

        sBaseDbTable = ""

        ' The view SQL takes precedence over the name. A "qdf" table in its FROM is mapped by name
        ' to "tbl", for example "qdfOrders" to "tblOrders", without an existence check.
        If sViewSql > "" Then
            sBaseDbTable = IxbeVex.MSql.GetFromClauseTable(sViewSql, _
                MApp.g_oConfig.MsSqlCurrent)
            If sBaseDbTable Like "qdf*" Then
                sBaseDbTable = "tbl" & Mid(sBaseDbTable, 4)
            End If
        ElseIf sDbTableOrView > "" Then
            sDbTableOrView = IxbeVex.MStrings.RemoveBrackets(sDbTableOrView)

            If sDbTableOrView Like "tbl*" Then
                sBaseDbTable = sDbTableOrView
            ElseIf sDbTableOrView Like "qdf*" Then
                '*** Проверка на наличие одноимённой таблицы. SS-432, SS-573.
                '***
                sBaseDbTable = "tbl" & Mid(sDbTableOrView, 4)
                ' A table named like the view with "tbl" short-circuits here, and sBaseView_out is
                ' left unchanged.
                If DbTableExists(sBaseDbTable, False) Then
                    Return sBaseDbTable
                End If
                '*** / проверка ***

                If sViewSql > "" Then
                    sBaseDbTable = IxbeVex.MSql.GetFromClauseTable(sViewSql, _
                        MApp.g_oConfig.MsSqlCurrent)
                Else
                    sBaseDbTable = GetFromClauseByView(sDbTableOrView, True, sViewSql)
                End If
                ' For view-on-view, at most two further levels are followed, and sBaseView_out
                ' receives the first intermediate view. Deeper chains return a "qdf" name.
                If sBaseDbTable Like "qdf*" Then
                    '*** Имеется View-to-View. Возвращаем базу исходной View, и затем базу этой базы.
                    sBaseView_out = sBaseDbTable
                    sBaseDbTable = GetFromClauseByView(sBaseDbTable)
                    If sBaseDbTable Like "qdf*" Then
                        sBaseDbTable = GetFromClauseByView(sBaseDbTable)
                    End If
                End If
            Else
                ' A name with neither prefix is resolved by its schema type. A view goes one level
                ' through its FROM, and anything else is returned with brackets removed.
                If MAdox.GetTableType(sDbTableOrView, False) = "VIEW" Then
                    sBaseDbTable = GetFromClauseByView(sDbTableOrView)
                Else
                    sBaseDbTable = sDbTableOrView
                End If
            End If
        End If


    ExitFunction:
        Return (sBaseDbTable)

    End Function

    '*************
    '* Функция:     GetPairTable().
    '*
    '* Назначение:  Возвращает базу данных, которая является парой переданной базы
    '*              (tbl... для qdf... и наоборот).
    '*
    Public Shared Function GetPairTable(ByVal sDbTableOrView As String, Optional ByVal bDoExistanceCheck As Boolean = True _
                                 ) As String

        Dim sPairTable As String

        sPairTable = ""
        ' The three-character prefix is swapped, for example "tblOrders" to "qdfOrders". Any other
        ' name gives "".
        If sDbTableOrView Like "tbl*" Then
            sPairTable = "qdf" & Mid(sDbTableOrView, 4)
        ElseIf sDbTableOrView Like "qdf*" Then
            sPairTable = "tbl" & Mid(sDbTableOrView, 4)
        End If
        If bDoExistanceCheck Then
            If Not DbTableExists(sPairTable, False) Then
                sPairTable = ""
            End If
        End If

        Return (sPairTable)

    End Function


    '*************
    '* Функция:     CDb.IsPairTables().
    '*
    '* Назначение:  Проверяет являются ли переданные базы перекрестными парами.
    '*
    Public Shared Function IsPairTables(ByVal sTableOrQdf1 As String, ByVal sTableOrQdf2 As String _
                                 ) As Boolean

        Dim bIsPairTables As Boolean
        Dim sBase1 As String
        Dim sBase2 As String


        sBase1 = GetBaseDbTable(sTableOrQdf1)
        sBase2 = GetBaseDbTable(sTableOrQdf2)
        ' The result is False when either base cannot be resolved. Two equal names and a tbl with
        ' its qdf both count as a pair.
        If sBase1 > "" And sBase2 > "" Then
            bIsPairTables = (sBase1 = sBase2)
        End If

        Return (bIsPairTables)

    End Function

    '*************
    '* Функция:     GetFromClauseByView().
    '*
    '* Назначение:  Возвращает FROM-clause таблицы, на которую 
    '*              указывает переданный View.
    '*
    Public Shared Function GetFromClauseByView(ByVal sView As String, _
                                Optional ByVal bCutOffWhere As Boolean = True, _
                                Optional ByRef sViewSql_out As String = "" _
                                ) As String

        Dim sFromClause As String


        sViewSql_out = GetViewSql(sView, True)

        '*** Get FROM-Clause from SQL.
        '***

        sFromClause = IxbeVex.MSql.GetFromClauseTable(sViewSql_out, MApp.g_oConfig.MsSqlCurrent)

        Return (sFromClause)

    End Function

    ''' <summary>
    ''' Follows the field through views until a "tbl" table is reached, returning "" otherwise.
    ''' Fields containing parentheses are treated as expressions and give "".
    ''' </summary>
    Private Shared Function GetBaseTableOfFieldBySql(sSql As String, _
                    ByVal sField As String, _
                    Optional ByRef sField_out As String = "" _
                    ) As String

        Dim sTable As String
        Dim sView As String
        Dim iCount As Integer


        If sSql = "" Or sField = "" Then
            sTable = ""
            GoTo ExitFunction '***
        End If

        If ContainsAny(sField, True, New String() {"(", ")"}) Then
            sTable = ""
            GoTo ExitFunction '***
        End If

        sView = ""

        ' The cap of 100 levels ends lookups through views that refer to each other.
        For iCount = 0 To 99 ' !!! Для избегания зацикливания.

            sTable = MSql.GetTableOfFieldBySql(sSql, sField, False)


            If sTable Like "tbl*" Then
                sView = sTable
                GoTo LoopExit
            ElseIf sTable Like "qdf*" Then

                sSql = GetViewSql(sTable, True)
            ElseIf sTable = "" Then
                GoTo LoopExit
            End If

        Next

LoopExit:

        GetBaseTableOfFieldBySql = sView

        Exit Function


ExitFunction:

        GetBaseTableOfFieldBySql = sTable

    End Function


    ''' <summary>
    ''' Blanks select-list entries that are not exact column names of the first FROM table.
    ''' Statements that do not start with "SELECT " are returned unchanged.
    ''' </summary>
    Public Shared Function RemoveAbsentFieldsFromSql(sSql As String) As String

        Dim lPos As Integer
        Dim sField As String
        Dim iCount As Integer
        Dim sDbTable As String
        Dim sExistingFields As String
        Dim sFieldsSectionLocal As String
        Dim sFromSectionLocal As String
        Dim sFieldsSectionLocal_2 As String
        Dim sTopLocal As String = ""
        Dim sFieldsArrLocal() As String


        RemoveAbsentFieldsFromSql = sSql


        '*** Обрабатываем только SQL-выражения типа "SELECT ...".
        '***

        If Not IxbeVex.MStrings.StartsWith(sSql, "SELECT ", False) Then
            GoTo ExitFunction
        End If

        ' The statement must contain a FROM that is found here, because an lPos of 0 makes Left
        ' throw.
        lPos = IxbeVex.MSql.GetFromClauseIn(sSql)


        '*** Выделяем части оператора SQL в отдельные строки.
        '***

        sFieldsSectionLocal = Left(sSql, lPos - 1)
        sFromSectionLocal = Mid(sSql, lPos)

        sFieldsSectionLocal = Trim(RemoveStartSubstr(sFieldsSectionLocal, _
            "SELECT "))


        ' Only the first word after FROM, with brackets removed, is checked. Columns of joined
        ' tables are not looked up.
        sDbTable = RemoveBrackets(BeforeSubstr(RemoveStartSubstr(sFromSectionLocal, _
            "FROM "), " "), "[", "]")

        ' TOP n is split off and re-attached, so "TOP 10 A, B" gives "TOP 10" and "A, B".
        If StartsWith(sFieldsSectionLocal, "TOP ", False) Then
            sTopLocal = Trim(Mid(sFieldsSectionLocal, 5))
            sTopLocal = GetStartingIntegerNumber(sTopLocal)
            Debug.Assert(Val(sTopLocal) > 0)
            sTopLocal = "TOP " & sTopLocal
            sFieldsSectionLocal = Trim(RemoveStartSubstr(sFieldsSectionLocal, _
                sTopLocal))
        End If


        sExistingFields = MDatasets.GetFieldsFullStringByDbTable(sDbTable, _
            ";")


        '*** Заполняем массив полей Запроса.
        '***
        sFieldsArrLocal = Split(sFieldsSectionLocal, ",")

        '*** Удаляем недоступные поля.
        '***
        For iCount = 0 To UBound(sFieldsArrLocal)


            sField = Trim(sFieldsArrLocal(iCount))

            ' Wrapping the list in ";" lets the first and last names match too. For example, "A;B"
            ' becomes ";A;B;", which contains ";A;".
            If InStr(1, ";" & sExistingFields & ";", ";" & sField & ";", vbBinaryCompare) > 0 Or _
                InStr(1, ";" & sExistingFields & ";", ";" & RemoveBrackets(sField, "[", "]") & ";", vbBinaryCompare) > 0 Then

                Debug.Assert(True)

                GoTo NextItem_2
            Else
                '*** Оставляем пустые поля.
                sFieldsArrLocal(iCount) = ""
            End If


NextItem_2:


        Next

        sFieldsSectionLocal_2 = IxbeVex.MArraysAndCollections.MyJoin(sFieldsArrLocal, ", ", -1)

        sSql = "SELECT " & IIf(sTopLocal > "", sTopLocal & " ", "") & _
            sFieldsSectionLocal_2 & " " & sFromSectionLocal


        RemoveAbsentFieldsFromSql = sSql

ExitFunction:


    End Function
#End Region

#End Region

End Class ' CDb
