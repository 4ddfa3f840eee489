' Helpers for ASP.NET DataGrid controls that find columns and cells, read displayed values back
' out of rendered items, move grid contents to and from DataTable objects, and parse filter
' strings. Column lookups key on the exact runtime class name of a column and read DataField,
' DataTextField or SortExpression as its field name. Editing operations such as AddNewRow,
' DeleteAllRows and AddOneEmptyRow take the table from DataSource, or rebuild it from the rendered
' cells with BuildDataTableByGrid; DeleteRow and MoveGridRow always rebuild it. They then change
' the table and rebind. CreateColumns sets column alignment by data type, and BuildDataTableByGrid
' infers column types back from that alignment, so the two must stay in step.
Imports System.String
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.UI

Public Module MGrid

    ''' <summary>
    ''' Returns the first column whose HeaderText equals the given text exactly, or Nothing. A
    ''' header with markup appended after the title does not match until that markup is removed, as
    ''' RemoveAllSortSigns does.
    ''' </summary>
    Public Function GetColumnByHeader(ByRef grdA As DataGrid, ByVal sHeaderText As String) As DataGridColumn
        '--------------------------------------------------------------------------------
        ' Return column of datagrid by title

        Dim Col As DataGridColumn

        For Each Col In grdA.Columns

            If Col.HeaderText = sHeaderText Then
                Return Col
            End If

        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Same lookup as GetColIndexByDataField, but it returns the column object. When nothing
    ''' matches, the function reaches its end and returns Nothing. Only the three class names tested
    ''' below can match, so a ButtonColumn is never found here.
    ''' </summary>
    Public Function GetColumnByDataField(ByRef grdA As DataGrid, ByVal sDataField As String) As DataGridColumn
        '--------------------------------------------------------------------------------

        On Error Resume Next

        Dim Col As DataGridColumn
        Dim iColIndex As Integer = -1

        For Each Col In grdA.Columns
            iColIndex += 1

            ' GetType().Name is the exact runtime class name, so a class derived from one of these
            ' column types falls through every case.
            Select Case Col.GetType().Name

                Case "BoundColumn"
                    If CType(Col, BoundColumn).DataField = sDataField Then
                        Return Col
                    End If

                Case "HyperLinkColumn"
                    If CType(Col, HyperLinkColumn).DataTextField = sDataField Then
                        Return Col
                    End If

                Case "TemplateColumn"
                    If CType(Col, TemplateColumn).SortExpression = sDataField Then
                        Return Col
                    End If

            End Select

        Next

    End Function

    ''' <summary>
    ''' Returns the zero-based position of the first column whose field name matches, or -1.
    ''' BoundColumn is matched on DataField, HyperLinkColumn on DataTextField and TemplateColumn on
    ''' SortExpression.
    ''' </summary>
    Public Function GetColIndexByDataField(ByRef grdA As DataGrid, ByVal sDataField As String) As Integer
        '--------------------------------------------------------------------------------

        On Error Resume Next

        Dim Col As DataGridColumn
        Dim iColIndex As Integer = -1

        For Each Col In grdA.Columns
            ' The counter starts at -1 and is advanced before the tests, so the first column is
            ' index 0.
            iColIndex += 1

            Select Case Col.GetType().Name

                Case "BoundColumn"
                    If CType(Col, BoundColumn).DataField = sDataField Then
                        Return iColIndex
                    End If

                Case "HyperLinkColumn"
                    If CType(Col, HyperLinkColumn).DataTextField = sDataField Then
                        Return iColIndex
                    End If

                Case "TemplateColumn"
                    If CType(Col, TemplateColumn).SortExpression = sDataField Then
                        Return iColIndex
                    End If

            End Select

        Next

        Return -1

    End Function

    Public Function GetColIndexByCaption(ByRef grdA As DataGrid, ByVal sHeaderText As String) As Integer
        '--------------------------------------------------------------------------------
        ' Возвращает индекс колонки по заголовку
        '--------------------------------------------------------------------------------

        On Error Resume Next

        Dim i As Integer
        Dim iColIndex As Integer = -1

        For i = 0 To grdA.Columns.Count - 1

            If grdA.Columns.Item(i).HeaderText = sHeaderText Then
                iColIndex = i
                Exit For
            ElseIf grdA.Columns.Item(i).HeaderText Like "* <*" Then
                MyDebugAssert("GetColIndexByCaption", "доработать!")
            End If

        Next

        Return iColIndex

    End Function

    ''' <summary>
    ''' Maps a delimited list of field names to column indexes, joined with the same delimiter, and
    ''' drops names that match no column. Example: sFields "Name Price Qty" with Name at column 1,
    ''' Price absent and Qty at column 3 gives "1 3". Input with no matches gives an empty string.
    ''' </summary>
    Public Function GetFieldIndexes(ByRef grdA As DataGrid, ByVal sFields As String, Optional ByVal sDelim As String = " ") As String
        '--------------------------------------------------------------------------------

        On Error Resume Next

        Dim sPartA() As String
        Dim i As Integer, iColIndex As Integer
        Dim sField As String
        Dim sFieldIndexes As String = ""

        sPartA = Split(sFields, sDelim)
        For i = 0 To UBound(sPartA)
            sField = sPartA(i)
            iColIndex = GetColIndexByDataField(grdA, sField)

            If iColIndex > -1 Then
                ' The test against an empty string is true only after something has been appended,
                ' so the delimiter goes between items and never in front.
                sFieldIndexes = sFieldIndexes & IIf(sFieldIndexes > "", sDelim, "") & iColIndex
            End If

        Next

        Return sFieldIndexes

    End Function

    ''' <summary>
    ''' Scans a late-bound item collection, such as DataGrid.Items, for the first row whose cell at
    ''' iFieldIndex has exactly this Text. An empty search text or no match also returns 0, the same
    ''' value as a match in the first row. Only the cell's Text is compared, so values held in child
    ''' controls are not seen.
    ''' </summary>
    Public Function GetRowIndexByText(ByRef oItems As Object, ByVal iFieldIndex As Integer, ByVal sText As String) As Integer
        '--------------------------------------------------------------------------------

        Dim i As Integer, j As Integer

        If Len(sText) = 0 Then Return 0

        j = oItems.Count - 1

        For i = 0 To j

            If oItems(i).Cells(iFieldIndex).Text = sText Then
                Return i
            End If

        Next

        Return 0

    End Function


    '--------------------------------------------------------------------------------
    ' Получает текущее текстовое значение ячейки
    ' В АЙТЕМ ДАТАГРИГА ДОБАВЛЯТЬ ВНУТР. КОНТРОЛЫ ТОЛЬКО ИЗ ЭТОГО НАБОРА
    ' (см. CreateColumns(...))
    '--------------------------------------------------------------------------------
    Public Function GetCellValue(ByRef grdA As DataGrid, ByVal Cell As TableCell) As String
        '--------------------------------------------------------------------------------

        Dim lbl As Label, txt As TextBox, cmb As DropDownList
        Dim chk As CheckBox, img As Image, hyp As HyperLink

        Dim sText As String = ""
        Dim sControlType As String
        Dim i As Integer

        ' Reads the value a cell shows. The grid argument is not used; only the cell and its child
        ' controls are read, and the cell's own Text is the fallback.
        If Cell.Controls.Count > 0 Then
            '--------------------------------------------------------------------------------
            ' В таблице есть элементы управления - их и тестируем
            '--------------------------------------------------------------------------------

            For i = Cell.Controls.Count - 1 To 0 Step -1 'для разворота цикла

                ' The loop runs from the last control to the first, and each recognised control
                ' overwrites sText. The lowest-index recognised control therefore wins, even when
                ' its value is empty. Example: a Label "A" at index 0 and a TextBox "B" at index 1
                ' give "A". With an empty Label, the result is "" and the Text fallback below
                ' applies.
                sControlType = TypeName(Cell.Controls(i))

                Select Case sControlType

                    Case "HyperLink"
                        hyp = Cell.Controls(i)
                        sText = hyp.Text

                    Case "Label"
                        lbl = Cell.Controls(i)
                        sText = lbl.Text

                    Case "TextBox"
                        txt = Cell.Controls(i)
                        sText = txt.Text

                    Case "DropDownList"
                        cmb = Cell.Controls(i)
                        If cmb.Items.Count > 0 Then
                            ' The selected item's Value is returned, not its visible Text.
                            sText = cmb.Items(cmb.SelectedIndex).Value
                        End If

                    Case "CheckBox", "RadioButton"
                        ' RadioButton derives from CheckBox, so the same cast works. The Boolean
                        ' becomes the string "True" or "False".
                        chk = Cell.Controls(i)
                        sText = chk.Checked

                    Case "Image"
                        img = Cell.Controls(i)
                        sText = img.ImageUrl

                    Case "LiteralControl"
                        ' Literal markup and buttons leave sText untouched, so surrounding text
                        ' does not blank out a control's value.
                        Debug.Assert(True)

                    Case "Button"
                        Debug.Assert(True)

                    Case Else
                        ' Any other control is read through late binding of a Value property, as
                        ' on HTML input controls such as HtmlInputHidden.
                        Dim oControl As Object = Cell.Controls(i)
                        sText = oControl.Value

                End Select

            Next 'для обработки всех элементов в ячейке

        End If


        If sText = "" Then
            '--------------------------------------------------------------------------------
            ' Если мы тут собрались и сказали, что значение пусто, то пробуем еще
            ' брать текст, записанный в значение Text ячейки.
            '--------------------------------------------------------------------------------
            sText = Cell.Text
        End If

        ' DataGrid renders empty cells as "&nbsp;", which is mapped back to an empty string.
        If LCase(sText) = "&nbsp;" Then
            sText = ""
        End If

        GetCellValue = sText

    End Function

    '--------------------------------------------------------------------------------
    ' Получает текущее текстовое значение ячейки
    ' В АЙТЕМ ДАТАГРИГА ДОБАВЛЯТЬ ВНУТР. КОНТРОЛЫ ТОЛЬКО ИЗ ЭТОГО НАБОРА
    ' (см. CreateColumns(...))
    '--------------------------------------------------------------------------------
    Public Function GetCellText(ByRef grdA As DataGrid, ByVal iColIndex As Integer, Optional ByVal iRowIndex As Integer = -1) As String
        '--------------------------------------------------------------------------------

        Dim sText As String

        ' An omitted row index means the selected row. With no selection, SelectedIndex is -1 and
        ' the range test below returns an empty string.
        If iRowIndex = -1 Then
            iRowIndex = grdA.SelectedIndex
        End If

        If iRowIndex > -1 And iRowIndex <= grdA.Items.Count - 1 Then
            sText = grdA.Items(iRowIndex).Cells(iColIndex).Text
        Else
            Return ""
        End If

        ' Plain cell text wins; controls are consulted only when the cell text is empty or
        ' "&nbsp;".
        If (sText = "" Or LCase(sText) = "&nbsp;") Then
            '--------------------------------------------------------------------------------
            ' Если пусто или пробел, то, возможно, в ячееке имеется какой либо контрол
            ' В этом случае нужно достать его значение
            '--------------------------------------------------------------------------------
            Dim Cell As TableCell = grdA.Items.Item(iRowIndex).Cells(iColIndex)
            ' GetCellValue falls back to the cell Text again. So for a cell without controls the
            ' result is still the empty or "&nbsp;" text, which the next line clears.
            sText = GetCellValue(grdA, Cell)
        End If

        If LCase(sText) = "&nbsp;" Then sText = ""

        GetCellText = sText

    End Function

    ''' <summary>
    ''' Same matching rules as GetColIndexByDataField, plus ButtonColumn on DataTextField, and -1
    ''' when nothing matches. Unlike that function it sets no error handler, so a runtime error
    ''' reaches the caller.
    ''' </summary>
    Public Function GetColumnIndex(ByRef grdA As DataGrid, ByVal sDataField As String) As Integer
        '--------------------------------------------------------------------------------

        Dim i As Integer
        Dim iColIndex As Integer = -1

        For i = 0 To grdA.Columns.Count - 1

            '--------------------------------------------------------------------------------
            ' Имя поля содержится в имени класса
            '--------------------------------------------------------------------------------
            Select Case grdA.Columns(i).GetType().Name

                Case "BoundColumn"
                    If CType(grdA.Columns(i), BoundColumn).DataField = sDataField Then
                        Return i
                    End If

                Case "HyperLinkColumn"
                    If CType(grdA.Columns(i), HyperLinkColumn).DataTextField = sDataField Then
                        Return i
                    End If

                Case "TemplateColumn"
                    If CType(grdA.Columns(i), TemplateColumn).SortExpression = sDataField Then
                        Return i
                    End If

                Case "ButtonColumn"
                    If CType(grdA.Columns(i), ButtonColumn).DataTextField = sDataField Then
                        Return i
                    End If

                Case Else

            End Select


        Next

        Return iColIndex

    End Function

    ''' <summary>
    ''' Returns the index of the first column with Visible set, or -1 when every column is hidden or
    ''' there are none.
    ''' </summary>
    Public Function GetFirstVisibleColIndex(ByRef grdA As DataGrid) As Integer
        '--------------------------------------------------------------------------------

        Dim i As Integer

        For i = 0 To grdA.Columns.Count - 1

            If grdA.Columns(i).Visible Then
                Return i
            End If

        Next

        Return -1

    End Function

    Public Sub MakeOneWideColumn(ByRef grdA As DataGrid)
        '--------------------------------------------------------------------------------
    End Sub

    ''' <summary>
    ''' Gives the field name that identifies a column: DataField for BoundColumn, DataTextField for
    ''' HyperLinkColumn, SortExpression for TemplateColumn, and an empty string for any other class.
    ''' BuildDataTableByGrid uses it as the DataTable column name.
    ''' </summary>
    Public Function GetColumnName(ByRef Col As DataGridColumn) As String
        '--------------------------------------------------------------------------------

        Select Case Col.GetType().Name

            Case "BoundColumn"
                Return CType(Col, BoundColumn).DataField

            Case "HyperLinkColumn"
                Return CType(Col, HyperLinkColumn).DataTextField

            Case "TemplateColumn"
                Return Col.SortExpression

            Case Else
                Return ""

        End Select

    End Function

    '--------------------------------------------------------------------------------
    ' Строит таблицу DataTable по таблице Grid - просто считывание текстов ячеек
    ' При этом считаем, что сами колонки описаны в аспx. Т.е. это не
    ' делаем.
    ' (Если нужно описать на основе таблицы, выделенной по sDBTable
    ' см. CreateColumns(...))
    '--------------------------------------------------------------------------------
    Public Function BuildDataTableByGrid(ByRef grdA As DataGrid, Optional ByVal bAddRows As Boolean = True) As DataTable
        '--------------------------------------------------------------------------------

        Dim sFieldType As String, sColName As String, sColType As String
        Dim oRow() As Object
        Dim i As Integer, j As Integer, k As Integer, iVisibleColCnt As Integer
        Dim dtGrid As DataTable
        Dim sColumnName As String = ""

        k = 0
        dtGrid = New DataTable

        ' The table is named after DataMember if that is set, otherwise after the grid ID passed
        ' through RemoveStartSubstr with "grd". BindGrid copies this name back into DataMember.
        If grdA.DataMember > "" Then
            dtGrid.TableName = grdA.DataMember
        Else
            dtGrid.TableName = RemoveStartSubstr(grdA.ID, "grd")
        End If

        For i = 0 To grdA.Columns.Count - 1

            sFieldType = grdA.Columns(i).GetType().Name

            ' Edit and button columns hold no data and are skipped here and in the row loop. Table
            ' column k therefore lags behind grid column i by the number of skipped columns.
            ' Example: grid columns [EditCommandColumn, ID right, Name left, Active centered] give
            ' table columns ID, Name, Active at k 0 to 2 for i 1 to 3.
            If sFieldType <> "EditCommandColumn" And sFieldType <> "ButtonColumn" Then

                sColumnName = GetColumnName(grdA.Columns(i))

                ' The type is inferred from the alignment that CreateColumns sets. Right-aligned
                ' means Integer when the name ends in ID or EqualsAny matches it with "Order",
                ' otherwise Double. Centered means Boolean, and anything else String. A DateTime
                ' column from CreateColumns is right-aligned, so it comes back as Double.
                If grdA.Columns(i).ItemStyle.HorizontalAlign = HorizontalAlign.Right Then
                    If sColumnName Like "*ID" Or _
                       EqualsAny(sColumnName, "Order") Then
                        sColType = "Integer"
                    ElseIf TypeOf grdA.Columns(i) Is BoundColumn AndAlso CType(grdA.Columns(i), BoundColumn).DataFormatString = "{N}" Then
                        sColType = "Double"
                    Else
                        sColType = "Double"
                    End If
                ElseIf grdA.Columns(i).ItemStyle.HorizontalAlign = HorizontalAlign.Center Then
                    sColType = "Boolean"
                Else
                    sColType = "String"
                End If

                ' Two data columns with the same field name make Columns.Add raise a
                ' DuplicateNameException.
                dtGrid.Columns.Add(sColumnName, GetTypeByName(sColType))
                iVisibleColCnt += 1

            End If
        Next

        ' One object array sized to the data columns is reused for every row; each Rows.Add copies
        ' its values into a new DataRow.
        ReDim oRow(iVisibleColCnt - 1)

        If bAddRows Then

            For j = 0 To grdA.Items.Count - 1

                k = 0
                For i = 0 To grdA.Columns.Count - 1

                    sFieldType = grdA.Columns(i).GetType().Name

                    If sFieldType <> "EditCommandColumn" And sFieldType <> "ButtonColumn" Then

                        sColName = GetColumnName(grdA.Columns(i))
                        ' The conversion is chosen by the DataType of the table column built
                        ' above, not by the grid column class.
                        sColType = dtGrid.Columns(k).DataType.Name

                        Select Case sColType

                            Case "String"
                                ' GetCellText takes the cell text or, when that is empty, the
                                ' value of a control inside the cell.
                                oRow(k) = GetCellText(grdA, i, j)

                            Case "DateTime", "Date", "DBTimeStamp"
                                oRow(k) = CDate(GetCellText(grdA, i, j))

                            Case "Int16", "Int32", "Int64", "Integer", "Long", "BigInt", "SmallInt", "TinyInt"
                                ' Numbers go through MNumbers.MyCDbl and then Val, which yields a
                                ' Double. The DataRow converts it to the column type when the row
                                ' is added.
                                oRow(k) = Val(MNumbers.MyCDbl(GetCellText(grdA, i, j)))

                            Case "Double", "Single", "Decimal", "Currency", "Money", "Numeric"
                                oRow(k) = Val(MNumbers.MyCDbl(GetCellText(grdA, i, j)))

                            Case "Boolean"
                                oRow(k) = CBoolPS(GetCellText(grdA, i, j))

                            Case "Byte[]"
                                'Пока никогда не возможен при ручном вводе

                            Case Else
                                Debug.Assert(False, "ЧТО ЗА ТИП ПОЛЯ?")

                        End Select
                        k += 1

                    End If

                Next
                dtGrid.Rows.Add(oRow)

            Next

        End If

        Return dtGrid

    End Function

    ''' <summary>
    ''' Collects the text in column iReturnField of each row whose checkbox is ticked, joined with
    ''' sDelim. The checkbox must be Controls(1), the second child of the iCheckboxesField cell,
    ''' because the CType cast raises an error on any other control type. Example: rows 0 and 2
    ''' ticked, with return cells "5" and "9", give "5|9".
    ''' </summary>
    Public Function GetCheckedByGrid(ByRef grdA As DataGrid, _
                             Optional ByVal sDelim As String = "|", _
                             Optional ByVal iCheckboxesField As Integer = 0, _
                             Optional ByVal iReturnField As Integer = 1) As String
        '--------------------------------------------------------------------------------

        Dim chk As CheckBox
        Dim j As Integer
        Dim sSelectedIDs As String = ""

        For j = 0 To grdA.Items.Count - 1

            chk = CType(grdA.Items(j).Cells(iCheckboxesField).Controls(1), CheckBox)

            If TypeName(chk) = "CheckBox" Then
                If chk.Checked Then
                    sSelectedIDs = sSelectedIDs & IIf(sSelectedIDs > "", sDelim, "") & _
                              GetCellText(grdA, iReturnField, j)
                End If
            End If

        Next

        GetCheckedByGrid = sSelectedIDs

    End Function

    ''' <summary>
    ''' Binds a grid from a DataTable or from a delimited string. With bAutoGenerateColumns, columns
    ''' are created from the table and bound. Otherwise a string longer than one character is parsed
    ''' into a table. When no table was passed, or the parsed column count differs from the grid's,
    ''' the structure is taken from the grid columns and the string rows are typed into it.
    ''' </summary>
    Public Sub BindGrid(ByRef grdA As DataGrid, Optional ByRef dtSource As DataTable = Nothing, _
                        Optional ByVal sFullString As String = "", Optional ByVal sRowDelim As String = vbCr, _
                        Optional ByVal bAutoGenerateColumns As Boolean = False)
        '--------------------------------------------------------------------------------

        Dim sRows() As String, oRow() As Object
        Dim sValuesPartA() As String = Nothing
        Dim sFieldType As String
        Dim sOneRowString As String
        Dim bDefineColumnsNow As Boolean
        Dim i1 As Integer, j1 As Integer

        If bAutoGenerateColumns Then
            ' Built-in column generation is switched off so CreateColumns is the only source of
            ' columns. CreateColumns does nothing when the grid already has columns.
            If grdA.AutoGenerateColumns Then grdA.AutoGenerateColumns = False
            grdA.DataSource = dtSource
            ' CreateColumns takes dtSource ByRef and sets it to Nothing, which also clears the
            ' caller's variable. DataSource was assigned first, so binding still works.
            CreateColumns(grdA, dtSource)
            grdA.DataBind()
            Exit Sub
        End If

        If dtSource Is Nothing Then
            dtSource = New DataTable
            ' The structure comes from the grid right away only when neither a table nor a string
            ' was given. A string alone is parsed first and may set the flag below.
            bDefineColumnsNow = sFullString = ""
        End If

        If dtSource.Rows.Count > 0 And Len(sFullString) > 1 Then
            '----------------------------------------
            ' Делаем пустой, если сорс не пуст и полная строка не пуста (по крайней мере заполнен хотя бы 1 столбец 1 строки)
            '----------------------------------------
            dtSource.Clear()
        End If

        If (Len(sFullString) > 1) Then
            '----------------------------------------
            ' Строим сорс по строке
            '----------------------------------------
            If sFullString Like "|#|И|*" Or sFullString Like "|#|AND|*" Then
                ' A string shaped like "|1|И|..." or "|1|AND|..." (one digit between the first
                ' bars, then the conjunction) loses its leading bar before parsing.
                sFullString = Mid(sFullString, 2)
            End If
            ' The parsed table replaces any table passed in.
            dtSource = MDatasets.GetDataTableByFullString(sFullString, sRowDelim)

            If dtSource.Columns.Count <> grdA.Columns.Count Then
                ' A column count different from the grid's means the parsed structure does not fit
                ' the grid, so it is rebuilt from the grid columns below.
                bDefineColumnsNow = True
            End If

        End If

        If bDefineColumnsNow Then
            '----------------------------------------
            ' Строим строку и структуру сорса по гриду
            '----------------------------------------
            dtSource = BuildDataTableByGrid(grdA, False)

            ' Each row is split on "|" whatever sRowDelim is, and values are placed by position.
            ' Boolean columns go through CBoolPS, empty values in non-String columns become
            ' DBNull, and the rest stay strings for the DataRow to convert. An empty sFullString
            ' splits into one empty element, so one row is added.
            sRows = Split(sFullString, sRowDelim)
            For i1 = 0 To UBound(sRows)
                sOneRowString = sRows(i1)
                sValuesPartA = Split(sOneRowString, "|")

                ' The array is resized for each row, so columns past the last value of a short row
                ' stay Nothing.
                ReDim oRow(dtSource.Columns.Count - 1)
                For j1 = 0 To UBound(sValuesPartA)

                    sFieldType = dtSource.Columns(j1).DataType.Name
                    If sFieldType = "Boolean" Then
                        oRow(j1) = CBoolPS(sValuesPartA(j1))
                    ElseIf sFieldType <> "String" And sValuesPartA(j1) = "" Then
                        oRow(j1) = System.DBNull.Value
                    Else
                        oRow(j1) = sValuesPartA(j1)
                    End If

                Next

                dtSource.Rows.Add(oRow)

            Next

        End If

        ' DataMember takes the table name, which BuildDataTableByGrid derives from DataMember or
        ' the grid ID.
        grdA.DataMember = dtSource.TableName
        grdA.DataSource = dtSource
        grdA.DataBind() '(сохран. в пейдж лоад не надо)

    End Sub

    ''' <summary>
    ''' Counts BoundColumn, HyperLinkColumn and TemplateColumn columns and skips every other class.
    ''' The count builds up in the implicit return value, which starts at 0.
    ''' </summary>
    Public Function MyColumnsCount(ByVal grdA As DataGrid) As Integer
        '------------------------------------------------------------------------------

        Dim i As Integer, sColumnClassName As String

        For i = 0 To grdA.Columns.Count - 1
            sColumnClassName = grdA.Columns(i).GetType().Name
            Select Case sColumnClassName
                Case "BoundColumn", "HyperLinkColumn", "TemplateColumn"
                    MyColumnsCount += 1
                Case "ButtonColumn"
                    Debug.Assert(True)
                Case Else
                    Debug.Assert(True)
            End Select
        Next

    End Function

    '--------------------------------------------------------------------------------
    ' Добавляет строку в последнюю строку таблицы
    '--------------------------------------------------------------------------------
    Public Function AddNewRow(ByRef grdA As DataGrid, Optional ByVal sField1Value As String = "", Optional ByVal sField2Value As String = "") As Boolean
        '--------------------------------------------------------------------------------

        Dim sValues() As Object

        Dim sFieldName As String, sFieldType As String
        Dim iRowIndex As Integer
        ' The item count before binding is kept so the result can report whether exactly one more
        ' item became visible.
        Dim iRowCnt As Integer = grdA.Items.Count
        Dim dtData As DataTable

        ' An existing DataSource is used when set, taking the first table of a DataSet. DataSource
        ' is not kept across postbacks, so after a postback the table is usually rebuilt from the
        ' rendered cells.
        If Not grdA.DataSource Is Nothing Then

            If TypeName(grdA.DataSource) = "DataSet" Then
                dtData = grdA.DataSource.Tables(0)
            Else
                dtData = grdA.DataSource
            End If

        Else
            dtData = BuildDataTableByGrid(grdA)
        End If

        ReDim sValues(dtData.Columns.Count - 1)

        ' This loop walks columns, not rows, despite the variable name. Precedence: sField1Value
        ' for column 0, sField2Value for column 1, 0 for the DataKeyField, the column's
        ' DefaultValue, then "" for String, 0 for Boolean and DBNull for other types.
        For iRowIndex = 0 To dtData.Columns.Count - 1

            sFieldName = dtData.Columns(iRowIndex).ColumnName
            sFieldType = dtData.Columns(iRowIndex).DataType.Name

            If iRowIndex = 0 And sField1Value > "" Then

                '--------------------------------------------------------------------------------
                ' Если в этом методе передается первое ключевое значение=оригинальный наименование
                ' Подставляем
                '--------------------------------------------------------------------------------
                sValues(iRowIndex) = sField1Value

            ElseIf iRowIndex = 1 And sField2Value > "" Then
                '--------------------------------------------------------------------------------
                ' Если в этом методе передается второе ключевое значение=наименование 2
                ' Подставляем
                '--------------------------------------------------------------------------------
                sValues(iRowIndex) = sField2Value

            ElseIf sFieldName = grdA.DataKeyField Then
                '--------------------------------------------------------------------------------
                ' Если это ключевое поле, то подставляем 0, чтобы этим обозначить, что строка новая
                '--------------------------------------------------------------------------------
                sValues(iRowIndex) = 0

            ElseIf Not IsDBNull(dtData.Columns(iRowIndex).DefaultValue) Then
                '--------------------------------------------------------------------------------
                ' Если для такой колонки определен дефолтовый атрибут - подставляем его значение
                '--------------------------------------------------------------------------------
                sValues(iRowIndex) = dtData.Columns(iRowIndex).DefaultValue
            Else
                If sFieldType = "String" Then
                    sValues(iRowIndex) = ""

                ElseIf sFieldType = "Boolean" Then
                    sValues(iRowIndex) = 0

                Else

                    sValues(iRowIndex) = System.DBNull.Value

                End If

            End If

        Next

        dtData.Rows.Add(sValues)
        grdA.DataSource = dtData
        grdA.DataBind()

        ' False when the rebound grid does not show one more item than before, for example when
        ' paging puts the new row on a later page.
        Return (grdA.Items.Count = iRowCnt + 1)

    End Function

    ''' <summary>
    ''' Rebuilds the table from the rendered cells, removes one row and rebinds through BindGrid,
    ''' which binds the table as given because no string is passed. With e given, the command item's
    ''' ItemIndex replaces iRowIndex. An index of -1 or past the end leaves the grid unchanged.
    ''' </summary>
    Public Sub DeleteRow(ByRef grdA As DataGrid, Optional ByVal e As DataGridCommandEventArgs = Nothing, _
                         Optional ByVal iRowIndex As Integer = -1)
        '--------------------------------------------------------------------------------

        Dim dtSource As DataTable = BuildDataTableByGrid(grdA)

        If Not e Is Nothing Then
            iRowIndex = e.Item.ItemIndex
        End If

        If iRowIndex > -1 And iRowIndex < dtSource.Rows.Count Then
            dtSource.Rows.RemoveAt(iRowIndex)
            BindGrid(grdA, dtSource)
        End If

    End Sub

    '--------------------------------------------------------------------------------
    ' Last modify: 12.02.2006
    '--------------------------------------------------------------------------------
    Public Sub DeleteAllRows(ByVal grdA As DataGrid)
        '--------------------------------------------------------------------------------

        Dim dtSource As DataTable = Nothing
        ' DataSource is assigned straight to a DataTable variable, so it must be a DataTable or
        ' Nothing here. When it is Nothing, the structure is rebuilt from the grid columns, and
        ' clearing the rows leaves an empty grid with the same columns.
        dtSource = grdA.DataSource

        If dtSource Is Nothing Then
            dtSource = BuildDataTableByGrid(grdA)
        End If

        dtSource.Rows.Clear()
        grdA.DataSource = dtSource
        grdA.DataBind()

    End Sub

    ''' <summary>
    ''' Appends one blank row to the DataSource table, or to a table rebuilt from the grid, and
    ''' rebinds. Unlike AddNewRow, it ignores DataKeyField and column default values.
    ''' </summary>
    Public Sub AddOneEmptyRow(ByVal grdA As DataGrid)
        '--------------------------------------------------------------------------------

        Dim values() As Object
        Dim j As Integer

        Dim dtSource As DataTable = Nothing
        Dim sFieldType As String
        dtSource = grdA.DataSource

        If dtSource Is Nothing Then dtSource = BuildDataTableByGrid(grdA)

        ReDim values(dtSource.Columns.Count - 1)

        For j = 0 To dtSource.Columns.Count - 1

            sFieldType = dtSource.Columns(j).DataType.Name

            ' Boolean columns get False, String columns an empty string and other types DBNull.
            If sFieldType = "Boolean" Then
                values(j) = False
            ElseIf sFieldType <> "String" Then
                values(j) = System.DBNull.Value
            Else
                values(j) = ""
            End If

        Next

        dtSource.Rows.Add(values)

        grdA.DataSource = dtSource
        grdA.DataBind()

    End Sub

    ''' <summary>
    ''' Decides whether one record meets a filter condition. The record value at iColIndex is
    ''' compared with vRoolValue under operator sOp through CompareTwoValues, after both are
    ''' normalised for sFieldType. e may be a DataGridItem or a DataRow; for any other type the
    ''' record value stays Nothing. Any runtime error jumps to L3, and the function then returns
    ''' False.
    ''' </summary>
    Public Function GridRecordMeetParams(ByRef e As Object, ByVal iColIndex As Integer, ByVal sField As String, ByVal sFieldType As String, ByVal sOp As String, _
                                         ByVal vRoolValue As Object, Optional ByVal bConsiderSemicolon As Boolean = True) As Boolean
        '--------------------------------------------------------------------------------
        ' получить значение из айтема таблицы грида
        '--------------------------------------------------------------------------------

        On Error GoTo L3
        Dim sPartA() As String
        Dim vGridValue As Object = Nothing, vRoolValueNew As Object
        Dim sEType As String
        sEType = TypeName(e)

        If sEType = "DataGridItem" Then
            ' e.Parent.Parent is passed as the grid, but GetCellValue reads only the cell.
            vGridValue = GetCellValue(e.Parent.Parent, e.Cells(iColIndex))

        ElseIf sEType = "DataRow" Then
            Dim drA As DataRow = CType(e, DataRow)
            vGridValue = MDatasets.GetRowValue(drA, "", iColIndex)
            e = drA
        End If

        If bConsiderSemicolon Then

            If CStr(vRoolValue) Like "*;*" Then
                sPartA = Split(CStr(vRoolValue), ";")
            End If

        End If

        vRoolValueNew = vRoolValue

        Select Case sFieldType

            Case "String"
                ' Both sides are upper-cased so string comparisons ignore case.
                vGridValue = UCase(vGridValue)
                vRoolValueNew = UCase(vRoolValueNew)

            Case "Boolean"
                vRoolValueNew = MConvert.ConverBooleanValue(vRoolValue) 'бывает, что 1 передается, а должен true
                vGridValue = MConvert.ConverBooleanValue(vGridValue)   'бывает, что 1 передается, а должен true
                Debug.Assert(True)

            Case "DateTime", "Date"
                ' The exact value "NOW" is replaced by the current date and time and converted
                ' with CDate. Other strings containing NOW pass on unchanged, and an empty value
                ' becomes 0.
                If CType(vRoolValueNew, String) = "NOW" Then
                    vRoolValueNew = Replace(CType(vRoolValueNew, String), "NOW", Now)
                    vRoolValueNew = CDate(vRoolValueNew)
                ElseIf CType(vRoolValueNew, String) Like "*NOW*" Then
                Else
                    If CStr(vRoolValueNew) = "" Then vRoolValueNew = 0
                End If

            Case "Byte[]", "Byte()"

            Case Else
                ' Numeric values go through CLng, which rounds to a whole number (banker's
                ' rounding at .5), so "12.6" becomes 13. Values in brackets pass on as strings,
                ' and an empty value becomes 0.
                If IsNumeric(vRoolValueNew) Then
                    vRoolValueNew = CLng(vRoolValueNew)
                ElseIf MStrings.IsInBrackets(CType(vRoolValueNew, String)) Then
                ElseIf CStr(vRoolValueNew) = "" Then
                    vRoolValueNew = 0
                Else
                    Debug.Assert(CStr(vRoolValueNew) Like "*;*")
                End If

        End Select

        ' For types that MDatasets.StringFieldType does not report as string types, DBNull on
        ' either side counts as 0.
        If MDatasets.StringFieldType(sFieldType) = False Then
            If IsDBNull(vGridValue) Then vGridValue = 0
            If IsDBNull(vRoolValueNew) Then vRoolValueNew = 0
        End If

        ' The operator is trimmed, so " = " and "=" behave alike.
        GridRecordMeetParams = CompareTwoValues(vGridValue, vRoolValueNew, Trim(sOp), sFieldType)

        Exit Function

