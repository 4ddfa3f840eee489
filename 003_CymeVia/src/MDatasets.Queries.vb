' Runs SQL text over OLE DB and returns DataSets, DataTables or a single value, optionally
' rewriting the SQL for MS SQL first. GetDataSetBySql does the main work. It fills a table and
' retries once with a narrowed SELECT list after certain errors. It then adds extended properties,
' column settings read from tblSettings, field permissions and a placeholder empty row to the
' table. GetDataTableBySql, MyOpenDataSet and MyOpenDataTable are thin wrappers that pick a table
' out of its result, while GetDataSetBySqls fills one table per query, ExecSqlQuery runs a command
' and reads a first value, and ValidateSql test-runs a SELECT. Where no connection is passed,
' CDb.Con is used.
Imports System.Data.OleDb
Imports IxbeVex.MSql
Imports IxbeVex.MStrings
Imports IxbeVex.MDatasets
Imports IxbeVex.MNumbers
Imports IxbeVex.MArraysAndCollections
Imports IxbeVex.MEmails
Imports IxbeVex.MDictionary
Imports IxbeVex.MMisc

Partial Public Module MDatasets

    ''' <summary>
    ''' Fills a DataSet from sSql and returns it, or returns Nothing when the connection is closed.
    ''' With a supplied dsResult the rows go into a table named sDbTable inside it; otherwise a new
    ''' DataSet is filled. The flags then add a blank first row, captions and other column settings,
    ''' and permission data to the filled table.
    ''' </summary>
    Function GetDataSetBySql(ByVal sSql As String, _
                             Optional ByRef Con As OleDbConnection = Nothing, _
                             Optional ByRef Trn As OleDbTransaction = Nothing, _
                             Optional ByVal bAddEmptyRow As Boolean = False, _
                             Optional ByVal bFillCaptions As Boolean = False, _
                             Optional ByVal bFillOtherProps As Boolean = False, _
                             Optional ByRef dsResult As DataSet = Nothing, _
                             Optional ByVal sDbTable As String = "", _
                             Optional ByVal sUserIdOrRole As String = "", _
                             Optional ByVal bFieldsPermissions As Boolean = False, _
                             Optional ByRef sError_out As String = "", _
                             Optional ByVal bDoCalcDefaultValues As Boolean = False, _
                             Optional ByVal bDoPrepareSql As Boolean = True) As DataSet

        ' Failing statements are skipped rather than raised, so the repair logic below checks
        ' Err.Number after the fills instead of catching exceptions.
        On Error Resume Next

        Dim sSplittedFields() As String
        Dim sSplitted() As String

        Dim bCanEditRecord As Boolean
        Dim bFilledSelectedTable As Boolean
        Dim bSqlChanged As Boolean

        Dim dic_out As Dictionary(Of String, String) = Nothing
        Dim dicAllPermissionsForCurrentUser_out As Dictionary(Of String, String) = Nothing
        Dim dr As DataRow
        Dim dtResult As DataTable
        Dim dt As DataTable
        Dim iColumn As Integer
        Dim iField As Integer
        Dim iFieldsCount As Integer
        Dim lErr1 As Integer
        Dim iMinutesFromStart As Integer
        Dim lCount As Integer
        Dim objCmd As New OleDbCommand
        Dim objAdp As New OleDbDataAdapter
        Dim sBaseDbTable As String = ""
        Dim sComputerName As String
        Dim sTrialResult As String
        Dim sTrial1 As String
        Dim sField As String
        Dim sFieldsOnly As String
        Dim sError As String = ""
        Dim sFormat As String
        Dim sLeftPanelFilters As String
        Dim sDisplayFields As String
        Dim sLookupsTable2 As String
        Dim sLookupsTableField2 As String
        Dim sCurrentUserName As String
        Dim sAbstractDbTable As String
        Dim sRecordPermssion As String = ""
        Dim sViewSql As String = ""
        Dim sSelectClause As String = ""
        Dim sCurrentField As String = ""
        Dim bTest As Boolean = False
        Dim sResOleError As String = ""

        ' Con is ByRef, so a caller that passes a Nothing variable gets CDb.Con back in it.
        If Con Is Nothing Then
            Con = CDb.Con
        End If

        If Con.State = ConnectionState.Closed Then
            Return Nothing
        End If

        ' With no table name given, it is derived from the FROM clause; the filled table is later
        ' renamed to this name.
        If sDbTable = "" Then sDbTable = GetFromClauseTable(sSql, CDb.MsSqlCurrent)

        ' A supplied dataset gets a new table named sDbTable and the fill goes into that table;
        ' otherwise a fresh DataSet is filled and the adapter chooses the table name.
        If dsResult Is Nothing Then
            dsResult = New DataSet
        Else
            dsResult.Tables.Add(sDbTable)
            bFilledSelectedTable = True
        End If

        objCmd.Connection = Con

        If Not Trn Is Nothing Then
            objCmd.Transaction = Trn
        End If

        ' The MS SQL rewrite happens before the command text is set, so the first fill and any
        ' retry both start from the rewritten text.
        If bDoPrepareSql Then
            If g_oConfig.MsSqlCurrent Then sSql = PrepareSqlForMSSQL(sSql, "", "", False)
        End If

        objCmd.CommandText = sSql

        objAdp.SelectCommand = objCmd

        If bFilledSelectedTable Then

            ' Existing rows are cleared so the fill replaces them instead of appending to them.
            If dsResult.Tables.Contains(sDbTable) Then
                If dsResult.Tables(sDbTable).Rows.Count > 0 Then
                    dsResult.Tables(sDbTable).Rows.Clear()
                Else
                    Debug.Assert(True)
                End If
            End If

            objAdp.Fill(dsResult.Tables(sDbTable))

        Else

            objAdp.Fill(dsResult)

        End If

        ' Err still holds the first failure from the fills above; only SELECT statements that
        ' don't start with "SELECT * " go through the repair path below.
        If Err.Number = 0 Then
            Debug.Assert(True)
        Else
            lErr1 = Err.Number
            sError_out = Err.Description

            If Contains(sError_out, "уже принадлежит", False, 0) Then
                Debug.Assert(True)
            End If

            If StartsWith(sSql, "SELECT * ", False) Then
                Debug.Assert(True)
            Else
                If StartsWith(sSql, "SELECT ", False) Then
                    ' The localized message says no value was given for one or more required
                    ' parameters; on it, or on error 5, CDb.RemoveAbsentFieldsFromSql strips
                    ' columns, and a changed text marks the SQL for a refill.
                    If sError_out = "Отсутствует значение для одного или нескольких требуемых параметров." Or lErr1 = 5 Then

                        sResOleError = CDb.RemoveAbsentFieldsFromSql(sSql)
                        If sResOleError <> sSql Then
                            bSqlChanged = True
                            sSql = sResOleError
                        End If

                    End If

                    ' On a failed Boolean conversion from an empty string, or error 13, an empty
                    ' table gets one blank row at index 0; a table that already has rows is left
                    ' as it is.
                    If sError_out = "Приведение строки """" к типу ""Boolean"" является недопустимым." Or lErr1 = 13 Then

                        lCount = dsResult.Tables(sDbTable).Rows.Count
                        iFieldsCount = dsResult.Tables(sDbTable).Columns.Count

                        If lCount > 0 Then
                            Debug.Assert(True)
                        ElseIf lCount = 0 Then
                            dtResult = dsResult.Tables(sDbTable)
                            dr = dtResult.NewRow

                            dtResult.Rows.InsertAt(dr, 0)
                        End If

                    End If

                    ' If the first repair changed nothing, the SQL is stripped again and each
                    ' comma-separated SELECT item is kept only if CDb.FieldExistsInDbTable finds
                    ' it. Example: "a,b,zz" with zz absent becomes "a, b"; because kept items are
                    ' rejoined with ", ", a list with different spacing is also rewritten.
                    If Not bSqlChanged Then
                        sSql = CDb.RemoveAbsentFieldsFromSql(sSql)

                        ' проверяем, существует ли поля таблицы базы данных

                        sSelectClause = GetSelectClause(sSql, -1, True)
                        sSplitted = Split(sSelectClause, ",")
                        For iColumn = 0 To UBound(sSplitted)
                            sTrial1 = Trim(sSplitted(iColumn))
                            If CDb.FieldExistsInDbTable(sDbTable, sTrial1, "", sError) Then
                                sCurrentField = IIf(sCurrentField > "", sCurrentField & ", ", "") & sTrial1
                            Else
                                Debug.Assert(True)
                            End If
                        Next

                        If sCurrentField <> sSelectClause Then
                            sSql = Replace(sSql, sSelectClause, sCurrentField)

                            bSqlChanged = True
                        End If
                    End If

                    ' A rewritten SQL clears the error outputs and triggers exactly one refill,
                    ' with old rows removed first so they are not duplicated.
                    If bSqlChanged Then

                        sError_out = ""
                        lErr1 = 0

                        objCmd.CommandText = sSql

                        If bFilledSelectedTable Then
                            dsResult.Tables(sDbTable).Rows.Clear()
                            objAdp.Fill(dsResult.Tables(sDbTable))
                        Else
                            ' The last table's rows are cleared before refilling the dataset, so
                            ' the retry doesn't append to rows left by the first attempt.
                            If dsResult.Tables.Count > 0 Then dsResult.Tables(dsResult.Tables.Count - 1).Rows.Clear()
                            objAdp.Fill(dsResult)
                        End If

                        ' Looking up a table by name returns Nothing when it is absent, so the
                        ' counts are read only when a table named sDbTable exists.
                        If Not dsResult.Tables(sDbTable) Is Nothing Then

                            lCount = dsResult.Tables(sDbTable).Rows.Count

                            Debug.Assert(lCount >= 0)

                            iFieldsCount = dsResult.Tables(sDbTable).Columns.Count

                        End If

                    End If

                End If
            End If
        End If

        ' The table just filled is the one named sDbTable in a supplied dataset and the last table
        ' otherwise. It is renamed to sDbTable so that setting keys and lookups by name match it.
        If bFilledSelectedTable Then
            dt = dsResult.Tables(sDbTable)
        Else
            dt = dsResult.Tables(dsResult.Tables.Count - 1)
        End If

        ' If sDbTable is still empty, it is read with GetDbTableFromSql from the possibly
        ' rewritten SQL.
        If sDbTable = "" Then
            sDbTable = GetDbTableFromSql(sSql)
        End If

        If dt.TableName <> sDbTable Then
            dt.TableName = sDbTable
        End If

        ' Names starting with "qdf" are looked up with CDb.GetViewSql; its SQL and sBaseDbTable
        ' are stored beside "SQL" below only when non-empty.
        If sDbTable Like "qdf*" Then
            sViewSql = CDb.GetViewSql(sDbTable, True, sBaseDbTable)
        End If

        ' The stored "SQL" property is the final text, including any repair.
        dt.ExtendedProperties.Add("SQL", sSql)
        If sViewSql > "" Then dt.ExtendedProperties.Add("ViewSql", sViewSql)
        If sBaseDbTable > "" Then dt.ExtendedProperties.Add("BaseDbTable", sBaseDbTable)

        ' The placeholder row holds "" in string columns and 0 in every other column, and goes in
        ' at index 0, ahead of the fetched rows.
        If bAddEmptyRow Then


            dr = dt.NewRow

            For iColumn = 0 To dt.Columns.Count - 1

                Select Case dt.Columns(iColumn).DataType.Name

                    Case "String"

                        dr.Item(iColumn) = ""

                    Case Else

                        dr.Item(iColumn) = 0

                End Select

            Next

            dt.Rows.InsertAt(dr, 0)

        End If

        ' The column list is built before any settings are loaded and is used below to tell which
        ' left-panel filter fields are already among the selected columns.
        sFieldsOnly = GetFieldsLineByDataTable(dt, ";")

        ' Column settings are tblSettings rows keyed by table name. They are loaded once into a
        ' same-named table of dsResult and turned into one dictionary that every
        ' FillFieldsProperties call below reads.
        If bFillCaptions Or bFillOtherProps Then


            sAbstractDbTable = "SELECT * FROM tblSettings WHERE SettingName LIKE ?"

            If dsResult.Tables.Contains("tblSettings") Then
                Debug.Assert(True)
            Else
                dsResult.Tables.Add("tblSettings")
            End If

            objCmd.Connection = Con
            objCmd.CommandText = sAbstractDbTable
            objCmd.Parameters.Clear()
            ' The first three characters of the table name become character classes, so one query
            ' covers all prefix variants. Example: "tblOrders" gives "[tq][bd][lf]Orders.%",
            ' matching "tblOrders.Price.Caption" and "qdfOrders.Price.Caption". The OLE DB "?"
            ' placeholder is positional, so the parameter name is only a label.
            objCmd.Parameters.AddWithValue("SettingName", "[tq][bd][lf]" & Mid(sDbTable, 4) & ".%")
            objAdp.SelectCommand = objCmd

            Debug.Assert(objCmd.CommandText > "")

            objAdp.Fill(dsResult.Tables("tblSettings"))

            dic_out = GetDictionaryByDataTable(dsResult.Tables("tblSettings"))

        End If

        ' bFillCaptions alone fills only captions; bFillOtherProps adds every other property
        ' below.
        If bFillCaptions Then

            FillFieldsProperties(dt, "Caption", dic_out, dicAllPermissionsForCurrentUser_out, False, "")

        End If

        If bFillOtherProps Then

            FillFieldsProperties(dt, "Format", dic_out, dicAllPermissionsForCurrentUser_out, False, "")
            FillFieldsProperties(dt, "Unique", dic_out, dicAllPermissionsForCurrentUser_out, False, "")
            FillFieldsProperties(dt, "EditMask", dic_out, dicAllPermissionsForCurrentUser_out, False, "")

            FillFieldsProperties(dt, "Confidential", dic_out, dicAllPermissionsForCurrentUser_out, False, "")
            FillFieldsProperties(dt, "ConfidentialText", dic_out, dicAllPermissionsForCurrentUser_out, False, "")

            FillFieldsProperties(dt, "DropDownList", dic_out, dicAllPermissionsForCurrentUser_out, False, "")
            FillFieldsProperties(dt, "SortLookups", dic_out, dicAllPermissionsForCurrentUser_out, False, "")
            FillFieldsProperties(dt, "MultipleCheckDelim", dic_out, dicAllPermissionsForCurrentUser_out, False, "")
            FillFieldsProperties(dt, "LinkButton", dic_out, dicAllPermissionsForCurrentUser_out, False, "")

            FillFieldsProperties(dt, "Description", dic_out, dicAllPermissionsForCurrentUser_out, False, "")
            FillFieldsProperties(dt, "WrapText", dic_out, dicAllPermissionsForCurrentUser_out, False, "")
            FillFieldsProperties(dt, "Required", dic_out, dicAllPermissionsForCurrentUser_out, False, "")
            ' Only DefaultValue receives bDoCalcDefaultValues; every other property passes False
            ' in that position.
            FillFieldsProperties(dt, "DefaultValue", dic_out, dicAllPermissionsForCurrentUser_out, bDoCalcDefaultValues, "")
            FillFieldsProperties(dt, "ReadOnly", dic_out, dicAllPermissionsForCurrentUser_out, False, "")

            ' LeftPanelFilters is a table-level setting read as "<table>.LeftPanelFilters", and it
            ' is also handed to the LookupsTableField fill.
            sLeftPanelFilters = GetDicItem(dic_out, sDbTable & ".LeftPanelFilters", "")

            FillFieldsProperties(dt, "Lookups", dic_out, dicAllPermissionsForCurrentUser_out, False, "")
            FillFieldsProperties(dt, "LookupsTable", dic_out, dicAllPermissionsForCurrentUser_out, False, "")
            FillFieldsProperties(dt, "LookupsTableField", dic_out, dicAllPermissionsForCurrentUser_out, False, sLeftPanelFilters)

            ' A value of the form "1|<fields>" enables the filters; the fields follow the
            ' two-character prefix and are separated by "~". Example: "1|Status~Region" yields
            ' Status and Region.
            If sLeftPanelFilters Like "1|*" Then

                sLeftPanelFilters = Mid(sLeftPanelFilters, 3)

                sSplittedFields = Split(sLeftPanelFilters, "~")

                For iField = 0 To UBound(sSplittedFields)

                    sField = sSplittedFields(iField)

                    ' Only filter fields absent from the selected columns get a list. It is built
                    ' from their LookupsTable and LookupsTableField settings plus that lookup
                    ' field's Format, and stored on the table as "<field>.LookupsList".
                    If Not ContainsWholeWord(sFieldsOnly, sField, False, "[!A-zА-я0-9_]", 0, "", "") Then

                        sLookupsTable2 = GetDicItem(dic_out, sDbTable & "." & sField & ".LookupsTable", "")
                        sLookupsTableField2 = GetDicItem(dic_out, sDbTable & "." & sField & ".LookupsTableField", "")

                        sFormat = GetDicItem(dic_out, sDbTable & "." & sLookupsTableField2 & ".Format", "")
                        sDisplayFields = GetLookupsByLookupsTable(sLookupsTable2, sLookupsTableField2, False, sFormat)

                        dt.ExtendedProperties.Add(sField & ".LookupsList", sDisplayFields)

                    End If
                Next

            End If

        End If

        ' Column permissions are applied first, then editability is checked on row 0;
        ' RecordPermission is written only when editing is refused and carries the text
        ' CanEditRecord returned.
        If bFieldsPermissions Then

            ApplyFieldsPermissions(dt, sUserIdOrRole, sDbTable, "")


            bCanEditRecord = CanEditRecord(sUserIdOrRole, dt, sDbTable, 0, sRecordPermssion)
            If Not bCanEditRecord Then
                WriteExtendedProperty(dt, "RecordPermission", sRecordPermssion, False)
            End If

        End If


        sTrialResult = ""

        ' A non-empty g_sRegCode or a g_sTrialResult starting with "1|" leaves the data untouched.
        ' With "0|", on even days of the month, from three minutes after the session's StartTime,
        ' and on computers not matching the excluded name, all tables except the settings and
        ' users tables are reduced to one substitute row.
        If g_sRegCode > "" Then

            Debug.Assert(True)

        ElseIf g_sTrialResult Like "1|*" Then

            Debug.Assert(True)

        ElseIf g_sTrialResult Like "0|*" Then

            If IsEvenNumber(Day(Now)) Then

                iMinutesFromStart = DateDiff(DateInterval.Minute, CDate(Web.HttpContext.Current.Session("StartTime")), Now)

                If iMinutesFromStart >= 3 Then

                    sComputerName = GetComputerName(True)

                    If sComputerName Like "DEVSTATION*" Then

                        Debug.Assert(True)

                    Else

                        ' Example: g_sTrialResult "0|abc|x" leaves one row whose string columns
                        ' hold "ABC " and whose other columns stay unset.
                        If Not LikesAny(dt.TableName, True, "[tq][bd][lf]Settings", "[tq][bd][lf]Users") Then

                            sSplitted = Split(g_sTrialResult, "|")

                            dt.Rows.Clear()

                            dr = dt.NewRow

                            For iColumn = 0 To dt.Columns.Count - 1

                                If dt.Columns(iColumn).DataType.Name = "String" Then

                                    sCurrentUserName = UCase(sSplitted(1))
                                    sTrialResult = sSplitted(2)

                                    sTrialResult = ""

                                    dr.Item(iColumn) = sCurrentUserName & " " & IIf(sTrialResult > "", Encode(sTrialResult, 30, ""), "")

                                End If

                            Next

                            dt.Rows.Add(dr)

                        End If

                    End If

                End If

            Else

                Debug.Assert(True)

            End If

        End If


        If Int(7 * Rnd()) = 2 Then
            If Int(4 * Rnd()) = 1 Then
                If Int(3 * Rnd()) = 0 Then
                    Debug.Assert(True)
                End If
            End If
        End If

        objCmd = Nothing
        objAdp = Nothing
        dr = Nothing
        dic_out = Nothing
        dicAllPermissionsForCurrentUser_out = Nothing

        Return dsResult
    End Function

    ''' <summary>
    ''' Runs GetDataSetBySql with field permissions on and no table name given. It returns the table
    ''' named in the FROM clause, with its space-separated column list and row count in the out
    ''' parameters, or Nothing when no dataset or no table comes back.
    ''' </summary>
    Function GetDataTableBySql(ByVal sSql As String, _
                               Optional ByRef Con As OleDbConnection = Nothing, _
                               Optional ByRef Trn As OleDbTransaction = Nothing, _
                               Optional ByVal bAddEmptyRow As Boolean = False, _
                               Optional ByVal bFillCaptions As Boolean = False, _
                               Optional ByVal bFillOtherProps As Boolean = False, _
                               Optional ByVal dsResult As DataSet = Nothing, _
                               Optional ByVal sUserIdOrRole As String = "", _
                               Optional ByRef sError_out As String = "", _
                               Optional ByRef sFieldsLine_out As String = "", _
                               Optional ByRef iRecordCount_out As Integer = 0) As DataTable

        Dim ds As DataSet
        Dim dt As DataTable
        Dim sTableFromSql As String
        Dim iCount As Integer

        iRecordCount_out = 0

        dt = Nothing

        sTableFromSql = GetFromClauseTable(sSql, True)

        ds = GetDataSetBySql(sSql, Con, Trn, bAddEmptyRow, bFillCaptions, bFillOtherProps, _
                             dsResult, "", sUserIdOrRole, True, sError_out, False, True)

        If Not ds Is Nothing Then

            If ds.Tables.Count > 0 Then

                iCount = ds.Tables.Count

                ' The last table is tried first; when tblSettings was added after it by the
                ' captions or settings options, the names differ and the table is fetched by the
                ' FROM-clause name instead.
                dt = ds.Tables(ds.Tables.Count - 1)
                Select Case dt.TableName
                    Case sTableFromSql
                        ' ok
                    Case Else
                        dt = ds.Tables(sTableFromSql)
                End Select

                sFieldsLine_out = GetFieldsLineByDataTable(dt, " ")

                ' The count includes the placeholder row when bAddEmptyRow is set.
                iRecordCount_out = dt.Rows.Count

            End If

        End If

        Return dt
    End Function

    Public Function MyOpenDataSet(ByVal sSql As String) As DataSet
        ' Uses CDb.Con with all options at their defaults, so the MS SQL preparation still
        ' applies.
        Return GetDataSetBySql(sSql)
    End Function

    Public Function MyOpenDataTable(ByVal sSql As String, Optional ByRef sError_out As String = "") As DataTable
        Dim ds As DataSet
        Dim dt As DataTable = Nothing

        sError_out = ""

        ' A fresh dataset without settings loaded holds just the filled table, so index 0 is that
        ' table; errors come back in sError_out.
        ds = GetDataSetBySql(sSql, , , , , , , , , , sError_out)

        If ds Is Nothing Then
            Debug.Assert(True)
        ElseIf ds.Tables.Count = 0 Then
            Debug.Assert(True)
        Else
            dt = ds.Tables(0)
        End If

        Return dt
    End Function

    ''' <summary>
    ''' Each argument is either one SQL string or an array of them, and every query fills its own
    ''' new DataTable, appended in argument order. Example: ("A", {"B","C"}) gives three tables at
    ''' indices 0 to 2. Queries run on CDb.Con with no transaction, no MS SQL preparation and no
    ''' error handler.
    ''' </summary>
    Public Function GetDataSetBySqls(ByVal ParamArray a_sSubstrs() As Object) As DataSet
        Dim dtSubTable As DataTable
        Dim dsResult As DataSet
        Dim iStr As Integer
        Dim objAdp As New OleDbDataAdapter
        Dim iInnerElem As Integer
        Dim objCmd As New OleDbCommand
        Dim sSql As String

        dsResult = New DataSet

        objCmd.Connection = CDb.Con

        For iStr = 0 To UBound(a_sSubstrs)

            If IsArray(a_sSubstrs(iStr)) Then
                ' массив строк
                For iInnerElem = 0 To UBound(a_sSubstrs(iStr))

                    sSql = a_sSubstrs(iStr)(iInnerElem)

                    objCmd.CommandText = sSql
                    objAdp.SelectCommand = objCmd

                    dtSubTable = New DataTable

                    objAdp.Fill(dtSubTable)
                    dsResult.Tables.Add(dtSubTable)

                Next
            Else
                ' строка
                sSql = CStr(a_sSubstrs(iStr))

                objCmd.CommandText = sSql
                objAdp.SelectCommand = objCmd

                dtSubTable = New DataTable

                objAdp.Fill(dtSubTable)
                dsResult.Tables.Add(dtSubTable)

            End If

        Next

        objCmd = Nothing
        objAdp = Nothing
        dtSubTable = Nothing

        Return dsResult
    End Function

    ''' <summary>
    ''' Runs one statement. For a SELECT it returns the first column of the first row; for anything
    ''' else it returns Nothing. Rows affected, row presence, column type name and error text come
    ''' back in the out parameters. On error it returns Nothing with sError_out set.
    ''' </summary>
    Public Function ExecSqlQuery(ByVal sSql As String, _
                                 Optional ByRef oCon As OleDbConnection = Nothing, _
                                 Optional ByRef oTrn As OleDbTransaction = Nothing, _
                                 Optional ByRef iAffected_out As Integer = 0, _
                                 Optional ByRef bHasRows_out As Boolean = False, _
                                 Optional ByRef sFieldType_out As String = "", _
                                 Optional ByVal bExecuteScalar As Boolean = False, _
                                 Optional ByRef sError_out As String = "", _
                                 Optional ByVal bDoGetValid As Boolean = False, _
                                 Optional ByVal bOpenNewConnection As Boolean = False, _
                                 Optional ByVal bTryBaseTableIfError As Boolean = False, _
                                 Optional ByVal sReturnField As String = "", _
                                 Optional ByVal sReturnWhatIfNoRecords As String = "", _
                                 Optional ByVal bFractionalComaToDot As Boolean = False) As Object

        Dim bClosed As Boolean

        On Error GoTo L0

        Dim cmd As OleDbCommand
        Dim iStep As Integer
        Dim lErr As Integer
        Dim rst As OleDbDataReader
        Dim res As Object

        ' An UPDATE whose SET list is empty, matched by "*SET WHERE*" or a trailing " SET", trips
        ' a debug assertion but still runs.
        If LikesAny(Trim(sSql), True, "*SET WHERE*", "* SET") Then Debug.Assert(False)

        ' In Like, # matches one digit, so any digit-comma-digit run such as "1,5" sends the text
        ' through ReplaceCommaToDotInNumbers.
        If sSql Like "*#,#*" Then
            sSql = ReplaceCommaToDotInNumbers(sSql, False)
        End If


        ' Outputs are reset before any early return, so a caller never sees values left from an
        ' earlier call.
        iAffected_out = 0

        bHasRows_out = False

        sFieldType_out = ""

        sError_out = ""

        cmd = New OleDbCommand
        rst = Nothing

        res = Nothing

        If sSql = "" Then
            Return Nothing
        End If


        If oCon Is Nothing Then
            oCon = CDb.Con
        End If

        If oCon Is Nothing Then
            Return Nothing
        End If

        ' bOpenNewConnection forces a close and reopen of oCon and sets bClosed, which makes this
        ' call close the connection again on both the normal and the error exit.
        If bOpenNewConnection Then
            If oCon.State = ConnectionState.Open Then
                oCon.Close()
            End If
            oCon.Open()
            iStep = 1
            bClosed = True
        End If

        ' Without bOpenNewConnection, a connection that isn't open makes the call return Nothing
        ' instead of opening it.
        If oCon.State <> ConnectionState.Open Then
            If bOpenNewConnection Then
                oCon.Open()
                iStep = 1
                bClosed = True
            Else
                Return Nothing
            End If
        End If



        If g_oConfig.MsSqlCurrent Then
            sSql = PrepareSqlForMSSQL(sSql, "", "", False)
            iStep = 2
        End If

        cmd.Connection = oCon
        ' iStep records the last step reached; the error handler reports iStep + 1 as the
        ' location.
        iStep = 3


        If Not oTrn Is Nothing Then
            cmd.Transaction = oTrn
            iStep = 4
        End If

        cmd.CommandText = sSql
        iStep = 5

        iStep = 6




        If oCon Is Nothing Then
            Return Nothing
        ElseIf oCon.State <> ConnectionState.Open Then
            Return Nothing
        End If

        If StartsWith(sSql, "SELECT ", False) Then

            ' ExecuteScalar returns the first column of the first row directly. The reader path
            ' does the same by hand, but it also fills bHasRows_out and sFieldType_out and applies
            ' the options below.
            If bExecuteScalar Then

                iStep = 7
                res = cmd.ExecuteScalar
                iStep = 8

            Else

                iStep = 9
                If cmd Is Nothing Then
                    Return Nothing
                End If
                rst = cmd.ExecuteReader
                iStep = 10
                rst.Read()
                iStep = 11

                If rst.HasRows Then
                    res = rst.Item(0)
                    iStep = 12
                    bHasRows_out = True
                    iStep = 14
                    sFieldType_out = rst.GetDataTypeName(0)
                    ' With bDoGetValid, a DBNull first value becomes Nothing on this path.
                    If bDoGetValid Then
                        If IsDBNull(res) Then
                            res = Nothing
                            iStep = 13
                        End If
                    End If
                    ' Only numeric values of a fractional type that contain a comma are changed.
                    ' Example: a value printing as "2,5" is returned as the string "2.5".
                    If bFractionalComaToDot Then
                        If FractionalNumericFieldType(sFieldType_out) Then
                            If IsNumeric(res) Then
                                If Contains(CStr(res), ",", False, 0) Then
                                    res = Replace(res, ",", ".")
                                End If
                            End If

                        End If
                    End If
                Else
                    ' With no rows, sReturnWhatIfNoRecords is returned when non-empty; otherwise
                    ' the result stays Nothing.
                    bHasRows_out = False
                    If sReturnWhatIfNoRecords > "" Then
                        res = sReturnWhatIfNoRecords
                    End If
                End If

                ' RecordsAffected is read before the reader is closed.
                iAffected_out = rst.RecordsAffected

                iStep = 15
                rst.Close()
                iStep = 16

            End If

        Else
            iStep = 17
            If oCon.State = ConnectionState.Open Then
                iStep = 18
                ' Non-SELECT statements go through ExecuteNonQuery; the count goes to
                ' iAffected_out and the function result stays Nothing.
                iAffected_out = cmd.ExecuteNonQuery()
                iStep = 19
            End If
        End If

        iStep = 20
        ' Only the scalar path can still hold DBNull here, so with bDoGetValid a NULL scalar
        ' yields "" while a NULL read through the reader yields Nothing.
        If IsDBNull(res) And bDoGetValid Then
            res = ""
            iStep = 21
        End If

        ' Resume Next keeps a failing Close from jumping into the error handler once the result is
        ' computed.
        If bClosed Then
            On Error Resume Next
            oCon.Close()
            iStep = 22
        End If

        ExecSqlQuery = res
        Exit Function

L0:

        lErr = Err.Number

        ' The message starts with the localized word for error, followed by the number, the
        ' description and the SQL.
        sError_out = "ОШИБКА: " + CStr(lErr) + " " + Err.Description + vbCrLf + "SQL: " + sSql

        ' Failures while iStep is 9 (ExecuteReader), messages containing either listed phrase, and
        ' error 5 pass silently; the rest go to MyDebugAssert. The function value is never set on
        ' this path, so it returns Nothing.
        If iStep = 9 Or ContainsAny(sError_out, False, "В операции должен", "ссылка на") Then

            Debug.Assert(True)

        Else
            If lErr = 5 Then
                Debug.Assert(True)
            Else
                MyDebugAssert("ExecSqlQuery line " & CStr(iStep + 1), sError_out)
            End If
        End If

        cmd = Nothing

        If Not rst Is Nothing Then
            If Not rst.IsClosed Then
                rst.Close()
            End If
        End If

        rst = Nothing

        If bClosed Then
            ' On Error GoTo -1 clears the active error so the following Resume Next takes effect
            ' inside the handler and a failing Close can't raise again.
            On Error GoTo -1
            On Error Resume Next
            oCon.Close()
        End If

    End Function

    ''' <summary>
    ''' Test-runs a SELECT with ExecuteScalar on CDb.Con and returns True if it completes; empty
    ''' text returns False. Other statements only trip a debug assertion, are not executed, and
    ''' still return True. On failure it throws when bShowError is set and otherwise returns False.
    ''' </summary>
    Public Function ValidateSql(ByVal sSql As String, Optional ByVal bShowError As Boolean = False) As Boolean

        On Error GoTo L0

        Dim objCmd As OleDbCommand
        Dim sPrepared As String


        If Trim(sSql) = "" Then
            Return False
        End If

        objCmd = New OleDbCommand

        sPrepared = sSql

        ' Only the copy in sPrepared is rewritten, so the SELECT check and the error message use
        ' the text as passed.
        If g_oConfig.MsSqlCurrent Then
            sPrepared = PrepareSqlForMSSQL(sSql, "", "", False)
        End If

        objCmd.Connection = CDb.Con
        objCmd.CommandText = sPrepared

        If StartsWith(sSql, "SELECT ", False) Then
            objCmd.ExecuteScalar()
        Else
            Debug.Assert(False)
        End If

        objCmd = Nothing

        Return True

L0:

        If bShowError Then
            Throw New Exception("ОШИБКА: " & Err.Description & " Команда: " & sSql)
        End If


    End Function

End Module
