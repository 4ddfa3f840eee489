Partial Public Module MSecurity

    ''' <summary>
    ''' Signs a user in: checks the login and password against tblUsers, fills the session's
    ''' UserID, UserName, UserRole, UserIdentifier, UserIdOrRole and LastLoginTime (the previous
    ''' sign-in) and notes this sign-in in tblUsers. Returns the user's row in the table User; a
    ''' wrong login or password leaves it empty, with the error in the Message property.
    ''' </summary>
    Public Function Authenticate(ByVal sLogin As String, ByVal sPassword As String) As DataSet
        On Error GoTo ErrorHandler
        Dim oSession As System.Web.SessionState.HttpSessionState = System.Web.HttpContext.Current.Session
        Dim ds As New DataSet
        Dim dt As DataTable = ds.Tables.Add("User")
        Dim oAdp As New OleDbDataAdapter
        Dim oCmd As New OleDbCommand("SELECT ID, UserName, UserRole, UserEmail, LastLoginTime FROM tblUsers WHERE UserName = ? AND UserPassword = ?", CDb.Con())

        Authenticate = ds
        oCmd.Parameters.AddWithValue("UserName", sLogin)
        oCmd.Parameters.AddWithValue("UserPassword", sPassword)
        oAdp.SelectCommand = oCmd
        oAdp.Fill(dt)
        If dt.Rows.Count = 0 Then
            ds.ExtendedProperties.Add("Message", "ОШИБКА: Неверное имя пользователя или пароль.")
            Exit Function
        End If

        oSession("UserID") = CInt(dt.Rows(0)("ID"))
        oSession("UserName") = CStr(dt.Rows(0)("UserName"))
        oSession("UserRole") = CStr(dt.Rows(0)("UserRole") & "")
        oSession("UserIdentifier") = CDb.UserIdentifier()
        oSession("UserIdOrRole") = CDb.UserIdentifierOrRole()
        oSession("LastLoginTime") = IIf(IsDBNull(dt.Rows(0)("LastLoginTime")), "", dt.Rows(0)("LastLoginTime"))
        dt.Columns.Add("UserIdOrRole", GetType(String))
        dt.Rows(0)("UserIdOrRole") = oSession("UserIdOrRole")

        oCmd = New OleDbCommand("UPDATE tblUsers SET LastLoginTime = ? WHERE ID = ?", CDb.Con())
        oCmd.Parameters.AddWithValue("LastLoginTime", Now)
        oCmd.Parameters.AddWithValue("ID", oSession("UserID"))
        oCmd.ExecuteNonQuery()
        Exit Function

ErrorHandler:
        ds.ExtendedProperties.Add("Message", "ОШИБКА: " & Err.Description)
    End Function

End Module