L3:
    End Function

    ''' <summary>
    ''' Adds a BoundColumn for each column of the given table, or of the grid's DataTable or the
    ''' first table of its DataSet. A grid that already has columns is left untouched.
    ''' </summary>
    Public Sub CreateColumns(ByRef grdA As DataGrid, _
                             Optional ByRef dtSource As DataTable = Nothing, _
                             Optional ByVal bAddRecordSelectors As Boolean = False)
        '--------------------------------------------------------------------------------
        Dim sFieldName As String, sFieldType As String, sFieldHeader As String
        Dim i As Integer, iVisibleColIndex As Integer
        Dim col As BoundColumn, cmd As ButtonColumn

        If grdA.Columns.Count > 0 Then
            '--------------------------------------------------------------------------------
            ' Уже заполнено
            '--------------------------------------------------------------------------------
            Exit Sub
        End If

        Dim sFieldSubType As String = ""


        ' With no table passed, the grid's DataSource is used only when its class is exactly
        ' DataTable or DataSet. Otherwise no columns are created.
        If dtSource Is Nothing Then
            If Not grdA.DataSource Is Nothing Then

                If TypeName(grdA.DataSource) = "DataTable" Then
                    dtSource = grdA.DataSource
                ElseIf TypeName(grdA.DataSource) = "DataSet" Then
                    dtSource = grdA.DataSource.Tables(0)
                End If

            Else
                Exit Sub
            End If

        End If

        If dtSource Is Nothing Then
            Exit Sub
        End If

        For i = 0 To dtSource.Columns.Count - 1

            sFieldName = dtSource.Columns(i).ColumnName
            sFieldType = dtSource.Columns(i).DataType.Name

            '--------------------------------------------------------------------------------
            ' Вынужденно - иначе при привязке даты проблемы
            '--------------------------------------------------------------------------------
            If sFieldType = "Byte[]" Then
                Continue For
            End If

            sFieldHeader = dtSource.Columns(i).Caption

            If EqualsAny(sFieldType, "DateTime", "Int16", "Int32", "Single", "Decimal", "Currency", "Money") Then
            End If

            col = New BoundColumn()
            col.DataField = sFieldName
            col.SortExpression = sFieldName
            ' DataColumn.Caption returns the column name when no caption is set, so the name
            ' fallback applies only to an empty caption.
            col.HeaderText = IIf(sFieldHeader > "", sFieldHeader, sFieldName)

            ' The alignments set here are what BuildDataTableByGrid reads back: right for dates
            ' and numbers, centered for Boolean, and the default for strings.
            Select Case sFieldType

                Case "String"

                Case "DateTime"
                    col.ItemStyle.HorizontalAlign = HorizontalAlign.Right
                    ' sFieldSubType stays empty in this method, so dates use "{0:dd.MM.yyyy
                    ' HH:mm}" and decimal types use "{0:N}".
                    col.DataFormatString = IIf(sFieldSubType > "", "{0:" & sFieldSubType & "}", "{0:dd.MM.yyyy HH:mm}")

                Case "Int16", "Int32", "Int64", "Integer", "Long", "BigInt", "SmallInt", "TinyInt"
                    col.ItemStyle.HorizontalAlign = HorizontalAlign.Right

                Case "Double", "Single", "Decimal", "Currency", "Money", "Numeric"
                    col.DataFormatString = IIf(sFieldSubType > "", "{0:" & sFieldSubType & "}", "{0:N}")
                    col.ItemStyle.HorizontalAlign = HorizontalAlign.Right

                Case "Boolean"
                    col.ItemStyle.HorizontalAlign = HorizontalAlign.Center

                Case "Byte[]"

            End Select

            ' Header and footer follow the item alignment so titles and totals line up with the
            ' values.
            col.HeaderStyle.HorizontalAlign = col.ItemStyle.HorizontalAlign
            col.FooterStyle.HorizontalAlign = col.ItemStyle.HorizontalAlign

            ' Fields for which IsCalcField returns True get the CSS class CCalcField.
            If IsCalcField(sFieldName) Then
                col.ItemStyle.CssClass = "CCalcField"
            End If

            grdA.Columns.Add(col)
            iVisibleColIndex = iVisibleColIndex + 1

        Next

        ' The optional selector column is inserted at index 0 after the data columns, which shifts
        ' every data column index by one. Its CommandName "Select" makes the DataGrid set
        ' SelectedIndex when it is clicked.
        If bAddRecordSelectors Then
            cmd = New ButtonColumn()
            cmd.ButtonType = ButtonColumnType.LinkButton
            cmd.CommandName = "Select"
            cmd.Text = ">"
            cmd.ItemStyle.Width = Unit.Pixel(1)
            grdA.Columns.AddAt(0, cmd)
        End If

        If grdA.AllowPaging = True Then

            ' With paging on, grids with fewer than 8 columns get 25 page buttons and wider grids
            ' get 50.
            If grdA.Columns.Count < 8 Then
                grdA.PagerStyle.PageButtonCount = 25
            Else
                grdA.PagerStyle.PageButtonCount = 50
            End If

        End If

        ' dtSource is ByRef, so this also sets the caller's variable to Nothing.
        dtSource = Nothing
        col = Nothing
        cmd = Nothing

    End Sub

    '--------------------------------------------------------------------------------
    ' Last modify: 06.02.2006
    ' Return key for session for sort started grid's directions.
    ' sUserId - Current UserId
    ' sDbtable - Current DbTable for sort
    ' bChooseMode - If sort used in ChooseMode = True else = False
    '--------------------------------------------------------------------------------
    Public Function GetKeyForSort(ByVal sUserIdOrRole As String, _
                                       ByVal sDbTable As String, _
                                       ByVal bChooseMode As Boolean, _
                                       ByVal sSubTable As String) As String
        '--------------------------------------------------------------------------------

        Select Case bChooseMode

            ' In choose mode the key is "ChooseMode." + user + "." + table + ".GridSort", and
            ' sSubTable is ignored. For example ("u1", "Orders", True, "Lines") gives
            ' "ChooseMode.u1.Orders.GridSort".
            Case True

                GetKeyForSort = "ChooseMode." & sUserIdOrRole & "." & _
                                sDbTable & ".GridSort"

                Exit Function

            Case False

                ' Outside choose mode, ("u1", "Orders", False, "") gives "u1.Orders.GridSort", and
                ' with "Lines" it gives "u1.Orders.Lines.GridSort".
                If sSubTable = "" Then

                    GetKeyForSort = sUserIdOrRole & "." & sDbTable _
                                    & ".GridSort"

                Else

                    GetKeyForSort = sUserIdOrRole & "." & _
                                    sDbTable & "." & sSubTable & _
                                    ".GridSort"
                End If

        End Select

    End Function

    '--------------------------------------------------------------------------------
    ' Last modify: 05.02.2006
    ' Move table's Row Up\Down.
    '
    ' Parameters:
    ' 1. RowIndex - Row Index for moving
    ' 2. MoveUp - True For Up False - down
    '--------------------------------------------------------------------------------
    Public Sub MoveGridRow(ByVal grdA As System.Web.UI.WebControls.DataGrid, _
                             ByVal iRowIndex As Integer, _
                             ByVal bMoveUpOrDown As Boolean)
        '--------------------------------------------------------------------------------

        iRowIndex = MStrings.fNoMoreLess(iRowIndex, 0, grdA.Items.Count - 1)
        ' The index was first passed through MStrings.fNoMoreLess with bounds 0 and the last item
        ' index. The table is rebuilt from the cells, and the move goes to MDatasets.MoveRecordUp
        ' or MoveRecordDown with the first grid column's field name. That name is empty when the
        ' selector column from CreateColumns comes first.
        Dim dtSource As DataTable = BuildDataTableByGrid(grdA)

        If bMoveUpOrDown Then
            dtSource = MDatasets.MoveRecordUp(dtSource, iRowIndex, GetColumnName(grdA.Columns(0)))
        Else
            dtSource = MDatasets.MoveRecordDown(dtSource, iRowIndex, GetColumnName(grdA.Columns(0)))
        End If

        ' When the move returns Nothing, the grid is not rebound and the selection is unchanged.
        If Not dtSource Is Nothing Then

            BindGrid(grdA, dtSource)
            ' The selection follows the moved row: one less for up, one more for down, with
            ' fNoLess keeping it at least 0. Example: moving row 3 up selects row 2.
            grdA.SelectedIndex = MStrings.fNoLess(iRowIndex + IIf(bMoveUpOrDown, -1, 1), 0)
            ' A page-level hidden input named hidCurrentRow, if present, receives the new index,
            ' so the value posts back with the page.
            Dim hdnRowIndex As HtmlInputHidden = grdA.Page.FindControl("hidCurrentRow")

            If Not hdnRowIndex Is Nothing Then
                hdnRowIndex.Value = grdA.SelectedIndex
            End If

        End If

    End Sub

