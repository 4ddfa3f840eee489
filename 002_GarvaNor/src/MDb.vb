Imports System.IO
Imports System.Data.OleDb
Imports System.Web

Public Module MDb

    ' ============================================= SAVE / DELETE =====================================================

    Function AddInTableByHtmlForm(ByRef oRequest As HttpRequest, _
                                  ByVal sDbTable As String, _
                                  Optional ByVal sTableFields As String = "", _
                                  Optional ByVal sDbOrConn As String = "", _
                                  Optional ByRef iAffected_out As Integer = 0, _
                                  Optional ByRef sError_out As String = "", _
                                  Optional ByRef vAddedId_out As Object = Nothing _
                                                          ) As String
        ' Builds an INSERT from a posted form and runs it through DbExecSqlQuery. Form entries are
        ' walked in posted order, and each becomes one column/value pair. The result is the
        ' affected-row count as text when a row was added. Otherwise it is DbExecSqlQuery's error
        ' text, which is also copied to sError_out.
        Dim sFieldList As String = "", _
            sValueList As String = "", _
            sSql As String, _
            iAdded As Integer, _
            sResults As String = "", _
            iDelim As Integer = -1, _
            sDelim As String, _
            aTableFields As String()

        ' With an explicit list, names are taken by position. For example, "Name~Age" split on the
        ' delimiter GetDelim returns (called with "~") gives UBound 1. Form positions 0 and 1 then
        ' map to Name and Age. With no list, iDelim stays -1, so every key is mapped from its own
        ' text.
        If sTableFields > "" Then
            sDelim = GetDelim(sTableFields, "~")
            aTableFields = Split(sTableFields, sDelim)
            iDelim = UBound(aTableFields)
        End If

        Dim iCount As Integer = oRequest.Form.Count

        ' The index i counts every posted key, including skipped submit keys. A submit button
        ' posted first therefore still uses up position 0 of the explicit field list.
        For i As Integer = 0 To iCount - 1
            Dim sKey As String = oRequest.Form.AllKeys(i)
            Dim sValue = oRequest.Form(i)
            ' Any key containing "submit" in any letter case is left out of the INSERT, so button
            ' values never become columns.
            If LCase(sKey) Like "*submit*" Then
                Debug.Assert(True)
                Continue For
            End If

            Dim sField As String
            ' The explicit list wins first. Keys fitting the prefix pattern lose their first three
            ' characters, so a key such as txtName becomes the column Name. Any other key is used
            ' whole, bracketed.
            If iDelim >= i Then
                sField = aTableFields(i)
            ElseIf sKey Like "[a-z][a-z][a-z][A-Z]*" Then
                sField = BracketFieldName(Mid(sKey, 4))
            Else
                sField = BracketFieldName(sKey)
            End If
            ' A rejected name aborts the whole insert before any SQL is built or sent.
            If sField Is Nothing Then Return "ERROR: Invalid field name " & sKey

            sFieldList &= IIf(sFieldList > "", ", ", "") & sField
            ' Every value is quoted with single quotes by Quotes, whatever the column type.
            ' Conversion of the text is left to the database.
            sValueList &= IIf(sValueList > "", ", ", "") & Quotes(sValue, "'", False, True, "", False)
        Next

        sSql = "INSERT INTO " & sDbTable & " (" & sFieldList & ") " & _
               "VALUES (" & sValueList & ")"

        ' vAddedId_out is passed through unchanged. The new identity is fetched only if this
        ' function's own caller supplied a non-Nothing placeholder for it.
        DbExecSqlQuery(sSql, iAdded, False, False, sResults, sDbOrConn, vAddedId_out)
        iAffected_out = iAdded
        sError_out = sResults
        If iAdded > 0 Then
            Return iAdded
        Else
            Return sResults
        End If
    End Function


    ' ============================================= EXECUTE SQL QUERY =====================================================

    Function DbExecSqlQuery(ByVal sSql As String, Optional ByRef iAffected_out As Integer = 0, Optional ByRef bHasRows_out As Boolean = False, Optional ByVal bExecuteScalar As Boolean = False, Optional ByRef sError_out As String = "", Optional ByRef sDbOrConn As Object = Nothing, Optional ByRef vAddedId_out As Object = Nothing) As Object
        ' Runs one SQL statement, either on a connection it opens from a name or connection
        ' string, or on a connection object the caller passes in. SELECT returns the first column
        ' of the first row. Other statements return the affected-row count. Failures jump to
        ' ErrorHandler, which fills sError_out and lets the function return Nothing.
        On Error GoTo ErrorHandler
        iAffected_out = 0
        bHasRows_out = False
        sError_out = ""

        Dim bConnLocal As Boolean
        Dim bConnOpened As Boolean
        Dim bAdding As Boolean
        Dim bUpdating As Boolean
        Dim oCI As Globalization.CultureInfo
        Dim iLine As Integer

        Dim oConn As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim oDr As OleDbDataReader = Nothing
        Dim oData As Object
        Dim sConnString As String, _
            sAddedTable As String = ""

        oData = Nothing
        ' Switches the current thread's culture and UI culture to ru-RU when they differ, and
        ' never switches them back. Date and number formatting later on the same thread is
        ' affected too.
        Dim sCultureName As String = Threading.Thread.CurrentThread.CurrentCulture.Name
        If sCultureName <> "ru-RU" Then
            oCI = New Globalization.CultureInfo("ru-RU")
            Threading.Thread.CurrentThread.CurrentCulture = oCI
            Threading.Thread.CurrentThread.CurrentUICulture = oCI
        End If

        ' TypeName chooses the source. A String is resolved into a connection string and opened
        ' here. An object whose type name ends in Connection is used as it is. Anything else
        ' leaves oCmd on a new connection that has no connection string.
        Dim sTypeName As String = TypeName(sDbOrConn)
        Select Case sTypeName
            Case "String"
                ' An empty name falls back to the session's AccessDb value. On a machine whose
                ' name fits the DEVPC pattern, it then falls back to SSClients.
                If sDbOrConn = "" Then
                    sDbOrConn = HttpContext.Current.Session("AccessDb")
                    iLine = 1
                End If
                If sDbOrConn = "" Then
                    If GetComputerName(True) Like "DEVPC*" Then sDbOrConn = "SSClients"
                End If
                If sDbOrConn = "SSClients" Then
                    sDbOrConn = "SSClients.mdb"
                    iLine = 2
                End If
                ' A name ending in .mdb becomes a Jet 4.0 OLE DB connection string. A short name
                ' is first expanded against the site root given by Server.MapPath(""). Any other
                ' text is taken as a complete connection string.
                If LCase(sDbOrConn) Like "*.mdb" Then
                    If IsShortFileName(sDbOrConn) Then
                        sDbOrConn = GuessFullFileName(sDbOrConn, HttpContext.Current.Server.MapPath(""))
                        iLine = 3
                    End If
                    sConnString = "Provider=Microsoft.Jet.OLEDB.4.0;data source=" & sDbOrConn
                    iLine = 4

                    bConnLocal = True
                Else
                    sConnString = sDbOrConn
                    iLine = 5

                    If Contains(sConnString, ".mdb", False, 0) Then
                        bConnLocal = True
                    Else
                        bConnLocal = False
                    End If
                End If

                oConn.ConnectionString = sConnString
                ' iLine is a step marker copied into the error text. For example, a failure inside
                ' Open reports 6, and a failure reading the reader's first row reports 11.
                iLine = 6
                oConn.Open()
                iLine = 7
                ' Only connections opened here are closed at the end. A connection object passed
                ' in stays owned and open for the caller.
                bConnOpened = True

            Case Else
                If sTypeName Like "*Connection" Then
                    oConn = sDbOrConn
                End If
        End Select

        oCmd.Connection = oConn
        iLine = 8
        oCmd.CommandText = sSql
        iLine = 9

        ' Only text starting with "SELECT " takes the query path. Everything else goes to
        ' ExecuteNonQuery.
        If StartsWith(sSql, "SELECT ", False) Then
            If bExecuteScalar Then
                oData = oCmd.ExecuteScalar
                iLine = 10
            Else
                ' Only the first row is read. The reader's first field becomes the result, and
                ' DBNull is mapped to Nothing so callers test a single value. RecordsAffected is
                ' -1 for a SELECT in ADO.NET.
                oDr = oCmd.ExecuteReader()
                iLine = 11
                oDr.Read()
                iLine = 12
                If oDr.HasRows Then
                    oData = oDr.Item(0)
                    iLine = 13
                    If IsDBNull(oData) Then oData = Nothing
                    bHasRows_out = True
                End If
                iAffected_out = oDr.RecordsAffected
                iLine = 14
            End If
        Else
            bAdding = StartsWith(sSql, "INSERT ", False)
            iLine = 15
            bUpdating = StartsWith(sSql, "UPDATE ", False)
            iLine = 16

            iLine = 17
            ' The statement is sent only on an open connection. A passed-in closed connection
            ' leaves the count at 0 and the result Nothing, with no error.
            If oCmd.Connection.State = ConnectionState.Open Then
                iAffected_out = oCmd.ExecuteNonQuery
                iLine = 18
                oData = iAffected_out
            End If
        End If

        ' A new identity is fetched only after an INSERT that reported exactly one row and when
        ' the caller supplied vAddedId_out. With Jet, @@IDENTITY belongs to the connection, so it
        ' must run on the same command before the connection is closed.
        If bAdding Then
            If iAffected_out = 1 Then
                If vAddedId_out Is Nothing Then
                    Debug.Assert(True)
                Else
                    sAddedTable = GetFromClauseTable(sSql, True)
                    iLine = 19

                    oCmd.CommandText = "SELECT @@IDENTITY"
                    iLine = 20
                    oDr = oCmd.ExecuteReader()
                    iLine = 21
                    oDr.Read()
                    iLine = 22
                    If oDr.HasRows Then
                        vAddedId_out = oDr.Item(0)
                        iLine = 23
                        oData = iAffected_out
                    End If
                End If
            Else
                Debug.Assert(True)
            End If
        End If

        '-- Закрытие DataReader для освобождения ресурса
        If Not oDr Is Nothing Then
            ' From here on, errors are ignored, so a failing Close cannot turn a finished
            ' statement into an error.
            On Error Resume Next
            oDr.Close()
            iLine = 24
        End If

        ' And evaluates both sides. The connection is closed only if this call opened it.
        If oConn.State = ConnectionState.Open And bConnOpened Then
            oConn.Close()
            iLine = 25
        End If

        oCmd = Nothing
        oConn = Nothing

        Return oData

