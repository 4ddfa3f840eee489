' Mail and SMS jobs (with RemindPassword and SendMail). Each test runs the SMTP server of this
' machine (Debian's python3-aiosmtpd, each message written to a Maildir folder) on 127.0.0.1:2525,
' where the demo settings point, and reads what arrived; SMS tests run the gateway stand-in on
' 127.0.0.1:2526 and read what it took.
' The servers take mail from every test that runs meanwhile: these tests run alone.
<CollectionDefinition("Mail", DisableParallelization:=True)>
Public Class MailCollection
End Class

''' <summary>
''' xUnit makes a new instance per test, so each test gets its own SMTP process and folder. Dispose
''' runs after each test.
''' </summary>
<Collection("Mail")>
Public Class MailTests
    Implements IDisposable

    ''' <summary>
    ''' A folder unique per instance, so one test never reads another's messages.
    ''' </summary>
    Private ReadOnly m_sMailDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "mail" & Guid.NewGuid.ToString("N"))
    Private ReadOnly m_oSmtp As Diagnostics.Process

    ''' <summary>
    ''' Starts the SMTP server writing into that Maildir, then waits until it accepts connections.
    ''' </summary>
    Public Sub New()
        m_oSmtp = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("/usr/bin/python3",
            "-m aiosmtpd -n -l 127.0.0.1:2525 -c aiosmtpd.handlers.Mailbox " & m_sMailDir) With {.UseShellExecute = False})
        ' Polls up to 100 times, 100 ms apart, about ten seconds in all; a refused connect throws
        ' SocketException and the loop retries. If the server never comes up, the loop simply
        ' ends.
        For i As Integer = 1 To 100
            Try
                ' Connecting and closing at once is enough to show the port is listening.
                Using oClient As New Net.Sockets.TcpClient("127.0.0.1", 2525)
                End Using
                Exit For
            Catch ex As Net.Sockets.SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' WaitForExit after Kill so the process is gone before its folder is deleted.
        m_oSmtp.Kill()
        m_oSmtp.WaitForExit()
        If IO.Directory.Exists(m_sMailDir) Then IO.Directory.Delete(m_sMailDir, True)
    End Sub

    ' The messages that arrived for the address: headers, a blank line and the decoded body.
    Private Function Mails(ByVal sTo As String) As List(Of String)
        Dim oList As New List(Of String)
        ' With no "new" folder nothing has arrived, and the list is empty.
        If Not IO.Directory.Exists(m_sMailDir & "/new") Then Return oList
        For Each sFile As String In IO.Directory.GetFiles(m_sMailDir & "/new")
            Dim sText As String = IO.File.ReadAllText(sFile)
            ' Headers end at the first blank line, sought as two LF characters.
            Dim iBody As Integer = sText.IndexOf(vbLf & vbLf)
            ' Mid is 1-based: for "A" LF LF "B", iBody is 1, Left gives "A" and Mid from 4 gives
            ' "B".
            Dim sHead As String = Left(sText, iBody), sBody As String = Mid(sText, iBody + 3)
            ' Base64 bodies are decoded as UTF-8 so Cyrillic text can be searched; other bodies
            ' stay as stored.
            If sHead.Contains("Content-Transfer-Encoding: base64") Then sBody = Text.Encoding.UTF8.GetString(Convert.FromBase64String(sBody))
            ' A wildcard match: the address may sit anywhere after an X-RcptTo header, which lists
            ' the envelope recipients.
            If sHead Like "*X-RcptTo:*" & sTo & "*" Then oList.Add(sHead & vbLf & vbLf & sBody)
        Next
        Return oList
    End Function

    <Fact>
    Public Sub GetFormEmailing_GivesTheTableAddressesAndSettingsThatSendEmailUses()
        ServiceHost.StartNew()
        ' The recipients and mail settings come back in ExtendedProperties and are passed
        ' unchanged into SendEmail.
        Dim ds As DataSet = CymeVia.CService1.GetFormEmailing("1", "tblUsers", "UserEmail")
        Dim p As PropertyCollection = ds.ExtendedProperties
        Assert.Equal("admin@localhost", p("To"))
        Assert.Equal("admin@localhost", ds.Tables("Emails").Rows(0)(0))
        ' Success reads "1|" followed by the recipients.
        Assert.Equal("1|Email sent to: admin@localhost", CymeVia.CService1.SendEmail(p("To"), p("From"), "", "Рассылка", "Текст рассылки", "", p("SmtpServer"),
            p("SmtpLogin"), "", p("SmtpPort"), p("SSL"), p("ProxyServer"), "", "", "tblUsers", "UserEmail", "", "1"))
        Dim sMail As String = Mails("admin@localhost").Single()
        Assert.Contains("From: service@localhost", sMail)
        Assert.Contains("Текст рассылки", sMail)
        ' A table without addresses gives an empty list.
        Assert.Equal("", CymeVia.CService1.GetFormEmailing("1", "tblEmailAccounts", "SmtpPassword").ExtendedProperties("To"))
    End Sub

    <Fact>
    Public Sub SendEmail_SendsToTheAddressThroughTheDatabaseSettings()
        ServiceHost.StartNew()
        ' Server, login and port are empty or zero here, and the mail still arrives.
        Dim sResult As String = CymeVia.CService1.SendEmail("buyer@localhost", "service@localhost", "", "Счёт [UserName]", "Ваш счёт готов", "",
            "", "", "", 0, "", "", "", "", "tblUsers", "UserEmail", "", "1")
        Assert.Equal("1|Email sent to: buyer@localhost", sResult)
        Dim sMail As String = Mails("buyer@localhost").Single()
        Assert.Contains("Ваш счёт готов", sMail)
        ' An empty address sends nothing.
        Assert.Equal("0", CymeVia.CService1.SendEmail("", "service@localhost", "", "s", "b", "", "", "", "", 0, "", "", "", "", "", "", "", "1"))
        ' Still one file, so the call with the empty address sent nothing.
        Assert.Single(IO.Directory.GetFiles(m_sMailDir & "/new"))
        ' A list whose sends fail, here for a missing attachment, answers the failure.
        Assert.StartsWith("ОШИБКА", CymeVia.CService1.SendEmail("a@localhost; b@localhost", "service@localhost", "", "s", "b", "/no/such/file.txt", "", "", "", 0, "", "", "", "", "", "", "", "1"))
    End Sub

    <Fact>
    Public Sub ParseEmailInfoAndSend_SendsThroughTheFirstEmailAccount()
        ServiceHost.StartNew()
        ' Recipient, subject and message follow the keywords EmailTo:, Subject: and Message:, and
        ' the sender comes out as the first account's address.
        Dim sResult As String = CymeVia.CService1.ParseEmailInfoAndSend("EmailTo: client@localhost Subject: Напоминание Message: Срок оплаты завтра", "1")
        Assert.StartsWith("1|", sResult)
        Dim sMail As String = Mails("client@localhost").Single()
        Assert.Contains("X-MailFrom: service@localhost", sMail)
        Assert.Contains("Срок оплаты завтра", sMail)
        ' Neither an address nor a message: nothing is sent.
        Assert.StartsWith("ОШИБКА: Адрес получателя", CymeVia.CService1.ParseEmailInfoAndSend("EmailTo: Subject: Напоминание", "1"))
        ' A template without an attachment, to every row and to the first row: each mail once, filled in.
        CymeVia.CService1.ExecSqlQuery("INSERT INTO tblEmailsTemplates (EmailSubject, EmailBody, EmailAttachement, EmailFrom) VALUES ('Счёт', 'Уважаемый [UserName]', '', 'service@localhost')")
        ' Template mode uses ":=" pairs separated by commas. ForAll 1 and 0 both answer the same
        ' single address here.
        Assert.Equal("1|admin@localhost", CymeVia.CService1.ParseEmailInfoAndSend("TemplateID:=1, ForAll:=1, InTable:=tblUsers", "1"))
        Assert.Equal("1|admin@localhost", CymeVia.CService1.ParseEmailInfoAndSend("TemplateID:=1, ForAll:=0, InTable:=tblUsers", "1"))
        ' One mail per call, each with [UserName] filled from the user's row.
        Assert.All(Mails("admin@localhost"), Sub(m) Assert.Contains("Уважаемый admin", m))
        Assert.Equal(2, Mails("admin@localhost").Count)
    End Sub

    <Fact>
    Public Sub SendEmailToAdmins_MailsEachAdministratorWithAnAddress()
        ServiceHost.StartNew()
        ' An administrator with an empty address; the single mail below shows that such users get
        ' nothing.
        CymeVia.CService1.ExecSqlQuery("INSERT INTO tblUsers (UserName, UserPassword, UserRole, UserEmail) VALUES ('admin2', 'x', 'Администратор', '')")
        ' The first argument goes into the subject after "Error: ", and the last into a "Notes:"
        ' line.
        CymeVia.CService1.SendEmailToAdmins("CDb.DeleteRecord", "block 7", "record 12")
        Dim sMail As String = Mails("admin@localhost").Single()
        Assert.Contains("Subject: Error: CDb.DeleteRecord", sMail)
        Assert.Contains("Notes: record 12", sMail)
        Assert.Single(IO.Directory.GetFiles(m_sMailDir & "/new"))
    End Sub

    <Fact>
    Public Sub RemindPassword_MailsTheUsersPassword()
        ServiceHost.StartNew()
        Assert.Equal("Пароль отправлен на адрес admin@localhost.", CymeVia.CService1.RemindPassword("admin@localhost"))
        Dim sMail As String = Mails("admin@localhost").Single()
        ' User name and password go on separate CRLF lines.
        Assert.Contains("Имя пользователя: admin" & vbCrLf & "Пароль: admin", sMail)
        ' Empty and unknown addresses both answer an error and send nothing, as the single file
        ' confirms.
        Assert.StartsWith("ОШИБКА:", CymeVia.CService1.RemindPassword(""))
        Assert.StartsWith("ОШИБКА:", CymeVia.CService1.RemindPassword("nobody@localhost"))
        Assert.Single(IO.Directory.GetFiles(m_sMailDir & "/new"))
    End Sub

    <Fact>
    Public Sub SendMail_SendsWithCopiesAndReportsFailures()
        ' Runs without starting the host: server and port are given directly, and the
        ' administrator copy is off, so only these three recipients get the mail.
        Assert.Equal("1|Email sent to: to@localhost", IxbeVex.MEmails.SendMail("to@localhost;bcc@localhost,cc@localhost", "service@localhost", "",
            "Отчёт", "Готово", sSmtpServer:="127.0.0.1", iSmtpPort:=2525, bBccToAdmin:=False))
        Dim sMail As String = Mails("to@localhost").Single()
        ' All three addresses are envelope recipients.
        Assert.Contains("X-RcptTo: to@localhost, cc@localhost, bcc@localhost", sMail)
        Assert.Contains("Cc: cc@localhost", sMail)
        ' The text before X-Peer holds the headers the client sent, and X-RcptTo, which names the
        ' blind copy, comes after it.
        Assert.DoesNotContain("bcc@localhost", Left(sMail, sMail.IndexOf("X-Peer")))
        ' An empty recipient list gives an error prefixed with the method name, and no message.
        Assert.StartsWith("ОШИБКА SendMail: ", IxbeVex.MEmails.SendMail("", "service@localhost", "", "s", "b", sSmtpServer:="127.0.0.1", iSmtpPort:=2525))
        Assert.Single(IO.Directory.GetFiles(m_sMailDir & "/new"))
    End Sub

    <Fact>
    Public Sub MyDebugAssert_MailsTheErrorThroughTheApplicationsServer()
        ServiceHost.StartNew()
        ' No server is passed; the mail reaches the address that the stored settings name.
        IxbeVex.MEmails.MyDebugAssert("ExecSqlQuery line 5", "ОШИБКА: no such table")
        Dim sMail As String = Mails("admin@mail.example").Single()
        Assert.Contains("ExecSqlQuery line 5", sMail)
    End Sub

    <Fact>
    Public Sub GetFormSmsing_GivesThePhonesAndSettingsThatSendSmsUses()
        ' Using disposes the gateway at the end; every SMS sent meanwhile appears in Received.
        Using oGateway As New SmsGateway("http://127.0.0.1:2526/")
            ServiceHost.StartNew()
            Dim p As PropertyCollection = CymeVia.CService1.GetFormSmsing("1", "tblUsers", "UserPhone").ExtendedProperties
            Assert.Equal("79990000001", p("To"))
            ' The form proposes sending by HTTP GET.
            Assert.Equal("HTTP GET", p("Way"))
            CymeVia.CService1.SendSms(p("To"), p("From"), "Заказ готов", p("Provider"), p("Way"), p("Url"), p("WebMethod"), p("Login"), "",
                                      "tblUsers", "UserPhone", "", "1")
            Dim oSms As SmsGateway.Sms = oGateway.Received.Single()
            Assert.Equal("79990000001", oSms.Phone)
            Assert.Equal("ProstorSMS", oSms.Sender)
            Assert.Equal("Заказ готов", oSms.Text)
        End Using
    End Sub

    <Fact>
    Public Sub SendSms_SendsByGetAndBySms16Post()
        Using oGateway As New SmsGateway("http://127.0.0.1:2526/")
            ServiceHost.StartNew()
            ' "8 (999) 000-00-02" is reduced to digits with the leading 8 turned into 7, giving
            ' 79990000002. The gateway's reply text is returned as is.
            Assert.Equal("1001=accepted", CymeVia.CService1.SendSms("8 (999) 000-00-02", "ProstorSMS", "Привет", "", "", "", "", "", "", "", "", "", "1"))
            Assert.Equal("79990000002", oGateway.Received.Single().Phone)
            ' The gateway's refusal is the answer too.
            Assert.Equal("error: no text", CymeVia.CService1.SendSms("79990000004", "ProstorSMS", "", "", "", "", "", "", "", "", "", "", "1"))
            ' The named provider over HTTP POST also sends a login, which the gateway reads as
            ' demo.
            CymeVia.CService1.SendSms("79990000003", "Shop", "Пакет", "sms16.ru", "HTTP POST", "", "", "", "", "", "", "", "1")
            ' The refused call left no record, so this POST is the second entry.
            Assert.Equal(2, oGateway.Received.Count)
            Assert.Equal("79990000003", oGateway.Received(1).Phone)
            Assert.Equal("demo", oGateway.Received(1).Login)
            Assert.Equal("Пакет", oGateway.Received(1).Text)
            ' An empty number sends nothing.
            Assert.Equal("0", CymeVia.CService1.SendSms("", "ProstorSMS", "Привет", "", "", "", "", "", "", "", "", "", "1"))
            ' Count unchanged: nothing reached the gateway.
            Assert.Equal(2, oGateway.Received.Count)
            ' To a list, each number gets the text filled from its own row.
            CymeVia.CService1.SendSms("+7 495 1234567;+7 843 7654321", "Shop", "Здравствуйте, <ClientName>!", "", "", "", "", "", "", "tblClients", "Phone", "", "1")
            Assert.Contains("Ромашка", oGateway.Received(2).Text)
            Assert.Contains("ИП Иванов И.И.", oGateway.Received(3).Text)
        End Using
    End Sub

End Class
