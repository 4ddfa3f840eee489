' Stand-in for Microsoft Excel (the "Excel.Application" host program), which can't be had here. It
' opens an .xlsx template or makes a new workbook and saves Office Open XML through
' DocumentFormat.OpenXml, with only the members that MExcel calls: workbooks, worksheets, cells and
' ranges (Value, Row, Column, NumberFormat, Font, Interior, EntireRow), SaveAs, Close, Quit.
Namespace Excel

    ''' <summary>
    ''' Imitates the Excel object model over workbooks held in memory as Office Open XML packages.
    ''' Workbooks.Open and Add copy either the file or a freshly built one-sheet package into a
    ''' MemoryStream, and each Workbook is added to the list that Quit goes through. Worksheet and
    ''' Range objects are light views made anew on each call: a Range keeps only its corner cells
    ''' and finds or creates the XML cells through GetCell when it is read or written. Formats are
    ''' never edited in place: Restyle and ChangeFont clone the cell's CellFormat or Font, append
    ''' the copy to the stylesheet and point the cell at it.
    ''' </summary>
    <System.Runtime.InteropServices.ProgId("Excel.Application")>
    Public Class Application

        ''' <summary>
        ''' Visible and DisplayAlerts are only stored and change nothing here, whereas in Excel they
        ''' show the window and turn its prompts on or off.
        ''' </summary>
        Public Property Visible As Boolean
        Public Property DisplayAlerts As Boolean
        Public ReadOnly Property Workbooks As New Workbooks()

        Public Sub Quit()
            For Each oBook As Workbook In Workbooks.m_oList.ToArray()
                oBook.Close()
            Next
        End Sub

    End Class

    Public Class Workbooks

        Friend ReadOnly m_oList As New List(Of Workbook)

        Public Function Open(ByVal Filename As String) As Workbook
            Return AddBook(IO.File.ReadAllBytes(Filename), Filename)
        End Function

        ' A new workbook, with one empty sheet or made from an .xlsx template.
        Public Function Add(Optional ByVal Template As Object = Nothing) As Workbook
            If Template IsNot Nothing AndAlso CStr(Template) > "" Then Return AddBook(IO.File.ReadAllBytes(CStr(Template)), Nothing)
            Dim oStream As New IO.MemoryStream()
            Using oNew = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Create(oStream, DocumentFormat.OpenXml.SpreadsheetDocumentType.Workbook)
                Dim oBookPart = oNew.AddWorkbookPart()
                Dim oSheetPart = oBookPart.AddNewPart(Of DocumentFormat.OpenXml.Packaging.WorksheetPart)()
                oSheetPart.Worksheet = New DocumentFormat.OpenXml.Spreadsheet.Worksheet(New DocumentFormat.OpenXml.Spreadsheet.SheetData())
                oBookPart.Workbook = New DocumentFormat.OpenXml.Spreadsheet.Workbook(New DocumentFormat.OpenXml.Spreadsheet.Sheets(
                    New DocumentFormat.OpenXml.Spreadsheet.Sheet() With {.Name = "Sheet1", .SheetId = 1UI, .Id = oBookPart.GetIdOfPart(oSheetPart)}))
            End Using
            Return AddBook(oStream.ToArray(), Nothing)
        End Function

        Private Function AddBook(ByVal aBytes() As Byte, ByVal sFullName As String) As Workbook
            Dim oStream As New IO.MemoryStream()
            oStream.Write(aBytes, 0, aBytes.Length)
            Dim oBook As New Workbook(Me, DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Open(oStream, True), sFullName)
            m_oList.Add(oBook)
            Return oBook
        End Function

    End Class

    Public Class Workbook
        Inherits OfficeFile

        Private ReadOnly m_oBooks As Workbooks
        Friend ReadOnly m_oBookPart As DocumentFormat.OpenXml.Packaging.WorkbookPart

        Friend Sub New(ByVal oBooks As Workbooks, ByVal oPackage As DocumentFormat.OpenXml.Packaging.SpreadsheetDocument, ByVal sFullName As String)
            MyBase.New(oPackage, sFullName)
            m_oBooks = oBooks
            m_oBookPart = oPackage.WorkbookPart
            ' Cell formats are kept in the styles part, which a new workbook still lacks.
            If m_oBookPart.WorkbookStylesPart Is Nothing Then
                m_oBookPart.AddNewPart(Of DocumentFormat.OpenXml.Packaging.WorkbookStylesPart)().Stylesheet = New DocumentFormat.OpenXml.Spreadsheet.Stylesheet(
                    New DocumentFormat.OpenXml.Spreadsheet.Fonts(New DocumentFormat.OpenXml.Spreadsheet.Font()),
                    New DocumentFormat.OpenXml.Spreadsheet.Fills(
                        New DocumentFormat.OpenXml.Spreadsheet.Fill(New DocumentFormat.OpenXml.Spreadsheet.PatternFill() With {.PatternType = DocumentFormat.OpenXml.Spreadsheet.PatternValues.None}),
                        New DocumentFormat.OpenXml.Spreadsheet.Fill(New DocumentFormat.OpenXml.Spreadsheet.PatternFill() With {.PatternType = DocumentFormat.OpenXml.Spreadsheet.PatternValues.Gray125})),
                    New DocumentFormat.OpenXml.Spreadsheet.Borders(New DocumentFormat.OpenXml.Spreadsheet.Border()),
                    New DocumentFormat.OpenXml.Spreadsheet.CellFormats(New DocumentFormat.OpenXml.Spreadsheet.CellFormat()))
            End If
        End Sub

        ' By number from 1 or by name.
        Public Function Worksheets(ByVal Index As Object) As Worksheet
            Dim aSheets = m_oBookPart.Workbook.Sheets.Elements(Of DocumentFormat.OpenXml.Spreadsheet.Sheet)().ToList()
            ' A name or number that matches no sheet throws a .NET exception here
            ' (InvalidOperationException or ArgumentOutOfRangeException), where Excel raises a
            ' subscript-out-of-range error.
            Dim oSheet = If(TypeOf Index Is String, aSheets.First(Function(s) String.Compare(s.Name, CStr(Index), True) = 0), aSheets(CInt(Index) - 1))
            Return New Worksheet(Me, m_oBookPart.GetPartById(oSheet.Id))
        End Function

        ''' <summary>
        ''' This is always the first sheet here, whereas Excel gives whichever sheet is active,
        ''' which need not be the first.
        ''' </summary>
        Public ReadOnly Property ActiveSheet As Worksheet
            Get
                Return Worksheets(1)
            End Get
        End Property

        Protected Overrides Sub Forget()
            m_oBooks.m_oList.Remove(Me)
        End Sub

    End Class

    Public Class Worksheet

        Friend ReadOnly m_oBook As Workbook
        Friend ReadOnly m_oData As DocumentFormat.OpenXml.Spreadsheet.SheetData

        Friend Sub New(ByVal oBook As Workbook, ByVal oPart As DocumentFormat.OpenXml.Packaging.WorksheetPart)
            m_oBook = oBook
            m_oData = oPart.Worksheet.GetFirstChild(Of DocumentFormat.OpenXml.Spreadsheet.SheetData)()
        End Sub

        Public Function Cells(ByVal RowIndex As Integer, ByVal ColumnIndex As Integer) As Range
            Return New Range(Me, RowIndex, ColumnIndex, RowIndex, ColumnIndex)
        End Function

        ' An address such as "B3" or "A1:C4".
        Public Function Range(ByVal Address As String) As Range
            Dim aParts() As String = Split(Replace(UCase(Address), "$", ""), ":")
            Dim oFirst = ParseReference(aParts(0)), oLast = ParseReference(aParts(UBound(aParts)))
            Return New Range(Me, oFirst.Item1, oFirst.Item2, oLast.Item1, oLast.Item2)
        End Function

        ' From the first to the last cell that the sheet holds.
        Public ReadOnly Property UsedRange As Range
            Get
                Dim aCells = m_oData.Descendants(Of DocumentFormat.OpenXml.Spreadsheet.Cell)().Select(Function(c) ParseReference(c.CellReference)).ToList()
                If aCells.Count = 0 Then Return Cells(1, 1)
                Return New Range(Me, aCells.Min(Function(c) c.Item1), aCells.Min(Function(c) c.Item2), aCells.Max(Function(c) c.Item1), aCells.Max(Function(c) c.Item2))
            End Get
        End Property

        Friend Shared Function ParseReference(ByVal sReference As String) As Tuple(Of Integer, Integer)
            Dim iColumn As Integer = 0, i As Integer = 0
            Do While Char.IsLetter(sReference(i))
                iColumn = iColumn * 26 + Asc(Char.ToUpper(sReference(i))) - 64 : i += 1
            Loop
            Return Tuple.Create(CInt(sReference.Substring(i)), iColumn)
        End Function

        Friend Shared Function Reference(ByVal iRow As Integer, ByVal iColumn As Integer) As String
            Dim sColumn As String = ""
            Do While iColumn > 0
                sColumn = Chr(65 + (iColumn - 1) Mod 26) & sColumn : iColumn = (iColumn - 1) \ 26
            Loop
            Return sColumn & iRow
        End Function

        ' The cell at a place, made (in row and column order) when bCreate is set.
        Friend Function GetCell(ByVal iRow As Integer, ByVal iColumn As Integer, ByVal bCreate As Boolean) As DocumentFormat.OpenXml.Spreadsheet.Cell
            Dim oRow = m_oData.Elements(Of DocumentFormat.OpenXml.Spreadsheet.Row)().FirstOrDefault(Function(r) r.RowIndex.Value = iRow)
            If oRow Is Nothing Then
                If Not bCreate Then Return Nothing
                oRow = New DocumentFormat.OpenXml.Spreadsheet.Row() With {.RowIndex = CUInt(iRow)}
                Dim oNext = m_oData.Elements(Of DocumentFormat.OpenXml.Spreadsheet.Row)().FirstOrDefault(Function(r) r.RowIndex.Value > iRow)
                If oNext Is Nothing Then m_oData.AppendChild(oRow) Else oNext.InsertBeforeSelf(oRow)
            End If
            Dim sReference As String = Reference(iRow, iColumn)
            Dim oCell = oRow.Elements(Of DocumentFormat.OpenXml.Spreadsheet.Cell)().FirstOrDefault(Function(c) c.CellReference.Value = sReference)
            If oCell Is Nothing AndAlso bCreate Then
                oCell = New DocumentFormat.OpenXml.Spreadsheet.Cell() With {.CellReference = sReference}
                Dim oNext = oRow.Elements(Of DocumentFormat.OpenXml.Spreadsheet.Cell)().FirstOrDefault(Function(c) ParseReference(c.CellReference).Item2 > iColumn)
                If oNext Is Nothing Then oRow.AppendChild(oCell) Else oNext.InsertBeforeSelf(oCell)
            End If
            Return oCell
        End Function

    End Class

    ' A rectangle of cells; For Each gives its cells one by one.
    Public Class Range
        Implements IEnumerable

        Private ReadOnly m_oSheet As Worksheet
        Public ReadOnly Property Row As Integer
        Public ReadOnly Property Column As Integer
        Private ReadOnly m_iLastRow, m_iLastColumn As Integer

        Friend Sub New(ByVal oSheet As Worksheet, ByVal iRow As Integer, ByVal iColumn As Integer, ByVal iLastRow As Integer, ByVal iLastColumn As Integer)
            m_oSheet = oSheet : Row = iRow : Column = iColumn : m_iLastRow = iLastRow : m_iLastColumn = iLastColumn
        End Sub

        Private Iterator Function Places() As IEnumerable(Of Range)
            For iRow As Integer = Row To m_iLastRow
                For iColumn As Integer = Column To m_iLastColumn
                    Yield New Range(m_oSheet, iRow, iColumn, iRow, iColumn)
                Next
            Next
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Places().GetEnumerator()
        End Function

        Public ReadOnly Property Cells As Range
            Get
                Return Me
            End Get
        End Property

        ' The whole rows of the range, as far as the sheet holds cells.
        Public ReadOnly Property EntireRow As Range
            Get
                ' Excel's EntireRow spans every column of the sheet, but this one stops at the
                ' last used column.
                Return New Range(m_oSheet, Row, 1, m_iLastRow, Math.Max(m_iLastColumn, m_oSheet.UsedRange.m_iLastColumn))
            End Get
        End Property

        ' The first cell's value (Empty when it has none); setting fills every cell.
        Public Property Value As Object
            Get
                ' For a range of several cells Excel gives a two-dimensional array, but this
                ' getter reads only the first cell.
                Dim oCell = m_oSheet.GetCell(Row, Column, False)
                If oCell Is Nothing OrElse oCell.CellValue Is Nothing AndAlso oCell.InlineString Is Nothing Then Return Nothing
                Dim sText As String = If(oCell.InlineString IsNot Nothing, oCell.InlineString.InnerText, oCell.CellValue.Text)
                ' A date is stored as a serial number, so a date cell reads back here as a Double,
                ' whereas Excel gives a Date for a cell with a date format.
                If oCell.DataType Is Nothing OrElse oCell.DataType.Value = DocumentFormat.OpenXml.Spreadsheet.CellValues.Number Then Return Double.Parse(sText, Globalization.CultureInfo.InvariantCulture)
                If oCell.DataType.Value = DocumentFormat.OpenXml.Spreadsheet.CellValues.SharedString Then
                    Return m_oSheet.m_oBook.m_oBookPart.SharedStringTablePart.SharedStringTable.Elements(Of DocumentFormat.OpenXml.Spreadsheet.SharedStringItem)().ElementAt(CInt(sText)).InnerText
                End If
                If oCell.DataType.Value = DocumentFormat.OpenXml.Spreadsheet.CellValues.Boolean Then Return sText = "1"
                Return sText
            End Get
            Set(ByVal value As Object)
                For Each oPlace As Range In Places()
                    Dim oCell = m_oSheet.GetCell(oPlace.Row, oPlace.Column, True)
                    oCell.CellFormula = Nothing : oCell.CellValue = Nothing : oCell.InlineString = Nothing : oCell.DataType = Nothing
                    If value Is Nothing OrElse IsDBNull(value) Then
                    ElseIf TypeOf value Is Boolean Then
                        oCell.DataType = DocumentFormat.OpenXml.Spreadsheet.CellValues.Boolean : oCell.CellValue = New DocumentFormat.OpenXml.Spreadsheet.CellValue(If(CBool(value), "1", "0"))
                    ElseIf TypeOf value Is Date Then
                        oCell.CellValue = New DocumentFormat.OpenXml.Spreadsheet.CellValue(CDate(value).ToOADate().ToString(Globalization.CultureInfo.InvariantCulture))
                        ' The pattern is fixed as dd.mm.yyyy, whereas Excel takes the date format
                        ' from the system's regional settings.
                        If Style(oCell).NumberFormatId Is Nothing OrElse Style(oCell).NumberFormatId.Value = 0 Then oPlace.NumberFormat = If(CDate(value).TimeOfDay.Ticks = 0, "dd.mm.yyyy", "dd.mm.yyyy hh:mm")
                    ElseIf TypeOf value Is String OrElse TypeOf value Is Char Then
                        ' A string is always stored as text here, whereas Excel turns a string
                        ' that looks like a number, a date or a formula such as "=A1" into one.
                        oCell.DataType = DocumentFormat.OpenXml.Spreadsheet.CellValues.InlineString
                        oCell.InlineString = New DocumentFormat.OpenXml.Spreadsheet.InlineString(New DocumentFormat.OpenXml.Spreadsheet.Text(CStr(value)) With {.Space = DocumentFormat.OpenXml.SpaceProcessingModeValues.Preserve})
                    Else
                        oCell.CellValue = New DocumentFormat.OpenXml.Spreadsheet.CellValue(Convert.ToDouble(value).ToString("R", Globalization.CultureInfo.InvariantCulture))
                    End If
                Next
            End Set
        End Property

        ''' <summary>
        ''' This property can only be written here, whereas Excel can also read a range's number
        ''' format back.
        ''' </summary>
        Public WriteOnly Property NumberFormat As String
            Set(ByVal value As String)
                Dim oFormats = Stylesheet().NumberingFormats
                If oFormats Is Nothing Then oFormats = Stylesheet().PrependChild(New DocumentFormat.OpenXml.Spreadsheet.NumberingFormats())
                Dim oFormat = oFormats.Elements(Of DocumentFormat.OpenXml.Spreadsheet.NumberingFormat)().FirstOrDefault(Function(f) f.FormatCode.Value = value)
                If oFormat Is Nothing Then
                    oFormat = oFormats.AppendChild(New DocumentFormat.OpenXml.Spreadsheet.NumberingFormat() With {.FormatCode = value,
                        .NumberFormatId = CUInt(Math.Max(163, oFormats.Elements(Of DocumentFormat.OpenXml.Spreadsheet.NumberingFormat)().Select(Function(f) CInt(f.NumberFormatId.Value)).DefaultIfEmpty(0).Max()) + 1)})
                    oFormats.Count = CUInt(oFormats.ChildElements.Count)
                End If
                Restyle(Sub(x)
                            x.NumberFormatId = oFormat.NumberFormatId.Value
                            x.ApplyNumberFormat = True
                        End Sub)
            End Set
        End Property

        Public ReadOnly Property Font As Font
            Get
                Return New Font(Me)
            End Get
        End Property

        Public ReadOnly Property Interior As Interior
            Get
                Return New Interior(Me)
            End Get
        End Property

        Friend Function Stylesheet() As DocumentFormat.OpenXml.Spreadsheet.Stylesheet
            Return m_oSheet.m_oBook.m_oBookPart.WorkbookStylesPart.Stylesheet
        End Function

        Friend Function Style(ByVal oCell As DocumentFormat.OpenXml.Spreadsheet.Cell) As DocumentFormat.OpenXml.Spreadsheet.CellFormat
            Return Stylesheet().CellFormats.Elements(Of DocumentFormat.OpenXml.Spreadsheet.CellFormat)().ElementAt(If(oCell Is Nothing OrElse oCell.StyleIndex Is Nothing, 0, CInt(oCell.StyleIndex.Value)))
        End Function

        ' Each cell gets a copy of its format with the change made.
        Friend Sub Restyle(ByVal oChange As Action(Of DocumentFormat.OpenXml.Spreadsheet.CellFormat))
            Dim oFormats = Stylesheet().CellFormats
            For Each oPlace As Range In Places()
                Dim oCell = m_oSheet.GetCell(oPlace.Row, oPlace.Column, True)
                Dim oNew As DocumentFormat.OpenXml.Spreadsheet.CellFormat = Style(oCell).CloneNode(True)
                oChange(oNew)
                oFormats.AppendChild(oNew)
                oFormats.Count = CUInt(oFormats.ChildElements.Count)
                oCell.StyleIndex = CUInt(oFormats.ChildElements.Count - 1)
            Next
        End Sub

        Friend Function FirstFont() As DocumentFormat.OpenXml.Spreadsheet.Font
            Dim oFormat = Style(m_oSheet.GetCell(Row, Column, False))
            Return Stylesheet().Fonts.Elements(Of DocumentFormat.OpenXml.Spreadsheet.Font)().ElementAt(If(oFormat.FontId Is Nothing, 0, CInt(oFormat.FontId.Value)))
        End Function

        Friend Sub ChangeFont(ByVal oChange As Action(Of DocumentFormat.OpenXml.Spreadsheet.Font))
            Dim oFonts = Stylesheet().Fonts
            Restyle(Sub(x)
                        Dim oFont As DocumentFormat.OpenXml.Spreadsheet.Font = oFonts.Elements(Of DocumentFormat.OpenXml.Spreadsheet.Font)().ElementAt(If(x.FontId Is Nothing, 0, CInt(x.FontId.Value))).CloneNode(True)
                        oChange(oFont)
                        oFonts.AppendChild(oFont)
                        oFonts.Count = CUInt(oFonts.ChildElements.Count)
                        x.FontId = CUInt(oFonts.ChildElements.Count - 1) : x.ApplyFont = True
                    End Sub)
        End Sub

        ' VB RGB values (red in the low byte) to and from Excel's ARGB text.
        Friend Shared Function ToArgb(ByVal iColor As Integer) As String
            Return "FF" & Hex(iColor And &HFF).PadLeft(2, "0"c) & Hex((iColor >> 8) And &HFF).PadLeft(2, "0"c) & Hex((iColor >> 16) And &HFF).PadLeft(2, "0"c)
        End Function

        Friend Shared Function FromArgb(ByVal sArgb As String) As Integer
            Dim i As Integer = Convert.ToInt32(Right(sArgb, 6), 16)
            Return ((i >> 16) And &HFF) Or (i And &HFF00) Or ((i And &HFF) << 16)
        End Function

    End Class

    Public Class Font

        Private ReadOnly m_oRange As Range

        Friend Sub New(ByVal oRange As Range)
            m_oRange = oRange
        End Sub

        Public Property Bold As Boolean
            Get
                Dim oBold = m_oRange.FirstFont().GetFirstChild(Of DocumentFormat.OpenXml.Spreadsheet.Bold)()
                Return oBold IsNot Nothing AndAlso (oBold.Val Is Nothing OrElse oBold.Val.Value)
            End Get
            Set(ByVal value As Boolean)
                m_oRange.ChangeFont(Sub(f)
                                        f.RemoveAllChildren(Of DocumentFormat.OpenXml.Spreadsheet.Bold)()
                                        If value Then f.PrependChild(New DocumentFormat.OpenXml.Spreadsheet.Bold())
                                    End Sub)
            End Set
        End Property

        ' Black (0) when the font names no colour.
        Public Property Color As Integer
            Get
                Dim oColor = m_oRange.FirstFont().GetFirstChild(Of DocumentFormat.OpenXml.Spreadsheet.Color)()
                Return If(oColor Is Nothing OrElse oColor.Rgb Is Nothing, 0, Range.FromArgb(oColor.Rgb.Value))
            End Get
            Set(ByVal value As Integer)
                m_oRange.ChangeFont(Sub(f)
                                        Dim oOld = f.GetFirstChild(Of DocumentFormat.OpenXml.Spreadsheet.Color)()
                                        Dim oNew As New DocumentFormat.OpenXml.Spreadsheet.Color() With {.Rgb = Range.ToArgb(value)}
                                        ' In a font the colour comes after bold, italic ... size, before the name.
                                        Dim oBefore = f.ChildElements.FirstOrDefault(Function(e) TypeOf e Is DocumentFormat.OpenXml.Spreadsheet.FontName OrElse TypeOf e Is DocumentFormat.OpenXml.Spreadsheet.FontFamilyNumbering OrElse
                                            TypeOf e Is DocumentFormat.OpenXml.Spreadsheet.FontCharSet OrElse TypeOf e Is DocumentFormat.OpenXml.Spreadsheet.FontScheme)
                                        If oOld IsNot Nothing Then
                                            oOld.InsertAfterSelf(oNew) : oOld.Remove()
                                        ElseIf oBefore IsNot Nothing Then
                                            oBefore.InsertBeforeSelf(oNew)
                                        Else
                                            f.AppendChild(oNew)
                                        End If
                                    End Sub)
            End Set
        End Property

    End Class

    Public Class Interior

        Private ReadOnly m_oRange As Range

        Friend Sub New(ByVal oRange As Range)
            m_oRange = oRange
        End Sub

        ' A solid fill of a VB RGB colour.
        Public WriteOnly Property Color As Integer
            Set(ByVal value As Integer)
                ' Interior.Color can only be set here, whereas Excel can also read it back.
                Dim oFills = m_oRange.Stylesheet().Fills
                oFills.AppendChild(New DocumentFormat.OpenXml.Spreadsheet.Fill(New DocumentFormat.OpenXml.Spreadsheet.PatternFill(
                    New DocumentFormat.OpenXml.Spreadsheet.ForegroundColor() With {.Rgb = Range.ToArgb(value)}) With {.PatternType = DocumentFormat.OpenXml.Spreadsheet.PatternValues.Solid}))
                oFills.Count = CUInt(oFills.ChildElements.Count)
                Dim iFill As UInteger = CUInt(oFills.ChildElements.Count - 1)
                m_oRange.Restyle(Sub(x)
                                     x.FillId = iFill
                                     x.ApplyFill = True
                                 End Sub)
            End Set
        End Property

    End Class

End Namespace
