Imports System.Web

''' <summary>
''' Wraps the registry settings calls so that an empty application name falls back to the web
''' session's AppTitle value.
''' </summary>
Public Module MRegistry

    ''' <summary>
    ''' An empty key returns an empty string and ignores sDefault.
    ''' </summary>
    Public Function MyGetSetting(ByVal sKey As String, Optional ByVal sDefault As String = "", Optional ByVal sSection As String = "Settings", Optional ByVal sAppName As String = "") As String
        On Error Resume Next
        Dim s As String
        Dim sRet As String

        sRet = ""
        If sKey = "" Then
            MyGetSetting = ""
            Exit Function
        End If

        ' This needs a current web session. Errors are resumed, so a failed lookup leaves sRet
        ' empty and the function returns sDefault.
        s = HttpContext.Current.Session("AppTitle")
        sRet = GetSetting(IIf(sAppName = "", s, sAppName), sSection, sKey, "")
        If sRet = "" Then sRet = sDefault
        MyGetSetting = sRet

    End Function

    ''' <summary>
    ''' After an empty-key check, which writes nothing and returns an empty string, this returns "1"
    ''' even when SaveSetting raised an error, because errors resume.
    ''' </summary>
    Public Function MySaveSetting(ByVal sKey As String, ByVal sValue As String, Optional ByVal sSection As String = "Settings", Optional ByVal sAppName As String = "") As String
        On Error Resume Next
        Dim s As String

        If sKey = "" Then
            MySaveSetting = ""
            Exit Function
        End If

        s = HttpContext.Current.Session("AppTitle")
        SaveSetting(IIf(sAppName = "", s, sAppName), sSection, sKey, sValue)
        MySaveSetting = "1"
    End Function


    Public Sub MyDeleteSetting(ByVal sKey As String, Optional ByVal sSection As String = "Settings", Optional ByVal sAppName As String = "")
        On Error Resume Next
        ' The check comes first so that DeleteSetting is only called for a key that is present.
        If SettingExists(sKey, sSection, sAppName) Then  ' проверяем есть или нет наша запись в реестре
            DeleteSetting(IIf(sAppName = "", HttpContext.Current.Session("AppTitle"), sAppName), sSection, sKey)
        End If
    End Sub

    Public Function SettingExists(ByVal sKey As String, Optional ByVal sSection As String = "Settings", Optional ByVal sAppName As String = "") As Boolean
        On Error Resume Next
        ' ":)" serves as a sentinel default: a key counts as present when its stored value differs
        ' from it. A stored ":)" therefore reads as absent, and a lookup error keeps the default
        ' False.
        SettingExists = GetSetting(IIf(sAppName = "", HttpContext.Current.Session("AppTitle"), sAppName), sSection, sKey, ":)") <> ":)"
    End Function

End Module
