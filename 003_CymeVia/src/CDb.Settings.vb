Imports System.Collections.Generic
Imports System.Data.OleDb
Imports System.Web
Imports IxbeVex.MStrings
Imports IxbeVex.MFiles
Imports IxbeVex.MNumbers
Imports IxbeVex.MDictionary
Imports IxbeVex.MDatasets

Partial Public Class CDb
    ''' <summary>
    ''' Cached administrator user id, shared by every caller. Zero means it has not been looked up
    ''' yet; AdminUserID fills it on first use and stores a non-zero value from then on.
    ''' </summary>
    Private Shared m_iAdminUserId As Integer

    ''' <summary>
    ''' Builds a new Access file from the current database and returns a user-facing message. It
    ''' either copies the current file or creates an empty catalog and copies each table and query
    ''' into it. Then it clears the requested tables and saved filters in that temporary file and
    ''' compacts it into the target name. Errors before the compact step jump to ErrHandler. After
    ''' that point they are checked through Err.
    ''' </summary>
    Public Shared Function CreateAccessDb(ByVal sUserIdOrRole As String, ByVal sNewDbName As String, ByVal sClearTables As String _
        , Optional ByVal bRecreateDbStructure As Boolean = False) As String
        Dim asClearTables() As String
        Dim sSql As String
        Dim oCon As OleDbConnection
        Dim i As Integer
        Dim sConStringNew As String
        Dim sTable As String
        Dim sNotCopiedViews As String
        Dim sMsg As String

        On Error GoTo ErrHandler

        ' The new database takes its structure from the current one, so with nothing open there is
        ' nothing to copy from; the caller gets an explanatory message instead of an error.
        If DbName = "" Then
            CreateAccessDb = "Новая база данных создается на основе структуры текущей БД, поэтому вы не можете создать новую БД" _
                & " не имея соединения с какой-либо БД. Необходимо сначала открыть какую-либо вашу БД или демо-БД."
            Exit Function
        End If

        If sNewDbName = "" Then
            CreateAccessDb = "Имя файла для целевой БД не задан."
            Exit Function
        End If

        sNotCopiedViews = ""
        sMsg = ""

        Dim sTempPath As String, sTempFilePath As String
        ' The temporary file is placed in the folder taken from the target name when one is found,
        ' otherwise in the session's AppFolder.
        sTempPath = GetPathToFile(sNewDbName, False, "")
        If sTempPath = "" Then
            sTempPath = HttpContext.Current.Session("AppFolder")
        End If
        ' A random three-character suffix keeps concurrent builds from sharing one temporary file.
        ' A leftover file with the same name is removed first.
        sTempFilePath = BuildPath(sTempPath, "tempdb" & GetRandomString(3, 3) & ".mdb")

        If FileExists(sTempFilePath) Then
            DeleteFile(sTempFilePath)
        End If
        If bRecreateDbStructure Then
            ' новая БД создается пустой: в нее - каждая таблица текущей БД с ее записями, затем каждое представление с его SQL
            Dim oNewCat As Object = CreateObject("ADOX.Catalog")
            ' The configured connection string is reused with its AccessDb path replaced (all
            ' occurrences, case-insensitive) by the temporary file. This keeps the provider
            ' settings identical to the current database.
            oNewCat.Create(Replace(g_oConfig.ConnectionString, g_oConfig.AccessDb, sTempFilePath, 1, -1, CompareMethod.Text))
            ' Cat is the current database's catalog; refreshing it makes recently created tables
            ' appear in the loop.
            Cat.Tables.Refresh()
            For Each oTable As Object In Cat.Tables
                ' Only entries of type "TABLE" are copied, so other catalog entry types are
                ' skipped. SELECT ... INTO ... IN runs on the current connection and writes the
                ' table with its rows into the temporary file.
                If oTable.Type = "TABLE" Then ExecSqlQuery("SELECT * INTO " & Brackets(oTable.Name) & " IN '" & sTempFilePath & "' FROM " & Brackets(oTable.Name))
            Next
            ' Errors are suppressed while appending queries so one failing view does not abort the
            ' build. Each failure is recorded by name instead.
            On Error Resume Next
            ' Both views and procedures of the current catalog are appended as views of the new
            ' catalog, using their stored command.
            For Each oViews As Object In {Cat.Views, Cat.Procedures}
                oViews.Refresh()
                For Each oView As Object In oViews
                    Err.Clear()
                    oNewCat.Views.Append(oView.Name, oView.Command)
                    ' Builds a comma-separated list, e.g. "qA" after the first failure and "qA,
                    ' qB" after the second.
                    If Err.Number <> 0 Then sNotCopiedViews = sNotCopiedViews & IIf(sNotCopiedViews > "", ", ", "") & oView.Name
                Next
            Next
            On Error GoTo ErrHandler
            oNewCat = Nothing
        Else
            'имеется шаблон бд, откопируем его в наше новое место
            CopyFile(m_sDbName, sTempFilePath)
            ' With the template branch the whole current file is copied, so tables, rows and
            ' queries come along. A missing copy ends the function with an error message.
            If Not FileExists(sTempFilePath) Then
                Return "ОШИБКА: Файл не откопировался по пути " & sTempFilePath
            End If
        End If

        ' создадим файл БД, подключимся к нему
        sConStringNew = g_oConfig.ConnectionString
        ' Same path substitution as for catalog creation, so the connection below opens the
        ' temporary file.
        sConStringNew = Replace(sConStringNew, g_oConfig.AccessDb, sTempFilePath, 1, -1, CompareMethod.Text)

        oCon = New OleDbConnection()
        oCon.ConnectionString = sConStringNew
        oCon.Open()

        ' sClearTables is a pipe-separated list of table names. Empty entries, as in "a||b" or a
        ' trailing pipe, are skipped. Each listed table loses all its rows, only in the temporary
        ' file.
        asClearTables = Split(sClearTables, "|")
        For i = 0 To UBound(asClearTables)
            sTable = asClearTables(i)
            If sTable > "" Then
                sSql = "DELETE FROM " + Brackets(sTable)
                ExecSqlQuery(sSql, oCon)
            End If
        Next

        ' Saved grid filters (names ending in ".Filters") are removed so the new database starts
        ' unfiltered.
        sSql = "DELETE FROM tblSettings WHERE SettingName LIKE '%.Filters'"
        ExecSqlQuery(sSql, oCon)

        ' The temporary file must be closed before compacting, because Jet cannot compact an open
        ' database.
        oCon.Close()
        oCon = Nothing

        ' From here on errors do not jump to ErrHandler; the compact result is judged by
        ' Err.Number and by the target file's existence.
        On Error Resume Next
        ' A bare file name is placed in the same folder as the temporary file.
        If IsShortFileName(sNewDbName) Then
            sNewDbName = BuildPath(GetPathToFile(sTempFilePath), sNewDbName)
        End If
        ' CompactDatabase refuses to write over an existing file, so any previous target is
        ' deleted first.
        If FileExists(sNewDbName) Then
            DeleteFile(sNewDbName)
        End If
        'only via late binding
        Dim JRO As Object
        JRO = CreateObject("JRO.JetEngine")
        ' Compacting copies the temporary database into the target path, which produces the final
        ' file.
        JRO.CompactDatabase(sConStringNew, "Data Source=" & sNewDbName & ";")
        JRO = Nothing
        ' A missing target file also counts as failure even without an error; in that case
        ' Err.Description may be empty.
        If Err.Number <> 0 Or Not FileExists(sNewDbName) Then
            Return "ОШИБКА: Не удалось создать БД по пути " & sNewDbName & ". " & Err.Description
        End If

        ' The temporary file is deleted only after the final file is confirmed to exist.
        If FileExists(sNewDbName) Then
            DeleteFile(sTempFilePath)
        End If
        ' Any warning about queries that could not be copied comes first, followed by two line
        ' breaks and the success text.
        If sNotCopiedViews > "" Then
            sMsg = "Представления " & sNotCopiedViews & " не были откопированы по каким-то причинам. Необходимо перенести их вручную, соблюдая осторожность." _
                & " Например, их можно откопировать через буфер обмена, если открыть обе БД с помощью MS Access." & vbCr & vbCr
        End If
        sMsg = sMsg & "Новая база данных """ & GetShortFileName(sNewDbName) & """ успешно создана."

        CreateAccessDb = sMsg

        Exit Function

ErrHandler:
        ' ErrorHandler receives the function name. The return value is not assigned on this path.
        ErrorHandler("CreateAccessDb")
        Exit Function
    End Function
    ''' <summary>
    ''' Returns a setting's value, looking first in the optional dictionary or DataTable cache and
    ''' falling back to tblSettings. Grid-layout names can also fall back to the administrator's
    ''' copy. An empty result is replaced by sDefault. GridColVisible values are repaired and
    ''' written back when they contain a stray tail.
    ''' </summary>
    Public Shared Function ReadDbSetting( _
                ByVal sSettingName As String _
                , Optional ByVal sDefault As String = "" _
                , Optional ByRef dicSettings As Dictionary(Of String, String) = Nothing _
                , Optional ByRef dtSettings As DataTable = Nothing _
                , Optional ByVal bTryAdmin As Boolean = False _
                , Optional ByVal bTryPairTable As Boolean = False _
                , Optional ByVal bByQuery As Boolean = False _
                ) As String

        Dim bFoundInDic As Boolean, sSettingValue As String, sSql As String, bFound As Boolean
        Dim iUserId As Integer, sUserSettingName As String, sValid As String, sTail As String

        If sSettingName Like "*.GridColOrder" Then
            Debug.Assert(True)
        End If
        If sSettingName Like "*Toolbar" Then
            Debug.Assert(True)
        End If

        ' Without an open connection nothing can be read, so the default is returned without
        ' touching the cache.
        If Con() Is Nothing Then
            Return sDefault
        Else
            If Con().State = ConnectionState.Closed Then
                Return sDefault
            End If
        End If

        If sSettingName = "" Then
            Debug.Assert(sDefault = "")
            ReadDbSetting = sDefault
            Exit Function
        End If

        If sSettingName Like "*.GridColVisible" Then
            Debug.Assert(True)
        End If

        ' bFoundInDic reports whether the name was present in the cache. A miss forces bByQuery,
        ' so a name absent from the cache is always read straight from tblSettings.
        sSettingValue = GetDicOrDataTableItem(dicSettings, dtSettings, sSettingName, bFoundInDic)
        If bFoundInDic Then
            Debug.Assert(True)
        Else
            bByQuery = True
        End If

        sSql = "SELECT SettingValue FROM tblSettings WHERE SettingName = " & Quotes(sSettingName)
        If bByQuery Then
            sSettingValue = ExecSqlQuery(sSql, , , , bFound)
        Else
            If bFoundInDic Then
                ' A name present in the cache with an empty value is read again from the table.
                If sSettingValue = "" Then
                    sSql = "SELECT SettingValue FROM tblSettings WHERE SettingName = " & Quotes(sSettingName)
                    sSettingValue = ExecSqlQuery(sSql, , , 0, bFoundInDic)
                    Debug.Assert(sSettingValue = "")
                End If
            Else

                If Not bFoundInDic Then
                    Dim sQdfName As String = ""

                    ' The paired name swaps the three-letter prefix: "qdfOrders" becomes
                    ' "tblOrders" and "tblOrders" becomes "qdfOrders". Other names leave sQdfName
                    ' empty.
                    If sSettingName Like "qdf*" Then
                        sQdfName = "tbl" + Mid(sSettingName, 4)
                    ElseIf sSettingName Like "tbl*" Then
                        sQdfName = "qdf" + Mid(sSettingName, 4)
                    End If
                    sSettingValue = GetDicOrDataTableItem(dicSettings, dtSettings, sQdfName, bFoundInDic)
                End If
                If Not bFoundInDic Then
                    If Not bTryAdmin Then
                        ' Grid column and tree-visibility settings always try the administrator's
                        ' copy, so a user without a saved layout sees the admin's.
                        bTryAdmin = LikesAny( _
                       sSettingName, True, "*.GridColWidth", "*.GridColVisible", "*.GridColOrder", "*.GridColMerge", "*.TreeVisible")
                    End If
                    If bTryAdmin Then
                        ' The patterns match names starting with a one- to three-digit user id and
                        ' a dot. For example, with admin id 1, "12.tblOrders.GridColWidth" is
                        ' looked up as "1.tblOrders.GridColWidth".
                        If LikesAny(sSettingName, True, "#.*", "##.*", "###.*") Then
                            'переходим с id пользователя в настройке, на админский id
                            iUserId = CInt(BeforeSubstr(sSettingName, "."))
                            If iUserId <> AdminUserID() Then
                                sUserSettingName = AdminUserID() & "." & AfterSubstr(sSettingName, ".")
                                sSettingValue = GetDicOrDataTableItem(dicSettings, dtSettings, sUserSettingName, bFoundInDic)
                            End If

                        End If
                    End If
                End If
            End If

            ' Names without a dot that are still empty are read from tblSettings.
            If sSettingValue = "" And Not (sSettingName Like "*.*") Then
                sSettingValue = ExecSqlQuery(sSql)

                If GetDicOrDataTableItem(dicSettings, dtSettings, sSettingName, bFoundInDic) <> sSettingValue Then
                    Debug.Assert(Day(Now) = 14)
                End If
            End If
        End If
        ' A non-empty stored value always wins over the default.
        If sSettingValue = "" Then
            If sDefault > "" Then
                sSettingValue = sDefault
            End If
        End If

        Debug.Assert(sSettingValue <> "Денежный" Or Not (ShortDbName Like "DemoDatabase*.mdb") _
            Or Day(Now) = 26 _
            )

        ' A GridColVisible value holding both ";" and a space is cut at the first space. If the
        ' last ";" segment is non-empty, the cut value replaces the stored one. For example,
        ' "ID=1;Name=0 x" becomes "ID=1;Name=0" and is written back.
        If sSettingName Like "*.GridColVisible" Then
            If ContainsAll(sSettingValue, ";", " ") Then
                Debug.Assert(True)
                sValid = BeforeSpace(sSettingValue)
                sTail = AfterSubstrRev(sValid, ";")
                If sTail > "" Then
                    If Contains(sValid, sTail) Then
                        sSettingValue = sValid
                        WriteDbSetting(sSettingName, sSettingValue)
                    End If
                End If
            End If
        End If
        Return sSettingValue
    End Function
    ''' <summary>
    ''' Stores a setting in tblSettings. An empty value, or one equal to sDefault, deletes the row,
    ''' so defaults are never kept. Otherwise it updates and, when no row changed, inserts. Errors
    ''' are suppressed. On the delete path the count goes to a local, so iAffected_out stays 0.
    ''' </summary>
    Public Shared Sub WriteDbSetting( _
                    ByVal sSettingName As String _
                    , ByVal sSettingValue As String _
                    , Optional ByVal sDefault As String = "" _
                    , Optional ByRef iAffected_out As Integer = 0 _
                    )
        Dim bIsInsertOrUpdate As Boolean _
        , sSql As String _
        , sError As String _
        , iAffected As Integer
        On Error Resume Next

        iAffected_out = 0

        If LikesAny(sSettingName, False, "*GridColVisible", "*GridColWidth") Then
            If ContainsAll(sSettingValue, ";", " ") Then
            End If
        End If


        If sSettingName Like "*.Tabs" Then
            Debug.Assert(True)
        End If

        If sSettingName Like "0.*" Then
        End If

        If sSettingName Like "qdfMyVisits.SubTables" Then
            Debug.Assert(True)
        End If

        If sSettingName = "" Then Exit Sub

        sError = ""
        bIsInsertOrUpdate = True
        ' Example: with default "100", writing "100" or "" deletes the row, while writing "120"
        ' stores it.
        If sSettingValue = "" Then
            bIsInsertOrUpdate = False
        ElseIf sSettingValue > "" And sSettingValue = sDefault Then
            bIsInsertOrUpdate = False
        End If

        If Not bIsInsertOrUpdate Then
            DeleteDbSetting(sSettingName, iAffected)
        Else
            ' UPDATE runs first; zero affected rows means the name is not stored yet, so an INSERT
            ' follows.
            sSql = "UPDATE tblSettings SET SettingValue=" & Quotes(sSettingValue) & " WHERE SettingName=" & Quotes(sSettingName)
            ExecSqlQuery(sSql, Con(), , iAffected_out, , , , sError)
            If iAffected_out = 0 Then
                sSql = "INSERT INTO tblSettings (SettingName, SettingValue) VALUES (" & Quotes(sSettingName) _
                    & ", " & Quotes(sSettingValue) & ")"
                ExecSqlQuery(sSql, Con(), , iAffected_out, , , , sError)
            End If
        End If
        Exit Sub
        If Err.Number = -2147467259 Then
            On Error Resume Next
            sSql = "UPDATE tblSettings SET SettingValue=" & Quotes(sSettingValue) & " WHERE SettingName=" & Quotes(sSettingName)
            ExecSqlQuery(sSql, Con(), , iAffected_out)
        End If
    End Sub
    ''' <summary>
    ''' Writes several settings from one string: "~" separates entries and "|" separates name from
    ''' value. For example, "tblA.Caption|Orders~tblA.Tabs|1" causes two WriteDbSetting calls.
    ''' Affected counts are summed.
    ''' </summary>
    Public Shared Sub WriteDbSettings(ByVal sFullString As String)
        Dim asSettings() As String, _
            sSettingName As String, _
            sSettingValue As String, _
            i As Integer

        Dim iAffectedSum As Integer
        Dim iAffectedByLoop As Integer


        On Error Resume Next

        If (sFullString = "") Then Exit Sub
        asSettings = Split(sFullString, "~")
        Dim sValue As String
        For i = 0 To UBound(asSettings)
            sSettingName = ""
            sSettingValue = ""
            sValue = ""
            sSettingName = asSettings(i)
            sSettingValue = BeforeSubstr(sSettingName, "|")
            sValue = AfterSubstr(sSettingName, "|")
            WriteDbSetting(sSettingValue, sValue, , iAffectedByLoop)
            iAffectedSum += iAffectedByLoop ' Потом проверка на Debug.Assert(iAffectedSum >= 0) - т.к. проверять на превышение iAffectedExpected вряд ли имеет глобальный смысл
        Next

        Debug.Assert(iAffectedSum >= 0)
    End Sub
    Public Shared Sub UpdateDbSettingIfDiffer(ByRef dicSet As Dictionary(Of String, String), ByVal sSettingName As String, ByVal sSettingValue As String _
        , Optional ByVal sDefault As String = "", Optional ByRef iAffected_out As Integer = 0)

        ' The write is skipped when the cached dictionary already holds the same value. The
        ' dictionary itself is not updated here.
        If GetDicItem(dicSet, sSettingName) <> sSettingValue Then
            WriteDbSetting(sSettingName, sSettingValue, sDefault, iAffected_out)
        End If
    End Sub
    Public Shared Sub DeleteDbSetting(ByVal sSettingName As String _
                            , Optional ByRef iAffected_out As Integer = 0)
        Dim sSql As String

        ' Removes every row with this exact name and reports the count through iAffected_out.
        sSql = "DELETE FROM tblSettings WHERE SettingName = " & Quotes(sSettingName)
        ExecSqlQuery(sSql, Con(), , iAffected_out)
    End Sub


    ''' <summary>
    ''' Returns the smallest ID among users with the role "Администратор", or 1 when none is found.
    ''' After the first call the cached value is returned without a query.
    ''' </summary>
    Public Shared Function AdminUserID() As Integer
        If m_iAdminUserId = 0 Then
            m_iAdminUserId = GetValid(ExecSqlQuery("SELECT MIN(ID) FROM tblUsers WHERE UserRole = 'Администратор'"))
            If m_iAdminUserId = 0 Then
                m_iAdminUserId = 1
            End If
        End If
        Return m_iAdminUserId
    End Function

    ''' <summary>
    ''' All three branches return UserID; the session flags change only which debug checks run.
    ''' </summary>
    Public Shared Function UserIdentifier() As String
        'сначала нужно определиться - многопользовательская или нет
        If CBoolPS(HttpContext.Current.Session("MultiuserForAll")) Then
            Debug.Assert(Day(Now) = 26)
            UserIdentifier = UserID
            If CBoolPS(HttpContext.Current.Session("PermissionsByRoles")) Then
                Debug.Assert(True)
            Else
                UserIdentifier = UserID
            End If
        Else
            UserIdentifier = UserID
        End If
    End Function

    Public Shared Function UserIdentifierOrRole() As String
        ' With role-based permissions settings are keyed by role name, otherwise by user
        ' identifier.
        If CBoolPS(HttpContext.Current.Session("PermissionsByRoles")) Then
            UserIdentifierOrRole = UserRole
        Else
            UserIdentifierOrRole = UserIdentifier()
        End If
    End Function
    ''' <summary>
    ''' Loads, in one query, every setting for the table under several prefixes. These are the table
    ''' name, the caller's id or role, the admin id, the same three for the paired table, and in
    ''' choose mode "ChooseMode.&lt;user&gt;.&lt;table&gt;". The result is returned keyed by
    ''' SettingName.
    ''' </summary>
    Public Shared Function GetTableSettings(ByVal sDbTable As String, ByVal sUserIdOrRole As String, ByVal bChooseMode As Boolean) As DataSet
        Dim aPrimaryKeyColumns(0) As DataColumn
        Dim asCellFields() As String
        Dim bDraft As Boolean
        Dim asCellValues() As String
        Dim oDrSeek As DataRow
        Dim oDs As DataSet
        Dim i As Integer, iAdminUserId As Integer
        Dim sAllFields As String
        Dim sCell As String
        Dim sColVisible As String
        Dim sDelim As String
        Dim sPairTable As String
        Dim sSettingName As String
        Dim sWhere As String
        ' Apostrophes are doubled so table or user names containing ' stay inside the SQL string
        ' literals.
        Dim sDbTableSql As String = Replace(sDbTable, "'", "''")
        Dim sUserSql As String = Replace(sUserIdOrRole, "'", "''")
        iAdminUserId = AdminUserID()

        sPairTable = GetPairTable(sDbTable)

        sWhere = "SELECT * FROM tblSettings WHERE"
        sWhere = sWhere & " SettingName LIKE '" & sDbTableSql & ".%'"
        sWhere = sWhere + " OR SettingName LIKE '" & sUserSql & "." & sDbTableSql & ".%'"

        ' The admin's rows are added as a layout fallback; they are skipped when the caller's
        ' identifier already equals the admin id as text.
        If CStr(iAdminUserId) <> sUserIdOrRole Then
            sWhere = sWhere + " OR SettingName LIKE '" & iAdminUserId & "." & sDbTableSql & ".%'"
        End If

        If sPairTable > "" Then
            sWhere = sWhere & " OR SettingName LIKE '" & Replace(sPairTable, "'", "''") & ".%'"
            sWhere = sWhere + " OR SettingName LIKE '" & sUserSql & "." & Replace(sPairTable, "'", "''") & ".%'"
            If CStr(iAdminUserId) <> sUserIdOrRole Then
                sWhere = sWhere + " OR SettingName LIKE '" & iAdminUserId & "." & Replace(sPairTable, "'", "''") & ".%'"
            End If
        End If

        If bChooseMode Then
            sWhere = sWhere & " OR SettingName LIKE 'ChooseMode." & sUserSql & "." & sDbTableSql & ".%'"
        End If

        oDs = GetDataSetBySql(sWhere, , , , , , , , , False)

        ' Временный костыль: если есть *.GridColVisible - то проверяем, чтобы в нём все поля содержались
        sSettingName = sUserIdOrRole & "." & sDbTable & ".GridColVisible"
        oDrSeek = MyFind(oDs.Tables(0), "SettingName", sSettingName)
        If Not oDrSeek Is Nothing Then
            sColVisible = oDrSeek("SettingValue")
            ' " = " is normalized to "=" before splitting, and GetDelimSemicolonOrSpace picks the
            ' delimiter, with ";" as its fallback argument.
            sColVisible = Replace(sColVisible, " = ", "=")
            sDelim = GetDelimSemicolonOrSpace(sColVisible, ";")
            asCellValues = Split(sColVisible, sDelim)
            sAllFields = GetFieldsLine(sDbTable)
            asCellFields = Split(sAllFields, ";")
            ' When the entry count differs from the field count, each field not found as a whole
            ' word is appended as visible. For example, "ID=1;Name=0" with fields "ID;Name;Price"
            ' becomes "ID=1;Name=0;Price=1". The result is saved and also set in the returned row.
            If UBound(asCellValues) <> UBound(asCellFields) Then
                For i = 0 To UBound(asCellFields)
                    sCell = asCellFields(i)
                    If Not ContainsWholeWord(sColVisible, sCell) Then
                        sColVisible = sColVisible + sDelim + sCell + "=1"
                        bDraft = True
                    End If
                Next
                If bDraft Then
                    WriteDbSetting(sSettingName, sColVisible)
                    oDrSeek("SettingValue") = sColVisible
                End If
            End If

        End If


        ' Дабы примичные ключи работали
        aPrimaryKeyColumns(0) = oDs.Tables(0).Columns("SettingName")
        oDs.Tables(0).PrimaryKey = aPrimaryKeyColumns
        aPrimaryKeyColumns = Nothing
        oDrSeek = Nothing

        GetTableSettings = oDs
    End Function
    ''' <summary>
    ''' Prepares the add-table form: a "Fields" table pre-filled with an ID and a name field, plus a
    ''' proposed table name and caption in the DataSet's ExtendedProperties.
    ''' </summary>
    Public Shared Function GetFormAddTable(ByVal sUserIdOrRole As String) As DataSet
        Dim sNewDbTable As String, sNewTableCaption As String
        Dim oDs As DataSet
        Dim oDt As DataTable

        sNewDbTable = ""
        sNewTableCaption = ""

        oDs = New DataSet

        oDt = New DataTable("Fields")
        oDt.Columns.Add("Field", GetType(String))
        oDt.Columns.Add("FieldCaption", GetType(String))
        oDt.Columns.Add("MyFieldType", GetType(String))

        oDs.Tables.Add(oDt)

        ' Split yields three strings that fill Field, FieldCaption and MyFieldType in column
        ' order.
        oDt.Rows.Add(Split("ID|ID|Числовой", "|"))
        oDt.Rows.Add(Split("SomeName|Наименование|Текстовый", "|"))

        ' Example: if tblNewTable1 and tblNewTable2 exist, this proposes tblNewTable3 with caption
        ' "Новая таблица 3".
        BuildNewTableNameAndCaption(sNewDbTable, sNewTableCaption, "tblNewTable", "Новая таблица ")


        oDs.ExtendedProperties.Add("NewDbTable", sNewDbTable)
        oDs.ExtendedProperties.Add("NewTableCaption", sNewTableCaption)

        GetFormAddTable = oDs
    End Function
    ''' <summary>First free name sBaseName1, sBaseName2, ... with the caption sBaseCaption and the same number.</summary>
    Public Shared Sub BuildNewTableNameAndCaption(ByRef sNewDbTable_out As String, ByRef sNewTableCaption_out As String, ByVal sBaseName As String, ByVal sBaseCaption As String)
        Dim i As Integer = 1
        ' The search stops at the first free number, so gaps are reused: with only tblNewTable2
        ' present, the result is tblNewTable1.
        Do While DbTableExists(sBaseName & i)
            i += 1
        Loop
        sNewDbTable_out = sBaseName & i
        sNewTableCaption_out = sBaseCaption & i
    End Sub
    ''' <summary>
    ''' Resolves a caption to a table name. A caption containing a Latin-range character is tried as
    ''' a table name first. Otherwise it looks for a ".Caption" setting whose value equals the
    ''' caption and takes the name part. Unknown names yield an empty string.
    ''' </summary>
    Public Shared Function GetDbTableByCaption(ByVal sCaption As String, Optional ByVal bBaseDbTable As Boolean = False, Optional ByRef Con As OleDbConnection = Nothing) As String
        Dim sDbTable As String
        If sCaption = "" Then
            Return ""
        End If

        sDbTable = ""
        ' The Like range A-z also covers the characters between "Z" and "a", such as "_" and "[".
        If sCaption Like "*[A-z]*" Then
            If DbTableExists(sCaption) Then
                sDbTable = sCaption
            End If
        End If

        If sDbTable = "" Then
            sDbTable = GetSettingNameByValue(sCaption, "%.Caption", "%.%.Caption", True)

            If sDbTable > "" Then

                ' The matched setting name, e.g. one ending in ".Caption", is cut at a dot to
                ' leave the table part.
                sDbTable = BeforeSubstr(sDbTable, ".", True)

                If Not DbTableExists(sDbTable) Then
                    ' A query name that is not itself a table falls back to its table twin. For
                    ' example, "qdfOrders" becomes "tblOrders" when that exists; otherwise the
                    ' result is empty.
                    If (sDbTable Like "qdf*") And DbTableExists("tbl" & Mid(sDbTable, 4)) Then
                        sDbTable = "tbl" & Mid(sDbTable, 4)
                    Else
                        sDbTable = ""
                    End If
                End If
            End If
        End If
        If bBaseDbTable Then
            ' The base-table mapping is applied to the result even when it is empty.
            sDbTable = GetBaseDbTable(sDbTable)
        End If
        Return sDbTable
    End Function
End Class
