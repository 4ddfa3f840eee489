' Keeps one shared OLE DB connection to either an Access file or an MS SQL database, chosen by the
' MsSqlCurrent flag of MApp.g_oConfig, and a late-bound ADOX catalog tied to that connection's
' string. OpenDb opens or reuses the connection, SetCurrentDb replaces it and can save the choice
' to the config file, and TestMsSqlConnection tries connection strings on its own short-lived
' connection. User, role and permission lookups read the ASP.NET session or run single-value
' queries through ExecSqlQuery. DbTablesFullLine describes every table and view from the
' connection's schema, caches the text in shared fields and in the session, and
' ClearStructureVariables empties both caches so the next read rebuilds it.
Imports System.IO
Imports System.Web
Imports System.Web.Mail
Imports System.Data.OleDb
Imports ADOX
Imports Microsoft.VisualBasic.Strings
Imports System.Web.HttpContext
Imports IxbeVex.MNumbers
Imports IxbeVex.MFiles
Imports IxbeVex.MStrings
Imports IxbeVex.MControls
Imports IxbeVex.MDatasets

Partial Public Class CDb

    ''' <summary>
    ''' ROWD separates one table or view record from the next; COLD separates the six fields inside
    ''' a record: name, column names, column types, column captions, table caption and index
    ''' columns.
    ''' </summary>
    Public Const ROWD As String = "<~>"              'разделитель строк в getTablesFullLine
    Public Const COLD As String = "<|>"              'разделитель колонок в getTablesFullLine
    ''' <summary>
    ''' Shared, so every request and session in the process uses this one connection; SetCurrentDb
    ''' replaces the object and OpenDb and CloseDb open or close it.
    ''' </summary>
    Public Shared m_oCon As OleDbConnection
    ''' <summary>
    ''' Created on the first read of Cat; CloseDb sets it back to Nothing so the next read builds a
    ''' new one.
    ''' </summary>
    Private Shared m_oCat As Object
    ''' <summary>
    ''' Connection string last chosen by OpenDb or SetCurrentDb, compared with the live connection's
    ''' string to decide whether it must be reassigned.
    ''' </summary>
    Private Shared m_sConn As String
    Private Shared m_sUserName As String
    Private Shared m_sUserRole As String
    ''' <summary>
    ''' These five cached strings have session keys of the same names; an empty DbTablesFullLine
    ''' cache means the structure must be reloaded or rebuilt.
    ''' </summary>
    Private Shared m_sDbTablesFullLine As String
    Private Shared m_sTablesNames As String
    Private Shared m_sViewsNames As String
    Private Shared m_sTablesFullLine As String
    Private Shared m_sViewsFullLine As String
    Private Shared m_bLogTableExists As Boolean

    ''' <summary>
    ''' Filled once by the Settings property when it is Nothing and then returned as is on later
    ''' reads.
    ''' </summary>
    Shared m_dicSettings As Dictionary(Of String, String)

    ''' <summary>
    ''' Data source of the connection as last read by DbName or ShortDbName; DbPath returns it
    ''' without refreshing, so it stays empty until one of those runs while the connection is open.
    ''' </summary>
    Private Shared m_sDbName As String
    Private Shared m_lDbVersion As Integer

    'Returns Database connection.
    Public Shared Function Con() As OleDbConnection
        ' With no config loaded this returns Nothing even if m_oCon exists; DatabaseIsOpen checks
        ' for that, while DbName, Cat and DbPassword use the result directly.
        If MApp.g_oConfig Is Nothing Then Return Nothing
        Return m_oCon
    End Function

    'Returns System catologue. Use Cat.Tables, e.t.c.
    Public Shared ReadOnly Property Cat()
        Get
            ' The catalog takes the connection string once, when it is created; later connection
            ' changes reach it only after CloseDb has dropped it.
            If m_oCat Is Nothing Then
                m_oCat = CreateObject("ADOX.Catalog") 'system Catolog adox
                m_oCat.ActiveConnection = Con.ConnectionString
            End If
            Return m_oCat
        End Get
    End Property

    'Opens system Database and Creating Database Connection.
    Public Shared Function OpenDb() As String
        ' Any exception jumps to PROC_ERR, so callers never see an exception: they get "1" on
        ' success or an error text holding the error number and description.
        On Error GoTo PROC_ERR
        If m_oCon Is Nothing Then m_oCon = New OleDbConnection
        ' The config flag decides which of the two configured strings is applied,
        ' MsSqlConnectionString or ConnectionString.
        If MApp.g_oConfig.MsSqlCurrent Then
            If m_oCon.State = ConnectionState.Closed Then
                m_sConn = MApp.g_oConfig.MsSqlConnectionString
                ' The string is reassigned only when it differs; OleDbConnection accepts a new
                ' ConnectionString only while closed, which this branch guarantees.
                If m_sConn <> m_oCon.ConnectionString Then
                    m_oCon.ConnectionString = m_sConn
                End If
                m_oCon.Open()
            ElseIf m_oCon.State = ConnectionState.Open Then
                Debug.Assert(m_sConn > "")
                If m_sConn = m_oCon.ConnectionString Then
                    Debug.Assert(True)
                End If
            End If
        Else
            If m_oCon.State = ConnectionState.Closed Then
                m_sConn = MApp.g_oConfig.ConnectionString
                If m_sConn <> m_oCon.ConnectionString Then
                    m_oCon.ConnectionString = m_sConn
                End If
                m_oCon.Open()
            ElseIf m_oCon.State = ConnectionState.Open Then
                Debug.Assert(m_sConn > "")
                If m_sConn <> m_oCon.ConnectionString Then
                    ' For Access, a mismatch between the remembered and the live string is
                    ' reported through MyDebugAssert, and the connection is not reopened.
                    IxbeVex.MEmails.MyDebugAssert("case01", "")
                End If
            End If
        End If
        ' States other than Closed and Open pass through both branches without an Open call and
        ' still return "1".
        Return "1"
PROC_ERR:
        Return "ОШИБКА: " & Err.Number & ": " & Err.Description
    End Function

    'Closes system Database. Correct working only for Access.
    Public Shared Sub CloseDb()
        ' Errors are ignored, so this can run when nothing was ever opened.
        On Error Resume Next
        ' Dropping the catalog makes the next read of Cat build one against the current connection
        ' string.
        If Not m_oCat Is Nothing Then m_oCat = Nothing
        If Not m_oCon Is Nothing Then
            ' The connection object is kept and only closed, so OpenDb can reopen it with the same
            ' string.
            If m_oCon.State = ConnectionState.Open Then m_oCon.Close()
        End If
    End Sub

    'CLEAR ALL Variables, contains Structure of the System Database.
    'You have to refresh Tables Stracture in your program itself.
    Public Shared Sub ClearStructureVariables()
        ' If there is no current request, the error on the next line is skipped, _Session stays
        ' Nothing, and the shared fields are still cleared.
        On Error Resume Next
        Dim _Session As Web.SessionState.HttpSessionState = HttpContext.Current.Session
        If Not _Session Is Nothing Then
            _Session("DbTablesFullLine") = ""
            _Session("TablesNames") = ""
            _Session("ViewsNames") = ""
            _Session("TablesFullLine") = ""
            _Session("ViewsFullLine") = ""
        End If
        ' Both caches must be emptied: DbTablesFullLine reloads from the session when the shared
        ' field is empty, so clearing only the fields would bring the old structure back.
        m_sDbTablesFullLine = ""
        m_sTablesNames = ""
        m_sViewsNames = ""
        m_sTablesFullLine = ""
        m_sViewsFullLine = ""
    End Sub

    ''' <summary>
    ''' Switches the shared connection to a new Access file or MS SQL database and returns "1" on
    ''' success or an error text. The old connection is always closed and discarded first, so after
    ''' a failure the previous database is no longer connected. The in-memory config is switched to
    ''' MS SQL only after a successful open, and the XML config file is written only when
    ''' bWriteInConfigFile is True.
    ''' </summary>
    Public Shared Function SetCurrentDb(ByVal bMsSql As Boolean, _
                                        ByVal sAccessDb As String, _
                                        ByVal bWriteInConfigFile As Boolean, _
                                        ByVal sMsSqlServer As String, _
                                        ByVal sMsSqlLogin As String, _
                                        ByVal sMsSqlPassword As String, _
                                        ByVal sMsSqlDb As String, _
                                        ByVal bExpressEdition As Boolean, _
                                        ByVal sMsSqlConnectionString As String) As String


        On Error GoTo PROC_ERR
        Dim sAppDataFolder As String
        Dim sDbFullName As String = ""

        'Close before if opened and variables
        If Not m_oCon Is Nothing Then
            ' Runs before anything that can fail, so a failure in path building leaves m_oCon as
            ' Nothing and Con returns Nothing.
            If m_oCon.State = ConnectionState.Open Then m_oCon.Close()
            m_oCon = Nothing
        End If

        If Not bMsSql Then 'Access
            ' Access is marked current in the config before the open is tried, so it stays marked
            ' even if the open later fails.
            MApp.g_oConfig.MsSqlCurrent = False
            ' A bare file name is joined by BuildPath to the session's AppDataFolder, so
            ' "Main.mdb" is looked for in that folder; a full path is used unchanged.
            If IsShortFileName(sAccessDb) Then
                sAppDataFolder = Current.Session.Item("AppDataFolder")
                sDbFullName = BuildPath(sAppDataFolder, sAccessDb)
            Else
                sDbFullName = sAccessDb
            End If
            m_sConn = MApp.g_oConfig.ConnectionString
            ' Keeps the part of the configured Access string that BeforeSubstr cuts off before
            ' "data source=" (matched case-insensitively by the flags passed) and appends the new
            ' file path, so provider settings carry over to the new file.
            m_sConn = m_sConn.BeforeSubstr("data source=", False, 1, True, True, True, 0) & sDbFullName
        Else
            ' For MS SQL the new connection string is built here. The in-memory config is
            ' switched to it once the open succeeds. The XML file is written only further down.
            If sMsSqlConnectionString > "" Then
                ' A complete connection string given by the caller takes precedence over server,
                ' database, login and password.
                m_sConn = sMsSqlConnectionString
            Else
                m_sConn = MSqlServer.BuildMsSqlConnectionString(sMsSqlServer, sMsSqlDb, sMsSqlLogin, sMsSqlPassword, bExpressEdition)
            End If
        End If

        m_oCon = New OleDbConnection
        m_oCon.ConnectionString = m_sConn
        ' A failed open jumps to PROC_ERR; for MS SQL the config has not been touched at that
        ' point.
        m_oCon.Open()
        If m_oCon.State = ConnectionState.Open Then
            If bMsSql Then
                ' Even without saving to the file, the in-memory config now points at the new MS
                ' SQL string, so later OpenDb calls reopen it.
                MApp.g_oConfig.MsSqlCurrent = True
                MApp.g_oConfig.MsSqlConnectionString = m_sConn
            End If
            ' Only when saving is requested are the file name or the server settings copied into
            ' the config object before writing it.
            If bWriteInConfigFile Then 'сохранить в конфиг
                If Not bMsSql Then
                    MApp.g_oConfig.MsSqlCurrent = False
                    MApp.g_oConfig.AccessDb = sDbFullName
                    MApp.g_oConfig.ConnectionString = m_sConn
                Else
                    MApp.g_oConfig.MsSqlCurrent = True
                    MApp.g_oConfig.MsSqlServer = sMsSqlServer
                    MApp.g_oConfig.MsSqlLogin = sMsSqlLogin
                    MApp.g_oConfig.MsSqlPassword = sMsSqlPassword
                    MApp.g_oConfig.MsSqlDb = sMsSqlDb
                    MApp.g_oConfig.ExpressEdition = bExpressEdition
                    MApp.g_oConfig.MsSqlConnectionString = m_sConn
                End If
                ' Writes every config attribute to the XML file, including the MS SQL login and
                ' password set just above.
                MApp.g_oConfig.WriteAllAttributesToXml()
            End If
        End If
        Return "1"

