' Stand-in for the MSXML2.XMLHTTP / Microsoft.XMLHTTP / MSXML2.ServerXMLHTTP and
' WinHttp.WinHttpRequest.5.1 COM components, which can't be had here: each ProgId makes a class
' that does the request through System.Net. Only the members the code calls: Open,
' setRequestHeader, send, Status, responseText. The call is synchronous.
Namespace MSXML2

    <System.Runtime.InteropServices.ProgId("MSXML2.XMLHTTP")>
    Public Class XMLHTTP

        Private m_sMethod As String
        Private m_sUrl As String
        Private m_sUser As String
        Private m_sPassword As String
        Private ReadOnly m_oHeaders As New List(Of KeyValuePair(Of String, String))
        Private m_iStatus As Integer
        Private m_sResponseText As String = ""

        Public Sub Open(ByVal bstrMethod As String, ByVal bstrUrl As String, Optional ByVal varAsync As Object = Nothing,
                        Optional ByVal bstrUser As Object = Nothing, Optional ByVal bstrPassword As Object = Nothing)
            m_sMethod = UCase(bstrMethod) : m_sUrl = bstrUrl
            m_sUser = If(bstrUser Is Nothing, Nothing, CStr(bstrUser))
            m_sPassword = If(bstrPassword Is Nothing, Nothing, CStr(bstrPassword))
            m_oHeaders.Clear()
        End Sub

        Public Sub setRequestHeader(ByVal bstrHeader As String, ByVal bstrValue As String)
            m_oHeaders.Add(New KeyValuePair(Of String, String)(bstrHeader, bstrValue))
        End Sub

        ' The body is a string, a byte array or an XML document (sent as its text).
        Public Sub send(Optional ByVal varBody As Object = Nothing)
            Dim oUri As New Uri(m_sUrl)
            Dim oRequest As Net.HttpWebRequest = Net.WebRequest.Create(oUri)
            oRequest.Method = m_sMethod
            ' User and password come from Open or from the URL (http://user:pass@host/).
            If m_sUser Is Nothing AndAlso oUri.UserInfo > "" Then
                m_sUser = Uri.UnescapeDataString(Split(oUri.UserInfo, ":")(0))
                m_sPassword = If(oUri.UserInfo.Contains(":"), Uri.UnescapeDataString(Mid(oUri.UserInfo, InStr(oUri.UserInfo, ":") + 1)), "")
            End If
            If m_sUser IsNot Nothing Then
                oRequest.Headers(Net.HttpRequestHeader.Authorization) = "Basic " & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(m_sUser & ":" & m_sPassword))
            End If
            For Each oHeader As KeyValuePair(Of String, String) In m_oHeaders
                Select Case LCase(oHeader.Key)
                    Case "content-type" : oRequest.ContentType = oHeader.Value
                    Case "accept" : oRequest.Accept = oHeader.Value
                    Case "user-agent" : oRequest.UserAgent = oHeader.Value
                    Case "referer" : oRequest.Referer = oHeader.Value
                    Case Else : oRequest.Headers(oHeader.Key) = oHeader.Value
                End Select
            Next
            Dim aBody() As Byte = Nothing
            If TypeOf varBody Is Byte() Then
                aBody = varBody
            ElseIf TypeOf varBody Is Xml.XmlDocument Then
                aBody = Text.Encoding.UTF8.GetBytes(CType(varBody, Xml.XmlDocument).OuterXml)
            ElseIf varBody IsNot Nothing AndAlso m_sMethod <> "GET" Then
                aBody = Text.Encoding.UTF8.GetBytes(CStr(varBody))
            End If
            If aBody IsNot Nothing Then
                oRequest.ContentLength = aBody.Length
                Using oStream As IO.Stream = oRequest.GetRequestStream()
                    oStream.Write(aBody, 0, aBody.Length)
                End Using
            End If
            Dim oResponse As Net.HttpWebResponse
            Try
                oResponse = oRequest.GetResponse()
            Catch ex As Net.WebException When ex.Response IsNot Nothing
                oResponse = ex.Response
            End Try
            Using oResponse
                m_iStatus = oResponse.StatusCode
                Dim oEncoding As Text.Encoding = Text.Encoding.UTF8
                If oResponse.CharacterSet > "" Then
                    Try
                        oEncoding = Text.Encoding.GetEncoding(oResponse.CharacterSet)
                    Catch ex As ArgumentException
                    End Try
                End If
                Using oReader As New IO.StreamReader(oResponse.GetResponseStream(), oEncoding)
                    m_sResponseText = oReader.ReadToEnd()
                End Using
            End Using
        End Sub

        Public ReadOnly Property Status As Integer
            Get
                Return m_iStatus
            End Get
        End Property

        Public ReadOnly Property responseText As String
            Get
                Return m_sResponseText
            End Get
        End Property

    End Class

    <System.Runtime.InteropServices.ProgId("MSXML2.ServerXMLHTTP")>
    Public Class ServerXMLHTTP
        Inherits XMLHTTP
    End Class

    <System.Runtime.InteropServices.ProgId("Microsoft.XMLHTTP")>
    Public Class MicrosoftXMLHTTP
        Inherits XMLHTTP
    End Class

    <System.Runtime.InteropServices.ProgId("WinHttp.WinHttpRequest.5.1")>
    Public Class WinHttpRequest
        Inherits XMLHTTP
    End Class

End Namespace
