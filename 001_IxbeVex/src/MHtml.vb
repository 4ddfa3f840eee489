Imports System.Web
Imports IxbeVex.MArraysAndCollections
Imports IxbeVex.MDatasets
Imports IxbeVex.MFiles
Imports IxbeVex.MLocalization
Imports IxbeVex.MMisc
Imports IxbeVex.MNumbers
Imports IxbeVex.MSql
Imports IxbeVex.MStrings

''' <summary>
''' Builds HTML fragments as strings for server pages: tabbed sub-table panels, data grids with
''' sortable headers and a totals row, select elements, and tabbed picture panels. Per-table
''' formats, colour rules, image folders and picture sizes are read from the current HttpContext
''' session, so most members assume they run inside a request that has a session.
''' </summary>
Public Module MHtml

    ''' <summary>
    ''' Placeholder text shown in place of a grid when a table has no rows, both in the sub-table
    ''' panels and in the single placeholder row of an empty grid.
    ''' </summary>
    Public Const NOROWS_MESSAGE As String = "Нет записей"

    ''' <summary>
    ''' Создает HTML-показ табличных свойств "суб-таблиц" для редактируемой записи
    ''' </summary>
    ''' <param name="dsSorce">Не должен быть Nothing. Структура DataSet д.б. подготовлена полностью загрузкой таблиц с полной структурой полей</param>
    ''' <param name="sSubTables">Формат: ИмяТаблицы|Связь|ПолеСвязи|Описание|ПолеГлавнойЗаписи~...</param>
    ''' <param name="sMainRecord">Формат: Поле1:Знач1|Поле2:Знач2|..</param>
    ''' <param name="sMainGridID">--</param>
    ''' <param name="iTabIndex">Номер активной вкладки, не меньше 1</param>
    ''' <param name="bFormReadOnly">--</param>
    ''' <returns></returns>
    Public Function GetSubTablesHtml(ByVal dsSorce As DataSet, _
                                     ByVal sSubTables As String, _
                                     ByVal sMainRecord As String, _
                                     ByVal sMainGridID As String, _
                                     Optional ByVal iTabIndex As Integer = 1, _
                                     Optional ByVal bFormReadOnly As Boolean = False) _
                                    As String

        ' With On Error Resume Next, a missing table, an entry with too few '|' parts or a Nothing
        ' DataTable does not throw: the failing statement is skipped and the loop carries on, so
        ' bad input yields partial HTML rather than an exception.
        On Error Resume Next

        Dim aSubTables As String()
        Dim a As String()
        Dim dt As DataTable  ' В вызвавшем коде таблица д.б. заполнена всеми своими строками
        Dim iRowsCount As Integer
        Dim sBoundField As String
        Dim sReadOnly As String
        Dim sFieldCaptions As String
        Dim sSubTablesHtml As String = ""
        Dim sSubTableEntry As String
        Dim sMainRecordPart As String
        Dim sMainFieldValue As String
        Dim sNameAndBindVar As String
        Dim sRelationshipEng As String
        Dim sSubTableName As String
        Dim sKeyField As String
        Dim sSortString As String
        Dim sTableCaption As String
        Dim sTableDescription As String
        Dim sGridHtml As String
        Dim sTabsHtml As String
        Dim sTotalsLine As String

        ' A blank or whitespace-only spec returns an empty string, so no hidden field and no tab
        ' container are emitted.
        If Trim(sSubTables) = "" Then Return ""

        ' The active tab is 1-based, while the loop indexes below are 0-based, so entry i is
        ' active when i = iTabIndex - 1. For example, iTabIndex = 2 marks the second tab active
        ' and makes Content2 visible.
        iTabIndex = fNoLess(iTabIndex, 1)

        ' Имя табл | Связь | ИмяПоляСвязи | ОписаниеСаб-Табл. | ПолеГлавнойЗаписи
        aSubTables = Split(sSubTables, "~")

        ' The hidden field hidSubTableTab carries the active tab number to the page, so it can be
        ' posted back and the same tab restored on the next render.
        sTabsHtml = "<input type=""hidden"" id=""hidSubTableTab"" name=""hidSubTableTab"" value=""" & iTabIndex & """ />" & vbCr
        sTabsHtml = sTabsHtml & "<div class=""CTabbedBox"">" & vbCr
        sTabsHtml = sTabsHtml & "<div class=""CTabbedArea"">" & vbCr
        sTabsHtml = sTabsHtml & "<ul id=""Tabs"" class=""CTabs"">" & vbCr
        ' The first pass emits only the tab headers, using each table's TableCaption extended
        ' property. The second pass emits the content panels. Tab ids TabN and panel ids ContentN
        ' share the same 1-based N, which is the number passed to SetTab.
        For i As Integer = 0 To UBound(aSubTables)
            a = Split(aSubTables(i), "|")
            sSubTableName = a(0)
            dt = dsSorce.Tables(sSubTableName)
            sTableCaption = ReadExtendedProperty(dt, "TableCaption", False)
            sTableDescription = ReadExtendedProperty(dt, "TableDescription", False)
            sTabsHtml = sTabsHtml + "<li><a id=""Tab" & i + 1 & """ href=""javascript:SetTab(" & i + 1 & ");"""
            sTabsHtml = sTabsHtml + IIf(i = iTabIndex - 1, " class=""active""", "")
            sTabsHtml = sTabsHtml + ">" + sTableCaption + "</a></li>" & vbCr
        Next
        sTabsHtml = sTabsHtml + "</ul>" + vbCr

        sSubTablesHtml = sSubTablesHtml + sTabsHtml

        ' The second pass emits one CContent panel per entry, in the same order as the tab
        ' headers, so tab N always selects panel N.
        For i As Integer = 0 To UBound(aSubTables)
            ' Every per-entry variable is reset first. Under Resume Next a failing assignment
            ' leaves the old value in place, and without the reset a value from the previous
            ' sub-table would leak into this one.
            dt = Nothing
            sSubTableEntry = ""
            sSubTableName = ""
            sRelationshipEng = ""
            sMainRecordPart = ""
            sMainFieldValue = ""
            sTableCaption = ""
            sTableDescription = ""
            sBoundField = ""
            sFieldCaptions = ""
            sKeyField = ""
            sSortString = ""
            sTotalsLine = ""
            sReadOnly = ""
            iRowsCount = 0

            sSubTableEntry = aSubTables(i)     ' From SubTables
            a = Split(sSubTableEntry, "|")
            sSubTableName = a(0)
            sRelationshipEng = TranslateRelationshipInEng(a(1))
            sBoundField = a(2)
            sMainRecordPart = a(4)

            ' Pulls one value from the main record. With sMainRecord "ID:42|Name:X" and part "ID",
            ' the text after "ID:" is "42|Name:X", and the text before the next "|" is "42". The
            ' flags given to BeforeSubstr decide what is kept when the pair is last and no "|"
            ' follows.
            sMainFieldValue = AfterSubstr(sMainRecord, sMainRecordPart & ":", False, 1, False, False, 1, 0)
            sMainFieldValue = BeforeSubstr(sMainFieldValue, "|", False, 1, True, True, False, 0)

            ' DataSet.Tables returns Nothing for an unknown name. dt then stays Nothing, the
            ' property reads fail silently, and the row count below stays 0.
            dt = dsSorce.Tables(sSubTableName)
            sTableCaption = ReadExtendedProperty(dt, "TableCaption", False)
            sTableDescription = ReadExtendedProperty(dt, "TableDescription", False)
            sBoundField = ReadExtendedProperty(dt, "BoundField", False)

            sFieldCaptions = ReadExtendedProperty(dt, "FieldCaptions", False)
            sKeyField = ReadExtendedProperty(dt, "KeyField", False)
            sSortString = ReadExtendedProperty(dt, "SubTableSort", False)
            sTotalsLine = ReadExtendedProperty(dt, "TotalsLine", False)

            ' UNIQUE fields in the Grid table are: [GridName + SubTableName]
            sGridHtml = GetTableHtmlByDataTable(dt, _
                                                sFieldCaptions, _
                                                True, _
                                                sMainGridID, _
                                                sSortString, _
                                                sTotalsLine, _
                                                "CSubGrid")

            ' Adds a 0-based tabIndex, matching i, to the grid's opening tag. This depends on
            ' GetTableHtmlByDataTable starting its output with "<table ".
            sGridHtml = ReplaceStartSubstr(sGridHtml, "<table ", "<table tabIndex=""" & i & """ ", True)

            If (dt Is Nothing = False) Then
                iRowsCount = dt.Rows.Count
            End If

            ' Only the active panel is rendered visible; the others get display:none, and the
            ' client SetTab function switches between them.
            sSubTablesHtml = sSubTablesHtml + "<div id=""Content" & i + 1 & """ class=""CContent"""
            sSubTablesHtml = sSubTablesHtml + IIf(i = iTabIndex - 1, "", " style=""display: none;""") + ">" + vbCr

            sSubTablesHtml = sSubTablesHtml + "<table border=""0"" id=""tblNameAndDesc"">" & vbCr
            ' The description row and the "всего" row count appear only when the table has rows.
            If iRowsCount > 0 Then
                sSubTablesHtml = sSubTablesHtml + "<tr>" & vbCr
                sSubTablesHtml = sSubTablesHtml + "<td align=""left"" valign=""top"" class=""CTableDescription"">" & sTableDescription & "</td>" & vbCr
                sSubTablesHtml = sSubTablesHtml + "<td align=""right"" valign=""top"" class=""CRecordCount"">" + "всего " & iRowsCount & "</td>" & vbCr
                sSubTablesHtml = sSubTablesHtml + "</tr>" & vbCr
            End If
            sSubTablesHtml = sSubTablesHtml + "<tr>" & vbCr
            sSubTablesHtml = sSubTablesHtml + "<td colspan=""9"">" & vbCr
            If (sGridHtml > "") Then
                sSubTablesHtml = sSubTablesHtml + vbCr + sGridHtml + vbCr
            Else
                sSubTablesHtml = sSubTablesHtml + "<div style=""color:Gray;"">" & NOROWS_MESSAGE & "</div>" & vbCr
            End If
            sSubTablesHtml = sSubTablesHtml + "</td>" & vbCr
            sSubTablesHtml = sSubTablesHtml + "</tr>" & vbCr
            sSubTablesHtml = sSubTablesHtml + "<tr>" & vbCr
            sSubTablesHtml = sSubTablesHtml + "<td colspan=""9"" style=""padding-top: 6px;"">" & vbCr

            ' Builds the payload as name|caption|key field|bound field|main value. Only the main
            ' value comes from record data, so it is escaped in two steps: first as a JavaScript
            ' string, then as an HTML attribute. The browser decodes the attribute before the
            ' script parses the string, so the escaping must run in this order.
            sNameAndBindVar = sSubTableName + "|" + sTableCaption + "|" + sKeyField + "|" + sBoundField + "|" + HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(sMainFieldValue))
            ' A read-only form disables all three buttons. They are still rendered, so the page
            ' layout stays the same.
            sReadOnly = IIf(bFormReadOnly, " disabled=""disabled""", "")
            ' ReadOnly of Form: sub-table can be NOT edited
            sSubTablesHtml = sSubTablesHtml + "<input type=""button"" id=""btnSubTable" & i & "Add"" value=""Добавить"" class=""CSubTableAddButton""" & sReadOnly
            ' The Add button posts back with sMainGridID as the event target and "SubTableAdd_"
            ' plus the payload as the argument.
            sSubTablesHtml = sSubTablesHtml + " onclick=""__doPostBack('" & sMainGridID & "','SubTableAdd_" & sNameAndBindVar & "');"" />" & vbCr
            ' Edit and Delete make sense only with existing rows, so they are emitted only when
            ' the row count is above zero. They call the client functions SubTableEdit and
            ' SubTableDelete instead of posting back directly.
            If (iRowsCount > 0) Then
                sSubTablesHtml = sSubTablesHtml + "<input type=""button"" id=""btnSubTable" & i & "Edit"" value=""Изменить"" class=""CSubTableEditButton""" & sReadOnly
                sSubTablesHtml = sSubTablesHtml + " onclick=""SubTableEdit('" & sSubTableName & "', '" & sNameAndBindVar & "')"" />" & vbCr
                sSubTablesHtml = sSubTablesHtml + "<input type=""button"" id=""btnSubTable" & i & "Delete"" value=""Удалить"" class=""CSubTableDeleteButton""" & sReadOnly
                sSubTablesHtml = sSubTablesHtml + " onclick=""SubTableDelete('" & sSubTableName & "', '" & sTableCaption & "')"" />" & vbCr
            End If
            sSubTablesHtml = sSubTablesHtml + "</td>" & vbCr
            sSubTablesHtml = sSubTablesHtml + "</tr>" & vbCr
            sSubTablesHtml = sSubTablesHtml + "</table>" & vbCr

            sSubTablesHtml = sSubTablesHtml + "</div>" + vbCr
        Next

        ' Closes the CTabbedArea and CTabbedBox divs that were opened in the tabs header.
        sSubTablesHtml = sSubTablesHtml + "</div>"
        sSubTablesHtml = sSubTablesHtml + "</div>"

        Return sSubTablesHtml

    End Function


    ''' <summary>
    ''' Возвращает HTML-таблицу значений в строке переданного dtSource
    ''' </summary>
    ''' <param name="dtSource">Initialized and filled with rows DataTable</param>
    ''' <param name="sFieldCaptions">'|' separated string of "FieldName=Field Caption" pairs; may be empty or miss some pairs</param>
    ''' <param name="bReturnEmptyIfNoRows"></param>
    ''' <returns>String</returns>
    ''' <remarks>
    ''' Used in TWO cases:
    ''' 1. ParallelTables ListGrid and Forms
    ''' 2. SubTables -- and only in these cases it is called with sSort and sTotalsLine parameters
    ''' </remarks>
    Public Function GetTableHtmlByDataTable(ByVal dtSource As DataTable, _
                                            ByVal sFieldCaptions As String, _
                                            Optional ByVal bReturnEmptyIfNoRows As Boolean = True, _
                                            Optional ByVal sMainGridID As String = "", _
                                            Optional ByVal sSort As String = "", _
                                            Optional ByVal sTotalsLine As String = "", _
                                            Optional ByVal sCssClass As String = "CGrid") _
                                           As String

        Dim bConfidentialField As Boolean
        Dim bIsCalcField As Boolean

        ' iColNum is the 0-based column position written into each colour descriptor. It advances
        ' once per column in the header pass.
        Dim iColCounter As Integer
        Dim iColNum As Integer
        Dim iRecordsCount As Integer
        Dim i As Integer

        Dim sFieldDescriptor As String
        Dim sAlign As String
        Dim sSessionColorize As String
        Dim sStyle As String
        Dim sTable As String
        Dim sColumnName As String
        Dim sTitle As String
        Dim sColorizeFields As String
        Dim sType As String
        Dim sFormat As String
        Dim sSessionFormatKey As String

        Dim sRowHtml As String = ""
        Dim sTableHtml As String
        Dim sOneColumn As String

        iColNum = 0
        sColorizeFields = ""

        ' Without a table or without columns there is nothing to lay out, so the result is an
        ' empty string even when bReturnEmptyIfNoRows is False.
        If dtSource Is Nothing OrElse dtSource.Columns.Count = 0 Then Return ""

        iRecordsCount = dtSource.Rows.Count
        ' With zero rows and bReturnEmptyIfNoRows False, the method goes on and returns a table
        ' with headers and a single placeholder row.
        If bReturnEmptyIfNoRows AndAlso iRecordsCount = 0 Then Return ""

        sTable = dtSource.TableName
        ' The table's TableName becomes the element id. It is also used in the sort postback
        ' argument and in the session keys for format and colour rules.
        sTableHtml = "<table id=""" & sTable & """ border=""1"" cellspacing=""0"" cellpadding=""3"" class=""" & sCssClass & """"
        sTableHtml = sTableHtml + " style=""border: silver 2px solid;border-collapse:collapse;"">" + vbCr

        ' The header pass builds the clickable header cells and collects one descriptor per column
        ' for the colour rules.
        For iColCounter = 0 To dtSource.Columns.Count - 1

            sColumnName = ""
            sTitle = ""
            sType = ""
            bConfidentialField = False
            sOneColumn = ""

            ' Grid headers
            sColumnName = dtSource.Columns(iColCounter).ColumnName

            ' Wrapping the captions in '|' lets the first and last pairs match the same pattern,
            ' and stops "|Name=" from matching inside "|FullName=". For example,
            ' "ID=Code|Name=Title" gives "Title" for column Name. A column with no pair gets ""
            ' and shows its column name instead.
            sTitle = AfterAndBeforeSubstr( _
                "|" & sFieldCaptions & "|", _
                "|" & sColumnName & "=", "|", True, False, False, False, 1, "")

            sType = dtSource.Columns(iColCounter).DataType.Name
            ' A descriptor has the form Column|Type|Position|Title, and descriptors are joined
            ' with "~". For example, "ID|Int32|0|Code~Name|String|1|Title" is passed to
            ' DoColorizeForTD with each row.
            sFieldDescriptor = sColumnName & "|" _
                             & sType & "|" _
                             & iColNum & "|" _
                             & sTitle

            ' Specify here column NUM with column TITLE:
            sColorizeFields = IIf(sColorizeFields > "",
                                  sColorizeFields & "~",
                                  "") & sFieldDescriptor

            iColNum += 1

            ' The sort column is found by removing a trailing " DESC" from sSort. With sSort
            ' "Price DESC", the Price header gets nowrap and SortDes.gif; with "Price" it gets
            ' SortAsc.gif. Every header, sorted or not, posts back "SubTableSort_Table|Column".
            If sColumnName = RemoveAllEndSubstrs(sSort, False, " DESC") Then

                sRowHtml = sRowHtml & "<td nowrap" & GetAlignByFieldType(sType) & ">"
                sRowHtml += "<a href=""javascript: //"" onclick=""__doPostBack('" & sMainGridID & "','SubTableSort_" & sTable & "|" & sColumnName & "')"">" _
                          & IIf(sTitle > "", sTitle, sColumnName) _
                          & "</a>"
                sRowHtml += "&nbsp;<img src=""" & IIf(sSort Like "* DESC", "Images/SortDes.gif", "Images/SortAsc.gif") & """ border=""0"" />"
                sRowHtml += "</td>" & vbCr

            Else

                sRowHtml = sRowHtml & "<td" & GetAlignByFieldType(sType) & ">"
                sRowHtml += "<a href=""javascript: //"" onclick=""__doPostBack('" & sMainGridID & "','SubTableSort_" & sTable & "|" & sColumnName & "')"">" _
                          & IIf(sTitle > "", sTitle, sColumnName) _
                          & "</a>"
                sRowHtml += "</td>" & vbCr

            End If

        Next

        sTableHtml = sTableHtml + "<tr style=""background-color:Gainsboro;"">" & vbCr + sRowHtml + "</tr>" & vbCr

        iRecordsCount = dtSource.Rows.Count

        ' With zero rows the upper bound is lifted to 0, so the loop still runs once and can emit
        ' the single placeholder row.
        For i = 0 To fNoLess(iRecordsCount - 1, 0)

            sRowHtml = ""

            For iColCounter = 0 To dtSource.Columns.Count - 1

                sColumnName = ""
                sType = ""
                bConfidentialField = False
                sOneColumn = ""
                sStyle = ""
                sAlign = ""
                sFormat = ""
                sSessionFormatKey = ""

                sColumnName = dtSource.Columns(iColCounter).ColumnName
                sTitle = AfterAndBeforeSubstr( _
                    "|" & sFieldCaptions & "|", _
                    "|" & sColumnName & "=", "|", True, False, False, False, 1, "")

                sType = dtSource.Columns(iColCounter).DataType.Name

                ' Calculated fields get the CCalcField class. Alignment follows the column's .NET
                ' type name, such as Int32 or Boolean.
                bIsCalcField = IsCalcField(sColumnName)
                sAlign = GetAlignByFieldType(sType) ' alignCell
                ' Columns whose Confidential extended property is true show asterisks instead of
                ' their value, including in the placeholder check order below.
                bConfidentialField = CBoolPS(ReadExtendedProperty(dtSource.Columns(iColCounter), "Confidential", False))

                If sColumnName Like "Kubatura*" Then
                    Debug.Assert(True)
                End If
                If sColumnName Like "*Date" Then
                    Debug.Assert(True)
                End If

                ' In an empty table only the first column writes the placeholder, centred and
                ' spanning 99 columns. The Exit For further down stops the loop there, so the row
                ' has exactly one cell.
                If iRecordsCount = 0 Then
                    ' Empty content:
                    If iColCounter = 0 Then
                        sOneColumn = "<b><div style=""color:Gray;"">" & NOROWS_MESSAGE & "</div></b>" & vbCr
                        sAlign = " align=""center"""
                    End If
                ElseIf bConfidentialField Then
                    sOneColumn = "*****"    '   CONFIDENTIAL_CONTENT
                Else
                    ' A DBNull value becomes an empty string here, and an empty cell is later
                    ' filled with &nbsp;.
                    sOneColumn = dtSource.Rows(i)(iColCounter).ToString

                    ' A session value under "Table.Column.Format" overrides the column's Format
                    ' extended property for this grid body.
                    sSessionFormatKey = sTable & "." & sColumnName & ".Format"
                    sFormat = HttpContext.Current.Session(sSessionFormatKey)

                    If sFormat = "" Then
                        sFormat = TranslateFormatInEng(ReadExtendedProperty(dtSource.Columns(iColCounter), "Format", False))
                        ' A translated format beginning with "### " is discarded, leaving the
                        ' column unformatted unless the date-guessing step below supplies one.
                        If MStrings.StartsWith(sFormat, "### ", False) Then System.Diagnostics.Debug.Assert(True) : sFormat = ""
                    End If
                    ' Date/time columns with no format get one guessed from the column name and
                    ' type.
                    If sFormat = "" AndAlso DateTimeFieldType(sType) Then
                        sFormat = GuessFieldFormatByFieldName(sColumnName, sType, "")
                    End If

                    ' Boolean fields are always formatted
                    If (sFormat > "" And sOneColumn > "") Or (sType = "Boolean") Then
                        sOneColumn = MyFormat(sOneColumn, sFormat, sType)
                    End If

                    ' Boolean output skips HTML encoding, so whatever MyFormat returns for a
                    ' Boolean is inserted as it is.
                    If sType <> "Boolean" Then
                        sOneColumn = HttpUtility.HtmlEncode(sOneColumn)
                    End If

                End If

                ' A session value under "Table.Colorize" holds colour rules. DoColorizeForTD
                ' evaluates them against the whole current row and the column descriptors, and the
                ' result becomes an inline style on the cell.
                sSessionColorize = HttpContext.Current.Session(sTable & ".Colorize")
                If (sSessionColorize > "") AndAlso (iRecordsCount > 0) Then
                    sStyle = DoColorizeForTD(sSessionColorize, sColorizeFields, dtSource.Rows(i))
                    sStyle = "Style='" & sStyle & "'"
                End If

                sRowHtml = sRowHtml + ("<td" & sAlign & IIf(bIsCalcField, " class=""CCalcField""", ""))
                If (sStyle > "") Then sRowHtml = sRowHtml & " " & sStyle
                If (iRecordsCount = 0) And (iColCounter = 0) Then sRowHtml = sRowHtml & " colSpan=""99"""
                sRowHtml = sRowHtml & ">"
                sRowHtml = sRowHtml + IIf(sOneColumn > "", sOneColumn, "&nbsp;")
                sRowHtml = sRowHtml & "</td>" & vbCr
                If (iRecordsCount = 0) And (iColCounter = 0) Then Exit For

            Next
            ' Each data row calls the client function TrDblClick on double-click.
            If sRowHtml > "" Then
                sRowHtml = "<tr ondblclick=""TrDblClick(this)"">" & vbCr & sRowHtml & "</tr>"
                sTableHtml = sTableHtml + sRowHtml + vbCr
            End If

        Next

        ' Добавим дополнительную строку внизу грида, если для полей заданы итоговые значения:
        If (sTotalsLine > "") Then

            ' The totals line has the form "Qty=10~Sum=250.5". Adding "~" in front lets the first
            ' entry match the "*~Column=*" pattern. Concatenation binds tighter than Like, so the
            ' prefix applies to sTotalsLine before matching. Column Qty then yields "10".
            sRowHtml = ""

            For iColCounter = 0 To dtSource.Columns.Count - 1

                sColumnName = ""
                sType = ""
                sOneColumn = ""
                sFormat = ""

                sColumnName = dtSource.Columns(iColCounter).ColumnName

                ' Найдем имя поля в линии итогов: ~fieldname=val~..~fieldname=val~
                If ("~" & sTotalsLine Like "*~" & sColumnName & "=*") Then

                    sType = dtSource.Columns(iColCounter).DataType.Name
                    sOneColumn = AfterAndBeforeSubstr( _
                        "~" & sTotalsLine & "~", _
                        "~" & sColumnName & "=", "~", True, False, False, True, 1, "")

                    ' The footer format comes only from the Format extended property; the session
                    ' override used for the body is not consulted here.
                    sFormat = ReadExtendedProperty(dtSource.Columns(iColCounter), "Format", False)
                    sFormat = TranslateFormatInEng(sFormat)
                    If MStrings.StartsWith(sFormat, "### ", False) Then System.Diagnostics.Debug.Assert(True) : sFormat = ""

                    If (sFormat > "" And sOneColumn > "") Then
                        If sColumnName Like "Kubatura*" Then
                            Debug.Assert(True)
                        End If
                        sOneColumn = MyFormat(sOneColumn, sFormat, sType)
                        If sType = "Boolean" Then sOneColumn = MyFormat(sOneColumn, sFormat, sType)
                    End If

                End If
                ' Every column gets a footer cell. Columns without a total keep sType "", so they
                ' get no alignment, and they show &nbsp;.
                sRowHtml += "<td" & GetAlignByFieldType(sType) & " class=""CGridFooter"">" _
                         & IIf(sOneColumn > "", sOneColumn, "&nbsp;") _
                         & "</td>" & vbCr

            Next

            If sRowHtml > "" Then
                sTableHtml = sTableHtml & "<tr>" & vbCr & sRowHtml & "</tr>" & vbCr
            End If

        End If

        sTableHtml = sTableHtml + "</table>" + vbCr

        Return sTableHtml

    End Function


    ''' <summary>
    ''' Создает HTML-элемент select с переданными вариантами
    ''' </summary>
    ''' <param name="sName"></param>
    ''' <param name="sSelected"></param>
    ''' <param name="sCssClass"></param>
    ''' <param name="sDisabled">Например, для Confidential-полей: " disabled=""disabled"""</param>
    ''' <param name="sToolTip"></param>
    ''' <param name="a_sOptions">"Значение|Текст" или просто "Текст"</param>
    Public Function GetHtmlForSelectElement(ByVal sName As String, _
                                            ByVal sSelected As String, _
                                            ByVal sCssClass As String, _
                                            ByVal sDisabled As String, _
                                            ByVal sToolTip As String, _
                                            ByVal ParamArray a_sOptions() As String) _
                                           As String

        ' Each option is either "Value|Text" or plain "Text". For example, "1|Yes" renders
        ' value="1" with text Yes and is selected when sSelected is "1". A plain option is
        ' selected by comparing its text.
        Dim i As Integer
        Dim sLine As String
        Dim sHtml As String
        Dim sText As String
        Dim sValue As String

        ' sDisabled is appended with no separator, so it must carry its own leading space, as in "
        ' disabled=""disabled""".
        sHtml = "<select id=""" & sName & """ name=""" & sName & """ class=""" & sCssClass & """" + sDisabled
        sHtml = sHtml + IIf(sToolTip > "", " title=""" & sToolTip & """", "") & ">" & vbCr
        ' An empty ParamArray has an upper bound of -1, so the select is emitted with no options.
        For i = 0 To UBound(a_sOptions)
            sLine = a_sOptions(i)
            If (sLine Like "*|*") Then
                sValue = BeforeSubstr(sLine, "|", False, 1, True, True, False, 0)
                sText = AfterSubstr(sLine, "|", False, 1, False, False, 1, 0)
                sHtml = sHtml + "<option" + IIf(sValue = sSelected, " selected", "").ToString _
                              + " value=""" + sValue + """>" + sText + "</option>" + vbCr
            Else
                sHtml = sHtml + "<option" + IIf(sLine = sSelected, " selected", "").ToString _
                              + ">" + sLine + "</option>" + vbCr
            End If
        Next
        sHtml = sHtml + "</select>" + vbCr

        Return sHtml

    End Function


    ''' <summary>
    ''' Выравнивание ячейки Grid'а по типу поля:
    ''' числовые - вправо, Boolean - по центру, остальные - по умолчанию
    ''' </summary>
    ''' <param name="sFieldType">Может передаваться не только тип поля, но и любой другой DotNet тип, типа "String"</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAlignByFieldType(ByVal sFieldType As String) As String

        Dim bIsNumericFieldType As Boolean
        Dim sAlign As String

        ' An empty type gives no attribute. The result always starts with a space, so callers can
        ' append it directly after "<td".
        If sFieldType = "" Then Return ""

        sAlign = ""

        ' Numeric types, as judged by NumericFieldType with the flags passed, align right; Boolean
        ' aligns centre; every other type gets "".
        bIsNumericFieldType = NumericFieldType(sFieldType, False, True, False)
        If bIsNumericFieldType Then
            sAlign = " align=""right"""
        ElseIf sFieldType = "Boolean" Then
            sAlign = " align=""center"""
        End If

        Return sAlign

    End Function

    ''' <summary>
    ''' Chooses the separator for adding a query parameter. "page.aspx?id=1" gives '&amp;', while
    ''' "page.aspx" or an empty string gives '?'.
    ''' </summary>
    Public Function GetJoinChar(ByVal sUrl As String) As Char
        If sUrl > "" AndAlso sUrl.IndexOf("?"c) > -1 Then
            Return "&"c
        End If
        Return "?"c
    End Function


    Public Function GetPicFieldsHtml(ByVal dtA As DataTable, _
                                     ByVal iSelectedIndex As Integer, _
                                     ByVal sPicFields As String, _
                                     ByVal sMainRecord As String, _
                                     ByVal sMainGridID As String, _
                                     Optional ByVal iTabIndex As Integer = 1) _
                                    As String

        Dim a As String()
        Dim bmPictureExists As Boolean
        Dim iPicsCount As Integer
        Dim iPicFieldsCount As Integer
        Dim bmObj
        Dim sImgHtml As String
        Dim sDocumentsFolder As String
        Dim transporterPictureName As String
        Dim sDestinationFile As String
        Dim sPicFieldsHtml As String = ""
        Dim sImagesFolder As String
        Dim sCustomStyle As String
        Dim sRemotePicFolder As String
        Dim sPicField As String
        Dim URL As String
        Dim sScale As String
        Dim itemName As String
        Dim itemCaption As String
        Dim sPictureHtml As String = ""
        Dim sPicturesHeight As String
        Dim sPicturesWidth As String
        Dim sScalePictures As String
        Dim fileName As String
        Dim sTabsHtml As String = ""

        fileName = ""
        sScale = ""
        sImgHtml = ""
        Dim sType As String = ""

        ' The images folder path comes from the session. If the folder is missing it is created,
        ' and the value returned by CreateFolder becomes the folder path.
        sImagesFolder = HttpContext.Current.Session("ImagesFolder")
        If Not (FolderExists(sImagesFolder)) Then sImagesFolder = CreateFolder(sImagesFolder)

        sDocumentsFolder = HttpContext.Current.Session("DocumentsFolder")

        ' Tab numbering follows the same 1-based rule as the sub-table tabs: field i is active
        ' when i = iTabIndex - 1.
        iTabIndex = fNoLess(iTabIndex, 1)
        ' Формат: ИмяПоля|Заголовок~ИмяПоля|Заголовок~..
        a = Split(sPicFields, "~")

        iPicsCount = dtA.Rows.Count
        Debug.Assert(iPicsCount > 0)

        If (iPicsCount > 0) Then
            sRemotePicFolder = dtA.Rows(iSelectedIndex)(0).ToString
        End If

        ' The tab header follows the sub-table pattern. The hidden field hidPicFieldsTab holds the
        ' active tab, and PicFieldTabN links call SetPicFieldsTab(N), which pairs with the
        ' PicFieldContentN divs below.
        sTabsHtml = "<input type=""hidden"" id=""hidPicFieldsTab"" name=""hidPicFieldsTab"" value=""" & iTabIndex & """ />" & vbCr
        sTabsHtml += "<div class=""CTabbedBox"">" & vbCr
        sTabsHtml += "<div class=""CTabbedArea"">" & vbCr
        sTabsHtml += "<ul id=""PicFieldsTabs"" class=""CTabs"">" & vbCr

        ' This holds the upper bound of the field list, not its count, so both loops run from 0 to
        ' it inclusive.
        iPicFieldsCount = UBound(a)
        For i As Integer = 0 To iPicFieldsCount

            itemName = BeforeSubstr(a(i), "|", False, 1, True, True, False, 0)
            itemCaption = AfterSubstr(a(i), "|", False, 1, False, False, 1, 0)

            sTabsHtml += "<li><a id=""PicFieldTab" + CStr(i + 1) + """ href=""javascript:SetPicFieldsTab(" + CStr(i + 1) + ");"""
            sTabsHtml += IIf(i = iTabIndex - 1, " class=""active""", "").ToString
            sTabsHtml += ">" + itemCaption + "</a></li>" + vbCr

        Next
        sTabsHtml += "</ul>" + vbCr
        sPicFieldsHtml += sTabsHtml

        For i As Integer = 0 To iPicFieldsCount

            sPicField = ""
            itemName = ""
            itemCaption = ""
            transporterPictureName = ""
            ' bmObj and sPictureHtml are cleared for each field. A field that is not a column of
            ' the table therefore renders the "no picture" placeholder instead of the previous
            ' field's image.
            bmObj = Nothing
            sCustomStyle = ""
            sPictureHtml = ""

            sPicField = a(i)
            itemName = BeforeSubstr(sPicField, "|", False, 1, True, True, False, 0)
            itemCaption = AfterSubstr(sPicField, "|", False, 1, False, False, 1, 0)

            If (dtA.Columns.Contains(itemName)) Then
                bmObj = dtA.Rows(iSelectedIndex)(itemName)
                ' TypeName tells the storage forms apart: "String" means a file name already in
                ' the images folder, "Byte()" means raw image bytes, and "DBNull" means no
                ' picture.
                sType = TypeName(bmObj)
            Else
                '  ..The table may have PicFields not bound to the current Grid
                Debug.Assert(True)
            End If

            If (bmObj Is Nothing) Then
                Debug.Assert(True)
            ElseIf IsDBNull(bmObj) Then
                bmPictureExists = False
            Else

                bmPictureExists = True

                ' For a string value, the file is expected to be in the images folder already.
                ' Byte arrays are written to a new file named "temp_" plus a random string and
                ' ".jpg", so each render writes another file.
                If sType = "String" Then
                    fileName = bmObj
                    sDestinationFile = BuildPath(sImagesFolder, fileName)
                Else
                    Debug.Assert(sType = "Byte()")
                    fileName = "temp_" + GetRandomString(3, 4, True, False, False) + ".jpg"
                    sDestinationFile = BuildPath(sImagesFolder, fileName)
                    FromArrayToFile(bmObj, sDestinationFile)
                End If

                URL = HttpContext.Current.Request.Url.AbsoluteUri
                URL = BeforeSubstrRev(URL, "/", False, False)
                If HttpContext.Current.Request.Url.Authority Like "localhost:#*" Then
                    URL = Replace(URL, HttpContext.Current.Request.Url.Authority, "localhost")
                End If

                URL &= "/Images/" & fileName

                If sDocumentsFolder > "" Then
                End If

                If (FolderExists(sImagesFolder)) Then

                    ' Check what is to be done: Scale or not, and if so, resizing default size:
                    sScalePictures = HttpContext.Current.Session("ScalePictures")
                    sPicturesWidth = HttpContext.Current.Session("PicturesWidth")
                    sPicturesHeight = HttpContext.Current.Session("PicturesHeight")

                    If (sScalePictures + sPicturesWidth + sPicturesHeight = "") Then
                    End If

                    sPictureHtml = "<img id=""img" & itemName & """ src=""" & URL + """ title=""" + itemCaption + """ alt="""" border=""0"""
                    If (sScalePictures = "1" AndAlso (sPicturesWidth > "" Or sPicturesHeight > "")) Then
                        If (sPicturesWidth > "") Then
                            If sPicturesWidth Like "#*" Then
                                sPictureHtml = sPictureHtml + " Width=""" + sPicturesWidth + """"
                            Else
                                sCustomStyle = sPicturesWidth
                            End If
                        End If
                        If (sPicturesHeight > "") Then
                            If sPicturesHeight Like "#*" Then
                                sPictureHtml = sPictureHtml + " Height=""" + sPicturesHeight + """"
                            Else
                                sCustomStyle += sPicturesHeight
                            End If
                        End If
                        If (sCustomStyle > "") Then
                            sCustomStyle = " style=""" + sCustomStyle + """"
                            sPictureHtml += sCustomStyle
                        End If
                    End If

                    sPictureHtml += " />"

                Else
                    ' When the images folder still does not exist, the panel shows the missing
                    ' path in red instead of an image.
                    sPictureHtml = "<div style=""color:Red;"">PATH NOT FOUND: " & sImagesFolder & "</div>"
                End If

            End If

            sPicFieldsHtml += "<div id=""PicFieldContent" + CStr(i + 1) + """ class=""CContent"""
            sPicFieldsHtml += IIf(i = iTabIndex - 1, "", " style=""display: none;""").ToString + ">" + vbCr
            sPicFieldsHtml += "<table border=""0"" id=""tblNameAndDesc"">" & vbCr
            sPicFieldsHtml += "<tr>" & vbCr
            sPicFieldsHtml += "<td>" & vbCr
            ' Both conditions are needed. bmPictureExists is not reset between fields, but
            ' sPictureHtml is, so a field without a value still falls through to the placeholder.
            If sPictureHtml > "" And bmPictureExists Then
                sPicFieldsHtml += vbCr + sPictureHtml + vbCr
            Else
                sPicFieldsHtml += "<div style=""color:Gray;"">НЕТ КАРТИНКИ (set in EditForm)</div>" & vbCr
            End If
            sPicFieldsHtml += "</td>" & vbCr
            sPicFieldsHtml += "</tr>" & vbCr
            sPicFieldsHtml += "<tr>" & vbCr
            sPicFieldsHtml += "<td style=""padding-top: 6px;"">" & vbCr

            sPicFieldsHtml += "</td>" & vbCr
            sPicFieldsHtml += "</tr>" & vbCr

            sPicFieldsHtml += "</table>" & vbCr
            sPicFieldsHtml += "</div>" & vbCr
        Next

        ' Closes the CTabbedArea and CTabbedBox divs that were opened in the tab header.
        sPicFieldsHtml += "</div>"
        sPicFieldsHtml += "</div>"

        Return sPicFieldsHtml

    End Function

End Module
