Partial Public Module MSecurity

    ''' <summary>Settings of the application that the form "Настройки..." shows: name, caption, default.</summary>
    Private Const APP_SETTINGS As String = "PermissionsBy|Права доступа (ByRoles - по ролям)|" & _
        "~MultiuserForAll|Многопользовательский режим для всех|0" & _
        "~WebPageSize|Записей на странице|20" & _
        "~LookupsDropDownMaxRows|Строк в выпадающем списке подстановок|100" & _
        "~WebTemplatesFolder|Папка шаблонов документов|" & _
        "~WebDocumentsFolder|Папка документов|" & _
        "~BackupFolder|Папка резервных копий|" & _
        "~SmtpServer|SMTP сервер|" & _
        "~SmtpServerPort|Порт SMTP сервера|25" & _
        "~SmtpServerLogin|Логин SMTP сервера|" & _
        "~SmtpServerPassword|Пароль SMTP сервера|" & _
        "~SmtpServerSSL|SMTP через SSL|0"

    ''' <summary>The users and the table "Settings" (SettingName, Caption, SettingValue) with each setting's stored or default value.</summary>
    Public Function GetFormSettings(ByVal sUserIdOrRole As String) As DataSet
        Dim dsResult As DataSet
        Dim dtSettings As DataTable

        dsResult = GetDataSetBySql("SELECT ID, UserName FROM tblUsers ORDER BY ID")
        dtSettings = BuildDataTableByFullString(APP_SETTINGS, "~", "|", "Settings", "SettingName Caption SettingValue")
        For Each dr As DataRow In dtSettings.Rows
            Select Case dr("SettingName")
                Case "WebTemplatesFolder" : dr("SettingValue") = GetTemplatesFolder()
                Case "WebDocumentsFolder" : dr("SettingValue") = GetDocumentsFolder()
                Case "BackupFolder" : dr("SettingValue") = GetBackupFolder()
                Case Else : dr("SettingValue") = CDb.ReadDbSetting(dr("SettingName"), dr("SettingValue"))
            End Select
        Next
        dsResult.Tables.Add(dtSettings)
        dsResult.ExtendedProperties.Add("UserRole", CDb.GetUserRoleByID(sUserIdOrRole))
        Return dsResult
    End Function

    ''' <summary>
    ''' Writes each row of dtSettings (SettingName, SettingValue) when sUserName, who saves them, is a
    ''' user, and applies at once the settings that the session holds.
    ''' </summary>
    Public Function UpdateSettings(ByVal sUserIdOrRole As String, ByVal sUserName As String, ByVal dtSettings As DataTable) As String
        On Error GoTo ErrorHandler
        If CDb.GetUserIdByName(sUserName) = 0 Then Return "ОШИБКА: Пользователь " & Quotes(sUserName) & " не найден."
        For Each dr As DataRow In dtSettings.Rows
            CDb.WriteDbSetting(dr("SettingName"), dr("SettingValue") & "")
        Next
        ApplySessionSettings()
        Return "Настройки успешно сохранены"

ErrorHandler:
        Return "ОШИБКА: " & Err.Description
    End Function

End Module
