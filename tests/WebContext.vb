' Test helper: sets up an HttpContext with a session, as ASP.NET would, for library calls that
' read HttpContext.Current.Session.
Friend Module WebContext

    Friend Function NewSession() As System.Web.SessionState.HttpSessionState
        Dim oContext As New System.Web.HttpContext(New System.Web.HttpRequest("", "http://localhost/app/Default.aspx", ""), New System.Web.HttpResponse(New System.IO.StringWriter()))
        Dim oSession As New System.Web.SessionState.HttpSessionStateContainer("test", New System.Web.SessionState.SessionStateItemCollection(), New System.Web.HttpStaticObjectsCollection(), 20, True, System.Web.HttpCookieMode.UseCookies, System.Web.SessionState.SessionStateMode.InProc, False)
        System.Web.SessionState.SessionStateUtility.AddHttpSessionStateToContext(oContext, oSession)
        System.Web.HttpContext.Current = oContext
        Return oContext.Session
    End Function

End Module
