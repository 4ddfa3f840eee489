' Renames and drops columns of database tables while keeping dependent view SQL and stored
' settings in step, and also provides small field helpers and the reading and saving of global
' constants. RenameField adds the new column and rewrites views that reference the old one. It
' then copies the data and calls DropColumn, which collects views over the table, drops the column
' and repairs each view through DeleteFieldFromView when its SQL no longer validates. After the
' schema change, rows in tblSettings are rewritten wherever the old field appears in SettingName
' or in SettingValue. GetGlobalConstants and UpdateGlobalConstants share one "Constants" setting,
' stored as "~"-separated "name|value" pairs and turned into a two-column DataTable.
Imports System.Data
Imports System.Data.OleDb
Imports IxbeVex.MDatasets
Imports IxbeVex.MStrings
Imports IxbeVex.MWords
Imports IxbeVex.MSql

Partial Public Class CDb


    '----------------------------------------------------------------------
    Public Shared Function RenameField(ByVal sDbTable As String, ByVal sOldFieldName As String, ByVal sNewFieldName As String, ByVal sFieldCaption As String, _
                             Optional ByVal sMyFieldType As String = "Текстовый", _
                             Optional ByVal sLookups As String = "", Optional ByVal sLookupsTable As String = "", Optional ByVal sLookupsTableField As String = "", _
                             Optional ByVal sFormula As String = "", _
                             Optional ByVal sOtherTable As String = "", Optional ByVal sOtherTableField As String = "", _
                             Optional ByVal sForeignKey As String = "", Optional ByVal sOtherTableKey As String = "", Optional ByVal bOtherTableFieldInput As Boolean = False, _
                             Optional ByVal bRequired As Boolean = False, Optional ByVal bConfidential As Boolean = False, _
                             Optional ByVal bDropDownList As Boolean = False, Optional ByVal bAddIntoList As Boolean = False, Optional ByVal sMultipleCheckDelim As String = "", _
                             Optional ByVal iUnique As Integer = 0, _
                             Optional ByVal sLinkButton As String = "", Optional ByVal bWrapText As Boolean = False) As Boolean
        ' Renames a column of the table behind sDbTable and carries the rename into views and
        ' settings rows that refer to it. sMyFieldType sets the type of the new column. Any error
        ' jumps to the handler at the end, which logs it, and the function then returns the
        ' Boolean default False, because Return True is never reached.
        On Error GoTo ErrorHandler

        ' An empty table name or old field name leaves the function with its default result False,
        ' before anything is changed.
        If sDbTable = "" Or sOldFieldName = "" Then Exit Function

        ' Calculated fields are refused outright and nothing is altered.
        If IxbeVex.MDatasets.IsCalcField(sOldFieldName) Then
            Debug.Assert(True)
            Return False
        End If

        Dim a_sQueries(-1) As String, a_sViews(-1) As String

        Dim bFieldRenamedInViews As Boolean
        Dim i As Integer

        ' sDbTable may be a view, but the column lives in its base table, and that table is the
        ' one altered. The old column's ordinal position is read now because it is lost once the
        ' column is dropped; it is restored for the new column further down.
        Dim sBaseTableOfField As String = GetBaseDbTable(sDbTable, "", "")
        Dim iFieldPosition As Integer = GetFieldOrdinalPosition(sBaseTableOfField, sOldFieldName)

        ' The new column is created first so the old data can be copied into it before the old
        ' column goes. If creation fails, nothing has been touched yet.
        If Not AddFieldByQuery(sBaseTableOfField, sNewFieldName, sMyFieldType) Then
            Exit Function
        End If

        ' All table and view names are joined by spaces and split back into an array, so that each
        ' object's SQL can be scanned in turn.
        Dim sDbTablesFullLineWoViews As String = GetDbTablesLine(False, True, False, False, " ")
        Dim a_sDbTables As String()
        a_sDbTables = Split(sDbTablesFullLineWoViews, " ")
        Dim iViewTablesCount As Integer = -1

        Dim iViewSqlPosition As Integer
        Dim sNewViewSql As String = ""

        For i = 0 To UBound(a_sDbTables)
            iViewSqlPosition = 0
            bFieldRenamedInViews = False
            Dim sOneDbTable As String = ""
            Dim sViewSql As String = ""
            sOneDbTable = a_sDbTables(i)

            sViewSql = GetViewSql(sOneDbTable, True, "")

            Dim sBeforeFirst As String, sBeforeLast As String, sAfterFirst As String
            Dim sTableOfField As String

            ' Only SQL that names the base table or sDbTable as a whole word is examined for this
            ' field; everything else is left alone.
            If ContainsAnyWholeWord(sViewSql, False, sBaseTableOfField, sDbTable) Then

                If ContainsWholeWord(sViewSql, sOldFieldName, False, "[!A-zА-я0-9_]", 0, "", "") Then

                    Do
                        ' The search restarts one character past the last hit, or past the inserted
                        ' name after a replacement. The loop ends only
                        ' when no further whole-word match is found.
                        iViewSqlPosition = GetWholeWordIn(sViewSql, sOldFieldName, iViewSqlPosition + 1)

                        If iViewSqlPosition <= 0 Then
                            Exit Do
                        End If
                        ' The text before the hit decides whether this occurrence belongs to the
                        ' renamed table. Brackets are stripped before the checks, so
                        ' "[tblX].[Qty]" is treated like "tblX.Qty".
                        sBeforeFirst = Left(sViewSql, iViewSqlPosition - 1)
                        sBeforeLast = Right(RemoveAllBrackets(sBeforeFirst), 1)
                        sAfterFirst = Mid(sViewSql, iViewSqlPosition + Len(sOldFieldName))
                        ' A qualified reference "table.field" is renamed only when its qualifier
                        ' is the base table or sDbTable. A same-named field of another joined
                        ' table is stepped over.
                        If EndsWith(RemoveAllBrackets(sBeforeFirst), ".", False) Then
                            sTableOfField = GetEndingWord(Trim(RemoveEndSubstr(RemoveAllBrackets(sBeforeFirst), ".", False, True)), "", "", "")
                            If sTableOfField = sBaseTableOfField Or sTableOfField = sDbTable Then
                                Debug.Assert(Not sAfterFirst Like "[A-zА-я0-9_]")  '  it could be letter "I" in ".[InvoiceItemDbTable]"
                                sViewSql = sBeforeFirst & sNewFieldName & sAfterFirst
                                bFieldRenamedInViews = True
                                ' Moves the position to the last character of the inserted name,
                                ' so the next search begins right after it. Example: a hit at 20
                                ' with "Qty" replaced by "Quantity" gives 20 + 8 - 1 = 27, and the
                                ' search resumes at 28.
                                iViewSqlPosition = iViewSqlPosition + Len(sNewFieldName) - 1
                            Else
                                iViewSqlPosition = iViewSqlPosition + Len(sOldFieldName)
                            End If
                        ElseIf EndsWithAny(RemoveAllBrackets(sBeforeFirst), " ", ",") Then
                            Debug.Assert(Not sAfterFirst Like "[A-zА-я0-9_]")
                            sViewSql = sBeforeFirst & sNewFieldName & sAfterFirst
                            bFieldRenamedInViews = True
                            iViewSqlPosition = iViewSqlPosition + Len(sNewFieldName) - 1
                        Else
                            ' Otherwise, when the view's FROM table is one of the two tables, only
                            ' the first bracketed "[old]" in the whole SQL is replaced on this
                            ' pass. The search then continues from the current position.
                            If IxbeVex.MStrings.Contains(sViewSql, "[" & sOldFieldName & "]", False, 0) Then
                                If EqualsAny(GetFromClauseTable(sViewSql, MApp.g_oConfig.MsSqlCurrent), sBaseTableOfField, sDbTable) Then
                                    sViewSql = Replace(sViewSql, "[" & sOldFieldName & "]", "[" & sNewFieldName & "]", 1, 1)
                                    bFieldRenamedInViews = True
                                Else
                                    iViewSqlPosition = iViewSqlPosition + Len(sOldFieldName)
                                End If
                            End If
                        End If
                    Loop While 1 > 0

                End If
                ' Changed views are collected together with their new SQL and written only after
                ' every object has been scanned.
                If bFieldRenamedInViews Then
                    iViewTablesCount = iViewTablesCount + 1
                    ReDim Preserve a_sViews(iViewTablesCount)
                    a_sViews(iViewTablesCount) = sOneDbTable
                    ReDim Preserve a_sQueries(iViewTablesCount)
                    a_sQueries(iViewTablesCount) = sViewSql

                    Debug.Assert(Not sViewSql Like "*[A-zА-я0-9]FROM*")

                End If
            End If
        Next

        If iViewTablesCount > -1 Then
            For i = 0 To UBound(a_sViews)
                ' The views are saved before the old column is dropped, so when DropColumn scans
                ' views over this table they already use the new name.
                SetViewSql(a_sViews(i), a_sQueries(i))
            Next
        End If

        If Not IxbeVex.MDatasets.IsCalcField(sOldFieldName) Then
            ' Copies each row's value from the old column into the new one in a single UPDATE.
            ' This has to run before DropColumn, which destroys the old data.
            sNewViewSql = "UPDATE " & Brackets(sBaseTableOfField, "[", "]") & " SET " & Brackets(sNewFieldName, "[", "]") & " = " & Brackets(sOldFieldName, "[", "]")
            ExecSqlQuery(sNewViewSql, Nothing, Nothing, 0, False, "", False, "", False, False, False, "", "", False)
            If FieldHasIndex(sBaseTableOfField, sOldFieldName) Then
                DeleteIndex(sBaseTableOfField, sOldFieldName)
            End If
            DropColumn(sBaseTableOfField, sOldFieldName)
            ' Column order is restored only for the non-MS SQL database, through DAO, using the
            ' position read before the new column was added.
            If Not MApp.g_oConfig.MsSqlCurrent Then
                SetFieldOrdinalPositionByDAO(sBaseTableOfField, sNewFieldName, iFieldPosition, DbName, DbPassword)
            End If
        End If

        Dim sMsg As String

        Dim dtTSettings As DataTable
        Dim sSettingName As String
        Dim sSettingValue As String
        Dim sTableOrTypeOfFormat As String = ""
        Dim sNewSettingValue As String
        Dim sNewSqlFormat As String = ""

        '----------------------------------------
        sMsg = "SELECT * FROM tblSettings " & _
                "WHERE SettingName LIKE " & Quotes("%" & sOldFieldName & "%", "'", False, True, "", False)
        dtTSettings = MyOpenDataTable(sMsg, "")
        If IxbeVex.MDatasets.DataTableIsOpen(dtTSettings, True, False, 0) Then
            For i = 0 To dtTSettings.Rows.Count - 1
                sSettingName = ""
                sSettingValue = ""
                sTableOrTypeOfFormat = ""
                sNewSettingValue = ""
                sNewSqlFormat = ""
                sSettingName = dtTSettings.Rows(i)("SettingName").ToString
                sSettingValue = dtTSettings.Rows(i)("SettingValue").ToString

                If ContainsWholeWord(sSettingName, sOldFieldName, True, "[!A-zА-я0-9_]", 0, "", "") Then
                    '!!! В названиях настроек встречается выражение [.Поле=SourceFieldName]  !!!
                    If sSettingName Like "*." & sOldFieldName & "*" Then
                        sTableOrTypeOfFormat = BeforeSubstr(sSettingName, "." & sOldFieldName, False, 1, True, True, False, 0)
                        sTableOrTypeOfFormat = AfterSubstrRev(sTableOrTypeOfFormat, ".", False, True, False, -1, 0)
                    End If
                    If sTableOrTypeOfFormat = sDbTable Or sTableOrTypeOfFormat = sBaseTableOfField Then
                        sNewSettingValue = ReplaceWholeWord(sSettingName, sOldFieldName, sNewFieldName, True, False, 1, "[!A-zА-я0-9_]")
                        If sSettingName <> sNewSettingValue Then
                            ' The rename is skipped when a setting with the new name already
                            ' exists, which keeps SettingName values unique. Such leftovers are
                            ' deleted by the next statement.
                            If Not CBool(ExecSqlQuery("SELECT 1 FROM tblSettings WHERE SettingName = " & Quotes(sNewSettingValue, "'", False, True, "", False), _
                                                      Nothing, Nothing, 0, False, "", False, "", False, False, False, "", "", False)) Then
                                sNewSqlFormat = "UPDATE tblSettings" & _
                                        " SET SettingName = " & Quotes(sNewSettingValue, "'", False, True, "", False) & _
                                        " WHERE SettingName = " & Quotes(sSettingName, "'", False, True, "", False)
                                ExecSqlQuery(sNewSqlFormat, Nothing, Nothing, 0, False, "", False, "", False, False, False, "", "", False)
                            End If
                        End If
                    End If

                End If

            Next i

        End If

        '---------------------------
        sMsg = "DELETE FROM tblSettings" & _
                " WHERE SettingName LIKE " & Quotes("%" & Mid(sBaseTableOfField, 4) & "." & sOldFieldName & ".%", "'", False, True, "", False)
        ExecSqlQuery(sMsg, Nothing, Nothing, 0, False, "", False, "", False, False, False, "", "", False)

        '----------------------------------
        Dim bUpdateSetting As Boolean

        ' Second pass covers rows whose SettingValue mentions the old field, again rechecked as a
        ' whole word.
        sMsg = "SELECT * FROM tblSettings" & _
                " WHERE SettingValue LIKE " & Quotes("%" & sOldFieldName & "%", "'", False, True, "", False)
        dtTSettings = MyOpenDataTable(sMsg, "")
        If IxbeVex.MDatasets.DataTableIsOpen(dtTSettings, True, False, 0) Then
            For i = 0 To dtTSettings.Rows.Count - 1
                sSettingName = ""
                sSettingValue = ""
                sNewSettingValue = ""
                bUpdateSetting = False
                sNewSqlFormat = ""
                sSettingName = dtTSettings.Rows(i)("SettingName").ToString
                sSettingValue = dtTSettings.Rows(i)("SettingValue").ToString
                If ContainsWholeWord(sSettingValue, sOldFieldName, True, "[!A-zА-я0-9_]", 0, "", "") Then
                    ' A value is rewritten when the setting's name refers to sDbTable or to the
                    ' base table as a whole word.
                    If ContainsWholeWord(sSettingName, sDbTable, False, "[!A-zА-я0-9_]", 0, "", "") Or ContainsWholeWord(sSettingName, sBaseTableOfField, False, "[!A-zА-я0-9_]", 0, "", "") Then
                        bUpdateSetting = True
                    Else
                        ' A "*.LookupsTableField" setting whose value is exactly the old field is
                        ' rewritten only if its companion setting, the same name without the
                        ' trailing "Field", names one of the two tables. Example:
                        ' "X.LookupsTableField" = "Qty" is checked against the value of
                        ' "X.LookupsTable".
                        If sSettingName Like "*.LookupsTableField" And sSettingValue = sOldFieldName Then
                            If LikesAny(ReadDbSetting(RemoveEndSubstr(sSettingName, "Field", False, True), "", Nothing, Nothing, False, False, False), True, sDbTable, sBaseTableOfField) Then
                                bUpdateSetting = True
                            End If
                        Else
                            Debug.Assert(Not (ContainsWholeWord(sSettingName, sDbTable, False, "[!A-zА-я0-9_]", 0, "", "") Or ContainsWholeWord(sSettingName, sBaseTableOfField, False, "[!A-zА-я0-9_]", 0, "", "")))
                        End If
                    End If
                End If

                If bUpdateSetting Then
                    ' The whole-word replace leaves longer names that merely contain the old one
                    ' unchanged, such as "QtyTotal" when renaming "Qty".
                    sNewSettingValue = ReplaceWholeWord(sSettingValue, sOldFieldName, sNewFieldName, True, False, 1, "[!A-zА-я0-9_]")
                    If sSettingValue <> sNewSettingValue Then
                        sNewSqlFormat = "UPDATE tblSettings" & _
                                " SET SettingValue = " & Quotes(sNewSettingValue, "'", False, True, "", False) & _
                                " WHERE SettingName = " & Quotes(sSettingName, "'", False, True, "", False)
                        ExecSqlQuery(sNewSqlFormat, Nothing, Nothing, 0, False, "", False, "", False, False, False, "", "", False)
                    End If
                End If

            Next i

        End If


        ' Clears the shared DbTablesFullLine value after the schema change, as DropColumn also
        ' does.
        DbTablesFullLine = ""

        Return True

