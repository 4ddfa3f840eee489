' The example host: it does the part of the ASP.NET web service that calls CService1 and no more.
' It starts the application and a session, runs the SMS gateway stand-in at the address of the
' SmsUrl setting, calls the CService1 methods named on the command line, one session and a new
' request each, under ru-RU, and prints each result (a redirect as its location), then the SMS taken.
'   mono Example.exe [--app FOLDER] Method [arg ...] [-- Method [arg ...]] ...
' A DataTable or DataSet argument is read from the XML file named after "@".
Public Module Program

    Function Main(ByVal asArgs() As String) As Integer
        Dim sAppFolder As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(Program).Assembly.Location), "app")
        Dim iFirst As Integer = 0
        If asArgs.Length >= 2 AndAlso asArgs(0) = "--app" Then sAppFolder = IO.Path.GetFullPath(asArgs(1)) : iFirst = 2
        If asArgs.Length <= iFirst Then
            Console.Error.WriteLine("Usage: Example.exe [--app FOLDER] Method [arg ...] [-- Method [arg ...]] ...")
            Return 2
        End If
        Globalization.CultureInfo.DefaultThreadCurrentCulture = New Globalization.CultureInfo("ru-RU") ' as on the web service's server
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.DefaultThreadCurrentCulture
        Host.Start(sAppFolder)
        Dim sSmsUrl As String = CService1.ReadDbSetting("SmsUrl", "")
        Dim oGateway As SmsGateway = If(sSmsUrl = "", Nothing, New SmsGateway(New Uri(sSmsUrl).GetLeftPart(UriPartial.Authority) & "/"))
        For i As Integer = iFirst To asArgs.Length
            If i = asArgs.Length OrElse asArgs(i) = "--" Then
                Console.WriteLine(Host.ResultText(Host.CallService(asArgs(iFirst), asArgs.Skip(iFirst + 1).Take(i - iFirst - 1).ToArray())))
                iFirst = i + 1
            End If
        Next
        If oGateway IsNot Nothing Then
            For Each oSms As SmsGateway.Sms In oGateway.Received
                Console.WriteLine("SMS " & oSms.Id & " to " & oSms.Phone & " from " & oSms.Sender & ": " & oSms.Text)
            Next
        End If
        Environment.Exit(0) ' a call's thread stopped at a redirect is not aborted, as the runtime would do at its end
        Return 0
    End Function

End Module