#Region "FilterBox's Methods"

    '--------------------------------------------------------------------------------
    ' Return TRUE if the fields in angles exist in string.
    '
    ' Return FALSE if the fields in angles not found in string.
    '--------------------------------------------------------------------------------
    Public Function FieldsInAnglesExist(ByVal sExp As String) As Boolean
        '--------------------------------------------------------------------------------

        On Error Resume Next
        Dim iStart As Integer, iEnd As Integer, i As Integer

        ' Looks at each "<" and the next ">" after it. The first bracketed text that is not empty
        ' after trimming, and that holds no space, comma, semicolon or square bracket, makes the
        ' result True. Example: "a <b c> <Price>" skips "b c" and returns True for "Price".
        ' Otherwise the function returns its default, False, and the counter caps the scan at 1000
        ' passes.
        Do While i <= 999 'защита от зацикливания

            ' Each search starts one past the previous "<", so every "<" is tried in turn.
            iStart = InStr(iStart + 1, sExp, "<")

            If iStart > 0 Then

                iEnd = InStr(iStart + 1, sExp, ">")

                If iEnd > 0 Then

                    Dim sCheckString As String = Trim(Mid(sExp, iStart + 1, iEnd - iStart - 1))

                    If sCheckString > "" Then
                        If Not MStrings.ContainsAny(sCheckString, True, " ", ",", ";", "[", "]") Then
                            Return True
                        End If

                    End If

                End If

            Else
                Exit Do

            End If

            i = i + 1
        Loop

    End Function

    '--------------------------------------------------------------------------------
    ' Return Active Filter String from full FiltersString.
    '
    ' * Active Filter - filter in which box "Turn On" is checked.
    '--------------------------------------------------------------------------------
    Public Function GetGetActiveFiltersFromFiltersLine(ByVal sFilters As String) As String
        '--------------------------------------------------------------------------------

        Dim sFiltersParts() As String, sActiveFilters As String = ""
        Dim i As Integer
        Dim sOneFilter As String
        Dim sTurnOn As String, sConj As String, sLeftBracket As String
        Dim sFieldCaption As String, sOp As String
        Dim sValue As String, sRightBracket As String

        ' Filters are separated by "~" and their fields by "|". Each filter whose turn-on field
        ' CBoolPS reads as true is kept unchanged. Example: "1|AND|Name|=|x~0|OR|Age|>|5" gives
        ' "1|AND|Name|=|x". An empty turn-on field counts as "1" through ParseFilterLine.
        sFiltersParts = Split(sFilters, "~")

        For i = 0 To UBound(sFiltersParts)

            sOneFilter = ""
            sTurnOn = "" : sConj = "" : sLeftBracket = ""
            sFieldCaption = "" : sOp = ""
            sValue = "" : sRightBracket = ""

            sOneFilter = sFiltersParts(i)
            ParseFilterLine(sOneFilter, sTurnOn, sConj, sLeftBracket, sFieldCaption, sOp, sValue, sRightBracket, "|")

            If CBoolPS(sTurnOn) Then
                sActiveFilters = sActiveFilters & IIf(sActiveFilters > "", "~", "") & sOneFilter
            End If

        Next

        Return sActiveFilters

    End Function

    '--------------------------------------------------------------------------------
    ' Parse one filter (from filters line) string by all parts and return all values.
    '--------------------------------------------------------------------------------
    Public Sub ParseFilterLine(ByVal sFilterLine As String, Optional ByRef sTurnOn_out As String = "", _
                                 Optional ByRef sConj_out As String = "", Optional ByRef sLeftBracket_out As String = "", _
                                 Optional ByRef sFieldCaption_out As String = "", Optional ByRef sOp_out As String = "", _
                                 Optional ByRef sValue_out As String = "", Optional ByRef sRightBracket_out As String = "", _
                                 Optional ByRef sColDelim As String = "|")
        '--------------------------------------------------------------------------------
        ' Лучше разобрать по колонкам - так как структура при изменении формата может
        ' меняться, а пробел между значений может попадаться просто пробелом
        '--------------------------------------------------------------------------------

        On Error Resume Next

        ' All outputs are reset first, so a line with an unrecognised number of fields returns
        ' empty values.
        sTurnOn_out = ""
        sConj_out = ""
        sLeftBracket_out = ""
        sFieldCaption_out = ""
        sOp_out = ""
        sValue_out = ""
        sRightBracket_out = ""

        'если в конеце строки значения пустые, то их не включает
        If sFilterLine = "" Then Exit Sub

        Dim sParts() As String
        sParts = Split(sFilterLine, sColDelim)

        ' Five fields form a plain filter: turn-on, conjunction, field caption, operator, value.
        ' Seven fields add a left bracket before the caption and a right bracket after the value.
        ' Any other count leaves every output empty.
        Select Case UBound(sParts)

            Case 4 'фильтры 1-го уровня

                sTurnOn_out = sParts(0)
                ' An empty turn-on field means on, and an empty conjunction becomes AND before
                ' MLocalization.TranslateConjInEng is applied.
                If sTurnOn_out = "" Then sTurnOn_out = "1"
                sConj_out = MLocalization.TranslateConjInEng(IIf(sParts(1) = "", "AND", sParts(1)))
                sFieldCaption_out = sParts(2)
                sOp_out = sParts(3)
                sValue_out = sParts(4)

            Case 6 'фильтры 2-го уровня

                sTurnOn_out = sParts(0)
                If sTurnOn_out = "" Then sTurnOn_out = "1"
                sConj_out = MLocalization.TranslateConjInEng(IIf(sParts(1) = "", "AND", sParts(1)))
                sLeftBracket_out = sParts(2)
                sFieldCaption_out = sParts(3)
                sOp_out = sParts(4)
                sValue_out = sParts(5)
                sRightBracket_out = sParts(6)

        End Select

    End Sub

#End Region

    Public Sub RemoveAllSortSigns(ByRef grdA As DataGrid)
        '--------------------------------------------------------------------------------

        Dim Col As DataGridColumn
        Dim sHeaderText As String

        ' Each header is passed through BeforeSubstr with the marker "<img " and then trimmed, so
        ' a header like "Name <img ...>" becomes "Name". Exact-header lookups such as
        ' GetColumnByHeader and GetColIndexByCaption can then match it again.
        For Each Col In grdA.Columns

            sHeaderText = Col.HeaderText
            sHeaderText = Trim(BeforeSubstr(sHeaderText, "<img "))

            Col.HeaderText = sHeaderText

        Next
    End Sub


End Module
