''' <summary>
''' Provides helpers for ASP.NET DataGrid controls: finding columns and cells by header, data field
''' or index, reading the values cells display, and rebuilding a DataTable from what the grid
''' currently shows. Changes to rows follow one pattern: get a DataTable (from DataSource or by
''' rebuilding it with BuildDataTableByGrid), change it, then reassign DataSource and call DataBind.
''' Columns map to fields the same way throughout: a BoundColumn by DataField, a HyperLinkColumn by
''' DataTextField and a TemplateColumn by SortExpression. BuildDataTableByGrid reads column types
''' back from the alignment that CreateColumns assigns: right for numbers and centre for Boolean.
''' Filter lists are '~'-separated lines whose parts are separated by '|'.
''' </summary>
Public Module MGrid

    ''' <summary>
    ''' Возвращает объект-колонку грида по его Header.Text
    ''' </summary>
    ''' <param name="grdA">Грид</param>
    ''' <param name="sHeaderText">Текст Header.Text, по которому ищем колонку</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetColumnByHeader(ByRef grdA As System.Web.UI.WebControls.DataGrid, ByVal sHeaderText As String) As System.Web.UI.WebControls.DataGridColumn
        ' Plain equality with HeaderText; the first matching column is returned and Nothing when
        ' none matches, so a header with a sort image appended (see RemoveAllSortSigns) does not
        ' match its bare caption.
        Dim cCol As System.Web.UI.WebControls.DataGridColumn
        For Each cCol In grdA.Columns
            If cCol.HeaderText = sHeaderText Then
                Return cCol
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' возвращает объект-колонку, отображающую на поле sDataField
    ''' </summary>
    ''' <param name="grdA"></param>
    ''' <param name="sDataField"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetColumnByDataField(ByRef grdA As System.Web.UI.WebControls.DataGrid, _
                                         ByVal sDataField As String) As System.Web.UI.WebControls.DataGridColumn
        ' Errors inside the loop are skipped by On Error Resume Next; matching goes by the exact
        ' runtime type name, so a class derived from BoundColumn falls through the Select, and
        ' ButtonColumn is not considered here, unlike GetColumnIndex.
        On Error Resume Next
        Dim Col As System.Web.UI.WebControls.DataGridColumn

        Dim iColN As Integer = -1
        For Each Col In grdA.Columns
            iColN += 1
            Select Case Col.GetType().Name
                Case "BoundColumn"
                    If CType(Col, System.Web.UI.WebControls.BoundColumn).DataField = sDataField Then
                        Return Col
                    End If
                Case "HyperLinkColumn"
                    If CType(Col, System.Web.UI.WebControls.HyperLinkColumn).DataTextField = sDataField Then
                        Return Col
                    End If
                Case "TemplateColumn"
                    ' A TemplateColumn has no data field, so its SortExpression stands in for the
                    ' field name; CreateColumns also sets SortExpression equal to the field on the
                    ' columns it builds.
                    If CType(Col, System.Web.UI.WebControls.TemplateColumn).SortExpression = sDataField Then
                        Return Col
                    End If
            End Select
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Возвращает индекс колонки в грид, в которой выводится поле с именем sDataField
    ''' </summary>
    ''' <param name="grdA"></param>
    ''' <param name="sDataField"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetColIndexByDataField( _
                        ByRef grdA As System.Web.UI.WebControls.DataGrid, _
                        ByVal sDataField As String _
                    ) As Integer
        ' Same matching rules as GetColumnByDataField, but returns the zero-based position in
        ' Columns, counting hidden and button columns too, or -1. Example: columns [ButtonColumn,
        ' Bound 'Name', Bound 'Price'] give 2 for 'Price'.
        On Error Resume Next
        Dim Col As System.Web.UI.WebControls.DataGridColumn


        '---13may2017: заодно возвращаем номер его ячейки
        Dim iColN As Integer = -1
        For Each Col In grdA.Columns
            iColN += 1
            Select Case Col.GetType().Name
                Case "BoundColumn"
                    If CType(Col, System.Web.UI.WebControls.BoundColumn).DataField = sDataField Then
                        Return iColN
                    End If
                Case "HyperLinkColumn"
                    If CType(Col, System.Web.UI.WebControls.HyperLinkColumn).DataTextField = sDataField Then
                        Return iColN
                    End If
                Case "TemplateColumn"
                    If CType(Col, System.Web.UI.WebControls.TemplateColumn).SortExpression = sDataField Then
                        Return iColN
                    End If
            End Select
        Next
        Return -1
    End Function


    Public Function GetColIndexByCaption( _
                        ByRef grdA As System.Web.UI.WebControls.DataGrid, _
                        ByVal sHeaderText As String) As Integer

        ' Returns the index of the first column whose HeaderText equals sHeaderText exactly, or -1
        ' when none does.
        On Error Resume Next
        Dim iCol As Integer

        '---ищем индекс колонки (отличный от iFieldIndex) по Caption
        Dim iColumnIndex As Integer = -1
        For iCol = 0 To grdA.Columns.Count - 1
            If grdA.Columns(iCol).HeaderText = sHeaderText Then
                iColumnIndex = iCol
                Exit For
            Else
                ' A header containing ' <', such as a caption followed by an appended tag, cannot
                ' equal a plain caption; when such a header is passed over, MEmails.MyDebugAssert
                ' is called with the function name and the scan goes on.
                If grdA.Columns(iCol).HeaderText Like "* <*" Then
                    MEmails.MyDebugAssert("GetColIndexByCaption", "доработать!")
                End If
            End If
        Next
        Return iColumnIndex


    End Function

    Public Function GetFieldIndexes( _
                        ByRef grdA As System.Web.UI.WebControls.DataGrid, _
                        ByVal sFields As String, _
                        Optional ByVal sDelim As String = " ") As String
        On Error Resume Next
        Dim Arr() As String
        Dim i As Integer
        Dim sFieldCaption As String
        Dim iColIndex As Integer
        Dim S As String = ""
        ' Each name in sFields is looked up with GetColIndexByDataField; names without a column
        ' are dropped silently and the indexes found are joined with the same delimiter, in the
        ' order of sFields. Example: 'Name Price Qty', where Name is column 1, Price has no column
        ' and Qty is column 3, gives '1 3'.
        Arr = Split(sFields, sDelim)
        For i = 0 To UBound(Arr)
            sFieldCaption = Arr(i)
            iColIndex = GetColIndexByDataField(grdA, sFieldCaption)
            If iColIndex > -1 Then
                ' S > "" holds only after something has been appended, so no delimiter precedes
                ' the first index.
                S = IIf(S > "", S & sDelim, "") & iColIndex
            End If
        Next
        Return S
    End Function

    ''' <summary>
    ''' Возвращает индекс строки записи, в которой ячейка с индексом iFieldIndex
    ''' содержит sText
    ''' </summary>
    ''' <param name="oItems"></param>
    ''' <param name="iFieldIndex">Индекс колонки</param>
    ''' <param name="sText">Текст</param>
    ''' <returns></returns>
    Public Function GetRowIndexByText(ByRef oItems As Object, ByVal iFieldIndex As Integer, _
                         ByVal sText As String) As Integer
        '---Если iFieldIndex>-1, то это № колнки.
        '   Если < 0, то это просто точный индекс записи начиная с 0 (не с 1)
        If Len(sText) = 0 Then Return 0
        ' oItems is late bound and needs only Count and an indexer whose items expose
        ' Cells(i).Text, as DataGrid.Items does.
        Dim iItem As Integer
        For iItem = 0 To oItems.Count - 1
            ' Compares the cell's Text exactly; a cell whose content lives only in child controls
            ' has empty Text and does not match.
            If oItems(iItem).Cells(iFieldIndex).Text = sText Then
                Return iItem
            End If
        Next
        ' 0 is returned both for an empty sText and when nothing matches, so a caller cannot tell
        ' those cases from a match in the first row.
        Return 0
    End Function

    ''' <summary>
    ''' Считывает значение ячейки
    ''' </summary>
    ''' <param name="grdA"></param>
    ''' <param name="Cell">Ячейка</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetCellValue(ByRef grdA As System.Web.UI.WebControls.DataGrid, _
                                 ByVal Cell As System.Web.UI.WebControls.TableCell) As String

        Dim btnDelete As System.Web.UI.WebControls.CheckBox
        Dim ddl As System.Web.UI.WebControls.DropDownList
        Dim hypLink As System.Web.UI.WebControls.HyperLink
        Dim i As Integer
        Dim imgTmp As System.Web.UI.WebControls.Image
        Dim lblTxt As System.Web.UI.WebControls.Label
        Dim oCtrl As Object
        Dim sCtrlType As String
        Dim txtTmp As System.Web.UI.WebControls.TextBox
        Dim sResult As String = ""

        If Cell.Controls.Count > 0 Then
            ' Controls are visited from last to first and each recognised control overwrites
            ' sResult, so when a cell holds several value-bearing controls the one with the lowest
            ' index wins; LiteralControl and Button leave sResult unchanged.
            For i = Cell.Controls.Count - 1 To 0 Step -1
                sCtrlType = TypeName(Cell.Controls(i))
                Select Case sCtrlType
                    Case "HyperLink"
                        hypLink = Cell.Controls(i)
                        sResult = hypLink.Text
                    Case "Label"
                        lblTxt = Cell.Controls(i)
                        sResult = lblTxt.Text
                    Case "TextBox"
                        txtTmp = Cell.Controls(i)
                        sResult = txtTmp.Text
                    Case "DropDownList"
                        ddl = Cell.Controls(i)
                        If ddl.Items.Count > 0 Then
                            ' Returns the Value, not the display text, of the selected item; the
                            ' Items.Count check skips an empty list.
                            sResult = ddl.Items(ddl.SelectedIndex).Value
                        End If
                    Case "CheckBox", "RadioButton"
                        ' RadioButton derives from CheckBox, so both fit this variable; Checked is
                        ' stored as the string "True" or "False".
                        btnDelete = Cell.Controls(i)
                        sResult = btnDelete.Checked
                    Case "Image"
                        imgTmp = Cell.Controls(i)
                        sResult = imgTmp.ImageUrl
                    Case "LiteralControl"
                        Debug.Assert(True)
                    Case "Button"
                        Debug.Assert(True)
                    Case Else
                        ' Any other control, for example an HtmlInputHidden, is read through a
                        ' late-bound Value property.
                        oCtrl = Cell.Controls(i)
                        sResult = oCtrl.Value
                End Select
            Next
        End If
        ' When no control produced text, including cells that have no child controls at all, the
        ' cell's own Text is used.
        If sResult = "" Then sResult = Cell.Text
        ' An empty cell renders as "&nbsp;", which is turned back into "" for callers.
        If LCase(sResult) = "&nbsp;" Then sResult = ""
        Return sResult
    End Function


    ''' <summary>
    ''' Аналог Excel.ActiveSheet.Cells(4, 3).Value
    ''' </summary>
    ''' <param name="grdA">Грид</param>
    ''' <param name="iColIndex">Колонка</param>
    ''' <param name="iRowIndex">Запись</param>
    ''' <returns></returns>
    ''' <remarks>22апр2007
    '''    Если iRowIndex=-1, то запись = SELECTED
    ''' Вызывает также GetCellValue()
    ''' </remarks>
    Public Function GetCellText(ByRef grdA As System.Web.UI.WebControls.DataGrid, _
                                ByVal iColIndex As Integer, _
                                Optional ByVal iRowIndex As Integer = -1 _
                                ) As String
        Dim cCell As System.Web.UI.WebControls.TableCell
        Dim sResult As String

        ' Row -1 means the grid's SelectedIndex; as that is -1 when nothing is selected, such a
        ' call returns "", as does any row beyond Items.Count - 1.
        If iRowIndex = -1 Then
            iRowIndex = grdA.SelectedIndex
        End If

        ' Only the row is range-checked; an iColIndex outside the row's cells makes the Cells
        ' indexer throw.
        If iRowIndex > -1 And iRowIndex <= (grdA.Items.Count - 1) Then
            cCell = grdA.Items(iRowIndex).Cells(iColIndex)
            sResult = cCell.Text
        Else
            Return ""
        End If

        ' Bound columns put their value in Cell.Text, while template cells leave it empty or
        ' render &nbsp;, so only then are the child controls read through GetCellValue.
        If sResult = "" Or LCase(sResult) = "&nbsp;" Then sResult = GetCellValue(grdA, grdA.Items(iRowIndex).Cells(iColIndex))
        If LCase(sResult) = "&nbsp;" Then sResult = ""
        Return sResult

    End Function

    ''' <summary>
    ''' Differs from GetColIndexByDataField in also matching a ButtonColumn by DataTextField and in
    ''' having no error suppression; the index counts every column, visible or not.
    ''' </summary>
    Public Function GetColumnIndex(ByRef grdA As System.Web.UI.WebControls.DataGrid, _
                            ByVal sDataField As String) As Integer
        '---def: Возвращает индекс той колонки, в которой выводится DataField=sDataField
        Dim iColumnIndex As Integer
        Dim sColumnKind As String

        For iColumnIndex = 0 To grdA.Columns.Count - 1
            sColumnKind = grdA.Columns(iColumnIndex).GetType().Name
            Select Case sColumnKind
                Case "BoundColumn"
                    If CType(grdA.Columns(iColumnIndex), System.Web.UI.WebControls.BoundColumn).DataField = sDataField Then
                        Return iColumnIndex
                    End If
                Case "HyperLinkColumn"
                    If CType(grdA.Columns(iColumnIndex), System.Web.UI.WebControls.HyperLinkColumn).DataTextField = sDataField Then
                        Return iColumnIndex
                    End If
                Case "TemplateColumn"
                    If CType(grdA.Columns(iColumnIndex), System.Web.UI.WebControls.TemplateColumn).SortExpression = sDataField Then
                        Return iColumnIndex
                    End If
                Case "ButtonColumn"
                    If CType(grdA.Columns(iColumnIndex), System.Web.UI.WebControls.ButtonColumn).DataTextField = sDataField Then
                        Return iColumnIndex
                    End If
            End Select
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Hidden columns are skipped; -1 when every column is hidden or the grid has none.
    ''' </summary>
    Public Function GetFirstVisibleColIndex(ByRef grdA As System.Web.UI.WebControls.DataGrid) As Integer
        '---Возвращает номер 1-й колонки, которая видима
        Dim iColumnIndex As Integer
        For iColumnIndex = 0 To grdA.Columns.Count - 1
            If grdA.Columns(iColumnIndex).Visible Then
                Return iColumnIndex
            End If
        Next
        Return -1
    End Function

    Public Sub MakeOneWideColumn(ByRef grdA As System.Web.UI.WebControls.DataGrid)
    End Sub

    ''' <summary>
    ''' Gives the field name a column stands for, under the same convention as the lookups above;
    ''' any other kind, including ButtonColumn and EditCommandColumn, yields "".
    ''' </summary>
    Public Function GetColumnName(ByRef Col As System.Web.UI.WebControls.DataGridColumn) As String
        Select Case Col.GetType().Name
            Case "BoundColumn"
                Return CType(Col, System.Web.UI.WebControls.BoundColumn).DataField
            Case "HyperLinkColumn"
                Return CType(Col, System.Web.UI.WebControls.HyperLinkColumn).DataTextField
            Case "TemplateColumn"
                Return Col.SortExpression
        End Select
        Return ""
    End Function


#Region "BuildDataTable"

    ''' <summary>
    ''' Rebuilds a DataTable from the grid's column definitions and, when bAddRows is True, from the
    ''' rendered items, which are the only data left on a postback where DataSource has not been set
    ''' again.
    ''' </summary>
    Public Function BuildDataTableByGrid(ByRef grdA As System.Web.UI.WebControls.DataGrid, _
                                         Optional ByVal bAddRows As Boolean = True) As System.Data.DataTable
        '---def: По грид строит DataTable. Точнее создает. Если bAddRows=True,
        '    то также помещает в этот датасет строки из грида.
        Dim tbl As System.Data.DataTable
        Dim oRow() As Object
        Dim iCol, iColObl, iColumnsCount, iRow As Integer
        Dim sColName As String = ""
        Dim oCol As System.Web.UI.WebControls.DataGridColumn
        Dim sColumnKind, sColSystType As String
        '---09jul2007
        iColObl = 0
        '---27nov2012
        tbl = New DataTable
        ' The table is named after the grid's DataMember when set, otherwise after the grid ID
        ' passed through RemoveStartSubstr with "grd"; BindGrid copies TableName back into
        ' DataMember.
        If grdA.DataMember > "" Then
            tbl.TableName = grdA.DataMember
        Else
            tbl.TableName = RemoveStartSubstr(grdA.ID, "grd", False, False)
        End If

        For iCol = 0 To grdA.Columns.Count - 1
            sColumnKind = grdA.Columns(iCol).GetType().Name
            ' Edit and button columns carry no data and are left out, so a table column can sit at
            ' a lower position than its grid column; iColumnsCount counts only the columns kept.
            If sColumnKind <> "EditCommandColumn" And sColumnKind <> "ButtonColumn" Then
                oCol = grdA.Columns(iCol)
                sColName = GetColumnName(oCol)
                ' The type is read back from alignment: a right-aligned column is Integer when its
                ' name ends in 'ID' or EqualsAny matches it to 'Order', otherwise Double; a
                ' centred one is Boolean; the rest are String. Example: right-aligned 'ClientID'
                ' gives Integer, right-aligned 'Amount' gives Double.
                If grdA.Columns(iCol).ItemStyle.HorizontalAlign = System.Web.UI.WebControls.HorizontalAlign.Right Then
                    If sColName Like "*ID" Or EqualsAny(sColName, "Order") Then
                        sColSystType = "Integer"
                    ElseIf TypeOf grdA.Columns(iCol) Is System.Web.UI.WebControls.BoundColumn AndAlso CType(grdA.Columns(iCol), System.Web.UI.WebControls.BoundColumn).DataFormatString = "{N}" Then
                        sColSystType = "Double"
                    Else
                        sColSystType = "Double"
                    End If
                ElseIf grdA.Columns(iCol).ItemStyle.HorizontalAlign = System.Web.UI.WebControls.HorizontalAlign.Center Then
                    sColSystType = "Boolean"
                Else
                    sColSystType = "String"
                End If
                ' Names come from GetColumnName, so two grid columns with the same non-empty field
                ' name make DataColumnCollection.Add throw a DuplicateNameException.
                tbl.Columns.Add(sColName, MDatasets.GetTypeByName(sColSystType))
                '---09jul2007
                iColumnsCount += 1
            End If
        Next iCol
        '---08jul2011: - 1, ибо индекс - с нуля
        ReDim oRow(iColumnsCount - 1)

        ' The same skip rule as above keeps iColObl in step with the table's columns; it is reset
        ' for each row and advanced only for columns kept.
        If bAddRows Then
            '---Добавляем строки в DataTable по строкам и ячейкам грида
            For iRow = 0 To grdA.Items.Count - 1
                iColObl = 0
                For iCol = 0 To grdA.Columns.Count - 1
                    sColumnKind = grdA.Columns(iCol).GetType().Name
                    If sColumnKind <> "EditCommandColumn" And sColumnKind <> "ButtonColumn" Then
                        oCol = grdA.Columns(iCol)
                        sColName = GetColumnName(oCol)
                        '---Выбираем тип него системного типа
                        sColSystType = tbl.Columns(iColObl).DataType.Name
                        ' Each value is read through GetCellText, so template cells contribute the
                        ' value of their controls, then converted by the table type: numbers
                        ' through MyCDbl and Val, Booleans through CBoolPS, text as is.
                        Select Case sColSystType
                            Case "String"
                                oRow(iColObl) = GetCellText(grdA, iCol, iRow)
                            Case "DateTime", "Date", "DBTimeStamp"
                                oRow(iColObl) = CDate(GetCellText(grdA, iCol, iRow))
                            Case "Int16", "Int32", "Int64", "Integer", "Long", "BigInt", "SmallInt", "TinyInt"
                                oRow(iColObl) = Val(MyCDbl(GetCellText(grdA, iCol, iRow), ""))
                            Case "Double", "Single", "Decimal", "Currency", "Money", "Numeric"
                                oRow(iColObl) = Val(MyCDbl(GetCellText(grdA, iCol, iRow), ""))
                            Case "Boolean"
                                oRow(iColObl) = CBoolPS(GetCellText(grdA, iCol, iRow))
                            Case "Byte[]"
                            Case Else
                                Debug.Assert(False, "ЧТО ЗА ТИП ПОЛЯ?")
                        End Select
                        iColObl += 1
                    End If
                Next iCol
                ' oRow is reused for every row; Rows.Add copies its values into a new DataRow, so
                ' later overwrites do not touch rows already added.
                tbl.Rows.Add(oRow)
            Next iRow
        End If

        Return tbl
    End Function

#End Region

#Region "BindDataGrid"

    Public Function GetCheckedByGrid( _
                                ByRef grdA As System.Web.UI.WebControls.DataGrid, _
                                Optional ByVal sDelim As String = "|", _
                                Optional ByVal iCheckboxesField As Integer = 0, _
                                Optional ByVal iReturnField As Integer = 1) As String

        Dim chk As System.Web.UI.WebControls.CheckBox
        Dim iItem As Integer
        Dim S As String = ""

        '---Для каждой строки грида, где отмечен CheckBox в 1-й колонки,
        '   добавляет Cell.Text, считаное по 2-й колонки
        For iItem = 0 To grdA.Items.Count - 1
            ' Expects the checkbox at Controls(1) of the cell in column iCheckboxesField; nothing
            ' here catches errors, so a cell with fewer than two controls makes the indexer throw.
            chk = grdA.Items(iItem).Cells(iCheckboxesField).Controls(1)
            If TypeName(chk) = "CheckBox" Then
                If chk.Checked Then
                    ' Values come from GetCellText for column iReturnField and are joined with
                    ' sDelim in row order. Example: rows 0 and 2 ticked, with return values 7 and
                    ' 9, give '7|9'.
                    S = IIf(S > "", S & sDelim, "") & GetCellText(grdA, iReturnField, iItem)
                End If
            End If
        Next iItem

        '---возвращаем их через sDelim
        Return S

    End Function

    ''' <summary>
    ''' Заполняет грид набором из DataSet, в который можно передать поля для заголовков грида.
    ''' </summary>
    ''' <param name="grdA">Грид</param>
    ''' <param name="dtSource">Набор данных</param>
    ''' <param name="sFullString">Полная строка данных</param>
    ''' <param name="sRowDelim">Сепаратор строк</param>
    ''' <remarks>
    ''' dtSource - это набор данных, созданный так: СheckDataTable(MakeEmptyGrid(iRows, sColm))
    ''' sFullString - собранная строка данных; сверху будет добавлена (если ее еще нет) строка
    '''    заголовков; сверху - только если в sFullString передаются имена колонок (если id младше, 
    '''    то числовые поля выравниваются вправо, DateTime - ширше, чтобы было видно час, минуты)
    '''
    '''Вообще, если грид сам создает DataSet, то вроде бы как нужно так:
    '''alFromGrid = RecordsFromGrid(grdPart)
    '''dtSource = MEnums.CheckDataTable(MEnums.MakeEmptyGrid(CInt(alFromGrid(0)(0)) + 2, alFromGrid(1)))
    '''FillCurrentGrid(grdPart, dtSource, "")
    ''' Порядок ячеек соответствует порядку колонок грида (или не-Hidden колонки), но не в DataSet!
    ''' Write: 02jun2010. Modify: 13dec2012, 04jun2015
    ''' Test: dev5: 03oct2015
    ''' </remarks>
    Public Sub BindGrid(ByRef grdA As System.Web.UI.WebControls.DataGrid, _
                              Optional ByRef dtSource As System.Data.DataTable = Nothing, _
                              Optional ByVal sFullString As String = "", _
                              Optional ByVal sRowDelim As String = ControlChars.Cr, _
                              Optional ByVal bAutoGenerateColumns As Boolean = False)

        ' Auto mode binds dtSource as given: the grid's own auto-generation is switched off and
        ' CreateColumns adds one BoundColumn per data column, but only when the grid has no
        ' columns yet. When it does add them, CreateColumns sets its ByRef table argument to
        ' Nothing, and since dtSource is ByRef here too, the caller's variable ends up Nothing.
        If bAutoGenerateColumns Then
            If grdA.AutoGenerateColumns Then grdA.AutoGenerateColumns = False
            grdA.DataSource = dtSource
            MGrid.CreateColumns(grdA, dtSource, False)
            grdA.DataBind()
            Exit Sub
        End If

        Dim arrRows(), arrRowVals() As String
        Dim iCol, iRow As Integer
        Dim bFulClearOnly As Boolean
        ' With no table and no data string, the grid is reset to a table built from its own
        ' columns further down.
        If dtSource Is Nothing Then
            dtSource = New System.Data.DataTable
            bFulClearOnly = (sFullString = "")
        End If
        ' A table that already has rows is emptied before the one parsed from sFullString replaces
        ' it; because dtSource is ByRef, it is the caller's table that is cleared, and the
        ' caller's variable later points to the new table.
        If dtSource.Rows.Count > 0 And Len(sFullString) > 1 Then
            '---06aug2009 в обратном порядке:
            '   Если указана Full-строка, то сначала очищаем старые строка
            dtSource.Clear()
        End If

        Dim oRowVals() As Object
        Dim sColSystType As String
        Dim sCellVal As String

        '---02jun2010
        If Len(sFullString) > 1 Then
            ' In Like, # matches one digit, so a string starting such as '|1|AND|...' or with the
            ' Cyrillic conjunction loses its leading '|' before parsing. A string of one character
            ' is treated as no data at all.
            If sFullString Like "|#|И|*" Or sFullString Like "|#|AND|*" Then
                sFullString = Mid(sFullString, 2)
            End If
            ' GetDataTableByFullString gets sRowDelim and '|' as delimiters; when the resulting
            ' column count differs from the grid's, the string is loaded into the grid's own
            ' schema instead, below.
            dtSource = GetDataTableByFullString(sFullString, sRowDelim, "|", "", "", Nothing)
            '---12dec2012
            If dtSource.Columns.Count <> grdA.Columns.Count Then
                bFulClearOnly = True
            End If
        End If

        ' Fallback path: the table is rebuilt empty from the grid's columns, and each
        ' sRowDelim-separated line of sFullString becomes one row of '|'-separated values in
        ' column order. An empty sFullString still splits into one empty line, so the grid is
        ' bound with a single blank row.
        If bFulClearOnly Then

            '---28nov2012
            dtSource = BuildDataTableByGrid(grdA, False)

            '---А если был 2-й аргумент, то просто добавляем строки
            arrRows = Split(sFullString, sRowDelim)

            '---Каждая строка в sOne может содражить значения, разделенные "|", если в sOne передана целая строка
            For iRow = 0 To UBound(arrRows)
                sCellVal = arrRows(iRow)
                arrRowVals = Split(sCellVal, "|")
                ' Sized from the table, so missing trailing values stay Nothing and take the
                ' column default on Rows.Add; more values than columns makes
                ' dtSource.Columns(iCol) throw.
                ReDim oRowVals(dtSource.Columns.Count - 1)
                For iCol = 0 To UBound(arrRowVals)
                    sColSystType = dtSource.Columns(iCol).DataType.Name
                    ' Boolean text goes through CBoolPS; an empty value in any other non-String
                    ' column is stored as DBNull, not converted from "".
                    If sColSystType = "Boolean" Then
                        oRowVals(iCol) = CBoolPS(arrRowVals(iCol))
                    ElseIf sColSystType <> "String" And arrRowVals(iCol) = "" Then
                        oRowVals(iCol) = System.DBNull.Value
                    Else
                        oRowVals(iCol) = arrRowVals(iCol)
                    End If
                Next iCol
                dtSource.Rows.Add(oRowVals)
            Next iRow

        End If

        '---24sep2007: DataMember ставим
        grdA.DataMember = dtSource.TableName

        ' DataMember is set from TableName before binding, so BuildDataTableByGrid can later give
        ' a rebuilt table the same name.
        grdA.DataSource = dtSource
        grdA.DataBind()

    End Sub

#End Region

#Region "Add-Delete Record"

    ''' <summary>
    ''' Counts only data-bearing columns (bound, hyperlink, template) by exact type name; button,
    ''' edit and other columns are passed over, so the result can be less than Columns.Count.
    ''' </summary>
    Public Function MyColumnsCount(ByVal grdA As System.Web.UI.WebControls.DataGrid) As Integer
        Dim iColumnsCount As Integer
        Dim iColumnIndex As Integer
        Dim sColumnKind As String
        For iColumnIndex = 0 To grdA.Columns.Count - 1
            sColumnKind = grdA.Columns(iColumnIndex).GetType().Name
            Select Case sColumnKind
                Case "BoundColumn", "HyperLinkColumn", "TemplateColumn"
                    iColumnsCount += 1
                Case "ButtonColumn"
                    Debug.Assert(True)
                Case Else
                    Debug.Assert(True)
            End Select
        Next
        Return iColumnsCount
    End Function

    ''' <summary>
    ''' Добавляет строку в конце грида
    ''' </summary>
    ''' <param name="grdA">Грид</param>
    ''' <param name="sField1Value">Опционально: значение ячейки в строке 0</param>
    ''' <param name="sField2Value">Опционально: значение ячейки в строке 1</param>
    ''' <returns>Удалось ли добавить?</returns>
    Public Function AddNewRow( _
                                ByRef grdA As System.Web.UI.WebControls.DataGrid, _
                                Optional ByVal sField1Value As String = "", _
                                Optional ByVal sField2Value As String = "" _
                              ) As Boolean

        Dim dtCurrent As DataTable
        Dim iColIndex, iItemsAmountNow As Integer
        Dim sFieldByIndex, sFieldType As String
        Dim oNewRow() As Object
        ' The item count is taken before binding so the return value can check that exactly one
        ' more item appears. Example: 5 items before gives True only if 6 are shown after
        ' DataBind.
        iItemsAmountNow = grdA.Items.Count
        Dim oDs As Object = grdA.DataSource
        ' A DataSet source contributes its first table, and any other non-table type fails the
        ' cast; when DataSource is Nothing, as after a postback, the existing rows are recovered
        ' from the rendered items.
        If Not oDs Is Nothing Then
            If TypeName(oDs) = "DataSet" Then
                dtCurrent = oDs.Tables(0)
            Else
                dtCurrent = CType(oDs, System.Data.DataTable)
            End If
        Else
            '---12feb2010
            dtCurrent = BuildDataTableByGrid(grdA, True)
        End If
        ReDim oNewRow(dtCurrent.Columns.Count - 1)
        For iColIndex = 0 To dtCurrent.Columns.Count - 1
            sFieldByIndex = dtCurrent.Columns(iColIndex).ColumnName
            sFieldType = dtCurrent.Columns(iColIndex).DataType.Name
            ' Fill order for each column: the optional values for positions 0 and 1 when
            ' non-empty, then 0 for the DataKeyField column, then the column's DefaultValue, then
            ' "" for String, 0 for Boolean and DBNull for the rest.
            If iColIndex = 0 And sField1Value > "" Then
                oNewRow(iColIndex) = sField1Value
            ElseIf iColIndex = 1 And sField2Value > "" Then
                oNewRow(iColIndex) = sField2Value
            ElseIf sFieldByIndex = grdA.DataKeyField Then
                '---Если только что не создали таблицу, а она уже была
                '   (а иначе нет смысла проверять ИНК-ключ), то
                oNewRow(iColIndex) = 0
            ElseIf Not IsDBNull(dtCurrent.Columns(iColIndex).DefaultValue) Then
                oNewRow(iColIndex) = dtCurrent.Columns(iColIndex).DefaultValue
            Else
                If sFieldType = "String" Then
                    oNewRow(iColIndex) = ""
                ElseIf sFieldType = "Boolean" Then
                    oNewRow(iColIndex) = 0
                Else
                    oNewRow(iColIndex) = System.DBNull.Value
                End If
            End If
        Next
        dtCurrent.Rows.Add(oNewRow)

        '---13feb2010
        grdA.DataSource = dtCurrent
        ' The changed table stays as DataSource, so a further AddNewRow in the same request
        ' appends to it and does not rebuild from items.
        grdA.DataBind()

        Return (grdA.Items.Count = (iItemsAmountNow + 1))
    End Function

    Public Sub DeleteRow(ByRef grdA As System.Web.UI.WebControls.DataGrid, _
                         Optional ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs = Nothing, _
                         Optional ByVal iRowIndex As Integer = -1)
        ' The table always comes from the rendered items, so iRowIndex is a position among the
        ' grid's current items; when e is given, its ItemIndex overrides iRowIndex, and an index
        ' outside 0 to Rows.Count - 1 leaves the grid unchanged and unbound.
        Dim dt As System.Data.DataTable = BuildDataTableByGrid(grdA, True)
        If Not e Is Nothing Then
            iRowIndex = e.Item.ItemIndex
        End If
        If iRowIndex > -1 And iRowIndex < dt.Rows.Count Then
            dt.Rows.RemoveAt(iRowIndex)
            ' With a table and an empty data string, BindGrid only sets DataMember and binds dt.
            BindGrid(grdA, dt, "", ControlChars.Cr, False)
        End If
    End Sub

    Public Sub DeleteAllRows(ByVal grdA As System.Web.UI.WebControls.DataGrid)
        Dim dtSource As System.Data.DataTable = Nothing
        ' A DataSet source fails this cast. With no source the table is rebuilt from the items
        ' only to get the schema; Rows.Clear keeps the columns, so the grid still binds with its
        ' structure.
        dtSource = CType(grdA.DataSource, System.Data.DataTable)
        If dtSource Is Nothing Then
            '---07sep2007: На случай если еще нет (новый пустой грид)
            dtSource = MGrid.BuildDataTableByGrid(grdA, True)
        End If
        dtSource.Rows.Clear()
        grdA.DataSource = dtSource
        grdA.DataBind()
    End Sub

    Public Sub AddOneEmptyRow(ByVal grdA As System.Web.UI.WebControls.DataGrid)
        Dim dtSource As System.Data.DataTable = Nothing
        Dim oNewRow() As Object
        Dim iColIndex As Integer
        Dim sType As String
        ' Existing rows are kept: the blank row is appended to the current DataSource table, or to
        ' one rebuilt from the rendered items, before rebinding.
        dtSource = CType(grdA.DataSource, System.Data.DataTable)
        If dtSource Is Nothing Then
            '---07sep2007: На случай если еще нет (новый пустой грид)
            dtSource = MGrid.BuildDataTableByGrid(grdA, True)
        End If
        ReDim oNewRow(dtSource.Columns.Count - 1)
        For iColIndex = 0 To dtSource.Columns.Count - 1
            sType = dtSource.Columns(iColIndex).DataType.Name
            ' Unlike AddNewRow, this ignores keys and defaults: Boolean columns get False, String
            ' columns "" and every other column DBNull.
            If sType = "Boolean" Then
                oNewRow(iColIndex) = False
            ElseIf sType <> "String" Then
                oNewRow(iColIndex) = System.DBNull.Value
            Else
                oNewRow(iColIndex) = ""
            End If
        Next
        dtSource.Rows.Add(oNewRow)
        grdA.DataSource = dtSource
        grdA.DataBind()
    End Sub

#End Region

#Region "DataGridProcessor"

    Public Function GridRecordMeetParams(ByRef e As Object, _
                                         ByVal iColIndex As Integer, _
                                         ByVal sField As String, _
                                         ByVal sFieldType As String, _
                                         ByVal sOp As String, _
                                         ByVal vRoolValue As Object, _
                                         Optional ByVal bConsiderSemicolon As Boolean = True) As Boolean

        '---def: Аналог  RecordMeetConditionByFilterLine, но для элемента (строки) грида
        '   Использовать:
        '   1. Загрузкой строк в record
        '   2. Сохранением значения фильтра
        '   3. Проверкой полей на неправильный тип
        On Error GoTo lError
        '---есть проблема с кол-вом пробелов между полем, оператором и значением, а также - с регистром оператора
        Dim arr() As String
        Dim oCellObj As Object = Nothing
        ' e may be a DataGridItem, read through GetCellValue with the grid found two levels up its
        ' parent chain, or a DataRow, read by column index with MDatasets.GetRowValue; for any
        ' other type the cell value stays Nothing.
        Dim sType As String = TypeName(e)
        Dim sCellValue As String
        Dim eObj As Object
        If sType = "DataGridItem" Then
            eObj = e
            Dim gObj As System.Web.UI.WebControls.DataGrid = eObj.Parent.Parent
            sCellValue = GetCellValue(gObj, e.Cells(iColIndex))
            oCellObj = sCellValue
        ElseIf sType = "DataRow" Then
            '---27may2007
            Dim dRow As System.Data.DataRow = e
            oCellObj = MDatasets.GetRowValue(dRow, "", iColIndex, "", "", False, Nothing, False, False, "", False, "", False)
            e = dRow
        End If
        If bConsiderSemicolon AndAlso CStr(vRoolValue) Like "*;*" Then
            arr = Split(vRoolValue, ";")
        End If

        Dim oRuleValue As Object
        oRuleValue = vRoolValue

        ' Both sides are brought to a common form by field type first: String values are
        ' upper-cased so the comparison ignores case, and Boolean ones both go through
        ' MConvert.ConverBooleanValue.
        Select Case sFieldType
            Case "String"
                '---25may2007: учитывать: *, ", скобки, регистр, = в начале
                oCellObj = UCase(oCellObj)
                oRuleValue = UCase(oRuleValue)
            Case "Boolean"
                '---01jun2007
                oRuleValue = MConvert.ConverBooleanValue(vRoolValue)
                oCellObj = MConvert.ConverBooleanValue(oCellObj)
                Debug.Assert(True)
            Case "DateTime", "Date"
                '---24sep2007
                If CStr(oRuleValue) = "NOW" Then
                    oRuleValue = Replace(CStr(oRuleValue), "NOW", Now)
                    oRuleValue = CDate(oRuleValue)
                ElseIf Not CStr(oRuleValue) Like "*NOW*" Then
                    If CStr(oRuleValue) = "" Then oRuleValue = 0
                End If
            Case "Byte[]", "Byte()"
            Case Else
                '---пробуем сравнить (как числа) - обмен Кодами
                If IsNumeric(oRuleValue) Then
                    oRuleValue = CLng(oRuleValue)
                ElseIf IsInBrackets(CStr(oRuleValue), "[", "]", True) Then
                    '---Не трогаем переменную (скобки + текст лежат в sCurrValue)
                ElseIf CStr(oRuleValue) = "" Then
                    '---25may2007
                    oRuleValue = 0
                Else
                    Debug.Assert((CStr(oRuleValue) Like "*;*"))
                End If
        End Select
        ' When MDatasets.StringFieldType is False for the type, a DBNull on either side is
        ' compared as 0.
        If Not MDatasets.StringFieldType(sFieldType) Then
            If IsDBNull(oCellObj) Then
                oCellObj = 0
            End If
            If IsDBNull(oRuleValue) Then
                oRuleValue = 0
            End If
        End If
        '---25may2007
        Dim oLeft As Object = oCellObj
        Dim oRight As Object = oRuleValue
        ' The operator is trimmed of surrounding spaces and the comparison is left to
        ' CompareTwoValues; a runtime error anywhere above jumps to lError and yields False.
        Return CompareTwoValues(oLeft, oRight, Trim(sOp), sFieldType, True, Nothing)
lError:
        Return False
    End Function

#End Region

#Region "Create Columns"

    ''' <summary>
    ''' Создает колонки в гриде по таблице данных-источнику
    ''' </summary>
    ''' <param name="grdA">Грид - заполнять</param>
    ''' <param name="dtSource">Табличка-источник колонок в гриде</param>
    ''' <param name="bAddRecordSelectors">Опция: Добавить ли колонку выбора строки?</param>
    ''' <remarks></remarks>
    Public Sub CreateColumns(ByRef grdA As System.Web.UI.WebControls.DataGrid, _
                                   Optional ByRef dtSource As System.Data.DataTable = Nothing, _
                                   Optional ByVal bAddRecordSelectors As Boolean = False)
        '---Ничего не делаем, если уже есть колонки в grid-е
        If grdA.Columns.Count > 0 Then Exit Sub
        Dim bcField As System.Web.UI.WebControls.BoundColumn
        Dim myLinkButtonColumn As System.Web.UI.WebControls.ButtonColumn
        Dim iCol As Integer
        Dim iColumnsAdded As Integer
        Dim sColumnName As String
        Dim sHeaderText As String = ""
        Dim sSystemColumnType As String
        Dim sCaptionRus As String
        ' With no table argument, the source comes from DataSource: a DataTable directly or the
        ' first table of a DataSet. With neither, no columns are created.
        If dtSource Is Nothing Then
            dtSource = TryCast(grdA.DataSource, System.Data.DataTable)
            If grdA.DataSource IsNot Nothing Then
                If TypeName(grdA.DataSource) = "DataTable" Then
                    dtSource = CType(grdA.DataSource, System.Data.DataTable)
                ElseIf TypeName(grdA.DataSource) = "DataSet" Then
                    dtSource = grdA.DataSource.Tables(0)
                End If
            End If
        End If
        '---Не работает ничего в случае "нового" грида
        If dtSource Is Nothing Then Exit Sub
        For iCol = 0 To dtSource.Columns.Count - 1
            sColumnName = dtSource.Columns(iCol).ColumnName
            sSystemColumnType = dtSource.Columns(iCol).DataType.Name
            '---зачем создавать колонку типа byte[] ???
            If sSystemColumnType <> "Byte[]" Then
                '---добавляем колонку в грид
                sCaptionRus = dtSource.Columns(iCol).Caption
                '---24jun2008
                EqualsAny(sSystemColumnType, "DateTime", "Int16", "Int32", "Single", "Decimal", "Currency", "Money")
                ' Each non-binary data column becomes a BoundColumn whose DataField and
                ' SortExpression both hold the column name, which GetColumnName and the index
                ' lookups rely on; the header shows Caption when non-empty, else the name.
                bcField = New System.Web.UI.WebControls.BoundColumn()
                bcField.DataField = sColumnName
                bcField.SortExpression = sColumnName
                bcField.HeaderText = IIf(sCaptionRus > "", sCaptionRus, sColumnName)
                '---обрабатываем колонки (м.б. выравниваем вправо, меняем формат и т.п.), кроме BLOB-полей
                Select Case sSystemColumnType
                    Case "String"
                    Case "DateTime"
                        bcField.ItemStyle.HorizontalAlign = System.Web.UI.WebControls.HorizontalAlign.Right
                        bcField.DataFormatString = IIf(sHeaderText > "", "{0:" & sHeaderText & "}", "{0:dd.MM.yyyy HH:mm}")
                        '---24jun2008
                    Case "Int16", "Int32", "Int64", "Integer", "Long", "BigInt", "SmallInt", "TinyInt"
                        bcField.ItemStyle.HorizontalAlign = System.Web.UI.WebControls.HorizontalAlign.Right
                    Case "Double", "Single", "Decimal", "Currency", "Money", "Numeric"
                        bcField.DataFormatString = IIf(sHeaderText > "", "{0:" & sHeaderText & "}", "{0:N}")
                        bcField.ItemStyle.HorizontalAlign = System.Web.UI.WebControls.HorizontalAlign.Right
                    Case "Boolean"
                        bcField.ItemStyle.HorizontalAlign = System.Web.UI.WebControls.HorizontalAlign.Center
                    Case "Byte[]"

                End Select
                ' Header and footer take the item alignment, so titles and footer values line up
                ' with the cells.
                bcField.HeaderStyle.HorizontalAlign = bcField.ItemStyle.HorizontalAlign
                bcField.FooterStyle.HorizontalAlign = bcField.ItemStyle.HorizontalAlign
                ' Fields for which MDatasets.IsCalcField returns True get the CCalcField CSS
                ' class.
                If MDatasets.IsCalcField(sColumnName) Then
                    bcField.ItemStyle.CssClass = "CCalcField"
                End If
                grdA.Columns.Add(bcField)
                iColumnsAdded += 1
            End If
        Next

        If bAddRecordSelectors Then
            myLinkButtonColumn = New System.Web.UI.WebControls.ButtonColumn
            myLinkButtonColumn.ButtonType = System.Web.UI.WebControls.ButtonColumnType.LinkButton
            myLinkButtonColumn.CommandName = "Select"
            myLinkButtonColumn.Text = ">"
            myLinkButtonColumn.ItemStyle.Width = System.Web.UI.WebControls.Unit.Pixel(1)
            ' The selector column goes to position 0 and shifts every data column one place right,
            ' which index-based calls such as GetCellText must allow for; its command name
            ' 'Select' makes the DataGrid set SelectedIndex when it is clicked.
            grdA.Columns.AddAt(0, myLinkButtonColumn)
        End If

        '---28jul2009
        If grdA.AllowPaging Then
            '---Кол-во одновременно показываемых страниц (кнопки постраничности)
            If grdA.Columns.Count < 8 Then
                ' The pager shows 25 page buttons when the grid has fewer than 8 columns, selector
                ' column included, otherwise 50.
                grdA.PagerStyle.PageButtonCount = 25
            Else
                grdA.PagerStyle.PageButtonCount = 50
            End If
        End If

        '---освобождаем ресурсы
        dtSource = Nothing
        bcField = Nothing
        myLinkButtonColumn = Nothing
    End Sub

#End Region

    Public Function GetKeyForSort(ByVal sUserIdOrRole As String, ByVal sDbTable As String, _
                                  ByVal bChooseMode As Boolean, ByVal sSubTable As String) As String
        ' Builds a dot-separated key for a grid's sort setting. Example: ('42', 'Orders', False,
        ' '') gives '42.Orders.GridSort', and with sSubTable 'Lines' gives
        ' '42.Orders.Lines.GridSort'; in choose mode sSubTable is ignored and the result is
        ' 'ChooseMode.42.Orders.GridSort'.
        If bChooseMode Then
            Return "ChooseMode." & sUserIdOrRole & "." & sDbTable & ".GridSort"
        Else
            If sSubTable = "" Then
                Return sUserIdOrRole & "." & sDbTable & ".GridSort"
            Else
                Return sUserIdOrRole & "." & sDbTable & "." & sSubTable & ".GridSort"
            End If
        End If
    End Function

    Public Sub MoveGridRow(ByVal grdA As System.Web.UI.WebControls.DataGrid, ByVal iRowIndex As Integer, ByVal bMoveUpOrDown As Boolean)
        ' The requested index goes through fNoMoreLess with 0 and the last item index, and the
        ' table is rebuilt from the rendered items.
        iRowIndex = fNoMoreLess(iRowIndex, 0, grdA.Items.Count - 1)
        Dim dtCurrent As DataTable = MGrid.BuildDataTableByGrid(grdA, True)
        If bMoveUpOrDown Then
            ' The field name of the first grid column is passed to MDatasets.MoveRecordUp or
            ' MoveRecordDown; a Nothing result leaves the grid as it was.
            dtCurrent = MDatasets.MoveRecordUp(dtCurrent, iRowIndex, MGrid.GetColumnName(grdA.Columns(0)))
        Else
            dtCurrent = MDatasets.MoveRecordDown(dtCurrent, iRowIndex, MGrid.GetColumnName(grdA.Columns(0)))
        End If
        If Not dtCurrent Is Nothing Then
            MGrid.BindGrid(grdA, dtCurrent, "", ControlChars.Cr, False)
            ' Selection follows the moved row: row 3 moved up selects 2 and moved down selects 4;
            ' fNoLess with 0 keeps the selection of a move up from row 0 at 0.
            grdA.SelectedIndex = fNoLess(CInt(iRowIndex + IIf(bMoveUpOrDown, -1, 1)), 0)
            ' Page.FindControl searches only the page's own naming container, so a hidden field
            ' inside a user control or a content placeholder is not found and the update is
            ' skipped.
            Dim hidCurrentRow As System.Web.UI.HtmlControls.HtmlInputHidden = grdA.Page.FindControl("hidCurrentRow")
            If Not hidCurrentRow Is Nothing Then
                hidCurrentRow.Value = grdA.SelectedIndex
            End If
        End If
    End Sub

#Region "Sort"

    ''' <summary>
    ''' Достаточно ли полей в фильтре для выполнения функции Filter и Count.
    ''' Достигается вложением в угловые скобки текста
    ''' Название может происходит от Gridview
    ''' </summary>
    ''' <param name="sExp">Строка-шаблон, в которой подставляются поля в дырки через угловые скобки</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FieldsInAnglesExist(ByVal sExp As String) As Boolean
        On Error Resume Next
        Dim i As Integer
        Dim iPosOpen, iPosClose As Integer

        '---Поиск первого вхождения "<field>", здесь не подходит InStr(sResult,"<")>0
        For i = 0 To 999
            ' Each pass finds the next '<' after the previous one and the first '>' after it; the
            ' trimmed text between them counts as a field name when non-empty and free of spaces,
            ' commas, semicolons and square brackets. Example: '<a b><Qty>' fails on 'a b' and
            ' succeeds on 'Qty'. At most 1000 '<' are examined, and with no qualifying pair the
            ' function ends with its default False.
            iPosOpen = InStr(iPosOpen + 1, sExp, "<")
            If iPosOpen > 0 Then
                iPosClose = InStr(iPosOpen + 1, sExp, ">")
                If iPosClose > 0 Then
                    Dim sIn As String = Trim(Mid(sExp, iPosOpen + 1, iPosClose - iPosOpen - 1))
                    If sIn > "" Then
                        If Not ContainsAny(sIn, True, " ", ",", ";", "[", "]") Then
                            Return True
                        End If
                    End If
                End If
            Else
                Exit For
            End If
        Next

    End Function

#End Region

#Region "Filter"

    Public Function GetGetActiveFiltersFromFiltersLine(ByVal sFilters As String) As String
        '---def: Из строки со всеми фильтрами возвращаем только строку активных фильтров
        '   Аргументы исходной строки (разделитель = ~) :
        '   1. Флаг включенности
        '   2. Союз (И/И не/Или/Или не)
        '   3. Поле (Название поля в интерфейсе)
        '   4. Оператор (=,<,>,...,МЕЖДУ,СОДЕРЖИТ,...)
        '   5. Значение фильтра. И это не только value
        Dim arrFilters() As String
        Dim i As Integer
        Dim sFilterLine, sTurnOn, sValue, sConj, sRightBracket, sFieldCaption, sOp, sLeftBracket As String
        Dim S As String = ""

        ' Lines are split on '~' and each is parsed with '|' as delimiter; lines whose on-flag
        ' passes CBoolPS are joined again with '~' in their original text.
        arrFilters = Split(sFilters, "~")
        For i = 0 To UBound(arrFilters)

            sFilterLine = ""
            sTurnOn = ""
            sConj = ""
            sLeftBracket = ""
            sFieldCaption = ""
            sOp = ""
            sValue = ""
            sRightBracket = ""
            sFilterLine = arrFilters(i)

            '---def: Извлекает из элемента списка фильтров компоненты
            ParseFilterLine(sFilterLine, sTurnOn, sConj, sLeftBracket, sFieldCaption, sOp, sValue, sRightBracket, "|")

            ' ParseFilterLine turns an empty flag into '1', while a line with neither 5 nor 7
            ' parts leaves the flag empty.
            If CBoolPS(sTurnOn) Then
                S = IIf(S > "", S & "~", "") & sFilterLine
            End If
        Next i
        Return S
    End Function

    Public Sub ParseFilterLine(ByVal sFilterLine As String, _
                                 Optional ByRef sTurnOn_out As String = "", _
                                 Optional ByRef sConj_out As String = "", _
                                 Optional ByRef sLeftBracket_out As String = "", _
                                 Optional ByRef sFieldCaption_out As String = "", _
                                 Optional ByRef sOp_out As String = "", _
                                 Optional ByRef sValue_out As String = "", _
                                 Optional ByRef sRightBracket_out As String = "", _
                                 Optional ByRef sColDelim As String = "|")
        On Error Resume Next
        '---27oct2011: создавать объект - очень ресурсоемко
        Dim Arr() As String
        ' Every output is reset first, so an empty or unrecognised line returns all parts as "".
        sTurnOn_out = ""
        sConj_out = ""
        '---22may2007: Левая и правая скобки, а также значение могут отсутствовать
        sLeftBracket_out = ""
        sFieldCaption_out = ""
        sOp_out = ""
        '---может не быть и его, ради is null
        sValue_out = ""
        sRightBracket_out = ""
        If sFilterLine = "" Then Exit Sub
        Arr = Split(sFilterLine, sColDelim)
        ' Only 5 parts (flag, conjunction, field, operator, value) or 7 (with left and right
        ' brackets) are recognised; UBound is one less than the count. A value that itself
        ' contains the delimiter changes the count and falls to Case Else.
        Select Case UBound(Arr)
            Case 4
                sTurnOn_out = Arr(0)
                If sTurnOn_out = "" Then sTurnOn_out = "1"
                ' An empty conjunction defaults to 'AND' before TranslateConjInEng. Example:
                ' '1||Price|>|10' gives flag '1', the conjunction from 'AND', field 'Price',
                ' operator '>' and value '10'.
                sConj_out = TranslateConjInEng(IIf(Arr(1) = "", "AND", Arr(1)))
                sFieldCaption_out = Arr(2)
                sOp_out = Arr(3)
                sValue_out = Arr(4)
            Case 6
                sTurnOn_out = Arr(0)
                If sTurnOn_out = "" Then sTurnOn_out = "1"
                sConj_out = TranslateConjInEng(IIf(Arr(1) = "", "AND", Arr(1)))
                sLeftBracket_out = Arr(2)
                sFieldCaption_out = Arr(3)
                sOp_out = Arr(4)
                sValue_out = Arr(5)
                sRightBracket_out = Arr(6)
            Case Else
                '---Может прийти "В-ВСТАВ", ее тут не обрабатываем
        End Select
    End Sub

#End Region

    Public Sub RemoveAllSortSigns(ByRef grdA As System.Web.UI.WebControls.DataGrid)
        Dim c As System.Web.UI.WebControls.DataGridColumn
        Dim s As String
        For Each c In grdA.Columns
            s = c.HeaderText
            ' Each header is cut before '<img ' with BeforeSubstr and trimmed, so a caption such
            ' as 'Name <img ...>' goes back to 'Name' and GetColumnByHeader can match it again.
            s = Trim(BeforeSubstr(s, "<img ", False, 1, True, True, False, 0))
            c.HeaderText = s
        Next
    End Sub


End Module
