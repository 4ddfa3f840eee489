Imports System.Web
Imports IxbeVex.MApp
Imports IxbeVex.MArraysAndCollections
Imports IxbeVex.MDataGridView
Imports IxbeVex.MDatasets
Imports IxbeVex.MDictionary
Imports IxbeVex.MDocuments
Imports IxbeVex.MFiles
Imports IxbeVex.MLocalization
Imports IxbeVex.MMisc
Imports IxbeVex.MNumbers
Imports IxbeVex.MStrings
Imports IxbeVex.MWords

Public Module MWord

    ''' <summary>
    ''' Fills a Word template with one record and saves the result as a new file. The template is
    ''' copied to the target path first, so the template itself is never edited. Word is then opened
    ''' through COM, every bookmark is filled by InsertDataIntoBookmarks, and the copy is saved. The
    ''' return value is the target path on success, an empty string when no target is given, or a
    ''' message starting with "ОШИБКА" on failure.
    ''' </summary>
    Public Function ExportToWordByTemplate(ByVal sUserIdOrRole As String, ByVal sDbTable As String, ByVal sKeyFieldValue As String, ByVal sTemplate As String, ByVal sTargetFile As String, ByVal bTableFieldHeaders As Boolean, ByVal bTableFieldFooters As Boolean, ByVal bNewPageBefore As Boolean) As String
        On Error GoTo PROC_ERR

        Dim iLine As Integer
        Dim sTemplateName As String = sTemplate

        ' For a bare file name, the template is searched in three places in turn: the templates
        ' folder, the session's AppFolder, then AppFolder\Templates. Each lookup yields "" when
        ' the file is absent, which triggers the next one.
        If IsShortFileName(sTemplate) Then
            sTemplate = GetExistentFileName(GetTemplatesFolder() & sTemplate)
            iLine = 1
            If sTemplate = "" Then sTemplate = GetExistentFileName(HttpContext.Current.Session("AppFolder") & "\" & sTemplateName) : iLine = 2
            If sTemplate = "" Then sTemplate = GetExistentFileName(HttpContext.Current.Session("AppFolder") & "\Templates\" & sTemplateName) : iLine = 3
        End If


        If Not FileExists(sTemplate) Then Return "ОШИБКА: Файл-шаблон """ & sTemplate & """ не найден!"
        ' A blank target is not treated as an error. The function returns "" before any file or
        ' Word work starts.
        If Trim(sTargetFile) = "" Then Return ""


        Dim sPath As String = GetPathToFile(sTargetFile, False, "")
        iLine = 4
        ' A target given without a folder is placed in the documents folder, and sTargetFile is
        ' rebuilt as a full path.
        If sPath = "" Then
            sPath = GetDocumentsFolder()
            iLine = 5
            sTargetFile = BuildPath(sPath, sTargetFile)
            iLine = 6
        End If
        If Not FolderExists(sPath) Then
            ' Only the last folder level is created. The parent must already exist, otherwise the
            ' function returns an error instead of building a deep path.
            If Not FolderExists(GetPreviousFolder(sPath, True)) Then Return "ОШИБКА: Папка, в которой нужно создать файл """ & sPath & """, не существует!"
            CreateFolder(sPath)
            iLine = 7
            If Not FolderExists(sPath) Then Return "ОШИБКА: Папка, в которой нужно создать файл """ & sPath & """, не существует!"
        End If


        ' Bookmarks are filled in this copy, so the template stays unchanged for later exports.
        CopyFile(sTemplate, sTargetFile)
        iLine = 8

        If Not FileExists(sTargetFile) Then Return "ОШИБКА: Невозможно создать целевой файл!"

        Dim owdApp As Object = Nothing
        Dim owdDoc As Object = Nothing

        ' Late-bound COM automation, so Word must be installed where this code runs. Every member
        ' call on owdApp and owdDoc is resolved at run time.
        owdApp = CreateObject("Word.Application")
        iLine = 9
        owdDoc = owdApp.Documents.Open(sTargetFile)
        iLine = 10
        ' Val turns a role name such as "Admin" into 0 and reads leading digits from "12abc" as
        ' 12. A role string therefore reaches the bookmark code as user 0.
        InsertDataIntoBookmarks(CInt(Val(sUserIdOrRole)), sDbTable, sKeyFieldValue, owdDoc, bTableFieldHeaders, bTableFieldFooters)
        iLine = 11
        owdDoc.Save()
        owdDoc.Close()
        owdApp.Quit()
        owdDoc = Nothing : owdApp = Nothing

        Return sTargetFile

' Reached through On Error GoTo from any failing step. The error number and description are
' returned as text instead of being raised to the caller.
PROC_ERR:
        Dim sErr As String = "ОШИБКА в ExportToWordByTemplate line " & CStr(iLine + 1) & ": " & CStr(Err.Number) & " " & Err.Description
        owdApp = Nothing
        If owdDoc IsNot Nothing Then owdDoc.quit()
        owdDoc = Nothing
        Return sErr
    End Function

    ''' <summary>
    ''' Runs one query for the record whose ID equals the key, then tries to fill each bookmark of
    ''' the open document from it. Names that do not match are retried in simpler forms. Each
    ''' bookmark that still fails is logged and reported to the admins by email. The returned value
    ''' is the result of the last bookmark visited, and it is False when the document has no
    ''' bookmarks.
    ''' </summary>
    Public Function InsertDataIntoBookmarks(ByVal iUserID As Integer, ByVal sDbTable As String, ByVal sKeyFieldValue As String, ByRef oWordDoc As Object, ByVal bTableFieldHeaders As Boolean, ByVal bTableFieldFooters As Boolean) As Boolean
        Dim obApplication As Object = oWordDoc.Application
        Dim bRes As Boolean
        Dim oBookmark As Object, sBookmark As String
        Dim sKeySql As String = sKeyFieldValue
        ' A non-numeric key is quoted with its apostrophes doubled, so O'Brien becomes 'O''Brien'.
        ' Numeric keys go into the SQL unquoted.
        If Not IsNumeric(sKeySql) Then sKeySql = "'" & Replace(sKeySql, "'", "''") & "'"
        ' The table name is bracketed with any "]" doubled, so a name like a]b becomes [a]]b].
        Dim sSql As String = "SELECT * FROM [" & Replace(sDbTable, "]", "]]") & "] WHERE ID = " & sKeySql
        Dim dsData As DataSet = GetDataSetBySql(sSql, Nothing, Nothing, False, True, True, Nothing, "", "", False, "", False, True)

        For Each oBookmark In oWordDoc.Bookmarks
            sBookmark = "" : bRes = False
            sBookmark = oBookmark.Name
            bRes = SearchAndInsertToWord(iUserID, sDbTable, sKeyFieldValue, dsData, obApplication, oWordDoc, oBookmark, sBookmark, bTableFieldHeaders, bTableFieldFooters)
            ' In Like, "_" is a literal and "#" is a digit, so this matches names with an
            ' underscore followed by a digit, such as Price_2. The retry uses the text before the
            ' last underscore. The fallback attempts, here and in the next two lines, pass False
            ' for table headers and footers.
            If bRes = False And sBookmark Like "*_#*" Then bRes = SearchAndInsertToWord(iUserID, sDbTable, sKeyFieldValue, dsData, obApplication, oWordDoc, oBookmark, BeforeSubstrRev(sBookmark, "_", False, False), False, False)
            ' A name ending in a digit, such as Price2, is retried after RemoveAllEndNumbers.
            If bRes = False And sBookmark Like "*#" Then bRes = SearchAndInsertToWord(iUserID, sDbTable, sKeyFieldValue, dsData, obApplication, oWordDoc, oBookmark, RemoveAllEndNumbers(sBookmark), False, False)
            ' Last retry: underscores become spaces, so Client_Name is looked up as "Client Name".
            If bRes = False And sBookmark Like "*_*" Then bRes = SearchAndInsertToWord(iUserID, sDbTable, sKeyFieldValue, dsData, obApplication, oWordDoc, oBookmark, Replace(sBookmark, "_", " "), False, False)
            If bRes = False Then Debug.Print("Закладка """ & sBookmark & """ не обработана (" & IIf(StartsWithAny(sBookmark, "tbl", "qdf"), "не найдена такая таблица", "не найдено такое поле") & ")", 1, True) : SendEmailToAdmins("MWord.InsertDataIntoBookmarks", "Закладка """ & sBookmark & """ не обработана", "")
        Next

        obApplication = Nothing : oBookmark = Nothing : dsData = Nothing

        Return bRes
    End Function

    ''' <summary>
    ''' Resolves one bookmark name against four cases, in this order: the main table as a whole, a
    ''' subtable (or one of its footer values), a main-table name followed by a suffix, and finally
    ''' a single field. For a field, the lookup moves from the record to a global constant and then
    ''' to the subtables. It returns True when something was handled. An empty subtable still counts
    ''' as handled, so no error is reported for it.
    ''' </summary>
    Private Function SearchAndInsertToWord(ByVal iUserID As Integer, ByVal sDbTable As String, ByVal sKeyFieldValue As String, ByRef dsData As DataSet, ByRef oWordApp As Object, ByRef oWordDoc As Object, ByVal oBookmark As Object, ByVal sBookmark As String, Optional ByVal bTableFieldHeaders As Boolean = False, Optional ByVal bTableFieldFooters As Boolean = False) As Boolean

        Dim sField As String, sSql As String, sAllSubTables As String
        Dim dsA As DataSet
        Dim sFootersField As String, sTotals As String
        Dim dtData As DataTable
        Dim sValue As Object
        Dim bRes As Boolean, bSpellNumber As Boolean, sWord As String, sSubTable As String


        sField = "" : sValue = Nothing : bSpellNumber = False
        ' A "_прописью" or "_spell" suffix is stripped and switches on spelling out the number.
        ' For example, Sum_spell fills the Sum field written in words as roubles and kopecks.
        If EndsWithAny(sBookmark, "_прописью", "_spell") Then sBookmark = RemoveEndSubstrs(sBookmark, False, "_прописью", "_spell") : bSpellNumber = True

        ' The subtable list is read once per call and passed to SubTableExists, so it does not
        ' need to be fetched again.
        sAllSubTables = CDb.GetSubTables(CStr(iUserID), sDbTable, False, Nothing)

        ' A bookmark named exactly like the main table receives every row of that table, not just
        ' the exported record, because the query below has no WHERE clause.
        If sBookmark = sDbTable Then
            oBookmark.Select()
            sSql = CDb.GetGridColVisible(CStr(iUserID), sDbTable, "", True, True, "")
            ' When no visible grid columns are configured, all columns are selected.
            sSql = "SELECT " & IIf(sSql > "", sSql, "*") & " FROM " & Brackets(sDbTable, "[", "]")
            dtData = GetDataTableBySql(sSql, Nothing, Nothing, False, True, True, Nothing, "", "", "", 0)
            InsertWordTable(oWordApp, oWordDoc, oBookmark, oWordApp.Selection.Range, sDbTable, sKeyFieldValue, dtData, bTableFieldHeaders, bTableFieldFooters)
            bRes = True

        ElseIf CDb.SubTableExists(iUserID, sDbTable, sBookmark, BeforeSubstr(sBookmark, "_", False, 1, True, True, False, 0), sAllSubTables) Then
            sSubTable = BeforeSubstr(sBookmark, "_", False, 1, True, True, False, 0)
            sSql = GetSubTableSql(CStr(iUserID), sDbTable, sSubTable, "", "", "", sKeyFieldValue, "", "", False)
            dtData = GetDataTableBySql(sSql, Nothing, Nothing, False, True, True, Nothing, "", "", "", 0)
            ' A name like tblItems_Sum_Footer fills a single total value. AfterAndBeforeSubstr
            ' takes the part between the underscores, here Sum.
            If sBookmark Like sSubTable & "_*_Footer" Then
                sFootersField = AfterAndBeforeSubstr(sBookmark, "_", "_", True, False, False, True, 1, "")
                sTotals = GetTotalsLine(sSubTable, sKeyFieldValue, dtData)
                ' The totals line holds "Field=Value" pairs joined by "~". A "~" is prefixed so
                ' the first pair matches as well. For example, with "Qty=3~Sum=150", the text
                ' after "~Qty=" is "3~Sum=150", and cutting at "~" gives 3.
                If sTotals > "" Then sValue = BeforeSubstr(AfterSubstr("~" & sTotals, "~" & sFootersField & "=", False, 1, False, False, 1, 0), "~", False, 1, True, True, False, 0)
                ' The subtable's own DataSet is passed because InsertIntoWordBookmark reads the
                ' column type from the first table of the set. The explicit value takes the place
                ' of the row lookup.
                bRes = InsertIntoWordBookmark(oWordApp, oBookmark, dtData.DataSet, sFootersField, bSpellNumber, sValue)
            Else
                ' A subtable with no rows for this key leaves the bookmark text as it is.
                If dtData.Rows.Count > 0 Then
                    oBookmark.Select()
                    InsertWordTable(oWordApp, oWordDoc, oBookmark, oWordApp.Selection.Range, sSubTable, sKeyFieldValue, dtData, bTableFieldHeaders, bTableFieldFooters)
                End If
                bRes = True
            End If

        ElseIf LikesAny(sBookmark, True, "*_*", "* *") And BeforeAnySubstr(sBookmark, True, "_", " ") = sDbTable Then
            sSql = ReadExtendedProperty(dsData.Tables(0), "SQL", False)
            ' The query saved with the record's data set is reused without its filter. For
            ' example, SELECT * FROM [tblOrders] WHERE ID = 5 becomes SELECT * FROM [tblOrders],
            ' so every row is exported.
            sSql = BeforeSubstrRev(sSql, " WHERE ", False, True)
            dtData = GetDataTableBySql(sSql, Nothing, Nothing, False, True, True, Nothing, "", "", "", 0)
            If dtData.Rows.Count > 0 Then
                oBookmark.Select()
                InsertWordTable(oWordApp, oWordDoc, oBookmark, oWordApp.Selection.Range, sDbTable, sKeyFieldValue, dtData, bTableFieldHeaders, bTableFieldFooters)
            End If
            bRes = True

        Else
            ' Field lookup chain. First, for a name like Sum_Footer, the part before "_Footer"
            ' (Sum) is tried.
            If sBookmark Like "*_Footer*" Then
                sField = GetExistingField(dsData, BeforeSubstr(sBookmark, "_Footer", False, 1, True, True, False, 0))
            End If
            If sField = "" Then sField = GetExistingField(dsData, sBookmark)
            ' A name that has a field caption configured for the table is accepted as the field
            ' even though the record query did not find it.
            If sField = "" AndAlso CDb.GetFieldCaption(sDbTable, sBookmark, False) > "" Then sField = sBookmark
            ' Falls back to a computed column. For example, Total is retried as TotalCalc, unless
            ' the name already ends in Calc.
            If sField = "" And Not EndsWith(sBookmark, "Calc", False) Then sField = GetExistingField(dsData, sBookmark & "Calc")

            If sField > "" Then bRes = InsertIntoWordBookmark(oWordApp, oBookmark, dsData, sField, bSpellNumber, Nothing)

            ' A bookmark that matches no field is tried as a global constant. The constant's text
            ' is typed at the bookmark and also becomes sField, so the steps below are skipped.
            If sField = "" Then sWord = CDb.GetGlobalConstant(sBookmark, "", False, "", "", Nothing, Nothing) : If sWord > "" Then oBookmark.Select() : If Err.Number = 0 Then sField = sWord : oWordApp.Selection.TypeText(sField)

            ' The last attempt searches all subtables of the record, and dsA stays Nothing unless
            ' this step runs.
            If sField = "" Then dsA = CDb.GetSubTablesDataSet(CStr(iUserID), iUserID, sDbTable, sKeyFieldValue, "", Nothing, "") : sField = GetExistingField(dsA, sBookmark)
            ' A subtable's field gets the value of the first row of the subtable that holds it.
            If Not dsA Is Nothing And sField > "" Then
                For Each dtData In dsA.Tables
                    If dtData.Columns.Contains(sField) And dtData.Rows.Count > 0 Then
                        ' InsertIntoWordBookmark reads the first table of the set it is given.
                        Dim dsSubTable As New DataSet
                        dsSubTable.Tables.Add(dtData.Copy())
                        InsertIntoWordBookmark(oWordApp, oBookmark, dsSubTable, sField, bSpellNumber, Nothing)
                        Exit For
                    End If
                Next
            End If
            ' The result is True whenever some field name or constant text was found, including
            ' the subtable case.
            bRes = sField > ""
        End If

        dtData = Nothing : dsA = Nothing

        Return bRes
    End Function

    ''' <summary>
    ''' Types one value at the bookmark. The value is either the one passed in, or the field from
    ''' the first row of the set's first table. The column type decides the formatting. Byte[]
    ''' columns insert nothing and return False.
    ''' </summary>
    Private Function InsertIntoWordBookmark(ByRef oWordApp As Object, ByRef oBookmark As Object, ByRef dsA As DataSet, ByVal sField As String, ByVal bSpellNumber As Boolean, Optional ByVal oValue As Object = Nothing) As Boolean
        Dim tb As DataTable, sField_DataType As String, sFormat As String = ""
        Dim bRes As Boolean

        ' Any missing input returns False before the bookmark is touched.
        If dsA Is Nothing Or oWordApp Is Nothing Or oBookmark Is Nothing Or sField = "" Then Return False

        tb = dsA.Tables(0)
        sField_DataType = tb.Columns(sField).DataType.Name

        oBookmark.Select()

        If sField_DataType = "Byte[]" Then

        Else

            If oValue Is Nothing Then
                If sField_DataType = "Boolean" Then
                    ' A null Boolean counts as 0, so it prints "Нет". Otherwise, True prints "Да"
                    ' and False prints "Нет".
                    oValue = IIf(IsDBNull(tb.Rows(0)(sField)), 0, tb.Rows(0)(sField))
                    oValue = IIf(CBool(oValue), "Да", "Нет")
                ElseIf oBookmark.Name Like "*_Footer*" Then
                    Debug.Assert(False, "НЕ ДОЛЖНО БЫТЬ")
                Else
                    ' The column's Format extended property is translated before MyFormat applies
                    ' it. The format only applies when the value comes from the row, not when it
                    ' was passed in.
                    sFormat = TranslateFormatInEng(ReadExtendedProperty(tb.Columns(sField), "Format", False))
                    oValue = tb.Rows(0)(sField)
                End If
            End If
            ' DBNull becomes "", so an empty field clears the selection text instead of failing in
            ' CStr.
            If IsDBNull(oValue) Then oValue = ""

            If bSpellNumber Then
                ' Spelling takes priority over the column format. The currency words are given in
                ' their singular and plural forms for roubles and kopecks.
                oValue = SpellNumber(CStr(oValue), True, True, "рубль,рубля,рублей", "копейка,копейки,копеек", False)
            ElseIf sFormat > "" Then
                oValue = MyFormat(oValue, sFormat, "")
            End If

            oWordApp.Selection.TypeText(CStr(oValue))

            bRes = True

        End If

        tb = Nothing

        Return bRes
    End Function

    ''' <summary>
    ''' Gathers everything needed to offer a template export for one record. The result is a
    ''' one-column table of template file names, led by an empty row, plus settings stored as
    ''' extended properties of the DataSet. Settings come from tblSettings under keys such as
    ''' "&lt;user or role&gt;.&lt;table&gt;.ExportToWord.Template", and "&lt;table&gt;.Caption"
    ''' supplies the table caption. With On Error Resume Next, failing steps are skipped and the set
    ''' is still returned.
    ''' </summary>
    Public Function GetFormExportByTemplate(ByVal sDbTable As String, ByVal sDocTypeKey As String, ByVal sExt As String, ByVal sKeyFieldValue As String, ByVal sUserIdOrRole As String) As DataSet
        On Error Resume Next

        Dim dsOut As New DataSet, dtOut As New DataTable
        Dim sFileName As String, bFileFound As Boolean, fiFile As IO.FileInfo
        Dim diFolder As IO.DirectoryInfo, htSettings As Dictionary(Of String, String)
        Dim drNew As DataRow, sTemplate As String
        Dim sFileFormula As String, sFileOrFolder As String
        Dim bOpenAfter As Boolean, bSubtablesFieldsHeaders As Boolean, bSubtablesFieldsFooters As Boolean
        Dim bEachRecord As Boolean, bNewPageBefore As Boolean, bAutoFit As Boolean
        Dim sSaveFileNameInField As String, sSettingName As String
        Dim sTemplatesFolder As String = GetTemplatesFolder(), sCaption As String

        dtOut.Columns.Add("FileName", GetType(String))
        ' The leading empty row gives a blank choice ahead of the found templates.
        drNew = dtOut.NewRow() : drNew(0) = ""
        dtOut.Rows.Add(drNew)

        diFolder = New IO.DirectoryInfo(sTemplatesFolder)
        If Not diFolder.Exists Then diFolder.Create()
        For Each fiFile In diFolder.GetFiles
            bFileFound = False
            ' Only the "Word" and "Excel" keys list files. Any other key leaves just the empty
            ' row.
            Select Case sDocTypeKey
                Case "Word" : If LikesAny(fiFile.Name, False, "*.doc", "*.docx") Then bFileFound = True
                Case "Excel" : If LikesAny(fiFile.Name, False, "*.xls", "*.xlsx") Then bFileFound = True
            End Select
            If bFileFound Then drNew = dtOut.NewRow() : drNew(0) = fiFile.Name : dtOut.Rows.Add(drNew)
        Next
        dsOut.Tables.Add(dtOut)

        ' Fetches the user's export settings for this document type, plus all table-level
        ' settings, with one LIKE query. Quotes are doubled in each part.
        sSettingName = "SELECT * FROM tblSettings WHERE SettingName LIKE '" & Replace(sUserIdOrRole, "'", "''") & "." & Replace(sDbTable, "'", "''") & ".ExportTo" & Replace(sDocTypeKey, "'", "''") & ".%'"
        sSettingName = sSettingName & " OR SettingName LIKE '" & Replace(sDbTable, "'", "''") & ".%'"
        htSettings = GetDictionaryBySql(sSettingName)
        sCaption = GetDicItem(htSettings, sDbTable & ".Caption", "")

        sTemplate = GetDicItem(htSettings, sUserIdOrRole & "." & sDbTable & ".ExportTo" & sDocTypeKey & ".Template", "")
        sTemplate = CorrectPhysicalPath(sTemplate)
        ' When the configured template is missing, a default name or a search by pattern is tried
        ' instead.
        If Not FileExists(sTemplate) Then

            If Not FolderExists(sTemplatesFolder) Then
                CreateFolder(sTemplatesFolder) : sTemplate = sTemplatesFolder & sCaption & "_шаблон" & sExt

            ElseIf sTemplate = "" Then
                ' The caption minus its last character is matched in two orders: "template" text
                ' first, then the caption first. For example, Orders becomes Order, giving
                ' *шаблон*Order*.docx and then *Order*шаблон*.docx.
                sFileName = "*шаблон*" & Left(sCaption, Len(sCaption) - 1) & "*" & sExt : fiFile = GetFileByPattern(sFileName, False, sTemplatesFolder, CStr(HttpContext.Current.Session("AppFolder")), "", "")
                If fiFile Is Nothing Then sFileName = "*" & Left(sCaption, Len(sCaption) - 1) & "*шаблон*" & sExt : fiFile = GetFileByPattern(sFileName, False, sTemplatesFolder, CStr(HttpContext.Current.Session("AppFolder")), "", "")
                If fiFile IsNot Nothing Then sTemplate = fiFile.FullName

            End If

            ' When still not found, sTemplate holds a readable message instead of a path, and that
            ' message is what the Template property carries.
            If Not FileExists(sTemplate) Then sTemplate = "Файл-шаблон " & IIf(sTemplate > "", Quotes(sTemplate, "'", False, True, "", False) & "не найден", "не указан") & "."

        End If

        sSettingName = GetDocumentsFolder()
        If Not FolderExists(sSettingName) Then sSettingName = CreateFolder(sSettingName)

        ' The default file-name formula is "[ID] & '<ext>'", so record 5 exported with .docx would
        ' be named 5.docx unless a FileFormula setting overrides it.
        sFileFormula = Brackets("ID", "[", "]") & " & '" & sExt & "'"
        sFileFormula = GetDicItem(htSettings, sUserIdOrRole & "." & sDbTable & "." & "ExportTo" & sDocTypeKey & ".FileFormula", sFileFormula)
        sFileOrFolder = BuildFileNameByFormula(sFileFormula, sSettingName, sDbTable, sCaption, sKeyFieldValue, sExt)

        bOpenAfter = CBool(GetDicItem(htSettings, sUserIdOrRole & "." & sDbTable & "." & "ExportTo" & sDocTypeKey & ".OpenAfter", "1"))
        ' Subtable field headers default to on, except for Excel, where they default to off.
        bSubtablesFieldsHeaders = CBool(GetDicItem(htSettings, sUserIdOrRole & "." & sDbTable & "." & "ExportTo" & sDocTypeKey & ".SubtablesFieldsHeaders", IIf(sDocTypeKey = "Excel", "0", "1")))
        bSubtablesFieldsFooters = CBool(GetDicItem(htSettings, sUserIdOrRole & "." & sDbTable & "." & "ExportTo" & sDocTypeKey & ".SubtablesFieldsFooters", "0"))
        bEachRecord = CBool(GetDicItem(htSettings, sUserIdOrRole & "." & sDbTable & "." & "ExportTo" & sDocTypeKey & ".EachRecord", "0"))
        bNewPageBefore = CBool(GetDicItem(htSettings, sUserIdOrRole & "." & sDbTable & "." & "ExportTo" & sDocTypeKey & ".NewPageBefore", "0"))
        bAutoFit = CBool(GetDicItem(htSettings, sUserIdOrRole & "." & sDbTable & "." & "ExportTo" & sDocTypeKey & ".AutoFit", "0"))
        sSaveFileNameInField = GetDicItem(htSettings, sUserIdOrRole & "." & sDbTable & "." & "ExportTo" & sDocTypeKey & ".SaveFileNameInField", "")

        dsOut.ExtendedProperties.Add("Template", sTemplate)
        dsOut.ExtendedProperties.Add("FileFormula", sFileFormula)
        dsOut.ExtendedProperties.Add("FileOrFolder", sFileOrFolder)
        ' CInt(True) is -1 in Visual Basic, so Math.Abs stores the flags as 1 or 0.
        dsOut.ExtendedProperties.Add("OpenAfter", Math.Abs(CInt(bOpenAfter)))
        dsOut.ExtendedProperties.Add("SubTablesFieldsHeaders", Math.Abs(CInt(bSubtablesFieldsHeaders)))
        dsOut.ExtendedProperties.Add("SubTablesFieldsFooters", Math.Abs(CInt(bSubtablesFieldsFooters)))
        dsOut.ExtendedProperties.Add("EachRecord", Math.Abs(CInt(bEachRecord)))
        dsOut.ExtendedProperties.Add("NewPageBefore", Math.Abs(CInt(bNewPageBefore)))
        dsOut.ExtendedProperties.Add("AutoFit", Math.Abs(CInt(bAutoFit)))
        dsOut.ExtendedProperties.Add("SaveFileNameInField", sSaveFileNameInField)
        dsOut.ExtendedProperties.Add("TemplatesFolder", sTemplatesFolder)

        dtOut = Nothing : diFolder = Nothing : drNew = Nothing : fiFile = Nothing : htSettings = Nothing
        Return dsOut
    End Function

    ''' <summary>
    ''' Collects the options for exporting a whole table. These include the target file, the
    ''' document caption, the field list with checked fields, the subtable captions and the header,
    ''' footer and colour flags. All of them are returned as extended properties of a DataSet whose
    ''' only table is the field list. Errors are skipped under On Error Resume Next.
    ''' </summary>
    Public Function GetFormExportTable(ByVal sDbTable As String, ByVal sDocTypeKey As String, ByVal sExt As String, ByVal sKeyFieldValue As String, ByVal sUserIdOrRole As String) As DataSet
        On Error Resume Next

        Dim dsOut As New DataSet, dtFields As DataTable, dtOut As DataTable
        Dim iTbl As Integer, sCaption As String, sFields As String, sSubTables As String, vSubTables() As String
        Dim sLastFolder As String, sFileFormula As String, sFileOrFolder As String, sDocumentCaption As String = ""
        Dim sDocumentCaptionFormula As String
        Dim sSettingName As String, htSettings As Dictionary(Of String, String)
        Dim bOrientLandscape As Boolean, bFieldHeaders As Boolean, bFieldFooters As Boolean
        Dim bSubFieldHeaders As Boolean, bSubFieldFooters As Boolean, bSubCaptions As Boolean, bUseColorize As Boolean

        If sDbTable > "" Then Debug.Assert(True)

        sSettingName = "SELECT * FROM tblSettings WHERE SettingName LIKE '" & Replace(sUserIdOrRole, "'", "''") & "." & Replace(sDbTable, "'", "''") & ".%' OR SettingName LIKE '" & Replace(sDbTable, "'", "''") & ".%'"
        htSettings = GetDictionaryBySql(sSettingName)
        sCaption = GetDicItem(htSettings, sDbTable & ".Caption", "")
        ' The last used export folder is remembered per table and document type. When none is
        ' stored, the documents folder is used, and the result is passed through
        ' CorrectPhysicalPath.
        sLastFolder = GetDicItem(htSettings, sDbTable & ".ExportTableTo" & sDocTypeKey & ".LastFolder", "")
        If sLastFolder = "" Then sLastFolder = GetDocumentsFolder()
        sLastFolder = CorrectPhysicalPath(sLastFolder)
        sFileFormula = GetDicItem(htSettings, sDbTable & ".ExportTableTo" & sDocTypeKey & ".FileFormula", "")
        If sFileFormula > "" Then
            sFileOrFolder = BuildFileNameByFormula(sFileFormula, sLastFolder, sDbTable, sCaption, sKeyFieldValue, sExt)
        Else
            ' Without a formula, the file is named after the table caption, for example
            ' <folder>\Orders.xlsx.
            sFileOrFolder = BuildPath(sLastFolder, sCaption & sExt)
        End If
        bFieldHeaders = CBool(GetDicItem(htSettings, sUserIdOrRole & "." & sDbTable & ".ExportTableTo" & sDocTypeKey & ".FieldHeaders", "1"))
        bFieldFooters = CBool(GetDicItem(htSettings, sUserIdOrRole & "." & sDbTable & ".ExportTableTo" & sDocTypeKey & ".FieldFooters", "1"))
        bUseColorize = CBool(GetDicItem(htSettings, sUserIdOrRole & "." & sDbTable & ".ExportTableTo" & sDocTypeKey & ".UseColorize", "1"))
        bOrientLandscape = CBool(GetDicItem(htSettings, sUserIdOrRole & "." & sDbTable & ".ExportTableTo" & sDocTypeKey & ".OrientLandscape", "0"))
        sDocumentCaptionFormula = GetDicItem(htSettings, sDbTable & ".ExportTableTo" & sDocTypeKey & ".DocumentCaptionFormula", "")
        ' Bracketed placeholders in the caption formula are filled from the record first. The
        ' result is then run as SQL, and its trimmed scalar becomes the caption.
        sDocumentCaptionFormula = ReplaceSomethingInBracketsWithValues(sDocumentCaptionFormula, sDbTable, sKeyFieldValue)
        sDocumentCaptionFormula = Trim(CStr(ExecSqlQuery(sDocumentCaptionFormula, Nothing, Nothing, 0, False, "", False, "", False, False, False, "", "", False)))
        If sDocumentCaptionFormula > "" Then
            sDocumentCaption = sDocumentCaptionFormula
        Else
            ' Without a caption formula, Excel gets no document caption. Other types fall back to
            ' the saved caption or the table caption.
            If sDocTypeKey <> "Excel" Then sDocumentCaption = GetDicItem(htSettings, sUserIdOrRole & "." & sDbTable & ".ExportTableTo" & sDocTypeKey & ".DocumentCaption", sCaption)
        End If

        dtFields = CDb.GetDbTableFieldsDataTable(sDbTable, "Fields", False, "")
        dsOut.Tables.Add(dtFields)
        sFields = CDb.ReadDbSetting(sUserIdOrRole & "." & sDbTable & ".GridColVisible", "", Nothing, Nothing, False, False, False)
        dsOut.ExtendedProperties.Add("GridColVisible", sFields)

        sSettingName = CDb.ReadDbSetting(sUserIdOrRole & "." & sDbTable & ".ExportTableTo" & sDocTypeKey & ".CheckedFieldsCaptions", "", Nothing, Nothing, False, False, False)
        dsOut.ExtendedProperties.Add("CheckedFieldsCaptions", sSettingName)

        sSubTables = CDb.GetSubTables(sUserIdOrRole, sDbTable, False, Nothing)
        ' The subtable list is "~"-separated, and each entry's part before "|" is a table name.
        ' For example, tblItems|x~tblPay|y becomes the two tables' captions joined with ";".
        vSubTables = Split(sSubTables, "~")
        For iTbl = 0 To UBound(vSubTables)
            vSubTables(iTbl) = CDb.GetTableCaption(BeforeSubstr(vSubTables(iTbl), "|", False, 1, True, True, False, 0), True)
        Next iTbl
        sSubTables = Join(vSubTables, ";")

        sSettingName = CDb.ReadDbSetting(sUserIdOrRole & "." & sDbTable & ".ExportTableTo" & sDocTypeKey & ".CheckedSubsTableCaptions", "", Nothing, Nothing, False, False, False)
        dsOut.ExtendedProperties.Add("CheckedSubsTableCaptions", sSettingName)

        bSubFieldHeaders = CBool(GetDicItem(htSettings, sUserIdOrRole & "." & sDbTable & "." & "ExportTableTo" & sDocTypeKey & ".SubTablesFieldHeaders", "1"))
        bSubFieldFooters = CBool(GetDicItem(htSettings, sUserIdOrRole & "." & sDbTable & "." & "ExportTableTo" & sDocTypeKey & ".SubTablesFieldFooters", "1"))
        bSubCaptions = CBool(GetDicItem(htSettings, sUserIdOrRole & "." & sDbTable & "." & "ExportTableTo" & sDocTypeKey & ".SubTablesCaptions", "1"))

        ' Falls back to the formula when the earlier steps left no file name.
        If sFileOrFolder = "" Then sFileOrFolder = BuildFileNameByFormula(sFileFormula, sLastFolder, sDbTable, sCaption, sKeyFieldValue, sExt)
        dsOut.ExtendedProperties.Add("TableCaption", sCaption)
        dsOut.ExtendedProperties.Add("File", sFileOrFolder)
        dsOut.ExtendedProperties.Add("OrientLandscape", Math.Abs(CInt(bOrientLandscape)))
        dsOut.ExtendedProperties.Add("FieldHeaders", Math.Abs(CInt(bFieldHeaders)))
        dsOut.ExtendedProperties.Add("FieldFooters", Math.Abs(CInt(bFieldFooters)))
        dsOut.ExtendedProperties.Add("UseColorize", Math.Abs(CInt(bUseColorize)))
        dsOut.ExtendedProperties.Add("DocumentCaptionFormula", sDocumentCaptionFormula)
        dsOut.ExtendedProperties.Add("DocumentCaption", sDocumentCaption)
        dsOut.ExtendedProperties.Add("SubTables", sSubTables)
        dsOut.ExtendedProperties.Add("SubTablesFieldHeaders", Math.Abs(CInt(bSubFieldHeaders)))
        dsOut.ExtendedProperties.Add("SubTablesFieldFooters", Math.Abs(CInt(bSubFieldFooters)))
        dsOut.ExtendedProperties.Add("SubTablesCaptions", Math.Abs(CInt(bSubCaptions)))

        dtOut = Nothing : htSettings = Nothing
        Return dsOut
    End Function

    ''' <summary>
    ''' Exports the checked fields of a query result as one table into a new Word document. An
    ''' optional caption line goes above the table. The document is saved to sFile, and a bare name
    ''' is placed in the documents folder. It returns the saved path, "" for a blank file name, or a
    ''' message starting with "ОШИБКА".
    ''' </summary>
    Public Function ExportTableToWord(ByVal sUserIdOrRole As String, ByVal sDbTable As String, ByVal sKeyFieldValue As String, ByVal sSql As String, ByVal sFile As String, ByVal bOrientLandscape As Boolean, ByVal sDocumentCaption As String, ByVal bFieldHeaders As Boolean, ByVal bFieldFooters As Boolean, ByVal sCheckedFieldsCaptions As String, ByVal sCheckedSubTablesCaptions As String, ByVal bSubTablesFieldHeaders As Boolean, ByVal bSubTablesFieldFooters As Boolean, ByVal bSubTablesCaptions As Boolean, ByVal sFieldsRools As String) As String
        On Error GoTo PROC_ERR
        Dim sErr As String
        Dim owdApp As Object = Nothing
        Dim owdDoc As Object = Nothing

        If Trim(sFile) = "" Then Return ""
        If IsShortFileName(sFile) Then sFile = BuildPath(GetDocumentsFolder(), sFile)
        Dim dtData As DataTable = MExcel.GetCheckedFieldsTable(sDbTable, sSql, sCheckedFieldsCaptions)

        owdApp = CreateObject("Word.Application")
        owdDoc = owdApp.Documents.Add()
        ' In Word's page setup, 1 is landscape orientation.
        If bOrientLandscape Then owdDoc.PageSetup.Orientation = 1
        If sDocumentCaption > "" Then owdApp.Selection.TypeText(sDocumentCaption)
        ' No bookmark is passed. The table is placed at the current selection range of the new
        ' document.
        InsertWordTable(owdApp, owdDoc, Nothing, owdApp.Selection.Range, sDbTable, sKeyFieldValue, dtData, bFieldHeaders, bFieldFooters)
        owdDoc.SaveAs(sFile)
        owdDoc.Close()
        owdApp.Quit()
        owdDoc = Nothing : owdApp = Nothing

        Return sFile

PROC_ERR:
        sErr = "ОШИБКА в ExportTableToWord: " & CStr(Err.Number) & " " & Err.Description
        If owdDoc IsNot Nothing Then owdDoc.quit()
        owdDoc = Nothing
        Return sErr
    End Function


    ''' <summary>
    ''' Builds a bordered Word table at oRange from a DataTable. The optional first row holds bold
    ''' column captions, the data rows come next, and the optional last row holds bold totals from
    ''' GetTotalsLine. Cells are addressed by a running index through Range.cells, filled left to
    ''' right and top to bottom.
    ''' </summary>
    Private Sub InsertWordTable(ByRef oWordApp As Object, ByRef oWordDoc As Object, ByRef oBookmark As Object, ByVal oRange As Object, ByVal sDbTable As String, ByVal sKeyFieldValue As String,
      Optional ByRef dtData As DataTable = Nothing,
      Optional ByVal bFieldsHeaders As Boolean = False,
      Optional ByVal bFieldsFooters As Boolean = False)

        If dtData Is Nothing Then Exit Sub

        Dim iCol As Integer, iRow As Integer, sField As String, sValue As Object, iCurTblRow As Integer
        Dim oWordTable As Object, oCell As Object, sFormat As String, sTotals As String, vTotals() As String

        Dim iNumRows As Integer = dtData.Rows.Count

        ' An empty table adds nothing to the document, so its bookmark keeps its text.
        If iNumRows = 0 Then Exit Sub
        If bFieldsHeaders Then iNumRows += 1
        If bFieldsFooters Then iNumRows += 1

        ' The row count includes the header and footer rows. For example, 3 data rows with 2
        ' columns and both options on give a 5-by-2 table of 10 cells.
        oWordTable = oWordDoc.Tables.Add(oRange, NumRows:=iNumRows, NumColumns:=dtData.Columns.Count)
        oWordTable.AllowAutoFit = True
        ' In Word's AutoFitBehavior, 1 fits the columns to their contents. Style 1 on the borders
        ' below is a single line.
        oWordTable.AutoFitBehavior(1)
        oWordTable.Borders.Enable = True
        oWordTable.Borders.InsideLineStyle = 1
        oWordTable.Borders.OutsideLineStyle = 1
        oWordTable.Borders.InsideColor = RGB(32, 32, 32)
        oWordTable.Borders.OutsideColor = oWordTable.Borders.InsideColor
        ' Despite its name, this counts cells, not rows. In the 5-by-2 example, cells 1–2 take the
        ' captions, 3–8 the data and 9–10 the totals.
        iCurTblRow = 1
        If bFieldsHeaders Then

            For iCol = 0 To dtData.Columns.Count - 1

                sField = dtData.Columns(iCol).ColumnName

                sValue = dtData.Columns(iCol).Caption
                oCell = oWordTable.Range.cells(iCurTblRow)
                If CStr(sValue) > "" Then oCell.Range.InsertAfter(sValue)
                oCell.Range.Bold = True
                iCurTblRow = iCurTblRow + 1

            Next
        End If

        'заполняем таблицу
        If dtData.Rows.Count > 0 Then
            For iRow = 0 To dtData.Rows.Count - 1
                For iCol = 0 To dtData.Columns.Count - 1

                    sField = dtData.Columns(iCol).ColumnName
                    sFormat = TranslateFormatInEng(ReadExtendedProperty(dtData.Columns(iCol), "Format", False))
                    ' Each value is formatted with its column's Format property and its data type
                    ' name. Empty results leave the cell blank.
                    sValue = MyFormat(dtData.Rows(iRow)(iCol), sFormat, dtData.Columns(iCol).DataType.Name)

                    oCell = oWordTable.Range.cells(iCurTblRow)
                    If CStr(sValue) > "" Then oCell.Range.InsertAfter(sValue)
                    iCurTblRow = iCurTblRow + 1

                Next iCol
            Next iRow
        End If

        'Итоги
        If bFieldsFooters Then

            sTotals = GetTotalsLine(sDbTable, sKeyFieldValue, dtData)

            ' When the totals line is empty, the footer row that was reserved stays blank.
            If sTotals > "" Then
                vTotals = Split(sTotals, "~")
                For iCol = 0 To dtData.Columns.Count - 1

                    sField = dtData.Columns(iCol).ColumnName
                    ' The totals line is wrapped in "~" so the first and last pairs also match.
                    ' For example, with Qty=3~Sum=150, the Sum column gets 150 and a column
                    ' missing from the line gets nothing.
                    sValue = AfterAndBeforeSubstr("~" & sTotals & "~", "~" & sField & "=", "~", True, False, False, False, 1, "")

                    oCell = oWordTable.Range.cells(iCurTblRow)
                    oCell.WordWrap = False
                    If CStr(sValue) > "" Then
                        oCell.Range.InsertAfter(sValue)
                        oCell.Range.Bold = True
                    End If

                    iCurTblRow = iCurTblRow + 1
                Next iCol

            End If

        End If

        ' Type 2 means the preferred width is a percentage, so the table spans the full width of
        ' the page.
        oWordTable.PreferredWidthType = 2
        oWordTable.PreferredWidth = 100

        oCell = Nothing : oWordTable = Nothing
    End Sub

    Public Sub ExportToWordByTemplateAllRecords(ByVal sTargetFile As String, ByVal sTemplate As String, ByVal oMyGrid As Object,
        ByVal bTableFieldHeaders As Boolean, ByVal bTableFieldFooters As Boolean)
    End Sub

End Module
