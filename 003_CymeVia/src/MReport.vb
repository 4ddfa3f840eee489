Imports System.Web

''' <summary>
''' Отчеты: форма отчета, поля для отчета, показ отчета в HTML (группировка, промежуточные и общие
''' итоги, сортировка, отбор, диаграммы-полосы, шаблон) и хранение отчетов в tblSettings под именами
''' Report1, Report2, ... (значение - XML формы с названием в txtReportTitle), откуда их берет меню.
''' </summary>
Public Module MReport

    ''' <summary>
    ''' Форма отчета: таблицы и запросы базы (DbTables), сохраненные отчеты (Reports), HTML-шаблоны
    ''' (Templates); в ExtendedProperties - имя отчета (новое, если не задано), его сохраненный XML
    ''' формы (FormXml) и стили по умолчанию (Styles).
    ''' </summary>
    Public Function GetFormReport(ByVal sReportName As String, ByVal sUserIdOrRole As String) As DataSet

        ' Any failing step is skipped and the rest still runs, so the form comes back with
        ' whatever could be filled; for example, if the templates folder can't be read, Templates
        ' keeps only its blank row.
        On Error Resume Next

        Dim dsForm As New DataSet
        Dim dtTables As DataTable = dsForm.Tables.Add("DbTables")
        Dim dtTemplates As New DataTable("Templates")

        dtTables.Columns.Add("DbTable", GetType(String))
        ' Each item that CDb.GetColOfDbTables returns becomes one row holding a single DbTable
        ' value.
        For Each oItem As Object In CDb.GetColOfDbTables(True, True, 0, "tblSettings", "~*", "_Tmp*", False)
            dtTables.Rows.Add(oItem)
        Next
        dsForm.Tables.Add(CDb.GetColOfReports())

        dtTemplates.Columns.Add("FileName", GetType(String))
        ' The blank first row lets the form choose no template. ShowReportInHtml then takes an
        ' empty sTemplate to mean its built-in page.
        dtTemplates.Rows.Add("")
        For Each fiFile As IO.FileInfo In New IO.DirectoryInfo(GetTemplatesFolder()).GetFiles()
            ' Only file names matching *.htm or *.html are offered. Other files in the folder are
            ' left out.
            If LikesAny(fiFile.Name, False, "*.htm", "*.html") Then dtTemplates.Rows.Add(fiFile.Name)
        Next
        dsForm.Tables.Add(dtTemplates)

        ' A new report gets its ReportN name before its setting is read. Nothing is stored under
        ' that name yet, so FormXml comes back as the given default "".
        If sReportName = "" Then sReportName = GetNewReportName()
        dsForm.ExtendedProperties.Add("ReportName", sReportName)
        dsForm.ExtendedProperties.Add("FormXml", CDb.ReadDbSetting(sReportName, ""))
        dsForm.ExtendedProperties.Add("Styles", GetDefaultStyleDefinition())

        Return dsForm

    End Function

    Private Function GetNewReportName() As String
        Dim iMax As Integer
        For Each drReport As DataRow In CDb.GetColOfReports().Rows
            ' Mid from position 7 skips the six letters of "Report", and Val reads the leading
            ' digits. With Report1 and Report3 stored, the maximum is 3 and the next name is
            ' Report4, so gaps are never reused. A name with no digits counts as 0, and an empty
            ' list gives Report1.
            iMax = Max(iMax, CInt(Val(Mid(drReport("ReportName"), 7))))
        Next
        Return "Report" & CStr(iMax + 1)
    End Function

    ''' <summary>
    ''' Поля, которые дает запрос отчета (или вся таблица sDbTable): Field, Caption, FieldType и
    ''' Show - показывать ли поле в отчете. Ошибка запроса - в sMsg.
    ''' </summary>
    Public Function GetFieldsDataTableForReport(ByVal sSql As String, ByVal sDbTable As String, Optional ByRef sMsg As String = "") As DataTable

        Dim dtFields As New DataTable("Fields")
        dtFields.Columns.Add("Field", GetType(String))
        dtFields.Columns.Add("Caption", GetType(String))
        dtFields.Columns.Add("FieldType", GetType(String))
        dtFields.Columns.Add("Show", GetType(Boolean))

        ' The query runs unfiltered only to learn its columns. On failure the Fields table comes
        ' back empty and the error is left in sMsg.
        Dim dtData As DataTable = GetReportData(sSql, sDbTable, "", sMsg)
        If dtData Is Nothing Then Return dtFields

        For Each dcField As DataColumn In dtData.Columns
            ' DataType.Name gives names such as "Int32" or "String". Show starts as True for every
            ' column, so a new report shows all fields.
            dtFields.Rows.Add(dcField.ColumnName, dcField.Caption, dcField.DataType.Name, True)
        Next

        Return dtFields

    End Function

    Private Function GetReportData(ByVal sSql As String, ByVal sDbTable As String, ByVal sFilters As String, ByRef sMsg As String) As DataTable
        ' An empty query means the whole table, with its name bracketed.
        If Trim(sSql) = "" Then sSql = "SELECT * FROM " & Brackets(sDbTable)
        If Trim(sFilters) > "" Then sSql = IxbeVex.MSql.AddConditionToWhere(sSql, sFilters)
        ' sMsg is cleared first, so a value the caller passed in can't be mistaken for a query
        ' error below.
        sMsg = ""
        Dim dtData As DataTable = GetDataTableBySql(sSql, Nothing, Nothing, False, True, True, Nothing, "", sMsg)
        ' Any "ОШИБКА: " already in the message is removed and one is put in front, so the text
        ' carries a single leading prefix.
        If sMsg > "" Then sMsg = "ОШИБКА: " & RemoveSubstr(sMsg, "ОШИБКА: ", False)
        ' A query that yields no table and no message is still reported as an error, naming the
        ' SQL.
        If dtData Is Nothing And sMsg = "" Then sMsg = "ОШИБКА: Не удалось выполнить запрос " & sSql
        Return dtData
    End Function

    ''' <summary>
    ''' Строит отчет в HTML. sGroupField - поле группировки (bGroupCount - число записей в группе);
    ''' sSubtotalFields и sGrandTotals - "Поле|Операция" через "~" или ";" (SUM, AVG, MIN, MAX, COUNT
    ''' или их русские названия; без операции - SUM); sSortExp - сортировка, как в ORDER BY; sFilters -
    ''' условие отбора, как в WHERE; sChartFields - поля, по которым рисуются полосы (по записям или,
    ''' с bChartBySubtotals, по итогам групп) перед таблицей и/или после нее. Шаблон - текст
    ''' sTemplateHtml или файл sTemplate, в нем [ReportTitle] и [Report]. С sTargetFile отчет
    ''' сохраняется в файл и возвращается имя файла, иначе возвращается HTML.
    ''' </summary>
    Public Function ShowReportInHtml(ByVal sReportTitle As String, ByVal sTemplate As String, ByVal sDbTable As String, ByVal sSql As String, ByVal dtFields As DataTable, ByVal sGroupField As String, ByVal bGroupCount As Boolean, ByVal sSubtotalFields As String, ByVal sSortExp As String, ByVal sFilters As String, ByVal sGrandTotals As String, ByVal sChartFields As String, ByVal bChartAtFirst As Boolean, ByVal bChartAtEnd As Boolean, ByVal bChartBySubtotals As Boolean, ByVal bPrintFilters As Boolean, ByVal sStyles As String, ByVal sTemplateHtml As String, ByVal sTargetFile As String) As String

        ' Any runtime error jumps to EH, which returns error text instead of HTML. Callers must
        ' tell the two apart by the "ОШИБКА" prefix.
        On Error GoTo EH

        Dim sMsg As String = ""
        Dim dtData As DataTable = GetReportData(sSql, sDbTable, sFilters, sMsg)
        ' A query error is returned as the result itself.
        If sMsg > "" Then Return sMsg

        Dim asFields As New List(Of String)
        ' With no field list, every column of the data is shown, in the data's own order.
        If dtFields Is Nothing OrElse dtFields.Rows.Count = 0 Then
            For Each dcField As DataColumn In dtData.Columns
                asFields.Add(dcField.ColumnName)
            Next
        Else
            For Each drField As DataRow In dtFields.Rows
                ' Without a Show column every listed field is used. ReportField accepts either the
                ' column name or its caption.
                If Not dtFields.Columns.Contains("Show") OrElse CBoolPS(drField("Show")) Then asFields.Add(ReportField(dtData, drField("Field")))
            Next
        End If
        ' A group field that names no column or caption becomes "", which turns grouping off.
        sGroupField = ReportField(dtData, sGroupField)

        Dim dvData As New DataView(dtData)
        ' The group field is sorted first so that rows with equal group values sit together, and
        ' the user's sort follows. For example, grouping by City with sort "Sum DESC" gives
        ' "[City], [Sum] DESC". Empty parts are dropped, so no stray comma is left.
        dvData.Sort = Join((New String() {IIf(sGroupField > "", Brackets(sGroupField), ""), SortByFields(dtData, sSortExp)}).Where(Function(s) s > "").ToArray(), ", ")

        Dim sbTable As New Text.StringBuilder, sbChart As New Text.StringBuilder
        Dim sGroupValue As String = Nothing, sGroupFilter As String = ""
        ' This holds the view index of the current group's first row, used to count the group's
        ' records.
        Dim iGroupStart As Integer

        sbTable.Append("<table border=""1"" cellspacing=""0"" cellpadding=""3"">" & vbCrLf & "<tr class=""Header"">")
        For Each sField As String In asFields
            sbTable.Append("<th>" & HttpUtility.HtmlEncode(dtData.Columns(sField).Caption) & "</th>")
        Next
        sbTable.Append("</tr>" & vbCrLf)

        ' The loop runs one step past the last row (i = Count). That extra pass only closes the
        ' last group and writes its footer; data rows are written only while i < Count.
        For i As Integer = 0 To dvData.Count
            If sGroupField > "" Then
                ' A group starts at the first row, at the end, or when the group value changes.
                ' Values are compared as text, with a null read as "".
                If i = dvData.Count OrElse sGroupValue Is Nothing OrElse CStr(dvData(i)(sGroupField) & "") <> sGroupValue Then
                    If sGroupValue IsNot Nothing Then
                        ' The record count is the distance from the group's first row. If rows 0-4
                        ' form a group, the footer at i = 5 reads "Итого (5):".
                        sbTable.Append(TotalsRow(dtData, asFields, sSubtotalFields, sGroupFilter, "GroupFooter", IIf(bGroupCount, "Итого (" & (i - iGroupStart) & "):", "Итого:")))
                        ' Group bars are computed with the same filter as that group's subtotals.
                        If bChartBySubtotals Then AddChartBars(sbChart, dtData, sChartFields, sGroupFilter, sGroupValue)
                    End If
                    If i < dvData.Count Then
                        sGroupValue = CStr(dvData(i)(sGroupField) & "") : iGroupStart = i
                        ' This filter selects the group's records for DataTable.Compute in totals
                        ' and bars: IS NULL for a DBNull value, otherwise equality with a literal
                        ' from FilterValue.
                        sGroupFilter = IIf(IsDBNull(dvData(i)(sGroupField)), Brackets(sGroupField) & " IS NULL", Brackets(sGroupField) & " = " & FilterValue(dvData(i)(sGroupField)))
                        sbTable.Append("<tr class=""GroupHeader""><td colspan=""" & asFields.Count & """>" & HttpUtility.HtmlEncode(dtData.Columns(sGroupField).Caption & ": " & FormatReportValue(dtData.Columns(sGroupField), dvData(i)(sGroupField))) & "</td></tr>" & vbCrLf)
                    End If
                End If
            End If
            If i < dvData.Count Then
                sbTable.Append("<tr>")
                For Each sField As String In asFields
                    sbTable.Append("<td" & GetAlignByFieldType(dtData.Columns(sField).DataType.Name) & ">" & HttpUtility.HtmlEncode(FormatReportValue(dtData.Columns(sField), dvData(i)(sField))) & "</td>")
                Next
                sbTable.Append("</tr>" & vbCrLf)
                ' Each record's bar is labelled with the formatted value of the first shown field.
                If Not bChartBySubtotals Then AddChartBars(sbChart, dtData, sChartFields, "", FormatReportValue(dtData.Columns(asFields(0)), dvData(i)(asFields(0))), dvData(i).Row)
            End If
        Next
        ' Grand totals use no filter, so they cover every row the query returned. The count is the
        ' number of rows after sFilters.
        sbTable.Append(TotalsRow(dtData, asFields, sGrandTotals, "", "Footer", "Всего (" & dvData.Count & "):"))
        sbTable.Append("</table>" & vbCrLf)

        ' The chart table is built only when at least one bar was added.
        Dim sChart As String = IIf(sbChart.Length > 0, "<table class=""Chart"" cellspacing=""0"" cellpadding=""2"">" & vbCrLf & sbChart.ToString() & "</table>" & vbCrLf, "")
        Dim sReport As String = IIf(bPrintFilters And Trim(sFilters) > "", "<p>Отбор: " & HttpUtility.HtmlEncode(sFilters) & "</p>" & vbCrLf, "") &
            IIf(bChartAtFirst, sChart, "") & sbTable.ToString() & IIf(bChartAtEnd, sChart, "")

        If sStyles = "" Then sStyles = GetDefaultStyleDefinition()
        ' Style text without a <style tag is wrapped in one.
        If Not sStyles Like "*<style*" Then sStyles = "<style type=""text/css"">" & vbCrLf & sStyles & vbCrLf & "</style>" & vbCrLf
        If sTemplateHtml = "" And sTemplate > "" Then
            ' A bare file name is looked up in the templates folder.
            If IsShortFileName(sTemplate) Then sTemplate = GetTemplatesFolder() & sTemplate
            If Not FileExists(sTemplate) Then Return "ОШИБКА: Файл-шаблон """ & sTemplate & """ не найден!"
            sTemplateHtml = IO.File.ReadAllText(sTemplate)
        End If
        If sTemplateHtml = "" Then sTemplateHtml = "<html>" & vbCrLf & "<head>" & vbCrLf & "<meta http-equiv=""Content-Type"" content=""text/html; charset=utf-8"" />" & vbCrLf & "<title>[ReportTitle]</title>" & vbCrLf & "</head>" & vbCrLf & "<body>" & vbCrLf & "<h1>[ReportTitle]</h1>" & vbCrLf & "[Report]</body>" & vbCrLf & "</html>"
        ' The styles go before the first </head> only. A template with no head gets them at its
        ' very start.
        If Not sTemplateHtml Like "*</head>*" Then sTemplateHtml = sStyles & sTemplateHtml Else sTemplateHtml = Replace(sTemplateHtml, "</head>", sStyles & "</head>", 1, 1)
        ' The title is HTML-encoded. The report goes in as is, because its pieces were encoded
        ' while being built.
        Dim sHtml As String = Replace(Replace(sTemplateHtml, "[ReportTitle]", HttpUtility.HtmlEncode(sReportTitle)), "[Report]", sReport)

        If Trim(sTargetFile) = "" Then Return sHtml
        ' A bare target name is placed in the documents folder. The return value is then the full
        ' path that was written.
        If IsShortFileName(sTargetFile) Then sTargetFile = BuildPath(GetDocumentsFolder(), sTargetFile)
        IO.File.WriteAllText(sTargetFile, sHtml, Text.Encoding.UTF8)
        Return sTargetFile

EH:
        Return "ОШИБКА в ShowReportInHtml: " & Err.Description

    End Function

    ''' <summary>Имя столбца по имени поля или по его подписи; "" - если такого нет.</summary>
    Private Function ReportField(ByVal dtData As DataTable, ByVal sField As String) As String
        ' Brackets and surrounding spaces are stripped, so "[Сумма]" and "Сумма" name the same
        ' field.
        sField = Trim(RemoveBrackets(Trim(sField), "[", "]"))
        ' An exact column name wins over a caption. An empty name comes back as "" without a
        ' search.
        If sField = "" Or dtData.Columns.Contains(sField) Then Return sField
        For Each dcField As DataColumn In dtData.Columns
            ' The first column whose caption matches gives its real name.
            If dcField.Caption = sField Then Return dcField.ColumnName
        Next
        Return ""
    End Function

    Private Function SortByFields(ByVal dtData As DataTable, ByVal sSortExp As String) As String
        Dim asSort As New List(Of String)
        For Each sItem As String In Split(sSortExp, ",")
            ' DESC is detected on the upper-cased item, and the ASC/DESC suffix is removed before
            ' the field is looked up. For example, with Сумма a column name or caption, "Сумма
            ' desc, [Дата]" gives "[Сумма] DESC, [Дата]". Items naming no field are dropped.
            Dim bDesc As Boolean = UCase(Trim(sItem)) Like "* DESC"
            Dim sField As String = ReportField(dtData, RemoveEndSubstrs(RemoveEndSubstrs(Trim(sItem), False, " DESC", " desc"), False, " ASC", " asc"))
            If sField > "" Then asSort.Add(Brackets(sField) & IIf(bDesc, " DESC", ""))
        Next
        Return Join(asSort.ToArray(), ", ")
    End Function

    Private Function FilterValue(ByVal oValue As Object) As String
        ' DataColumn expressions need dates as #month/day/year#. The slashes are escaped so the
        ' current culture's date separator is not put in their place.
        If TypeOf oValue Is Date Then Return "#" & Format(oValue, "MM\/dd\/yyyy HH:mm:ss") & "#"
        ' CStr follows the current culture, which may write "1,5". The expression syntax needs
        ' "1.5", so commas become dots.
        If IsNumeric(oValue) And Not TypeOf oValue Is String Then Return Replace(CStr(oValue), ",", ".")
        ' Text is quoted, and each apostrophe is doubled so it stays inside the literal.
        Return "'" & Replace(CStr(oValue), "'", "''") & "'"
    End Function

    Private Function FormatReportValue(ByVal dcField As DataColumn, ByVal oValue As Object) As String
        If IsDBNull(oValue) Then Return ""
        ' The display format comes from the column's "Format" extended property. A null cell shows
        ' as empty.
        Return MyFormat(oValue, TranslateFormatInEng(ReadExtendedProperty(dcField, "Format", False)), dcField.DataType.Name)
    End Function

    ''' <summary>Итоги "Поле|Операция~..." по записям отбора sFilter в строку таблицы.</summary>
    Private Function TotalsRow(ByVal dtData As DataTable, ByVal asFields As List(Of String), ByVal sTotals As String, ByVal sFilter As String, ByVal sClass As String, ByVal sLabel As String) As String
        Dim dicTotals As New Dictionary(Of String, String)
        Dim sField As String, sValue As String
        ' Without totals no row is written at all, not even the label.
        If Trim(sTotals) = "" Then Return ""
        ' ";" and "~" both separate items. The part before "|" names the field, and the part after
        ' it names the operation.
        For Each sItem As String In Split(Replace(sTotals, ";", "~"), "~")
            sField = ReportField(dtData, BeforeSubstr(sItem, "|", False, 1, True, True, False, 0))
            If sField > "" Then
                ' For example, "Сумма|AVG" within a group becomes Compute("AVG([Сумма])", "[Город]
                ' = 'Омск'"). Items naming no field are skipped.
                sValue = FormatReportValue(dtData.Columns(sField), dtData.Compute(GroupOperation(AfterSubstr(sItem, "|", False, 1, False, False, 1, 0)) & "(" & Brackets(sField) & ")", sFilter))
                ' Several totals on one field are stacked in its cell with line breaks, each value
                ' encoded.
                dicTotals(sField) = If(dicTotals.ContainsKey(sField), dicTotals(sField) & "<br />", "") & HttpUtility.HtmlEncode(sValue)
            End If
        Next
        Dim sRow As String = "<tr class=""" & sClass & """>"
        For i As Integer = 0 To asFields.Count - 1
            ' The label goes in the first column only when that column carries no total of its
            ' own.
            sRow = sRow & "<td" & GetAlignByFieldType(dtData.Columns(asFields(i)).DataType.Name) & ">" & If(dicTotals.ContainsKey(asFields(i)), dicTotals(asFields(i)), IIf(i = 0, HttpUtility.HtmlEncode(sLabel), "")) & "</td>"
        Next
        Return sRow & "</tr>" & vbCrLf
    End Function

    Private Function GroupOperation(ByVal sOperation As String) As String
        Select Case Trim(sOperation)
            Case "AVG", "Среднее арифметическое" : Return "AVG"
            Case "MIN", "Минимальное значение" : Return "MIN"
            Case "MAX", "Максимальное значение" : Return "MAX"
            Case "COUNT", "Общее количество" : Return "COUNT"
            ' Anything not listed above, including an empty operation, becomes SUM.
            Case Else : Return "SUM"
        End Select
    End Function

    ''' <summary>Полосы диаграммы: по записи drRow или (без нее) по сумме записей отбора sFilter.</summary>
    Private Sub AddChartBars(ByVal sbChart As Text.StringBuilder, ByVal dtData As DataTable, ByVal sChartFields As String, ByVal sFilter As String, ByVal sLabel As String, Optional ByVal drRow As DataRow = Nothing)
        Dim sField As String, dValue As Double, dMax As Double, iBar As Integer
        ' Items are split the same way as totals, and any "|operation" part is ignored here.
        For Each sItem As String In Split(Replace(sChartFields, "~", ";"), ";")
            sField = ReportField(dtData, BeforeSubstr(sItem, "|", False, 1, True, True, False, 0))
            If sField > "" Then
                ' Val reads only "." as a decimal point, so commas are replaced first. A null cell
                ' gives "" and so 0.
                dValue = Val(Replace(CStr(If(drRow Is Nothing, dtData.Compute("SUM(" & Brackets(sField) & ")", sFilter), drRow(sField)) & ""), ",", "."))
                ' A record's bar is measured against the largest record, a group's against the whole sum.
                dMax = Val(Replace(CStr(dtData.Compute(IIf(drRow Is Nothing And sFilter > "", "SUM", "MAX") & "(" & Brackets(sField) & ")", "") & ""), ",", "."))
                ' The bar number picks a CSS class per field in list order: ChartBar, ChartBar2,
                ' ChartBar3 and so on.
                iBar += 1
                ' The width is value / maximum × 300 pixels, with negative values drawn as 0. A
                ' value of 50 against a maximum of 200 gives 75px; a maximum of 0 or less gives
                ' 0px.
                sbChart.Append("<tr><td>" & HttpUtility.HtmlEncode(sLabel & " - " & dtData.Columns(sField).Caption) & "</td><td><div class=""ChartBar" & IIf(iBar > 1, CStr(iBar), "") & """ style=""width: " & CInt(IIf(dMax > 0, Max(dValue, 0) / dMax * 300, 0)) & "px;"">&nbsp;</div></td><td align=""right"">" & HttpUtility.HtmlEncode(FormatReportValue(dtData.Columns(sField), dValue)) & "</td></tr>" & vbCrLf)
            End If
        Next
    End Sub

    ''' <summary>Сохраняет XML формы отчета в tblSettings (новый отчет - под новым именем ReportN) и обновляет меню отчетов.</summary>
    Public Function SaveReport(ByVal sReportName As String, ByVal sFormXml As String, ByVal sUserIdOrRole As String) As String

        ' Any failure returns error text in place of the report name.
        On Error GoTo EH

        If sReportName = "" Then sReportName = GetNewReportName()
        ' The form's XML is stored as the setting's value under the report name.
        CDb.WriteDbSetting(sReportName, sFormXml)
        ' The menu is rebuilt so that the saved report appears in it.
        CMenu.GetMenuString(sUserIdOrRole)
        CMenu.RefreshReportsMenu(sUserIdOrRole)

        ' The name actually used is returned, so the caller learns a newly made ReportN.
        Return sReportName

EH:
        Return "ОШИБКА сохранения отчета: " & Err.Description

    End Function

    ''' <summary>Удаляет отчет с названием sReportTitle (или с именем ReportN) и обновляет меню отчетов.</summary>
    Public Function DeleteReport(ByVal sUserIdOrRole As String, ByVal sReportTitle As String) As String

        On Error GoTo EH

        Dim nAffected As Integer
        ' A report matches by its title or by its name. Every match is deleted, so reports sharing
        ' a title all go.
        For Each drReport As DataRow In CDb.GetColOfReports().Rows
            If drReport("ReportTitle") = sReportTitle Or drReport("ReportName") = sReportTitle Then
                ' The delete is parameterized by the stored report name, whatever text was passed
                ' in.
                Dim oCmd As New OleDbCommand("DELETE FROM tblSettings WHERE SettingName = ?", CDb.Con())
                oCmd.Parameters.AddWithValue("?", drReport("ReportName"))
                nAffected += oCmd.ExecuteNonQuery()
            End If
        Next
        ' If no row was deleted, the report counts as not found and the menu is left untouched.
        If nAffected = 0 Then Return "ОШИБКА: Отчет """ & sReportTitle & """ не найден!"

        CMenu.GetMenuString(sUserIdOrRole)
        CMenu.RefreshReportsMenu(sUserIdOrRole)

        ' "1" marks success. Every failure is returned as text starting with "ОШИБКА".
        Return "1"

EH:
        Return "ОШИБКА удаления отчета: " & Err.Description

    End Function

End Module
