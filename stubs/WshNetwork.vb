' Stand-in for the WScript.Network COM component (Windows Script Host), which can't be had here:
' only UserDomain, which MMisc.GetWorkgroupName reads, taken from Environment.
<System.Runtime.InteropServices.ProgId("WScript.Network")>
Public Class WshNetwork

    Public ReadOnly Property UserDomain As String
        Get
            Return Environment.UserDomainName
        End Get
    End Property

End Class
