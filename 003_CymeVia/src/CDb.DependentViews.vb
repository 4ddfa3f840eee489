' Gathers shared helpers that read the SQL text of saved database views. DeleteFieldFromAllViews
' goes through a delimited list of views, each with its base table and SQL. For each view it
' chooses the column name to remove, hands the removal to DeleteFieldFromView and deletes the
' matching tblSettings rows. GetDependentViews and FillOtherFieldInfo get view SQL from
' GetViewSql, then search it or parse it for table and join names. BuildUpdateClause reshapes a
' WHERE filter built from a one-row field list into an UPDATE statement, and SpellNumberEx picks
' spelling arguments from a type keyword.
Partial Public Class CDb

    Private Shared _ViewsFullLine As String

    ''' <summary>
    ''' Удаление поля во всех представлениях БД, в которых оно используется
    ''' </summary>
    ''' <param name="sDbTable"></param>
    ''' <param name="sField"></param>
    ''' <param name="sExcepDbTable"></param>
    ''' <returns>Число представлений, из которых удалено поле</returns>
    ''' <remarks></remarks>
    Public Shared Function DeleteFieldFromAllViews(ByVal sDbTable As String, ByVal sField As String, _
        Optional ByVal sExcepDbTable As String = "") As Integer
        Dim sViewsLine As String, aView() As String, i As Integer
        Dim sView As String
        Dim sBaseDbTable As String, iRowsAffected As Integer, sSql As String
        Dim bOkDeleteCurrentField As Boolean

        ' With a closed connection the function returns at once, and its result keeps the default
        ' 0.
        If Con.State = ConnectionState.Closed Then Exit Function

        ' ViewsFullLine holds rows separated by ROWD, and each row holds columns separated by
        ' COLD. Column 0 is the view name, column 5 its base table and column 6 its SQL.
        sViewsLine = ViewsFullLine

        If sViewsLine > "" Then
            ' sBaseDbTable is compared only with the table that GetBaseTableOfFieldBySql reports,
            ' in the branch for views not based on sDbTable.
            sBaseDbTable = GetBaseDbTable(sDbTable) 'убираем протокол или путь к БД
            aView = Split(sViewsLine, ROWD)

            For i = 0 To UBound(aView)
                Dim sSqlOriginal As String, sOtherTable_out As String
                Dim sField_out As String, sBaseTable As String, sFromClauseTable As String

                ' These locals are declared inside the loop without initializers, so VB would
                ' carry their values over from the previous view; each one is reset here.
                sView = ""
                sSqlOriginal = ""
                sBaseTable = ""
                sFromClauseTable = ""
                sOtherTable_out = ""
                sField_out = ""
                bOkDeleteCurrentField = False

                Dim aViewCols() As String = Split(aView(i), COLD)
                Debug.Assert(UBound(aViewCols) = 6)
                sView = aViewCols(0)
                sSqlOriginal = aViewCols(6)
                Debug.Assert(sSqlOriginal Like "SELECT*")
                sBaseTable = aViewCols(5)
                sFromClauseTable = IxbeVex.MSql.GetFromClauseTable(sSqlOriginal, MApp.g_oConfig.MsSqlCurrent)

                ' The excepted view and rows with an empty name are skipped, so they add nothing
                ' to the count.
                If sView > "" And sView <> sExcepDbTable Then

                    'в запросе могут участвовать таблицы как базовой, так и другого имени
                    If sBaseTable = sDbTable Or sFromClauseTable = sDbTable Then
                        ' The view loses sField if it exposes that column or its SQL has the form
                        ' sDbTable.sField. If the SQL only has sBaseTable.sField, sField_out stays
                        ' empty and the view is left unchanged.
                        If FieldExistsInDbTable(sView, sField) Then
                            sField_out = sField
                        ElseIf IxbeVex.MStrings.ContainsWholeWord(sSqlOriginal, sDbTable & "." & sField) Then
                            sField_out = sField 'Таблица = базовой
                        ElseIf IxbeVex.MStrings.ContainsWholeWord(sSqlOriginal, sBaseTable & "." & sField) Then
                            'если в этом запросе таблица базовой не является, но является добавленной,
                            'то ничего не надо предпринимать.
                        End If
                    Else
                        ' In other views the field must appear as a whole word. It is removed only
                        ' if GetBaseTableOfFieldBySql assigns it to sBaseDbTable or cannot assign
                        ' it to any table. For example, Price assigned to tblGoods while
                        ' sBaseDbTable is tblProducts leaves the view untouched.
                        If IxbeVex.MStrings.ContainsWholeWord(sSqlOriginal, sField) Then 'Если есть удаляемое поле в представлении
                            sOtherTable_out = GetBaseTableOfFieldBySql(sSqlOriginal, sField)

                            If sOtherTable_out = sBaseDbTable Then
                                sField_out = sField 'Таблица = базовой
                            ElseIf sOtherTable_out = "" Then
                                sField_out = sField
                            End If
                        ElseIf IxbeVex.MStrings.ContainsWholeWord(sSqlOriginal, sField & "Calc") Then
                            sOtherTable_out = GetBaseTableOfFieldBySql(sSqlOriginal, sField & "Calc")

                            If sOtherTable_out = sBaseDbTable Or sOtherTable_out = "" Then
                                Debug.Assert(IxbeVex.MStrings.EqualsAny(sView, "qdfProductsHistory", _
                                    "qdfStoresState", "qdfStoresStateWithReserve"))

                                sField_out = sField & "Calc"
                            ElseIf sOtherTable_out = "" Then
                                sField_out = sField & "Calc"
                            End If
                        ElseIf IxbeVex.MStrings.ContainsWholeWord(sSqlOriginal, sDbTable & "." & sField) Then
                            'Оставляем в покое представление
                        End If
                    End If

                    If sField_out > "" Then
                        bOkDeleteCurrentField = DeleteFieldFromView(sView, sField_out)

                        Debug.Assert(bOkDeleteCurrentField Or IxbeVex.MStrings.StartsWith(sSqlOriginal, "SELECT * ", False))

                        ' The settings rows are cleared when DeleteFieldFromView succeeds or when
                        ' the SQL starts with "SELECT * ". For view qdfStoresState and field Qty
                        ' the pattern is '%qdfStoresState.Qty.%'.
                        If bOkDeleteCurrentField Or IxbeVex.MStrings.StartsWith(sSqlOriginal, "SELECT * ", False) Then
                            'Удаляем признак сворачиваемости поля представления
                            sSql = "DELETE FROM tblSettings WHERE SettingName LIKE " & _
                                    IxbeVex.MStrings.Quotes("%" & sView & "." & sField_out & ".%")
                            MDatasets.ExecSqlQuery(sSql, , , iRowsAffected)
                        End If
                    End If

                    ' Only a successful DeleteFieldFromView adds 1. A "SELECT * " view whose
                    ' settings were cleared without a successful removal is not counted.
                    DeleteFieldFromAllViews = DeleteFieldFromAllViews + IIf(bOkDeleteCurrentField, 1, 0)
                End If
            Next

        End If

    End Function

    ''' <summary>
    ''' Получает множество зависимых представлений от БД-таблицы.
    ''' </summary>
    ''' <param name="sDbTable">БД-таблица</param>
    ''' <returns>Имена представлений через запятую</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDependentViews(ByVal sDbTable As String) As String
        Dim sView As String, sSql As String, i As Integer, aView() As String
        Dim sSqlAllViews As String, sDependentViews As String = ""

        ' A blank table name returns "" without reading any view.
        If Trim(sDbTable) = "" Then Return ""

        ' The names come back separated by spaces, which suits Split's default delimiter on the
        ' next line.
        sSqlAllViews = GetDbTablesLine(False, True, False, False, " ")
        aView = Split(sSqlAllViews)

        For i = 0 To UBound(aView)
            sView = aView(i)
            sSql = GetViewSql(sView, True)

            ' The table's own entry is skipped so that it does not list itself.
            If sView <> sDbTable Then
                ' The test is a whole-word text match on the SQL, so any mention of the name
                ' counts, not only one in a FROM clause.
                If IxbeVex.MStrings.ContainsWholeWord(sSql, sDbTable) Then
                    ' Names are joined with ", ", for example "qdfA, qdfB".
                    sDependentViews = IIf(sDependentViews > "", sDependentViews & ", ", "") & sView
                End If
            End If
        Next

        Return sDependentViews

    End Function

    ''' <summary>
    ''' Chooses the SpellNumber or SpellDate arguments from sSpellType after one leading "_" is
    ''' removed and the rest is lowercased. An unknown type returns "".
    ''' </summary>
    Public Shared Function SpellNumberEx(ByVal sAmount As String, Optional ByVal sSpellType As String = "") As String

        Dim sNumeralOK As String = ""
        Dim sLev1 As String, sLev2 As String

        Select Case LCase(IxbeVex.MStrings.RemoveStartSubstr(sSpellType, "_"))
            ' An empty type defaults to currency spelling, with unit forms read from global
            ' constants and Russian rouble/kopeck defaults.
            Case "прописью", "spell", ""
                sLev1 = GetGlobalConstant("CURRENCY_LEVEL1", "рубль,рубля,рублей")
                sLev2 = GetGlobalConstant("CURRENCY_LEVEL2", "копейка,копейки,копеек")
                sNumeralOK = IxbeVex.MWords.SpellNumber(sAmount, True, True, sLev1, sLev2, False)
            ' Differs from the default case only in the last SpellNumber argument.
            Case "spellmoney"
                sLev1 = GetGlobalConstant("CURRENCY_LEVEL1", "рубль,рубля,рублей")
                sLev2 = GetGlobalConstant("CURRENCY_LEVEL2", "копейка,копейки,копеек")
                sNumeralOK = IxbeVex.MWords.SpellNumber(sAmount, True, True, sLev1, sLev2, True)
            Case "spellnumber"
                ' ",," passes three empty unit forms, so the number is spelled without units.
                sNumeralOK = IxbeVex.MWords.SpellNumber(sAmount, False, False, ",,", ",,", False)
            Case "spellnumberint"
                ' Only the text before the first comma or dot is spelled, so "12,50" becomes "12".
                sNumeralOK = IxbeVex.MWords.SpellNumber(IxbeVex.MStrings.BeforeAnySubstr(sAmount, True, ",", "."), False, False, ",,", ",,", False)
            Case "spellmeter", "spellmeters"
                ' Each unit string gives the three Russian word forms, in the order used after 1,
                ' after 2–4 and after 5 or more.
                sNumeralOK = IxbeVex.MWords.SpellNumber(sAmount, False, True, "метр,метра,метров", ",,", False)
            Case "spellsquaremeter", "spellsquaremeters"
                sNumeralOK = IxbeVex.MWords.SpellNumber(sAmount, False, True, "квадратный метр,квадратных метра,квадратных метров", ",,", False)
            Case "spellcubicmeter", "spellcubicalmeter", "spellcubicmeters", "spellcubicalmeters"
                sNumeralOK = IxbeVex.MWords.SpellNumber(sAmount, False, True, "кубический метр,кубических метра,кубических метров", ",,", False)
            Case "spelldate", "spelldatefull"
                ' CDate parses with the current culture and throws on text that is not a date.
                sNumeralOK = IxbeVex.MSpell.SpellDate(CDate(sAmount), False)
            Case "spelldateshort"
                sNumeralOK = IxbeVex.MSpell.SpellDate(CDate(sAmount), True)
        End Select

        Return sNumeralOK

    End Function

    ''' <summary>
    ''' Составляет условие update-клаузы для таблицы из строки параметров диалоговой формы добавления или обновления.
    ''' </summary>
    ''' <param name="dtFieldsList">используется, только если содержит одну строку</param>
    ''' <param name="sDbTable"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function BuildUpdateClause(ByVal dtFieldsList As DataTable, ByVal sDbTable As String) As String

        Dim sBaseDbTable As String, sFilters As String = "", sUpdateClause As String = ""

        ' A missing or empty table returns "" instead of a statement.
        If dtFieldsList Is Nothing OrElse dtFieldsList.Rows.Count = 0 Then Return ""

        sBaseDbTable = GetBaseDbTable(sDbTable, , )

        ' With more than one row sFilters stays "", and that empty value is passed to
        ' GetFiltersWhere.
        If dtFieldsList.Rows.Count = 1 Then
            ' Turns the single row into a filter string using "~" and "|" as separators.
            sFilters = IxbeVex.MDatasets.GetFullStringByDataTable(dtFieldsList, "~", "|", "", True)
        End If

        sUpdateClause = MDatasets.GetFiltersWhere(sFilters, sBaseDbTable, True, "")

        ' GetFiltersWhere returns "0 = 1" when it cannot build a valid condition, and that case is
        ' raised as a type mismatch.
        If sUpdateClause = "0 = 1" Then
            Err.Raise(-1, , "Несоответствие типов полей!")
        End If

        ' A FORMAT(...) condition becomes the field that GetStartingFieldInExp takes from the text
        ' after "FORMAT(", followed by " = " and the text after the first "=". Any other
        ' conditions are dropped.
        If UCase(sUpdateClause) Like "*FORMAT*" Then
            sUpdateClause = IxbeVex.MWords.GetStartingFieldInExp(IxbeVex.MStrings.AfterSubstr(sUpdateClause, "FORMAT(")) & " = " & _
                Trim(IxbeVex.MStrings.AfterSubstr(sUpdateClause, "="))
        End If

        ' These replacements turn WHERE syntax into SET syntax, so "A = 1 AND B IS NULL" becomes
        ' "A = 1, B = NULL".
        sUpdateClause = Replace(sUpdateClause, " AND ", ", ")
        sUpdateClause = Replace(sUpdateClause, " IS ", " = ")
        sUpdateClause = "UPDATE " & IxbeVex.MStrings.Brackets(sBaseDbTable) & " SET " & sUpdateClause

        Return sUpdateClause

    End Function

    ''' <summary>
    ''' Возвращает число полей таблицы
    ''' </summary>
    ''' <param name="sDbTable"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function TableFieldsCount(ByVal sDbTable As String) As Integer
        Dim sFields As String

        ' Fields come back joined by ";", so the count is separators plus one. "Id;Name;Price"
        ' gives 3, and an empty line leaves the result at 0.
        sFields = GetFieldsLine(sDbTable, ";", False)

        If sFields > "" Then
            TableFieldsCount = IxbeVex.MStrings.SubstringCount(sFields, ";") + 1
        End If

    End Function

    ''' <summary>
    ''' возвращает информацию для создания связи по полю связанной таблицы
    ''' </summary>
    ''' <param name="sView">имя view</param>
    ''' <param name="sField">имя поля</param>
    ''' <param name="sOtherTable_out">joined id table</param>
    ''' <param name="sOtherTableField_out">joined table field name</param>
    ''' <param name="sForeignKey_out">current key</param>
    ''' <param name="sOtherTableKey_out">mirror key</param>
    ''' <remarks></remarks>
    Public Shared Sub FillOtherFieldInfo(ByVal sView As String, ByVal sField As String, ByRef sOtherTable_out As String, _
        ByRef sOtherTableField_out As String, ByRef sForeignKey_out As String, ByRef sOtherTableKey_out As String)
        Dim aView() As String
        Dim i As Integer
        Dim sSql As String, sFields As String = ""
        Dim sFrom As String = "", sFromJoined As String = ""
        Dim sWhere As String = ""

        ' On empty SQL the ByRef outputs keep whatever values the caller passed in.
        sSql = GetViewSql(sView, True)
        If sSql = "" Then Exit Sub

        ' Splits the SQL into its select list, FROM part and WHERE part; only sFields and sFrom
        ' are used afterwards.
        IxbeVex.MSql.ParseSql(sSql, sFields, sFrom, sWhere, "", "", "", "", 0, True)

        If Not IxbeVex.MStrings.EqualsAny(("SELECT " & sFields & " FROM " & sFrom) & IIf(sWhere > "", " WHERE " & sWhere, ""), _
            IxbeVex.MStrings.RemoveAllBrackets(sSql), Replace(IxbeVex.MStrings.RemoveAllBrackets(sSql), "  ", " ")) Then
            Debug.Assert(True)
        End If

        aView = Split(sFields, ",")

        For i = 0 To UBound(aView)
            aView(i) = Trim(aView(i))

            'Текущее поле присутствует в view
            If (aView(i) = sField Or aView(i) Like "* AS " & sField Or aView(i) Like "*." & sField) AndAlso _
                (aView(i) Like "*.* AS " & sField Or aView(i) Like "*." & sField) Then
                aView(i) = IxbeVex.MStrings.BeforeSubstr(aView(i), " AS ")
                ' The table part is the text before "." and after a "(", which lets a function
                ' call wrapped around the column be skipped.
                sOtherTable_out = IxbeVex.MStrings.AfterSubstr(IxbeVex.MStrings.BeforeSubstr(aView(i), "."), "(", False, 1, True)
                ' A one-letter name in the range a-z is taken as an alias. The word before " alias
                ' " in the full SQL, minus any trailing " AS", gives the real name; in "JOIN
                ' qdfStock AS s" the alias s resolves to qdfStock.
                If sOtherTable_out Like "[a-z]" Then 'подчиненное представление
                    sFromJoined = sOtherTable_out
                    sOtherTable_out = Trim(IxbeVex.MStrings.BeforeSubstrRev(sSql, " " & sOtherTable_out & " ", True, False))
                    If IxbeVex.MStrings.EndsWith(sOtherTable_out, " AS", False) Then
                        sOtherTable_out = IxbeVex.MStrings.RemoveEndSubstr(sOtherTable_out, " AS", False, True)
                    End If
                    sOtherTable_out = IxbeVex.MWords.GetEndingWord(sOtherTable_out)
                End If
                ' The column name is the text after "." and before any ")".
                sOtherTableField_out = IxbeVex.MStrings.BeforeSubstr(IxbeVex.MStrings.AfterSubstr(aView(i), "."), ")")
                ' Only the first matching item is used. If no item matches, sOtherTable_out keeps
                ' its incoming value for the join search below.
                Exit For
            End If
        Next

        ' Spaces around "=" are removed so the join condition becomes one token that ends at the
        ' next space or ")".
        sFrom = Replace(sFrom, " = ", "=")

        If sFromJoined = "" Then
            ' Takes the ON condition after " JOIN table ON ". For "tblOrders.GoodsId=tblGoods.Id"
            ' the foreign key is GoodsId and the other table's key is Id, each read after its dot.
            sFrom = IxbeVex.MStrings.BeforeNearestSubstr(IxbeVex.MStrings.AfterSubstr(sFrom, " JOIN " & sOtherTable_out & " ON "), True, ")", " ")
            sForeignKey_out = IxbeVex.MStrings.AfterSubstr(IxbeVex.MStrings.BeforeSubstr(sFrom, "="), ".", False, 1, True)
            sOtherTableKey_out = IxbeVex.MStrings.AfterSubstr(IxbeVex.MStrings.AfterSubstr(sFrom, "="), ".", False, 1, True)
        Else
            ' For an alias, the search is for " alias ON " because the JOIN is followed by the
            ' real name and then the alias.
            sFrom = IxbeVex.MStrings.BeforeNearestSubstr(IxbeVex.MStrings.AfterSubstr(sFrom, " " & sFromJoined & " ON "), True, ")", " ")
            sForeignKey_out = IxbeVex.MStrings.AfterSubstr(IxbeVex.MStrings.BeforeSubstr(sFrom, "="), ".", False, 1, True)
            sOtherTableKey_out = IxbeVex.MStrings.AfterSubstr(IxbeVex.MStrings.AfterSubstr(sFrom, "="), ".", False, 1, True)
        End If

    End Sub

End Class
