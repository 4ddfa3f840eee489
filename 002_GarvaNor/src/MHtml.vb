Imports System.Web

''' <summary>
''' Builds HTML markup as strings for tabbed sub-table panels, sortable data grids, select elements
''' and picture tabs, drawing on DataSet/DataTable contents, column and table extended properties,
''' and values held in the ASP.NET session.
''' </summary>
Public Module MHtml
    ''' <summary>
    ''' This is the same text that the functions below write inline where a table has no rows.
    ''' </summary>
    Public Const NOROWS_MESSAGE As String = "Нет записей"
    ''' <summary>
    ''' sSubTables is a "~"-separated list of entries, and each entry is "|"-separated: part 0 is
    ''' the table name in dsSorce, part 1 the relation, part 2 the bound field and part 4 the
    ''' main-record field name. The function first emits a strip of tab headers and then one content
    ''' panel per entry. iTabIndex is the 1-based number of the visible tab. A blank sSubTables
    ''' returns "".
    ''' </summary>
    Public Function GetSubTablesHtml(ByVal dsSorce As DataSet _
                                     , ByVal sSubTables As String _
                                     , ByVal sMainRecord As String _
                                     , ByVal sMainGridID As String _
                                     , Optional ByVal iTabIndex As Integer = 1 _
                                     , Optional ByVal bFormReadOnly As Boolean = False) As String
        ' A failing statement, such as an entry with fewer than five "|" parts or a table name not
        ' found in dsSorce, is skipped and execution goes on with the next line, so a bad entry
        ' yields partial markup instead of an exception.
        On Error Resume Next
        '-------------------------------------------------------------------------------------------
        '-------------------------------------------------------------------------------------------
        Dim a_sSubTable() As String
        Dim sSubTable As String
        Dim a_sSubTableParams() As String
        Dim dtSorce As DataTable
        Dim iRowsCount As Integer

        Dim sResult As String
        Dim sTableName As String
        Dim sRelation As String
        Dim sMainField As String
        Dim sBoundField As String
        Dim sSubTableCaption As String
        Dim sSubTableDesc As String
        Dim sFieldCaptions As String
        Dim sBoundFieldCaption As String
        Dim sKeyField As String
        Dim sDisabled As String
        Dim sHTML As String = ""
        Dim sCssClass As String
        Dim sHrefParams As String

        Dim sSubTabsHtml As String
        Dim sSubTabsContentHtml As String
        Dim sTab As String
        Dim sContent As String
        Dim sSubTableSort As String
        Dim sSubTotalsLine As String
        '-------------------------------------------------------------------------------------------
        If Trim(sSubTables) = "" Then Return ""

        ' From here the tab index is used 1-based: the 0-based loop position i is the active tab
        ' when i = iTabIndex - 1.
        iTabIndex = fNoLess(iTabIndex, 1)
        a_sSubTable = Split(sSubTables, "~")

        ' The hidden input carries the active tab number inside the form, so it is posted back
        ' with every submit.
        sSubTabsHtml = "<input type=""hidden"" id=""hidSubTableTab"" name=""hidSubTableTab"" value=""" & iTabIndex & """ />" + vbCr

        sSubTabsHtml += "<div class=""CTabbedBox"">" + vbCr
        sSubTabsHtml += "<div class=""CTabbedArea"">" + vbCr
        sSubTabsHtml += "<ul id=""Tabs"" class=""CTabs"">" + vbCr
        ' This first pass emits only the tab headers, using the TableCaption extended property as
        ' link text. For example, two entries with iTabIndex = 2 give links Tab1 and Tab2, and
        ' only Tab2 gets class "active".
        For i = 0 To UBound(a_sSubTable)
            a_sSubTableParams = Split(a_sSubTable(i), "|")
            sTableName = a_sSubTableParams(0)
            dtSorce = dsSorce.Tables(sTableName)
            sSubTableCaption = ReadExtendedProperty(dtSorce, "TableCaption")

            sSubTableDesc = ReadExtendedProperty(dtSorce, "TableDescription")

            sSubTabsHtml += "<li><a id=""Tab" & i + 1 & """ href=""javascript:SetTab(" & i + 1 & ");""" _
                         & IIf(i = iTabIndex - 1, " class=""active""", "") & ">" _
                         & sSubTableCaption & "</a></li>" & vbCr
        Next

        sSubTabsHtml += "</ul>" + vbCr

        sHTML += sSubTabsHtml

        ' The second pass builds one panel per entry. Every variable is cleared first so that,
        ' under On Error Resume Next, a read that fails leaves "" and not the previous sub-table's
        ' value.
        For i = 0 To UBound(a_sSubTable)
            dtSorce = Nothing
            sSubTable = ""
            sTableName = ""
            sRelation = ""
            sMainField = ""

            sSubTableCaption = ""
            sSubTableDesc = ""
            sBoundField = ""
            sFieldCaptions = ""

            sBoundFieldCaption = ""
            sKeyField = ""
            sSubTableSort = ""
            sSubTotalsLine = ""
            sSubTabsContentHtml = ""

            sSubTable = a_sSubTable(i)
            a_sSubTableParams = Split(sSubTable, "|")
            sTableName = a_sSubTableParams(0)
            sRelation = TranslateRelationshipInEng(a_sSubTableParams(1))

            ' If the BoundField extended property is read successfully below, it replaces this
            ' value taken from the entry.
            sBoundField = a_sSubTableParams(2)
            sMainField = a_sSubTableParams(4)
            ' sMainRecord holds "Field:value" pairs separated by "|". The text after "Field:" is
            ' taken and then cut at the next "|", so a record "ID:42|Name:X" with field ID yields
            ' 42.
            sMainField = AfterSubstr(sMainRecord, sMainField & ":", , , , , 1)
            sMainField = BeforeSubstr(sMainField, "|", , 1, , True)

            dtSorce = dsSorce.Tables(sTableName)
            sSubTableCaption = ReadExtendedProperty(dtSorce, "TableCaption")
            sSubTableDesc = ReadExtendedProperty(dtSorce, "TableDescription")
            sBoundField = ReadExtendedProperty(dtSorce, "BoundField")
            sFieldCaptions = ReadExtendedProperty(dtSorce, "FieldCaptions")
            sKeyField = ReadExtendedProperty(dtSorce, "KeyField")
            sSubTableSort = ReadExtendedProperty(dtSorce, "SubTableSort")
            sSubTotalsLine = ReadExtendedProperty(dtSorce, "TotalsLine")

            ' With bReturnEmptyIfNoRows left at its default of True, an empty table gives "" here,
            ' and the panel shows the gray no-rows message below in place of a grid.
            sSubTabsContentHtml = GetTableHtmlByDataTable(dtSorce, sFieldCaptions, , sMainGridID, sSubTableSort, sSubTotalsLine, "CSubGrid")
            ' Only the opening table tag is changed, gaining a tabIndex equal to the 0-based
            ' position of the sub-table.
            sSubTabsContentHtml = ReplaceStartSubstr(sSubTabsContentHtml, "<table ", "<table tabIndex=""" & i & """ ")

            iRowsCount = 0
            ' A missing table leaves the count at 0, so the description row and the Edit/Delete
            ' buttons are not emitted.
            If dtSorce IsNot Nothing Then iRowsCount = dtSorce.Rows.Count

            ' Panel ids Content1, Content2… line up with tab ids Tab1, Tab2…; every panel except
            ' the active one starts hidden with display:none.
            sHTML += "<div id=""Content" & i + 1 & """ class=""CContent""" _
                  & IIf(i = iTabIndex - 1, "", " style=""display: none;""") & ">" & vbCr

            sHTML += "<table border=""0"" id=""tblNameAndDesc"">" + vbCr

            ' The description and the "всего N" record count appear only when the table has rows.
            If iRowsCount > 0 Then

                sHTML += "<tr>" + vbCr

                sHTML += "<td align=""left"" valign=""top"" class=""CTableDescription"">" & sSubTableDesc & "</td>" + vbCr

                sHTML += "<td align=""right"" valign=""top"" class=""CRecordCount"">всего " & iRowsCount & "</td>" + vbCr

                sHTML += "</tr>" + vbCr
            End If

            sHTML += "<tr>" + vbCr

            sHTML += "<td colspan=""9"">" + vbCr

            ' For strings, the > "" comparison is a non-empty test.
            If sSubTabsContentHtml > "" Then
                sHTML += vbCr & sSubTabsContentHtml & vbCr
            Else
                sHTML += "<div style=""color:Gray;"">Нет записей</div>" + vbCr
            End If

            sHTML += "</td>" + vbCr

            sHTML += "</tr>" + vbCr

            sHTML += "<tr>" + vbCr
            sHTML += "<td colspan=""9"" style=""padding-top: 6px;"">" + vbCr

            ' The five values are joined with "|", so the receiving side splits them by position.
            ' Only the main field value is encoded: first for a JavaScript string literal, then
            ' for an HTML attribute, because it ends up inside a quoted JS argument within an
            ' onclick attribute.
            sHrefParams = sTableName & "|" _
                        & sSubTableCaption & "|" _
                        & sKeyField & "|" _
                        & sBoundField & "|" _
                        & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(sMainField))

            ' A read-only form disables all three buttons, which share this attribute string.
            sDisabled = IIf(bFormReadOnly, " disabled=""disabled""", "")

            sHTML += "<input type=""button"" id=""btnSubTable" & i & "Add"" " _
                  & "value=""Добавить"" class=""CSubTableAddButton""" & sDisabled

            ' Add posts back through the ASP.NET WebForms __doPostBack function, with the main
            ' grid as the event target and "SubTableAdd_" followed by the joined parameters as the
            ' argument.
            sHTML += " onclick=""__doPostBack('" & sMainGridID _
                  & "','SubTableAdd_" & sHrefParams & "');"" />" + vbCr

            ' Edit and Delete exist only when there are rows to act on. They call client-side
            ' functions directly rather than posting back.
            If iRowsCount > 0 Then

                sHTML += "<input type=""button"" id=""btnSubTable" & i & "Edit"" " _
                      & "value=""Изменить"" class=""CSubTableEditButton""" & sDisabled

                sHTML += " onclick=""SubTableEdit('" & sTableName _
                      & "', '" & sHrefParams & "')"" />" + vbCr

                sHTML += "<input type=""button"" id=""btnSubTable" & i & "Delete"" " _
                      & "value=""Удалить"" class=""CSubTableDeleteButton""" & sDisabled

                sHTML += " onclick=""SubTableDelete('" & sTableName _
                      & "', '" & sSubTableCaption & "')"" />" + vbCr
            End If

            sHTML += "</td>" + vbCr
            sHTML += "</tr>" + vbCr
            sHTML += "</table>" + vbCr

            sHTML += "</div>" + vbCr

        Next

        ' These two closing tags match the CTabbedBox and CTabbedArea divs opened with the tab
        ' strip.
        sHTML += "</div>" 'class="CTabbedArea">
        sHTML += "</div>" 'class="CTabbedBox">

        Return sHTML

    End Function
    ''' <summary>
    ''' This renders a DataTable as an HTML table: a header row of sort links, one row per data row,
    ''' and an optional footer of totals. sFieldCaptions is "Field=Caption|Field=Caption", sSort is
    ''' a column name optionally followed by " DESC", and sTotalsLine is "Field=value~Field=value".
    ''' It returns "" when the table is Nothing or has no columns, and also when it has no rows
    ''' unless bReturnEmptyIfNoRows is False.
    ''' </summary>
    Public Function GetTableHtmlByDataTable(ByVal dtSource As DataTable _
                                            , ByVal sFieldCaptions As String _
                                            , Optional ByVal bReturnEmptyIfNoRows As Boolean = True _
                                            , Optional ByVal sMainGridID As String = "" _
                                            , Optional ByVal sSort As String = "" _
                                            , Optional ByVal sTotalsLine As String = "" _
                                            , Optional ByVal sCssClass As String = "CGrid") As String

        Dim iColsCount As Integer
        Dim iRowsCount As Integer

        Dim sHTML As String
        Dim sHead As String = ""
        Dim sTitle As String
        Dim sWidth As String

        Dim i As Integer = 0
        Dim j As Integer
        Dim iPosition As Integer
        Dim iRowIndex As Integer

        Dim sArrayItem As String
        Dim sRowData As String = ""

        Dim sTableName As String
        Dim sFieldName As String
        Dim sFieldCaption As String
        Dim sDataType As String
        Dim sAlign As String

        Dim sColorize As String
        Dim sFormat As String
        Dim sValue As String
        Dim sConditionColorize As String
        Dim bNumberType As Boolean
        Dim sSortTerms() As String
        Dim sArrowImageName As String
        Dim sOnMouseOver As String
        Dim bConfidential As Boolean
        Dim bIsCalcField As Boolean
        Dim sSessionKey As String
        Dim sCss As String
        Dim sTotalsSummary() As String
        '===========================================================================================
        If dtSource Is Nothing OrElse dtSource.Columns.Count = 0 Then Return ""

        iRowsCount = dtSource.Rows.Count

        If bReturnEmptyIfNoRows AndAlso iRowsCount = 0 Then Return ""

        sTableName = dtSource.TableName

        ' The table id equals the DataTable name, which is the same name the sort postbacks send
        ' back.
        sHTML = "<table id=""" & sTableName _
              & """ border=""1"" cellspacing=""0"" cellpadding=""3"" class=""" & sCssClass & """"
        sHTML += " style=""border: silver 2px solid;border-collapse:collapse;"">" + vbCr

        ' The header pass also builds sHead, which is passed later to DoColorizeForTD together
        ' with each row.
        For j = 0 To dtSource.Columns.Count - 1

            sFieldName = ""
            sFieldCaption = ""
            sDataType = ""
            sValue = ""
            bConfidential = False

            sFieldName = dtSource.Columns(j).ColumnName
            ' Wrapping the list in "|" lets the first and last pairs match the same "|Field=" …
            ' "|" pattern. For example, "Qty=Quantity|Price=Cost" with column Price becomes
            ' "|Qty=Quantity|Price=Cost|" and yields "Cost".
            sFieldCaption = AfterAndBeforeSubstr("|" & sFieldCaptions & "|", "|" & sFieldName & "=", "|", True)
            sDataType = dtSource.Columns(j).DataType.Name

            ' i counts columns from 0, so each item records the column position. For example:
            ' "Price|Decimal|1|Cost".
            sArrayItem = sFieldName & "|" & sDataType & "|" & i & "|" & sFieldCaption
            ' A "~" is placed before every item except the first.
            sHead = IIf(sHead > "", sHead & "~", "") & sArrayItem
            i = i + 1

            ' Removing a trailing " DESC" from sSort gives the sorted column's name. That header
            ' cell gets nowrap and an arrow image, SortDes.gif when sSort ends in " DESC" and
            ' SortAsc.gif otherwise. Every header links to a "SubTableSort_Table|Field" postback.
            ' A header shows its caption, or the column name when no caption is given.
            If sFieldName = RemoveAllEndSubstrs(sSort, False, " DESC") Then
                sRowData += "<td nowrap" & GetAlignByFieldType(sDataType) & ">"

                sRowData += "<a href=""javascript: //"" onclick=""__doPostBack('" & sMainGridID _
                      & "','SubTableSort_" & sTableName & "|" & sFieldName & "')"">" _
                      & IIf(sFieldCaption > "", sFieldCaption, sFieldName) & "</a>"

                sRowData += "&nbsp;<img src=""" & IIf(sSort Like "* DESC", "Images/SortDes.gif", "Images/SortAsc.gif") & """ border=""0"" />"

                sRowData += "</td>" + vbCr
            Else

                sRowData += "<td" & GetAlignByFieldType(sDataType) & ">"
                sRowData += "<a href=""javascript: //"" onclick=""__doPostBack('" & sMainGridID _
                      & "','SubTableSort_" & sTableName & "|" & sFieldName & "')"">" _
                      & IIf(sFieldCaption > "", sFieldCaption, sFieldName) & "</a>"

                sRowData += "</td>" + vbCr
            End If

        Next 'field

        sHTML += "<tr style=""background-color:Gainsboro;"">" + vbCr + sRowData + "</tr>" + vbCr

        iRowsCount = dtSource.Rows.Count

        ' With zero rows the upper bound is held at 0 instead of -1, so the loop runs once. That
        ' pass emits the single no-rows row, which is reached only when bReturnEmptyIfNoRows is
        ' False.
        For iRowIndex = 0 To fNoLess(iRowsCount - 1, 0) 'row

            sRowData = ""

            For j = 0 To dtSource.Columns.Count - 1

                sFieldName = ""
                sDataType = ""
                bConfidential = False
                sValue = ""
                sConditionColorize = ""
                sAlign = ""
                sFormat = ""
                sSessionKey = ""

                sFieldName = dtSource.Columns(j).ColumnName
                sFieldCaption = AfterAndBeforeSubstr("|" & sFieldCaptions & "|", "|" & sFieldName & "=", "|", True)
                sDataType = dtSource.Columns(j).DataType.Name

                bIsCalcField = IsCalcField(sFieldName)

                sAlign = GetAlignByFieldType(sDataType)
                ' A column whose Confidential extended property is true shows "*****" in place of
                ' its value.
                bConfidential = CBoolPS(ReadExtendedProperty(dtSource.Columns(j), "Confidential"))

                If sFieldName Like "Kubatura*" Then
                    Debug.Assert(True)
                End If
                If sFieldName Like "*Date" Then
                    Debug.Assert(True)
                End If

                ' In the zero-row pass, only the first column gets the centered message. Later
                ' steps give that cell colSpan 99 and leave the column loop after it.
                If iRowsCount = 0 Then
                    If j = 0 Then
                        sValue = "<b><div style=""color:Gray;"">Нет записей</div></b>" + vbCr
                        sAlign = " align=""center"""
                    End If
                Else

                    If bConfidential Then
                        sValue = "*****"
                    Else

                        sValue = dtSource.Rows(iRowIndex)(j).ToString()

                        ' The format is looked up in order. A session value under
                        ' "Table.Field.Format" comes first. Otherwise the column's Format extended
                        ' property is used, and a format starting with "### " is discarded.
                        sSessionKey = sTableName & "." & sFieldName & ".Format"

                        sFormat = HttpContext.Current.Session(sSessionKey)

                        If sFormat = "" Then
                            sFormat = TranslateFormatInEng(ReadExtendedProperty(dtSource.Columns(j), "Format"))
                            If StartsWith(sFormat, "### ") Then
                                Debug.Assert(True)
                                sFormat = ""
                            End If
                        End If

                        ' A date/time column with no format falls back by name: a name ending in
                        ' Date gets dd.MM.yyyy, a name ending in Time gets dd.MM.yyyy HH:mm, and
                        ' any other name stays unformatted.
                        If DateTimeFieldType(sDataType) Then
                            If sFormat = "" Then
                                If EndsWith(sFieldName, "Date") Then
                                    sFormat = "dd.MM.yyyy"
                                ElseIf EndsWith(sFieldName, "Time") Then
                                    sFormat = "dd.MM.yyyy HH:mm"
                                End If

                            End If
                        End If

                        ' And binds tighter than Or, so the test is (format and value both
                        ' non-empty) Or Boolean. Boolean values therefore always pass through
                        ' MyFormat, even with no format.
                        If sFormat > "" And sValue > "" Or sDataType = "Boolean" Then
                            sValue = MyFormat(sValue, sFormat, sDataType)
                        End If

                        ' Only String and Char values are HTML-encoded. Formatted numbers, dates
                        ' and Booleans go into the cell as MyFormat returns them.
                        If sDataType = "String" OrElse sDataType = "Char" Then
                            sValue = HttpUtility.HtmlEncode(sValue)
                        End If
                    End If
                End If

                'КРАСИЛКИ
                sColorize = HttpContext.Current.Session(sTableName & ".Colorize")

                ' The colour rules come from the session key "Table.Colorize". DoColorizeForTD
                ' receives the rules, the header list and the current row, and its result is
                ' wrapped in a Style attribute. The step is skipped when there are no rows, since
                ' then no row exists to test.
                If sColorize > "" AndAlso iRowsCount > 0 Then

                    sConditionColorize = DoColorizeForTD(sColorize, sHead, dtSource.Rows(iRowIndex))

                    sConditionColorize = "Style='" & sConditionColorize & "'"

                End If

                ' Columns that IsCalcField reports as calculated get the CCalcField class.
                sRowData += "<td" & sAlign & IIf(bIsCalcField, " class=""CCalcField""", "")

                If sConditionColorize > "" Then
                    sRowData += " " & sConditionColorize
                End If

                If iRowsCount = 0 And j = 0 Then
                    sRowData += " colSpan=""99"""
                End If
                sRowData += ">"

                ' An empty value is written as a non-breaking space, so the cell is never left
                ' with no content.
                sRowData = sRowData & IIf(sValue > "", sValue, "&nbsp;") & "</td>" + vbCr

                If iRowsCount = 0 And j = 0 Then
                    Exit For
                End If

            Next 'field

            If sRowData > "" Then
                ' Double-clicking a data row calls the client function TrDblClick with the row
                ' element.
                sRowData = "<tr ondblclick=""TrDblClick(this)"">" + vbCr + sRowData + "</tr>"
                sHTML += sRowData + vbCr
            End If

        Next 'row

        '---------------------------
        If sTotalsLine > "" Then

            ' The footer is built only when sTotalsLine is non-empty, and it has one cell per
            ' column. Columns without a totals entry get an empty cell with no alignment, because
            ' their data type stays "".
            sRowData = ""

            For j = 0 To dtSource.Columns.Count - 1 'summary

                sFieldName = ""
                sDataType = ""
                sValue = ""
                sFormat = ""

                sFieldName = dtSource.Columns(j).ColumnName

                ' Putting "~" in front lets the first entry match the "*~Field=*" pattern too. For
                ' example, "Qty=10~Price=99.5" matches Price, and the value between "~Price=" and
                ' the next "~" is "99.5".
                If "~" & sTotalsLine Like "*~" & sFieldName & "=*" Then

                    sDataType = dtSource.Columns(j).DataType.Name

                    sValue = AfterAndBeforeSubstr("~" & sTotalsLine & "~", "~" & sFieldName & "=", "~", True, , , True)

                    ' Totals use only the column's Format extended property, not the session
                    ' override applied to data cells.
                    sFormat = ReadExtendedProperty(dtSource.Columns(j), "Format")
                    sFormat = TranslateFormatInEng(sFormat)

                    If StartsWith(sFormat, "### ") Then
                        Debug.Assert(True)
                        sFormat = ""
                    End If

                    If sFormat > "" And sValue > "" Then

                        If sFieldName Like "Kubatura*" Then
                            Debug.Assert(True)
                        End If

                        sValue = MyFormat(sValue, sFormat, sDataType)

                        If sDataType = "Boolean" Then
                            sValue = MyFormat(sValue, sFormat, sDataType)
                        End If

                    End If

                End If

                sRowData += "<td" & GetAlignByFieldType(sDataType) _
                          & " class=""CGridFooter"">" _
                          & IIf(sValue > "", sValue, "&nbsp;") & "</td>" + vbCr

            Next 'summary

            If sRowData > "" Then
                sHTML = sHTML & "<tr>" + vbCr + sRowData + "</tr>" + vbCr
            End If

        End If

        sHTML = sHTML + "</table>" + vbCr

        Return sHTML

    End Function
    ''' <summary>
    ''' Each option is either "value|title" or plain text. An option is marked selected when its
    ''' value (or, for plain text, the text itself) equals sSelected. sDisabled is inserted as is,
    ''' so callers pass a full attribute such as ' disabled="disabled"' or "". A title attribute
    ''' appears only when sToolTip is non-empty.
    ''' </summary>
    Public Function GetHtmlForSelectElement(ByVal sName As String _
                                            , ByVal sSelected As String _
                                            , ByVal sCssClass As String _
                                            , ByVal sDisabled As String _
                                            , ByVal sToolTip As String _
                                            , ParamArray a_sOptions() As String) As String

        Dim i As Integer
        Dim sOption As String
        Dim sValue As String
        Dim sTitle As String
        Dim sHTML As String

        sHTML = "<select id=""" & sName & """ name=""" & sName _
              & """ class=""" & sCssClass & """" & sDisabled _
              & IIf(sToolTip > "", " title=""" & sToolTip & """", "") & ">" + vbCr

        For i = 0 To UBound(a_sOptions)

            sOption = a_sOptions(i)

            If sOption Like "*|*" Then
                ' Splitting at "|" turns "1|One" into value 1 and display text One.
                sValue = BeforeSubstr(sOption, "|")
                sTitle = AfterSubstr(sOption, "|")

                sHTML += "<option" & IIf(sValue = sSelected, " selected", "").ToString() & " value=""" _
                      & sValue & """>" & sTitle & "</option>" + vbCr
            Else
                sHTML += "<option" & IIf(sOption = sSelected, " selected", "").ToString() & ">" _
                      & sOption & "</option>" + vbCr
            End If
        Next

        sHTML += "</select>" + vbCr

        Return sHTML

    End Function

    ''' <summary>
    ''' The result is an attribute string with a leading space, meant to follow "&lt;td" directly.
    ''' Numeric types align right, Boolean centers, and every other type, including "", gets no
    ''' attribute.
    ''' </summary>
    Public Function GetAlignByFieldType(ByVal sFieldType As String) As String

        If sFieldType = "" Then Return ""

        Dim sAlign As String = ""

        If NumericFieldType(sFieldType) Then
            sAlign = " align=""right"""

        ElseIf sFieldType = "Boolean" Then
            sAlign = " align=""center"""

        End If

        Return sAlign

    End Function
    ''' <summary>
    ''' Gives the separator for appending a query parameter: "&amp;" when the URL already contains
    ''' "?", else "?". So "page.aspx?id=1" gives "&amp;", while "page.aspx" or an empty URL gives
    ''' "?".
    ''' </summary>
    Public Function GetJoinChar(ByVal sUrl As String) As Char
        Return IIf(sUrl > "" AndAlso sUrl.IndexOf("?"c) > -1, "&", "?")
    End Function
    ''' <summary>
    ''' Для нескольких блоков предназначен - у каждого из них своя вкладка
    ''' </summary>
    ''' <param name="iSelectedIndex">Индекс записи, из которой будем извлекать изображения</param>
    Public Function GetPicFieldsHtml(ByVal dtA As DataTable _
                                     , ByVal iSelectedIndex As Integer _
                                     , ByVal sPicFields As String _
                                     , ByVal sMainRecord As String _
                                     , ByVal sMainGridID As String _
                                     , Optional ByVal iTabIndex As Integer = 1) As String
        '-------------------------------------------------------------------------------------------
        '-------------------------------------------------------------------------------------------
        Dim a_sPicFields() As String
        Dim a_sPicFieldAndProps() As String

        Dim dtSorce As DataTable
        Dim iRowsCount As Integer

        Dim sMainFieldValue As String
        Dim sResult As String
        Dim sTableName As String
        Dim sRelation As String
        Dim sMainField As String
        Dim sBoundField As String
        Dim sSubTableCaption As String
        Dim sSubTableDesc As String
        Dim sFieldCaptions As String
        Dim sBoundFieldCaption As String
        Dim sKeyField As String
        Dim sDisabled As String
        Dim sHTML As String = ""
        Dim sCssClass As String
        Dim sHrefParams As String
        Dim sPicFld As String
        Dim sPropertiesAndValues As String
        Dim sOriginalFileName As String = ""
        Dim sImageFIlePath As String
        Dim sImageSRCForDemo As String
        Dim sAbsUrl As String
        Dim sDocumentsFolder As String
        Dim sImagesFolder As String
        Dim sStyle As String
        Dim sViewDimensions As String
        Dim sViewWidth As String
        Dim sViewHeight As String
        Dim sSubTabsHtml As String = ""
        Dim sSubTabsContentHtml As String
        Dim sTab As String
        Dim sContent As String
        Dim sSubTableSort As String
        Dim sSubTotalsLine As String
        Dim sFldName As String
        Dim objFldValue As Object
        Dim i As Integer, iBounded As Integer, j As Integer
        Dim sTempImageFileName As String
        Dim a_bPrepareHtml As Array
        Dim sTabTitle As String
        Dim bPrepareHtml As Boolean
        Dim sBoundFieldDataType As String = ""
        Dim sScalePictures As String
        Dim sPicturesWidth As String
        Dim sPicturesHeight As String
        Dim sPictureHtml As String = ""
        '-------------------------------------------------------------------------------------------
        sImagesFolder = HttpContext.Current.Session("ImagesFolder")

        ' The images folder path comes from the session. When it is missing it is created, and the
        ' path returned by CreateFolder replaces the session value for this call.
        If Not FolderExists(sImagesFolder) Then
            sImagesFolder = CreateFolder(sImagesFolder)
        End If

        sDocumentsFolder = HttpContext.Current.Session("DocumentsFolder")

        iTabIndex = fNoLess(iTabIndex, 1)

        ' sPicFields is "Field|Tab title~Field|Tab title". Each entry becomes one tab, showing the
        ' picture stored in that column of row iSelectedIndex in dtA.
        a_sPicFields = Split(sPicFields, "~")

        iRowsCount = dtA.Rows.Count
        Debug.Assert(iRowsCount > 0)

        If iRowsCount > 0 Then
            sMainFieldValue = dtA.Rows(iSelectedIndex)(0).ToString()
        End If

        ' This uses the same tab layout as GetSubTablesHtml, but with its own ids
        ' (hidPicFieldsTab, PicFieldTab, PicFieldContent), so both tab strips can share a page.
        sSubTabsHtml = "<input type=""hidden"" id=""hidPicFieldsTab"" name=""hidPicFieldsTab"" value=""" & iTabIndex & """ />" + vbCr

        sSubTabsHtml += "<div class=""CTabbedBox"">" + vbCr
        sSubTabsHtml += "<div class=""CTabbedArea"">" + vbCr
        sSubTabsHtml += "<ul id=""PicFieldsTabs"" class=""CTabs"">" + vbCr


        iBounded = UBound(a_sPicFields)
        For i = 0 To iBounded

            sFldName = BeforeSubstr(a_sPicFields(i), "|")
            sTabTitle = AfterSubstr(a_sPicFields(i), "|")

            sSubTabsHtml += "<li><a id=""PicFieldTab" & i + 1 & """ href=""javascript:SetPicFieldsTab(" & i + 1 & ");"""
            sSubTabsHtml += IIf(i = iTabIndex - 1, " class=""active""", "") & ">" + sTabTitle + "</a></li>"
            sSubTabsHtml += vbCr

        Next 'picfields

        sSubTabsHtml += "</ul>" + vbCr

        sHTML += sSubTabsHtml
        '======================================================================

        For i = 0 To iBounded
            sPicFld = ""
            sPictureHtml = ""
            bPrepareHtml = False
            sFldName = ""
            sTabTitle = ""
            sImageSRCForDemo = ""
            objFldValue = Nothing
            sStyle = ""

            sPicFld = a_sPicFields(i)

            sFldName = BeforeSubstr(sPicFld, "|")
            sTabTitle = AfterSubstr(sPicFld, "|")

            ' A field that is not a column of dtA leaves objFldValue as Nothing, and that tab then
            ' shows the no-picture text.
            If dtA.Columns.Contains(sFldName) Then
                objFldValue = dtA.Rows(iSelectedIndex)(sFldName)
                sBoundFieldDataType = TypeName(objFldValue)
            Else
                Debug.Assert(True)
            End If

            If objFldValue Is Nothing Then
                Debug.Assert(True)
            Else

                ' A database null means no picture is rendered for this tab.
                If IsDBNull(objFldValue) Then
                    bPrepareHtml = False
                Else

                    bPrepareHtml = True

                    ' A String value is treated as a file name inside the images folder. Any other
                    ' value is written out as bytes to a new file named "temp_" plus three random
                    ' characters plus ".jpg", so each render of a binary picture creates a new
                    ' file.
                    If sBoundFieldDataType = "String" Then

                        sOriginalFileName = CStr(objFldValue)

                        sImageFIlePath = BuildPath(sImagesFolder, sOriginalFileName)

                    Else
                        Debug.Assert(sBoundFieldDataType = "Byte()")

                        sOriginalFileName = "temp_" & GetRandomString(3) & ".jpg"

                        sImageFIlePath = BuildPath(sImagesFolder, sOriginalFileName)

                        FromArrayToFile(objFldValue, sImageFIlePath)

                    End If

                    ' Cutting the page URL at its last "/" leaves the page's directory. On a local
                    ' host with a port, the authority such as "localhost:5123" is replaced by
                    ' "localhost", which drops the port. The src path always ends in "/Images/"
                    ' plus the file name, whatever folder the session names.
                    sAbsUrl = HttpContext.Current.Request.Url.AbsoluteUri
                    sAbsUrl = BeforeSubstrRev(sAbsUrl, "/")
                    If HttpContext.Current.Request.Url.Authority Like "localhost:#*" Then
                        sAbsUrl = Replace(sAbsUrl, HttpContext.Current.Request.Url.Authority, "localhost")
                    End If
                    sImageSRCForDemo = sAbsUrl & "/Images/" & sOriginalFileName

                    ' If the folder still does not exist, the tab shows a red path-not-found
                    ' message instead of an img tag.
                    If FolderExists(sImagesFolder) Then

                        sScalePictures = HttpContext.Current.Session("ScalePictures")
                        sPicturesWidth = HttpContext.Current.Session("PicturesWidth")
                        sPicturesHeight = HttpContext.Current.Session("PicturesHeight")

                        sPictureHtml = "<img id=""img" & sFldName & """ src=""" & sImageSRCForDemo _
                                     & """ title=""" & sTabTitle & """ alt=""""" _
                                     & " border=""0"""

                        ' Scaling applies only when the session ScalePictures value is "1". A
                        ' width or height starting with a digit becomes a Width or Height
                        ' attribute. Anything else is taken as raw CSS and joined into one style
                        ' attribute without a separator, so the values must carry their own ";".
                        ' For example, width "200" and height "height:150px;" give Width="200"
                        ' style="height:150px;".
                        If sScalePictures = "1" Then

                            If sPicturesWidth > "" Or sPicturesHeight > "" Then
                                If sPicturesWidth > "" Then
                                    If Not sPicturesWidth Like "#*" Then
                                        sStyle = sPicturesWidth
                                    Else
                                        sPictureHtml = sPictureHtml & " Width=""" & sPicturesWidth & """"
                                    End If
                                End If

                                If sPicturesHeight > "" Then
                                    If Not sPicturesHeight Like "#*" Then
                                        sStyle += sPicturesHeight
                                    Else
                                        sPictureHtml = sPictureHtml & " Height=""" & sPicturesHeight & """"
                                    End If
                                End If

                                If sStyle > "" Then
                                    sStyle = " style=""" & sStyle & """"
                                    sPictureHtml = sPictureHtml & sStyle
                                End If

                            End If

                        End If

                        sPictureHtml = sPictureHtml & " />"
                    Else
                        sPictureHtml = "<div style=""color:Red;"">PATH NOT FOUND: " & sImagesFolder & "</div>"
                    End If

                End If

            End If

            sHTML += "<div id=""PicFieldContent" & i + 1 & """ class=""CContent""" _
                  & IIf(i = iTabIndex - 1, "", " style=""display: none;""") & ">" & vbCr

            sHTML += "<table border=""0"" id=""tblNameAndDesc"">" + vbCr

            sHTML += "<tr>" + vbCr

            sHTML += "<td>" + vbCr

            ' A picture is shown only when its markup was built and the field value was not null.
            ' Every other case shows the gray placeholder.
            If sPictureHtml > "" And bPrepareHtml Then
                sHTML += vbCr & sPictureHtml & vbCr
            Else
                sHTML += "<div style=""color:Gray;"">НЕТ КАРТИНКИ (set in EditForm)</div>" + vbCr
            End If

            sHTML += "</td>" + vbCr

            sHTML += "</tr>" + vbCr

            sHTML += "<tr>" + vbCr
            sHTML += "<td style=""padding-top: 6px;"">" + vbCr
            sHTML += "</td>" + vbCr
            sHTML += "</tr>" + vbCr
            sHTML += "</table>" + vbCr

            sHTML += "</div>" + vbCr

        Next

        ' These two closing tags match the CTabbedBox and CTabbedArea divs opened before the
        ' picture tab strip.
        sHTML += "</div>" 'class="CTabbedArea">
        sHTML += "</div>" 'class="CTabbedBox">

        Return sHTML
    End Function
End Module
