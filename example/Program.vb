' The example host: it does the part of the ASP.NET web service that calls CService1 and no more.
' It gives the call an HttpContext with a session, starts the application and the session, calls
' the CService1 method named on the command line with the given arguments and prints the result.
'   mono Example.exe [--app FOLDER] Method [arg ...]
' A DataTable or DataSet argument is read from the XML file named after "@".
Public Module Program

    Function Main(ByVal asArgs() As String) As Integer
        Dim sAppFolder As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(Program).Assembly.Location), "app")
        Dim iFirst As Integer = 0
        If asArgs.Length >= 2 AndAlso asArgs(0) = "--app" Then sAppFolder = IO.Path.GetFullPath(asArgs(1)) : iFirst = 2
        If asArgs.Length <= iFirst Then
            Console.Error.WriteLine("Usage: Example.exe [--app FOLDER] Method [arg ...]")
            Return 2
        End If
        Host.Start(sAppFolder)
        Dim oResult As Object = Host.CallService(asArgs(iFirst), asArgs.Skip(iFirst + 1).ToArray())
        Console.WriteLine(Host.ResultText(oResult))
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

    ''' <summary>An HttpContext with a new session, as ASP.NET gives one to each call.</summary>
    Public Sub NewRequest()
        Dim oContext As New HttpContext(New HttpRequest("", "http://localhost/Service1.asmx", ""), New HttpResponse(New IO.StringWriter))
        SessionState.SessionStateUtility.AddHttpSessionStateToContext(oContext, New SessionState.HttpSessionStateContainer("example", New SessionState.SessionStateItemCollection, New HttpStaticObjectsCollection, 20, True, HttpCookieMode.UseCookies, SessionState.SessionStateMode.InProc, False))
        HttpContext.Current = oContext
    End Sub

    ''' <summary>Calls the CService1 method by name, each argument turned into its parameter's type.</summary>
    Public Function CallService(ByVal sMethod As String, ByVal asArgs() As String) As Object
        Dim oMethod As Reflection.MethodInfo = GetType(CService1).GetMethods().First(Function(m) m.Name = sMethod AndAlso m.GetParameters().Length >= asArgs.Length)
        Dim aoArgs As New List(Of Object)
        For Each oParam As Reflection.ParameterInfo In oMethod.GetParameters()
            Dim oType As Type = IIf(oParam.ParameterType.IsByRef, oParam.ParameterType.GetElementType(), oParam.ParameterType)
            If aoArgs.Count >= asArgs.Length Then
                aoArgs.Add(If(oType.IsValueType, Activator.CreateInstance(oType), Nothing))
            ElseIf oType Is GetType(DataSet) Or oType Is GetType(DataTable) Then
                Dim ds As New DataSet
                Dim oContext As HttpContext = HttpContext.Current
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
        Return oMethod.Invoke(Nothing, aoArgs.ToArray())
    End Function

    ''' <summary>A DataSet or DataTable as XML (and a DataSet's Message), anything else as text.</summary>
    Public Function ResultText(ByVal oResult As Object) As String
        Dim oWriter As New IO.StringWriter
        If TypeOf oResult Is DataTable Then
            Dim ds As New DataSet
            ds.Tables.Add(CType(oResult, DataTable).Copy())
            oResult = ds
        End If
        If TypeOf oResult Is DataSet Then
            CType(oResult, DataSet).WriteXml(oWriter)
            If CType(oResult, DataSet).ExtendedProperties.Contains("Message") Then oWriter.WriteLine(vbLf & "Message: " & CType(oResult, DataSet).ExtendedProperties("Message"))
            Return oWriter.ToString()
        End If
        Return CStr(oResult & "")
    End Function

End Module