PROC_ERR:
        Return "ОШИБКА: " & Err.Number & ": " & Err.Description
    End Function

    ''' <summary>
    ''' Checks MS SQL settings on a local connection and leaves the shared m_oCon untouched. Returns
    ''' "1|" followed by the connection string that opened, or an error text.
    ''' </summary>
    Public Shared Function TestMsSqlConnection(ByVal sMsSqlServer As String, _
                                      ByVal sMsSqlDb As String, _
                                      ByVal sMsSqlLogin As String, _
                                      ByVal sMsSqlPassword As String, _
                                      ByVal bExpressEdition As String, _
                                      ByVal sMsSqlConnectionString As String) As String
        On Error GoTo PROC_ERR
        Dim sConnStrings() As String, idx As Integer
        Dim sMessage As String = ""
        Dim oCon As New OleDbConnection

        If sMsSqlConnectionString = "" Then
            ' Resume Next lets a failed Open leave the connection closed so the loop can try the
            ' next string; sMessage keeps the description of the latest failure.
            On Error Resume Next 'не возвращать ошибку
            sConnStrings = MSqlServer.GetAllMsSqlConnectionStrings(sMsSqlServer, sMsSqlDb, sMsSqlLogin, sMsSqlPassword, bExpressEdition)
            ' Candidates are tried in order and the first that opens wins; for example, with three
            ' candidates where only the second opens, the result is "1|" followed by the second
            ' string.
            For idx = 0 To UBound(sConnStrings)
                sMsSqlConnectionString = sConnStrings(idx)
                ' Reassigning is allowed here because every earlier candidate failed and left the
                ' connection closed.
                oCon.ConnectionString = sMsSqlConnectionString
                oCon.Open()
                If oCon.State = ConnectionState.Open Then
                    Exit For
                Else
                    sMessage = Err.Description
                End If
            Next idx
            ' Still closed after all candidates: the fixed help text is returned with the last
            ' error description appended.
            If oCon.State = ConnectionState.Closed Then
                Return "ОШИБКА: Не удалось подобрать строку соединения по указанным параметрам. Прочтите типовой вопрос № <a href='http://support.example/faq.htm#45'>45</a>. " & sMessage
            End If
        Else
            ' A caller-supplied string gets one attempt; GoTo PROC_ERR is still in force on this
            ' branch, so a failure returns the error description.
            oCon.ConnectionString = sMsSqlConnectionString
            oCon.Open()
        End If

        If oCon.State = ConnectionState.Open Then
            ' The probe connection is closed again; only the working string is passed back.
            oCon.Close()
        End If
        TestMsSqlConnection = "1|" & sMsSqlConnectionString
        Exit Function

