Imports System.Web
Imports System.Data
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.IO
Imports System.Web.HttpContext
Imports System.Data.OleDb
Imports IxbeVex.MFiles
Imports IxbeVex.MStrings
Imports IxbeVex.MDatasets
Imports IxbeVex.MDictionary
Imports IxbeVex.MSql
Imports IxbeVex.MVerifications
Imports IxbeVex.MOleDbObjects
Imports IxbeVex.MNumbers

''' <summary>
''' Prepares and runs RTF exports of database records, in two steps that share per-user settings.
''' GetFormExportToRtf builds a DataSet for an export form: a table listing the .rtf templates found
''' in the templates folder, plus ExtendedProperties holding the template, target file and option
''' flags read from tblSettings. DoExportToRtf loads the record data, hands it to
''' IxbeVex.MRtf.ExportToRtf, and optionally stores the output file name in a field. Unless called
''' from a trigger, it writes the chosen options back under the same "&lt;user or
''' role&gt;.&lt;table&gt;.ExportToRtf.&lt;name&gt;" keys, so the next form call shows the last
''' choices.
''' </summary>
Public Module MRtf
    Public Function GetFormExportToRtf(ByVal sDbTable As String, ByVal sKeyFieldValue As String, ByVal sUserIdOrRole As String) As DataSet
        ' With On Error Resume Next, a failing step is skipped and the method still returns
        ' whatever DataSet and properties it has built so far.
        On Error Resume Next
        Const sModuleConstants As String = "MRtf.GetFormExportToRtf"

        GetFormExportToRtf = New DataSet

        Dim tblTemplates As New DataTable
        tblTemplates.Columns.Add("FileName", GetType(String))
        Dim oRow As DataRow

        ' The first template row is always an empty file name, placed ahead of the .rtf names
        ' found in the folder.
        oRow = tblTemplates.NewRow
        oRow(0) = ""
        tblTemplates.Rows.Add(oRow)

        Dim oInfo As FileInfo
        Dim oFolder As DirectoryInfo
        Dim sFileName As String
        Dim sTemplatesFolder As String = GetTemplatesFolder()

        oFolder = New DirectoryInfo(sTemplatesFolder)
        For Each oInfo In oFolder.GetFiles()
            sFileName = oInfo.Name
            If LikesAny(sFileName, False, "*.rtf") Then
                oRow = tblTemplates.NewRow
                oRow(0) = sFileName
                tblTemplates.Rows.Add(oRow)
            End If
        Next

        GetFormExportToRtf.Tables.Add(tblTemplates)

        Dim sSql As String
        ' Loads two groups of settings: this user's or role's ExportToRtf settings for the table,
        ' and every table-wide setting such as "<table>.Caption". Single quotes are doubled so
        ' that names containing them stay inside the SQL string literals.
        sSql = "SELECT * FROM tblSettings WHERE SettingName LIKE '" & Replace(sUserIdOrRole, "'", "''") & "." & Replace(sDbTable, "'", "''") & ".ExportToRtf.%'" & _
        " OR SettingName LIKE '" & Replace(sDbTable, "'", "''") & ".%'"

        Dim dicSettings As Dictionary(Of String, String) = GetDictionaryBySql(sSql)
        Dim sTitle As String = GetDicItem(dicSettings, sDbTable & ".Caption", "")
        Dim sTemplate As String = GetDicItem(dicSettings, sUserIdOrRole & "." & sDbTable & ".ExportToRtf.Template", "")

        sTemplate = CorrectPhysicalPath(sTemplate)

        ' A template that exists, or that is given as a bare file name, is kept unchanged; only a
        ' missing full path goes through the search below.
        If FileExists(sTemplate) Then
            Debug.Assert(True)
        Else
            If IsShortFileName(sTemplate) Then
                Debug.Assert(True)
            Else
                If Not FolderExists(sTemplatesFolder) Then
                    CreateFolder(sTemplatesFolder)
                    ' A folder that has just been created holds no files, so this name fails the
                    ' existence check below and turns into the message text.
                    sTemplate = sTemplatesFolder & sTitle & "_шаблон.rtf"
                Else
                    If sTemplate = "" Then
                        ' Searches by the table caption minus its last character. For the caption
                        ' "Invoice", this pattern is "*шаблон*Invoic*.rtf" and the fallback below
                        ' is "*Invoic*шаблон*.rtf".
                        Dim sPattern As String = "*шаблон*" & Left(sTitle, fNoLess(Len(sTitle) - 1, 1)) & "*.rtf"
                        oInfo = GetFileByPattern(sPattern, False, sTemplatesFolder, CStr(HttpContext.Current.Session("AppFolder")), "", "")
                        If oInfo Is Nothing Then
                            sPattern = "*" & Left(sTitle, Len(sTitle) - 1) & "*шаблон*.rtf"
                            oInfo = GetFileByPattern(sPattern, False, sTemplatesFolder, CStr(HttpContext.Current.Session("AppFolder")), "", "")
                        End If
                        If Not oInfo Is Nothing Then
                            sTemplate = oInfo.FullName
                        End If
                    End If
                End If
                If Not FileExists(sTemplate) Then
                    ' When no file is found, sTemplate holds a readable message instead of a path,
                    ' and that message reaches the "Template" property unchanged.
                    sTemplate = "Файл-шаблон " & IIf(sTemplate > "", Quotes(sTemplate, "'", False, True, "", False) & "не найден", "не указан") & "."
                End If
            End If
        End If

        Dim sTargetFolder As String = GetDocumentsFolder()

        ' The documents folder wins whenever it exists; the TargetFolder setting is used only if
        ' that folder is missing and the configured folder exists.
        If FolderExists(sTargetFolder) Then
            sTargetFolder = sTargetFolder
        Else
            If FolderExists(GetDicItem(dicSettings, sUserIdOrRole & "." & sDbTable & ".ExportToRtf.TargetFolder", "")) Then
                sTargetFolder = GetDicItem(dicSettings, sUserIdOrRole & "." & sDbTable & ".ExportToRtf.TargetFolder", "")
            End If
        End If

        ' With no FileFormula setting, the default formula "[ID] & '.rtf'" names the file after
        ' the key value.
        Dim sFileFormula As String = GetDicItem(dicSettings, sUserIdOrRole & "." & sDbTable & ".ExportToRtf.FileFormula", "[ID] & '.rtf'")
        Dim sFileOrFolder As String = BuildFileNameByFormula(sFileFormula, sTargetFolder, sDbTable, sTitle, sKeyFieldValue, ".rtf")
        ' The string settings "1" and "0" are converted implicitly to True and False; the defaults
        ' here make UseTemplate, OpenAfter and TableFieldHeaders on unless configured otherwise.
        Dim bUseTemplate As Boolean = GetDicItem(dicSettings, sUserIdOrRole & "." & sDbTable & ".ExportToRtf.UseTemplate", "1")
        Dim bOpenAfter As Boolean = GetDicItem(dicSettings, sUserIdOrRole & "." & sDbTable & ".ExportToRtf.OpenAfter", "1")
        Dim bTableFieldHeaders As Boolean = GetDicItem(dicSettings, sUserIdOrRole & "." & sDbTable & ".ExportToRtf.TableFieldHeaders", "1")
        Dim bTableFieldFooters As Boolean = GetDicItem(dicSettings, sUserIdOrRole & "." & sDbTable & ".ExportToRtf.TableFieldFooters", "0")
        Dim bEachRecord As Boolean = GetDicItem(dicSettings, sUserIdOrRole & "." & sDbTable & ".ExportToRtf.EachRecord", "0")
        Dim sSaveFileNameInField As String = GetDicItem(dicSettings, sUserIdOrRole & "." & sDbTable & ".ExportToRtf.SaveFileNameInField", "")
        ' InTable goes through CDb.ReadDbSetting rather than the dictionary loaded above.
        Dim sInTable As String = CDb.ReadDbSetting(sUserIdOrRole & "." & sDbTable & ".ExportToRtf.InTable", "", Nothing, Nothing, True, False, False)
        Dim bAllRecords As Boolean = GetDicItem(dicSettings, sUserIdOrRole & "." & sDbTable & ".ExportToRtf.AllRecords", "0")
        Dim sSubTables As String = CDb.GetSubTables(sUserIdOrRole, sDbTable)
        Dim asSubTables() As String = Split(sSubTables, "~")
        ' The list starts as "~" plus the main table's caption, so it is never empty and each
        ' sub-table caption is added after a "~". For the main caption "Orders" and one sub-table
        ' "Lines", the result is "~Orders~Lines".
        Dim sSubTableCaptions As String = "~" & CDb.GetTableCaption(sDbTable)
        Dim i As Integer
        Dim sTableName As String = ""
        Dim sTableCaption As String = ""
        For i = 0 To UBound(asSubTables)
            sTableName = ""
            sTableCaption = ""
            ' Each sub-table entry begins with the table name before the first "|". Entries whose
            ' table has no caption are left out of the list.
            sTableName = BeforeSubstr(asSubTables(i), "|", False, 1, True, True, False, 0)
            sTableCaption = CDb.GetTableCaption(sTableName)
            If sTableCaption > "" Then
                sSubTableCaptions = IIf(sSubTableCaptions > "", sSubTableCaptions & "~", "") & sTableCaption
            End If
        Next

        ' Boolean options pass through MyAbs before they are stored, while paths, formulas and
        ' names are stored as plain strings.
        GetFormExportToRtf.ExtendedProperties.Add("UseTemplate", MyAbs(bUseTemplate))
        GetFormExportToRtf.ExtendedProperties.Add("Template", sTemplate)
        GetFormExportToRtf.ExtendedProperties.Add("OpenAfter", MyAbs(bOpenAfter))
        GetFormExportToRtf.ExtendedProperties.Add("FileFormula", sFileFormula)
        GetFormExportToRtf.ExtendedProperties.Add("FileOrFolder", sFileOrFolder)
        GetFormExportToRtf.ExtendedProperties.Add("TableFieldHeaders", MyAbs(bTableFieldHeaders))
        GetFormExportToRtf.ExtendedProperties.Add("TableFieldFooters", MyAbs(bTableFieldFooters))
        GetFormExportToRtf.ExtendedProperties.Add("EachRecord", MyAbs(bEachRecord))
        GetFormExportToRtf.ExtendedProperties.Add("SaveFileNameInField", sSaveFileNameInField)
        GetFormExportToRtf.ExtendedProperties.Add("TemplatesFolder", sTemplatesFolder)
        GetFormExportToRtf.ExtendedProperties.Add("InTable", sInTable)
        GetFormExportToRtf.ExtendedProperties.Add("SubtableCaptions", sSubTableCaptions)
        GetFormExportToRtf.ExtendedProperties.Add("AllRecords", MyAbs(bAllRecords))

        tblTemplates = Nothing
        oFolder = Nothing
        oRow = Nothing
        oInfo = Nothing
        dicSettings = Nothing

        Return GetFormExportToRtf

    End Function
    Public Function DoExportToRtf(ByVal sUserIdOrRole As String, _
                                  ByVal sDbTable As String, _
                                  ByVal sKeyFieldValue As String, _
                                  ByVal sTemplate As String, _
                                  ByVal sTargetFile As String, _
                                  Optional ByVal bTableFieldHeaders As Boolean = True, _
                                  Optional ByVal bTableFieldFooters As Boolean = True, _
                                  Optional ByVal bPrint As Boolean = False, _
                                  Optional ByVal sSaveFileNameInField As String = "", _
                                  Optional ByVal bEachRecord As Boolean = False, _
                                  Optional ByVal sInTable As String = "", _
                                  Optional ByVal bAllRecords As Boolean = False, _
                                  Optional ByVal sCalledFrom As String = "") As String

        ' Errors are suppressed, so a failed export or lookup leaves DoExportToRtf as it stood and
        ' the later steps still run, including writing the settings.
        On Error Resume Next
        Const sModuleConstants As String = "MRtf.DoExportToRtf"

        Dim sFilter As String = ""
        DoExportToRtf = ""

        Dim iPageSize As Integer = CType(Current.Session("WebPageSize"), Integer)
        Dim nAllRecordsCount As Integer
        Dim nErr As Integer
        Dim oDs As DataSet
        Dim i As Integer

        Dim sRes As String
        Dim sFile As String
        ' The caller passes a table caption in sInTable. It is kept in sVbTable because sInTable
        ' is replaced by the real table name, and it is the caption that is saved back to the
        ' InTable setting.
        Dim sVbTable As String = sInTable

        If bEachRecord Then

            sInTable = CDb.GetDbTableByCaption(sVbTable, False, Nothing)

            Dim sSubTables As String = CDb.GetSubTables(sUserIdOrRole, sDbTable)
            ' Takes the text after sInTable and before the next "~" in the sub-table list, then
            ' splits it on "|". Elements 1 and 2 are passed to GetSubTableSql as the fields that
            ' link the sub-table to the parent record.
            Dim sTableFields As String = AfterAndBeforeSubstr(sSubTables, sInTable, "~", True, False, False, True, 1, "")
            Dim asArray() As String = Split(sTableFields, "|")

            Dim sSql As String = GetSubTableSql(sUserIdOrRole, sDbTable, sInTable, asArray(1), asArray(2), "ID", sKeyFieldValue, "", "", False)

            Dim sIDList As String = EnumDataTableRecords(GetDataTableBySql(sSql, Nothing, Nothing, False, False, False, Nothing, "", "", "", 0), "ID", "~", "")

            Dim asIDList() As String = Split(sIDList, "~")

            ' An empty ID list gives an upper bound of -1, so no file is produced and the result
            ' stays "".
            For i = 0 To If(sIDList > "", UBound(asIDList), -1)
                Dim sID As String = asIDList(i)

                sFilter = "ID = " & sID

                oDs = GetTableDataset(sInTable, "", "", sFilter, -1, iPageSize, "Load", "ID", sID, False, nAllRecordsCount)

                oDs = CDb.GetGlobalConstants(sUserIdOrRole, oDs)

                Dim sFolder As String = CType(HttpContext.Current.Session("DocumentsFolder"), String)
                ' The caller's sTargetFile is ignored in this branch. Each file is named from the
                ' current time with ":", spaces and "-" removed, plus "_ID_<id>.rtf", inside the
                ' session's DocumentsFolder; ID 42 ends in "_ID_42.rtf".
                sTargetFile = AbsDateTimeFormat(Now, "", False, False, True, False)
                sTargetFile = RemoveSubstrs(sTargetFile, True, ":", " ", "-")
                sTargetFile = sTargetFile & "_ID_" & sID & ".rtf"
                sTargetFile = BuildPath(sFolder, sTargetFile)

                sFile = IxbeVex.MRtf.ExportToRtf(sUserIdOrRole, sInTable, sID, sTemplate, sTargetFile, bTableFieldHeaders, bTableFieldFooters, bPrint, sSaveFileNameInField, bEachRecord, sInTable, oDs, CDb.Con())
                If sSaveFileNameInField > "" Then
                    sRes = SaveFileNameInField(sTargetFile, sSaveFileNameInField, sInTable, "ID", sID)
                End If
                ' The result lists the short names of the files produced, separated by ", ".
                DoExportToRtf = DoExportToRtf & IIf(DoExportToRtf > "", ", ", "") & GetShortFileName(sFile, True)
            Next
        Else
            If bAllRecords Then
                ' In AllRecords mode, sKeyFieldValue is used as the whole filter expression rather
                ' than as a key value.
                sFilter = sKeyFieldValue
            Else
                If sKeyFieldValue > "" Then
                    ' A numeric key gives a filter such as "ID = 7"; any other key is wrapped in
                    ' single quotes by Quotes.
                    sFilter = "ID = " & IIf(IsNumeric(sKeyFieldValue), sKeyFieldValue, Quotes(sKeyFieldValue, "'", False, True, "", False))
                End If
            End If

            oDs = GetTableDataset(sDbTable, "", "", sFilter, -1, iPageSize, "Load", "ID", sKeyFieldValue, False, nAllRecordsCount)

            oDs = CDb.GetGlobalConstants(sUserIdOrRole, oDs)

            Debug.Assert(sTargetFile > "")

            DoExportToRtf = IxbeVex.MRtf.ExportToRtf(sUserIdOrRole, sDbTable, sKeyFieldValue, sTemplate, sTargetFile, bTableFieldHeaders, bTableFieldFooters, bPrint, sSaveFileNameInField, bEachRecord, sInTable, oDs, CDb.Con())
            If sSaveFileNameInField > "" Then
                sRes = SaveFileNameInField(sTargetFile, sSaveFileNameInField, sDbTable, "ID", sKeyFieldValue)
            End If
        End If

        ' Calls marked as coming from a trigger leave the stored settings untouched; every other
        ' call saves its options for the next GetFormExportToRtf.
        If sCalledFrom Like "Trigger*" Then
            Debug.Assert(True)
        Else
            ' UseTemplate is stored from whether a template was given, not from a separate flag.
            CDb.WriteDbSetting(sUserIdOrRole & "." & sDbTable & ".ExportToRtf.UseTemplate", MyAbs(sTemplate > ""), "", nErr)
            CDb.WriteDbSetting(sUserIdOrRole & "." & sDbTable & ".ExportToRtf.Template", sTemplate, "", nErr)
            CDb.WriteDbSetting(sUserIdOrRole & "." & sDbTable & ".ExportToRtf.TableFieldHeaders", MyAbs(bTableFieldHeaders), "1", nErr)
            CDb.WriteDbSetting(sUserIdOrRole & "." & sDbTable & ".ExportToRtf.TableFieldFooters", MyAbs(bTableFieldFooters), "1", nErr)
            CDb.WriteDbSetting(sUserIdOrRole & "." & sDbTable & ".ExportToRtf.SaveFileNameInField", sSaveFileNameInField, "", nErr)
            CDb.WriteDbSetting(sUserIdOrRole & "." & sDbTable & ".ExportToRtf.EachRecord", MyAbs(bEachRecord), "0", 0)
            CDb.WriteDbSetting(sUserIdOrRole & "." & sDbTable & ".ExportToRtf.InTable", sVbTable, "", 0)
        End If

        Return DoExportToRtf

    End Function

End Module
