' Test helper: an HttpContext with a session, as the example host gives one to each call, for
' library calls that read HttpContext.Current.Session.
Friend Module WebContext

    Friend Function NewSession() As System.Web.SessionState.HttpSessionState
        Example.Host.NewRequest()
        Return System.Web.HttpContext.Current.Session
    End Function

End Module