ErrorHandler:
        ' The message combines the step marker, error number, description and the SQL text. It is
        ' written to the console and returned through sError_out.
        sError_out = "ОШИБКА in DbExecSqlQuery line " & iLine & " " & Err.Number & ": " & Err.Description & " Команда: " & sSql
        Console.WriteLine(sError_out)

        oCmd.Dispose()
        oCmd = Nothing

        If Not oDr Is Nothing AndAlso Not oDr.IsClosed Then oDr.Close()
        oDr = Nothing

        ' After cleanup the function ends without assigning a result, so callers receive Nothing.
        ' They must check sError_out to tell a failure from an empty SELECT.
        If bConnOpened AndAlso oConn.State = ConnectionState.Open Then oConn.Close()
    End Function

    Function DbGetFullStringBySql(ByVal sSql As String, _
                                  Optional ByVal sRowDelim As String = "<~>", _
                                  Optional ByVal sColDelim As String = "<|>", _
                                  Optional ByRef sDbOrConn As Object = Nothing, _
                                  Optional ByRef sError_out As String = "" _
                                 ) As String
        ' Flattens a SELECT result into one string. Columns are joined by sColDelim and rows by
        ' sRowDelim. The rows come from DbGetDataTableBySql, and each cell is rendered by
        ' GetFieldValue.
        On Error GoTo ErrorHandler
        sError_out = ""
        Dim i As Integer, _
            j As Integer, _
            iLine As Integer = 1

        Dim sResults As String = "", _
            sRow As String, _
            sValue, _
            sField As String
        Dim dt As DataTable
        Dim oCI As Globalization.CultureInfo
        Dim sCultureName As String = Threading.Thread.CurrentThread.CurrentCulture.Name

        ' Forces the ru-RU thread culture, as DbExecSqlQuery does, so cell values are rendered
        ' under the same culture.
        If sCultureName <> "ru-RU" Then
            oCI = New Globalization.CultureInfo("ru-RU")
            Threading.Thread.CurrentThread.CurrentCulture = oCI
            Threading.Thread.CurrentThread.CurrentUICulture = oCI
        End If

        iLine = 2

        ' Statements not starting with "SELECT " return an empty string, with no error text.
        If StartsWith(sSql, "SELECT ", False) Then
            dt = DbGetDataTableBySql(sSql, sDbOrConn, sError_out)
            iLine = 3
            If dt Is Nothing Then
                ' Failures are returned as the result text itself. Only sError_out, when
                ' DbGetDataTableBySql set it, tells them apart from data.
                Return "ОШИБКА: Не удалось открыть - DataTable Is Nothing"
            ElseIf DataTableIsOpen(dt, True, False, 0) Then
                For i = 0 To dt.Rows.Count - 1
                    sRow = ""
                    For j = 0 To dt.Columns.Count - 1
                        sValue = ""
                        sField = ""
                        sField = dt.Columns(j).ColumnName
                        sValue = GetFieldValue(dt, sField, -1, "", "", False, Nothing, False, False, "", False, "", False, i)
                        ' Separators are added only between items. For example, two rows (1, A)
                        ' and (2, B) with the default delimiters give "1<|>A<~>2<|>B".
                        sRow = IIf(sRow > "", sRow & sColDelim, "") & sValue
                    Next j
                    sResults = IIf(sResults > "", sResults & sRowDelim, "") & sRow
                Next i
            Else
                Return "ОШИБКА: Не удалось открыть DataTable"
            End If
        End If

        Return sResults