ErrorHandler:
        ' Logs the error under this function's name; the caller receives False.
        MMisc.ErrorHandler("RenameField", "", "", 0, "")

    End Function


    ' ------------------------------------------------------------------------
    ' Delete a DbTable's field
    ' ------------------------------------------------------------------------
    Public Shared Function DropColumn(ByVal sDbTable As String, ByVal sField As String, _
            Optional ByVal bDeleteIndexIfAny As Boolean = True, Optional ByVal bScanAndCorrectViews As Boolean = True, Optional ByVal sTableType As String = "") As Boolean

        ' Drops a column and then repairs views built on the table. When bDeleteIndexIfAny is set,
        ' the field's index is deleted first.
        If bDeleteIndexIfAny Then
            DeleteIndex(sDbTable, sField)
        End If

        Dim sSql As String
        Dim lRecordsAffected As Integer

        Dim a_sTables(-1), a_sQueries(-1) As String
        Dim i As Integer
        Dim iQuery As Integer

        Dim sDbTablesFullLine As String = ""

        Dim sViewSql As String
        Dim sViewName As String
        Dim sTableOfField As String

        ' When no table type is given, it is looked up. It later becomes the word after ALTER, as
        ' in "ALTER TABLE [tblX] DROP COLUMN [Qty]".
        If sTableType = "" Then
            sTableType = GetTableType(sDbTable, False)
        End If

        ' Views are scanned only when dropping from a real table. a_sQueries is sized to the
        ' object list so its indexes line up with a_sTables.
        If sTableType = "TABLE" And bScanAndCorrectViews Then
            sDbTablesFullLine = GetDbTablesLine(False, True, False, False, " ")
            a_sTables = Split(sDbTablesFullLine, " ")
            ReDim a_sQueries(UBound(a_sTables))

            For i = 0 To UBound(a_sTables)
                sViewName = a_sTables(i)

                ' Only objects whose names start with "qdf" are treated as views. Their SQL is
                ' kept whenever the FROM table is sDbTable, whether or not the field appears, and
                ' is cleared otherwise; other entries stay empty and are skipped later.
                If sViewName Like "qdf*" Then
                    sViewSql = GetViewSql(sViewName, True, "")

                    sSql = GetSelectClause(sViewSql, -1, True)
                    sTableOfField = GetFromClauseTable(sViewSql, MApp.g_oConfig.MsSqlCurrent)

                    If ContainsWholeWord(sViewSql, sField, False, "[!A-zА-я0-9_]", 0, "", "") And sTableOfField = sDbTable Then
                        a_sQueries(i) = sViewSql
                    Else
                        If sTableOfField = sDbTable Then
                            a_sQueries(i) = sViewSql
                        Else
                            a_sQueries(i) = ""
                        End If
                    End If


                End If
            Next

        End If

        ' Drop the column
        If FieldExistsInDbTable(sDbTable, sField, "", "") Then

            ' The column is dropped only if it still exists, so a repeated call does not run an
            ' ALTER against a missing column.
            sSql = "ALTER " & sTableType & " " & Brackets(sDbTable, "[", "]") & _
                    " DROP COLUMN " & Brackets(sField, "[", "]")
            ExecSqlQuery(sSql, Nothing, Nothing, lRecordsAffected, False, "", False, "", False, False, False, "", "", False)
        End If

        DbTablesFullLine = ""

        If bScanAndCorrectViews Then
            If Not a_sTables Is Nothing Then

                For iQuery = 0 To UBound(a_sTables)

                    sViewName = a_sTables(iQuery)
                    sViewSql = a_sQueries(iQuery)

                    ' A kept view is repaired only when its SQL no longer validates after the
                    ' drop. DeleteFieldFromView reads the view again, removes the field and
                    ' returns the new SQL through its last ByRef argument, and that result is
                    ' saved again only if it validates.
                    If sViewSql > "" Then
                        If Not ValidateSql(sViewSql, False) Then
                            DeleteFieldFromView(sViewName, sField, sDbTable, , sViewSql)
                        End If
                        If ValidateSql(sViewSql, False) Then
                            SetViewSql(sViewName, sViewSql)
                        End If
                    End If
                Next
            End If
        End If

        ' Every path that reaches this line returns True.
        Return True
    End Function


    ' ------------------------------------------------------------------------
    ' Remove a deleted field from a view's SQL and save the view
    ' ------------------------------------------------------------------------
    Public Shared Function DeleteFieldFromView(ByVal sView As String, ByVal sDeletedField As String, Optional ByVal sTableOfField As String = "", Optional ByRef sViewSqlWas_out As String = "", Optional ByRef sViewSqlNow_out As String = "") As Boolean

        ' Removes a field from one view's SQL and saves the view if the result validates. Returns
        ' True only when the SQL changed and passed validation. The SQL before and after is handed
        ' back through the ByRef outputs, which stay untouched on an early exit.
        DeleteFieldFromView = False

        If sView = "" Or sDeletedField = "" Then Exit Function

        Dim a_sParts() As String
        Dim bPartChanged As Boolean
        Dim iPart As Integer
        Dim sSqlNow As String = ""

        Dim sSqlWas As String = ""
        Dim sOnePart As String

        sSqlWas = GetViewSql(sView, True, "")
        ' A view that never names the field as a whole word is left as it is, and the function
        ' returns False.
        If Not ContainsWholeWord(sSqlWas, sDeletedField, False, "[!A-zА-я0-9_]", 0, "", "") Then Exit Function

        ' In a UNION query each SELECT is cleaned separately, because every branch must lose the
        ' field to keep the column counts equal. Splitting on "UNION " removes the keyword, and
        ' Join puts " UNION " back between the parts.
        If IxbeVex.MStrings.Contains(sSqlWas, "UNION SELECT ", False, 0) Then

            a_sParts = Split(sSqlWas, "UNION ")
            For iPart = 0 To UBound(a_sParts)
                sOnePart = Trim(a_sParts(iPart))
                sSqlNow = RemoveFieldFromSql(sOnePart, sDeletedField, sTableOfField)
                If sSqlNow <> sOnePart Then
                    a_sParts(iPart) = sSqlNow
                    bPartChanged = True
                End If
            Next

            If bPartChanged Then
                sSqlNow = Join(a_sParts, " UNION ")
            Else
                sSqlNow = sSqlWas
            End If

        Else

            sSqlNow = RemoveFieldFromSql(sSqlWas, sDeletedField, sTableOfField)
            bPartChanged = Not sSqlNow = sSqlWas

        End If

        ' Invalid SQL is never saved; in that case the result is reported as unchanged.
        If ValidateSql(sSqlNow, True) Then
            SetViewSql(sView, sSqlNow)
        Else
            bPartChanged = False
        End If

        sViewSqlWas_out = sSqlWas
        sViewSqlNow_out = sSqlNow

        Return bPartChanged
    End Function

    '----------------------------------------------------------------------
    Public Shared Sub WriteBinaryIntoField(ByVal sDbTable As String, ByVal sField As String, ByVal a_bytData() As Byte, ByVal sKeyField As String, ByVal sKeyFieldValue As String)
        ' Stores a byte array in one field of the row whose key field equals the given value,
        ' through a parameterized UPDATE so the bytes never enter the SQL text. Nothing happens
        ' when either the key field or its value is empty.
        Dim oOleDbCommand As OleDbCommand
        Dim oOleDbParameter As OleDbParameter
        Dim sParameterName As String
        Dim sKeyParameterName As String
        Dim sQuery As String

        If sKeyField = "" Or sKeyFieldValue = "" Then Exit Sub

        sParameterName = "@FieldData"
        sKeyParameterName = "@" & sKeyField & "Key"
        sQuery = "UPDATE " & Brackets(sDbTable, "[", "]") & _
                " SET " & Brackets(sField, "[", "]") & " = " & sParameterName & _
                " WHERE " & Brackets(sKeyField, "[", "]") & " = " & sKeyParameterName

        ' The command runs on the shared Con connection.
        oOleDbCommand = New OleDbCommand(sQuery, Con)

        ' Here we create a variable for a parameter object.
        oOleDbParameter = New OleDbParameter
        oOleDbParameter.ParameterName = sParameterName
        ' LongVarBinary, with Size set to the array length, carries the whole byte array.
        oOleDbParameter.OleDbType = OleDb.OleDbType.LongVarBinary
        oOleDbParameter.Size = a_bytData.Length
        oOleDbParameter.Direction = ParameterDirection.Input
        oOleDbParameter.IsNullable = False
        oOleDbParameter.Precision = CType(0, Byte)
        oOleDbParameter.Scale = CType(0, Byte)
        oOleDbParameter.SourceColumn = ""
        oOleDbParameter.SourceVersion = DataRowVersion.Current
        oOleDbParameter.Value = a_bytData

        ' Add the new parameter to the Parameters collection.
        oOleDbCommand.Parameters.Add(oOleDbParameter)
        ' OleDb binds parameters by position, not by name, so the data parameter must be added
        ' before the key parameter, matching the order of their placeholders in the SQL. The key
        ' value is passed as a string.
        oOleDbCommand.Parameters.AddWithValue(sKeyParameterName, sKeyFieldValue)

        oOleDbCommand.ExecuteNonQuery()

    End Sub

    '----------------------------------------------------------------------
    Public Shared Function FieldContainsOnlyNumerics(ByVal sDbTable As String, ByVal sField As String) As Boolean
        ' Reports whether no value of the field contains a character other than a digit or a dot.
        Dim bValueFound As Boolean
        Dim sSql As String

        ' Appending '' turns each value, numbers included, into text so that LIKE can test it. The
        ' pattern '%[!0-9.]%' matches any value with at least one other character. No matching
        ' row, including an empty table, gives True, and text such as "1.2.3" passes because only
        ' characters are tested.
        sSql = "SELECT 1 FROM " & Brackets(sDbTable, "[", "]") & " WHERE " & Brackets(sField, "[", "]") & " & '' LIKE '%[!0-9.]%'"

        bValueFound = CBool(ExecSqlQuery(sSql, Nothing, Nothing, 0, False, "", False, "", False, False, False, "", "", False))

        Return Not bValueFound = "1"
    End Function


    ' ------------------------------------------------------------------------
    Public Shared Function GetExistentFieldInDbTable(ByVal sDbTable As String, ParamArray a_sFields() As String) As String
        ' Returns the first candidate name, in argument order, that exists as a field of the
        ' table. It returns an empty string when the table name is blank or no candidate exists;
        ' for example, ("tblX", "Name", "Title") returns "Title" when only Title exists.
        If Trim(sDbTable) = "" Then Return ""

        Dim i As Integer
        Dim sField As String
        GetExistentFieldInDbTable = ""

        For i = 0 To UBound(a_sFields)
            sField = a_sFields(i)
            If FieldExistsInDbTable(sDbTable, sField, "", "") Then
                GetExistentFieldInDbTable = sField
                Exit For
            End If
        Next
    End Function

    Public Shared Function GetGlobalConstants(ByVal sUserIdOrRole As String, Optional ByRef dsResult As DataSet = Nothing) As DataSet
        ' Builds the constants table from the "Constants" setting and adds it to dsResult,
        ' creating the DataSet when none is passed. That same DataSet is the return value.
        Dim sWholeSetting As String
        Dim dtConstants As DataTable
        Dim sAdditionalDefaultConstants As String

        sWholeSetting = ReadDbSetting("Constants", "", Nothing, Nothing, False, False, False)

        ' When the setting is empty, a built-in set of organization details is used, such as name,
        ' address, bank and tax data, managers, phone and currency word forms. Each entry is
        ' "NAME|value", and entries are joined with "~".
        If sWholeSetting = "" Then
            sWholeSetting = "НАША_ОРГАНИЗАЦИЯ|ООО ""Пример"""
            sWholeSetting = sWholeSetting & "~НАШ_АДРЕС|000000, г. Примерск, ул. Примерная, 1"
            sWholeSetting = sWholeSetting & "~НАШИ_РЕКВИЗИТЫ|р/с 00000000000000000000 в ПРИМЕР-БАНКЕ, к/с 00000000000000000000, БИК 000000000, ИНН 0000000000, КПП 000000000"
            sWholeSetting = sWholeSetting & "~НАШ_РУКОВОДИТЕЛЬ|Иванов И.И."
            sWholeSetting = sWholeSetting & "~НАШ_ГЛАВНЫЙ_БУХГАЛТЕР|Петрова А.А."
            sWholeSetting = sWholeSetting & "~НАШ_E-MAIL|info@company.example"
            sWholeSetting = sWholeSetting & "~НАШ_ИНН|0000000000"
            sWholeSetting = sWholeSetting & "~НАШ_КПП|000000000"
            sWholeSetting = sWholeSetting & "~НАШ_ОКПО|00000000"
            sWholeSetting = sWholeSetting & "~НАШ_ТЕЛЕФОН|+7 000 0000000"
            sWholeSetting = sWholeSetting & "~НАШ_БАНК|ПРИМЕР-БАНК"
            sWholeSetting = sWholeSetting & "~НАШ_E-КОРСЧЕТ|00000000000000000000"
            sWholeSetting = sWholeSetting & "~НАШ_БИК|000000000"
            sWholeSetting = sWholeSetting & "~ДОЛЖНОСТЬ_РУКОВОДИТЕЛЯ|генеральный директор"
            sWholeSetting = sWholeSetting & "~CURRENCY_LEVEL1|рубль,рубля,рублей"
            sWholeSetting = sWholeSetting & "~CURRENCY_LEVEL2|копейка,копейки,копеек"
        End If
        ' The runtime constants CurrentUser, CurrentUserID, CurrentDb, ConnectionString and
        ' CurrentDate are appended only when "CurrentUser|" is absent, so a saved setting that
        ' already includes them gets no duplicates. Their values are descriptive text only.
        If Not IxbeVex.MStrings.Contains(sWholeSetting, "CurrentUser|", False, 0) Then
            sAdditionalDefaultConstants = "CurrentUser|<заменяется на имя текущего пользователя>"
            sAdditionalDefaultConstants &= "~CurrentUserID|<заменяется на ID текущего пользователя>"
            sAdditionalDefaultConstants &= "~CurrentDb|<заменяется на имя БД>"
            sAdditionalDefaultConstants &= "~ConnectionString|<заменяется на стрку соединения с БД>"
            sAdditionalDefaultConstants &= "~CurrentDate|<заменяется на текущую дату>"
            sWholeSetting = sWholeSetting & "~" & sAdditionalDefaultConstants
        End If
        ' The string is split on "~" into rows and on "|" into the ConstantName and ConstantValue
        ' columns of a table named "Constants".
        dtConstants = IxbeVex.MDatasets.BuildDataTableByFullString(sWholeSetting, "~", "|", "Constants", "ConstantName ConstantValue")
        If dsResult Is Nothing Then
            dsResult = New DataSet
        End If
        dsResult.Tables.Add(dtConstants)

        GetGlobalConstants = dsResult
    End Function

    Public Shared Function UpdateGlobalConstants(ByVal sUserIdOrRole As String, ByRef dtConstants As DataTable) As DataSet
        ' Saves the edited constants table as the "Constants" setting. Returns a DataSet holding
        ' the table plus a "Message" extended property.
        On Error GoTo ErrorHandler

        Dim dsResult As New DataSet
        Dim sFullString As String

        sFullString = IxbeVex.MDatasets.GetFullStringByDataTable(dtConstants, "~", "|", "", True)
        WriteDbSetting("Constants", sFullString, "", 0)
        ' The table is rebuilt from the saved string and handed back through the ByRef argument,
        ' so the caller sees exactly what was stored.
        dtConstants = IxbeVex.MDatasets.BuildDataTableByFullString(sFullString, "~", "|", "Constants", "ConstantName ConstantValue")

        dsResult.Tables.Add(dtConstants)
        dsResult.ExtendedProperties.Add("Message", "Глобальные константы сохранены")

        Return dsResult
ErrorHandler:
        ' On any error the DataSet is still returned, with a message made of "ОШИБКА: " and the
        ' error description; the table may be absent.
        dsResult.ExtendedProperties.Add("Message", "ОШИБКА: " & Err.Description)
        Return dsResult
    End Function

End Class
