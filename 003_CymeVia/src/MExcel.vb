Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports IxbeVex.MDatasets
Imports IxbeVex.MWords
Imports IxbeVex.MStrings
Imports IxbeVex.MFiles
Imports IxbeVex.MNumbers
Imports IxbeVex.MLocalization
Imports IxbeVex.MArraysAndCollections
Public Module MExcel

    ''' <summary>
    ''' Writes the rows of a query or table into a new Excel workbook and returns the saved path.
    ''' Optional parts go in this order: a caption row, bold column headers, data rows with per-cell
    ''' formatting and rule-based coloring, then a bold totals row. The return value is "" for an
    ''' empty file name, the full path on success, or error text from the handler at L2, so callers
    ''' must check it rather than expect an exception.
    ''' </summary>
    Public Function ExportTableToExcel(ByVal sUserIdOrRole As String, ByVal sDbTable As String, ByVal sKeyFieldValue As String, ByVal sSql As String, ByVal sFile As String, _
     ByVal bOrientLandscape As Boolean, ByVal sDocumentCaption As String, ByVal bFieldHeaders As Boolean, ByVal bFieldFooters As Boolean, _
     ByVal bUseColorize As Boolean, ByVal sCheckedFieldsCaptions As String, ByVal sCheckedSubTablesCaptions As String, _
     ByVal bSubTablesFieldHeaders As Boolean, ByVal bSubTablesFieldFooters As Boolean, ByVal bSubTablesCaptions As Boolean, _
     ByVal sFieldsRools As String, ByVal bAlignSameFields As Boolean) As String

        ' Any failure jumps to L2, which quits the Excel instance if one was started, so no hidden
        ' Excel process is left behind.
        On Error GoTo L2

        Dim oExcelApp As Object = Nothing, oExcelBook As Object = Nothing, oExcelSheet As Object = Nothing
        Dim iRow As Integer = 1, i As Integer, j As Integer
        Dim sTotals As String, sType As String, sFormat As String

        ' An empty target name returns "" before Excel is started, which callers can tell apart
        ' from both a path and error text.
        If Trim(sFile) = "" Then Return ""
        ' A bare file name is placed in the documents folder, while a path that already has
        ' folders is used as given.
        If IsShortFileName(sFile) Then sFile = BuildPath(GetDocumentsFolder(), sFile)
        ' The column set and captions come from GetCheckedFieldsTable, so headers, data and totals
        ' all see the same trimmed column list.
        Dim dtA As DataTable = GetCheckedFieldsTable(sDbTable, sSql, sCheckedFieldsCaptions)

        ' Excel is driven through late-bound COM automation, so every member call below is
        ' resolved at run time and needs Excel installed on the machine.
        oExcelApp = CreateObject("Excel.Application")
        oExcelBook = oExcelApp.Workbooks.Add()
        oExcelSheet = oExcelBook.Worksheets(1)

        ' The caption takes row 1 and iRow then moves by 2, leaving row 2 blank, so headers start
        ' at row 3; without a caption they start at row 1.
        If sDocumentCaption > "" Then
            oExcelSheet.Cells(iRow, 1).Value = sDocumentCaption
            oExcelSheet.Cells(iRow, 1).Font.Bold = True
            iRow += 2
        End If
        If bFieldHeaders Then
            For j = 0 To dtA.Columns.Count - 1
                oExcelSheet.Cells(iRow, j + 1).Value = dtA.Columns(j).Caption
                oExcelSheet.Cells(iRow, j + 1).Font.Bold = True
            Next
            iRow += 1
        End If
        For i = 0 To dtA.Rows.Count - 1
            For j = 0 To dtA.Columns.Count - 1
                sType = dtA.Columns(j).DataType.Name
                ' The column's "Format" extended property is used twice: FormatValueForExcel
                ' converts the value with it and FormatExcelCell sets the cell's NumberFormat from
                ' it.
                sFormat = ReadExtendedProperty(dtA.Columns(j), "Format", False)
                oExcelSheet.Cells(iRow, j + 1).Value = FormatValueForExcel(dtA.Rows(i)(j), dtA.Columns(j).ColumnName, sType, sFormat)
                FormatExcelCell(oExcelSheet.Cells(iRow, j + 1), dtA.Columns(j).ColumnName, sType, sFormat)
            Next
            ' Правила раскраски "Поле|Оператор|Значение|Свойство|Цвет~...": строка красится, если условие выполнено
            If bUseColorize Then
                For Each sRool As String In Split(sFieldsRools, "~")
                    ' The four padding bars make sure indexes 0 to 4 exist even for short rules.
                    ' For example, "Sum|>|100" becomes "Sum|>|100||||", giving field "Sum",
                    ' operator ">" and value "100", with empty property and color.
                    Dim asRool() As String = Split(sRool & "||||", "|")
                    ' A rule naming a column that is not in the trimmed table is skipped, so rules
                    ' for unchecked fields do nothing.
                    If dtA.Columns.Contains(asRool(0)) AndAlso CompareTwoValues(dtA.Rows(i)(asRool(0)), asRool(2), asRool(1), dtA.Columns(asRool(0)).DataType.Name) Then
                        ' The colored range runs from column A to the letter of the last column,
                        ' capped at Z. For example, 5 columns give Chr(69) = "E", so row 7 uses
                        ' "A7:E7".
                        ColorizeExcelRow(sRool, dtA, oExcelSheet.Range("A" & iRow & ":" & Chr(64 + Min(dtA.Columns.Count, 26)) & iRow))
                    End If
                Next
            End If
            iRow += 1
        Next
        If bFieldFooters Then
            ' The totals come back as "Field=Value" pairs joined by "~", for example
            ' "Sum=150~Qty=3".
            sTotals = GetTotalsLine(sDbTable, sKeyFieldValue, dtA)
            For j = 0 To dtA.Columns.Count - 1
                ' Adding "~" in front lets the first pair match the same "*~Name=*" pattern as the
                ' others. With the example above, column Qty matches "*~Qty=*".
                If ("~" & sTotals) Like "*~" & dtA.Columns(j).ColumnName & "=*" Then
                    ' The trailing "~" gives the last pair an end marker, so "Qty" yields "3" even
                    ' though it ends the string.
                    oExcelSheet.Cells(iRow, j + 1).Value = AfterAndBeforeSubstr("~" & sTotals & "~", "~" & dtA.Columns(j).ColumnName & "=", "~", True, False, False, False, 1, "")
                    oExcelSheet.Cells(iRow, j + 1).Font.Bold = True
                End If
            Next
        End If

        ' The workbook is saved before Close and Quit, so Excel does not stop to ask about unsaved
        ' changes.
        oExcelBook.SaveAs(sFile)
        oExcelBook.Close()
        oExcelApp.Quit()

        Return sFile

L2:
        If oExcelApp IsNot Nothing Then oExcelApp.Quit()
        Return "ОШИБКА в ExportTableToExcel: " & Err.Number & " " & Err.Description
    End Function

    ''' <summary>Данные запроса (или всей таблицы) с подписями полей; если заданы подписи отмеченных полей (через ";") - только эти поля.</summary>
    Public Function GetCheckedFieldsTable(ByVal sDbTable As String, ByVal sSql As String, ByVal sCheckedFieldsCaptions As String) As DataTable
        ' Without SQL the whole table is exported; the table name is put in brackets so names with
        ' spaces still work.
        If Trim(sSql) = "" Then sSql = "SELECT * FROM " & Brackets(sDbTable)
        Dim dtA As DataTable = MDatasets.GetDataTableBySql(sSql, Nothing, Nothing, False, True, True, Nothing, "", "", "", 0)
        ' The checked captions, separated by ";", are turned into field names; when this is empty,
        ' every column of the query is kept.
        Dim sFields As String = CStr(CDb.GetFieldNamesByCaptions(sDbTable, sCheckedFieldsCaptions, ";"))
        If sFields > "" Then
            ' The loop runs backwards so that RemoveAt does not shift columns that have not yet
            ' been checked.
            For j As Integer = dtA.Columns.Count - 1 To 0 Step -1
                ' Matching whole words, with the given separator class, stops a column "Sum" from
                ' being kept just because "SumTotal" is in the list.
                If Not ContainsWholeWord(sFields, dtA.Columns(j).ColumnName, False, "[!A-zА-я0-9_]", 0, "", "") Then dtA.Columns.RemoveAt(j)
            Next
        End If
        Return dtA
    End Function

    ''' <summary>
    ''' Fills a copy of an Excel template with one record of sDbTable. Every "[Bookmark]" token
    ''' found in the used cells is replaced through SearchAndInsertToExcel. It returns the target
    ''' path, "" for an empty target name, or error text.
    ''' </summary>
    Public Function ExportToExcelByTemplate(ByVal sUserIdOrRole As String, ByVal sDbTable As String, ByVal sKeyFieldValue As String, _
     ByVal sTemplate As String, ByVal sTargetFile As String, ByVal bTableFieldHeaders As Boolean, ByVal bTableFieldFooters As Boolean, ByVal bAutoFit As Boolean) As String
        Dim i As Integer: Dim k As Integer: Dim s As String
        Dim iResult As Integer: Dim sFolder As String: Dim oBufRange As Object
        Dim iStart As Integer: Dim iCalledFrom As Integer
        Dim bResult As Boolean
        Dim oExcelApp As Object: Dim oExcelBook As Object: Dim oExcelSheet As Object
        Dim iLine As Integer

        On Error GoTo L2

        ' The name as given is kept only for the "not found" message, because sTemplate is
        ' replaced by the resolved path.
        Dim sTemplateName As String = sTemplate
        If IsShortFileName(sTemplate) Then sTemplate = GetExistentFileName(GetTemplatesFolder() & sTemplate)
        iLine = 1
        If Not FileExists(sTemplate) Then Return "ОШИБКА: Файл-шаблон """ & sTemplateName & """ не найден!"
        If Trim(sTargetFile) = "" Then Return ""
        If IsShortFileName(sTargetFile) Then sTargetFile = BuildPath(GetDocumentsFolder(), sTargetFile)
        ' Only the copy is opened and saved, so the template file itself is never changed.
        CopyFile(sTemplate, sTargetFile)
        iLine = 2
        If Not FileExists(sTargetFile) Then Return "ОШИБКА: Невозможно создать целевой файл!"

        ' Val followed by CLng turns the key into a whole number, so the WHERE clause always gets
        ' a number; text without leading digits gives ID = 0.
        Dim dsData As DataSet = MDatasets.GetDataSetBySql("SELECT * FROM " & Brackets(sDbTable) & " WHERE ID = " & CLng(Val(sKeyFieldValue)), Nothing, Nothing, False, True, True, Nothing, "", "", False, "", False, True)
        iLine = 3
        oExcelApp = CreateObject("Excel.Application")
        oExcelBook = oExcelApp.Workbooks.Open(sTargetFile)
        oExcelSheet = oExcelBook.Worksheets(1)
        iLine = 4

        ' В ячейках шаблона - закладки [Поле]; ячейка из одной закладки заменяется значением целиком
        For Each oBufRange In oExcelSheet.UsedRange
            s = CStr(oBufRange.Value & "")
            Dim asBookmarks As New List(Of String)
            ' Tokens are collected left to right. For "Total [Sum] of [Qty]", k = 7 and the "]" is
            ' at 11, so Mid(s, 8, 3) gives "Sum"; the next "[" is searched for from 11 on and
            ' yields "Qty".
            k = InStr(s, "[")
            Do While k > 0 AndAlso InStr(k, s, "]") > 0
                asBookmarks.Add(Mid(s, k + 1, InStr(k, s, "]") - k - 1))
                k = InStr(InStr(k, s, "]"), s, "[")
            Loop
            For i = 0 To asBookmarks.Count - 1
                ' The last argument is True when the cell holds more than this single token, so
                ' only the token is replaced and the surrounding text stays. InsertIntoExcelRange
                ' reads the cell again, so several replacements in one cell build on each other.
                bResult = SearchAndInsertToExcel(sUserIdOrRole, sDbTable, sKeyFieldValue, dsData, oExcelApp, oExcelSheet, oBufRange, asBookmarks(i), bTableFieldHeaders, bTableFieldFooters, s <> "[" & asBookmarks(i) & "]")
            Next
        Next
        iLine = 5

        oExcelBook.Save()
        oExcelBook.Close()
        oExcelApp.Quit()
        oExcelApp = Nothing

        Return sTargetFile

' The handler releases the COM references and quits Excel only if it was created before the
' failure.
L2:
        oExcelBook = Nothing
        oExcelSheet = Nothing
        oBufRange = Nothing

        If oExcelApp IsNot Nothing Then
            oExcelApp.quit
            oExcelApp = Nothing
        End If

        Return "ОШИБКА в ExportToExcelByTemplate line " & iLine + 1 & ": " & Err.Number & " " & Err.Description
    End Function

    ''' <summary>
    ''' Decides what a bookmark refers to and fills the cell from it. A bookmark can be a
    ''' related-view field written as "Table.Field", a subtable, a field of the record, a "Calc"
    ''' variant of a field, or a global constant. Several forms (dotted footers, ".Count", the
    ''' table's own name, subtable footers) leave the cell unchanged and return False.
    ''' </summary>
    Private Function SearchAndInsertToExcel(ByVal sUserIdOrRole As String, ByVal sDbTable As String, ByVal sKeyFieldValue As String, _
     ByRef dsData As DataSet, ByRef oExcelApp As Object, ByRef oExcelSheet As Object, ByVal oRange As Object, _
     ByVal sBookmark As String, Optional ByVal bTableFieldHeaders As Boolean = False, _
     Optional ByVal bTableFieldFooters As Boolean = False, Optional ByVal bManyBookmarksInCell As Boolean = False) As Boolean
        Dim bResult As Boolean
        Dim bSpellNumber As Boolean
        Dim dtA As DataTable
        Dim iColumn As Integer: Dim iRow As Integer
        Dim sFieldName As String: Dim sTableName As String
        Dim sField As String
        Dim sConstant As String: Dim sSql As String: Dim sSubTable As String: Dim sSubTables As String

        sField = ""
        bSpellNumber = False
        ' Any trailing "]" is dropped before the suffix test. A "_spell" or "_прописью" suffix is
        ' then removed and sets the flag to write the number in words, so "Sum_spell" looks up
        ' "Sum".
        If EndsWithAny(RemoveEndSubstr(sBookmark, "]", False, True), New String() {"_прописью", "_spell"}) Then
            sBookmark = RemoveSubstrs(sBookmark, False, New String() {"_прописью", "_spell"})
            bSpellNumber = True
        End If

        ' The list of subtables available to this user or role is loaded once and passed to
        ' SubTableExists further down.
        sSubTables = CDb.GetSubTables(sUserIdOrRole, sDbTable, False, Nothing)

        If sBookmark Like "*.*_Footer" Then
        ElseIf sBookmark Like "*.Count" Then
        ElseIf Contains(sBookmark, ".", False, 0) Then
            ' "Orders.Date" is split into table "Orders" and field "Date".
            sTableName = BeforeSubstr(sBookmark, ".", False, 1, True, True, False, 0)
            sFieldName = AfterSubstr(sBookmark, ".", False, 1, False, False, 1, 0)
            ' Only sources whose names start with "qdf" are handled here, by changing the view's
            ' own SQL; any other source only sends a note to the admins.
            If sDbTable Like "qdf*" Then
                sSql = CDb.GetViewSql(sDbTable, True, "")
                If ContainsWholeWord(sSql, sTableName, False, "[!A-zА-я0-9_]", 0, "", "") Then
                    ' The field is added in front of the first SELECT list only, because the
                    ' replace count is 1. For example, "SELECT a FROM Orders" becomes "SELECT
                    ' Orders.Date, a FROM Orders".
                    sSql = Replace(sSql, "SELECT ", "SELECT " & sTableName & "." & sFieldName & ", ", 1, 1)
                ElseIf ContainsWholeWord(sSql, CDb.GetPairTable(sTableName, True), False, "[!A-zА-я0-9_]", 0, "", "") Then
                    sSql = Replace(sSql, "SELECT ", "SELECT " & CDb.GetPairTable(sTableName, True) & "." & sFieldName & ", ", 1, 1)
                Else
                    sSql = ""
                End If
                If sSql > "" Then
                    dtA = MDatasets.GetDataTableBySql(sSql, Nothing, Nothing, False, True, True, Nothing, "", "", "", 0)
                    If IxbeVex.MDatasets.DataTableIsOpen(dtA, True, False, 0) Then
                        ' InsertIntoExcelRange reads row 0 of the default view, so this filter
                        ' decides that the current record's value is the one written.
                        dtA.DefaultView.RowFilter = "[ID] = " & sKeyFieldValue
                        Debug.Assert(dtA.DefaultView.Count > 0)
                        bResult = InsertIntoExcelRange(oExcelApp, oExcelSheet, oRange, dtA.DataSet, sFieldName, Nothing, bManyBookmarksInCell, sBookmark, bSpellNumber)
                        dtA = Nothing
                    End If
                End If
            Else
                MApp.SendEmailToAdmins("MExcel.SearchAndInsertToExcel", "line 218", "")
            End If
        ElseIf sBookmark = sDbTable Then
        ElseIf CDb.SubTableExists(CInt(sUserIdOrRole), sDbTable, sBookmark, BeforeSubstr(sBookmark, "_", False, 1, True, True, False, 0), sSubTables) Then
            ' The subtable name is the part of the bookmark before the first "_".
            sSubTable = BeforeSubstr(sBookmark, "_", False, 1, True, True, False, 0)
            sSql = MSql.GetSubTableSql(sUserIdOrRole, sDbTable, sSubTable, "", "", "", sKeyFieldValue, "", "", False)
            dtA = MDatasets.GetDataTableBySql(sSql, Nothing, Nothing, False, True, True, Nothing, "", "", "", 0)
            If sBookmark Like sSubTable & "_*_Footer" Then
            Else
                ' In this branch only the cell position is read and success is reported; no value
                ' is written to the sheet here.
                If dtA.Rows.Count > 0 Then
                    iRow = CInt(oRange.Row)
                    iColumn = CInt(oRange.Column)
                End If
                bResult = True
            End If
        Else
            ' For "Sum_Footer" the base field "Sum" is tried first.
            If sBookmark Like "*_Footer*" Then
                sField = IxbeVex.MDatasets.GetExistingField(dsData, BeforeSubstr(sBookmark, "_Footer", False, 1, True, True, False, 0))
            End If
            If sField = "" Then sField = IxbeVex.MDatasets.GetExistingField(dsData, sBookmark)
            ' A field that has a caption in the table is accepted even when GetExistingField did
            ' not return it.
            If sField = "" AndAlso CDb.GetFieldCaption(sDbTable, sBookmark, False) > "" Then sField = sBookmark
            ' As a last try among fields, "Sum" is also looked up as "SumCalc", unless the
            ' bookmark already ends in "Calc".
            If sField = "" And Not EndsWith(sBookmark, "Calc", False) Then sField = IxbeVex.MDatasets.GetExistingField(dsData, sBookmark & "Calc")
            If sField > "" Then bResult = InsertIntoExcelRange(oExcelApp, oExcelSheet, oRange, dsData, sField, Nothing, bManyBookmarksInCell, sBookmark, bSpellNumber)
            If sField = "" Then
                ' If no field matches, a global constant with the bookmark's name is written as a
                ' literal through oValue, with no dataset.
                sConstant = CDb.GetGlobalConstant(sBookmark, "", False, "", "", Nothing, Nothing)
                If sConstant > "" Then
                    sField = sConstant
                    bResult = InsertIntoExcelRange(oExcelApp, oExcelSheet, oRange, Nothing, "", sField, bManyBookmarksInCell, sBookmark, bSpellNumber)
                End If
            End If
            ' Success is expected exactly when a field or constant was found.
            Debug.Assert(bResult = (sField > ""))
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Writes one value into a cell. The value comes from row 0 of the first table's default view,
    ''' or from oValue when it is given. It is then formatted or spelled out, and spliced into the
    ''' cell text when the cell holds several bookmarks.
    ''' </summary>
    Private Function InsertIntoExcelRange(ByRef oExcelApp As Object, ByRef oExcelSheet As Object, ByVal oRange As Object, ByRef dsA As DataSet, ByVal sField As String, Optional ByVal oValue As Object = Nothing, _
     Optional ByVal bManyBookmarksInCell As Boolean = False, Optional ByVal sBookmark As String = "", Optional ByVal bSpellNumber As Boolean = False) As Boolean
        Dim sValue As String: Dim sFieldType As String: Dim dtA As DataTable
        Dim sFormat As String = ""
        Dim sBuf As String: Dim aFields() As String
        Dim iBuf As Integer

        ' With Resume Next, a failing step is skipped, so the function returns True whenever the
        ' guard at the top passes.
        On Error Resume Next

        InsertIntoExcelRange = False
        If (dsA Is Nothing And oValue Is Nothing) Or oExcelApp Is Nothing Or oExcelSheet Is Nothing Or (sField = "" And oValue Is Nothing) Then Return False

        dtA = dsA.Tables(0)
        sFieldType = dtA.Columns(sField).DataType.Name
        ' Binary columns (Byte arrays) are never written to the sheet.
        If sFieldType = "Byte[]" Then
        Else
            If oValue Is Nothing Then
                If sFieldType = "Boolean" Then
                    ' A null Boolean counts as False, and the result is written as "Да" or "Нет".
                    oValue = IIf(IsDBNull(dtA.DefaultView(0)(sField)), 0, dtA.DefaultView(0)(sField))
                    oValue = IIf(CBool(oValue), "Да", "Нет")
                ElseIf sBookmark Like "*_Footer*" Then
                    MApp.SendEmailToAdmins("MExcel.InsertIntoExcelRange", "line 362", "НЕ ДОЛЖНО БЫТЬ")
                Else
                    sFormat = ReadExtendedProperty(dtA.Columns(sField), "Format", False)
                    oValue = dtA.DefaultView(0)(sField)
                End If
            End If

            If bSpellNumber Then
                ' The number is written in words with ruble and kopeck word forms, and this takes
                ' the place of any Format setting.
                oValue = SpellNumber(CStr(oValue), True, True, "рубль,рубля,рублей", "копейка,копейки,копеек", False)
            ElseIf sFormat > "" Then
                oValue = IxbeVex.MMisc.MyFormat(oValue, sFormat, "")
            End If

            If bManyBookmarksInCell Then
                sBuf = CStr(oRange.Value)
                ' The spell suffixes are removed from the cell text so that the token matches the
                ' bookmark, which already had its suffix removed.
                sBuf = RemoveSubstrs(sBuf, True, New String() {"_прописью", "_spell"})
                If Contains(sBuf, Brackets(sBookmark, "[", "]"), False, 0) Then
                    sBookmark = Brackets(sBookmark, "[", "]")
                ElseIf Contains(sBuf, Brackets(Replace(sBookmark, ".", "].["), "[", "]"), False, 0) Then
                    sBookmark = Brackets(Replace(sBookmark, ".", "].["), "[", "]")
                Else
                    MApp.SendEmailToAdmins("MExcel.InsertIntoExcelRange", "line 387", "")
                End If
                If bSpellNumber Then
                    oValue = SpellNumber(CStr(oValue), True, True, "рубль,рубля,рублей", "копейка,копейки,копеек", False)
                End If
                ' Only the first occurrence of the token is replaced; a second, identical token is
                ' handled by its own call.
                oValue = Replace(sBuf, sBookmark, CStr(oValue), 1, 1)
            End If

            oRange.Value = oValue
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns a fixed CSS block for HTML output. It sets the base fonts and the row classes
    ''' Header, Footer, GroupHeader and GroupFooter, plus colored ChartBar classes and empty
    ''' Column1–3 hooks.
    ''' </summary>
    Public Function GetDefaultStyleDefinition() As String
        Dim sDefaultStyle As String

        sDefaultStyle = ""
        sDefaultStyle += "<style type=""text/css"">" & vbCrLf
        sDefaultStyle += "     body {font-family: Verdana; font-size: 9pt;}" & vbCrLf
        sDefaultStyle += "     h1 {font-size: 15pt;}" & vbCrLf
        sDefaultStyle += "     table {font-size: 8pt;}" & vbCrLf
        sDefaultStyle += "     th {text-align: center;}" & vbCrLf
        sDefaultStyle += "     tr.Header {background-color: Gainsboro;}" & vbCrLf
        sDefaultStyle += "     tr.Footer {background-color: #fffab4; color: Maroon; font-weight: bold;}" & vbCrLf
        sDefaultStyle += "     tr.GroupHeader {font-weight: bold; text-decoration: underline; background-color: LightBlue;}" & vbCrLf
        sDefaultStyle += "     tr.GroupFooter {background-color: LightYellow; color: Maroon;}" & vbCrLf
        sDefaultStyle += "     .ChartBar {background-color: ForestGreen;}" & vbCrLf
        sDefaultStyle += "     .ChartBar2 {background-color: RoyalBlue;}" & vbCrLf
        sDefaultStyle += "     .ChartBar3 {background-color: OrangeRed;}" & vbCrLf
        sDefaultStyle += "     .ChartBar4 {background-color: Fuchsia;}" & vbCrLf
        sDefaultStyle += "     .SubTable {font-family: Arial; font-size: 7pt;}" & vbCrLf
        sDefaultStyle += "     .Column1 {}" & vbCrLf
        sDefaultStyle += "     .Column2 {}" & vbCrLf
        sDefaultStyle += "     .Column3 {}" & vbCrLf
        sDefaultStyle += "</style>" & vbCrLf

        GetDefaultStyleDefinition = sDefaultStyle
    End Function

    Public Function FormatValueForExcel(ByVal vValue As Object, ByVal sField As String, ByVal sFieldType As String, _
     Optional ByVal sFormat As String = "", Optional ByVal bDoNotFormatNumbers As Boolean = False) As Object
        Dim bIsDateTime As Boolean
        Dim bFractional As Boolean
        Dim vTemp As Object
        On Error Resume Next

        ' Format names are translated to their English forms before use.
        sFormat = TranslateFormatInEng(sFormat)
        FormatValueForExcel = vValue

        If IxbeVex.MDatasets.StringFieldType(sFieldType) Or sFieldType = "" Then
            ' Line breaks are changed to LF alone, which Excel uses for line breaks inside a cell.
            FormatValueForExcel = CorrectCRs(CStr(FormatValueForExcel), vbLf)
            If IsNumeric(FormatValueForExcel) Then
                ' Numeric text of 12 or more characters gets a leading apostrophe, so Excel stores
                ' it as text and does not turn it into a rounded number or scientific notation.
                ' For example, "123456789012" becomes "'123456789012".
                If Len(FormatValueForExcel) >= 12 Then
                    FormatValueForExcel = "'" & FormatValueForExcel
                End If
            End If
        ElseIf sFieldType = "Boolean" Then
            FormatValueForExcel = IIf(IsDBNull(FormatValueForExcel), 0, FormatValueForExcel)
            FormatValueForExcel = IIf(CBoolPS(FormatValueForExcel), "Да", "Нет")
        ElseIf IxbeVex.MDatasets.DateTimeFieldType(sFieldType) Then
            bIsDateTime = True
        ElseIf IxbeVex.MDatasets.NumericFieldType(sFieldType, False, False, bFractional) Then
            ' Only fractional numeric types are turned into Double, and an empty value is left as
            ' it is.
            If bFractional Then
                If FormatValueForExcel <> "" Then
                    FormatValueForExcel = CDbl(FormatValueForExcel)
                End If
            End If
        End If

        ' Dates become formatted text only when a format is given; otherwise the date value is
        ' passed through unchanged.
        If bIsDateTime Then
            If sFormat > "" Then
                FormatValueForExcel = Format(FormatValueForExcel, sFormat)
            End If
        End If

    End Function

    Public Function FormatExcelCell(ByVal oRange As Object, ByVal sField As String, ByVal sFieldType As String, Optional ByVal sFormat As String = "") As Boolean
        Dim bResult As Boolean
        Dim bNumericFieldType As Boolean
        On Error Resume Next

        If IxbeVex.MDatasets.NumericFieldType(sFieldType, False, False, bNumericFieldType) Then
            If bNumericFieldType Then
                sFormat = TranslateFormatInEng(sFormat)
                If sFormat > "" Then
                    ' The "Standard" format is mapped to Excel's "#,##0.00"; other numeric formats
                    ' leave the cell's number format unchanged.
                    If sFormat = "Standard" Then
                        oRange.NumberFormat = "#,##0.00"
                    ElseIf sFormat = "General Number" Then
                    End If
                End If
            End If
        ElseIf IxbeVex.MDatasets.DateTimeFieldType(sFieldType) Then
            sFormat = TranslateFormatInEng(sFormat)
            If sFormat > "" Then
                ' Date formats are handed to Excel as they are once translated, so they must
                ' already be valid Excel format codes.
                oRange.NumberFormat = sFormat
            End If
        ElseIf sFieldType = "Boolean" Then
        End If

        Return bResult
    End Function


    ''' <summary>
    ''' Applies each "~"-separated rule to the given row range; checking whether the rule's
    ''' condition holds is left to the caller.
    ''' </summary>
    Private Sub ColorizeExcelRow(ByVal sColorize As String, ByVal dtA As DataTable, ByVal oRange As Object)
        Dim aItems() As String: Dim aParts() As String
        Dim i As Integer: Dim iColor As Integer
        Dim sField As String: Dim sOperator As String: Dim sProperty As String: Dim sValue As String
        On Error Resume Next

        If sColorize > "" Then
            aItems = Split(sColorize, "~")
            For i = 0 To UBound(aItems)
                sField = ""
                sOperator = ""
                sValue = ""
                sProperty = ""
                iColor = 0
                aParts = Split(aItems(i), "|")
                sField = aParts(0)
                sOperator = aParts(1)
                sValue = aParts(2)
                ' An empty property means "ForeColor".
                sProperty = CStr(IIf(aParts(3) = "", "ForeColor", aParts(3)))
                ' Val turns the color text into a number, and non-numeric text gives 0. Excel
                ' packs colors as red + green×256 + blue×65536, so 255 is red.
                iColor = CInt(Val(aParts(4)))
                If sField > "" Then
                    If sProperty = "BackColor" Then
                        ' BackColor fills the whole sheet row, while ForeColor and FontBold change
                        ' only the exported columns.
                        oRange.cells.EntireRow.Interior.Color = iColor
                    ElseIf sProperty = "ForeColor" Then
                        If oRange.Font.Color <> iColor Then
                            oRange.Font.Color = iColor
                        End If
                    ElseIf sProperty = "FontBold" Then
                        If oRange.Font.Bold = False Then
                            oRange.Font.Bold = True
                        End If
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Collects the settings for the CSV export form into the extended properties of a DataSet:
    ''' file name, header and footer flags, delimiter, visible grid columns and checked captions. It
    ''' also adds a table listing the fields of sDbTable.
    ''' </summary>
    Public Function GetFormExportToCsv(ByVal sDbTable As String, ByVal sKeyFieldValue As String, ByVal sUserIdOrRole As String) As DataSet
        Dim dsA As DataSet: Dim bAddFieldsFooters As Boolean: Dim bAddFieldsHeaders As Boolean
        Dim dtA As DataTable
        Dim sCheckedFieldsCaptions As String: Dim sDelimiter As String: Dim sFile As String: Dim sFolder As String: Dim sFileFormula As String
        Dim sTableCaption As String: Dim sGridColVisible As String
        Dim sTargetFile As String


        On Error Resume Next

        dsA = New DataSet
        If sDbTable > "" Then
            Debug.Assert(True)
        End If

        sTableCaption = CDb.GetTableCaption(sDbTable, True)
        ' Settings are stored under keys like "<user>.<table>.ExportToCsv.Delimiter"; the defaults
        ' are headers on, footers off and ";" as the delimiter.
        sFileFormula = CDb.ReadDbSetting(sUserIdOrRole & "." & sDbTable & ".ExportToCsv.FileFormula", "", Nothing, Nothing, False, False, False)
        ' The file is named after the table caption and always placed in the documents folder.
        sFile = sTableCaption & ".csv"
        sFolder = GetDocumentsFolder()
        sTargetFile = BuildPath(sFolder, sFile)
        bAddFieldsHeaders = CBool(CDb.ReadDbSetting(sUserIdOrRole & "." & sDbTable & ".ExportToCsv.FieldsHeaders", "1", Nothing, Nothing, False, False, False))
        bAddFieldsFooters = CBool(CDb.ReadDbSetting(sUserIdOrRole & "." & sDbTable & ".ExportToCsv.FieldsFooters", "0", Nothing, Nothing, False, False, False))
        sDelimiter = CDb.ReadDbSetting(sUserIdOrRole & "." & sDbTable & ".ExportToCsv.Delimiter", ";", Nothing, Nothing, False, False, False)

        dsA.ExtendedProperties.Add("TableCaption", sTableCaption)
        dsA.ExtendedProperties.Add("TargetFile", sTargetFile)
        dsA.ExtendedProperties.Add("FieldsHeaders", MyAbs(bAddFieldsHeaders))
        dsA.ExtendedProperties.Add("FieldsFooters", MyAbs(bAddFieldsFooters))
        dsA.ExtendedProperties.Add("Delimiter", sDelimiter)

        dtA = CDb.GetDbTableFieldsDataTable(sDbTable, "Fields", False, "")
        dsA.Tables.Add(dtA)

        sGridColVisible = CDb.ReadDbSetting(sUserIdOrRole & "." & sDbTable & ".GridColVisible", "", Nothing, Nothing, False, False, False)
        dsA.ExtendedProperties.Add("GridColVisible", sGridColVisible)

        sCheckedFieldsCaptions = CDb.ReadDbSetting(sUserIdOrRole & "." & sDbTable & ".ExportToCsv.CheckedFieldsCaptions", "", Nothing, Nothing, False, False, False)
        dsA.ExtendedProperties.Add("CheckedFieldsCaptions", sCheckedFieldsCaptions)

        Return dsA
    End Function


    ''' <summary>
    ''' Writes the query result to a CSV file in the documents folder and returns its path, or error
    ''' text if no file was produced.
    ''' </summary>
    Public Function ExportToCsv(ByVal sUserIdOrRole As String, ByVal sDbTable As String, ByVal sSql As String, _
        ByVal sFile As String, ByVal bFieldHeaders As Boolean, _
        ByVal bFieldFooters As Boolean, ByVal sDelimiter As String, ByVal sCheckedFieldsCaptions As String) As String
        Dim sFolder As String: Dim dtA As DataTable: Dim sTargetFile As String: Dim sFieldNames As String

        ' Errors do not stop the function, so success is judged only by whether the file exists at
        ' the end.
        On Error Resume Next

        sFolder = GetDocumentsFolder()
        sTargetFile = BuildPath(sFolder, sFile)
        ' Any old file is deleted first so that the existence check at the end reflects this run
        ' and not an earlier export.
        If FileExists(sTargetFile) Then DeleteFile(sTargetFile)
        dtA = MDatasets.GetDataTableBySql(sSql, Nothing, Nothing, False, True, False, Nothing, "", "", "", 0)
        ' The checked captions are turned into field names and passed to the writer together with
        ' the data table.
        sFieldNames = CStr(CDb.GetFieldNamesByCaptions(sDbTable, sCheckedFieldsCaptions, ";"))
        WriteToTextFileByDataTable(dtA, sTargetFile, sDelimiter, bFieldHeaders, bFieldFooters, sFieldNames)
        If FileExists(sTargetFile) Then Return sTargetFile
        Return "ОШИБКА: Не удалось сохранить файл CSV по каким-то причинам."
    End Function

End Module