ErrorHandler:
        sError_out = "ERROR in DbGetFullStringBySql line " & iLine & " " & Err.Number & ": " & Err.Description & " Команда: " & sSql
        Console.WriteLine(sError_out)

        ' An unexpected error returns the same text that goes into sError_out.
        Return sError_out
    End Function

    '-- Extract field value of the last added record, read on oDbOrConn, the connection of the insert
    Function GetIdentity(ByVal sDbTable As String, Optional ByVal sIDField As String = "ID", Optional ByRef oDbOrConn As Object = Nothing)
        ' Returns the last identity value and falls back to the table's MAX of sIDField. Errors
        ' are skipped, so the fallback runs even when the identity query fails.
        On Error Resume Next

        Dim bUseIdentity As Boolean = True

        If bUseIdentity Then
            Dim sSql As String = "SELECT @@IDENTITY"
            ' @@IDENTITY is read on oDbOrConn. A name or empty argument makes DbExecSqlQuery open
            ' a fresh connection, where Jet reports no insert. Only the connection object that did
            ' the INSERT returns its new ID.
            GetIdentity = DbExecSqlQuery(sSql, , , , , oDbOrConn)
            Debug.Assert(GetIdentity <> 1 Or Day(Now) = 19)

        Else

            Dim sSql As String = "SELECT IDENT_CURRENT('" & sDbTable & "')"
            GetIdentity = DbExecSqlQuery(sSql)

            If IsDBNull(GetIdentity) Then
                If sDbTable Like "qdf*" Then
                End If
            End If
        End If

        GetIdentity = GetValid(GetIdentity, "", False)
        ' A missing or zero identity falls back to SELECT MAX on the table. That query goes to
        ' DbExecSqlQuery's default database, not to oDbOrConn. For example, identity 0 and
        ' existing IDs 1 to 56 give 56.
        If Val(CStr(GetIdentity)) = 0 Then
            GetIdentity = GetValid(DbExecSqlQuery("SELECT MAX(" & sIDField & ") FROM " & sDbTable), "", False)
        End If
    End Function

    ' ============================================= GET DATASET =====================================================

    '-- Создает объект Dataset и возвращает его
    Function DbGetDataSetBySql(ByVal sSql As String, _
                               Optional ByVal bAddEmptyRow As Boolean = False, _
                               Optional ByRef oDbNameOrConn As Object = Nothing, _
                               Optional ByRef sError_out As String = "" _
                              ) As DataSet
        ' Fills a DataSet from a SELECT. Errors do not throw under Resume Next. They are detected
        ' through Err.Number checks and reported in sError_out, while the function still returns
        ' the DataSet or Nothing.
        On Error Resume Next
        sError_out = ""
        Dim bConnOpened As Boolean

        Dim oConn As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim oDa As New OleDbDataAdapter
        Dim oDs As DataSet
        Dim oDt As DataTable
        Dim oRow As DataRow
        Dim i As Integer, _
            iLine As Integer = 1
        Dim sSelect As String, _
            sConnection As String

        Dim sTypeName As String = TypeName(oDbNameOrConn)
        iLine = 2

        Select Case sTypeName
            ' An omitted database argument returns Nothing at once. DbGetDataTableBySql relies on
            ' this and substitutes SSClients before calling.
            Case "Nothing"
                Return Nothing
            Case "String"
                ' Only an empty string falls back to the session's AccessDb. Unlike
                ' DbExecSqlQuery, there is no machine-name fallback here.
                If oDbNameOrConn = "" Then
                    oDbNameOrConn = HttpContext.Current.Session("AccessDb")
                    iLine = 3

                End If
            Case Else
        End Select

        Select Case sTypeName
            Case "String"
                If oDbNameOrConn = "SSClients" Then
                    oDbNameOrConn = "SSClients.mdb"

                End If
                If LCase(oDbNameOrConn) Like "*.mdb" Then
                    If IsShortFileName(oDbNameOrConn) Then
                        oDbNameOrConn = GuessFullFileName(oDbNameOrConn, HttpContext.Current.Server.MapPath(""))
                        ' A guessed full path is checked on disk. A missing file returns Nothing
                        ' with the guessed path in sError_out, and no connection is attempted.
                        If FileExists(oDbNameOrConn) Then
                            Debug.Assert(True)
                        Else
                            sError_out = "ERROR: File name not guessed " & oDbNameOrConn

                            Return Nothing
                        End If

                    End If
                    sConnection = "Provider=Microsoft.Jet.OLEDB.4.0;data source=" & oDbNameOrConn

                Else
                    sConnection = oDbNameOrConn
                End If
                iLine = 4

                oConn.ConnectionString = sConnection
                iLine = 5
                oConn.Open()
                iLine = 6
                ' A failed Open only records its error. Execution continues so that Fill below
                ' runs, fails on the closed connection, and overwrites sError_out with its own
                ' message.
                If Err.Number = 0 Then
                    Debug.Assert(True)
                    bConnOpened = True

                Else
                    sError_out = Err.Number & ": " & Err.Description & " " & sConnection

                End If

            Case Else
                If sTypeName Like "*Connection" Then
                    oConn = oDbNameOrConn
                End If
        End Select
        iLine = 7
        oDs = New DataSet
        iLine = 8
        oCmd.Connection = oConn
        iLine = 9
        oCmd.CommandText = sSql
        iLine = 10
        oDa.SelectCommand = oCmd
        iLine = 11
        ' Err is cleared first so that only a Fill failure counts. On failure, the DataSet is
        ' returned with no tables, and DbGetDataTableBySql keeps this message.
        Err.Clear()
        oDa.Fill(oDs)
        If Err.Number <> 0 Then
            sError_out = "ERROR in DbGetDataSetBySql line " & iLine & " " & Err.Number & ": " & Err.Description & " Команда: " & sSql
            Console.WriteLine(sError_out)
            GoTo WayOut
        End If
        iLine = 12
        ' When a batch yields several tables, the last one is used. It is renamed after the table
        ' that GetDbTableFromSql finds in the SQL.
        oDt = oDs.Tables(oDs.Tables.Count - 1)
        iLine = 13
        sSelect = GetDbTableFromSql(sSql)
        iLine = 14
        oDt.TableName = sSelect
        iLine = 15
        ' The SQL that produced the table travels with it under the key "SQL" in
        ' ExtendedProperties.
        oDt.ExtendedProperties.Add("SQL", sSql)

        iLine = 16
        ' The optional blank row goes at index 0, ahead of the data. String columns get "" and
        ' every other column type gets 0.
        If bAddEmptyRow Then
            oRow = oDt.NewRow
            For i = 0 To oDt.Columns.Count - 1
                Select Case oDt.Columns(i).DataType.Name
                    Case "String"
                        oRow.Item(i) = ""
                    Case Else
                        oRow.Item(i) = 0
                End Select
            Next i
            oDt.Rows.InsertAt(oRow, 0)
        End If

