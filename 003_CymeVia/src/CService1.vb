Imports IxbeVex.MApp
Imports IxbeVex.CDb
Imports IxbeVex.MSecurity
Imports IxbeVex.MMisc
Imports IxbeVex.CMenu
Imports IxbeVex.MToolbar
Imports IxbeVex.MImport
Imports IxbeVex.MWord
Imports IxbeVex.MExcel
Imports IxbeVex.MReport
Imports IxbeVex.MDatasets
Imports IxbeVex.MTriggers
Imports IxbeVex.MEmails
Imports IxbeVex.MSms
Imports IxbeVex.MProtect
Imports IxbeVex.MDefaultValues
Imports IxbeVex.MNamesakeFields
Imports IxbeVex.MTemplates
Imports IxbeVex.MRtf
Imports IxbeVex.MPermissions
Imports IxbeVex.CVBScript

''' <summary>
''' Exposes the library's database, schema, menu, toolbar, import, export, report, messaging and
''' settings operations as one set of Public Shared entry points. Every method is a single call to a
''' module such as CDb, MApp, MDatasets, MReport or CMenu, and returns that module's result, if any,
''' unchanged. The class has no fields, so any connection, session or cached state lives in the
''' modules it calls. Several wrappers supply fixed arguments the caller cannot set, such as True,
''' 0, Nothing or an empty string, and one converts its input before the call. The banner comments
''' separate entry points for a caller named Compass from those for an ASP.NET web service.
''' </summary>
Public Class CService1
    '---------------------------для вызова в Compass
    Public shared Function OpenDb() As String
        ' Returns the string from CDb.OpenDb without inspecting it, so any status or message text
        ' it carries reaches the caller as is.
        Return CDb.OpenDb()
    End Function
    Public shared Sub CloseDb() 
        ' Closing is done entirely in CDb; this class holds no connection object, so there is
        ' nothing else here to release.
        CDb.CloseDb()
    End Sub
    Public shared Sub ClearStructureVariables() 
        ' Whatever structure data CDb keeps is cleared inside CDb, since this class stores none of
        ' it.
        CDb.ClearStructureVariables()
    End Sub
    Public shared Function SetCurrentDb(bMsSql As Boolean, sAccessDb As String, bWriteInConfigFile As Boolean, sMsSqlServer As String, sMsSqlLogin As String, sMsSqlPassword As String, sMsSqlDb As String, bExpressEdition As Boolean, sMsSqlConnectionString As String) As String
        ' All nine arguments are passed through in the same order. The Access file name and the
        ' SQL Server settings are both sent whichever way bMsSql is set, so CDb decides which
        ' group applies.
        Return CDb.SetCurrentDb(bMsSql, sAccessDb, bWriteInConfigFile, sMsSqlServer, sMsSqlLogin, sMsSqlPassword, sMsSqlDb, bExpressEdition, sMsSqlConnectionString)
    End Function
    Public shared Function TestMsSqlConnection(sMsSqlServer As String, sMsSqlDb As String, sMsSqlLogin As String, sMsSqlPassword As String, bExpressEdition As String, sMsSqlConnectionString As String) As String
        ' The argument order here differs from SetCurrentDb: the database name comes second, ahead
        ' of login and password. Callers reusing values from one call for the other must reorder
        ' them.
        Return CDb.TestMsSqlConnection(sMsSqlServer, sMsSqlDb, sMsSqlLogin, sMsSqlPassword, bExpressEdition, sMsSqlConnectionString)
    End Function

    '---------------------------для веб сервиса ASP.NET
    Public Shared Sub  ApplicationStart(sAppFolder As String)
         ' Hands the application folder to MApp unchanged; no check or normalisation of the path
         ' happens in this class.
         MApp.ApplicationStart(sAppFolder)
    End Sub
    Public Shared Sub SessionStart()
         ' Takes no arguments, so anything MApp sets up per session comes from MApp's own state.
         MApp.SessionStart()
    End Sub
    Public Shared Function GetNews(ByRef Session As Object) As Data.DataSet
        ' Session is ByRef Object, so this wrapper passes on a reference to the caller's variable.
        ' If MApp's parameter is also ByRef and it assigns a new object, the caller's variable
        ' changes as well.
        Return MApp.GetNews(Session)
    End Function
    Public Shared Function GetFormOpenDb() As Data.DataSet
        ' Called without parentheses, which VB accepts for a parameterless function; the DataSet
        ' is still returned.
        Return MApp.GetFormOpenDb
    End Function
    Public Shared Function Authenticate(sLogin As String, sPassword As String) As Data.DataSet
        ' Credentials go straight to MSecurity. The result is a DataSet rather than a Boolean, so
        ' callers read the outcome from its contents.
        Return MSecurity.Authenticate(sLogin, sPassword)
    End Function
    Public Shared Function RemindPassword(sEmail As String) As String
        ' The e-mail address is forwarded as given; any lookup or sending happens in MApp.
        Return MApp.RemindPassword(sEmail)
    End Function
    Public Shared Function GetFormRegistration(sUserIdOrRole As String, sDbTable As String) As Data.DataSet
        ' Both the user or role and the table name are handed to MApp, which builds the form
        ' DataSet.
        Return MApp.GetFormRegistration(sUserIdOrRole, sDbTable)
    End Function

    Public Shared Function GetFormAbout() As Data.DataSet
        ' The About form comes from MProtect, not MApp, unlike most other form getters here.
        Return MProtect.GetFormAbout()
    End Function
    Public Shared Function GetFormAboutConfig() As Data.DataSet
        ' Same source module as GetFormAbout.
        Return MProtect.GetFormAboutConfig()
    End Function
    Public Shared Function InputCode(sInputed As String) As String
        ' The entered text goes to MMisc unchanged, and its string result is returned as is.
        Return MMisc.InputCode(sInputed)
    End Function
    '-------------------------------view Menu
    Public Shared Function GetFormMenu(sUserIdOrRole As String) As Data.DataSet
        ' The second argument is always True here, so web callers get only the variant selected by
        ' that flag and cannot ask for the other.
        Return CMenu.GetFormMenu(sUserIdOrRole, True)
    End Function
    Public Shared Function GetMenuString(sUserIdOrRole As String) As String
        ' Uses the same fixed True as GetFormMenu, so the string and DataSet forms of the menu are
        ' built under the same setting.
        Return CMenu.GetMenuString(sUserIdOrRole, True)
    End Function
    Public Shared Function UpdateMenu(sUserIdOrRole As String, dtMenu As Data.DataTable) As String
        ' The edited menu table is passed through as is; CMenu decides how rows map to stored menu
        ' entries.
        Return CMenu.UpdateMenu(sUserIdOrRole, dtMenu)
    End Function
    Public Shared Function GetDefaultMenuDataSet(sUserIdOrRole As String) As Data.DataSet
        ' Only the user or role is passed; the default menu is built entirely by CMenu.
        Return CMenu.GetDefaultMenuDataSet(sUserIdOrRole)
    End Function
    Public Shared Function CopyMenuToUsers(sUserFrom As String, sTargetUsers As String) As String
        ' sTargetUsers is one string, so any list separators inside it are parsed by CMenu, not
        ' here.
        Return CMenu.CopyMenuToUsers(sUserFrom, sTargetUsers)
    End Function
    Public Shared Function GetTopMenu(bDefault As Boolean) As Data.DataSet
        ' Unlike the per-user menu calls, no user or role is given, only the bDefault flag.
        Return CMenu.GetTopMenu(bDefault)
    End Function
    Public Shared Function UpdateTopMenu(dtMenu As Data.DataTable) As String
        ' Takes only the table; as with GetTopMenu, no user or role is passed.
        Return CMenu.UpdateTopMenu(dtMenu)
    End Function
    '-------------------------------view Toolbar
    Public Shared Function GetFormToolbar(sUserIdOrRole As String, sDbTable As String) As Data.DataSet
        ' Toolbars are keyed by both user or role and table, unlike menus, which take only the
        ' user or role.
        Return MToolbar.GetFormToolbar(sUserIdOrRole, sDbTable)
    End Function
    Public Shared Function UpdateToolbar(sUserIdOrRole As String, sDbTable As String, dtToolbar As Data.DataTable) As String
        ' Adds an empty string as a fourth argument that web callers cannot supply.
        Return MToolbar.UpdateToolbar(sUserIdOrRole, sDbTable, dtToolbar, "")
    End Function
    Public Shared Function GetDefaultToolbar(sUserIdOrRole As String, sDbTable As String) As Data.DataSet
        ' Same key pair as GetFormToolbar: user or role plus table.
        Return MToolbar.GetDefaultToolbar(sUserIdOrRole, sDbTable)
    End Function
    Public Shared Function CopyToolbarToUsers(sUserFrom As String, sDbTable As String, sTargetUsers As String) As String
        ' As with CopyMenuToUsers, the target list is one string parsed by MToolbar, and the table
        ' name limits the copy.
        Return MToolbar.CopyToolbarToUsers(sUserFrom, sDbTable, sTargetUsers)
    End Function
    '-------------------------------Import
    Public Shared Function GetFormImport() As Data.DataSet
        ' Takes no arguments; the import form is built entirely by MImport.
        Return MImport.GetFormImport()
    End Function
    Public Shared Function ReadImportFile(sUserIdOrRole As String, sFile As String, bFieldsHeaders As Boolean, sDelimiter As String, sTargetTable As String) As Data.DataSet
        ' The header flag and delimiter are passed as given, so an empty delimiter reaches MImport
        ' unchanged.
        Return MImport.ReadImportFile(sUserIdOrRole, sFile, bFieldsHeaders, sDelimiter, sTargetTable)
    End Function
    Public Shared Function DoImport(sFile As String, dtMapping As Data.DataTable, sDbTable As String, sKeyField As String, bUpdate As Boolean) As String
        ' DoImport gets the file path again rather than data from ReadImportFile. Nothing read by
        ' the earlier call is carried between the two through this class.
        Return MImport.DoImport(sFile, dtMapping, sDbTable, sKeyField, bUpdate)
    End Function
    '-------------------------------Export (Word, Excel, Rtf, Csv, Xml)
    '--------------------------Word
    Public Shared Function GetFormExportByTemplate(sDbTable As String, sDocTypeKey As String, sExt As String, sKeyFieldValue As String, sUserIdOrRole As String) As Data.DataSet
        ' Word form building is delegated with the argument order kept as received.
        Return MWord.GetFormExportByTemplate(sDbTable, sDocTypeKey, sExt, sKeyFieldValue, sUserIdOrRole)
    End Function
    Public Shared Function ExportToWordByTemplate(sUserIdOrRole As String, sDbTable As String, sKeyFieldValue As String, sTemplate As String, sTargetFile As String, bTableFieldHeaders As Boolean , bTableFieldFooters As Boolean , bNewPageBefore As Boolean ) As String
        ' Eight arguments in order; the last three flags control headers, footers and a page break
        ' before the output.
        Return MWord.ExportToWordByTemplate(sUserIdOrRole, sDbTable, sKeyFieldValue, sTemplate, sTargetFile, bTableFieldHeaders, bTableFieldFooters, bNewPageBefore)
    End Function
    '-----------------------------Excel
    Public Shared Function ExportToExcelByTemplate(sUserIdOrRole As String, sDbTable As String, sKeyFieldValue As String, sTemplate As String, sTargetFile As String, bTableFieldHeaders As Boolean, bTableFieldFooters As Boolean, bAutoFit As Boolean) As String
        ' Mirrors ExportToWordByTemplate, with bAutoFit in the last slot where the Word call has
        ' bNewPageBefore.
        Return MExcel.ExportToExcelByTemplate(sUserIdOrRole, sDbTable, sKeyFieldValue, sTemplate, sTargetFile, bTableFieldHeaders, bTableFieldFooters, bAutoFit)
    End Function
    '--------------------------------Table print
    '---------------Word
    Public Shared Function GetFormExportTable(sDbTable As String, sDocTypeKey As String, sExt As String, sKeyFieldValue As String, sUserIdOrRole As String) As Data.DataSet
        ' Same signature as GetFormExportByTemplate, but it calls the table-print form builder in
        ' MWord.
        Return MWord.GetFormExportTable(sDbTable, sDocTypeKey, sExt, sKeyFieldValue, sUserIdOrRole)
    End Function
    Public Shared Function ExportTableToWord(sUserIdOrRole As String, sDbTable As String, sKeyFieldValue As String, sSql As String, sFile As String, bOrientLandscape As Boolean, sDocumentCaption As String, bFieldHeaders As Boolean, bFieldFooters As Boolean, sCheckedFieldsCaptions As String, sCheckedSubTablesCaptions As String, bSubTablesFieldHeaders As Boolean, bSubTablesFieldFooters As Boolean, bSubTablesCaptions As Boolean, sFieldsRools As String) As String
        ' Fifteen arguments are passed in order, including the parameter name sFieldsRools as
        ' spelled. The row query arrives as sSql text and is not changed here.
        Return MWord.ExportTableToWord(sUserIdOrRole, sDbTable, sKeyFieldValue, sSql, sFile, bOrientLandscape, sDocumentCaption, bFieldHeaders, bFieldFooters, sCheckedFieldsCaptions, sCheckedSubTablesCaptions, bSubTablesFieldHeaders, bSubTablesFieldFooters, bSubTablesCaptions, sFieldsRools)
    End Function
    '--------------Excel
    Public Shared Function ExportTableToExcel(sUserIdOrRole As String, sDbTable As String, sKeyFieldValue As String, sSql As String, sFile As String, bOrientLandscape As Boolean, sDocumentCaption As String, bFieldHeaders As Boolean, bFieldFooters As Boolean, bUseColorize As Boolean, sCheckedFieldsCaptions As String, sCheckedSubTablesCaptions As String, bSubTablesFieldHeaders As Boolean, bSubTablesFieldFooters As Boolean, bSubTablesCaptions As Boolean, sFieldsRools As String, bAlignSameFields As Boolean) As String
        ' The order matches ExportTableToWord except that bUseColorize follows bFieldFooters and
        ' bAlignSameFields comes last. Every argument after bFieldFooters therefore sits one
        ' position later than in the Word call.
        Return MExcel.ExportTableToExcel(sUserIdOrRole, sDbTable, sKeyFieldValue, sSql, sFile, bOrientLandscape, sDocumentCaption, bFieldHeaders, bFieldFooters, bUseColorize, sCheckedFieldsCaptions, sCheckedSubTablesCaptions, bSubTablesFieldHeaders, bSubTablesFieldFooters, bSubTablesCaptions, sFieldsRools, bAlignSameFields)
    End Function
    '-----------------------------Export to Rtf
    Public Shared Function GetFormExportToRtf(sDbTable As String, sKeyFieldValue As String, sUserIdOrRole As String) As Data.DataSet
        ' The RTF form takes the table, key value and user or role; there is no document type or
        ' extension parameter here.
        Return MRtf.GetFormExportToRtf(sDbTable, sKeyFieldValue, sUserIdOrRole)
    End Function
    Public Shared Function ExportToRtf(sUserIdOrRole As String, sDbTable As String, sFilter As String, sTemplate As String, sTargetFile As String, bTableFieldHeaders As Boolean, bTableFieldFooters As Boolean, bPrint As Boolean, sSaveFileNameInField As String, bEachRecord As Boolean, sInTable As String, bAllRecords As Boolean) As String
        ' The public name ExportToRtf maps to MRtf.DoExportToRtf. An empty string is appended as a
        ' thirteenth argument that callers cannot set.
        Return MRtf.DoExportToRtf(sUserIdOrRole, sDbTable, sFilter , sTemplate , sTargetFile , bTableFieldHeaders , bTableFieldFooters , bPrint , sSaveFileNameInField , bEachRecord , sInTable, bAllRecords, "")
    End Function
    '----------------------------- Export to Csv
    Public Shared Function GetFormExportToCsv(sDbTable As String, sKeyFieldValue As String, sUserIdOrRole As String) As Data.DataSet
        ' The CSV form is built by MExcel, not by a separate CSV module.
        Return MExcel.GetFormExportToCsv(sDbTable, sKeyFieldValue, sUserIdOrRole)
    End Function
    Public Shared Function ExportToCsv(sUserIdOrRole As String, sDbTable As String, sSql As String, sFile As String, bFieldHeaders As Boolean, bFieldFooters As Boolean, sDelimiter As String, sCheckedFieldsCaptions As String) As String
        ' sCheckedFieldsCaptions arrives as one string, so it is separated into fields by MExcel.
        Return MExcel.ExportToCsv(sUserIdOrRole, sDbTable, sSql, sFile, bFieldHeaders, bFieldFooters, sDelimiter, sCheckedFieldsCaptions)
    End Function
    '--------------------------------Utils
    '---------------------------------------CreateDb
    Public Shared Function GetFormNewDb(sUserIdOrRole As String, sAppFolder As String) As Data.DataSet
        ' The application folder is passed along with the user or role, and MApp builds the
        ' new-database form from them.
        Return MApp.GetFormNewDb(sUserIdOrRole, sAppFolder)
    End Function
    Public Shared Function CreateAccessDb(sUserIdOrRole As String, sDbFile As String, sClearTables As String, bRecreateDbStructure As Boolean) As String
        ' sClearTables is one string; which tables it names and how they are separated is decided
        ' in CDb.
        Return CDb.CreateAccessDb(sUserIdOrRole, sDbFile, sClearTables, bRecreateDbStructure)
    End Function
    '--------------------------Reports
    Public Shared Function GetFormReport(sReportName As String, sUserIdOrRole As String) As Data.DataSet
        ' The report is looked up by name and user or role in MReport.
        Return MReport.GetFormReport(sReportName, sUserIdOrRole)
    End Function

    Public Shared Function GetFieldsDataTableForReport(sSql As String, sDbTable As String) As Data.DataTable
        ' A local holder for the message argument, starting as an empty string.
        Dim sMsg As String = ""
        ' Any text MReport writes into sMsg is dropped when this method returns, so callers see
        ' only the DataTable.
        Return MReport.GetFieldsDataTableForReport(sSql, sDbTable, sMsg)
    End Function
    Public Shared Function ShowReportInHtml(sReportTitle As String, sTemplate As String, sDbTable As String, sSql As String, dtFields As Data.DataTable, sGroupField As String, bGroupCount As Boolean, sSubtotalFields As String, sSortExp As String, sFilters As String, sGrandTotals As String, sChartFields As String, bChartAtFirst As Boolean, bChartAtEnd As Boolean, bChartBySubtotals As Boolean, bPrintFilters As Boolean, sStyles As String, sTemplateHtml As String, sTargetFile As String) As String
        ' Nineteen arguments pass through in order. sTemplate and sTemplateHtml are separate
        ' parameters, and sTargetFile comes last.
        Return MReport.ShowReportInHtml(sReportTitle, sTemplate, sDbTable, sSql, dtFields, sGroupField, bGroupCount, sSubtotalFields, sSortExp, sFilters, sGrandTotals, sChartFields, bChartAtFirst, bChartAtEnd, bChartBySubtotals, bPrintFilters, sStyles, sTemplateHtml, sTargetFile)
    End Function
    Public Shared Function SaveReport(sReportName As String, sFormXml As String, sUserIdOrRole As String) As String
        ' The form definition is passed as an XML string exactly as received.
        Return MReport.SaveReport(sReportName, sFormXml, sUserIdOrRole)
    End Function

    '--------------------------Emailing
    Public Shared Function GetFormEmailing(sUserIdOrRole As String, sDbTable As String, sEmailField As String) As Data.DataSet
        ' sEmailField names the column MApp uses to read addresses from sDbTable.
        Return MApp.GetFormEmailing(sUserIdOrRole, sDbTable, sEmailField)
    End Function
    '--------------------------Smsing
    Public Shared Function GetFormSmsing(sUserIdOrRole As String, sDbTable As String, sPhoneField As String) As Data.DataSet
        ' The same pattern as GetFormEmailing, with a phone column instead of an e-mail column.
        Return MApp.GetFormSmsing(sUserIdOrRole, sDbTable, sPhoneField)
    End Function

    '--------------------------DeDuplicate
    Public Shared Function GetFormDeDuplicate(sUserIdOrRole As String) As Data.DataSet
        ' Only the user or role is passed; the table is chosen later in DoDeDuplicate.
        Return MApp.GetFormDeDuplicate(sUserIdOrRole)
    End Function
    Public Shared Function DoDeDuplicate(sUserIdOrRole As String, sDbTable As String, sFieldCaption As String, sField2Caption As String, sOperation As String, bShowPairedly As Boolean, iRowIndex As Integer) As Data.DataSet
        ' Fields are named by caption, not column name, and iRowIndex is passed as an Integer.
        Return MApp.DoDeDuplicate(sUserIdOrRole, sDbTable, sFieldCaption, sField2Caption, sOperation, bShowPairedly, iRowIndex)
    End Function
    '--------------------------BulkUpdate
    Public Shared Function GetFormBulkUpdate(sUserIdOrRole As String, sDbTable As String) As Data.DataSet
        ' The bulk-update form is built for one table per call.
        Return MApp.GetFormBulkUpdate(sUserIdOrRole, sDbTable)
    End Function
    Public Shared Function DoBulkUpdate(sUserIdOrRole As String, sDbTable As String, sOperation As String, iAddRecords As Integer, dtUpdate As Data.DataTable, dtWhere As Data.DataTable, sSql As String) As String
        ' iAddRecords and the two tables go through together with sSql, so MApp chooses among them
        ' according to sOperation.
        Return MApp.DoBulkUpdate(sUserIdOrRole, sDbTable, sOperation, iAddRecords, dtUpdate, dtWhere, sSql)
    End Function
    '--------------------------ScanPath
    Public Shared Function GetFormScanPath(sUserIdOrRole As String, sDbTable As String) As Data.DataSet
        ' The scan form is built per table, like the bulk-update form.
        Return MApp.GetFormScanPath(sUserIdOrRole, sDbTable)
    End Function
    Public Shared Function DoScanPath(sUserIdOrRole As String, sFolder As String, bIncludeSubfolders As Boolean, sFileMask As String, sDbTable As String) As String
        ' The folder, subfolder flag and mask go through unchanged; file matching happens in MApp.
        Return MApp.DoScanPath(sUserIdOrRole, sFolder, bIncludeSubfolders, sFileMask, sDbTable)
    End Function
    '-------------------------- Import scanned files
    Public Shared Function ImportScanedFiles(sUserIdOrRole As String, sDbTable As String, sFiles As String, dtMapping As Data.DataTable) As String
        ' sFiles is one string of file names, paired with the same kind of mapping table DoImport
        ' takes.
        Return MApp.ImportScanedFiles(sUserIdOrRole, sDbTable, sFiles, dtMapping)
    End Function
    '----------------------------- Settings
    Public Shared Function GetFormSettings(sUserIdOrRole As String) As Data.DataSet
        ' Settings forms come from MSecurity, not MApp.
        Return MSecurity.GetFormSettings(sUserIdOrRole)
    End Function
    Public Shared Function UpdateSettings(sUserIdOrRole As String, sUserName As String, dtSettings As Data.DataTable) As String
        ' Both the user or role and a separate user name are passed, along with the edited
        ' settings table.
        Return MSecurity.UpdateSettings(sUserIdOrRole, sUserName, dtSettings)
    End Function
    '-----------------------Permissions
    Public Shared Function GetFormPermissions(sUserIdOrRole As String) As Data.DataSet
        ' Permissions come from their own module, MPermissions.
        Return MPermissions.GetFormPermissions(sUserIdOrRole)
    End Function
    Public Shared Function UpdatePermissions(sUserIdOrRole As String, sUserName As String, sFieldsPermissions As String, sRecordsPermissions As String) As String
        ' Field and record permissions travel as two separate strings, each parsed by
        ' MPermissions.
        Return MPermissions.UpdatePermissions(sUserIdOrRole, sUserName, sFieldsPermissions, sRecordsPermissions)
    End Function
    '-------------------------------Construct datasets
    Public Shared Function GetTableDataset(sDbTable As String, sFields As String, sSort As String, sFilters As String, iPageIndex As Integer, iPageSize As Integer, sProcedure As String, sKeyField As String, sKeyFieldValue As String, bChooseMode As Boolean) As Data.DataSet
        ' Adds 0 as an eleventh argument after bChooseMode. Paging values go through as given, so
        ' any range checking is left to MDatasets.
        Return MDatasets.GetTableDataset(sDbTable, sFields, sSort, sFilters, iPageIndex, iPageSize, sProcedure, sKeyField, sKeyFieldValue, bChooseMode, 0)
    End Function
    Public Shared Function GetSubTablesDataSet(sUserIdOrRole As String, sDbTable As String, sKeyFieldValue As String, sSubTableSort As String) As Data.DataSet
        ' Val reads the leading number in sUserIdOrRole and CInt rounds it half to even. "15"
        ' gives 15, "7 admins" gives 7, a role name such as "Admin" gives 0, and "2.5" gives 2. A
        ' value past the Integer range makes CInt throw OverflowException. The original string,
        ' the number, Nothing and an empty string all go to CDb.
        Return CDb.GetSubTablesDataSet(sUserIdOrRole, CInt(Val(sUserIdOrRole)), sDbTable, sKeyFieldValue, sSubTableSort, Nothing, "")
    End Function
    Public Shared Function GetFormAddTable(sUserIdOrRole As String) As Data.DataSet
        ' The add-table form is built from the user or role alone.
        Return CDb.GetFormAddTable(sUserIdOrRole)
    End Function
    Public Shared Function CreateTableOrView(sUserIdOrRole As String, sDbTable As String, sTableCaption As String, sFields As String, sViewSql As String) As String
        ' sFields and sViewSql are both passed, so CDb decides whether a table or a view is
        ' created.
        Return CDb.CreateTableOrView(sUserIdOrRole, sDbTable, sTableCaption, sFields, sViewSql)
    End Function
    Public Shared Function GetFormSetFields(sUserIdOrRole As String, sDbTable As String, sMode As String) As Data.DataSet
        ' sMode is passed as text, so its accepted values are defined by CDb.
        Return CDb.GetFormSetFields(sUserIdOrRole, sDbTable, sMode)
    End Function
    Public Shared Function UpdateSetFields(sUserIdOrRole As String, sDbTable As String, dtFields As Data.DataTable, sMode As String) As String
        ' Takes the same sMode as GetFormSetFields, so a form fetched in one mode should be saved
        ' back in that mode.
        Return CDb.UpdateSetFields(sUserIdOrRole, sDbTable, dtFields, sMode)
    End Function
    Public Shared Function GetDetailedRecord(sDbTable As String, sKeyField As String, sKeyFieldValue As String, sSubTableSort As String, bMainOrSub As Boolean) As Data.DataSet
        ' bMainOrSub is handed on unchanged; its effect is decided in MDatasets.
        Return MDatasets.GetDetailedRecord(sDbTable, sKeyField, sKeyFieldValue, sSubTableSort, bMainOrSub)
    End Function

    Public Shared Function UpdateByDataset(dsMain As Data.DataSet) As Data.DataSet
        ' Adds fixed False, Nothing, Nothing, False to the call and returns the DataSet MDatasets
        ' gives back.
        Return MDatasets.UpdateByDataset(dsMain, False, Nothing, Nothing, False)
    End Function
    Public Shared Sub DeleteRecord(sDbTable As String, sKeyField As String, sKeyFieldValue As String)
        ' Deletes one row by key field and value; nothing is returned, so any failure shows only
        ' as an exception from CDb.
        CDb.DeleteRecord(sDbTable, sKeyField, sKeyFieldValue)
    End Sub
    Public Shared Sub DeleteRecords(sDbTable As String, sFilters As String) 
        ' The filter text goes to CDb unchanged, and an empty sFilters reaches CDb as is.
        CDb.DeleteRecords(sDbTable, sFilters)
    End Sub

    Public Shared Sub Duplicate(sDbTable As String, sKeyField As String, sKeyFieldValue As String, sUserIdOrRole As String)
        ' The record to copy is named by key field and value; the user or role is also passed for
        ' MDatasets to use.
        MDatasets.Duplicate(sDbTable, sKeyField, sKeyFieldValue, sUserIdOrRole)
    End Sub
    Public Shared Function FillAllDefaultValuesInForm(ByRef dsMain As Data.DataSet, ByRef iFilled_out As Integer) As Data.DataSet
        ' Both parameters are ByRef and passed on, so the filled count and any replaced DataSet
        ' reach the caller only if MDefaultValues also takes them ByRef.
        Return MDefaultValues.FillAllDefaultValuesInForm(dsMain, iFilled_out)
    End Function

    Public Shared Function FillNamesakeFieldsInForm(ByRef dsTo As Data.DataSet, sChoosenField As String, sChoosenValue As String, ByRef iFilled_out As Integer) As Data.DataSet
        ' The chosen field and value drive the fill; dsTo and the count are ByRef, as in
        ' FillAllDefaultValuesInForm.
        Return MNamesakeFields.FillNamesakeFieldsInForm(dsTo, sChoosenField, sChoosenValue, iFilled_out)
    End Function
    Public Shared Function FillCalcFieldsFutureValues(ByRef dsTo As Data.DataSet, ByRef iFilled_out As Integer) As Data.DataSet
        ' Same ByRef pattern, without a chosen field or value.
        Return MNamesakeFields.FillCalcFieldsFutureValues(dsTo, iFilled_out)
    End Function
    '--------------------Triggers
    Public Shared Function GetTriggers(sUserIdOrRole As String, sDbTable As String) As Data.DataSet
        ' Triggers are fetched per user or role and table.
        Return MTriggers.GetTriggers(sUserIdOrRole, sDbTable)
    End Function
    Public Shared Function UpdateTriggers(sUserIdOrRole As String, sDbTable As String, dtTriggers As Data.DataTable) As String
        ' The edited trigger table is written back for the same pair of keys.
        Return MTriggers.UpdateTriggers(sUserIdOrRole, sDbTable, dtTriggers)
    End Function
    Public Shared Function ProcessTriggers(sUserIdOrRole As String, sDbTable As String, sWhen As String) As String
        ' Arguments are reordered: sWhen goes first, then Nothing, 0, sDbTable and two empty
        ' strings.
        Return MTriggers.ProcessTriggers(sWhen, Nothing, 0, sDbTable, "", "")
    End Function
    '--------------------More data commands
    Public Shared Function GetDatasetBySql(ByVal sSql As String, ByVal sUserIdOrRole As String) As Data.DataSet
        ' Thirteen arguments: the user or role is ninth and the last is True. The SQL text goes
        ' through unchanged.
        Return MDatasets.GetDataSetBySql(sSql, Nothing, Nothing, False, False, False, Nothing, "", sUserIdOrRole, False, "", False, True)
    End Function
    Public Shared Function GetDataTableBySql(sSql As String, sUserIdOrRole As String) As Data.DataTable
        ' Eleven arguments: the user or role is eighth, followed by two empty strings and 0.
        Return MDatasets.GetDataTableBySql(sSql, Nothing, Nothing, False, False, False, Nothing, sUserIdOrRole, "", "", 0)
    End Function
    
    Public Shared Function ExecSqlQuery(sSql As String) As Object
        ' Raw SQL goes to CMenu.ExecuteSQL with Nothing, 0 and an empty string. The Object result
        ' must be cast by the caller.
        Return CMenu.ExecuteSQL(sSql, Nothing, 0, "")
    End Function
    Public Shared Function ExecuteProcedure(sProcedureAndParams As String) As Object 
        ' The procedure name and its parameters travel in one string, which CMenu splits.
        return CMenu.ExecuteProcedure(sProcedureAndParams)
    End Function
    Public Shared Function GetDatabases(sUserIdOrRole As String, sFolder As String) As Data.DataTable
        ' Lists databases in sFolder, as decided by CDb.
        Return CDb.GetDatabases(sUserIdOrRole, sFolder)
    End Function
    Public Shared Function GetDbTablesDataSet(sUserIdOrRole As String) As Data.DataSet
        ' Adds an empty string as the second argument.
        Return MApp.GetDbTablesDataSet(sUserIdOrRole, "")
    End Function
    Public Shared Function GetDbTableFields(sDbTableOrView As String, Optional sDelim As String = ";", Optional bFieldCaptions As Boolean = False, Optional bAddCheckedFlag As Boolean = False, Optional sCheckedItems As String = "", Optional bReturnDataTable As Boolean = False) As Object
        ' Defaults are a ";" delimiter and all flags off. Two False values are appended, and the
        ' Object result must be cast according to bReturnDataTable.
        Return CDb.GetDbTableFields(sDbTableOrView, sDelim, bFieldCaptions, bAddCheckedFlag, sCheckedItems, bReturnDataTable, False, False)
    End Function
    Public Shared Function GetDbTableFieldsDataTable(sUserIdOrRole As String, sDbTable As String) As Data.DataTable
        ' Passes the literal "Fields", False and an empty string after the table name.
        Return CDb.GetDbTableFieldsDataTable(sDbTable, "Fields", False, "")
    End Function
    Public Shared Function ReadDbSetting(sSettingName As String, sDefault As String) As String
        ' Adds Nothing, Nothing and three False values; sDefault is what CDb can fall back on when
        ' the setting is absent.
        Return CDb.ReadDbSetting(sSettingName, sDefault, Nothing, Nothing, False, False, False)
    End Function
    Public Shared Sub WriteDbSetting(sSettingName As String, sSettingValue As String, sDefault As String)
        ' Adds 0 as the fourth argument.
        CDb.WriteDbSetting(sSettingName, sSettingValue, sDefault, 0)
    End Sub
    Public Shared Sub WriteDbSettings(sFullString As String, sUserId As String) 
        ' Only sFullString is passed to CDb, so every setting must be encoded in that one string.
        CDb.WriteDbSettings(sFullString)
    End Sub
    Public Shared Function GetFormList(sUserIdOrRole As String, sOperation As String) As Data.DataSet
        ' sOperation chooses the list form that MApp builds.
        Return MApp.GetFormList(sUserIdOrRole, sOperation)
    End Function
    Public Shared Function GetFormListChecked(sUserIdOrRole As String, sOperation As String) As Data.DataSet
        ' The checked-list variant takes the same two arguments as GetFormList.
        Return MApp.GetFormListChecked(sUserIdOrRole, sOperation)
    End Function
    Public Shared Function DeleteTable(sUserIdOrRole As String, sDbTable As String) As String
        ' Deletion by table name; the result string comes from CDb.
        Return CDb.DeleteTable(sUserIdOrRole, sDbTable)
    End Function
    Public Shared Function DeleteField(sUserIdOrRole As String, sDbTable As String, Optional sFieldCaption As String = "", Optional sField As String = "") As String
        ' Both optional names default to an empty string, so the caller supplies a caption, a
        ' column name or both, and CDb resolves which one to use.
        Return CDb.DeleteField(sUserIdOrRole, sDbTable, sFieldCaption, sField)
    End Function
    Public Shared Function DeleteReport(sUserIdOrRole As String, sReportTitle As String) As String
        ' Reports are deleted by title, not by the name used in SaveReport.
        Return MReport.DeleteReport(sUserIdOrRole, sReportTitle)
    End Function
    Public Shared Sub SetUserLastLogoutTime(sUserIdOrRole As String) 
        ' Only the user or role is passed; CDb takes the time itself.
        CDb.SetUserLastLogoutTime(sUserIdOrRole)
    End Sub
    '-----------------------------------Constants
    Public Shared Function GetGrobalConstants(sUserIdOrRole As String) As Data.DataSet
        ' The public name GetGrobalConstants is kept as spelled. It calls CDb.GetGlobalConstants
        ' with Nothing as the second argument.
        Return CDb.GetGlobalConstants(sUserIdOrRole, Nothing)
    End Function
    Public Shared Function UpdateGlobalConstants(sUserIdOrRole As String, dtConstants As Data.DataTable) As Data.DataSet
        ' Returns a DataSet rather than a status string, unlike most Update calls here.
        Return CDb.UpdateGlobalConstants(sUserIdOrRole, dtConstants)
    End Function
    '--------------------------------Get files in folder
    Public Shared Function GetFilesInFolder(sFolder As String, sAbsoluteUri As String) As Data.DataSet
        ' The folder and an absolute URI go together, so MApp can pair each file with an address.
        Return MApp.GetFilesInFolder(sFolder, sAbsoluteUri)
    End Function
    Public Shared Function NewFolder(sUserIdOrRole As String, sNewFolder As String) As String
        ' The new folder name is passed as given along with the user or role.
        Return MApp.NewFolder(sUserIdOrRole, sNewFolder)
    End Function

    '-----------------------------------MoveFiles
    Public Shared Function GetFoldersToMoveIn(sUserIdOrRole As String, sFolder As String) As Data.DataTable
        ' Returns a plain DataTable of candidate folders under sFolder.
        Return MApp.GetFoldersToMoveIn(sUserIdOrRole, sFolder)
    End Function
    '-----------------------------------Properties
    Public Shared Function GetFormTableProp(sUserIdOrRole As String, sDbTable As String) As Data.DataSet
        ' The table-properties form is built for one table.
        Return MApp.GetFormTableProp(sUserIdOrRole, sDbTable)
    End Function
    Public Shared Function UpdateTableProperties(sUserIdOrRole As String, dtTableProps As Data.DataTable) As String
        ' No table name is passed, so the table must be identified inside dtTableProps.
        Return MApp.UpdateTableProperties(sUserIdOrRole, dtTableProps)
    End Function
    Public Shared Function GetFormFieldProp(sUserIdOrRole As String, sDbTable As String, sField As String, bAddNewMode As Boolean) As Data.DataSet
        ' bAddNewMode returns the same form shape for a new field as for an existing one.
        Return MApp.GetFormFieldProp(sUserIdOrRole, sDbTable, sField, bAddNewMode)
    End Function
    Public Shared Function AddField(sUserIdOrRole As String, sDbTable As String, sField As String, sFieldCaption As String, sDescription As String, sFormat As String, iLinkButton As Integer, bWrapText As Boolean, bMerge As Boolean, bReadOnly As Boolean, sMyFieldType As String, sEditMask As String, sValidationRool As String, iUnique As Integer, sDefaultValue As String, bFillOnFocus As Boolean, bRequired As Boolean, bConfidential As Boolean, sLookups As String, sLookupsTable As String, sLookupsTableField As String, bAddIntoList As Boolean, bDropDownList As Boolean, bSortLookups As Boolean, bMultipleCheck As Boolean, sFormula As String, sOtherTable As String, sOtherTableField As String, sForeignKey As String, sOtherTableKey As String, bCreateForeignKey As Boolean, bOtherTableFieldInput As Boolean) As String
        ' Thirty-two arguments are forwarded in order. UpdateField has the identical list, so a
        ' change to one signature should be mirrored in the other.
        Return CDb.AddField(sUserIdOrRole, sDbTable, sField, sFieldCaption, sDescription, sFormat, iLinkButton, bWrapText, bMerge, bReadOnly, sMyFieldType, sEditMask, sValidationRool, iUnique, sDefaultValue, bFillOnFocus, bRequired, bConfidential, sLookups, sLookupsTable, sLookupsTableField, bAddIntoList, bDropDownList, bSortLookups, bMultipleCheck, sFormula, sOtherTable, sOtherTableField, sForeignKey, sOtherTableKey, bCreateForeignKey, bOtherTableFieldInput)
    End Function
    Public Shared Function UpdateField(sUserIdOrRole As String, sDbTable As String, sField As String, sFieldCaption As String, sDescription As String, sFormat As String, iLinkButton As Integer, bWrapText As Boolean, bMerge As Boolean, bReadOnly As Boolean, sMyFieldType As String, sEditMask As String, sValidationRool As String, iUnique As Integer, sDefaultValue As String, bFillOnFocus As Boolean, bRequired As Boolean, bConfidential As Boolean, sLookups As String, sLookupsTable As String, sLookupsTableField As String, bAddIntoList As Boolean, bDropDownList As Boolean, bSortLookups As Boolean, bMultipleCheck As Boolean, sFormula As String, sOtherTable As String, sOtherTableField As String, sForeignKey As String, sOtherTableKey As String, bCreateForeignKey As Boolean, bOtherTableFieldInput As Boolean) As String
        ' The parameter list is identical to AddField; only the CDb target differs.
        Return CDb.UpdateField(sUserIdOrRole, sDbTable, sField, sFieldCaption, sDescription, sFormat, iLinkButton, bWrapText, bMerge, bReadOnly, sMyFieldType, sEditMask, sValidationRool, iUnique, sDefaultValue, bFillOnFocus, bRequired, bConfidential, sLookups, sLookupsTable, sLookupsTableField, bAddIntoList, bDropDownList, bSortLookups, bMultipleCheck, sFormula, sOtherTable, sOtherTableField, sForeignKey, sOtherTableKey, bCreateForeignKey, bOtherTableFieldInput)
    End Function
    Public Shared Function MoveRecordUp(sUserIdOrRole As String, ByRef dtA As Data.DataTable, iRowIndex As Integer, sRenumberField As String) As Data.DataTable
        ' dtA is ByRef and passed to MDatasets, so a replaced table reaches the caller only if
        ' that parameter is ByRef too. The row index moves one place up, and sRenumberField names
        ' the column to renumber.
        Return IxbeVex.MDatasets.MoveRecordUp(dtA, iRowIndex, sRenumberField)
    End Function
    Public Shared Function MoveRecordDown(sUserIdOrRole As String, ByRef dtA As Data.DataTable, iRowIndex As Integer, sRenumberField As String) As Data.DataTable
        ' The counterpart of MoveRecordUp, with the same ByRef rules.
        Return IxbeVex.MDatasets.MoveRecordDown(dtA, iRowIndex, sRenumberField)
    End Function
    Public Shared Function RenameField(sUserIdOrRole As String, sDbTable As String, sOldFieldName As String, sNewFieldName As String, sFieldCaption As String, Optional sMyFieldType As String = "Текстовый", Optional sLookups As String = "", Optional sLookupsTable As String = "", Optional sLookupsTableField As String = "", Optional sFormula As String = "", Optional sOtherTable As String = "", Optional sOtherTableField As String = "", Optional sForeignKey As String = "", Optional sOtherTableKey As String = "", Optional bOtherTableFieldInput As Boolean = False, Optional bRequired As Boolean = False, Optional bConfidential As Boolean = False, Optional bDropDownList As Boolean = False, Optional bAddIntoList As Boolean = False, Optional sMultipleCheckDelim As String = "", Optional iUnique As Integer = 0, Optional sLinkButton As String = "", Optional bWrapText As Boolean = False) As Boolean
        ' Every parameter after the caption is optional, with the type defaulting to "Текстовый".
        ' The call to CDb starts from sDbTable, and the rest follow in declared order.
        Return CDb.RenameField(sDbTable, sOldFieldName, sNewFieldName, sFieldCaption, sMyFieldType, sLookups, sLookupsTable, sLookupsTableField, sFormula, sOtherTable, sOtherTableField, sForeignKey, sOtherTableKey, bOtherTableFieldInput, bRequired, bConfidential, bDropDownList, bAddIntoList, sMultipleCheckDelim, iUnique, sLinkButton, bWrapText)
    End Function
    '-----------------------------------Users
    Public Shared Function GetUsersDataSet(sUserIdOrRole As String) As Data.DataSet
        ' The user list DataSet is built for the given user or role.
        Return CDb.GetUsersDataSet(sUserIdOrRole)
    End Function
    Public Shared Function RegisterUser(ByRef dsA As Data.DataSet, sUserIdOrRole As String) As String
        ' dsA is ByRef, so a DataSet replaced by MApp reaches the caller only if MApp's parameter
        ' is also ByRef.
        Return MApp.RegisterUser(dsA, sUserIdOrRole)
    End Function
    '---------------------------------VBScript
    Public Shared Function ParseCodeLineAndCall(sCodeLine As String, bArrayOrObjectSuit As Boolean, dicVarsTable As Object, dtA As Data.DataTable, ByRef oCollection As Object) As Object
        ' Adds False as a fifth argument between dtA and oCollection; oCollection is ByRef, as the
        ' callee may hand a result back through it.
        Return CVBScript.ParseCodeLineAndCall(sCodeLine, bArrayOrObjectSuit, dicVarsTable, dtA, False, oCollection)
    End Function
    '---------------------------------Email
    Public Shared Function SendEmail(sTo As String, sFrom As String, sSender As String, sSubject As String, sBody As String, sAttachment As String, sSmtpServer As String, sSmtpLogin As String, sSmtpPassword As String, iSmtpPort As Integer, sSSL As String, sProxyServer As String, sFormat As String, sCharset As String, sDbTable As String, sEmailField As String, sUpdateAfterSendFullString As String, sUserIdOrRole As String) As String
        ' SMTP server, login, password, port and SSL choice come with each call rather than from
        ' stored settings. False is appended as a nineteenth argument.
        Return MEmails.SendEmail(sTo, sFrom, sSender, sSubject, sBody, sAttachment, sSmtpServer, sSmtpLogin, sSmtpPassword, iSmtpPort, sSSL, sProxyServer, sFormat, sCharset, sDbTable, sEmailField, sUpdateAfterSendFullString, sUserIdOrRole, False)
    End Function
    Public Shared Function ParseEmailInfoAndSend(sEmailInfo As String, sUserIdOrRole As String) As String
        ' The packed sEmailInfo string is parsed by MEmails. Nothing, two empty strings, Nothing,
        ' the user or role and two zeros fill the remaining slots.
        Return MEmails.ParseEmailInfoAndSend(sEmailInfo, Nothing, "", "", Nothing, sUserIdOrRole, 0, 0)
    End Function

    '----------------------Smsing
    Public Shared Function SendSms(sTo As String, sFrom As String, sMessage As String, sSmsProvider As String, sSmsWay As String, sSmsUrl As String, sSmsWebMethod As String, sSmsLogin As String, sSmsPassword As String, sDbTable As String, sPhoneField As String, sUpdateAfterSendFullString As String, sUserIdOrRole As String) As String
        ' Provider, route, URL and credentials are given per call, and Nothing is appended as the
        ' last argument.
        Return MSms.SendSms(sTo, sFrom, sMessage, sSmsProvider, sSmsWay, sSmsUrl, sSmsWebMethod, sSmsLogin, sSmsPassword, sDbTable, sPhoneField, sUpdateAfterSendFullString, sUserIdOrRole, Nothing)
    End Function
    '----------------------Email
    Public Shared Sub SendEmailToAdmins(sProcedure As String, sBlockOrLineOrError As String, sNotes As String)
        ' Passes the procedure name, the block, line or error text, and notes unchanged to MApp.
        MApp.SendEmailToAdmins(sProcedure, sBlockOrLineOrError, sNotes)
    End Sub
End Class
