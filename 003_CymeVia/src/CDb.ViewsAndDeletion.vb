Imports IxbeVex

Partial Public Class CDb

    ' ''' <summary>Gets SQL text of the view specified by its name.</summary>
    ' ''' <param name="sView">a valid view name.</param>
    ' ''' <returns>the selected view sql</returns>
    Shared Function GetViewSql(ByVal sView As String, Optional ByVal bCleanSql As Boolean = True, Optional ByRef sBaseDbTable_out As String = "") As String
        Dim IX As Integer
        Dim sTmp As String
        Dim sSql As String = ""

        If Not sView Like "qdf*" Then Return ""

        ' Try common Db cache for views
        If m_sDbTablesFullLine > "" Then
            ' "<~>%s<|>Sql..."
            sTmp = AfterSubstr(ROWD & m_sDbTablesFullLine, ROWD & sView & COLD, True, 1, False, False, 1)
            ' sTmp is the rest of the cache after the matched row start. The key is ROWD, then the
            ' view name, then COLD, so only a row whose first column is exactly sView matches, and
            ' a longer name that shares the prefix does not.
            If sTmp > "" Then
                ' Cutting at the next ROWD keeps only the remaining columns of this one row.
                sSql = BeforeSubstr(sTmp, ROWD, True, 1, True, True, False)
                If sSql > "" Then
                    ' The SQL text is the last COLD column of the row. For a row with three
                    ' columns after the name, UBound is 2 and asCols(2) is taken.
                    Dim asCols() As String = Split(sSql, COLD)
                    sSql = asCols(UBound(asCols))
                End If
            End If
        End If

        ' Try current Db - slower
        If sSql = "" Then

            ' method 1: standard recordset - it works everytime
            If MsSqlCurrent Then
                ' On SQL Server the stored definition comes from INFORMATION_SCHEMA. Doubling
                ' quotes keeps a view name containing an apostrophe inside the string literal.
                Dim sSqlQuery = "SELECT VIEW_DEFINITION FROM INFORMATION_SCHEMA.Views " & _
                                "WHERE TABLE_NAME = '" & Replace(sView, "'", "''") & "'"
                sSql = ExecSqlQuery(sSqlQuery)
                ' RemoveCreateView and PrepareSql always run on this path, so bCleanSql has no
                ' effect here.
                sSql = RemoveCreateView(sSql)
                sSql = PrepareSql(sSql)


            Else

                ' Method 2 - VERY slow
                ' This sometimes GETS STUCK: IT RESULTS IN MISSING QUERIES ON SOME DATABASES, 
                ' but star union queries usually contain " UNION " 
                ' and so wont be saved as updatable QueryDefs but will be executed as action queries
                ' see SetViewSql().

                Dim QD As Object = Nothing

                ' The Views collection is refreshed before the lookup, so a view written earlier
                ' through the same catalog can be found by name.
                Cat.Views.Refresh()
                QD = Cat.Views(sView)
                ' Workaround: try Procedures collection, 
                ' in case the query was saved as "Union" and has slipped into the Procedures category
                If QD Is Nothing Then
                    ' ItemExists is checked first, so Procedures is indexed only with a name it
                    ' holds.
                    If ItemExists(Cat.Procedures, sView, "Name") Then QD = Cat.Procedures(sView)
                End If

                If QD IsNot Nothing Then
                    ' Only on this path does bCleanSql decide whether the raw command text is
                    ' passed through PrepareSql.
                    sSql = QD.Command.CommandText
                    If bCleanSql Then sSql = PrepareSql(sSql)
                    QD = Nothing
                End If


            End If

        End If

        ' A "*" squeezed between a letter, digit or ")" and a letter, digit or "(" gets spaces
        ' around it. For "a*b", GetPatternIn returns 1, Left keeps "a", Mid from 3 gives "b", and
        ' the result is "a * b". The inserted spaces break the pattern, so the next scan from IX+1
        ' cannot match the same spot again.
        If sSql Like "*[A-z0-9)][*][A-z0-9(]*" Then
            IX = 0
            Do
                IX = GetPatternIn(sSql, "[A-z0-9)][*][A-z0-9(]", , IX + 1)
                If IX > 0 Then
                    sSql = Left(sSql, IX) & " * " & Mid(sSql, IX + 2)
                Else
                    Exit Do
                End If
            Loop
        End If

        ' The same spacing is applied to "+" between operands, for example "x+1" becomes "x + 1".
        If sSql Like "*[A-z0-9)]+[A-z0-9(]*" Then
            IX = 0
            Do
                IX = GetPatternIn(sSql, "[A-z0-9)]+[A-z0-9(]", , IX + 1)
                If IX > 0 Then
                    sSql = Left(sSql, IX) & " + " & Mid(sSql, IX + 2)
                Else
                    Exit Do
                End If
            Loop
        End If

        sSql = SurroundDividerSignWithSpaces(sSql)

        ' The base table is derived from the spaced SQL, and only when some SQL was found.
        ' Otherwise the out parameter keeps the caller's value. This step runs before the CREATE
        ' VIEW header is trimmed.
        If sSql > "" Then sBaseDbTable_out = GetBaseDbTable("", sSql)

        '2009-02-05
        If sSql Like "CREATE VIEW * AS SELECT *" Then
            ' Text that still begins with a CREATE VIEW header is cut at the first "SELECT ", so
            ' the header is not returned.
            sSql = AfterSubstr(sSql, "SELECT ", False, 1, False, True, 1)
        End If

        Return sSql

    End Function

    ' Changes sql of a view.
    Shared Function SetViewSql(ByVal sView As String, ByVal sNewSql As String) As Boolean
        ' This records whether the old view was really dropped. Only then does restoring the old
        ' SQL after a failed create make sense.
        Dim bDeletePreviousDefinition As Boolean
        Dim sOldSql As String = ""
        Dim sSql As String, sError As String = ""
        Dim nAffected As Integer

        ' access db engine cant handle "union all" queries.
        ' so if sql has "union" and the database is ms access, use dao to save the query.
        If (Contains(sNewSql, " UNION ") And Not g_oConfig.MsSqlCurrent) Then

            ' On Access, SQL containing " UNION " is saved through DAO, and the drop-and-recreate
            ' below is skipped.
            Return SetViewSqlByDao(sView, sNewSql)

        End If

        ' Resume Next lets a missing view, with nothing to read or drop, continue into the create
        ' step.
        On Error Resume Next
        ' The old SQL is read before the drop, because afterwards there is nothing left to read it
        ' from.
        sOldSql = GetViewSql(sView)
        bDeletePreviousDefinition = DropTableOrView(sView, True)

        On Error GoTo L0

        sSql = sNewSql
        ' Line breaks become spaces, so the StartsWith tests see the keywords at the start of a
        ' single line.
        sSql = ReplaceCRs(sSql, " ")
        ' A bare body "col FROM t" becomes "CREATE VIEW [v] AS SELECT col FROM t". Text starting
        ' with "SELECT " only gets the header, and text starting with "CREATE " passes unchanged.
        If Not StartsWith(sSql, "CREATE ") Then
            sSql = "CREATE VIEW " & Brackets(sView) & " AS " & _
            IIf(StartsWith(sSql, "SELECT "), "", "SELECT ") & sSql
        End If

        ' Database errors come back in sError instead of being raised, so the restore test below
        ' can see them.
        ExecSqlQuery(sSql, , , nAffected, , , , sError)
        ' On failure the old definition is written back by a recursive call, which wraps it the
        ' same way. The function still returns True in that case.
        If sError > "" And bDeletePreviousDefinition And sOldSql > "" Then
            SetViewSql(sView, sOldSql)
            DbTablesFullLine = ""
        End If
        Return True