PROC_ERR:
        TestMsSqlConnection = "ОШИБКА: " & Err.Description
    End Function


    ''' <summary>
    ''' While the connection is open this refreshes the cached value from its DataSource; otherwise
    ''' the last cached value is returned.
    ''' </summary>
    Public Shared ReadOnly Property DbName As String
        Get
            If Con.State = ConnectionState.Open Then m_sDbName = Con.DataSource
            Return m_sDbName
        End Get
    End Property

    ''' <summary>
    ''' Returns the cached value only, without looking at the connection.
    ''' </summary>
    Public Shared ReadOnly Property DbPath As String
        Get
            Return m_sDbName
        End Get
    End Property

    ''' <summary>
    ''' Reads the connection only while the cache is empty, then shortens the name with
    ''' GetShortFileName.
    ''' </summary>
    Public Shared ReadOnly Property ShortDbName As String
        Get
            If m_sDbName = "" Then
                If Con.State = ConnectionState.Open Then m_sDbName = Con.DataSource
            End If
            ShortDbName = GetShortFileName(m_sDbName, True)
        End Get
    End Property

    Public Shared ReadOnly Property DBMS() As String
        Get
            ' IIf yields an Object holding one of the two labels, which is converted to the
            ' declared String.
            Return IIf(g_oConfig.MsSqlCurrent, "MS SQL", "MS Access")
        End Get
    End Property

    Public Shared ReadOnly Property MsSqlCurrent As Boolean
        Get
            Return g_oConfig.MsSqlCurrent
        End Get
    End Property

    Public Shared ReadOnly Property AccessCurrent As String
        Get
            ' The Boolean is converted to the declared String type, so callers receive "True" or
            ' "False".
            Return Not g_oConfig.MsSqlCurrent
        End Get
    End Property

    Public Shared ReadOnly Property DbPassword() As String
        Get
            Dim sConn As String
            sConn = Con.ConnectionString
            ' Takes the text after the Jet password key up to the next semicolon; for "...;Jet
            ' OLEDB:Database Password=abc;..." the result is "abc".
            Return sConn.AfterSubstr("Jet OLEDB:Database Password=", False, 1, False, False, 1, 0).BeforeSubstr(";", False, 1, True, True, False, 0)
        End Get
    End Property

    Public Shared Function DatabaseIsOpen() As Boolean
        ' AndAlso stops when Con is Nothing, so State is read only on an existing connection.
        DatabaseIsOpen = ((Not Con Is Nothing) AndAlso Con.State = ConnectionState.Open)
    End Function

    Public Shared ReadOnly Property UserID As Integer
        Get
            ' Session values are converted to the declared types; with no current request these
            ' getters throw.
            Return Current.Session.Item("UserID")
        End Get
    End Property

    Public Shared ReadOnly Property UserName As String
        Get
            Return Current.Session.Item("UserName")
        End Get
    End Property

    Public Shared ReadOnly Property UserRole As String
        Get
            Return Current.Session.Item("UserRole")
        End Get
    End Property

    Public Shared ReadOnly Property PermissionsByRoles As Boolean
        Get
            Dim sTemp As String = ""
            ' Only a positive answer is cached in the session, so while the setting is anything
            ' other than ByRoles, every read queries tblSettings again.
            sTemp = Current.Session.Item("PermissionsByRoles")
            If Len(sTemp) = 0 Then
                Dim sSql As String = "SELECT SettingValue FROM tblSettings WHERE SettingName = 'PermissionsBy'"
                Dim sPermissionsBy As String = ExecSqlQuery(sSql, Nothing, Nothing, 0, False, "", False, "", False, False, False, "", "", False)
                If sPermissionsBy = "ByRoles" Then
                    sTemp = "1"
                    Current.Session.Item("PermissionsByRoles") = sTemp
                End If
            End If
            ' sTemp is either "1" or whatever the session held, and CBoolPS turns that into the
            ' result.
            Return CBoolPS(sTemp)
        End Get
    End Property

    Public Shared Function GetUserNameByID(ByVal sUserIdOrRole As String) As String
        'is it UserName ot UserRole
        GetUserNameByID = ""
        ' A numeric ID is appended to the SQL as it is; any other input returns "".
        If IsNumeric(sUserIdOrRole) Then
            Dim sSql As String = "SELECT UserName FROM tblUsers WHERE ID = " & sUserIdOrRole
            GetUserNameByID = ExecSqlQuery(sSql, Nothing, Nothing, 0, False, "", False, "", False, False, False, "", "", False)
        ElseIf sUserIdOrRole Like "*_" & "#*" Then
        End If
    End Function

    Public Shared Function GetUserIdByName(ByVal sUserName As String) As Integer
        On Error Resume Next
        Dim sResult As String = ""
        ' The user lookup is run only when tblUsers exists; errors are suppressed for the whole
        ' function.
        If DbTableExists("tblUsers", False) Then
            Dim sSql As String = "SELECT ID FROM tblUsers WHERE UserName = " & Quotes(sUserName, "'", False, True, "", False)
            sResult = ExecSqlQuery(sSql, Nothing, Nothing, 0, False, "", False, "", False, False, False, "", "", False)
        End If
        Return sResult
    End Function

    Public Shared Function GetUserRoleByID(ByVal sUserIdOrRole As String) As String
        'is it UserName ot UserRole
        If IsNumeric(sUserIdOrRole) Then
            Dim sSql As String = "SELECT UserRole FROM tblUsers WHERE ID = " & sUserIdOrRole
            GetUserRoleByID = ExecSqlQuery(sSql, Nothing, Nothing, 0, False, "", False, "", False, False, False, "", "", False)
        Else
            ' A non-numeric argument is taken to be a role already and is returned unchanged.
            GetUserRoleByID = sUserIdOrRole
        End If
    End Function

    Public Shared Function GetUserIdByUserName(ByVal sUserName As String) As Integer

        ' Unlike GetUserIdByName there is no table check or error suppression, and the query
        ' result is converted to Integer.
        Dim sSql As String = "SELECT ID FROM tblUsers WHERE UserName = " & Quotes(sUserName, "'", False, True, "", False)
        GetUserIdByUserName = ExecSqlQuery(sSql, Nothing, Nothing, 0, False, "", False, "", False, False, False, "", "", False)

    End Function

    'get datasets
    Public Shared Function GetUsersDataSet(ByVal sUserIdOrRole As String) As Data.DataSet
        ' Returns every user, ordered by ID, in a DataSet table named "Users".
        Dim sSql As String = "SELECT * FROM tblUsers ORDER BY ID"
        Return GetDataSetBySql(sSql, Nothing, Nothing, False, False, False, Nothing, "Users", "", False, "", False, True)
    End Function

    ''' <summary>
    ''' Lists the .mdb and .dat file names in a folder, defaulting to the session's AppFolder, as a
    ''' one-column table; the current Access database and any error text travel in
    ''' ExtendedProperties.
    ''' </summary>
    Public Shared Function GetDatabases(ByVal sUserIdOrRole As String, ByVal sFolder As String) As DataTable
        ' Errors are suppressed, so a failure while listing returns a partial or empty table.
        On Error Resume Next
        Dim info As System.IO.FileInfo
        Dim dt As DataTable, dr As DataRow
        Dim sFileName As String
        Dim sError As String = ""

        'формируем Datatable
        dt = New DataTable()
        dt.TableName = "Databases"
        dt.Columns.Add("Database", GetType(System.String))

        If sFolder = "" Then sFolder = HttpContext.Current.Session.Item("AppFolder")

        If IxbeVex.MFiles.FolderExists(sFolder) Then
            For Each info In My.Computer.FileSystem.GetDirectoryInfo(sFolder).GetFiles()
                sFileName = info.Name
                ' Only the bare file name is stored, not the path.
                If LikesAny(sFileName, False, New String() {"*.mdb", "*.dat"}) Then
                    dr = dt.NewRow()
                    dr(0) = sFileName
                    dt.Rows.Add(dr)
                End If
            Next
        Else
            ' A missing folder gives an empty table whose "Message" property holds the error text.
            sError = "ОШИБКА: Папка " & sFolder & " для хранения файлов баз данных .mdb не существует."
        End If
        ' CurrentDb and Message are added in every case, so callers can read them without checking
        ' for presence.
        dt.ExtendedProperties.Add("CurrentDb", MApp.g_oConfig.AccessDb)
        dt.ExtendedProperties.Add("Message", sError)
        Return dt
    End Function

    Public Shared ReadOnly Property Settings As Dictionary(Of String, String)
        Get
            If m_dicSettings Is Nothing Then
                ' The LIKE pattern keeps setting names whose first three letters come from the
                ' bracket sets, for example names starting with "tbl"; the dictionary is cached
                ' after the first read.
                m_dicSettings = GetDictionaryBySql("SELECT * FROM tblSettings WHERE SettingName LIKE '[tq][bd][lf]%'")
            End If
            Return m_dicSettings
        End Get
    End Property

    ''' <summary>
    ''' Builds or returns the text describing all tables and views of the current database, using
    ''' ROWD between records and COLD between fields.
    ''' </summary>
    Public Shared Property DbTablesFullLine As String
        Get
            On Error Resume Next
            Dim sResult As String = ""
            Dim dic As Dictionary(Of String, String)
            Dim dtColumns As DataTable, dtIndexes As DataTable, datatable3 As DataTable, dtTables As DataTable
            Dim lRow0 As Integer, lRow As Integer
            Dim sTableName As String, sFieldName As String, sFieldCaption As String, sFieldFullTypeName As String
            Dim sTableType As String
            Dim sIndexName As String, sIndexFieldNames As String = ""
            Dim sColumnsNames As String, sColumnsTypes As String, sColumnsCaptions As String
            Dim sPairTableName As String, sTableCaption As String
            Dim sFullRow As String
            Dim sTablesFullLine As String = "", sTablesNames As String = ""
            Dim sViewsFullLine As String = "", sViewsNames As String = ""

            Dim fBegTime As Single = Timer

            ' The shared fields are process-wide, so once any session has filled them, later reads
            ' from every session return them without looking at their own session.
            If m_sDbTablesFullLine = "" Then
                m_sDbTablesFullLine = HttpContext.Current.Session.Item("DbTablesFullLine")
                m_sTablesNames = HttpContext.Current.Session.Item("TablesNames")
                m_sViewsNames = HttpContext.Current.Session.Item("ViewsNames")
                m_sTablesFullLine = HttpContext.Current.Session.Item("TablesFullLine")
                m_sViewsFullLine = HttpContext.Current.Session.Item("ViewsFullLine")
            End If
            ' Still empty after the session check: rebuild everything from the connection's
            ' schema.
            If m_sDbTablesFullLine = "" Then
                m_sTablesNames = ""
                m_sTablesFullLine = ""
                m_sViewsFullLine = ""

                ' From here on an error skips to PROC_ERR, which logs it; the property's return
                ' value is then never set.
                On Error GoTo PROC_ERR
                ' OLE DB schema tables: one row per table or view, one per column, and one per
                ' column of each index.
                dtTables = Con.GetSchema("TABLES")
                dtColumns = Con.GetSchema("COLUMNS")
                dtIndexes = Con.GetSchema("INDEXES")
                dic = GetDictionaryBySql("SELECT * FROM tblSettings WHERE SettingName LIKE '[tq][bd][lf]%'")

                For lRow0 = 0 To dtTables.Rows.Count - 1
                    sColumnsNames = "" : sColumnsTypes = ""
                    With dtTables.Rows(lRow0)
                        sTableName = .Item("TABLE_NAME").ToString
                        sTableType = .Item("TABLE_TYPE").ToString
                        If sTableName = "" Then
                            Debug.Assert(True)
                        End If
                        ' Only base tables are described here, and system or temporary tables
                        ' matching "MSys*" or "~*" are skipped; views are added separately below.
                        If sTableType = "TABLE" Then
                            If Not LikesAny(sTableName, False, New String() {"MSys*", "~*"}) Then
                                sColumnsNames = "" : sColumnsTypes = "" : sColumnsCaptions = ""
                                sIndexFieldNames = ""
                                sPairTableName = ""
                                sTableCaption = ""
                                ' Filtering by table and sorting by ORDINAL_POSITION keeps the
                                ' column order of the table definition.
                                dtColumns.DefaultView.RowFilter = "[TABLE_NAME] = " & Quotes(sTableName, "'", False, True, "", False)
                                dtColumns.DefaultView.Sort = "ORDINAL_POSITION"
                                For lRow = 0 To dtColumns.DefaultView.Count - 1
                                    sFieldName = dtColumns.DefaultView(lRow).Item("COLUMN_NAME").ToString
                                    sFieldFullTypeName = dtColumns.DefaultView(lRow).Item("DATA_TYPE").ToString
                                    ' A field's caption comes first from the setting
                                    ' "Table.Field.Caption", e.g. "tblGoods.Price.Caption", then
                                    ' from FillProp using the pair table, and finally from the
                                    ' field name itself.
                                    If dic.ContainsKey(sTableName & "." & sFieldName & ".Caption") Then
                                        sFieldCaption = dic(sTableName & "." & sFieldName & ".Caption")
                                    Else
                                        If sPairTableName = "" Then
                                            ' GetPairTable is called at most once per table; the
                                            ' result is reused for later fields and for the table
                                            ' caption.
                                            sPairTableName = GetPairTable(sTableName, False)
                                        End If
                                        sFieldCaption = FillProp(dic, sFieldName & ".Caption", sTableName, sPairTableName, "", "", "")
                                    End If
                                    If sFieldCaption = "" Then
                                        sFieldCaption = sFieldName
                                    End If
                                    ' Names and captions are joined with ";", types with a space;
                                    ' DATA_TYPE is the numeric OLE DB type code written as text.
                                    sColumnsNames = sColumnsNames & IIf(sColumnsNames > "", ";", "") & sFieldName
                                    sColumnsTypes = sColumnsTypes & IIf(sColumnsTypes > "", " ", "") & sFieldFullTypeName
                                    sColumnsCaptions = sColumnsCaptions & IIf(sColumnsCaptions > "", ";", "") & sFieldCaption
                                Next
                                'таблицу в tblSettings генерируем в getTablesFullLine global если ее нет
                                If dic.ContainsKey(sTableName & ".Caption") Then
                                    ' The table caption is found the same way: the "Table.Caption"
                                    ' setting first, otherwise FillProp.
                                    sTableCaption = dic(sTableName & ".Caption")
                                Else
                                    If sPairTableName = "" Then
                                        sPairTableName = GetPairTable(sTableName, False)
                                    End If
                                    sTableCaption = FillProp(dic, "Caption", sTableName, sPairTableName, "", "", "")
                                End If

                                ' Each INDEXES row is one column of one index, so a column used in
                                ' two indexes is listed twice and index names are not kept.
                                dtIndexes.DefaultView.RowFilter = "[TABLE_NAME] = " & Quotes(sTableName, "'", False, True, "", False)
                                For lRow = 0 To dtIndexes.DefaultView.Count - 1
                                    sIndexName = dtIndexes.DefaultView(lRow).Item("COLUMN_NAME").ToString
                                    sIndexFieldNames = sIndexFieldNames & IIf(sIndexFieldNames > "", ";", "") & sIndexName
                                Next

                                'table name & COLD & columns names & COLD & _
                                'columns types & COLD & _
                                'columns captions & COLD & _
                                'table caption & COLD & _
                                'index column names
                                sFullRow = String.Concat(sTableName, COLD, sColumnsNames, COLD, sColumnsTypes, COLD, sColumnsCaptions, COLD, sTableCaption, COLD, sIndexFieldNames)

                                ' Records are joined with ROWD and table names with ";".
                                sTablesFullLine = IIf(sTablesFullLine > "", sTablesFullLine & ROWD, "") & sFullRow
                                sTablesNames = IIf(sTablesNames > "", sTablesNames & ";", "") & sTableName
                            End If
                        End If
                    End With
                Next

                'VIEWS
                If Trim(sViewsFullLine) = "" Then
                    ' Views come from a separate builder for each DBMS, which gets the same
                    ' delimiters and settings dictionary and also receives sViewsNames.
                    If g_oConfig.MsSqlCurrent Then
                        sViewsFullLine = MSqlServer.GetViewsFullLineForMsSql(COLD, ROWD, dic, sViewsNames)
                    Else 'MS Access
                        sViewsFullLine = MAdox.GetViewsFullLineByADO(COLD, ROWD, dic, sViewsNames)
                    End If
                End If
                m_sTablesNames = sTablesNames
                m_sViewsNames = sViewsNames
                m_sTablesFullLine = sTablesFullLine
                m_sViewsFullLine = sViewsFullLine
                ' The combined text is tables, then ROWD, then views; with two tables and one view
                ' that is "T1<|>...<~>T2<|>...<~>V1<|>...", and with no views it ends in a
                ' trailing ROWD.
                m_sDbTablesFullLine = sTablesFullLine & ROWD & sViewsFullLine

                dtTables = Nothing : datatable3 = Nothing : dtColumns = Nothing

                ' Session writes may fail outside a request; those errors are ignored because the
                ' shared fields already hold the result.
                On Error Resume Next
                HttpContext.Current.Session("DbTablesFullLine") = m_sDbTablesFullLine
                HttpContext.Current.Session("TablesNames") = m_sTablesNames
                HttpContext.Current.Session("ViewsNames") = m_sViewsNames
                HttpContext.Current.Session("TablesFullLine") = m_sTablesFullLine
                HttpContext.Current.Session("ViewsFullLine") = m_sViewsFullLine

                Dim fEndTime As Single = Timer
                Dim fWork As Single = fEndTime - fBegTime
            End If
            ' Cached, restored or freshly built, the combined text is returned.
            DbTablesFullLine = m_sDbTablesFullLine
            Exit Property
PROC_ERR:
            ' The error number and description are passed to ErrorHandler under this property's
            ' name.
            sResult = Err.Number & ": " & Err.Description
            ErrorHandler("DbTablesFullLine", "", "", Err.Number, sResult)
        End Get
        Set(value As String)
            ' An empty value clears every structure cache, session included; a non-empty value
            ' replaces only the combined text, and the other four fields and the session stay
            ' unchanged.
            m_sDbTablesFullLine = value
            If value = "" Then ClearStructureVariables()
        End Set
    End Property

End Class
