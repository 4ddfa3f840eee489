Imports System.Web
Imports IxbeVex

Public Module MDocuments

    '#Region " Documents functions "

    Public Function GetBackupFolder() As String

        Dim sSetting = "BackupFolder"
        ' The fallback is the session's AppFolder followed by a Backups subfolder, and it is
        ' handed to ReadDbSetting along with the setting name.
        Dim sDefaultVal As String = HttpContext.Current.Session("AppFolder") & "\Backups\"

        GetBackupFolder = CDb.ReadDbSetting(sSetting, sDefaultVal, Nothing, Nothing, False, False, False)
        ' The folder is cached in session exactly as read, without the path correction or
        ' trailing-backslash handling that the templates and documents folders get.
        HttpContext.Current.Session("BackupFolder") = GetBackupFolder

    End Function

    Public Function GetTemplatesFolder() As String

        Dim sSetting = "WebTemplatesFolder"
        Dim sDefaultVal As String = "C:\Inetpub\wwwroot\SimpleSite\Templates\"
        Dim sTemplFolder As String

        sTemplFolder = CDb.ReadDbSetting(sSetting, sDefaultVal, Nothing, Nothing, False, False, False)
        ' The value is passed through CorrectPhysicalPath before the backslash check, so the check
        ' sees the corrected path.
        sTemplFolder = CorrectPhysicalPath(sTemplFolder)

        ' A backslash is appended only to a non-empty path, so an empty setting stays empty, while
        ' "D:\T" becomes "D:\T\".
        If Not EndsWith(sTemplFolder, "\", False) And sTemplFolder > "" Then _
            sTemplFolder = sTemplFolder & "\"
        GetTemplatesFolder = sTemplFolder
        ' The session keeps the corrected, backslash-terminated path that is also returned.
        HttpContext.Current.Session("TemplatesFolder") = sTemplFolder

    End Function

    Public Function GetDocumentsFolder() As String

        Const sSetting = "WebDocumentsFolder"
        Const sDefaultVal As String = "C:\Inetpub\wwwroot\SimpleSite\Documents\"
        Dim sTemplFolder As String

        ' This follows the same read, correct and terminate steps as GetTemplatesFolder, with its
        ' own setting name and fallback.
        sTemplFolder = CDb.ReadDbSetting(sSetting, sDefaultVal, Nothing, Nothing, False, False, False)
        sTemplFolder = CorrectPhysicalPath(sTemplFolder)

        If Not EndsWith(sTemplFolder, "\", False) And sTemplFolder > "" Then _
            sTemplFolder = sTemplFolder & "\"
        GetDocumentsFolder = sTemplFolder
        HttpContext.Current.Session("DocumentsFolder") = sTemplFolder

    End Function

    ''' <summary>
    ''' Extensions map to doc_type keys as follows: .doc and .docx give Word, the Excel extensions
    ''' give Excel, and so on through Rtf, Html, Csv and Txt.
    ''' </summary>
    Public Function GetDocTypeKey(ByVal sExt As String,
            Optional ByVal sDefault As String = "") As String

        On Error Resume Next

        ' returns the doc_type.key for given file extension
        If LikesAny(sExt, False, ".doc", ".docx") Then
            Return "Word"
        ElseIf LikesAny(sExt, False, ".xls", ".xlsx", ".xlsm") Then
            Return "Excel"
        ElseIf LikesAny(sExt, False, ".rtf") Then
            Return "Rtf"
        ElseIf LikesAny(sExt, False, ".htm", ".html") Then
            Return "Html"
        ElseIf LikesAny(sExt, False, ".csv") Then
            Return "Csv"
        ElseIf LikesAny(sExt, False, ".txt") Then
            Return "Txt"
        Else
            ' Any extension matching none of the lists, such as ".pdf", returns sDefault, which is
            ' an empty string unless the caller passes one.
            Return sDefault
        End If

    End Function

    ''' <summary>
    ''' The result is "1" when rows were updated, "Affected=0" when none matched, the error text
    ''' when the query failed, and "" when the field expression is empty.
    ''' </summary>
    Public Function SaveFileNameInField(ByVal sFileName As String,
            ByVal sFieldExp As String, ByVal sDbTable As String,
            ByVal sKeyField As String, ByVal sKeyFieldValue As String) As String

        On Error Resume Next

        ' - sFieldExp can be "Value" or "Table.Value"
        Dim sSql As String
        Dim lAffected As Integer
        Dim sErr As String = ""

        SaveFileNameInField = ""
        ' Quotes and surrounding spaces are stripped so that the field name can be re-bracketed or
        ' split.
        sFieldExp = Trim(RemoveQuotes(Trim(sFieldExp), False, False))

        If sFieldExp > "" Then
            If Not Contains(sFieldExp, ".", False, 0) Then
                sSql = sFieldExp
                sSql = RemoveBrackets(sSql, "[", "]")
                ' Only the short file name is quoted, while sKeyField and sKeyFieldValue go into
                ' the WHERE clause as given.
                sSql = "UPDATE " & Brackets(sDbTable, "[", "]") &
                        " SET " & sSql & "=" & Quotes(GetShortFileName(sFileName, True), "'", False, True, "", False) &
                        " WHERE " & sKeyField & " = " & sKeyFieldValue
                ExecSqlQuery(sSql, Nothing, Nothing, lAffected, False, "", False, sErr, False, False, True, "", "", False)
                If sErr = "" Then
                    Debug.Assert(lAffected = 1 Or Day(Now) = 13)
                    If lAffected > 0 Then
                        SaveFileNameInField = "1"
                    Else
                        SaveFileNameInField = "Affected=0"
                    End If
                Else
                    SaveFileNameInField = sErr
                End If
            Else '  like *.*
                ' For "[Docs].[Path]", the table becomes Docs and the field becomes Path.
                sDbTable = RemoveBrackets(BeforeSubstr(sFieldExp, ".", True, 1, True, True, False, 0), "[", "]")
                sSql = RemoveBrackets(AfterSubstr(sFieldExp, ".", True, 1, False, False, 1, 0), "[", "]")
            End If
        End If

    End Function

    '#End Region

End Module