' A raised error ends here, and the function returns the default False.
L0:     ErrorHandler("SetViewSql")

    End Function

    ' No custom error messages => no errlog needed: errors are sent back to client.
    Shared Function CreateTableOrView(ByVal sUserIdOrRole As String, ByVal sDbTable As String, ByVal sTableCaption As String, _
           Optional ByVal sFields As String = "", _
           Optional ByVal sViewSql As String = "") As String

        ' sMsg first collects the column definitions, then is rebuilt as the CREATE TABLE
        ' statement.
        Dim aFields() As String, aField() As String, sMsg As String = ""
        Dim sName As String, sCaption As String, sFieldSql As String, sDefinition As String
        Dim IX As Integer, nAffected As Integer


        On Error GoTo L0

        If sDbTable = "" Then Return "ОШИБКА: Не задана таблица."

        If sViewSql = "" Then
            If sFields = "" Then Return "ОШИБКА: Не задано ни одного поля."

            ' sFields is a "~"-separated list of "Name|Caption|Sql" entries. An entry with fewer
            ' than three parts raises an index error and goes to L0.
            aFields = Split(sFields, "~")
            For IX = 0 To UBound(aFields)
                sName = "" : sCaption = "" : sFieldSql = "" : sDefinition = ""
                aField = Split(aFields(IX), "|")
                sName = Trim(aField(0)) : sCaption = Trim(aField(1)) : sFieldSql = Trim(aField(2))
                sDefinition = GetFieldDefinitionByMyType(sDbTable, sName, sFieldSql, sCaption)
                ' Entries whose definition comes back empty are skipped, and commas go only
                ' between kept definitions, giving "CREATE TABLE [t] (def1, def2)".
                If sDefinition > "" Then
                    sMsg = sMsg & IIf(sMsg > "", ", ", "") & sDefinition
                End If
            Next
            sMsg = "CREATE TABLE " & Brackets(sDbTable) & " (" & sMsg & ")"
            ExecSqlQuery(sMsg, , , nAffected)

            ' Captions are stored in a second pass, only after CREATE TABLE succeeded, and for
            ' every entry, including any skipped above.
            For IX = 0 To UBound(aFields)
                sName = "" : sCaption = ""
                aField = Split(aFields(IX), "|")
                sName = Trim(aField(0)) : sCaption = Trim(aField(1))
                UpdateFieldCaption(sDbTable, sName, sCaption)
            Next

        Else

            ' The view SQL is validated first. Invalid SQL returns an error without touching the
            ' database.
            If MDatasets.ValidateSql(sViewSql, True) Then

                sMsg = "CREATE VIEW " & Brackets(sDbTable) & " AS " & sViewSql
                ExecSqlQuery(sMsg)
                ' DbTablesFullLine is cleared after each schema change in this file, so the table
                ' list used in lookups such as GetViewSql is not read from its old value.
                DbTablesFullLine = ""
            Else
                Return "ОШИБКА создания таблицы: неверный SQL запрос."
            End If

        End If

        UpdateTableCaption(sDbTable, sTableCaption)

        ' Add to menu
        DbTablesFullLine = ""
        ' The tables menu of this user or role is rebuilt so the new object appears in it.
        CMenu.RefreshTablesMenu(sUserIdOrRole)
        CreateTableOrView = "Таблица успешно создана и добавлена в меню 'Таблицы'"
        Exit Function

