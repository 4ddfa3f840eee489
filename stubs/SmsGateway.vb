' Stand-in for an SMS provider's HTTP gateway, which can't be had here: a listener on this machine
' that takes the two kinds of request MSms sends and keeps each message it received.
'   GET  ...?user=&pass=&phone=&sender=&text=   answers "<id>=accepted", or "error: ..." when the
'        login, the phone or the text is missing (as GetSendSmsResult reads the answer);
'   POST <request><message><sender/><text/><abonent phone=""/>...</message><security><login value=""/>
'        <password value=""/></security></request>   answers <response> with one
'        <information id_sms="">send</information> per abonent, or "error: ..." in place of "send".
Public Class SmsGateway
    Implements IDisposable

    ''' <summary>One SMS as the gateway took it.</summary>
    Public Class Sms
        Public Login As String
        Public Phone As String
        Public Sender As String
        Public Text As String
        Public Id As Integer
    End Class

    Private ReadOnly m_oListener As New Net.HttpListener
    Private m_iLastId As Integer = 1000
    Public ReadOnly Received As New List(Of Sms)

    ''' <summary>Listens on the prefix (e.g. "http://127.0.0.1:2526/") until disposed.</summary>
    Public Sub New(ByVal sPrefix As String)
        m_oListener.Prefixes.Add(sPrefix)
        m_oListener.Start()
        m_oListener.BeginGetContext(AddressOf OnRequest, Nothing)
    End Sub

    Private Sub OnRequest(ByVal ar As IAsyncResult)
        Dim oContext As Net.HttpListenerContext
        Try
            oContext = m_oListener.EndGetContext(ar)
            m_oListener.BeginGetContext(AddressOf OnRequest, Nothing)
        Catch ex As Exception
            Exit Sub ' closed
        End Try
        Dim sAnswer As String
        If oContext.Request.HttpMethod = "POST" Then
            Dim sBody As String
            Using oReader As New IO.StreamReader(oContext.Request.InputStream, Text.Encoding.UTF8)
                sBody = oReader.ReadToEnd()
            End Using
            sAnswer = AnswerXml(sBody)
        Else
            Dim q As Specialized.NameValueCollection = oContext.Request.QueryString
            sAnswer = Take(q("user"), q("phone"), q("sender"), q("text"))
            If sAnswer Like "error*" Then Else sAnswer = sAnswer & "=accepted"
        End If
        Dim aBytes() As Byte = Text.Encoding.UTF8.GetBytes(sAnswer)
        oContext.Response.ContentType = "text/plain; charset=utf-8"
        oContext.Response.OutputStream.Write(aBytes, 0, aBytes.Length)
        oContext.Response.Close()
    End Sub

    Private Function AnswerXml(ByVal sBody As String) As String
        Dim oDoc As New Xml.XmlDocument
        Try
            oDoc.LoadXml(sBody)
        Catch ex As Xml.XmlException
            Return "error: the request is not XML"
        End Try
        Dim oLogin As Xml.XmlElement = oDoc.SelectSingleNode("/request/security/login")
        Dim sLogin As String = If(oLogin Is Nothing, "", oLogin.GetAttribute("value"))
        Dim sResponse As String = "<?xml version=""1.0"" encoding=""utf-8""?><response>"
        For Each oAbonent As Xml.XmlElement In oDoc.SelectNodes("/request/message/abonent")
            Dim sResult As String = Take(sLogin, oAbonent.GetAttribute("phone"),
                                         oDoc.SelectSingleNode("/request/message/sender")?.InnerText,
                                         oDoc.SelectSingleNode("/request/message/text")?.InnerText)
            Dim sId As String = If(sResult Like "error*", "0", sResult)
            sResponse &= "<information number_sms=""" & oAbonent.GetAttribute("number_sms") & """ id_sms=""" & sId & """>" &
                         Net.WebUtility.HtmlEncode(If(sResult Like "error*", sResult, "send")) & "</information>"
        Next
        Return sResponse & "</response>"
    End Function

    ' Keeps the message and gives its id, or gives the error.
    Private Function Take(ByVal sLogin As String, ByVal sPhone As String, ByVal sSender As String, ByVal sText As String) As String
        If sLogin = "" Then Return "error: no login"
        If sPhone = "" Then Return "error: invalid phone"
        If sText = "" Then Return "error: no text"
        SyncLock Received
            m_iLastId += 1
            Received.Add(New Sms With {.Login = sLogin, .Phone = sPhone, .Sender = sSender, .Text = sText, .Id = m_iLastId})
            Return CStr(m_iLastId)
        End SyncLock
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_oListener.Close()
    End Sub

End Class
