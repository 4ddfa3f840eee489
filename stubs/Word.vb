' Stand-in for Microsoft Word (the "Word.Application" host program), which can't be had here. It
' opens a .docx template or makes a new document and saves Office Open XML through
' DocumentFormat.OpenXml, with only the members that MWord calls: documents, bookmarks, the
' selection, ranges, tables and their cells, SaveAs, Close, Quit.
Namespace Word

    <System.Runtime.InteropServices.ProgId("Word.Application")>
    Public Class Application

        ''' <summary>
        ''' Only stored: this stub has no window, whereas setting Visible on Word shows or hides its
        ''' window.
        ''' </summary>
        Public Property Visible As Boolean
        Public Property DisplayAlerts As Integer
        Public ReadOnly Property Documents As Documents
        Public ReadOnly Property Selection As Selection

        Public Sub New()
            Documents = New Documents(Me)
            Selection = New Selection()
        End Sub

        Public ReadOnly Property ActiveDocument As Document
            Get
                ' Gives Nothing when no document is open, where Word raises an error.
                Return Documents.m_oList.LastOrDefault()
            End Get
        End Property

        Public Sub Quit(Optional ByVal SaveChanges As Object = Nothing)
            For Each oDoc As Document In Documents.m_oList.ToArray()
                oDoc.Close(SaveChanges)
            Next
        End Sub

    End Class

    Public Class Documents

        Friend ReadOnly m_oList As New List(Of Document)
        Private ReadOnly m_oApp As Application

        Friend Sub New(ByVal oApp As Application)
            m_oApp = oApp
        End Sub

        Public Function Open(ByVal FileName As String) As Document
            ' Only Office Open XML packages such as .docx load here, since the bytes go straight
            ' to WordprocessingDocument.Open; Word also opens .doc and .rtf files.
            Return AddDocument(IO.File.ReadAllBytes(FileName), FileName)
        End Function

        ' A new document, empty or made from a .docx template.
        Public Function Add(Optional ByVal Template As Object = Nothing) As Document
            If Template IsNot Nothing AndAlso CStr(Template) > "" Then Return AddDocument(IO.File.ReadAllBytes(CStr(Template)), Nothing)
            Dim oStream As New IO.MemoryStream()
            Using oNew = DocumentFormat.OpenXml.Packaging.WordprocessingDocument.Create(oStream, DocumentFormat.OpenXml.WordprocessingDocumentType.Document)
                oNew.AddMainDocumentPart().Document = New DocumentFormat.OpenXml.Wordprocessing.Document(
                    New DocumentFormat.OpenXml.Wordprocessing.Body(New DocumentFormat.OpenXml.Wordprocessing.Paragraph()))
            End Using
            Return AddDocument(oStream.ToArray(), Nothing)
        End Function

        Private Function AddDocument(ByVal aBytes() As Byte, ByVal sFullName As String) As Document
            Dim oStream As New IO.MemoryStream()
            oStream.Write(aBytes, 0, aBytes.Length)
            Dim oDoc As New Document(m_oApp, DocumentFormat.OpenXml.Packaging.WordprocessingDocument.Open(oStream, True), sFullName)
            m_oList.Add(oDoc)
            m_oApp.Selection.m_oRange = New Range(oDoc.m_oBody.Elements(Of DocumentFormat.OpenXml.Wordprocessing.Paragraph)().First(), Nothing)
            Return oDoc
        End Function

    End Class

    Public Class Document
        Inherits OfficeFile

        Public ReadOnly Property Application As Application
        Friend ReadOnly m_oBody As DocumentFormat.OpenXml.Wordprocessing.Body

        Friend Sub New(ByVal oApp As Application, ByVal oPackage As DocumentFormat.OpenXml.Packaging.WordprocessingDocument, ByVal sFullName As String)
            MyBase.New(oPackage, sFullName)
            Application = oApp
            m_oBody = oPackage.MainDocumentPart.Document.Body
            If Not m_oBody.Elements(Of DocumentFormat.OpenXml.Wordprocessing.Paragraph)().Any() Then m_oBody.PrependChild(New DocumentFormat.OpenXml.Wordprocessing.Paragraph())
        End Sub

        ' The bookmarks that Word shows; hidden ones (named "_...") are left out.
        Public ReadOnly Property Bookmarks As List(Of Bookmark)
            Get
                ' A zero-based List, unlike Word's Bookmarks collection, which counts from 1 and
                ' also takes a bookmark's name as its index.
                Return m_oBody.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.BookmarkStart)().
                    Where(Function(b) Not CStr(b.Name).StartsWith("_")).Select(Function(b) New Bookmark(Me, b)).ToList()
            End Get
        End Property

        Public ReadOnly Property Tables As Tables
            Get
                Return New Tables(Me)
            End Get
        End Property

        Public ReadOnly Property PageSetup As PageSetup
            Get
                Return New PageSetup(Me)
            End Get
        End Property

        Protected Overrides Sub Forget()
            Application.Documents.m_oList.Remove(Me)
        End Sub

        ' The code also calls quit on a document when it stops on an error; it closes it unsaved.
        Public Sub Quit()
            Close()
        End Sub

    End Class

    Public Class Bookmark

        Private ReadOnly m_oDoc As Document
        Friend ReadOnly m_oStart As DocumentFormat.OpenXml.Wordprocessing.BookmarkStart

        Friend Sub New(ByVal oDoc As Document, ByVal oStart As DocumentFormat.OpenXml.Wordprocessing.BookmarkStart)
            m_oDoc = oDoc : m_oStart = oStart
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return m_oStart.Name
            End Get
        End Property

        Public Sub [Select]()
            Dim oParagraph = m_oStart.Ancestors(Of DocumentFormat.OpenXml.Wordprocessing.Paragraph)().FirstOrDefault()
            If oParagraph Is Nothing Then
                ' A bookmark between paragraphs: it gets a paragraph of its own.
                oParagraph = New DocumentFormat.OpenXml.Wordprocessing.Paragraph()
                m_oStart.InsertAfterSelf(oParagraph)
                oParagraph.AppendChild(m_oStart.CloneNode(True)) : m_oStart.Remove()
            End If
            m_oDoc.Application.Selection.m_oRange = New Range(oParagraph, oParagraph.Elements(Of DocumentFormat.OpenXml.Wordprocessing.BookmarkStart)().FirstOrDefault(Function(b) b.Id = m_oStart.Id), CStr(m_oStart.Id))
        End Sub

    End Class

    Public Class Selection

        Friend m_oRange As Range

        Public ReadOnly Property Range As Range
            Get
                Return m_oRange
            End Get
        End Property

        ' Text replaces what a selected bookmark holds, then the selection stands after it.
        Public Sub TypeText(ByVal Text As String)
            m_oRange = m_oRange.Insert(Text)
        End Sub

        Public Sub TypeParagraph()
            ' The new paragraph goes after the whole current paragraph, so text that follows the
            ' selection stays where it was; Word's TypeParagraph splits the paragraph at the
            ' selection instead.
            Dim oNew = m_oRange.m_oParagraph.InsertAfterSelf(New DocumentFormat.OpenXml.Wordprocessing.Paragraph())
            If m_oRange.m_oParagraph.ParagraphProperties IsNot Nothing Then oNew.AppendChild(m_oRange.m_oParagraph.ParagraphProperties.CloneNode(True))
            m_oRange = New Range(oNew, Nothing)
        End Sub

    End Class

    ' A place in a paragraph (after m_oAfter, or at its start), or a table cell or table.
    Public Class Range

        Friend ReadOnly m_oParagraph As DocumentFormat.OpenXml.Wordprocessing.Paragraph
        Friend ReadOnly m_oAfter As DocumentFormat.OpenXml.OpenXmlElement
        Friend ReadOnly m_sBookmarkId As String
        Friend ReadOnly m_oContainer As DocumentFormat.OpenXml.OpenXmlElement

        Friend Sub New(ByVal oParagraph As DocumentFormat.OpenXml.Wordprocessing.Paragraph, ByVal oAfter As DocumentFormat.OpenXml.OpenXmlElement, Optional ByVal sBookmarkId As String = Nothing)
            m_oParagraph = oParagraph : m_oAfter = oAfter : m_sBookmarkId = sBookmarkId
        End Sub

        Friend Sub New(ByVal oContainer As DocumentFormat.OpenXml.OpenXmlElement)
            m_oContainer = oContainer
        End Sub

        Friend Function Insert(ByVal sText As String) As Range
            Dim oFormat As DocumentFormat.OpenXml.Wordprocessing.Run = Nothing
            If m_sBookmarkId IsNot Nothing Then
                Dim oEnd = m_oAfter.ElementsAfter().OfType(Of DocumentFormat.OpenXml.Wordprocessing.BookmarkEnd)().FirstOrDefault(Function(b) b.Id = m_sBookmarkId)
                If oEnd IsNot Nothing Then
                    For Each oOld In m_oAfter.ElementsAfter().TakeWhile(Function(e) e IsNot oEnd).OfType(Of DocumentFormat.OpenXml.Wordprocessing.Run)().ToList()
                        If oFormat Is Nothing Then oFormat = oOld
                        oOld.Remove()
                    Next
                End If
            End If
            If oFormat Is Nothing AndAlso m_oAfter IsNot Nothing Then oFormat = m_oAfter.ElementsBefore().OfType(Of DocumentFormat.OpenXml.Wordprocessing.Run)().LastOrDefault()
            If oFormat Is Nothing Then oFormat = m_oParagraph.Elements(Of DocumentFormat.OpenXml.Wordprocessing.Run)().FirstOrDefault()
            Dim oRun = NewRun(sText)
            If oFormat IsNot Nothing AndAlso oFormat.RunProperties IsNot Nothing Then oRun.PrependChild(oFormat.RunProperties.CloneNode(True))
            If m_oAfter IsNot Nothing Then
                m_oAfter.InsertAfterSelf(oRun)
            ElseIf m_oParagraph.ParagraphProperties IsNot Nothing Then
                m_oParagraph.ParagraphProperties.InsertAfterSelf(oRun)
            Else
                m_oParagraph.PrependChild(oRun)
            End If
            Return New Range(m_oParagraph, oRun)
        End Function

        Private Shared Function NewRun(ByVal sText As String) As DocumentFormat.OpenXml.Wordprocessing.Run
            Dim oRun As New DocumentFormat.OpenXml.Wordprocessing.Run()
            ' A carriage return or a line feed becomes a line break inside one run, whereas Word's
            ' TypeText turns a carriage return into a new paragraph.
            Dim aLines() As String = Split(Replace(Replace(sText, vbCrLf, vbLf), vbCr, vbLf), vbLf)
            For i As Integer = 0 To UBound(aLines)
                If i > 0 Then oRun.AppendChild(New DocumentFormat.OpenXml.Wordprocessing.Break())
                oRun.AppendChild(New DocumentFormat.OpenXml.Wordprocessing.Text(aLines(i)) With {.Space = DocumentFormat.OpenXml.SpaceProcessingModeValues.Preserve})
            Next
            Return oRun
        End Function

        ' A table's cells counted row by row from 1, as Word's Range.Cells of a table does.
        Public Function Cells(ByVal Index As Integer) As Cell
            Return New Cell(m_oContainer.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.TableCell)().ElementAt(Index - 1))
        End Function

        ' Text added at the end of a cell.
        Public Sub InsertAfter(ByVal Text As Object)
            m_oContainer.Elements(Of DocumentFormat.OpenXml.Wordprocessing.Paragraph)().Last().AppendChild(NewRun(CStr(Text)))
        End Sub

        Public WriteOnly Property Bold As Boolean
            Set(ByVal value As Boolean)
                For Each oRun In m_oContainer.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Run)()
                    If oRun.RunProperties Is Nothing Then oRun.PrependChild(New DocumentFormat.OpenXml.Wordprocessing.RunProperties())
                    oRun.RunProperties.Bold = If(value, New DocumentFormat.OpenXml.Wordprocessing.Bold(), Nothing)
                Next
            End Set
        End Property

    End Class

    Public Class Tables

        Private ReadOnly m_oDoc As Document

        Friend Sub New(ByVal oDoc As Document)
            m_oDoc = oDoc
        End Sub

        ' The table goes after the paragraph that holds the range.
        Public Function Add(ByVal Range As Range, ByVal NumRows As Integer, ByVal NumColumns As Integer) As Table
            Dim oTable As New DocumentFormat.OpenXml.Wordprocessing.Table(New DocumentFormat.OpenXml.Wordprocessing.TableProperties(),
                New DocumentFormat.OpenXml.Wordprocessing.TableGrid(Enumerable.Range(1, NumColumns).Select(Function(i) New DocumentFormat.OpenXml.Wordprocessing.GridColumn())))
            For iRow As Integer = 1 To NumRows
                Dim oRow = oTable.AppendChild(New DocumentFormat.OpenXml.Wordprocessing.TableRow())
                For iCol As Integer = 1 To NumColumns
                    oRow.AppendChild(New DocumentFormat.OpenXml.Wordprocessing.TableCell(New DocumentFormat.OpenXml.Wordprocessing.Paragraph()))
                Next
            Next
            ' Word's Tables.Add puts the table at the range itself and replaces a range that is
            ' not collapsed; here the range's paragraph is kept whole and the table follows it,
            ' with no borders or style until Borders is set, where Word's default behaviour draws
            ' single lines.
            Range.m_oParagraph.InsertAfterSelf(oTable)
            If Not TypeOf oTable.NextSibling() Is DocumentFormat.OpenXml.Wordprocessing.Paragraph Then oTable.InsertAfterSelf(New DocumentFormat.OpenXml.Wordprocessing.Paragraph())
            Return New Table(oTable)
        End Function

    End Class

    Public Class Table

        Private ReadOnly m_oTable As DocumentFormat.OpenXml.Wordprocessing.Table
        Public ReadOnly Property Borders As Borders
        Private m_iWidthType As Integer
        Private m_dWidth As Double

        Friend Sub New(ByVal oTable As DocumentFormat.OpenXml.Wordprocessing.Table)
            m_oTable = oTable
            Borders = New Borders(oTable.GetFirstChild(Of DocumentFormat.OpenXml.Wordprocessing.TableProperties)())
        End Sub

        Public ReadOnly Property Range As Range
            Get
                Return New Range(m_oTable)
            End Get
        End Property

        Public WriteOnly Property AllowAutoFit As Boolean
            Set(ByVal value As Boolean)
                m_oTable.GetFirstChild(Of DocumentFormat.OpenXml.Wordprocessing.TableProperties)().TableLayout = New DocumentFormat.OpenXml.Wordprocessing.TableLayout() With {
                    .Type = If(value, DocumentFormat.OpenXml.Wordprocessing.TableLayoutValues.Autofit, DocumentFormat.OpenXml.Wordprocessing.TableLayoutValues.Fixed)}
            End Set
        End Property

        ' 0 fixed, 1 to the contents, 2 to the window (the page's width).
        Public Sub AutoFitBehavior(ByVal Behavior As Integer)
            AllowAutoFit = (Behavior <> 0)
            If Behavior = 2 Then PreferredWidthType = 2 : PreferredWidth = 100 Else PreferredWidthType = 1
        End Sub

        ' 1 auto, 2 per cent, 3 points.
        Public WriteOnly Property PreferredWidthType As Integer
            Set(ByVal value As Integer)
                m_iWidthType = value : SetWidth()
            End Set
        End Property

        Public WriteOnly Property PreferredWidth As Double
            Set(ByVal value As Double)
                m_dWidth = value : SetWidth()
            End Set
        End Property

        Private Sub SetWidth()
            Dim oWidth As New DocumentFormat.OpenXml.Wordprocessing.TableWidth() With {.Type = DocumentFormat.OpenXml.Wordprocessing.TableWidthUnitValues.Auto, .Width = "0"}
            If m_iWidthType = 2 Then oWidth.Type = DocumentFormat.OpenXml.Wordprocessing.TableWidthUnitValues.Pct : oWidth.Width = CStr(CInt(m_dWidth * 50))
            If m_iWidthType = 3 Then oWidth.Type = DocumentFormat.OpenXml.Wordprocessing.TableWidthUnitValues.Dxa : oWidth.Width = CStr(CInt(m_dWidth * 20))
            m_oTable.GetFirstChild(Of DocumentFormat.OpenXml.Wordprocessing.TableProperties)().TableWidth = oWidth
        End Sub

    End Class

    Public Class Cell

        Private ReadOnly m_oCell As DocumentFormat.OpenXml.Wordprocessing.TableCell

        Friend Sub New(ByVal oCell As DocumentFormat.OpenXml.Wordprocessing.TableCell)
            m_oCell = oCell
        End Sub

        Public ReadOnly Property Range As Range
            Get
                Return New Range(m_oCell)
            End Get
        End Property

        Public WriteOnly Property WordWrap As Boolean
            Set(ByVal value As Boolean)
                If m_oCell.TableCellProperties Is Nothing Then m_oCell.PrependChild(New DocumentFormat.OpenXml.Wordprocessing.TableCellProperties())
                m_oCell.TableCellProperties.NoWrap = If(value, Nothing, New DocumentFormat.OpenXml.Wordprocessing.NoWrap())
            End Set
        End Property

    End Class

    ' Line styles: 0 none, 1 single. Colours are VB RGB values.
    Public Class Borders

        Private ReadOnly m_oProperties As DocumentFormat.OpenXml.Wordprocessing.TableProperties
        Private m_iInsideStyle, m_iOutsideStyle, m_iInsideColor, m_iOutsideColor As Integer

        Friend Sub New(ByVal oProperties As DocumentFormat.OpenXml.Wordprocessing.TableProperties)
            m_oProperties = oProperties
        End Sub

        Public WriteOnly Property Enable As Boolean
            Set(ByVal value As Boolean)
                m_iInsideStyle = If(value, 1, 0) : m_iOutsideStyle = m_iInsideStyle : Apply()
            End Set
        End Property

        Public WriteOnly Property InsideLineStyle As Integer
            Set(ByVal value As Integer)
                m_iInsideStyle = value : Apply()
            End Set
        End Property

        Public WriteOnly Property OutsideLineStyle As Integer
            Set(ByVal value As Integer)
                m_iOutsideStyle = value : Apply()
            End Set
        End Property

        Public Property InsideColor As Integer
            Get
                Return m_iInsideColor
            End Get
            Set(ByVal value As Integer)
                m_iInsideColor = value : Apply()
            End Set
        End Property

        Public WriteOnly Property OutsideColor As Integer
            Set(ByVal value As Integer)
                m_iOutsideColor = value : Apply()
            End Set
        End Property

        Private Sub Apply()
            m_oProperties.TableBorders = New DocumentFormat.OpenXml.Wordprocessing.TableBorders(
                Line(New DocumentFormat.OpenXml.Wordprocessing.TopBorder(), m_iOutsideStyle, m_iOutsideColor),
                Line(New DocumentFormat.OpenXml.Wordprocessing.LeftBorder(), m_iOutsideStyle, m_iOutsideColor),
                Line(New DocumentFormat.OpenXml.Wordprocessing.BottomBorder(), m_iOutsideStyle, m_iOutsideColor),
                Line(New DocumentFormat.OpenXml.Wordprocessing.RightBorder(), m_iOutsideStyle, m_iOutsideColor),
                Line(New DocumentFormat.OpenXml.Wordprocessing.InsideHorizontalBorder(), m_iInsideStyle, m_iInsideColor),
                Line(New DocumentFormat.OpenXml.Wordprocessing.InsideVerticalBorder(), m_iInsideStyle, m_iInsideColor))
        End Sub

        Private Shared Function Line(ByVal oBorder As DocumentFormat.OpenXml.Wordprocessing.BorderType, ByVal iStyle As Integer, ByVal iColor As Integer) As DocumentFormat.OpenXml.Wordprocessing.BorderType
            ' Any non-zero style draws a single line here, so Word's other line styles, such as
            ' double (7), come out single.
            oBorder.Val = If(iStyle = 0, DocumentFormat.OpenXml.Wordprocessing.BorderValues.Nil, DocumentFormat.OpenXml.Wordprocessing.BorderValues.Single)
            oBorder.Size = 4
            oBorder.Color = Hex(iColor And &HFF).PadLeft(2, "0"c) & Hex((iColor >> 8) And &HFF).PadLeft(2, "0"c) & Hex((iColor >> 16) And &HFF).PadLeft(2, "0"c)
            Return oBorder
        End Function

    End Class

    ' Orientation: 0 portrait, 1 landscape.
    Public Class PageSetup

        Private ReadOnly m_oDoc As Document

        Friend Sub New(ByVal oDoc As Document)
            m_oDoc = oDoc
        End Sub

        Public WriteOnly Property Orientation As Integer
            Set(ByVal value As Integer)
                ' Only the body's last section properties change, whereas Word's
                ' Document.PageSetup sets the orientation of every section.
                Dim oSection = m_oDoc.m_oBody.Elements(Of DocumentFormat.OpenXml.Wordprocessing.SectionProperties)().LastOrDefault()
                If oSection Is Nothing Then oSection = m_oDoc.m_oBody.AppendChild(New DocumentFormat.OpenXml.Wordprocessing.SectionProperties())
                Dim oSize = oSection.GetFirstChild(Of DocumentFormat.OpenXml.Wordprocessing.PageSize)()
                If oSize Is Nothing Then oSize = oSection.PrependChild(New DocumentFormat.OpenXml.Wordprocessing.PageSize() With {.Width = 11906UI, .Height = 16838UI})
                Dim iLong As UInteger = Math.Max(oSize.Width.Value, oSize.Height.Value), iShort As UInteger = Math.Min(oSize.Width.Value, oSize.Height.Value)
                oSize.Width = If(value = 1, iLong, iShort) : oSize.Height = If(value = 1, iShort, iLong)
                oSize.Orient = If(value = 1, DocumentFormat.OpenXml.Wordprocessing.PageOrientationValues.Landscape, DocumentFormat.OpenXml.Wordprocessing.PageOrientationValues.Portrait)
            End Set
        End Property

    End Class

End Namespace
