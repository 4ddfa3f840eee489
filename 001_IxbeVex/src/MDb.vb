Imports System.Threading
Imports System.Globalization
Imports System.Web

''' <summary>
''' Module-level functions that turn posted form fields into INSERT statements, run SQL over OleDb
''' on a connection they open themselves or one the caller passes in, reshape query results into
''' strings, DataSets and DataTables, and resolve named constants from session state, fixed strings
''' or a session-held dictionary.
''' </summary>
Public Module MDb

    ''' <summary>
    ''' Builds one INSERT from the posted form and hands it to DbExecSqlQuery on sDbOrConn. Column
    ''' names come from sTableFields by position, or else from the form keys. The return type is
    ''' String, so a successful insert returns the affected count as text, such as "1". When nothing
    ''' is affected, it returns the error text that DbExecSqlQuery left in sError_out.
    ''' </summary>
    Function AddInTableByHtmlForm(ByRef oRequest As System.Web.HttpRequest, sDbTable As String, Optional ByVal sTableFields As String = "", Optional sDbOrConn As String = "", Optional ByRef iAffected_out As Integer = Nothing, Optional ByRef sError_out As String = "", Optional ByRef vAddedId_out As Object = Nothing) As String
        Dim sqlQry As String = "", sDbName As String = "", dbCnn As OleDbConnection = Nothing, dbCmd As OleDbCommand = Nothing, dbRead As OleDbDataReader = Nothing
        Dim lErr As Integer, vValue As String, iCount As Integer, vFields() As String, vCount As Integer, sValues As String = ""
        Dim sKey As String, sFields As String = ""
        Dim vResult As Object = Nothing
        Dim sDelim As String
        Dim iAffected As Integer, sError As String = ""
        Dim j As Integer = -1
        ' Form entries are walked by index so that AllKeys(i) and Form(i) refer to the same posted
        ' field.
        iCount = oRequest.Form.Count
        ' vFields is indexed by form position, including entries that are later skipped. With keys
        ' txtName, btnSubmit, txtAge and sTableFields "Name~X~Age", positions 0 and 2 are used and
        ' "X" is ignored. A list shorter than the form leaves j below i, so the later fields fall
        ' back to names taken from their keys.
        If sTableFields > "" Then
            sDelim = GetDelim(sTableFields, "~")
            vFields = Split(sTableFields, sDelim)
            j = UBound(vFields)
        End If
        For i As Integer = 0 To iCount - 1
            sKey = oRequest.Form.AllKeys(i)
            vValue = oRequest.Form(i)
            ' LCase makes the skip independent of the key's case, so any field whose key contains
            ' "submit" (for example a button) adds neither a column nor a value.
            If LCase(sKey) Like "*submit*" Then
                Debug.Assert(True)
            Else
                Dim sField As String
                If j >= i Then
                    sField = vFields(i)
                ElseIf sKey Like "[a-z][a-z][a-z][A-Z]*" Then
                    sField = "[" & Replace(Mid(sKey, 4), "]", "") & "]"
                Else
                    sField = "[" & Replace(sKey, "]", "") & "]"
                End If
                ' Names and values are joined with the same separator in the same loop, so their
                ' positions stay matched in the column and VALUES lists.
                sFields &= IIf(sFields > "", ", ", "") & sField
                sValues &= IIf(sValues > "", ", ", "") & Quotes(vValue)
            End If
        Next
        ' sDbTable goes into the statement exactly as passed, so any brackets or owner prefix must
        ' already be part of it.
        sqlQry = "INSERT INTO " & sDbTable & " (" & sFields & ") VALUES (" & sValues & ")"
        vResult = DbExecSqlQuery(sqlQry, iAffected_out, , , sError_out, sDbOrConn, vAddedId_out)
        ' DbExecSqlQuery resets iAffected_out to 0 on entry and leaves it there when an error
        ' occurs, so this test separates success from failure.
        If iAffected_out > 0 Then
            Return iAffected_out
        Else
            Return sError_out
        End If
    End Function

    ''' <summary>
    ''' Runs one SQL statement. A SELECT returns the first column of the first row, or the
    ''' ExecuteScalar value when bExecuteScalar is set. Any other statement returns the affected-row
    ''' count. sDbOrConn can be a database name, an .mdb path, a connection string, or a connection
    ''' object. An INSERT can also report the new identity through vAddedId_out. On a runtime error
    ''' the function returns Nothing and puts the message in sError_out.
    ''' </summary>
    Function DbExecSqlQuery(sSql As String, Optional ByRef iAffected_out As Integer = 0, Optional ByRef bHasRows_out As Boolean = False, _
    Optional bExecuteScalar As Boolean = False, Optional ByRef sError_out As String = "", _
    Optional ByRef sDbOrConn As Object = Nothing, Optional ByRef vAddedId_out As Object = Nothing)

        Dim cnDb As New OleDbConnection, cmdDb As New OleDbCommand, rdDb As OleDbDataReader = Nothing
        Dim bDbConnIsLocal As Boolean, sDbConnStr As String, bDbCnnStarted As Boolean
        Dim bIsTempDb As Boolean, sTableForIdent As String = ""
        Dim vResult As Object = Nothing

        ' Any runtime error jumps to WayOut. iDebugLineNumber records the last step reached, and
        ' the error message reports it so the failing stage can be found.
        On Error GoTo WayOut
        ' The outputs are reset first, so a caller that reuses variables never sees values left
        ' over from an earlier call when this one fails.
        iAffected_out = 0
        bHasRows_out = False
        sError_out = ""
        Dim iDebugLineNumber As Integer
        Dim sProp$
        ' The current thread is switched to ru-RU and stays that way after the call returns. Later
        ' formatting and parsing on the same thread, including date and number conversions, use
        ' that culture.
        sProp = Thread.CurrentThread.CurrentCulture.Name
        If sProp <> "ru-RU" Then
            Dim customCulture As New System.Globalization.CultureInfo("ru-RU")
            Thread.CurrentThread.CurrentCulture = customCulture
            Thread.CurrentThread.CurrentUICulture = customCulture
        End If
        If sDbOrConn Is Nothing Then sDbOrConn = ""
        ' TypeName returns "String" for text and the class name for objects, so an OleDbConnection
        ' matches "*Connection" below.
        Dim sTypeDbOrConn$ = TypeName(sDbOrConn)
        If sTypeDbOrConn = "String" Then
            If sDbOrConn = "" Then
                ' With no name given, the session's "AccessDb" value is used. On a machine whose
                ' name matches DEVPC*, "SSClients" is used next.
                sDbOrConn = HttpContext.Current.Session("AccessDb")
                iDebugLineNumber = 1
            End If
            If sDbOrConn = "" Then
                If GetComputerName(True) Like "DEVPC*" Then
                    sDbOrConn = "SSClients"
                End If
            End If
            If sDbOrConn = "SSClients" Then
                sDbOrConn = "SSClients.mdb"
                iDebugLineNumber = 2
            End If
            ' An .mdb name is opened through the Jet OLE DB provider. A short file name is first
            ' resolved with GuessFullFileName against Server.MapPath(""), the current request's
            ' physical folder.
            If LCase(sDbOrConn) Like "*.mdb" Then
                If IsShortFileName(sDbOrConn) Then
                    sDbOrConn = GuessFullFileName(sDbOrConn, HttpContext.Current.Server.MapPath(""))
                    iDebugLineNumber = 3
                End If
                sDbConnStr = "Provider=Microsoft.Jet.OLEDB.4.0;data source=" & sDbOrConn
                iDebugLineNumber = 4
                bIsTempDb = True
            Else
                ' Any other text is treated as a complete connection string and is used unchanged.
                sDbConnStr = sDbOrConn
                iDebugLineNumber = 5
                If Contains(sDbConnStr, ".mdb") Then
                    bIsTempDb = True
                Else
                    bIsTempDb = False
                End If
            End If
            cnDb.ConnectionString = sDbConnStr
            iDebugLineNumber = 6
            ' bDbConnIsLocal marks the connection as opened here, so only a connection this
            ' function opened is closed at the end.
            cnDb.Open()
            iDebugLineNumber = 7
            bDbConnIsLocal = True
        ElseIf sTypeDbOrConn Like "*Connection" Then
            ' A caller's connection is used as it is and is not opened here. For a non-SELECT
            ' statement, a connection that is not open skips ExecuteNonQuery at the state check
            ' below, and the result is 0 affected rows with no error.
            cnDb = sDbOrConn
        End If
        cmdDb.Connection = cnDb
        iDebugLineNumber = 8
        cmdDb.CommandText = sSql
        iDebugLineNumber = 9
        ' Only statements that StartsWith recognises as SELECT are read through a reader or
        ' ExecuteScalar. Everything else goes through ExecuteNonQuery.
        If StartsWith(sSql, "SELECT ") Then
            If bExecuteScalar Then
                vResult = cmdDb.ExecuteScalar
                iDebugLineNumber = 10
            Else
                rdDb = cmdDb.ExecuteReader
                iDebugLineNumber = 11
                ' Only the first row is read, and only its first column becomes the result. DBNull
                ' is turned into Nothing so callers can test a single empty case.
                rdDb.Read()
                iDebugLineNumber = 12
                If rdDb.HasRows Then
                    vResult = rdDb(0)
                    iDebugLineNumber = 13
                    If IsDBNull(vResult) Then
                        vResult = Nothing
                    End If
                    bHasRows_out = True
                End If
                ' For a SELECT, a data reader's RecordsAffected is -1, so on this path
                ' iAffected_out comes back as -1 rather than a row count.
                iAffected_out = rdDb.RecordsAffected
                iDebugLineNumber = 14
            End If
        Else
            Dim bAdd As Boolean, bUpd As Boolean
            bAdd = StartsWith(sSql, "INSERT ")
            iDebugLineNumber = 15
            bUpd = StartsWith(sSql, "UPDATE ")
            iDebugLineNumber = 16
            iDebugLineNumber = 17
            If cmdDb.Connection.State = ConnectionState.Open Then
                iAffected_out = cmdDb.ExecuteNonQuery
                iDebugLineNumber = 18
                vResult = iAffected_out
            End If
            If bAdd Then
                If iAffected_out = 1 Then
                    ' The identity is fetched only when the caller passed a non-Nothing
                    ' vAddedId_out and exactly one row was inserted. @@IDENTITY is tracked per
                    ' connection, so it must run on cmdDb before the connection is closed.
                    If vAddedId_out Is Nothing Then
                        Debug.Assert(True)
                    Else
                        sTableForIdent = GetFromClauseTable(sSql, True)
                        iDebugLineNumber = 19
                        cmdDb.CommandText = "SELECT @@IDENTITY"
                        iDebugLineNumber = 20
                        rdDb = cmdDb.ExecuteReader
                        iDebugLineNumber = 21
                        rdDb.Read()
                        iDebugLineNumber = 22
                        If rdDb.HasRows Then
                            vAddedId_out = rdDb(0)
                            iDebugLineNumber = 23
                            vResult = iAffected_out
                        End If
                    End If
                Else
                    Debug.Assert(True)
                End If
            End If
        End If
        If Not rdDb Is Nothing Then
            ' From this point, failures while closing are ignored so that Return vResult is still
            ' reached.
            On Error Resume Next
            rdDb.Close()
            iDebugLineNumber = 24
        End If
        If cnDb.State = ConnectionState.Open And bDbConnIsLocal Then
            cnDb.Close()
            iDebugLineNumber = 25
        End If
        cmdDb = Nothing
        cnDb = Nothing
        Return vResult
WayOut:
        ' After the message is built and cleanup runs, execution reaches End Function without a
        ' Return, so the caller receives Nothing.
        sError_out = "ОШИБКА in DbExecSqlQuery line " & iDebugLineNumber & " " & Err.Number & ": " & Err.Description & " Команда: " & sSql
        Console.WriteLine(sError_out)
        cmdDb.Dispose()
        cmdDb = Nothing
        If Not rdDb Is Nothing Then
            If Not rdDb.IsClosed Then
                rdDb.Close()
            End If
        End If
        rdDb = Nothing
        ' A caller's connection is left open here as well. Ownership stays with whoever opened it.
        If bDbConnIsLocal AndAlso cnDb.State = ConnectionState.Open Then
            cnDb.Close()
        End If
    End Function

    ''' <summary>
    ''' Reads a SELECT through DbGetDataTableBySql and flattens it into one string, with cells
    ''' joined by sColDelim and rows by sRowDelim. Two rows (a,b) and (c,d) give
    ''' "a&lt;|&gt;b&lt;~&gt;c&lt;|&gt;d". A statement that is not a SELECT returns "". On failure,
    ''' the returned text is an error message rather than data.
    ''' </summary>
    Function DbGetFullStringBySql(sSql As String, Optional sRowDelim As String = "<~>", Optional sColDelim As String = "<|>", Optional ByRef sDbOrConn As Object = Nothing, Optional ByRef sError_out As String = "") As String
        Dim dtResult As DataTable
        Dim sRowResult As String = ""

        On Error GoTo WayOut
        sError_out = ""
        Dim iDebugLineNumber As Integer, iCol As Integer = 0
        iDebugLineNumber = 1
        Dim sProp$
        sProp = Thread.CurrentThread.CurrentCulture.Name
        If sProp <> "ru-RU" Then
            Dim customCulture As New System.Globalization.CultureInfo("ru-RU")
            Thread.CurrentThread.CurrentCulture = customCulture
            Thread.CurrentThread.CurrentUICulture = customCulture
        End If
        iDebugLineNumber = 2
        If StartsWith(sSql, "SELECT ") Then
            dtResult = DbGetDataTableBySql(sSql, sDbOrConn, sError_out)
            iDebugLineNumber = 3
            ' When the table is Nothing, the fixed message is returned, while sError_out keeps
            ' whatever DbGetDataTableBySql put there.
            If dtResult Is Nothing Then
                Return "ОШИБКА: Не удалось открыть - DataTable Is Nothing"
            End If
            If DataTableIsOpen(dtResult) Then
                For iRow As Integer = 0 To dtResult.Rows.Count - 1
                    Dim sRow As String = "", sColValue As String, sCol As String
                    For iCol = 0 To dtResult.Columns.Count - 1
                        sColValue = ""
                        sCol = dtResult.Columns(iCol).ColumnName
                        ' GetFieldValue is given the row index as its last argument, so each call
                        ' reads column sCol of row iRow.
                        sColValue = GetFieldValue(dtResult, sCol, -1, "", "", False, Nothing, False, False, "", False, "", False, iRow)
                        ' A delimiter is added only once sRow is non-empty. Cells "", "x"
                        ' therefore give "x", not "<|>x", and a leading empty row is dropped the
                        ' same way at the row level.
                        sRow = IIf(sRow > "", sRow & sColDelim, "") & sColValue
                    Next
                    sRowResult = IIf(sRowResult > "", sRowResult & sRowDelim, "") & sRow
                Next
            Else
                Return "ОШИБКА: Не удалось открыть DataTable"
            End If
        End If
        Return sRowResult
WayOut:
        sError_out = "ERROR in DbGetFullStringBySql line " & iDebugLineNumber & " " & Err.Number & ": " & Err.Description & " Команда: " & sSql
        Console.WriteLine(sError_out)
        Return sError_out
    End Function

    ' @@IDENTITY is read on oDbOrConn, the connection of the insert; without one a new connection
    ' sees no insert and the table's largest sIDField is taken.
    Function GetIdentity(sDbTable As String, Optional sIDField As String = "ID", Optional ByRef oDbOrConn As Object = Nothing)
        Dim vID As Object
        On Error Resume Next

        ' bAccess is fixed at True, so the identity always comes from @@IDENTITY on oDbOrConn.
        Dim bAccess As Boolean = True
        If bAccess Then
            vID = DbExecSqlQuery("SELECT @@IDENTITY", , , , , oDbOrConn)
            Debug.Assert(vID <> 1 Or Day(Now) = 19)
        Else
            vID = DbExecSqlQuery("SELECT IDENT_CURRENT('" & sDbTable & "')")
            If IsDBNull(vID) Then
                If sDbTable Like "qdf*" Then
                End If
            End If
        End If
        vID = GetValid(vID)
        ' Val(CStr(...)) is 0 for Nothing, empty text, non-numeric text and a real 0. Any of these
        ' falls back to the largest sIDField in the table, queried on a new default connection.
        If Val(CStr(vID)) = 0 Then
            vID = GetValid(DbExecSqlQuery("SELECT MAX(" & sIDField & ") FROM " & sDbTable))
        End If

        Return vID
    End Function

    ''' <summary>
    ''' Opens or reuses a connection the same way DbExecSqlQuery does, fills a DataSet from sSql,
    ''' and tags the last table with a name taken from the SQL and with the SQL text itself. Unlike
    ''' DbExecSqlQuery, it has no machine-name fallback, returns Nothing for a Nothing argument, and
    ''' checks that a guessed .mdb file exists. Errors are collected in sError_out instead of being
    ''' raised.
    ''' </summary>
    Function DbGetDataSetBySql(ByVal sSql As String, Optional ByVal bAddEmptyRow As Boolean = False, Optional ByRef oDbNameOrConn As Object = Nothing, Optional ByRef sError_out As String = "") As DataSet
        Dim cnDb As New OleDbConnection, cmdDb As New OleDbCommand, cbDb As New OleDbDataAdapter
        Dim dsTbl As DataSet, dtTbl As DataTable, drEmpty As DataRow = Nothing, sDbConnStr As String, bDbCnnStarted As Boolean
        Dim bIsTempDb As Boolean, bDbConnIsLocal As Boolean
        Dim sTableName As String = ""

        ' Resume Next lets each step continue after an error. Failures are therefore detected by
        ' testing Err.Number at the open and fill steps.
        On Error Resume Next

        sError_out = ""
        Dim iDebugLineNumber As Integer = 1
        Dim sTypeDbOrConn$ = TypeName(oDbNameOrConn)
        iDebugLineNumber = 2
        ' TypeName(Nothing) is "Nothing". Unlike DbGetDataTableBySql, this function does not
        ' substitute a default database.
        If sTypeDbOrConn = "Nothing" Then
            Return Nothing
        End If
        If sTypeDbOrConn = "String" Then
            If oDbNameOrConn = "" Then
                oDbNameOrConn = HttpContext.Current.Session("AccessDb")
                iDebugLineNumber = 3
            End If
        End If
        If sTypeDbOrConn = "String" Then
            If oDbNameOrConn = "SSClients" Then
                oDbNameOrConn = "SSClients.mdb"
            End If
            If LCase(oDbNameOrConn) Like "*.mdb" Then
                If IsShortFileName(oDbNameOrConn) Then
                    oDbNameOrConn = GuessFullFileName(oDbNameOrConn, HttpContext.Current.Server.MapPath(""))
                    ' A short .mdb name that cannot be resolved to an existing file stops the call
                    ' here with Nothing, before any connection is tried.
                    If FileExists(oDbNameOrConn) Then
                        Debug.Assert(True)
                    Else
                        sError_out = "ERROR: File name not guessed " & oDbNameOrConn
                        Return Nothing
                    End If
                End If
                sDbConnStr = "Provider=Microsoft.Jet.OLEDB.4.0;data source=" & oDbNameOrConn
            Else
                sDbConnStr = oDbNameOrConn
            End If
            iDebugLineNumber = 4
            cnDb.ConnectionString = sDbConnStr
            iDebugLineNumber = 5
            cnDb.Open()
            iDebugLineNumber = 6
            If Err.Number = 0 Then
                Debug.Assert(True)
                bDbConnIsLocal = True
            Else
                ' When the open fails, the call carries on. Fill then fails on the unopened
                ' connection, and its message replaces this one in sError_out.
                sError_out = Err.Number & ": " & Err.Description & " " & sDbConnStr
            End If
        ElseIf sTypeDbOrConn Like "*Connection" Then
            cnDb = oDbNameOrConn
        End If
        iDebugLineNumber = 7
        dsTbl = New DataSet
        iDebugLineNumber = 8
        cmdDb.Connection = cnDb
        iDebugLineNumber = 9
        cmdDb.CommandText = sSql
        iDebugLineNumber = 10
        cbDb.SelectCommand = cmdDb
        iDebugLineNumber = 11
        ' Clearing Err first means the test below sees only an error raised by Fill and not one
        ' left from an earlier step.
        Err.Clear()
        cbDb.Fill(dsTbl)
        If Err.Number <> 0 Then
            sError_out = "ERROR in DbGetDataSetBySql line " & iDebugLineNumber & " " & Err.Number & ": " & Err.Description & " Команда: " & sSql
            Console.WriteLine(sError_out)
            ' After a failed Fill, the jump skips the naming and blank row. The DataSet returned
            ' has no tables, which is how DbGetDataTableBySql notices the failure.
            GoTo WayOut
        End If
        iDebugLineNumber = 12
        ' The last table is the one used. For a single SELECT, that is the only table Fill
        ' creates.
        dtTbl = dsTbl.Tables(dsTbl.Tables.Count - 1)
        iDebugLineNumber = 13
        sTableName = GetDbTableFromSql(sSql)
        iDebugLineNumber = 14
        dtTbl.TableName = sTableName
        iDebugLineNumber = 15
        dtTbl.ExtendedProperties.Add("SQL", sSql) 'Запоминаем SELECT-запрос, по которому был получен DataTable
        iDebugLineNumber = 16


        ' The blank row gets "" in String columns and 0 in all others, and is inserted at index 0.
        ' Columns ID (Int32) and Name (String) give the first row (0, "").
        If bAddEmptyRow Then
            drEmpty = dtTbl.NewRow
            For i As Integer = 0 To dtTbl.Columns.Count - 1
                Select Case dtTbl.Columns(i).DataType.Name
                    Case "String"
                        drEmpty(i) = ""
                    Case Else
                        drEmpty(i) = 0
                End Select
            Next
            dtTbl.Rows.InsertAt(drEmpty, 0)
        End If
