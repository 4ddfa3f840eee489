Partial Public Module MApp

    ''' <summary>
    ''' Mails the name and password of each user with this e-mail address to that address.
    ''' Returns the message for the sign-in form, or "ОШИБКА: ..." when nothing was sent.
    ''' </summary>
    Public Function RemindPassword(ByVal sEmail As String) As String
        On Error GoTo ErrHandler

        Dim dt As New DataTable, sBody As String = "", sResult As String

        sEmail = Trim(sEmail)
        If sEmail = "" Then Return "ОШИБКА: Не указан адрес электронной почты."

        Dim oCmd As New OleDbCommand("SELECT UserName, UserPassword FROM tblUsers WHERE UserEmail = ?", CDb.Con())
        oCmd.Parameters.AddWithValue("UserEmail", sEmail)
        Dim oAdp As New OleDbDataAdapter
        oAdp.SelectCommand = oCmd
        oAdp.Fill(dt)
        If dt.Rows.Count = 0 Then Return "ОШИБКА: Пользователь с адресом " & sEmail & " не найден."

        For Each dr As DataRow In dt.Rows
            sBody = sBody & "Имя пользователя: " & dr("UserName") & vbCrLf & "Пароль: " & dr("UserPassword") & vbCrLf & vbCrLf
        Next

        sResult = SendEmailByConfig(sEmail, "Напоминание пароля", sBody)
        If sResult Like "ОШИБКА*" Then Return sResult
        Return "Пароль отправлен на адрес " & sEmail & "."

ErrHandler:
        Return "ОШИБКА: " & Err.Description
    End Function

    ''' <summary>
    ''' The e-mail form for a table: the table "Emails" with the addresses of its records, and as
    ''' properties the values SendEmail takes: To (the addresses joined by ";"), From (the web application's address)
    ''' and the SMTP settings (the user's own, else the database's, else the web application's; never
    ''' the password).
    ''' </summary>
    Public Function GetFormEmailing(ByVal sUserIdOrRole As String, ByVal sDbTable As String, ByVal sEmailField As String) As DataSet
        On Error Resume Next

        Dim dsA As New DataSet, dtA As DataTable

        dtA = GetAddressesTable(sDbTable, sEmailField, "Emails")
        dsA.Tables.Add(dtA)

        dsA.ExtendedProperties.Add("To", JoinColumn(dtA))
        dsA.ExtendedProperties.Add("From", g_oConfig.EmailAddress)
        dsA.ExtendedProperties.Add("SmtpServer", UserDbSetting(sUserIdOrRole, "SmtpServer", g_oConfig.SmtpServer))
        dsA.ExtendedProperties.Add("SmtpLogin", UserDbSetting(sUserIdOrRole, "SmtpServerLogin", g_oConfig.SmtpLogin))
        dsA.ExtendedProperties.Add("SmtpPort", UserDbSetting(sUserIdOrRole, "SmtpServerPort", g_oConfig.SmtpPort))
        dsA.ExtendedProperties.Add("SSL", UserDbSetting(sUserIdOrRole, "SmtpServerSSL", IIf(g_oConfig.SmtpUseSsl, "1", "0")))
        dsA.ExtendedProperties.Add("ProxyServer", UserDbSetting(sUserIdOrRole, "ProxyServer", g_oConfig.ProxyServer))
        dsA.ExtendedProperties.Add("DbTable", sDbTable)
        dsA.ExtendedProperties.Add("EmailField", sEmailField)

        Return dsA
    End Function

    ''' <summary>
    ''' The SMS form for a table: the table "Phones" with the phone numbers of its records, and as
    ''' properties the values SendSms takes: To (the numbers joined by ";"), From and the provider's
    ''' settings (the user's own, else the database's; never the password).
    ''' </summary>
    Public Function GetFormSmsing(ByVal sUserIdOrRole As String, ByVal sDbTable As String, ByVal sPhoneField As String) As DataSet
        On Error Resume Next

        Dim dsA As New DataSet, dtA As DataTable

        dtA = GetAddressesTable(sDbTable, sPhoneField, "Phones")
        dsA.Tables.Add(dtA)

        dsA.ExtendedProperties.Add("To", JoinColumn(dtA))
        For Each sSetting As String In {"SmsFrom", "SmsProvider", "SmsWay", "SmsUrl", "SmsWebMethod", "SmsLogin"}
            dsA.ExtendedProperties.Add(Mid(sSetting, 4), UserDbSetting(sUserIdOrRole, sSetting, ""))
        Next
        dsA.ExtendedProperties.Add("DbTable", sDbTable)
        dsA.ExtendedProperties.Add("PhoneField", sPhoneField)

        Return dsA
    End Function

    ' The distinct non-empty values of one field of the table, in a table of that name.
    Private Function GetAddressesTable(ByVal sDbTable As String, ByVal sField As String, ByVal sTableName As String) As DataTable
        Dim dtA As DataTable = Nothing
        If sDbTable > "" And sField > "" Then
            dtA = GetDataTableBySql("SELECT DISTINCT " & Brackets(sField) & " FROM " & Brackets(sDbTable) &
                                    " WHERE " & Brackets(sField) & " > ''")
            If Not dtA Is Nothing Then dtA = dtA.Copy() ' the table may belong to the query's DataSet
        End If
        If dtA Is Nothing Then dtA = New DataTable : dtA.Columns.Add(sField, GetType(String))
        dtA.TableName = sTableName
        Return dtA
    End Function

    Private Function JoinColumn(ByVal dtA As DataTable) As String
        Return String.Join(";", dtA.Rows.Cast(Of DataRow).Select(Function(dr) Trim(CStr(dr(0) & ""))))
    End Function

    ' The setting as the user keeps it ("<user>.<name>"), else as the database keeps it, else the default.
    Private Function UserDbSetting(ByVal sUserIdOrRole As String, ByVal sSettingName As String, ByVal sDefault As String) As String
        Dim sRes As String = ""
        If sUserIdOrRole > "" Then sRes = CDb.ReadDbSetting(sUserIdOrRole & "." & sSettingName)
        If sRes = "" Then sRes = CDb.ReadDbSetting(sSettingName, sDefault)
        Return sRes
    End Function

End Module
