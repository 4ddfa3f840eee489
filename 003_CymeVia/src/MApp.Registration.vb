Partial Public Module MApp

    ''' <summary>
    ''' The news of the start page, one row each: the trial state while no code is entered and the
    ''' user's previous sign-in. Session is the web service's session (this call's when Nothing).
    ''' </summary>
    Public Function GetNews(ByRef Session As Object) As DataSet
        Dim ds As New DataSet
        Dim dt As DataTable = ds.Tables.Add("News")
        Dim asTrial() As String

        If Session Is Nothing Then Session = System.Web.HttpContext.Current.Session
        dt.Columns.Add("NewsDate", GetType(Date))
        dt.Columns.Add("NewsText", GetType(String))
        If g_sRegCode = "" Then
            asTrial = Split(g_sTrialResult & "||", "|")
            If asTrial(0) = "1" Then
                dt.Rows.Add(Session("StartTime"), "Пробный период: осталось дней - " & asTrial(2) & ".")
            Else
                dt.Rows.Add(Session("StartTime"), "Пробный период закончился. Введите регистрационный код.")
            End If
        End If
        If IsDate(Session("LastLoginTime")) Then
            dt.Rows.Add(CDate(Session("LastLoginTime")), "Предыдущий вход пользователя " & Session("UserName") & ": " & Session("LastLoginTime"))
        End If
        Return ds
    End Function

    ''' <summary>
    ''' The form to open a database: the current settings (table OpenDb, one row) and the Access
    ''' files of the application folder (table Databases).
    ''' </summary>
    Public Function GetFormOpenDb() As DataSet
        Dim ds As New DataSet
        Dim dt As DataTable = ds.Tables.Add("OpenDb")

        dt.Columns.Add("MsSqlCurrent", GetType(Boolean))
        dt.Columns.Add("AccessDb", GetType(String))
        dt.Columns.Add("MsSqlServer", GetType(String))
        dt.Columns.Add("MsSqlDb", GetType(String))
        dt.Columns.Add("MsSqlLogin", GetType(String))
        dt.Columns.Add("ExpressEdition", GetType(Boolean))
        dt.Columns.Add("MsSqlConnectionString", GetType(String))
        With g_oConfig
            dt.Rows.Add(.MsSqlCurrent, .AccessDb, .MsSqlServer, .MsSqlDb, .MsSqlLogin, .ExpressEdition, .MsSqlConnectionString)
        End With
        ds.Tables.Add(CDb.GetDatabases("", ""))
        Return ds
    End Function

    ''' <summary>
    ''' The form to register a user: one empty row with the fields of the users table (sDbTable,
    ''' tblUsers when empty); the roles to choose from are in the Roles property.
    ''' </summary>
    Public Function GetFormRegistration(ByVal sUserIdOrRole As String, ByVal sDbTable As String) As DataSet
        Dim ds As New DataSet
        Dim dt As DataTable

        If sDbTable = "" Then sDbTable = "tblUsers"
        dt = GetDataTableBySql("SELECT * FROM " & sDbTable & " WHERE 1 = 0").Copy()
        dt.TableName = sDbTable
        dt.Rows.Add(dt.NewRow)
        ds.Tables.Add(dt)
        ds.ExtendedProperties.Add("Roles", CDb.GetRoles(True, True, "~"))
        Return ds
    End Function

    ''' <summary>
    ''' Adds the user of the registration form's first row to tblUsers and hands back its ID in the
    ''' row. Only an administrator gives a role. "1" when added, else "ОШИБКА: ...".
    ''' </summary>
    Public Function RegisterUser(ByRef dsA As DataSet, ByVal sUserIdOrRole As String) As String
        On Error GoTo ErrorHandler
        Dim dr As DataRow = dsA.Tables(0).Rows(0)
        Dim sUserName As String = Trim(dr("UserName") & "")
        Dim sFields As String = "", sValues As String = ""
        Dim oCmd As New OleDbCommand

        If sUserName = "" Then Return "ОШИБКА: Не задано имя пользователя."
        If CDb.GetUserIdByName(sUserName) > 0 Then Return "ОШИБКА: Пользователь " & sUserName & " уже существует."
        If dsA.Tables(0).Columns.Contains("UserRole") AndAlso Not CDb.RoleIsAdministrator(CDb.GetUserRoleByID(sUserIdOrRole)) Then dr("UserRole") = DBNull.Value
        dr("UserName") = sUserName

        For Each oCol As DataColumn In dsA.Tables(0).Columns
            If oCol.ColumnName <> "ID" AndAlso Not IsDBNull(dr(oCol)) AndAlso CDb.FieldExistsInDbTable("tblUsers", oCol.ColumnName) Then
                sFields = sFields & IIf(sFields > "", ", ", "") & "[" & oCol.ColumnName & "]"
                sValues = sValues & IIf(sValues > "", ", ", "") & "?"
                oCmd.Parameters.AddWithValue(oCol.ColumnName, dr(oCol))
            End If
        Next
        oCmd.CommandText = "INSERT INTO tblUsers (" & sFields & ") VALUES (" & sValues & ")"
        oCmd.Connection = CDb.Con()
        oCmd.ExecuteNonQuery()
        If dsA.Tables(0).Columns.Contains("ID") Then dr("ID") = CDb.GetUserIdByName(sUserName)
        Return "1"

ErrorHandler:
        Return "ОШИБКА: " & Err.Description
    End Function

End Module
