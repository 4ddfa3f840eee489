Imports System.Web

''' <summary>
''' The application's state and the calls that the web service makes at its start and at each
''' session's start: settings, database, licence and trial state, and the simple forms.
''' </summary>
Partial Public Module MApp

    ''' <summary>Days that a fresh install runs without a registration code.</summary>
    Public Const TRIAL_DAYS As Integer = 30

    Public g_oConfig As CConfig
    Public g_sAppFolder As String = ""
    Public g_sRegCode As String = ""
    Public g_sLicenseType As String = ""
    Public g_lDaysPassed As Long
    ''' <summary>"1|user|days left" while the trial runs, "0|user|0" once it is over.</summary>
    Public g_sTrialResult As String = ""

    ''' <summary>Reads the settings file of the application folder and computes the licence state.</summary>
    Public Sub ApplicationStart(ByVal sAppFolder As String)
        g_sAppFolder = sAppFolder
        g_oConfig = New CConfig(sAppFolder & "\Web.config")
        g_sRegCode = ""
        g_sLicenseType = ""
        If CheckCode(g_oConfig.AppLicense) Then
            g_sRegCode = UCase(g_oConfig.AppLicense)
            g_sLicenseType = GetLicenseType(g_sRegCode)
        End If
    End Sub

    ''' <summary>Opens the database for a new session and fills the session's values.</summary>
    Public Sub SessionStart()
        Dim oSession As SessionState.HttpSessionState = HttpContext.Current.Session
        Dim sFirstStart As String

        oSession("StartTime") = Now
        oSession("AppFolder") = g_sAppFolder
        oSession("AppDataFolder") = g_sAppFolder
        oSession("AccessDb") = CorrectPhysicalPath(g_oConfig.AccessDb)
        oSession("UserID") = 0
        oSession("UserName") = ""
        oSession("UserRole") = ""
        oSession("UserIdOrRole") = ""
        ' The library's error mail (MEmails.MyDebugAssert) goes through the application's SMTP server.
        oSession("SmtpServer") = g_oConfig.SmtpServer
        oSession("SmtpPort") = g_oConfig.SmtpPort
        oSession("SmtpUseSsl") = g_oConfig.SmtpUseSsl
        CDb.OpenDb()
        CDb.UpgradeWebDbStructure()
        ApplySessionSettings()
        ' The names of the stored procedures that code lines may call (MVBScript.ProcedureExists reads them).
        oSession("ProceduresLine") = IxbeVex.MDatasets.EnumFieldValues(MDatasets.GetDataTableBySql("SELECT ProcedureName FROM tblProcedures"), "ProcedureName", False, ";")

        ' The trial counts from the first session of the install, kept in the database.
        sFirstStart = CDb.ReadDbSetting("WebFirstStart", "")
        If Not IsDate(sFirstStart) Then
            sFirstStart = Format(Today, "yyyy-MM-dd")
            CDb.WriteDbSetting("WebFirstStart", sFirstStart)
        End If
        g_lDaysPassed = DateDiff(DateInterval.Day, CDate(sFirstStart), Today)
        If g_lDaysPassed < TRIAL_DAYS Then
            g_sTrialResult = "1|" & Environment.UserName & "|" & (TRIAL_DAYS - g_lDaysPassed)
        Else
            g_sTrialResult = "0|" & Environment.UserName & "|0"
        End If
    End Sub

    ''' <summary>Puts the database's settings that the session holds into the session, and makes the documents folder.</summary>
    Public Sub ApplySessionSettings()
        Dim oSession As SessionState.HttpSessionState = HttpContext.Current.Session
        Dim sDocumentsFolder As String

        oSession("PermissionsByRoles") = "" ' CDb.PermissionsByRoles reads its setting again when this is empty
        oSession("PermissionsByRoles") = CDb.PermissionsByRoles
        oSession("MultiuserForAll") = CBoolPS(CDb.ReadDbSetting("MultiuserForAll", "0"))
        oSession("WebPageSize") = CInt(Val(CDb.ReadDbSetting("WebPageSize", "20")))
        GetTemplatesFolder()
        sDocumentsFolder = GetDocumentsFolder()
        If Not FolderExists(sDocumentsFolder) Then CreateFolder(sDocumentsFolder)
        GetBackupFolder()
    End Sub

    ''' <summary>Value of one "Name=Value" item of a line such as "ShowHiddenFields=1;ShowCalcFields=0".</summary>
    Public Function GetCustomProperty(ByVal sProperties As String, ByVal sName As String) As String
        Dim iEqual As Integer
        For Each sItem As String In Split(sProperties, ";")
            iEqual = InStr(sItem, "=")
            If iEqual > 0 AndAlso StrComp(Trim(Left(sItem, iEqual - 1)), sName, CompareMethod.Text) = 0 Then Return Trim(Mid(sItem, iEqual + 1))
        Next
        Return ""
    End Function

    ''' <summary>
    ''' A path as it stands on this machine: "~/x" and relative paths are taken from the
    ''' application folder; a rooted path that is missing is looked for under the application
    ''' folder by its last folder name.
    ''' </summary>
    Public Function CorrectPhysicalPath(ByVal sPath As String) As String
        Dim sAppFolder As String = CStr(HttpContext.Current.Session("AppFolder"))
        Dim sTail As String
        If sPath = "" Then Return sPath
        If sPath.StartsWith("~") Then Return sAppFolder & "\" & Replace(Mid(sPath, 2), "/", "\").TrimStart("\"c)
        If Not IO.Path.IsPathRooted(sPath) AndAlso Not sPath Like "?:*" Then Return sAppFolder & "\" & sPath
        If IO.Directory.Exists(sPath) OrElse IO.File.Exists(sPath) Then Return sPath
        sTail = IO.Path.GetFileName(sPath.TrimEnd("\"c))
        If IO.Directory.Exists(sAppFolder & "\" & sTail) Then Return sAppFolder & "\" & sTail & IIf(sPath.EndsWith("\"), "\", "")
        Return sPath
    End Function

    ''' <summary>"0" when a lookups table is small enough for a drop-down list, "1" for a button that opens it.</summary>
    Public Function ChooseButtonOrDropDownLogic(ByVal sLookupsTable As String) As String
        Dim iRows As Integer = Val(CStr(ExecSqlQuery("SELECT COUNT(*) FROM " & GetFromClauseTable(sLookupsTable, True))))
        Return IIf(iRows <= Val(CDb.ReadDbSetting("LookupsDropDownMaxRows", "100")), "0", "1")
    End Function

    ''' <summary>Mails the administrators about a failure in a procedure.</summary>
    Public Sub SendEmailToAdmins(ByVal sProcedure As String, ByVal sBlockOrLineOrError As String, Optional ByVal sNotes As String = "")
        Dim dt As DataTable = GetDataTableBySql("SELECT UserEmail FROM tblUsers WHERE UserRole = 'Администратор'")
        Dim sBody As String = "Procedure: " & sProcedure & vbCrLf & "Block: " & sBlockOrLineOrError & vbCrLf & "Notes: " & sNotes & vbCrLf & "Time: " & Now()
        If Not DataTableIsOpen(dt) Then Exit Sub
        For Each dr As DataRow In dt.Rows
            If CStr(dr("UserEmail") & "") > "" Then
                SendEmailByConfig(dr("UserEmail"), "Error: " & sProcedure, sBody)
            End If
        Next
    End Sub

    ''' <summary>Sends a mail from the application's address through the SMTP server of Web.config.</summary>
    Public Function SendEmailByConfig(ByVal sTo As String, ByVal sSubject As String, ByVal sBody As String) As String
        Return MEmails.SendEmail(sTo, g_oConfig.EmailAddress, "", sSubject, sBody, "",
                                 g_oConfig.SmtpServer, g_oConfig.SmtpLogin, g_oConfig.SmtpPassword, g_oConfig.SmtpPort,
                                 IIf(g_oConfig.SmtpUseSsl, "1", "0"), g_oConfig.ProxyServer)
    End Function

End Module
