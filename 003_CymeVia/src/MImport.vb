Imports System
Imports System.Data
Imports System.Data.DataTable
Imports System.Data.OleDb
Imports System.Math
Imports System.IO
Imports System.Text
Imports IxbeVex
Imports IxbeVex.MAdox
Imports IxbeVex.MApp
Imports IxbeVex.MDatasets
Imports IxbeVex.MFiles
Imports IxbeVex.MNumbers
Imports IxbeVex.MStrings
Imports IxbeVex.MArraysAndCollections

''' <summary>
''' Stages a delimited text file into the "_TmpImport" table, builds a mapping between its columns
''' and a target table's fields, then copies the staged rows into that target table.
''' </summary>
Public Module MImport

    ''' <summary>
    ''' Builds the import form's dataset: a "DbTables" table listing database tables and an empty
    ''' "Mapping" table; On Error Resume Next means a failing lookup leaves the tables partly filled
    ''' instead of raising.
    ''' </summary>
    Function GetFormImport() As DataSet

        On Error Resume Next

        Dim oColDbTables As Collection = Nothing
        Dim ndsParams As New DataSet

        ndsParams.Tables.Add("DbTables")

        With ndsParams.Tables("DbTables")

            .Columns.Add("DbTable", GetType(System.String))

            oColDbTables = CDb.GetColOfDbTables(True, False, 2, "tblSettings", "~*", "_Tmp*", False)

            ' The VB Collection is 1-based, so the loop runs from 1 to Count.
            For i As Integer = 1 To oColDbTables.Count
                .Rows.Add(oColDbTables(i))
            Next

        End With

        'Mapping
        ndsParams.Tables.Add("Mapping")
        With ndsParams.Tables("Mapping")
            .Columns.Add("SourceField", GetType(System.String))
            .Columns.Add("TargetField", GetType(System.String))
        End With

        Return ndsParams

    End Function

    ''' <summary>
    ''' An empty sFile returns Nothing; .xls and .xlsx names (matched case-insensitively through
    ''' UCase) take the empty branch, so sErr stays "" and a dataset with no tables and Result ""
    ''' comes back.
    ''' </summary>
    Function ReadImportFile(ByVal sUserIdOrRole As String, ByVal sFile As String, ByVal bFieldsHeaders As Boolean, ByVal sDelimiter As String, ByVal sTargetTable As String) As DataSet

        Dim sErr As String = ""

        Dim ndsImport As DataSet = Nothing

        If sFile > "" Then

            If UCase(sFile) Like "*.XLS" Or UCase(sFile) Like "*.XLSX" Then

            Else

                sErr = FromCsvIntoDbTable(sFile, "_TmpImport", bFieldsHeaders, sDelimiter)

            End If

            ' "1" is the success marker from FromCsvIntoDbTable; any other text is its error
            ' message and is passed on unchanged in the "Result" property.
            If sErr = "1" Then

                ndsImport = AutoMapping(sTargetTable)

                ' FromCsvIntoDbTable can rewrite bFieldsHeaders and sDelimiter through its ByRef
                ' parameters, so these properties hold the detected values, e.g. "Tab" for a
                ' tab-separated file or False after an empty header cell.
                ndsImport.ExtendedProperties.Add("FieldsHeaders", bFieldsHeaders)
                ndsImport.ExtendedProperties.Add("Delimiter", sDelimiter)
                ndsImport.ExtendedProperties.Add("Result", "1")

            Else

                ndsImport = New DataSet
                ndsImport.ExtendedProperties.Add("Result", sErr)

            End If

        End If

        Return ndsImport

    End Function

    ''' <summary>
    ''' For each staged column it looks for a target field matching the column name as is, then with
    ''' underscores turned into spaces, then with hyphens turned into spaces; the result holds the
    ''' "Mapping" rows plus a "TargetFields" list for the form.
    ''' </summary>
    Function AutoMapping(ByVal sTargetTable As String) As DataSet

        Dim oColOfTargetFields As Collection = Nothing
        Dim nrwMapping As DataRow
        Dim ndsMapping As New DataSet
        Dim ndtMapping As New DataTable("Mapping")
        ndtMapping.Columns.Add("SourceField", GetType(System.String))
        ndtMapping.Columns.Add("TargetField", GetType(System.String))

        ndsMapping.Tables.Add(ndtMapping)

        ' The always-false WHERE returns no rows, only the column schema of the staged table.
        Dim sSql As String = "SELECT * FROM [_TmpImport] WHERE 0 = 1"
        Dim ndtTargetFields As DataTable
        Dim ndtTmpImport As DataTable = GetDataTableBySql(sSql)

        'идем по полям импортируемой таблицы

        Dim i As Integer
        Dim sTargetField As String, sImportField As String

        For i = 0 To ndtTmpImport.Columns.Count - 1

            sImportField = ndtTmpImport.Columns(i).ColumnName

            ' Fetched again on every pass; the collection from the last pass is the one that fills
            ' the "TargetFields" table.
            oColOfTargetFields = GetColOfTableFields(sTargetTable, True, True, True, True, False, 1)

            ' Example: staged column "Unit_Price" is tried as "Unit_Price", then "Unit Price",
            ' then "Unit_Price" again because it has no hyphen.
            sTargetField = IxbeVex.MArraysAndCollections.GetAnyElement(oColOfTargetFields, True, False, sImportField, Replace(sImportField, "_", " "), Replace(sImportField, "-", " "))

            nrwMapping = ndtMapping.NewRow

            nrwMapping("SourceField") = sImportField
            nrwMapping("TargetField") = sTargetField

            ndtMapping.Rows.Add(nrwMapping)

        Next

        ndtTargetFields = IxbeVex.MDatasets.GetDataTableByCollection(oColOfTargetFields, "TargetFields", "TargetField")
        ndsMapping.Tables.Add(ndtTargetFields)

        AutoMapping = ndsMapping

    End Function

    ''' <summary>
    ''' Walks the staged rows in order and, for each target column, maps its caption to a staged
    ''' column through dtMapping; a row whose key matches an existing record is updated with
    ''' parameters, any other row is inserted with a literal INSERT. Returns the count of inserted
    ''' rows, or the 1-based failing record number and the error text.
    ''' </summary>
    Function DoImport(ByVal sFile As String, ByRef dtMapping As DataTable, ByVal sDbTable As String, ByVal sKeyField As String, ByVal bUpdate As Boolean) As String

        On Error GoTo EH

        Dim sFieldsList As String, sValuesList As String
        Dim oColOfFields As New Collection

        Dim sSql As String = "SELECT * FROM [_TmpImport]"

        ' The staged rows are sorted by the first column when the table has an ID field or when
        ' the type reported for the first field is numeric, so they import in file order;
        ' otherwise no order is requested.
        If CDb.FieldExistsInDbTable("_TmpImport", "ID", "") Then

            sSql = sSql & " ORDER BY 1"

        Else

            If NumericFieldType(CDb.GetFieldType2("_TmpImport", "", 0, True)) Then

                sSql = sSql & " ORDER BY 1"

            End If

        End If

        Dim ndtTmpImport As DataTable = GetDataTableBySql(sSql)
        Dim ndtTargetTable As DataTable = GetDataTableBySql("SELECT * FROM " & Brackets(sDbTable))

        Dim sKeyFieldName As String = CDb.GetFieldByCaption(sDbTable, sKeyField, True)
        Dim sDbTableIndexes As String = GetIndexedFields(sDbTable, False, " ", False, True)
        Dim sImportField As String, sTargetField As String
        Dim sImportFieldCaption As String
        Dim sValueType As String
        Dim oValue As Object
        Dim nRows As Integer
        Dim i As Integer, j As Integer
        Dim nTotalAdded As Integer
        ' Taken once before the loop, so rows inserted during this import don't change it.
        Dim bEmptyTable As Boolean = (ndtTargetTable.Rows.Count = 0)
        Dim oCmd As OleDbCommand, drFound As DataRow, drRow As DataRow

        If Not ndtTmpImport Is Nothing Then

            ' Keyed by column name so the inner loop can look up each column's caption by name.
            For i = 0 To ndtTargetTable.Columns.Count - 1

                'добавляем в коллекцию заголовков таблицы импортируемые и читаемые в таблице
                sImportField = ndtTargetTable.Columns(i).ColumnName
                sImportFieldCaption = CDb.GetFieldCaption(sDbTable, sImportField, True)

                oColOfFields.Add(sImportFieldCaption, sImportField)

            Next

            For j = 0 To ndtTmpImport.Rows.Count - 1

                sFieldsList = ""
                sValuesList = ""
                nRows = 0

                drFound = Nothing
                ' A new command for each staged row, so parameters from the previous row never
                ' carry over.
                oCmd = New OleDbCommand("", CDb.Con)

                For i = 0 To ndtTargetTable.Columns.Count - 1

                    sImportField = ""
                    sValueType = ""
                    sImportFieldCaption = ""
                    oValue = Nothing

                    sImportField = ndtTargetTable.Columns(i).ColumnName
                    sImportFieldCaption = oColOfFields(sImportField)

                    ' In dtMapping, TargetField holds the caption and SourceField the staged
                    ' column, so sTargetField receives the staged column name.
                    sTargetField = GetMappedField(sDbTable, sImportFieldCaption, dtMapping)

                    ' A column mapped to "ID" is added neither to the field list nor to the
                    ' parameters, so its value is not imported.
                    If sTargetField = "ID" Then

                        If g_oConfig.MsSqlCurrent And bEmptyTable Then

                        End If

                    Else

                        If sTargetField > "" Then

                            sFieldsList = IIf(sFieldsList > "", sFieldsList & ", ", "") & sImportField
                            oValue = ndtTmpImport.Rows(j)(sTargetField)
                            sValueType = ndtTargetTable.Columns(i).DataType.Name

                            ' Values are compared as strings, and & "" turns DBNull into "", so 42
                            ' matches "42"; when several records match, the last one found is
                            ' kept.
                            If bUpdate And sImportField = sKeyFieldName Then
                                For Each drRow In ndtTargetTable.Rows
                                    If drRow(sImportField) & "" = oValue & "" Then drFound = drRow
                                Next
                            End If

                            If StringFieldType(sValueType) Then

                                ' Each mapped value goes both into the literal VALUES text, which
                                ' the INSERT uses, and into a parameter, which the UPDATE uses, so
                                ' parameters stay in the same order as the field list.
                                sValuesList = IIf(sValuesList > "", sValuesList & ", ", "") & Quotes(oValue, , , True)
                                oCmd.Parameters.AddWithValue(sImportField, oValue)

                            Else

                                If NumericFieldType(sValueType) Then

                                    ' Non-numeric text becomes the literal NULL; oValue then holds
                                    ' "NULL", which fails the numeric check below, so the
                                    ' parameter gets DBNull too.
                                    If MyIsNumeric(oValue & "", False) Then

                                        sValuesList = IIf(sValuesList > "", sValuesList & ", ", "") & oValue

                                    Else

                                        oValue = "NULL"
                                        sValuesList = IIf(sValuesList > "", sValuesList & ", ", "") & oValue

                                    End If
                                    oCmd.Parameters.AddWithValue(sImportField, IIf(MyIsNumeric(oValue & "", False), oValue, DBNull.Value))

                                ElseIf sValueType = "Boolean" Then

                                    ' "Да" and "Нет" become True and False; Abs(CInt(True)) is 1
                                    ' because CInt(True) is -1. Any other non-numeric text makes
                                    ' CInt raise and jumps to the error handler.
                                    If oValue <> "" Then

                                        If oValue = "Да" Then oValue = True
                                        If oValue = "Нет" Then oValue = False

                                        sValuesList = IIf(sValuesList > "", sValuesList & ", ", "") & Abs(CInt(oValue))
                                        oCmd.Parameters.AddWithValue(sImportField, Abs(CInt(oValue)))

                                    Else

                                        sValuesList = IIf(sValuesList > "", sValuesList & ", ", "") & "NULL"
                                        oCmd.Parameters.AddWithValue(sImportField, DBNull.Value)

                                    End If

                                ElseIf sValueType = "DateTime" Then

                                    ' An empty cell becomes NULL; otherwise the date from MyCDate
                                    ' is wrapped by Surround for the literal and passed unwrapped
                                    ' as the parameter.
                                    If oValue <> "" Then

                                        sValuesList = IIf(sValuesList > "", sValuesList & ", ", "") & Surround(CStr(MyCDate(CStr(oValue))), sValueType, "NULL", True, True)
                                        oCmd.Parameters.AddWithValue(sImportField, MyCDate(CStr(oValue)))

                                    Else

                                        sValuesList = IIf(sValuesList > "", sValuesList & ", ", "") & "NULL"
                                        oCmd.Parameters.AddWithValue(sImportField, DBNull.Value)

                                    End If

                                Else

                                    Debug.Assert(False, "ЧТО ЗА ТИП ПОЛЯ?")

                                End If

                            End If

                        End If

                    End If

                Next

                ' With bUpdate, a row whose key field value is already in the table updates that record.
                If Not drFound Is Nothing Then
                    ' OleDb binds ? by position, so the key value added last fills the WHERE
                    ' placeholder. Example: parameters A and B give "UPDATE [T] SET [A] = ?, [B] =
                    ' ? WHERE [Key] = ?". Continue For skips the INSERT, so updated rows are not
                    ' counted.
                    oCmd.CommandText = "UPDATE " & Brackets(sDbTable) & " SET " & String.Join(", ", oCmd.Parameters.Cast(Of OleDbParameter).Select(Function(p) Brackets(p.ParameterName) & " = ?")) & " WHERE " & Brackets(sKeyFieldName) & " = ?"
                    oCmd.Parameters.AddWithValue(sKeyFieldName, drFound(sKeyFieldName))
                    oCmd.ExecuteNonQuery()
                    Continue For
                End If

                sSql = "INSERT INTO " & Brackets(sDbTable) & " (" & sFieldsList & ") VALUES (" & sValuesList & ")"

                ' nRows receives the number of affected rows, which is added to the total.
                ExecSqlQuery(sSql, , , nRows)

                nTotalAdded = nTotalAdded + nRows

            Next

        End If

        ndtTmpImport = Nothing
        ndtTargetTable = Nothing
        dtMapping = Nothing

        ' Sent only when the configuration targets MS SQL.
        If g_oConfig.MsSqlCurrent Then ExecSqlQuery("SET IDENTITY_INSERT " & Brackets(sDbTable) & " OFF")

        DoImport = "Импорт успешно завершен. Всего было добавлено записей: " & CStr(nTotalAdded)

        Exit Function
EH:
        ' j is the 0-based staged row index at the time of failure, so j + 1 gives the 1-based
        ' record number; the "ОШИБКА: " prefix is removed because the message already begins with
        ' ОШИБКА.
        DoImport = "ОШИБКА импорта данных в записи " & CStr(j + 1) & ": " & RemoveSubstr(Err.Description, "ОШИБКА: ", False)

    End Function

    ''' <summary>
    ''' Reads the file line by line with code page 1251, recreates sDbTable with one LONGTEXT column
    ''' per field of the first non-blank line, and inserts each following line as a row. Returns "1"
    ''' on success, "" when the file or table name is empty, or "ОШИБКА: " plus the error
    ''' description.
    ''' </summary>
    Private Function FromCsvIntoDbTable(ByVal sFile As String, ByVal sDbTable As String, _
                                        Optional ByRef bFieldsHeaders_out As Boolean = False, _
                                        Optional ByRef sDelimiter_out As String = "") As String

        On Error GoTo EH

        If sFile = "" Or sDbTable = "" Then Return ""

        Dim srFrom As StreamReader = Nothing
        Dim sLine As String = "", sFields As String = "", sFieldDefs As String = ""
        Dim asFields() As String = {}, asLine() As String
        Dim sField As String, sCleanField As String, sHeaders As String = "", sValuesList As String = ""
        Dim sSql As String = ""
        Dim i As Integer, j As Integer
        Dim nRows As Integer, nLines As Integer

        srFrom = New StreamReader(sFile, Text.Encoding.GetEncoding(1251))

        While Not srFrom.EndOfStream

            sLine = srFrom.ReadLine
            ' Strips trailing carriage returns left on lines.
            sLine = RemoveEndSubstrs(sLine, True, vbCr)

            ' Callers pass the word "Tab"; it becomes the tab character for splitting and is
            ' turned back into the word at the end.
            If sDelimiter_out = "Tab" Then sDelimiter_out = ControlChars.Tab

            ' A line with at most one character left after its delimiters are removed, e.g. ";;;"
            ' or "", is skipped but still counted in nLines.
            If Len(Replace(sLine, sDelimiter_out, "")) > 1 Then

                asLine = Split(sLine, sDelimiter_out)

                ' A delimiter is guessed only when ";" leaves the line unsplit. Example: "a,b,c"
                ' gives one element with ";", and the guess finds ",".
                If UBound(asLine) = 0 And sDelimiter_out = ";" Then

                    sDelimiter_out = GuessFieldDelimiter(sLine)

                    asLine = Split(sLine, sDelimiter_out)

                    If UBound(asLine) > 0 Then 'сделано для того, чтобы автоматически определять делимитер-табулятор, ; или | и реагировать на это

                        sDelimiter_out = IIf(sDelimiter_out = ControlChars.Tab, "Tab", sDelimiter_out)

                    End If

                End If

                ' The first kept line fixes the field count j for all later lines; sSql is checked
                ' as well because j stays 0 for a one-column file.
                If j = 0 And sSql = "" Then

                    j = UBound(asLine)

                    ' Any earlier staging table is emptied and dropped, so each import starts from
                    ' a fresh table.
                    If CDb.DbTableExists(sDbTable, True) Then

                        ExecSqlQuery("DELETE FROM " & Brackets(sDbTable))
                        CDb.DropTableOrView(sDbTable, False)

                    End If

                    For i = 0 To j

                        sField = RemoveSurround(asLine(i), """", "'", "#")

                        sCleanField = MyTrim(RemoveIllegalChars(sField, "_", "_", 0, ".", ",", "+", "-", "NULL"), "")

                        ' An empty header cell means the first line is treated as data, so header
                        ' detection stops there.
                        If sField = "" Then

                            bFieldsHeaders_out = False
                            Exit For

                        ElseIf sCleanField = "" Then

                            ' A name that cleans down to nothing gets "Random" plus a random
                            ' suffix, and a repeated name gets a random suffix.
                            asLine(i) = "Random" & GetRandomString(2, 2, True)

                        Else

                            ' sHeaders is a pipe-joined list, so "A" is found in "|A|B|" but not
                            ' inside "|AB|".
                            If "|" & sHeaders & "|" Like "*|" & sField & "|*" Then

                                asLine(i) = sField & GetRandomString(3, 3, True)

                            End If

                        End If

                        sHeaders = sHeaders & IIf(sHeaders > "", "|", "") & sField

                    Next

                    'определяем поля таблицы

                    For i = 0 To j

                        If bFieldsHeaders_out Then

                            sField = RemoveSurround(asLine(i), """", "'", "#")
                            sField = MyTrim(RemoveIllegalChars(sField, "_", "_", 0, ".", ",", "+", "-", "NULL"), "")

                        Else

                            ' Without headers the columns are numbered from 1, as Поле1, Поле2 and
                            ' so on.
                            sField = "Поле" & CStr(i + 1)

                        End If

                        'type - быть аккуратным!!!
                        sFieldDefs = sFieldDefs & IIf(sFieldDefs > "", ", ", "") & GetFieldDefinition(CDb.DBMS, sField, "LONGTEXT", True, sDbTable, True, 0)
                        sFields = sFields & IIf(sFields > "", ", ", "") & Brackets(sField)

                    Next

                    asFields = Split(sFields & ", ", " ")

                    sSql = "CREATE TABLE " & Brackets(sDbTable) & " (" & sFieldDefs & ")"

                    ExecSqlQuery(sSql)

                    sSql = "INSERT INTO " & Brackets(sDbTable) & " (" & sFields & ") VALUES "

                    ' With headers, the first line only names the columns; without headers, it is
                    ' also inserted as the first data row.
                    If Not bFieldsHeaders_out Then

                        sValuesList = ""

                        For i = 0 To j
                            asLine(i) = RemoveSurround(asLine(i), """", "'", "#")
                            sValuesList = sValuesList & IIf(sValuesList > "", ", ", "") & IIf(asFields(i) = "ID" And IsNumeric(asLine(i)), asLine(i), Quotes(asLine(i), , , True))
                        Next

                        ExecSqlQuery(sSql & Parentheses(sValuesList, , , True), , , nRows)

                    End If

                Else

                    sValuesList = ""

                    For i = 0 To j

                        ' Short lines are padded with empty quoted values (0 for ID), and cells
                        ' beyond the first line's count are dropped.
                        If i <= UBound(asLine) Then

                            asLine(i) = RemoveSurround(asLine(i), """", "'", "#")
                            sValuesList = sValuesList & IIf(sValuesList > "", ", ", "") & IIf(asFields(i) = "ID" And IsNumeric(asLine(i)), asLine(i), Quotes(asLine(i), , , True))

                        Else

                            sValuesList = sValuesList & IIf(sValuesList > "", ", ", "") & IIf(asFields(i) = "ID", 0, Quotes("", , , True))

                        End If

                    Next

                    ExecSqlQuery(sSql & Parentheses(sValuesList, , , True), , , nRows)

                End If

            End If

            nLines = nLines + 1

        End While

        If sDelimiter_out = ControlChars.Tab Then sDelimiter_out = "Tab"

        If Not srFrom Is Nothing Then srFrom.Close()

        srFrom = Nothing

        FromCsvIntoDbTable = "1"

        Exit Function

EH:
        FromCsvIntoDbTable = "ОШИБКА: " & Err.Description

    End Function

    ''' <summary>
    ''' Counts tabs, "|", ";" and "," in the line and returns the most frequent one through Choose's
    ''' 1-based index. Example: "a;b,c,d" counts 0, 0, 1, 2, giving index 3 and ",". A blank line
    ''' returns "".
    ''' </summary>
    Private Function GuessFieldDelimiter(ByVal sLine As String) As String

        If Trim(sLine) = "" Then Return ""

        Dim anCount(9) As Integer

        anCount(0) = SubstringCount(sLine, ControlChars.Tab, False, Nothing)
        anCount(1) = SubstringCount(sLine, "|", False, Nothing)
        anCount(2) = SubstringCount(sLine, ";", False, Nothing)
        anCount(3) = SubstringCount(sLine, ",", False, Nothing)

        Dim nMax As Integer = ArrayIndexWithMaxNumber(anCount)

        GuessFieldDelimiter = Choose(nMax + 1, ControlChars.Tab, "|", ";", ",")

    End Function

    ''' <summary>
    ''' Finds the mapping row whose TargetField equals the caption and returns its SourceField, or
    ''' "" when there is none.
    ''' </summary>
    Private Function GetMappedField(ByVal sDbTable As String, ByVal sFieldCaption As String, ByRef dtMapping As DataTable) As String

        Dim nrwMapping As DataRow
        Dim sTargetField As String = ""

        nrwMapping = MyFind(dtMapping, "TargetField", sFieldCaption)

        If Not nrwMapping Is Nothing Then

            sTargetField = nrwMapping("SourceField")

        End If

        Return sTargetField

    End Function

End Module
