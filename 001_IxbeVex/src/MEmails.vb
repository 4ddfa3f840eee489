' Sends one email through SmtpClient and returns a status string instead of raising. The string
' starts with "1|Email sent to:" on success; on failure it holds the error prefix, the error
' number and description, and a summary of the settings used. The recipient text may hold several
' addresses separated by commas or semicolons, and they are spread over To, Bcc and CC.
' MyDebugAssert builds an error report from the current HttpContext's session, application and
' request values and passes it to SendMail. It uses the session's SMTP settings when the session
' has them and fixed settings otherwise.
Imports System.Web
Imports System.Net.Mail

Public Module MEmails

    Public Function SendMail(ByVal sEmailTo As String, ByVal sEmailFrom As String, ByVal sSender As String, _
                              ByVal sSubject As String, ByVal sBody As String, _
                              Optional ByVal sAttachment As String = "", _
                              Optional ByVal sSmtpServer As String = "", _
                              Optional ByVal sSmtpLogin As String = "", _
                              Optional ByVal sSmtpPassword As String = "", _
                              Optional ByVal iSmtpPort As Integer = 0, _
                              Optional ByVal bSSL As Boolean = False, _
                              Optional ByVal sProxyServer As String = "", _
                              Optional ByVal sFormat As String = "", _
                              Optional ByVal sCharset As String = "", _
                              Optional ByVal bBccToAdmin As Boolean = True) As String
        Dim objMailAttach As Attachment
        Dim objCurrentContext As HttpContext
        Dim objCurrentSession As System.Web.SessionState.HttpSessionState
        Dim objMailMessage As MailMessage
        Dim objSmtpClient As SmtpClient
        Dim objCredential As System.Net.NetworkCredential
        Dim sEmail1 As String
        Dim sEmail2 As String
        Const sError = "ОШИБКА SendMail: "
        On Error GoTo ErrHand
        ' Without an SMTP server nothing is built or sent; the error string is returned at once.
        If sSmtpServer = "" Then
            SendMail = sError & "Не указан SMTP-сервер"
            Exit Function
        End If
        objMailAttach = Nothing
        sEmail1 = ""
        sEmail2 = ""
        objCurrentContext = System.Web.HttpContext.Current
        If Not (objCurrentContext Is Nothing) Then
            objCurrentSession = objCurrentContext.Session
        End If
        ' Test variables
        Dim sTest As String
        ' This summary is only appended to the error result; the password appears as *** when it
        ' is set and as nothing when it is empty.
        sTest = " TO:" & sEmailTo & vbCr
        sTest = sTest & " FROM:" & sEmailFrom & vbCr
        sTest = sTest & " SMTP:" & sSmtpServer & vbCr
        sTest = sTest & " LOGIN:" & sSmtpLogin & vbCr
        sTest = sTest & " PWD:" & IIf(sSmtpPassword > "", "***", "") & vbCr
        sTest = sTest & " PORT:" & iSmtpPort & vbCr
        sTest = sTest & " SSL:" & MNumbers.MyAbs(bSSL) & vbCr
        sTest = sTest & " FORMAT:" & sFormat
        ' Commas become semicolons. For "a;b;c", To becomes "a", the text after the first
        ' semicolon gives Bcc "b", and the text after the second gives CC "c"; anything after a
        ' third separator is dropped.
        sEmailTo = Replace(sEmailTo, ",", ";")
        If sEmailTo Like "*;*" Then
            sEmail2 = Trim(MStrings.AfterSubstr(sEmailTo, ";", False, 1, False, False, 1, 0))
            If sEmail2 Like "*;*" Then
                sEmail1 = Trim(MStrings.AfterSubstr(sEmail2, ";", False, 1, False, False, 1, 0))
                sEmail1 = Trim(MStrings.BeforeSubstr(sEmail1, ";", False, 1, True, True, False, 0))
                sEmail2 = Trim(MStrings.BeforeSubstr(sEmail2, ";", False, 1, True, True, False, 0))
            End If
            sEmailTo = Trim(MStrings.BeforeSubstr(sEmailTo, ";", False, 1, True, True, False, 0))
        End If
        objMailMessage = New MailMessage(sEmailFrom, sEmailTo)
        objMailMessage.Subject = sSubject
        ' The body is sent as HTML only when sFormat equals "HTML"; any other value gives plain
        ' text.
        objMailMessage.IsBodyHtml = (sFormat = "HTML")
        objMailMessage.Body = sBody
        objSmtpClient = New SmtpClient
        objSmtpClient.Host = sSmtpServer
        ' A port of 0 or less keeps SmtpClient's default port.
        If iSmtpPort > 0 Then objSmtpClient.Port = iSmtpPort
        ' The fixed admin copy is added unless the subject starts with "Error".
        If (bBccToAdmin And Not (sSubject Like "Error*")) Then
            objMailMessage.Bcc.Add("admin@mail.example")
        End If
        If sEmail1 > "" Then
            objMailMessage.CC.Add(sEmail1)
        End If
        If sEmail2 > "" Then
            objMailMessage.Bcc.Add(sEmail2)
        End If
        ' Explicit credentials are used only when both login and password are non-empty; otherwise
        ' the process's default network credentials are sent.
        If sSmtpLogin > "" And sSmtpPassword > "" Then
            objCredential = New System.Net.NetworkCredential(sSmtpLogin, sSmtpPassword)
            objSmtpClient.UseDefaultCredentials = False
            objSmtpClient.Credentials = objCredential
        Else
            objSmtpClient.Credentials = System.Net.CredentialCache.DefaultNetworkCredentials
        End If
        If bSSL Then
            objSmtpClient.EnableSsl = True
        End If
        ' A proxy replaces Host after it has been set, so the message goes to the proxy on the
        ' same port and with the same SSL setting.
        If sProxyServer > "" Then
            objSmtpClient.Host = sProxyServer
        End If
        If Len(sAttachment) > 0 Then
            objMailAttach = New Attachment(sAttachment)
            objMailMessage.Attachments.Add(objMailAttach)
        End If
        ' Any exception from Send jumps to ErrHand, which disposes whichever of the attachment,
        ' message and client already exist.
        objSmtpClient.Send(objMailMessage)
        ' Disposing the attachment releases the file it opened from the sAttachment path.
        If Not (objMailAttach Is Nothing) Then
            objMailAttach.Dispose()
        End If
        objMailMessage.Dispose()
        objSmtpClient.Dispose()
        objMailMessage = Nothing
        objSmtpClient = Nothing
        objCredential = Nothing
        If Not (objCurrentSession Is Nothing) Then
            sEmailTo = objCurrentSession("LastEmailSentTo")
        End If
        SendMail = "1|Email sent to: " & sEmailTo
        Exit Function