Public Module Host

    ''' <summary>Creates the demo database when it is missing, then starts the application and a session.</summary>
    Public Sub Start(ByVal sAppFolder As String)
        Dim sDb As String = IO.Path.Combine(sAppFolder, "Demo.mdb")
        If Not IO.File.Exists(sDb) Then
            Using oCon As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & sDb)
                oCon.Open()
                Using oCmd As New Mono.Data.Sqlite.SqliteCommand(IO.File.ReadAllText(IO.Path.Combine(sAppFolder, "Demo.sql")), oCon)
                    oCmd.ExecuteNonQuery()
                End Using
            End Using
        End If
        ' The application's paths, as ASP.NET gives them to a hosted application: without them the
        ' configuration that framework classes read while a request runs (SmtpClient's) can't be opened.
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        AppDomain.CurrentDomain.SetData(".appPath", sAppFolder & IO.Path.DirectorySeparatorChar)
        NewRequest()
        CService1.ApplicationStart(sAppFolder)
        CService1.SessionStart()
    End Sub

    ''' <summary>An HttpContext with a new session, or with the given one, as ASP.NET gives one to each call.</summary>
    Public Sub NewRequest(Optional ByVal oSession As SessionState.IHttpSessionState = Nothing)
        Dim oContext As New HttpContext(New CallRequest)
        oContext.Response.BufferOutput = False ' a redirect's status goes out at once, where CallRequest ends the call
        If oSession Is Nothing Then oSession = New SessionState.HttpSessionStateContainer("example", New SessionState.SessionStateItemCollection, New HttpStaticObjectsCollection, 20, True, HttpCookieMode.UseCookies, SessionState.SessionStateMode.InProc, False)
        SessionState.SessionStateUtility.AddHttpSessionStateToContext(oContext, oSession)
        HttpContext.Current = oContext
    End Sub

    Private ReadOnly s_oCallEnded As New Threading.AutoResetEvent(False)

    ''' <summary>The worker request of a call. ASP.NET ends a request at Response.Redirect(url, True) by aborting
    ''' its thread, which the code's On Error handlers swallow under Mono: here the call's thread stops for good
    ''' when the redirect's status is sent, and the host goes on.</summary>
    Private Class CallRequest
        Inherits Hosting.SimpleWorkerRequest

        Public Sub New()
            MyBase.New("Service1.asmx", "", New IO.StringWriter)
        End Sub

        Public Overrides Sub SendStatus(ByVal iStatusCode As Integer, ByVal sStatusDescription As String)
            If iStatusCode <> 302 Then Exit Sub
            s_oCallEnded.Set()
            Threading.Thread.Sleep(Threading.Timeout.Infinite)
        End Sub
    End Class

    ''' <summary>Calls the CService1 method by name in a new request of the same session, on a thread of its own,
    ''' each argument turned into its parameter's type; a redirect ends the call and gives
    ''' "Redirect: location".</summary>
    Public Function CallService(ByVal sMethod As String, ByVal asArgs() As String) As Object
        NewRequest(SessionState.SessionStateUtility.GetHttpSessionStateFromContext(HttpContext.Current))
        Dim oContext As HttpContext = HttpContext.Current
        Dim oMethod As Reflection.MethodInfo = GetType(CService1).GetMethods().First(Function(m) m.Name = sMethod AndAlso m.GetParameters().Length >= asArgs.Length)
        Dim aoArgs As New List(Of Object)
        For Each oParam As Reflection.ParameterInfo In oMethod.GetParameters()
            Dim oType As Type = IIf(oParam.ParameterType.IsByRef, oParam.ParameterType.GetElementType(), oParam.ParameterType)
            If aoArgs.Count >= asArgs.Length Then
                aoArgs.Add(If(oType.IsValueType, Activator.CreateInstance(oType), Nothing))
            ElseIf oType Is GetType(DataSet) Or oType Is GetType(DataTable) Then
                Dim ds As New DataSet
                HttpContext.Current = Nothing ' Mono's schema inference reads web.config when a request is current
                ds.ReadXml(Mid(asArgs(aoArgs.Count), 2))
                HttpContext.Current = oContext
                aoArgs.Add(IIf(oType Is GetType(DataSet), ds, ds.Tables(0)))
            ElseIf oType Is GetType(Object) Then
                aoArgs.Add(asArgs(aoArgs.Count))
            Else
                aoArgs.Add(Convert.ChangeType(asArgs(aoArgs.Count), oType))
            End If
        Next
        Dim oResult As Object = Nothing
        Dim oCall As New Threading.Thread(Sub()
                                              HttpContext.Current = oContext
                                              oResult = oMethod.Invoke(Nothing, aoArgs.ToArray())
                                              s_oCallEnded.Set()
                                          End Sub)
        oCall.IsBackground = True
        oCall.Start()
        s_oCallEnded.WaitOne()
        If oContext.Response.RedirectLocation IsNot Nothing Then Return "Redirect: " & oContext.Response.RedirectLocation
        Return oResult
    End Function

    ''' <summary>A DataSet or DataTable as XML with its schema (and a DataSet's Message), anything else as text.</summary>
    Public Function ResultText(ByVal oResult As Object) As String
        Dim oWriter As New IO.StringWriter
        If TypeOf oResult Is DataTable Then
            Dim ds As New DataSet
            ds.Tables.Add(CType(oResult, DataTable).Copy())
            oResult = ds
        End If
        If TypeOf oResult Is DataSet Then
            CType(oResult, DataSet).WriteXml(oWriter, XmlWriteMode.WriteSchema)
            If CType(oResult, DataSet).ExtendedProperties.Contains("Message") Then oWriter.WriteLine(vbLf & "Message: " & CType(oResult, DataSet).ExtendedProperties("Message"))
            Return oWriter.ToString()
        End If
        Return CStr(oResult & "")
    End Function

End Module