WayOut:
        ' The same ownership rule as DbExecSqlQuery applies. Only a connection opened here is
        ' closed.
        If oConn.State = ConnectionState.Open And bConnOpened Then
            oConn.Close()
        End If

        oRow = Nothing
        oDa = Nothing
        oCmd = Nothing
        oConn = Nothing

        Return oDs
    End Function

    Function DbGetDataTableBySql(ByVal sSql As String, _
                                 Optional ByRef oDbOrConn As Object = Nothing, _
                                 Optional ByRef sError_out As String = "" _
                                ) As DataTable
        On Error Resume Next
        sError_out = ""
        Dim oDs As DataSet, _
            oDt As DataTable = Nothing, _
            i As Integer

        ' Nothing or an empty string selects the SSClients database, which DbGetDataSetBySql
        ' resolves to SSClients.mdb under the site root. DbExecSqlQuery instead uses the session's
        ' AccessDb for an empty name.
        If oDbOrConn Is Nothing Then
            oDs = DbGetDataSetBySql(sSql, , "SSClients", sError_out)
        ElseIf TypeOf oDbOrConn Is String AndAlso oDbOrConn = "" Then
            oDs = DbGetDataSetBySql(sSql, , "SSClients", sError_out)
        Else
            oDs = DbGetDataSetBySql(sSql, , oDbOrConn, sError_out)
        End If

        If oDs Is Nothing Then
            Return Nothing
        End If

        i = oDs.Tables.Count()

        ' A DataSet without tables gives Nothing. A generic message is used only when no earlier
        ' error text was recorded.
        If i > 0 Then
            oDt = oDs.Tables(oDs.Tables.Count - 1)
        Else
            If sError_out = "" Then sError_out = "ERROR: No tables in DataSet"
            Return Nothing
        End If

        Return oDt
    End Function

    ' ============================================= SETTINGS =====================================================

    Function DbGetDbSetting(ByVal sSettingName As String, Optional ByRef sDbOrConn As Object = Nothing) As String
        ' Reads one setting from tblSettings, matching SettingName against the quoted name. The
        ' result is the first column of the first match, or Nothing when no row matches or the
        ' query fails.
        Dim sSql As String = "SELECT SettingValue FROM tblSettings WHERE SettingName = " & Quotes(sSettingName, "'", False, True, "", False)
        Return DbExecSqlQuery(sSql, , , , , sDbOrConn)

    End Function

    '-- Вычисляет значение констант, зарегистрированных в сессии (параметры запуска, общие константы пользователя, твики)
    '-- sFieldType_out может вернуть тип String, DateTime и другое
    Function GetGlobalConstantBySession(ByVal sConstantName As String, _
                                        Optional ByVal sDefault As String = "", _
                                        Optional ByRef bFound_out As Boolean = False, _
                                        Optional ByRef sConstantExpression_out As String = "", _
                                        Optional ByRef sFieldType_out As String = "", _
                                        Optional ByRef dtForReplace As DataTable = Nothing, _
                                        Optional ByRef dtA_out As DataTable = Nothing _
                                       ) As String
        ' Resolves a named constant to text, mostly from Session or Application values, and
        ' otherwise from the session's Constants dictionary. Expressions stored there can be SQL,
        ' formulas or functions, and a SELECT among them is run for its first cell. Errors are
        ' skipped under Resume Next.
        On Error Resume Next

        If sConstantName = "НАШ_EMAIL" Then
            Debug.Assert(True)
        End If

        bFound_out = False
        Dim dicS As Collections.Generic.Dictionary(Of String, String) = Nothing
        Dim bSql As Boolean, _
            bExpCheck As Boolean

        Dim sConstantName2 As String, _
            sCons As String = "", _
            sLCons As String, _
            sSection As String = "", _
            sFunc As String, _
            sTableName As String, _
            sCurrentUser As String, _
            sConstantExpression As String = "", _
            sConstant As String

        sFunc = ""
        sLCons = ""
        sConstantName2 = sConstantName

        ' Square brackets, then angle brackets, are stripped, so [CurrentUser], <CurrentUser> and
        ' CurrentUser all reach the same branch.
        If IsInBrackets(sConstantName2, "[", "]", True) Then
            sConstantName2 = RemoveBrackets(sConstantName2, "[", "]")
        End If
        If IsInAngles(sConstantName2, "<", ">", True) Then
            sConstantName2 = RemoveAngles(sConstantName2, "<", ">")
        End If

        ' Branch order matters. The date branch comes before the general dictionary lookup and
        ' matches any name ending in DATE, ДАТА or TIME, so such user constants are looked up
        ' inside that branch.
        If LikesAny(sConstantName2, False, "APPVERSION") Then     '-- или przSSAppTitle
            sConstantExpression = HttpContext.Current.Application("AppVersion")
            Debug.Assert(BeforeDot(sConstantExpression) = 1)

        ElseIf LikesAny(sConstantName2, False, "APPTITLE") Then
            sConstantExpression = "SimpleSite"

        ElseIf LikesAny(sConstantName2, False, "APPNAME") Then
            sConstantExpression = "Простой сайт"

        ElseIf LikesAny(sConstantName2, False, "CurrentDb", "CurrentDatabase", "CurrentDbName", "DATABASE") Then
            sConstantExpression = HttpContext.Current.Session("DbName")

        ElseIf LikesAny(sConstantName2, False, "ConnectionString") Then
            sConstantExpression = HttpContext.Current.Session("ConnectionString")

            '-- Такая сборка есть в formulas и в GetVBCodeForButton
        ElseIf LikesAny(sConstantName2, False, "MsSqlLogin") Then
            sConstantExpression = HttpContext.Current.Session("MsSqlLogin")

        ElseIf LikesAny(sConstantName2, False, "MsSqlPassword") Then
            sConstantExpression = HttpContext.Current.Session("MsSqlPassword")

        ElseIf LikesAny(sConstantName2, False, "CurrentUser", "CurrentUserName", "ТЕКУЩИЙ?ПОЛЬЗОВАТЕЛЬ", "ПОЛЬЗОВАТЕЛЬ") Then
            sConstantExpression = HttpContext.Current.Session("UserName")
            sFieldType_out = "String"

        ElseIf sConstantName2 = "CurrentUserID" Then
            sConstantExpression = HttpContext.Current.Session("UserID")

        ElseIf sConstantName2 = "CurrentUserRole" Then
            sConstantExpression = HttpContext.Current.Session("UserRole")

        ElseIf LikesAny(sConstantName2, False, "CurrentUserFull", "CurrentUserFullName", "CurrentUserFIO") Then '-- К ним могут применяться разные удаления пробелов (типа RemoveMultipleSpaces) в зависимости от найденных спецсимволов
            sConstantExpression = HttpContext.Current.Session("UserFullName")

        ElseIf LikesAny(sConstantName2, False, "DOCUMENTSFOLDER", "DOCUMENTS_FOLDER") Then
            sConstantExpression = HttpContext.Current.Session("DocumentsFolder")

        ElseIf LikesAny(sConstantName2, False, "TEMPLATESFOLDER", "TEMPLATES_FOLDER") Then
            sConstantExpression = HttpContext.Current.Session("TemplatesFolder")

        ElseIf LikesAny(sConstantName2, False, "BACKUPSFOLDER", "BACKUPS_FOLDER") Then
            sConstantExpression = HttpContext.Current.Session("BackupFolder")

        ElseIf LikesAny(sConstantName2, False, "MYDOCUMENTSFOLDER", "USERDOCUMENTSFOLDER") Then

        ElseIf UCase(sConstantName2) = "LASTVIEWEDFILE" Then

        ElseIf UCase(sConstantName2) = "LASTID" Then
            ' The session's LastID wins. When it is empty, the key field value stored for
            ' LastTable is used: for LastTable tblOrders, that is the session key
            ' "tblOrders|KeyFieldValue".
            sConstantExpression = HttpContext.Current.Session("LastID")
            '-- У нас LastID приоритетнее мвс.LastID
            If sConstantExpression = "" Then
                sTableName = HttpContext.Current.Session("LastTable")
                If sTableName > "" Then
                    sConstantExpression = HttpContext.Current.Session(sTableName & "|KeyFieldValue")
                End If

            End If

        ElseIf UCase(sConstantName2) = "LASTTABLE" Then
            sConstantExpression = HttpContext.Current.Session("LastTable")

        ElseIf LikesAny(sConstantName2, False, "*DATE", "*ДАТА", "*TIME", "DATE", "ДАТА", "ВРЕМЯ", "NOW", "NOW()") Then
            If LikesAny(sConstantName2, False, "CURRENTDATE", "CURRENT_DATE", "ТЕКУЩАЯДАТА", "ТЕКУЩАЯ_ДАТА", "DATE", "ДАТА") Then
                ' The fixed date names are formatted directly from Now. For example, the first
                ' pattern yields 05.03.2024 and the second 05.03.2024 14:07.
                sConstantExpression = Format(Now, "dd.MM.yyyy")
            ElseIf LikesAny(sConstantName2, False, "CURRENTDATETIME", "CURRENT_DATE_TIME", "CURRENTDATEANDTIME", "DATE?AND?TIME", "DATEANDTIME", "ТЕКУЩАЯ?ДАТА?И?ВРЕМЯ", "ДАТА?И?ВРЕМЯ", "NOW", "NOW()") Then
                sConstantExpression = Format(Now, "dd.MM.yyyy HH:mm")
            ElseIf LikesAny(sConstantName2, False, "CURRENTTIME", "TIME", "ВРЕМЯ") Then
                sConstantExpression = Format(Now, "Short Time")
            Else
                sCons = HttpContext.Current.Session("Constants")
                ' The dictionary is built from the session's Constants string with the separators
                ' | and ~. An unknown name yields sDefault and marks sSection "0", meaning not
                ' found.
                If DicItemsCount(dicS) = 0 Then dicS = GetDictionaryByFullString(sCons, "|", "~")

                If dicS.ContainsKey(sConstantName2) Then
                    sConstantExpression = dicS.Item(sConstantName2)

                    ' A stored expression is treated as evaluable when it is an SQL command with
                    ' any outer parentheses removed, a FORMULA: text, or a known function call.
                    ' Only a SELECT query sets bExpCheck, so only a SELECT is actually run.
                    If IsSqlCommand(sConstantExpression, True, "") Then
                        bSql = True
                        If IsInParenthesis(sConstantExpression, "(", ")", False, False) Then sConstantExpression = RemoveParentheses(sConstantExpression, "(", ")")
                        bExpCheck = IsSelectQuery(sConstantExpression, False, 0, "")


                    ElseIf StartsWithAny(sConstantExpression, "FORMULA:") Then
                        bSql = True

                    ElseIf IsKnownFunction(BeforeParenthesis(sConstantExpression, "(", ""), sFunc) Then
                        bSql = True

                    End If

                Else
                    sConstantExpression = sDefault
                    sSection = "0"

                End If

                If CBoolPS(sSection) Then
                    sFieldType_out = "DateTime"

                End If
            End If

            '-- Далее три случая в которых sConstantExpression ищем в колонках dtA
        ElseIf LikesAny(sConstantName2, False, "Tree", "TreeText", "TreeCurrentText", "TreeCurrentNode", "CurrentTreeLevel", "CurrentTree", "CurrentTreeText", "CurrentTreeValue") Then
        ElseIf LikesAny(sConstantName2, False, "TreeWhere") Then
        ElseIf LikesAny(sConstantName2, False, "FiltersWhere") Then

        ElseIf LikesAny(sConstantName2, False, "SQL", "CurrentSQL") Then
            sConstantExpression = HttpContext.Current.Session("SQL")

        ElseIf LikesAny(sConstantName2, False, "Where") Then
            sConstantExpression = HttpContext.Current.Session("WHERE")

        ElseIf LikesAny(sConstantName2, False, "Filters", "CurrentFilters") Then
            sConstantExpression = HttpContext.Current.Session("FILTERS")

        ElseIf LikesAny(sConstantName2, False, "ActiveFilters", "CurrentActiveFilters") Then
            sConstantExpression = HttpContext.Current.Session("ACTIVEFILTERS")

        ElseIf LikesAny(sConstantName2, False, "Sort", "CurrentSort", "OrderBy") Then
            sConstantExpression = HttpContext.Current.Session("SORT")

        ElseIf LikesAny(sConstantName2, False, "Table", "CurrentTable") Then
            sConstantExpression = HttpContext.Current.Session("DbTable")

        ElseIf LikesAny(sConstantName2, False, "BaseTable", "BaseDbTable") Then

        Else
            ' Any name not matched above goes through the same dictionary lookup as the date
            ' branch. sCons is reused if already read, and the dictionary is built only when it is
            ' still empty.
            If sCons = "" Then
                sCons = HttpContext.Current.Session("Constants")
            End If

            If DicItemsCount(dicS) = 0 Then dicS = GetDictionaryByFullString(sCons, "|", "~")

            If dicS.ContainsKey(sConstantName2) Then
                sConstantExpression = dicS.Item(sConstantName2)

                If IsSqlCommand(sConstantExpression, True, "") Then
                    If IsInParenthesis(sConstantExpression, "(", ")", False, False) Then sConstantExpression = RemoveParentheses(sConstantExpression, "(", ")")
                    bSql = True

                    bExpCheck = IsSelectQuery(sConstantExpression, False, 0, "")

                ElseIf StartsWithAny(sConstantExpression, "FORMULA:") Then
                    bSql = True

                ElseIf IsKnownFunction(BeforeParenthesis(sConstantExpression, "(", ""), sFunc) Then
                    bSql = True

                End If

            Else
                sConstantExpression = sDefault
                sSection = "0"

            End If
        End If

        ' For evaluable expressions, the substituted text goes to sConstantExpression_out.
        ' Placeholders in angle brackets are filled from dtForReplace, with NULL as the default.
        ' Unbalanced parentheses make the result an empty string.
        If bSql Then
            sConstantExpression_out = sConstantExpression

            If OpenCloseParenthesisEqual(sConstantExpression, 0, 0, True, "", True) Then
                If BookmarksInAnglesExist(sConstantExpression_out, "<", ">", False) Then
                    sConstantExpression_out = ReplaceSomethingInAngles(sConstantExpression_out, dtForReplace, "NULL", "", "")
                End If

                If bExpCheck Then
                    '-- Если sConstantExpression можно применить в dtA
                    dtA_out = DbGetDataTableBySql(sConstantExpression_out)
                    If DataTableIsOpen(dtA_out, True, False, 0) Then
                        sConstantExpression = dtA_out.Rows(0)(0)
                    End If

                    sFieldType_out = dtA_out.Columns(0).DataType.Name
                End If
            Else
                sConstantExpression = ""
            End If
        End If

        If sSection = "0" Then
            '-- Моя наработка по обработке аргументов зарегистрированных в мвс
            If LikesAny(sConstantName2, False, "CurrentUser*") Then
                sCurrentUser = Mid(sConstantName2, 8)
                If sLCons > "" Then
                    sConstantExpression = AfterAndBeforeSubstr("~" & sConstant, "~" & sLCons & "|", "~", True, False, False, False, 1, "")
                    sSection = "1"

                End If

            End If

        End If

        ' bFound_out is False only when the name was missing from the Constants dictionary. Every
        ' fixed branch reports True, even when its session value is empty.
        bFound_out = IIf(sSection = "0", False, True)
        Return sConstantExpression
    End Function

    ' ============================================= BIND CONTROL =====================================================

    Function DoSurroundOrNot(ByVal sReplaceWhat As String, ByVal sReplaceWith As String, ByVal sExp As String, ByVal sLeft As String, ByVal sRight As String, ByVal sTable As String, ByVal sField As String, ByVal sFieldType As String, ByVal sSurround As String, Optional ByVal sCalledFrom As String = "") As String
        ' Decides how a replacement value is written into an expression, judged from the text on
        ' its left (sLeft) and right (sRight), the field type and the sSurround default. An empty
        ' expression returns an empty string.
        On Error Resume Next
        Dim sSurroundByFieldType As String = "", _
            sResultReplaceWith As String = ""
        If sExp = "" Then Return ""

        sResultReplaceWith = sReplaceWith
        ' For NULL, the word is kept inside IsNull( or before IS NULL. It becomes 0 next to an
        ' arithmetic operator or for a numeric field, so that <Qty> * 2 becomes 0 * 2 rather than
        ' NULL * 2.
        If sResultReplaceWith = "NULL" Then
            If EndsWith(Trim(sLeft), "IsNull(", False) Or StartsWith(Trim(sRight), "IS NULL", False) Then
                Debug.Assert(True)

            ElseIf EndsWithMathOperator(Trim(sLeft), "+|-|*|/|^|&", "") Or StartsWithMathOperator(Trim(sRight), "+|-|*|/|^|&", "") Then
                sResultReplaceWith = "0"

            ElseIf NumericFieldType(sFieldType, False, False, False) Then
                sResultReplaceWith = "0"

            ElseIf DateTimeFieldType(sFieldType) Then
                Debug.Assert(True)

            Else
                Debug.Assert(Not DateTimeFieldType(sFieldType) Or Day(Now) = 16)

            End If

            '-- Следующий блок заменяет блок конец "ReplaceSurroundedByQuotes"
        Else

            ' If a quote already sits on either side in the text, the value is left bare to avoid
            ' doubled quotes. For example, sLeft "Name = '" and sRight "'" insert the value as it
            ' is.
            If EndsWith(sLeft, "'", False) And StartsWith(sRight, "'", False) Then
                sSurroundByFieldType = "0"

            ElseIf EndsWith(sLeft, "'", False) Or StartsWith(sRight, "'", False) Then
                sSurroundByFieldType = "0"

            ElseIf EndsWith(sLeft, """", False) And StartsWith(sRight, """", False) Then
                sSurroundByFieldType = "0"

            ElseIf EndsWith(sLeft, """", False) Or StartsWith(sRight, """", False) Then
                sSurroundByFieldType = "0"
                Debug.Assert(Day(Now) = 14)

            ElseIf StartsWithAny(sExp, "EmailTo:", "SmsTo:") Then
                sSurroundByFieldType = "0"

            ElseIf LikesAny(sField, False, "FILTERS", "FILTERSWHERE") Then
                sSurroundByFieldType = "0"

            ElseIf EndsWithAny(sLeft, "' + ", "' & ") Then
                sSurroundByFieldType = "1"

            ElseIf StartsWithAny(sRight, " + '", " & '") Then
                sSurroundByFieldType = "1"

            ElseIf EndsWithOperator(Trim(sLeft), "", True) Or StartsWithOperator(Trim(sRight), "", True) Then
                If StringFieldType(sFieldType) Then
                    sSurroundByFieldType = "1"

                ElseIf NumericFieldType(sFieldType, True, False, False) Then
                    sSurroundByFieldType = "0"

                ElseIf DateTimeFieldType(sFieldType) Then
                    If IsDate(sResultReplaceWith) Then
                        sResultReplaceWith = Surround(sResultReplaceWith, sFieldType, "NULL", True, True, "'", "", False)

                    Else

                        If Not IsSurrounded(sResultReplaceWith, "", 0, False) Then
                            sResultReplaceWith = Quotes(sResultReplaceWith, "'", False, True, "", False)
                        End If

                    End If

                Else
                    ' With an unknown field type, numeric text stays bare and any other text is
                    ' wrapped.
                    If IsNumeric(sResultReplaceWith) Then
                        sSurroundByFieldType = "0"

                    Else
                        sSurroundByFieldType = "1"

                    End If
                End If

            ElseIf StringFieldType(sFieldType) Then
                sSurroundByFieldType = "1"

            End If

            ' sSurroundByFieldType holds "1" to wrap and "0" to leave bare, as read by CBoolPS.
            ' Only when no rule above decided does the caller's sSurround default apply.
            If sSurroundByFieldType = "" Then sSurroundByFieldType = CBoolPS(sSurround)
            If CBoolPS(sSurroundByFieldType) Then
                sResultReplaceWith = Surround(sResultReplaceWith, sFieldType, "NULL", True, True, "'", "", False)

            End If
        End If

        ' A value followed by "]" sits inside a bracketed name, so any surrounding quotes or #
        ' marks are stripped from it again.
        If StartsWith(sRight, "]", False) Then
            sResultReplaceWith = RemoveSurround(sResultReplaceWith, """", "'", "#")
            If EndsWith(sLeft, " & ", False) Then
                sLeft = RemoveEndSubstr(sLeft, " & ", False, True)

            Else
                If EndsWith(sLeft, " + ", False) Then sLeft = RemoveEndSubstr(sLeft, " + ", False, True)
            End If

        ElseIf EndsWith(sLeft, "[", False) Then
        End If

        Return sResultReplaceWith
    End Function

End Module