ErrHand:
        SendMail = sError & Err.Number & ": " & Err.Description & " " & sTest
        If Not (objMailAttach Is Nothing) Then objMailAttach.Dispose()
        If Not (objMailMessage Is Nothing) Then objMailMessage.Dispose()
        If Not (objSmtpClient Is Nothing) Then objSmtpClient.Dispose()
    End Function

    ''' <summary>
    ''' Every read is under On Error Resume Next, so outside a web request, or when a session or
    ''' application value is missing, the matching report field stays empty and the report is still
    ''' sent.
    ''' </summary>
    Public Sub MyDebugAssert(ByVal sProcedure As String, Optional ByVal sMsg As String = "")
        On Error Resume Next
        Dim sErrMsg As String
        Dim sErrTitle As String
        Dim sAppFolder As String
        Dim sAppVersion As String
        Dim sSessionID As String
        Dim sUser As String
        Dim sUserName As String
        Dim bMsSql As Boolean
        Dim sDbName As String
        Dim sIP As String
        Dim sAppName As String
        Dim mySes As System.Web.SessionState.HttpSessionState
        Dim myApp As System.Web.HttpApplication
        Dim myContext As HttpContext
        sAppFolder = ""
        sAppVersion = ""
        sSessionID = ""
        sDbName = ""
        sUser = ""
        sUserName = ""
        sIP = ""
        myContext = HttpContext.Current
        If Not (myContext Is Nothing) Then
            mySes = myContext.Session
            sAppFolder = myContext.Session("AppFolder")
            Debug.Assert(sAppFolder > "")
            sAppVersion = myContext.Application("AppVersion")
            sSessionID = mySes.SessionID
            ' The user entry is looked up in Application state under the session ID as its key.
            sUser = myContext.Application(sSessionID)
            sUserName = mySes("UserName")
            sIP = myContext.Request.UserHostAddress
            ' A non-zero numeric value in MsSqlCurrent selects the MsSqlDb session value as the
            ' reported database; otherwise AccessDb is used.
            bMsSql = Val(mySes("MsSqlCurrent")) <> 0
            If bMsSql Then
                sDbName = mySes("MsSqlDb")
            Else
                sDbName = mySes("AccessDb")
            End If
        End If
        sErrTitle = "MyDebugAssert: Error occured in the project " & sAppFolder
        sErrMsg = "Возникла ошибка в процедуре " & sProcedure & ": " & vbCrLf & sMsg
        sErrMsg = sErrMsg & vbCrLf & "Computer: " & MMisc.GetComputerName(True)
        sErrMsg = sErrMsg & vbCrLf & "IP: " & sIP
        sErrMsg = sErrMsg & vbCrLf & "DB: " & sDbName
        sErrMsg = sErrMsg & vbCrLf & "User: " & sUser & " " & sUserName
        sErrMsg = sErrMsg & vbCrLf & "Version: " & sAppVersion
        sErrMsg = sErrMsg & vbCrLf & "Time: " & Now()
        ' A session that names the application's SMTP server sends through that server.
        If Not (mySes Is Nothing) AndAlso CStr(mySes("SmtpServer")) > "" Then
            SendMail("admin@mail.example", "sender@mail.example", "", sErrTitle, sErrMsg, sSmtpServer:=mySes("SmtpServer"), _
                iSmtpPort:=mySes("SmtpPort"), bSSL:=mySes("SmtpUseSsl"), bBccToAdmin:=True)
            Exit Sub
        End If
        ' Without a session SMTP server, the report goes through a fixed server on port 587 with
        ' SSL and a login.
        SendMail("admin@mail.example", "sender@mail.example", "", sErrTitle, sErrMsg, _
                sSmtpServer:="smtp.yandex.ru", _
                sSmtpLogin:="mailuser", sSmtpPassword:="<SMTP_PASSWORD>", iSmtpPort:=587, bSSL:=True, bBccToAdmin:=True)
    End Sub

End Module
