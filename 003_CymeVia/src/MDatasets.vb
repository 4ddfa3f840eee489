Imports System.Web
Imports System.Web.HttpContext

Partial Public Module MDatasets

    ' Выбирает информацию из вьюшки с учётом правил доступа. Этот метод можно применять ТОЛЬКО для выборки записей из вьюх!!!
    ' Если table указывает на проц, то непонятно, как выявлять и убирать последние пробелы в проце.
    ' Если table указывает на таблицу, то в части заддания количества полей при SELECT в ПРОИЗВОЛЬНОЙ таблице
    '           и при SubTable вроде нужно учитывать, что первое поле строки полей - это ID.
    Public Function GetTableDataset(ByVal sDbTable As String _
                                        , ByVal sFields As String _
                                        , ByVal sSort As String _
                                        , ByVal sFilters As String _
                                        , ByVal iPageIndex As Integer _
                                        , ByVal iPageSize As Integer _
                                        , ByVal sProcedure As String _
                                        , ByVal sKeyField As String _
                                        , ByVal sKeyFieldValue As String _
                                        , ByVal bChooseMode As Boolean _
                                        , Optional ByRef iRecordCount_out As Integer = 0 _
                                        ) As DataSet
        ' On Error Resume Next means any failing statement is skipped and the next one runs, so
        ' later steps see whatever values their variables already held. A missing session value or
        ' settings table therefore does not stop the method, and it still returns whatever DsGrid
        ' holds.
        On Error Resume Next
        Dim DsGrid As DataSet = Nothing
        Dim MTableSettings As DataTable = Nothing

        ' User permissions
        Dim iUserID As Integer
        Dim sUserRole As String
        Dim sUserIdOrRole As String
        Dim sUserIdentifier As String
        Dim bPermissionsByRoles As Boolean

        Dim sSQL As String
        Dim sAllFields As String
        Dim sFrom As String = ""
        Dim sReadKey As String
        Dim sReadValue As String
        Dim sToolbarFullString As String
        Dim sDbTablesFullLine As String
        Dim sFieldsOnFormItem As String
        Dim iFoundFldPos As Integer
        Dim iMaxColNumToShow As Integer = 0
        Dim sColVisible As String = ""
        Dim sVisibleDelim As String = ""
        Dim iColumnCount As Integer
        Dim i As Integer
        Dim sGridColOrder As String
        Dim sGridColOrderOK As String
        Dim sDelim As String
        Dim iColOrderExistingCount As Integer
        Dim SSubTables As String()
        Dim iNecessaryColumns As Integer
        Dim iFieldNum As Integer
        Dim sFieldName As String
        Dim sFieldType As String
        Dim bShowField As Boolean
        Dim iFieldNecessaryCount As Integer
        Dim sLeftPanelFilters As String
        Dim sFilterDateValueString As String
        Dim sGridColBackColors As String = ""
        Dim sGridColForeColors As String = ""
        Dim sSubDbTables As String = ""
        Dim SubTables As String()
        Dim iSubDbTableNum As Integer
        Dim sSubTable As String
        Dim SSubTablesInPanel As String()
        Dim sSubTableName As String
        Dim sBaseTable As String
        Dim sFieldAccessRestrictions As String
        Dim sWhereFilters As String = ""
        Dim sWhereBase As String = ""
        Dim sWhere As String = ""
        Dim sSortOrder As String = ""
        Dim sFieldWithNO As String = ""
        Dim sFieldsWithNO As String
        Dim sColDelim As String
        Dim asColVisible As String()
        Dim iColNum As Integer
        Dim sFieldCaption As String
        Dim sFieldEnd As String = ""
        Dim sFieldsFullStr As String = ""
        Dim sTotalsLine As String
        Dim sSubTableSort As String = ""
        Dim iPageFirstRecNum As Integer
        Dim sRowFilter As String

        ' 1. General preparations
        ' User data for permissions
        iUserID = Current.Session("UserID")
        sUserRole = Current.Session("UserRole")
        sUserIdOrRole = Current.Session("UserIdOrRole")
        sUserIdentifier = Current.Session("UserIdentifier")
        bPermissionsByRoles = Current.Session("PermissionsByRoles")

        ' A per-table row filter, such as one stored under "tblX.RowFilter", is applied to the
        ' table's DefaultView after loading. It does not change the SQL.
        sRowFilter = Current.Session(sDbTable + ".RowFilter")
        If sRowFilter > "" Then
            sRowFilter = sRowFilter
        End If

        ' With the FORMULA: prefix, the text after its eight characters is used as the whole
        ' query. For example, "FORMULA:SELECT * FROM t" gives "SELECT * FROM t". The settings,
        ' filters and permissions steps below are all skipped, and sDbTable becomes whatever
        ' GetFromClauseTable returns for the original string.
        If IxbeVex.MStrings.StartsWith(sDbTable, "FORMULA:", False) Then
            sSQL = Trim(Mid(sDbTable, 9))
            sDbTable = IxbeVex.MSql.GetFromClauseTable(sDbTable, CDb.MsSqlCurrent)
        Else

            ' On Load, the stored sort replaces the incoming one and is cached in the session
            ' under the same key. On SortCommand, the incoming sort is persisted so the next Load
            ' picks it up.
            If sProcedure = "Load" Then
                sReadKey = IxbeVex.MGrid.GetKeyForSort(sUserIdOrRole, sDbTable, bChooseMode, "")
                sReadValue = CDb.ReadDbSetting(sReadKey, "", Nothing, Nothing, False, False, False)
                sSort = sReadValue
                Current.Session(sReadKey) = sReadValue
            ElseIf sProcedure = "SortCommand" Then
                sReadKey = IxbeVex.MGrid.GetKeyForSort(sUserIdOrRole, sDbTable, bChooseMode, "")
                CDb.WriteDbSetting(sReadKey, sSort, "", 0)
            End If

            Debug.Assert(sProcedure >= "")
            ' 2. Заполнение структуры данных для просмотра записей БД
            ' 2.1. Поля, необходимые для просмотра таблицы данных, и сформированные в FieldsString

            DsGrid = CDb.GetTableSettings(sDbTable, sUserIdOrRole, bChooseMode)
            MTableSettings = DsGrid.Tables("tblSettings")

            ' Keys take the form role-or-user, table, setting name. For example, "5" and "tblX"
            ' give "5.tblX.ToolbarFullString". All later settings reads use this pattern with
            ' MTableSettings as the source.
            sReadKey = sUserIdOrRole & "." & sDbTable & ".ToolbarFullString"
            sToolbarFullString = CDb.ReadDbSetting(sReadKey, "", Nothing, MTableSettings, False, False, False)

            HttpContext.Current.Session(sReadKey) = sToolbarFullString
            sDbTablesFullLine = CType(Current.Session("DbTablesFullLine"), String)
            sFieldsOnFormItem = ""
            If sDbTable = "qdfPayments" Then
                Debug.Assert(True)
            End If
            ' The "<~>table<|>" form is tried first so that a table whose name ends another
            ' table's name does not match. The bare "table<|>" form is only a fallback.
            sFieldsOnFormItem = IxbeVex.MStrings.AfterSubstr(sDbTablesFullLine, "<~>" & sDbTable & "<|>", False, 1, False, False, 1, 0)
            If sFieldsOnFormItem > "" Then
                Debug.Assert(True)
            Else
                sFieldsOnFormItem = IxbeVex.MStrings.AfterSubstr(sDbTablesFullLine, sDbTable & "<|>", False, 1, False, False, 1, 0)
            End If
            If sFieldsOnFormItem > "" Then
                ' Whatever follows the next "<|>" is cut off, leaving only the form's field list.
                ' If "<|>" is missing or at position 1, the text is kept as found.
                iFoundFldPos = InStr(sFieldsOnFormItem, "<|>")
                If iFoundFldPos <= 1 Then
                    Debug.Assert(True)
                Else
                    sFieldsOnFormItem = IxbeVex.MStrings.BeforeSubstr(sFieldsOnFormItem, "<|>", False, 1, True, True, False, iFoundFldPos)
                End If
                ' Fields on the form are separated by ";". For example, "Name;Date;Sum" gives 3.
                ' This number is compared with the order's entry count when deciding whether
                ' fields missing from the form are shown.
                iMaxColNumToShow = IxbeVex.MStrings.SubstringCount(sFieldsOnFormItem, ";", False, Nothing) + 1
            End If

            ' 2.1.2. Visibility
            sReadKey = sUserIdOrRole & "." & sDbTable & ".GridColVisible"
            sColVisible = CDb.ReadDbSetting(sReadKey, "", Nothing, MTableSettings, False, False, False)
            ' A leading "ID=0" is rewritten to "ID=1", so the ID column is never stored as hidden
            ' at the front of the list.
            If IxbeVex.MStrings.StartsWith(sColVisible, "ID=0", False) Then sColVisible = IxbeVex.MStrings.ReplaceStartSubstr(sColVisible, "ID=0", "ID=1", True)
            sVisibleDelim = IxbeVex.MStrings.GetDelimSemicolonOrSpace(sColVisible, ";")
            ' Each entry has the form name=flag, so counting "=" gives the column count. For
            ' example, "ID=1;Name=1;Sum=0" gives 3.
            iColumnCount = IxbeVex.MStrings.SubstringCount(sColVisible, "=", False, Nothing)
            i = IxbeVex.MStrings.SubstringCount(sColVisible, "=1", False, Nothing)
            Debug.Assert(i >= 0)

            ' 2.1.3. Order
            ' read the order
            sReadKey = sUserIdOrRole & "." & sDbTable & ".GridColOrder"
            sGridColOrder = CDb.ReadDbSetting(sReadKey, "", Nothing, MTableSettings, False, False, False)

            ' A stored order is checked against the visibility list. When visibility lists more
            ' columns, the fields from the form list that are not in the order are appended with
            ' new positions. When no order is stored, the form's field list itself, split on ";",
            ' serves as the order.
            If sGridColOrder > "" Then
                ' check the order
                sGridColOrderOK = IxbeVex.MStrings.EnumByFullString(sGridColOrder, ", ", True, sVisibleDelim)
                sDelim = IxbeVex.MStrings.GetDelim(sGridColOrderOK, "~")
                ' Entries are counted as delimiters plus one. For example, "ID~Name~Sum" gives 3.
                iColOrderExistingCount = IxbeVex.MStrings.SubstringCount(sGridColOrderOK, sDelim, False, Nothing) + 1
                If Not iColumnCount = iColOrderExistingCount Then
                    Debug.Assert(True)
                    If iColumnCount > iColOrderExistingCount Then
                        sGridColOrder = AddAbsentFields(sGridColOrder, sFieldsOnFormItem, ";")
                        sGridColOrderOK = sGridColOrder

                    ElseIf iColumnCount < iColOrderExistingCount Then
                        Debug.Assert(True Or Day(Now) = 11)
                    End If
                End If
            Else
                sGridColOrderOK = sFieldsOnFormItem
                sDelim = ";"
            End If

            If sGridColOrderOK = "" Then
                Debug.Assert(True)
            Else
                ' Формируется sFields, считая, что в БД вносится ТОЛЬКО перечень полей через запятую и разделённый только пробелами
                sFields = ""
                sDelim = IxbeVex.MStrings.GetDelim(sGridColOrderOK, "~")
                ' Each order entry is reduced to its name before "=". Whether the field is shown
                ' depends on the following rules. With no form list, every field is shown. A field
                ' on the form is shown when its "=1" flag is present, or when there is no
                ' visibility string at all. A field not on the form is shown only when the form's
                ' field count differs from the number of order entries.
                SSubTables = Split(sGridColOrderOK, sDelim)
                iNecessaryColumns = UBound(SSubTables)
                For iFieldNum = 0 To iNecessaryColumns
                    sFieldName = ""
                    sFieldType = ""
                    bShowField = False

                    sFieldName = Trim(SSubTables(iFieldNum))
                    sFieldName = IxbeVex.MStrings.BeforeSubstr(sFieldName, "=", False, 1, True, True, False, 0)
                    If sFieldsOnFormItem = "" Then
                        bShowField = True
                    ElseIf sFieldsOnFormItem = "" Then
                        bShowField = True
                    ElseIf IxbeVex.MStrings.ContainsWholeWord(sFieldsOnFormItem, sFieldName, False, "[!A-zА-я0-9_]", 0, "", "") Then ' поле входит в список предустановленных полей в форме
                        If sColVisible > "" Then
                            If IxbeVex.MStrings.ContainsWholeWord(sColVisible, sFieldName & "=1", False, "[!A-zА-я0-9_]", 0, "", "") Then
                                bShowField = True
                            End If
                        Else
                            Debug.Assert(True)
                            bShowField = True
                        End If
                    Else
                        Debug.Assert(True)
                        ' iNecessaryColumns is an upper bound, so one is added. For example, with
                        ' 4 order entries and 3 form fields, 3 ≠ 4, and the extra field is shown.
                        If iMaxColNumToShow <> (iNecessaryColumns + 1) Then
                            bShowField = True
                        End If
                    End If

                    If bShowField Then
                        ' Fields are joined with ", ", which is the format later used directly in
                        ' the SELECT list.
                        sFields = IIf(sFields > "", sFields & ", ", "") & sFieldName
                    End If
                Next iFieldNum

                ' iFieldNecessaryCount contains quantity of FIELDS necessary to produce SQL and at a creation of columns of table in viewing database data
                iFieldNecessaryCount = IxbeVex.MStrings.SubstringCount(sFields, ", ", False, Nothing)

                Debug.Assert(sFields > "")

            End If

            ' Filters fall back from the parameter to the session and then to the stored filters.
            ' Stored filters are cached in the session so the next call finds them there.
            If sFilters = "" Then
                sFilters = Current.Session(sDbTable & ".Filters")
            End If
            If sFilters = "" Then
                sFilters = CDb.GetFilters(sDbTable, iUserID)
                If sFilters > "" Then
                    Current.Session(sDbTable & ".Filters") = sFilters
                End If
            End If
            sReadKey = sUserIdOrRole & "." & sDbTable & ".LeftPanelFilters"
            sLeftPanelFilters = CDb.ReadDbSetting(sReadKey, "", Nothing, MTableSettings, False, False, False)
            ' The setting starts with "1" and one more character, and field names follow from
            ' position 3, separated by "~". For example, "1|OrderDate~Client" gives OrderDate and
            ' Client. Each field is added to sFields when missing so the WHERE clause can use it.
            If Left(sLeftPanelFilters, 1) = "1" Then
                SSubTables = Split(Mid(sLeftPanelFilters, 3), "~")
                For iFieldNum = 0 To UBound(SSubTables)
                    sFieldName = SSubTables(iFieldNum)
                    sFieldType = CDb.GetFieldType(sDbTable, sFieldName, False, False)
                    If Not IxbeVex.MStrings.ContainsWholeWord(sFields, sFieldName, False, "[!A-zА-я0-9_]", 0, "", "") Then
                        sFields = IIf(sFields > "", sFields & ", ", "") & sFieldName
                    End If
                    If iFieldNum = 0 Then
                        ' Only the first left-panel field gets a default filter, and only if it is
                        ' a date type or its name ends with "Date". The filter form is
                        ' "1|AND||field|=|dd.MM.yyyy|", which sets equality to today.
                        If IxbeVex.MDatasets.DateTimeFieldType(sFieldType) Or IxbeVex.MStrings.Likes(sFieldName, "*Date", False) Then
                            If sFilters = "" Then
                                sFilters = "1|AND||" & sFieldName & "|=|" & Format(Now, "dd.MM.yyyy") & "|"
                            Else
                                ' A stored single equality on that field, with no "~", is moved
                                ' forward to today. Its date has no time part, so even today's
                                ' value is below Now and is rewritten to the same text.
                                If IxbeVex.MStrings.StartsWith(sFilters, "1|AND||" & sFieldName & "|=|", False) And Not IxbeVex.MStrings.Contains(sFilters, "~", False, 0) Then
                                    ' Вычисляется только в случае отсутствия оговорок о фильтре с промежутками
                                    sFilterDateValueString = IxbeVex.MStrings.AfterAndBeforeSubstr(sFilters, "|=|", "|", True, False, False, True, 1, "")
                                    If CDate(sFilterDateValueString) < Now Then
                                        sFilters = "1|AND||" & sFieldName & "|=|" & Format(Now, "dd.MM.yyyy") & "|"
                                        Current.Session(sDbTable & ".Filters") = sFilters
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If

            ' A1. Calculating a total SQL query
            sReadKey = sUserIdOrRole & "." & sDbTable & ".GridColBackColors"
            sGridColBackColors = CDb.ReadDbSetting(sReadKey, "", Nothing, MTableSettings, False, False, False)
            sReadKey = sUserIdOrRole & "." & sDbTable & ".GridColForeColors"
            sGridColForeColors = CDb.ReadDbSetting(sReadKey, "", Nothing, MTableSettings, False, False, False)

            ' An empty sort falls back to the stored per-user sort key that GetKeyForSort builds.
            If sSort = "" Then
                sReadKey = IxbeVex.MGrid.GetKeyForSort(sUserIdOrRole, sDbTable, bChooseMode, "")
                sSort = CDb.ReadDbSetting(sReadKey, "", Nothing, MTableSettings, False, False, False)
            End If

            ' Set the order to show the database fields if KeyField is not among fields of a table
            If IxbeVex.MStrings.ContainsWholeWord(sFields, sKeyField, False, "[!A-zА-я0-9_]", 0, "", "") Then
            ElseIf sFields = "" Then
            Else
                sFields = sKeyField & ", " & sFields
            End If

            ' Reading for subtables of the second level
            sSubDbTables = CDb.GetSubTables(sUserIdOrRole, sDbTable, False, MTableSettings)
            If sSubDbTables > "" Then
                SubTables = Split(sSubDbTables, "~")
                For iSubDbTableNum = 0 To UBound(SubTables)

                    sSubTable = SubTables(iSubDbTableNum)
                    SSubTablesInPanel = Split(sSubTable, "|")
                    sSubTableName = SSubTablesInPanel(0)
                    sFieldName = SSubTablesInPanel(4)

                    ' Проверка наличия поля в списке полей для просмотра
                    If Not IxbeVex.MStrings.ContainsWholeWord(sFields, sFieldName, False, "[!A-zА-я0-9_]", 0, "", "") And sFields > "" Then
                        sFields = sFields & ", " & sFieldName
                    End If

                    ' Считывание настроек аналогично тому, как это делается для основной таблицы
                    ' А вообще здесь другая "таблица". Можно ли её как-то отсюда выделить?
                    sReadKey = sUserIdOrRole & "." & sSubTableName & ".ToolbarSubFullString"
                    ' MTableSettings is not passed here, since these keys belong to the subtable,
                    ' not to the main table.
                    sToolbarFullString = CDb.ReadDbSetting(sReadKey, "", Nothing, Nothing, False, False, False)

                    ' The key is constructed out of s1 & ".ToolbarSubFullString" in the end of a procedure
                    HttpContext.Current.Session(sReadKey) = sToolbarFullString
                Next
            End If

            ' 2.3. Формирование строки sSQL. В ней данные будут ОТБИРАТЬСЯ (при использовании стандартной процедуры) с учётом правил доступа
            ' к записи
            sAllFields = "SELECT " & IIf(sFields > "", sFields, "*")

            sFrom = " FROM " & sDbTable

            sBaseTable = CDb.GetBaseDbTable(sDbTable, "", "")
            ' Record permissions, filter conditions and the empty base condition are joined with "
            ' AND ". A zero UserID replaces the whole condition with "ID = 0".
            sFieldAccessRestrictions = MPermissions.GetRecordsPermissionsOnView(sUserIdOrRole, sDbTable, sBaseTable)
            sWhereFilters = GetFiltersWhere(sFilters, sDbTable, False, "")
            sWhere = IxbeVex.MSql.ConcatenateExpressions(sFieldAccessRestrictions, sWhereFilters, sWhereBase, "", "", " AND ", True)
            If iUserID = 0 Then
                sWhere = "ID = 0"
            End If

            sSortOrder = IIf(sSort > "", " ORDER BY " & sSort, "")
            ' CONSTRUCT WHOLE QUERY
            sSQL = sAllFields & sFrom & IIf(sWhere > "", " WHERE " & sWhere, "") & sSortOrder
            ' End of sSQL string calculation
            ' ---------------------------------------------
        End If

        '-----------------------------------------------------------------------------------------
        ' Reading the resulting DataSet
        '-----------------------------------------------------------------------------------------

        If sDbTable = "qdfMain" Then
            Debug.Assert(True)
        End If
        ' The grid table is requested under the name sDbTable. If it is not present afterwards and
        ' a field list was used, each occurrence of that list's text in the SQL becomes "*" and
        ' the query is run again.
        DsGrid = GetDataSetBySql(sSQL, Nothing, Nothing, False, True, True, DsGrid, sDbTable, sUserIdOrRole, True, sFieldWithNO, False, True)

        If DsGrid.Tables.Contains(sDbTable) Then
            ' The count covers every loaded row, because RowFilter only narrows DefaultView and
            ' not Rows.
            iRecordCount_out = CType(DsGrid.Tables(sDbTable).Rows.Count, Integer)
            If sRowFilter > "" Then
                DsGrid.Tables(sDbTable).DefaultView.RowFilter = sRowFilter
            End If
        Else
            If sFields > "" Then
                sSQL = Replace(sSQL, sFields, "*")
                DsGrid = GetDataSetBySql(sSQL, Nothing, Nothing, False, True, True, DsGrid, "", sUserIdOrRole, True, sFieldWithNO, False, True)
            End If
        End If

        ' SQL, WHERE and the filter condition are kept in the session for later requests on the
        ' same table.
        HttpContext.Current.Session("SQL") = sSQL
        HttpContext.Current.Session("WHERE") = sWhere
        HttpContext.Current.Session(sDbTable & ".FiltersWhere") = sWhereFilters

        ' 3. Заполнение вспомогательных свойств DsGrid таблицы

        If DsGrid Is Nothing Then Return DsGrid
        If DsGrid.Tables.Count = 0 Then Return DsGrid

        ' 3.2. Formation of ExtendedProperties for "DgGrid.Tables(TargetTable)"

        IxbeVex.MArraysAndCollections.WriteExtendedProperty(DsGrid.Tables(sDbTable), "SQL", sSQL, False)
        IxbeVex.MArraysAndCollections.WriteExtendedProperty(DsGrid.Tables(sDbTable), "WHERE", sWhere, False)

        IxbeVex.MArraysAndCollections.WriteExtendedProperty(DsGrid.Tables(sDbTable), "GridColBackColors", sGridColBackColors, True)
        IxbeVex.MArraysAndCollections.WriteExtendedProperty(DsGrid.Tables(sDbTable), "GridColForeColors", sGridColForeColors, True)

        ' Если ключевое поле не задано, то им считается первое поле таблицы

        If sKeyField = "" Then
            ' This default is only visible inside this method after this point. It does not change
            ' the key column already placed into the SELECT.
            sKeyField = DsGrid.Tables(sDbTable).Columns(0).ColumnName
        End If

        ' If sColVisible = "" then values of sColOrder should be treated one more time as order
        '       can be given behind visibility.
        If sColVisible = "" Then
            ' When visibility is still unknown, it is taken from GetGridColVisible for the user
            ' ID. Failing that, it is built from the loaded columns with the suffix "=1 ".
            sColVisible = CDb.GetGridColVisible(CType(iUserID, String), sDbTable, "", False, True, "")
        End If

        If sColVisible = "" Then
            sColVisible = IxbeVex.MDatasets.EnumDataTableFields(DsGrid.Tables(sDbTable), "=1 ", True, -1, "", "", True, 0)
        End If
        If sColVisible > "" Then
            sFieldsWithNO = IxbeVex.MArraysAndCollections.ReadExtendedProperty(DsGrid.Tables(sDbTable), "FieldsWithNO", False)

            ' If only attributes are set, the order of elements coincides with an order in Implode on sFields.
            ' It is necessary to correct implode for a case implode is not executed, only attributes are set.

            sColDelim = IxbeVex.MStrings.GetDelimSemicolonOrSpace(sColVisible, ";")
            asColVisible = Split(sColVisible, sColDelim)

            ' Each visibility entry produces "name|caption|flag", and the entries are joined with
            ' "~". For example, "Sum=1" becomes "Sum|<caption>|<flag>", where the flag is the
            ' value after "=" passed through CBoolPS and MyAbs as text.
            For iColNum = 0 To UBound(asColVisible)
                sSubTable = ""
                sFieldName = ""
                sFieldCaption = ""
                sFieldEnd = ""

                sFieldName = IxbeVex.MStrings.BeforeSubstr(asColVisible(iColNum), "=", False, 1, True, True, False, 0)
                sFieldEnd = CType(IxbeVex.MNumbers.MyAbs(IxbeVex.MNumbers.CBoolPS(IxbeVex.MStrings.AfterSubstr(asColVisible(iColNum), "=", False, 1, False, False, 1, 0))), String)

                ' Если поле присутствует, то будет установленно его заголовок. Если нет, то перед отображением
                '       в DsGrid.ExtendedProperties его заголовок будет установлен
                If DsGrid.Tables(sDbTable).Columns.Contains(sFieldName) Then
                    ' Loaded columns supply their own Caption. Fields absent from the table get
                    ' theirs from GetFieldCaption instead.
                    sFieldCaption = DsGrid.Tables(sDbTable).Columns(sFieldName).Caption
                Else
                    sFieldCaption = CDb.GetFieldCaption(sDbTable, sFieldName, True)
                    ' If sFieldName is among FieldsWithNO, then sFieldEnd will be set to "9"

                    If "|" + sFieldsWithNO + "|" Like "*|" & sFieldName & "|*" Then
                        sFieldEnd = "9"
                    End If
                End If

                ' Название colHeader
                sSubTable += sFieldName

                sSubTable += IIf(sSubTable > "", "|", "") & sFieldCaption
                sSubTable += IIf(sSubTable > "", "|", "") & sFieldEnd

                sFieldsFullStr = IIf(sFieldsFullStr > "", sFieldsFullStr & "~", "") & sSubTable

            Next
        Else
            Debug.Assert(True)
        End If

        ' ExtendedProperties.Add fails if the key already exists, and that error is then skipped
        ' because of On Error Resume Next. The session copy is written either way.
        DsGrid.Tables(sDbTable).ExtendedProperties.Add("FieldsFullString", sFieldsFullStr)
        HttpContext.Current.Session(sDbTable & ".FieldsFullString") = sFieldsFullStr

        ' Filters are saved on every call except Load, which only restores state.
        If sProcedure <> "Load" Then
            CDb.SaveFilters(sDbTable, CType(iUserID, String), sFilters)
        End If

        ' An existing TotalsLine property is kept, so only the first value computed for this table
        ' is stored.
        sTotalsLine = CDb.GetTotalsLine(sDbTable, sSQL, False)
        If DsGrid.Tables(sDbTable).ExtendedProperties.ContainsKey("TotalsLine") Then
            Debug.Assert(True)
        Else
            DsGrid.Tables(sDbTable).ExtendedProperties.Add("TotalsLine", sTotalsLine)
        End If

        ' In choose mode, no detail data is loaded.
        If bChooseMode Then
            Debug.Assert(True)
        Else

            ' * *******************************************************
            ' * Upper part of a Master-Detail reading starts here


            ' Call of GetSubTablesDataSet is necessary only when the table, not the process is being read
            ' but if sSubTableSort = "OK" so necessary table is read calling GetSubTablesDataSet same as it occurs in a case of call
            ' of a procedure from a form sample.
            If sProcedure Like "SubTableSort_*" Then
                ' "SubTableSort_" has 13 characters, so the rest is the subtable sort. For
                ' example, "SubTableSort_OK" gives "OK".
                sSubTableSort = Mid(sProcedure, 14)
            End If

            If IsNumeric(sKeyFieldValue) = False AndAlso Len(sKeyFieldValue) > 0 Then
                Debug.Assert(True)
            End If

            ' Setting the default value of sKeyFieldValue if nothing is transferred to this
            If sKeyFieldValue = "" And DsGrid.Tables(sDbTable).Rows.Count > 0 Then
                ' When no key value is given, the master row is the first row of the current page.
                ' For example, page size 20 and index 2 give row 40. If that is past the end, row
                ' 0 is used, and its first column gives the key value.
                iPageFirstRecNum = (iPageSize * iPageIndex)
                If iPageFirstRecNum >= DsGrid.Tables(sDbTable).Rows.Count Then iPageFirstRecNum = 0
                sKeyFieldValue = IxbeVex.MNumbers.GetValid(DsGrid.Tables(sDbTable).Rows(iPageFirstRecNum).Item(0), "", False)
            End If

            If Not IsNumeric(sKeyFieldValue) Then
                Debug.Assert(True)
            End If

            If sKeyFieldValue > "" Then
                If sSubDbTables > "" Then
                    ' Detail tables for the chosen master key are loaded into the same DsGrid only
                    ' when subtables are configured.
                    DsGrid = CDb.GetSubTablesDataSet(sUserIdOrRole, iUserID, sDbTable, sKeyFieldValue, sSubTableSort, DsGrid, sSubDbTables)
                End If
            Else
                Debug.Assert(True)
            End If
        End If

        Debug.Assert(Not DsGrid Is Nothing)
        GetTableDataset = DsGrid
    End Function

    ''' <summary>
    ''' Appends to the order string each ";"-separated field not already present as a whole word,
    ''' numbering new entries on from the order's trailing integer. For example, "ID=1;Name=2" with
    ''' "ID;Name;Sum" gives "ID=1;Name=2;Sum=3". The field list is always split on ";", while sDelim
    ''' is only used for joining. An empty order starts at 0, so the result begins with sDelim.
    ''' </summary>
    Private Function AddAbsentFields(sGridColOrder As String, sAllFields As String, Optional ByVal sDelim As String = ";")
        Dim iPosNo As Integer = 0
        Dim asFields() As String
        Dim i As Integer
        Dim iFieldsUbound As Integer
        Dim sField As String

        Select Case sGridColOrder
            Case ""
            Case Else : iPosNo = IxbeVex.MStrings.GetEndingIntegerNumber(sGridColOrder, False)
        End Select

        asFields = Split(sAllFields, ";")
        iFieldsUbound = UBound(asFields)
        For i = 0 To iFieldsUbound
            sField = asFields(i)
            If IxbeVex.MStrings.ContainsWholeWord(sGridColOrder, sField, False, "[!A-zА-я0-9_]", 0, "", "") Then
                Debug.Assert(True)

            Else
                iPosNo += 1
                sGridColOrder = sGridColOrder & sDelim & sField & "=" & iPosNo
            End If
        Next
        Return sGridColOrder
    End Function
End Module