' An inner "ОШИБКА: " prefix is removed, so the message carries the prefix only once.
L0:     Return "ОШИБКА создания таблицы: " & RemoveSubstr(Err.Description, "ОШИБКА: ")

    End Function

    ''' <summary>
    ''' The function returns True when a drop succeeds. On the error path it returns True only if
    ''' the retry with the real type succeeds, and False otherwise.
    ''' </summary>
    Shared Function DropTableOrView(ByVal sDbTable As String, Optional ByVal bView As Boolean = False) As Boolean
        Dim sSql As String, sTableType As String

        On Error GoTo L0

        If bView Then
            sSql = "DROP VIEW " & Brackets(sDbTable)
            ExecSqlQuery(sSql)
        Else
            sSql = "DROP TABLE " & Brackets(sDbTable)
            ExecSqlQuery(sSql, , , 0)
        End If

        DbTablesFullLine = ""

        Return True

' For this error number the real type from GetTableType is used for a second attempt, for example
' "DROP VIEW [x]" when the type is "VIEW". An empty type falls through and returns False.
L0:     If Err.Number = -2147217865 Then
            sTableType = GetTableType(sDbTable)
            If sTableType > "" Then
                sSql = "DROP " & sTableType & " " & Brackets(sDbTable)
                ExecSqlQuery(sSql)
                DbTablesFullLine = ""
                Return True
            End If
        ElseIf Err.Number = -2147467259 Then
            ' Errors with this number are reported through ErrorHandler. Any other error is
            ' cleared silently, and False is returned.
            ErrorHandler("DropTableOrView", sSql, sDbTable)
        Else
            Err.Number = 0
        End If

    End Function

    ' Table deletion.
    Shared Function DeleteTable(ByVal sUserIdOrRole As String, ByVal sDbTable As String) As String

        Dim bView As Boolean
        Dim sView As String

        On Error GoTo L0

        If sDbTable = "" Then Return "Выберите таблицу или представление, которую нужно удалить."

        ' This guess from the prefix is overwritten below by the actual type once the table is
        ' known to exist.
        If sDbTable Like "qdf*" Then bView = True

        ' Dependent views block deletion. They are checked before the protected-name and existence
        ' tests.
        sView = GetDependentViews(sDbTable)
        If sView > "" Then
            Return "Нельзя удалить эту таблицу, поскольку на ее основе созданы представления: " & sView & ". Сначала нужно удалить их."
        End If

        '2010-11-25
        If sDbTable = "tblMain" Or sDbTable = "qdfMain" Then Return "Нельзя удалять основную таблицу " & Quotes(sDbTable) & "."

        If DbTableExists(sDbTable) Then

            bView = (GetTableType(sDbTable) = "VIEW")

            ' The drop result is ignored. Success is judged further down by checking existence
            ' again after the cache is cleared.
            DropTableOrView(sDbTable, bView)

        Else

            Return "Таблица """ & sDbTable & """ в базе данных не найдена."

        End If

        DbTablesFullLine = ""
        CMenu.RefreshTablesMenu(sUserIdOrRole)

        ' The object still existing after the drop is reported as a failure, not as an error.
        If DbTableExists(sDbTable) Then
            Return "Не удалось удалить таблицу " & sDbTable & "."
        Else
            Return "Таблица " & sDbTable & " была успешно удалена из базы данных."
        End If

L0:     Return "ОШИБКА удаления таблицы: " & RemoveSubstr(Err.Description, "ОШИБКА: ")

    End Function

    ' Removes a field from its physical Db table.
    ' OR from a query too if only the field name is given.
    ' (only the master query).
    Shared Function DeleteField(ByVal sUserIdOrRole As String, ByVal sDbTable As String, Optional ByVal sFieldCaption As String = "", Optional ByVal sField As String = "") As String

        Dim sSql As String, sOut1 As String = "", sTableType As String, sOut2 As String = "", sFormula As String, bResult As Boolean, bDropped As Boolean
        Dim dT As DataTable, IX As Integer, IX2 As Integer, sSetting As String, sLine As String, sPairTable As String, sBaseTable As String
        Dim nAffected As Integer

        On Error GoTo L0

        ' When only a caption is given, it is resolved to the field name first.
        If sField = "" And sFieldCaption > "" Then sField = GetFieldByCaption(sDbTable, sFieldCaption)

        ' If the field is not in the table, a caption shaped like "tblX.Name" is retried as table
        ' "tblX" with caption "Name". Any other caption returns the not-found message.
        If FieldExistsInDbTable(sDbTable, sField) Then

            sTableType = GetTableType(sDbTable)

            sFormula = GetFieldFormula(sDbTable, sField)

            ' For a view, the field is removed from the view itself. If that fails, an empty
            ' string is returned, with no message.
            If sTableType = "VIEW" Then
                bResult = DeleteFieldFromView(sDbTable, sField, sDbTable, sOut1, sOut2) 'errlogs its errors
                If Not bResult Then Return ""
            Else
                ' if you delete the field from the base table 
                ' which is not used in some query, there will be an error for sure
                ' therefore, try to delete the field from a query 
                ' that is based on the same table
                sPairTable = ReplaceStartSubstr(sDbTable, "tbl", "qdf")
                ' For a table, its "qdf" pair view is edited first when it exists. The result is
                ' not checked.
                If DbTableExists(sPairTable) Then
                    bResult = DeleteFieldFromView(sPairTable, sField, sDbTable, sOut1, sOut2) 'errlogs its errors
                End If
            End If

            ' Physical columns are dropped only for fields without a Formula setting. A formula
            ' field is removed just from views and settings.
            If sFormula = "" Then
                If sTableType = "TABLE" Then
                    ' The order is: views using the column, then its indexes, then the column
                    ' itself.
                    sBaseTable = GetBaseDbTable(sDbTable)
                    Debug.Assert(sBaseTable = sDbTable)
                    IX = DeleteFieldFromAllViews(sBaseTable, sField)
                    DeleteIndexes(sBaseTable, sField)
                    bDropped = DropColumn(sBaseTable, sField, , , sTableType)
                Else ' this is a query
                    IX = DeleteFieldFromAllViews(sDbTable, sField)
                    ' delete from the base table too
                    sPairTable = ReplaceStartSubstr(sDbTable, "qdf", "tbl")
                    sBaseTable = GetBaseDbTable(sDbTable)
                    ' The base column is dropped here only when the query's "tbl" pair is its base
                    ' table, for example qdfOrders and tblOrders.
                    If sPairTable = sBaseTable Then
                        If FieldExistsInDbTable(sBaseTable, sField) Then
                            IX = DeleteFieldFromAllViews(sBaseTable, sField)
                            DeleteIndexes(sBaseTable, sField)
                            bDropped = DropColumn(sBaseTable, sField, , , sTableType) 'errlogs its errors
                        End If
                    Else
                        Debug.Assert(Day(Now) = 20)
                    End If
                    ' If no drop happened, the cleanup and drop run on whatever base table
                    ' GetBaseDbTable returned, with the result unchecked.
                    If Not bDropped Then
                        IX = DeleteFieldFromAllViews(sBaseTable, sField)
                        DeleteIndexes(sBaseTable, sField)
                        DropColumn(sBaseTable, sField, , , sTableType) 'errlogs its errors
                    End If
                End If
            End If

            DbTablesFullLine = ""

            ' The "tbl" or "qdf" prefix is stripped, so "%Orders.Total.%" matches keys of both
            ' tables and user-prefixed keys alike.
            sSql = "DELETE FROM tblSettings WHERE SettingName LIKE " & Quotes("%" & RemoveStartSubstrs(sDbTable, True, "qdf", "tbl") & "." & sField & ".%")
            ExecSqlQuery(sSql, , , nAffected)


            ' The second pass covers settings whose value lists "Field=" pairs. These have the
            ' deleted field's pair cut out.
            sSql = "SELECT * FROM tblSettings WHERE InStr(1, SettingValue, '" & Replace(sField, "'", "''") & "=') > 0"
            dT = GetDataTableBySql(sSql)
            For IX = 0 To dT.Rows.Count - 1
                Dim sVal As String, sNew As String
                sSetting = ""
                sLine = ""
                IX2 = 0
                sSetting = dT.Rows(IX)("SettingName").ToString()
                sLine = dT.Rows(IX)("SettingValue").ToString()
                ' For "A=1 Total=5 B=0" and field Total, sVal is "A=1 " and sNew is "5 B=0".
                ' Dropping the leading number joins them as "A=1 B=0". A match not preceded by a
                ' space or the string start, such as "SubTotal=", leaves the line unchanged.
                IX2 = InStr(sLine, sField & "=")
                If IX2 > 0 Then
                    sVal = Left(sLine, IX2 - 1)
                    sNew = Mid(sLine, IX2 + Len(sField) + 1)
                    If Right(sVal, 1) = " " Or Right(sVal, 1) = "" Then
                        sLine = Trim(sVal) & " " & Trim(RemoveStartNumbers(sNew))
                    End If
                End If
                ' Every row found by the query is written back, whether or not its value changed.
                sSql = "UPDATE tblSettings SET SettingValue = " & Quotes(sLine) & " WHERE SettingName = " & Quotes(sSetting)
                ExecSqlQuery(sSql, , , nAffected)
            Next
            DbTablesFullLine = ""

        ElseIf sFieldCaption Like "[tq][bd][lf]*[A-z].[A-z]*" Then

            ' table.field reference given
            Return DeleteField(sUserIdOrRole, BeforeSubstr(sFieldCaption, ".", False, 1, True, True, False), AfterSubstr(sFieldCaption, ".", False, 1, False, False, 1), "")

        Else
            Return "ОШИБКА удаления поля: поле не найдено."
        End If
        Return "Поле успешно удалено."
' sSql is reused to hold the error number and text for the lock-message check below. Either way,
' the caller gets the description.
L0:     sSql = Err.Number & ": " & Err.Description
        If LikesAny(sSql, True, "*already in use*", "*opened exclusively*", "*не может быть заблокир*", "*монопол*") Then
        Else
            Debug.Assert(Day(Now) = 5)
        End If
        Return "ОШИБКА удаления поля: " & RemoveSubstr(Err.Description, "ОШИБКА: ")

    End Function


    Shared Function DeleteRecord(ByVal sDbTable As String, ByVal sKeyField As String, ByVal sKeyFieldValue As String) As Boolean
        Dim nAffected As Integer

        On Error GoTo L0

        Dim sTable, sType, sSql, sTrigResult As String

        ' The key field's type decides how Surround quotes the value.
        sType = GetFieldType(sDbTable, sKeyField)
        ' A value that is only "&nbsp;" becomes empty here.
        sKeyFieldValue = RemoveSubstr(sKeyFieldValue, "&nbsp;")
        If sKeyFieldValue = "" Then
            ' An empty key on a non-string or ID field only sends an admin email. The delete still
            ' runs.
            If sType <> "String" Or sKeyField = "ID" Then
                SendEmailToAdmins("SSWebService.CDb.DeleteRecord", "asegbzxw3sdf")
            End If
        End If
        ' The delete targets the base table, so a view name removes rows from the table under it.
        sTable = GetBaseDbTable(sDbTable)

        sSql = "DELETE FROM " & sTable & " WHERE " & sKeyField & "=" & Surround(sKeyFieldValue, sType)
        ExecSqlQuery(sSql, , , nAffected)
        ' Delete triggers run only when at least one row was actually removed.
        If nAffected > 0 Then
            sTrigResult = ProcessTriggers("delete", Nothing, 0, sDbTable)
        End If
        Return nAffected > 0

' On error the admins are emailed, and the function returns the default False.
L0:     SendEmailToAdmins("SSWebService.CDb.DeleteRecord", "45usu57")
    End Function


    Shared Sub DeleteRecords(ByVal sDbTable As String, ByVal sFilters As String)

        Dim sSql As String, nAffected As Integer

        On Error GoTo L0

        Dim sTable = GetBaseDbTable(sDbTable)
        ' An empty sFilters gives a DELETE with no WHERE clause, which removes every row of the
        ' base table.
        sSql = "DELETE FROM " & sTable & IIf(sFilters > "", " WHERE " & sFilters, "")
        ExecSqlQuery(sSql, , , nAffected)
        Exit Sub
L0:     SendEmailToAdmins("SSWebService.CDb.DeleteRecords", "w45sjs6")
    End Sub

    Shared Function GetFieldFormula(ByVal sDbTable As String, ByVal sField As String) As String
        Dim sKey As String

        ' This is the same key that UpdateFieldFormula writes. A non-empty value stops DeleteField
        ' from dropping the physical column.
        sKey = sDbTable & "." & sField & ".Formula"
        Return ReadDbSetting(sKey)
    End Function

    Shared Sub UpdateFieldFormula(ByVal sDbTable As String, ByVal sField As String, ByVal sFieldFormula As String)

        Dim sKey As String

        sKey = sDbTable & "." & sField & ".Formula"
        WriteDbSetting(sKey, sFieldFormula)
    End Sub

End Class