WayOut:
        ' Both the normal path and the Fill error path close the connection here, but only when
        ' this function opened it.
        If cnDb.State = ConnectionState.Open And bDbConnIsLocal Then
            cnDb.Close()
        End If
        drEmpty = Nothing
        cbDb = Nothing
        cmdDb = Nothing
        cnDb = Nothing
        Return dsTbl
WayOut1:
        sError_out = "ERROR in DbGetDataSetBySql line " & iDebugLineNumber & " " & Err.Number & ": " & Err.Description & " Команда: " & sSql
        Console.WriteLine(sError_out)
    End Function

    ''' <summary>
    ''' Returns the last table of DbGetDataSetBySql's result, or Nothing when there is no DataSet or
    ''' it has no tables. A Nothing or empty argument uses "SSClients" rather than the session's
    ''' "AccessDb".
    ''' </summary>
    Function DbGetDataTableBySql(ByVal sSql As String, Optional ByRef oDbOrConn As Object = Nothing, Optional ByRef sError_out As String = "") As DataTable
        On Error Resume Next
        Dim dsTbl As DataSet
        Dim dtTbl As DataTable = Nothing
        sError_out = ""
        If oDbOrConn Is Nothing Then
            dsTbl = DbGetDataSetBySql(sSql, , "SSClients", sError_out)
        ElseIf TypeOf oDbOrConn Is String AndAlso oDbOrConn = "" Then
            dsTbl = DbGetDataSetBySql(sSql, , "SSClients", sError_out)
        Else
            dsTbl = DbGetDataSetBySql(sSql, , oDbOrConn, sError_out)
        End If
        If dsTbl Is Nothing Then
            Return Nothing
        End If
        Dim iCount As Integer
        iCount = dsTbl.Tables.Count
        If iCount > 0 Then
            dtTbl = dsTbl.Tables(dsTbl.Tables.Count - 1)
        Else
            ' A message already set by DbGetDataSetBySql, such as a Fill error, is kept. The
            ' generic text is used only when no other cause was recorded.
            If sError_out = "" Then sError_out = "ERROR: No tables in DataSet"
            Return Nothing
        End If
        Return dtTbl
    End Function
    Function DbGetDbSetting(sSettingName As String, Optional ByRef sDbOrConn As Object = Nothing) As String
        Dim sSql As String
        ' Reads SettingValue from the tblSettings row whose SettingName matches, through
        ' DbExecSqlQuery's first-cell result. With no matching row or a null value, the result is
        ' Nothing.
        sSql = "SELECT SettingValue FROM tblSettings WHERE SettingName = " & Quotes(sSettingName)
        Return DbExecSqlQuery(sSql, , , , , sDbOrConn)
    End Function

    ''' <summary>
    ''' Resolves a constant name to text. The name is looked up among fixed application strings,
    ''' session values, the current date or time, and then a dictionary parsed from the session's
    ''' "Constants" string. A dictionary value recognised as SQL, a "FORMULA:" expression or a known
    ''' function call is returned through sConstantExpression_out with angle bookmarks filled from
    ''' dtForReplace. A SELECT among these is also run, and its first cell becomes the result.
    ''' </summary>
    Public Function GetGlobalConstantBySession(ByVal sConstantName As String, Optional ByVal sDefault As String = "", Optional ByRef bFound_out As Boolean = False, Optional ByRef sConstantExpression_out As String = "", Optional ByRef sFieldType_out As String = "", Optional ByRef dtForReplace As DataTable = Nothing, Optional ByRef dtA_out As DataTable = Nothing) As String
        Dim sResult As String = "", sIsExpressionCalculated As String = "", bIsSave As Boolean
        Dim sFuncName As String = "", bIsSelectQuery As Boolean
        Dim sConstants As String = "", sUserNamePrefix As String = "", sUserNames As String, sLastTable As String
        Dim dicVariables As Dictionary(Of String, String) = Nothing

        On Error Resume Next
        If sConstantName = "НАШ_EMAIL" Then
            Debug.Assert(True)
        End If
        bFound_out = False
        Dim sCommand = sConstantName
        ' One layer of square brackets, then one layer of angle brackets, is removed, so
        ' "[CurrentUser]" and "<LASTID>" resolve like their bare names.
        If IsInBrackets(sCommand, "[", "]", True) Then
            sCommand = RemoveBrackets(sCommand, "[", "]")
        End If
        If IsInAngles(sCommand, "<", ">", True) Then
            sCommand = RemoveAngles(sCommand, "<", ">")
        End If
        If LikesAny(sCommand, False, "APPVERSION") Then
            sResult = HttpContext.Current.Application("AppVersion")
            Debug.Assert(BeforeDot(sResult) = 1)
        ElseIf LikesAny(sCommand, False, "APPTITLE") Then
            sResult = "SimpleSite"
        ElseIf LikesAny(sCommand, False, "APPNAME") Then
            sResult = "Простой сайт"
        ElseIf LikesAny(sCommand, False, "CurrentDb", "CurrentDatabase", "CurrentDbName", "DATABASE") Then
            sResult = HttpContext.Current.Session("DbName")
        ElseIf LikesAny(sCommand, False, "ConnectionString") Then
            sResult = HttpContext.Current.Session("ConnectionString")
        ElseIf LikesAny(sCommand, False, "MsSqlLogin") Then
            sResult = HttpContext.Current.Session("MsSqlLogin")
        ElseIf LikesAny(sCommand, False, "MsSqlPassword") Then
            sResult = HttpContext.Current.Session("MsSqlPassword")
        ElseIf LikesAny(sCommand, False, "CurrentUser", "CurrentUserName", "ТЕКУЩИЙ?ПОЛЬЗОВАТЕЛЬ", "ПОЛЬЗОВАТЕЛЬ") Then
            sResult = HttpContext.Current.Session("UserName")
            sFieldType_out = "String"
        ElseIf sCommand = "CurrentUserID" Then
            sResult = HttpContext.Current.Session("UserID")
        ElseIf sCommand = "CurrentUserRole" Then
            sResult = HttpContext.Current.Session("UserRole")
        ElseIf LikesAny(sCommand, False, "CurrentUserFull", "CurrentUserFullName", "CurrentUserFIO") Then
            sResult = HttpContext.Current.Session("UserFullName")
        ElseIf LikesAny(sCommand, False, "DOCUMENTSFOLDER", "DOCUMENTS_FOLDER") Then
            sResult = HttpContext.Current.Session("DocumentsFolder")
        ElseIf LikesAny(sCommand, False, "TEMPLATESFOLDER", "TEMPLATES_FOLDER") Then
            sResult = HttpContext.Current.Session("TemplatesFolder")
        ElseIf LikesAny(sCommand, False, "BACKUPSFOLDER", "BACKUPS_FOLDER") Then
            sResult = HttpContext.Current.Session("BackupFolder")
        ElseIf LikesAny(sCommand, False, "MYDOCUMENTSFOLDER", "USERDOCUMENTSFOLDER") Then
        ElseIf UCase(sCommand) = "LASTVIEWEDFILE" Then
        ElseIf UCase(sCommand) = "LASTID" Then
            ' LASTID prefers the session's "LastID". Otherwise it reads the per-table key, so a
            ' LastTable of "tblOrders" reads session "tblOrders|KeyFieldValue".
            sResult = HttpContext.Current.Session("LastID")
            If sResult = "" Then
                sLastTable = HttpContext.Current.Session("LastTable")
                If sLastTable > "" Then
                    sResult = HttpContext.Current.Session(sLastTable & "|KeyFieldValue")
                End If
            End If
        ElseIf UCase(sCommand) = "LASTTABLE" Then
            sResult = HttpContext.Current.Session("LastTable")
        ElseIf LikesAny(sCommand, False, "*DATE", "*ДАТА", "*TIME", "DATE", "ДАТА", "ВРЕМЯ", "NOW", "NOW()") Then
            If LikesAny(sCommand, False, "CURRENTDATE", "CURRENT_DATE", "ТЕКУЩАЯДАТА", "ТЕКУЩАЯ_ДАТА", "DATE", "ДАТА") Then
                sResult = Format(Now, "dd.MM.yyyy")
            ElseIf LikesAny(sCommand, False, "CURRENTDATETIME", "CURRENT_DATE_TIME", "CURRENTDATEANDTIME", "DATE?AND?TIME", "DATEANDTIME", "ТЕКУЩАЯ?ДАТА?И?ВРЕМЯ", "ДАТА?И?ВРЕМЯ", "NOW", "NOW()") Then
                sResult = Format(Now, "dd.MM.yyyy HH:mm")
            ElseIf LikesAny(sCommand, False, "CURRENTTIME", "TIME", "ВРЕМЯ") Then
                ' "Short Time" follows the thread culture, which DbExecSqlQuery may already have
                ' switched to ru-RU.
                sResult = Format(Now, "Short Time")
            Else
                sConstants = HttpContext.Current.Session("Constants")
                ' dicVariables is a local that starts as Nothing on every call, so the session
                ' "Constants" text is parsed here on each call. Entries are split by "|" and the
                ' key and value by "~".
                If DicItemsCount(dicVariables) = 0 Then
                    dicVariables = GetDictionaryByFullString(sConstants, "|", "~")
                End If
                If dicVariables.ContainsKey(sCommand) Then
                    sResult = dicVariables(sCommand)
                    If IsSqlCommand(sResult, True, "") Then
                        bIsSave = True
                        If IsInParenthesis(sResult, "(", ")", False, False) Then
                            sResult = RemoveParentheses(sResult, "(", ")")
                        End If
                        bIsSelectQuery = IsSelectQuery(sResult, False, 0, "")
                    ElseIf StartsWithAny(sResult, "FORMULA:") Then
                        bIsSave = True
                    ElseIf IsKnownFunction(BeforeParenthesis(sResult, "(", ""), sFuncName) Then
                        bIsSave = True
                    End If
                Else
                    ' A name missing from the dictionary returns sDefault and is marked with "0",
                    ' which later sets bFound_out to False.
                    sResult = sDefault
                    sIsExpressionCalculated = "0"
                End If
                If CBoolPS(sIsExpressionCalculated) Then
                    sFieldType_out = "DateTime"
                End If
            End If
        ElseIf LikesAny(sCommand, False, "Tree", "TreeText", "TreeCurrentText", "TreeCurrentNode", "CurrentTreeLevel", "CurrentTree", "CurrentTreeText", "CurrentTreeValue") Then
        ElseIf LikesAny(sCommand, False, "TreeWhere") Then
        ElseIf LikesAny(sCommand, False, "FiltersWhere") Then
        ElseIf LikesAny(sCommand, False, "SQL", "CurrentSQL") Then
            sResult = HttpContext.Current.Session("SQL")
        ElseIf LikesAny(sCommand, False, "Where") Then
            sResult = HttpContext.Current.Session("WHERE")
        ElseIf LikesAny(sCommand, False, "Filters", "CurrentFilters") Then
            sResult = HttpContext.Current.Session("FILTERS")
        ElseIf LikesAny(sCommand, False, "ActiveFilters", "CurrentActiveFilters") Then
            sResult = HttpContext.Current.Session("ACTIVEFILTERS")
        ElseIf LikesAny(sCommand, False, "Sort", "CurrentSort", "OrderBy") Then
            sResult = HttpContext.Current.Session("SORT")
        ElseIf LikesAny(sCommand, False, "Table", "CurrentTable") Then
            sResult = HttpContext.Current.Session("DbTable")
        ElseIf LikesAny(sCommand, False, "BaseTable", "BaseDbTable") Then
        Else
            ' Every name not handled by an earlier branch gets the same dictionary lookup and
            ' expression flagging as the date fallback above.
            If sConstants = "" Then
                sConstants = HttpContext.Current.Session("Constants")
            End If
            If DicItemsCount(dicVariables) = 0 Then
                dicVariables = GetDictionaryByFullString(sConstants, "|", "~")
            End If
            If dicVariables.ContainsKey(sCommand) Then
                sResult = dicVariables(sCommand)
                If IsSqlCommand(sResult, True, "") Then
                    If IsInParenthesis(sResult, "(", ")", False, False) Then
                        sResult = RemoveParentheses(sResult, "(", ")")
                    End If
                    bIsSave = True
                    bIsSelectQuery = IsSelectQuery(sResult, False, 0, "")
                ElseIf StartsWithAny(sResult, "FORMULA:") Then
                    bIsSave = True
                ElseIf IsKnownFunction(BeforeParenthesis(sResult, "(", ""), sFuncName) Then
                    bIsSave = True
                End If
            Else
                sResult = sDefault
                sIsExpressionCalculated = "0"
            End If
        End If

        ' Only values flagged as expressions reach here. sConstantExpression_out receives the raw
        ' expression before bookmarks are substituted.
        If bIsSave Then
            sConstantExpression_out = sResult
            ' An expression whose opening and closing parentheses do not balance produces an empty
            ' result instead of being substituted or run.
            If OpenCloseParenthesisEqual(sResult) Then
                If BookmarksInAnglesExist(sConstantExpression_out) Then
                    sConstantExpression_out = ReplaceSomethingInAngles(sConstantExpression_out, dtForReplace)
                End If
                If bIsSelectQuery Then
                    ' No connection is passed, so the query runs on DbGetDataTableBySql's default
                    ' "SSClients" database.
                    dtA_out = DbGetDataTableBySql(sConstantExpression_out)
                    If DataTableIsOpen(dtA_out) Then
                        sResult = dtA_out.Rows(0)(0)
                    End If
                    ' The reported type is the .NET type name of the first column, such as "Int32"
                    ' or "String".
                    sFieldType_out = dtA_out.Columns(0).DataType.Name
                End If
            Else
                sResult = ""
            End If
        End If
        If sIsExpressionCalculated = "0" Then
            If LikesAny(sCommand, False, "CurrentUser*") Then
                Dim sWithoutPrefix As String = Mid(sCommand, 8)
                If sUserNamePrefix > "" Then
                    sResult = AfterAndBeforeSubstr("~" & sUserNames, "~" & sUserNamePrefix & "|", "~", True, False, False, False, 1, "")
                    sIsExpressionCalculated = "1"
                End If
            End If
        End If

        ' Only a dictionary miss sets "0". Every other branch, including those that leave sResult
        ' empty, reports the name as found.
        bFound_out = IIf(sIsExpressionCalculated = "0", False, True)

        Return sResult
    End Function

    ''' <summary>
    ''' Works out how sReplaceWith should be written when it is placed into sExp between the text
    ''' sLeft and sRight. It decides whether the value keeps NULL, becomes 0 or gets quotes, based
    ''' on neighbouring quotes, operators and sFieldType. Returns "" for an empty sExp. sLeft is
    ''' ByRef and can lose a trailing concatenation operator.
    ''' </summary>
    Public Function DoSurroundOrNot(ByVal sReplaceWhat As String, ByVal sReplaceWith As String, ByVal sExp As String, ByRef sLeft As String, ByVal sRight As String, ByVal sTable As String, ByVal sField As String, ByVal sFieldType As String, ByVal sSurround As String, Optional ByVal sCalledFrom As String = "") As String
        Dim sSurroundRequired As String = "", sReplaceWithDelimited As String = ""

        On Error Resume Next
        If sExp = "" Then
            Return ""
        End If
        sReplaceWithDelimited = sReplaceWith
        ' NULL stays NULL next to "IsNull(" or "IS NULL". It becomes 0 beside an arithmetic or "&"
        ' operator, so "Price * " with NULL yields "Price * 0". Numeric fields also get 0, and
        ' other types keep NULL.
        If sReplaceWithDelimited = "NULL" Then
            If EndsWith(Trim(sLeft), "IsNull(") Or StartsWith(Trim(sRight), "IS NULL") Then
                Debug.Assert(True)
            ElseIf EndsWithMathOperator(Trim(sLeft), "+|-|*|/|^|&", "") Or StartsWithMathOperator(Trim(sRight), "+|-|*|/|^|&", "") Then
                sReplaceWithDelimited = "0"
            Else
                If NumericFieldType(sFieldType, False, False, False) Then
                    sReplaceWithDelimited = "0"
                ElseIf DateTimeFieldType(sFieldType) Then
                    Debug.Assert(True)
                Else
                    Debug.Assert(Not DateTimeFieldType(sFieldType) Or Day(Now) = 16)
                End If
            End If
        Else
            ' If a quote already sits next to the value on either side, the value is inserted as
            ' is. For example, after "Name = '" no second quote is added.
            If EndsWith(sLeft, "'") And StartsWith(sRight, "'") Then
                sSurroundRequired = "0"
            ElseIf EndsWith(sLeft, "'") Or StartsWith(sRight, "'") Then
                sSurroundRequired = "0"
            ElseIf EndsWith(sLeft, """") And StartsWith(sRight, """") Then
                sSurroundRequired = "0"
            ElseIf EndsWith(sLeft, """") Or StartsWith(sRight, """") Then
                sSurroundRequired = "0"
                Debug.Assert(Day(Now) = 14)
            ElseIf StartsWithAny(sExp, "EmailTo:", "SmsTo:") Then
                sSurroundRequired = "0"
            ElseIf LikesAny(sField, False, "FILTERS", "FILTERSWHERE") Then
                sSurroundRequired = "0"
            ElseIf EndsWithAny(sLeft, "' + ", "' & ") Then
                sSurroundRequired = "1"
            ElseIf StartsWithAny(sRight, " + '", " & '") Then
                sSurroundRequired = "1"
            ElseIf EndsWithOperator(Trim(sLeft), "", True) Or StartsWithOperator(Trim(sRight), "", True) Then
                If StringFieldType(sFieldType) Then
                    sSurroundRequired = "1"
                ElseIf NumericFieldType(sFieldType, True, False, False) Then
                    sSurroundRequired = "0"
                ElseIf DateTimeFieldType(sFieldType) Then
                    If IsDate(sReplaceWithDelimited) Then
                        sReplaceWithDelimited = Surround(sReplaceWithDelimited, sFieldType, "NULL", True, True, "'", "", False)
                    ElseIf Not IsSurrounded(sReplaceWithDelimited, "", 0, False) Then
                        sReplaceWithDelimited = Quotes(sReplaceWithDelimited, "'", False, True, "", False)
                    End If
                ElseIf IsNumeric(sReplaceWithDelimited) Then
                    sSurroundRequired = "0"
                Else
                    sSurroundRequired = "1"
                End If
            ElseIf StringFieldType(sFieldType) Then
                sSurroundRequired = "1"
            End If
            ' When no rule above decided, the caller's sSurround flag chooses. The date branch
            ' always arrives here undecided.
            If sSurroundRequired = "" Then
                sSurroundRequired = CBoolPS(sSurround)
            End If
            If CBoolPS(sSurroundRequired) Then
                sReplaceWithDelimited = Surround(sReplaceWithDelimited, sFieldType, "NULL", True, True, "'", "", False)
            End If
        End If
        ' A value directly before "]" is part of a bracketed name. Its quotes, apostrophes and #
        ' marks are stripped, and a trailing " & " or " + " is removed from the caller's sLeft.
        If StartsWith(sRight, "]") Then
            sReplaceWithDelimited = RemoveSurround(sReplaceWithDelimited, """", "'", "#")
            If EndsWith(sLeft, " & ") Then
                sLeft = RemoveEndSubstr(sLeft, " & ", False, True)
            ElseIf EndsWith(sLeft, " + ") Then
                sLeft = RemoveEndSubstr(sLeft, " + ", False, True)
            End If
        ElseIf EndsWith(sLeft, "[") Then
            'Не убирать закавычки, за скобками, так как они значимы в выражении ()
        End If
RetVal: Return sReplaceWithDelimited
    End Function


    '-- Заключает имя поля из формы в квадратные скобки; Nothing, если имя пустое или содержит скобки
    Private Function BracketFieldName(ByVal sName As String) As String
        ' Names that contain a bracket are rejected rather than cleaned. "Name" gives "[Name]",
        ' while "a]b" gives Nothing, unlike AddInTableByHtmlForm, which removes "]" and keeps the
        ' rest.
        If String.IsNullOrEmpty(sName) OrElse sName.IndexOfAny(New Char() {"["c, "]"c}) >= 0 Then
            Return Nothing
        End If
        Return "[" & sName & "]"
    End Function
End Module
