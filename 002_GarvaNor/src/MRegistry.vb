Imports Microsoft.Win32.Registry
Imports VB = Microsoft.VisualBasic

Public Module MRegistry

    ''' <summary>
    ''' Reads the value through GetSetting under the given application name, or under the AppTitle
    ''' entry of the current web session when none is given. A stored empty string is treated like a
    ''' missing one, so both return sDefault. An empty key returns "" without a lookup.
    ''' </summary>
    Public Function MyGetSetting(ByVal sKey As String, Optional ByVal sDefault As String = "", Optional ByVal sSection As String = "Settings", Optional ByVal sAppName As String = "") As String
        On Error Resume Next

        Dim sTmpVar As String
        Dim sTmpVal As String

        sTmpVal = ""

        If sKey = "" Then MyGetSetting = "" : Exit Function
        sTmpVar = System.Web.HttpContext.Current.Session("AppTitle")
        sTmpVal = GetSetting(IIf(sAppName = "", sTmpVar, sAppName), sSection, sKey, "")
        If sTmpVal = "" Then sTmpVal = sDefault

        MyGetSetting = sTmpVal

    End Function

    ''' <summary>
    ''' Returns "1" on success, and on failure the prefix followed by the error number and
    ''' description, so callers test the returned text instead of catching exceptions.
    ''' </summary>
    Public Function MySaveSetting(ByVal sKey As String, ByVal sValue As String, Optional ByVal sSection As String = "Settings", Optional ByVal sAppName As String = "") As String
        On Error GoTo errHandler
        '08.05.05: проверка на правильности именования разделов и ключа (не пустые данные)
        If sKey = "" Then
            MySaveSetting = ""
            Exit Function
        End If

        Dim sTmpVar As String
        sTmpVar = System.Web.HttpContext.Current.Session("AppTitle")
        SaveSetting(IIf(sAppName = "", sTmpVar, sAppName), sSection, sKey, sValue)
        MySaveSetting = "1"
        Exit Function

errHandler:

        Dim sErr As String
        sErr = Err.Number & " " & Err.Description
        MySaveSetting = "ОШИБКА: " & sErr

    End Function

    Public Sub MyDeleteSetting(ByVal sKey As String, Optional ByVal sSection As String = "Settings", Optional ByVal sAppName As String = "")
        On Error Resume Next
        ' Existence is checked first because DeleteSetting raises an error when the key is absent.
        If SettingExists(sKey, sSection, sAppName) Then
            DeleteSetting(IIf(sAppName = "", System.Web.HttpContext.Current.Session("AppTitle"), sAppName), sSection, sKey)
        End If
    End Sub

    Public Function SettingExists(ByVal sKey As String, Optional ByVal sSection As String = "Settings", Optional ByVal sAppName As String = "") As Boolean
        On Error Resume Next
        ' ":)" serves as the default marker, so a setting whose stored value is exactly ":)" is
        ' reported as absent.
        SettingExists = Not GetSetting(IIf(sAppName = "", System.Web.HttpContext.Current.Session("AppTitle"), sAppName), sSection, sKey, ":)") = ":)"
    End Function

End Module
