Partial Public Module MApp

    ''' <summary>The form "Удалить дубли...": the tables with their fields and field captions, and the operations.</summary>
    Public Function GetFormDeDuplicate(ByVal sUserIdOrRole As String) As DataSet
        Dim dsResult As New DataSet
        Dim dtTables As DataTable
        Dim asFields() As String
        Dim i As Integer

        dtTables = CDb.GetDbTables(True, False, 0, "tblSettings", "~*", "Tmp_*", False, True)
        dtTables.Columns.Add("FieldCaptions", GetType(String))
        For Each dr As DataRow In dtTables.Rows
            asFields = Split(dr("Fields"), ";")
            For i = 0 To UBound(asFields)
                asFields(i) = CDb.GetFieldCaption(dr("DbTable"), asFields(i))
            Next
            dr("FieldCaptions") = Join(asFields, ";")
        Next
        dsResult.Tables.Add(dtTables)
        dsResult.Tables.Add(BuildDataTableByFullString("Find|Найти дубли~Delete|Удалить запись~DeleteAll|Удалить все дубли", "~", "|", "Operations", "Operation Caption"))
        dsResult.ExtendedProperties.Add("UserRole", CDb.GetUserRoleByID(sUserIdOrRole))
        Return dsResult
    End Function

    ''' <summary>
    ''' Records of sDbTable are duplicates when the field sFieldCaption (and sField2Caption, when
    ''' given) holds the same value; empty values are no duplicates. sOperation "Find" lists them,
    ''' "Delete" deletes the record at iRowIndex of that list, "DeleteAll" keeps only the first
    ''' record (by key) of each group. bShowPairedly lists each group whole, its first record with
    ''' its duplicates; otherwise only the duplicates that "DeleteAll" would delete. The list comes
    ''' back as the table "Duplicates", the outcome as the extended property "Message".
    ''' </summary>
    Public Function DoDeDuplicate(ByVal sUserIdOrRole As String, ByVal sDbTable As String, ByVal sFieldCaption As String, ByVal sField2Caption As String, ByVal sOperation As String, ByVal bShowPairedly As Boolean, ByVal iRowIndex As Integer) As DataSet
        On Error GoTo ErrorHandler
        Dim dsResult As New DataSet
        Dim dtDuplicates As DataTable
        Dim sField As String, sField2 As String = "", sKeyField As String, sMsg As String = ""
        Dim iDeleted As Integer

        If sDbTable = "" OrElse Not CDb.DbTableExists(sDbTable) Then
            sMsg = "ОШИБКА: Таблица " & Quotes(sDbTable) & " не найдена."
        Else
            sField = CDb.GetFieldByCaption(sDbTable, sFieldCaption, False)
            If sField2Caption > "" Then sField2 = CDb.GetFieldByCaption(sDbTable, sField2Caption, False)
            If sField = "" Then
                sMsg = "ОШИБКА: Поле " & Quotes(sFieldCaption) & " не найдено в таблице " & Quotes(sDbTable) & "."
            ElseIf sField2Caption > "" And sField2 = "" Then
                sMsg = "ОШИБКА: Поле " & Quotes(sField2Caption) & " не найдено в таблице " & Quotes(sDbTable) & "."
            End If
        End If
        If sMsg > "" Then
            dsResult.ExtendedProperties.Add("Message", sMsg)
            Return dsResult
        End If
        sKeyField = CDb.GetKeyFieldByDbTable(sDbTable)

        Select Case sOperation
            Case "Delete"
                dtDuplicates = GetDuplicates(sDbTable, sField, sField2, sKeyField, bShowPairedly)
                If iRowIndex < 0 Or iRowIndex >= dtDuplicates.Rows.Count Then
                    sMsg = "ОШИБКА: В списке дублей нет строки " & iRowIndex & "."
                Else
                    If CDb.DeleteRecord(sDbTable, sKeyField, dtDuplicates.Rows(iRowIndex)(sKeyField)) Then iDeleted = 1
                End If
            Case "DeleteAll"
                For Each dr As DataRow In GetDuplicates(sDbTable, sField, sField2, sKeyField, False).Rows
                    If CDb.DeleteRecord(sDbTable, sKeyField, dr(sKeyField)) Then iDeleted += 1
                Next
        End Select

        dtDuplicates = GetDuplicates(sDbTable, sField, sField2, sKeyField, bShowPairedly)
        dsResult.Tables.Add(dtDuplicates)
        If sMsg = "" Then
            sMsg = IIf(sOperation Like "Delete*", "Удалено записей: " & iDeleted & ". ", "") & "Найдено дублей: " & dtDuplicates.Rows.Count
        End If
        dsResult.ExtendedProperties.Add("Message", sMsg)
        Return dsResult

ErrorHandler:
        dsResult.ExtendedProperties("Message") = "ОШИБКА: " & Err.Description
        Return dsResult
    End Function

    Private Function GetDuplicates(ByVal sDbTable As String, ByVal sField As String, ByVal sField2 As String, ByVal sKeyField As String, ByVal bShowPairedly As Boolean) As DataTable
        Dim dtAll As DataTable, dtResult As DataTable
        Dim drFirst As DataRow = Nothing
        Dim sKey As String, sPrevKey As String = ""

        dtAll = GetDataTableBySql("SELECT * FROM " & Brackets(sDbTable) & " ORDER BY " & Brackets(sField) & IIf(sField2 > "", ", " & Brackets(sField2), "") & ", " & Brackets(sKeyField))
        dtResult = dtAll.Clone()
        dtResult.TableName = "Duplicates"
        For Each dr As DataRow In dtAll.Rows
            sKey = dr(sField).ToString
            If sKey > "" And sField2 > "" Then sKey = sKey & vbTab & dr(sField2).ToString
            If sKey > "" And sKey = sPrevKey Then
                If bShowPairedly And drFirst IsNot Nothing Then dtResult.ImportRow(drFirst)
                drFirst = Nothing
                dtResult.ImportRow(dr)
            Else
                drFirst = dr
            End If
            sPrevKey = sKey
        Next
        Return dtResult
    End Function

    ''' <summary>The form "Групповое обновление...": the fields of sDbTable and empty tables of what to set and where.</summary>
    Public Function GetFormBulkUpdate(ByVal sUserIdOrRole As String, ByVal sDbTable As String) As DataSet
        Dim dsResult As New DataSet
        Dim dtFields As New DataTable("Fields")
        Dim sField As String

        dtFields.Columns.Add("Field", GetType(String))
        dtFields.Columns.Add("FieldCaption", GetType(String))
        dtFields.Columns.Add("FieldType", GetType(String))
        For Each sField In Split(CDb.GetFieldsLine(sDbTable), ";")
            If sField > "" Then dtFields.Rows.Add(sField, CDb.GetFieldCaption(sDbTable, sField), CDb.GetFieldType(sDbTable, sField, False, True))
        Next
        dsResult.Tables.Add(dtFields)
        dtFields = New DataTable("Update")
        For Each sField In Split("FieldCaption Op Value")
            dtFields.Columns.Add(sField, GetType(String))
        Next
        dsResult.Tables.Add(dtFields)
        dtFields = dtFields.Clone()
        dtFields.TableName = "Where"
        dsResult.Tables.Add(dtFields)
        dsResult.Tables.Add(BuildDataTableByFullString("Присвоить~Добавить~Вставить", "~", "|", "UpdateOps", "Op"))
        dsResult.ExtendedProperties.Add("DbTable", sDbTable)
        dsResult.ExtendedProperties.Add("TableCaption", CDb.GetTableCaption(sDbTable))
        Return dsResult
    End Function

    ''' <summary>
    ''' sOperation "Update" sets the value of dtUpdate's row (FieldCaption, Op "Присвоить",
    ''' "Добавить" or "Вставить", Value) in the records of sDbTable that meet both the conditions of
    ''' dtWhere (FieldCaption, Op, Value) and the WHERE clause of sSql, the query the user sees.
    ''' "Add" adds iAddRecords records that hold the value of dtUpdate's row.
    ''' </summary>
    Public Function DoBulkUpdate(ByVal sUserIdOrRole As String, ByVal sDbTable As String, ByVal sOperation As String, ByVal iAddRecords As Integer, ByVal dtUpdate As DataTable, ByVal dtWhere As DataTable, ByVal sSql As String) As String
        On Error GoTo ErrorHandler
        Dim sUpdate As String, sWhere As String = "", sField As String
        Dim iAffected As Integer, i As Integer
        Dim oCmd As OleDbCommand

        If sDbTable = "" OrElse Not CDb.DbTableExists(sDbTable) Then Return "ОШИБКА: Таблица " & Quotes(sDbTable) & " не найдена."
        sUpdate = CDb.BuildUpdateClause(dtUpdate, sDbTable)
        If sUpdate = "" Then Return "ОШИБКА: Не задано, какое поле обновить."

        If sOperation = "Add" Then
            sField = CDb.GetFieldByCaption(sDbTable, dtUpdate.Rows(0)("FieldCaption"), False)
            oCmd = New OleDbCommand("INSERT INTO " & Brackets(sDbTable) & " (" & Brackets(sField) & ") VALUES (?)", CDb.Con)
            oCmd.Parameters.AddWithValue(sField, IIf(dtUpdate.Rows(0)("Value") & "" = "", DBNull.Value, dtUpdate.Rows(0)("Value")))
            For i = 1 To iAddRecords
                iAffected += oCmd.ExecuteNonQuery()
            Next
            Return "Добавлено записей: " & iAffected
        End If

        If dtWhere IsNot Nothing Then sWhere = MDatasets.GetFiltersWhere(IxbeVex.MDatasets.GetFullStringByDataTable(dtWhere, "~", "|", "", True), sDbTable, False, sSql)
        sWhere = IxbeVex.MSql.ConcatenateTwoExp(sWhere, IxbeVex.MSql.GetWhereClauseBySql(sSql))
        ExecSqlQuery(sUpdate & IIf(sWhere > "", " WHERE " & sWhere, ""), , , iAffected)
        Return "Обновлено записей: " & iAffected

ErrorHandler:
        Return "ОШИБКА: " & Err.Description
    End Function

    ''' <summary>The form "Создать базу данных...": a free file name in sAppFolder and the tables whose records may be cleared.</summary>
    Public Function GetFormNewDb(ByVal sUserIdOrRole As String, ByVal sAppFolder As String) As DataSet
        Dim dsResult As New DataSet
        Dim i As Integer = 1

        If sAppFolder = "" Then sAppFolder = System.Web.HttpContext.Current.Session("AppFolder")
        Do While IO.File.Exists(sAppFolder & "\NewDb" & i & ".mdb")
            i += 1
        Loop
        dsResult.Tables.Add(CDb.GetDbTables(True, False, 0, "tblSettings", "~*", "Tmp_*", False, False))
        dsResult.ExtendedProperties.Add("NewDbFile", "NewDb" & i & ".mdb")
        dsResult.ExtendedProperties.Add("CurrentDb", CDb.ShortDbName)
        Return dsResult
    End Function

End Module
