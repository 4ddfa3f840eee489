''' <summary>
''' The service's side of the licence: the About forms and the check of an entered code by the
''' rules of the library's MProtect.
''' </summary>
Public Module MProtect

    ''' <summary>True when sRegCode has the code's mask, passes GoodCode, names a licence type and GetSumOfRegCode gives SUM_OF_NUMBERS.</summary>
    Public Function CheckCode(ByVal sRegCode As String) As Boolean
        Return IxbeVex.MProtect.CorrectMask(sRegCode) AndAlso IxbeVex.MProtect.GoodCode(sRegCode) _
            AndAlso IxbeVex.MProtect.GetLicenseType(sRegCode) > "" AndAlso IxbeVex.MProtect.GetSumOfRegCode(sRegCode) = SUM_OF_NUMBERS
    End Function

    ''' <summary>Registration codes are not made by this service: no code is returned.</summary>
    Public Function GenerateRegCode(ByVal sProductID As String, ByVal sVersion As String, ByVal sLicenseType As String,
                                    Optional ByVal sBios As String = "", Optional ByVal sProductTitle As String = "") As String
        Return ""
    End Function

    ''' <summary>Mails the client of an order through the mail account; "1" when it went out.</summary>
    Public Function SendEmailWithRegCodeToClient(ByVal iClientID As Integer, ByVal iRecordID As Integer, ByVal sMailTo As String, ByVal iEmailAccountID As Integer) As String
        Dim sSentTo As String = ""
        Dim sResult As String
        If sMailTo = "" Then Return "ОШИБКА: не задан адрес клиента " & iClientID
        sResult = MEmails.ParseEmailInfoAndSend("EmailTo: " & sMailTo & vbCr & "Subject: Регистрационный код" & vbCr &
            "Message: Заказ " & iRecordID & ", клиент " & iClientID & vbCr & "AccountID: " & iEmailAccountID, Nothing, "", sSentTo)
        Return IIf(sSentTo > "", "1", sResult)
    End Function

    Public Function GetFormAbout() As DataSet
        Dim ds As New DataSet
        Dim dt As DataTable = ds.Tables.Add("About")
        dt.Columns.Add("Name", GetType(String))
        dt.Columns.Add("Value", GetType(String))
        dt.Rows.Add("Version", GetType(CService1).Assembly.GetName().Version.ToString())
        dt.Rows.Add("Registered", IIf(g_sRegCode > "", "1", "0"))
        dt.Rows.Add("LicenseType", g_sLicenseType)
        dt.Rows.Add("Trial", g_sTrialResult)
        dt.Rows.Add("DaysPassed", g_lDaysPassed)
        Return ds
    End Function

    Public Function GetFormAboutConfig() As DataSet
        Dim ds As New DataSet
        Dim dt As DataTable = ds.Tables.Add("Config")
        dt.Columns.Add("Name", GetType(String))
        dt.Columns.Add("Value", GetType(String))
        dt.Rows.Add("AppFolder", g_sAppFolder)
        dt.Rows.Add("MsSqlCurrent", g_oConfig.MsSqlCurrent)
        dt.Rows.Add("AccessDb", g_oConfig.AccessDb)
        dt.Rows.Add("MsSqlServer", g_oConfig.MsSqlServer)
        dt.Rows.Add("MsSqlDb", g_oConfig.MsSqlDb)
        dt.Rows.Add("SmtpServer", g_oConfig.SmtpServer)
        dt.Rows.Add("EmailAddress", g_oConfig.EmailAddress)
        dt.Rows.Add("DatabaseIsOpen", CDb.DatabaseIsOpen())
        Return ds
    End Function

End Module
