''' <summary>
''' Drives the service's import and export paths end to end, starting each scenario from a fresh
''' host whose returned path, where used, is the working folder. Imports first read a file into a
''' DataSet whose Mapping table pairs source columns with target fields, and that table is handed on
''' to DoImport or ImportScanedFiles. Exports first ask a GetForm call for defaults kept in
''' ExtendedProperties, such as the template and target, and feed them to the matching Export call.
''' Results are checked by reading back the written RTF, CSV, Word and Excel files or by querying
''' the database.
''' </summary>
Public Class ImportExportTests

    <Fact>
    Public Sub ImportFromCsvFileAddsMappedRows()
        ' Under ru-RU a comma is the decimal separator, which the second file's 900,5 depends on.
        ' It also decides how the joined ItemArray formats the sum further down.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("ru-RU") ' as on the web service's server
        Dim sFile As String = IO.Path.Combine(ServiceHost.StartNew(), "import.csv")
        ' Code page 1251 with a header row; the doubled quotes in a cell must come out as one
        ' pair. The two amounts, 700 and 300, are what the later sum checks.
        IO.File.WriteAllText(sFile, "Клиент;Город;Сумма" & vbCrLf & "ООО ""Импорт"";Омск;700" & vbCrLf & "ИП Петров;Омск;300" & vbCrLf, Text.Encoding.GetEncoding(1251))
        ' The import form lists database tables in its DbTables table; this only requires some
        ' entry to mention tblClients.
        Assert.Contains("tblClients", CymeVia.CService1.GetFormImport().Tables("DbTables").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).First(Function(s) s.Contains("tblClients")))

        ' Header names from the first line become SourceField values, and the Mapping table pairs
        ' the city column with a target of the same name. Success shows as
        ' ExtendedProperties("Result") = "1".
        Dim dsImport As DataSet = CymeVia.CService1.ReadImportFile("1", sFile, True, ";", "tblClients")
        Assert.Equal("1", dsImport.ExtendedProperties("Result"))
        Assert.Equal("Город", dsImport.Tables("Mapping").Select("SourceField = 'Город'")(0)("TargetField"))

        ' No key field and no update flag, so both data rows are plain inserts and the message
        ' counts 2.
        Assert.Equal("Импорт успешно завершен. Всего было добавлено записей: 2", CymeVia.CService1.DoImport(sFile, dsImport.Tables("Mapping"), "tblClients", "", False))
        ' The sum reaches 1000 (700 + 300) only if the amount column was mapped to Amount and both
        ' rows got their city.
        Assert.Equal(1000.0, CDbl(CymeVia.CService1.ExecSqlQuery("SELECT SUM(Amount) FROM tblClients WHERE City = 'Омск'")))

        ' A second file in the same session; with bUpdate a row whose "Клиент" is in the table updates it.
        IO.File.WriteAllText(sFile, "Клиент;Сумма" & vbCrLf & "ИП Петров;900,5" & vbCrLf & "ООО ""Новый"";100.25" & vbCrLf, Text.Encoding.GetEncoding(1251))
        ' The second file has other columns, so its mapping is read afresh before importing.
        dsImport = CymeVia.CService1.ReadImportFile("1", sFile, True, ";", "tblClients")
        ' With key field "Клиент" and update on, the row whose client already exists is updated in
        ' place, so only the new client counts as added.
        Assert.Equal("Импорт успешно завершен. Всего было добавлено записей: 1", CymeVia.CService1.DoImport(sFile, dsImport.Tables("Mapping"), "tblClients", "Клиент", True))
        ' COUNT 1 shows no duplicate was inserted, and 300 was replaced by 900.5. MAX(City) still
        ' holds the first import's city because the second file has no city column, so unmapped
        ' fields keep their values on update.
        Assert.Equal("1|900,5|Омск", String.Join("|", CymeVia.CService1.GetDataTableBySql("SELECT COUNT(*), SUM(Amount), MAX(City) FROM tblClients WHERE ClientName = 'ИП Петров'", "1").Rows(0).ItemArray))
        ' The dot form 100.25 parses as well under ru-RU.
        Assert.Equal(100.25, CDbl(CymeVia.CService1.ExecSqlQuery("SELECT Amount FROM tblClients WHERE ClientName = 'ООО ""Новый""'")))

        ' A row with an empty date cell is added with no date.
        IO.File.WriteAllText(sFile, "Клиент;Первый заказ" & vbCrLf & "ООО ""Без даты"";" & vbCrLf & "ООО ""С датой"";01.02.2024" & vbCrLf, Text.Encoding.GetEncoding(1251))
        dsImport = CymeVia.CService1.ReadImportFile("1", sFile, True, ";", "tblClients")
        ' The count of 2 includes the row whose date cell is blank.
        Assert.Equal("Импорт успешно завершен. Всего было добавлено записей: 2", CymeVia.CService1.DoImport(sFile, dsImport.Tables("Mapping"), "tblClients", "", False))
    End Sub

    <Fact>
    Public Sub ScanFolderAndImportTheFilesFound()
        ' Tree: a.txt (five bytes) and c.doc at the top, and b.txt one level down in sub. The
        ' recursion flag and the masks choose among them.
        Dim sFolder As String = IO.Path.Combine(ServiceHost.StartNew(), "Scan")
        IO.Directory.CreateDirectory(IO.Path.Combine(sFolder, "sub"))
        IO.File.WriteAllText(IO.Path.Combine(sFolder, "a.txt"), "12345")
        IO.File.WriteAllText(IO.Path.Combine(sFolder, "sub", "b.txt"), "1")
        IO.File.WriteAllText(IO.Path.Combine(sFolder, "c.doc"), "")

        ' The scan form's Mapping pairs file attributes with tblDocuments fields and is reused
        ' unchanged for the import below.
        Dim dsForm As DataSet = CymeVia.CService1.GetFormScanPath("1", "tblDocuments")
        Assert.Equal("Размер", dsForm.Tables("Mapping").Select("SourceField = 'Размер'")(0)("TargetField"))
        ' Not recursive, with *.txt: the answer is exactly a.txt's full path, so removing it
        ' leaves the empty string, and b.txt in sub is not reached.
        Assert.Equal("", CymeVia.CService1.DoScanPath("1", sFolder, False, "*.txt", "tblDocuments").Replace(IO.Path.Combine(sFolder, "a.txt"), ""))
        ' Recursive, with two masks split on ';': a.txt, sub/b.txt and c.doc come back joined by
        ' '|', three parts.
        Dim sFiles As String = CymeVia.CService1.DoScanPath("1", sFolder, True, "*.txt;*.doc", "tblDocuments")
        Assert.Equal(3, sFiles.Split("|"c).Length)
        ' The folder just scanned is offered again by the next form.
        Assert.Equal(sFolder, CymeVia.CService1.GetFormScanPath("1", "tblDocuments").ExtendedProperties("Folder"))

        ' The '|'-joined path list goes straight into the import, one row per file.
        Assert.Equal("Импорт успешно завершен. Всего было добавлено записей: 3", CymeVia.CService1.ImportScanedFiles("1", "tblDocuments", sFiles, dsForm.Tables("Mapping")))
        ' FileSize is the byte length; "12345" is five bytes.
        Assert.Equal(5L, CLng(CymeVia.CService1.ExecSqlQuery("SELECT FileSize FROM tblDocuments WHERE FileName = 'a.txt'")))
    End Sub

    <Fact>
    Public Sub ExportRecordToRtfByTemplate()
        ServiceHost.StartNew()
        CymeVia.CService1.Authenticate("admin", "admin")
        ' Form for record 2 of tblClients. Its ExtendedProperties give the template path and the
        ' file or folder to write to.
        Dim dsForm As DataSet = CymeVia.CService1.GetFormExportToRtf("tblClients", "2", "1")
        Dim sTemplate As String = dsForm.ExtendedProperties("Template")
        Assert.EndsWith("шаблон.rtf", sTemplate)
        ' The returned value is the written file's path; the output is read back in code page
        ' 1251.
        Dim sFile As String = CymeVia.CService1.ExportToRtf("1", "tblClients", "2", sTemplate, dsForm.ExtendedProperties("FileOrFolder"), True, False, False, "", False, "", False)
        Dim sRtf As String = IO.File.ReadAllText(sFile, Text.Encoding.GetEncoding(1251))
        Assert.Contains("ИП Иванов И.И.", sRtf)
        Assert.Contains("Город: Казань", sRtf)
        ' Sub-table captions come as one '~'-separated string that starts with the separator.
        Assert.Equal("~Заказы~Позиции заказа", CymeVia.CService1.GetFormExportToRtf("tblOrders", "1", "1").ExtendedProperties("SubtableCaptions"))

        ' Each record of order 1's sub table "Позиции заказа" goes into a file of its own.
        Dim sItems As String = IO.Path.Combine(IO.Path.GetDirectoryName(sTemplate), "items.rtf")
        ' A minimal template whose bookmarks name fields of the sub table.
        IO.File.WriteAllText(sItems, "{\rtf1\ansi [ItemName]: [Qty]\par }", Text.Encoding.GetEncoding(1251))
        ' With one file per record and the sub table named, the answer is the written file names
        ' joined by ", ", split back here.
        Dim asFiles() As String = Split(CymeVia.CService1.ExportToRtf("1", "tblOrders", "1", sItems, "", True, False, False, "", True, "Позиции заказа", False), ", ")
        ' Each name ends with _ID_ and the sub-record's ID; the second entry belongs to ID 2.
        Assert.EndsWith("_ID_2.rtf", asFiles(1))
        ' The names carry no folder and sit beside the first export's file, so the path is rebuilt
        ' from it.
        Assert.Contains("Ручки: 5", IO.File.ReadAllText(IO.Path.Combine(IO.Path.GetDirectoryName(sFile), asFiles(1)), Text.Encoding.GetEncoding(1251)))
    End Sub

    <Fact>
    Public Sub ExportCheckedFieldsToCsv()
        ServiceHost.StartNew()
        Dim dsForm As DataSet = CymeVia.CService1.GetFormExportToCsv("tblClients", "", "1")
        ' Only the file name of the proposed target is passed. The last argument lists the
        ' captions to export, which also form the header joined by ';'.
        Dim sFile As String = CymeVia.CService1.ExportToCsv("1", "tblClients", "SELECT * FROM tblClients ORDER BY ID", IO.Path.GetFileName(dsForm.ExtendedProperties("TargetFile")), True, False, ";", "Клиент;Город")
        Dim asLines() As String = IO.File.ReadAllLines(sFile)
        Assert.Equal("Клиент;Город", asLines(0))
        ' Index 2 is the second record in ID order, reduced to the two chosen columns.
        Assert.Equal("ИП Иванов И.И.;Казань", asLines(2))
    End Sub

    <Fact>
    Public Sub ReportGroupedWithSubtotalsSavedIntoTheMenuAndDeleted()
        ServiceHost.StartNew()
        ' Two more clients in one city, both above 5000 so that they pass the filter; together
        ' they make that group's 11800.
        CymeVia.CService1.ExecSqlQuery("INSERT INTO tblClients (ClientName, City, Amount) VALUES ('Казань-2', 'Казань', 5800)")
        CymeVia.CService1.ExecSqlQuery("INSERT INTO tblClients (ClientName, City, Amount) VALUES ('Казань-3', 'Казань', 6000)")
        Dim dsForm As DataSet = CymeVia.CService1.GetFormReport("", "1")
        ' A new report gets the default name Report1, which SaveReport later returns.
        Assert.Equal("Report1", dsForm.ExtendedProperties("ReportName"))
        Dim dtFields As DataTable = CymeVia.CService1.GetFieldsDataTableForReport("", "tblClients")
        For Each dr As DataRow In dtFields.Rows
            ' Only the fields matching ClientName, City or Amount are marked to show.
            dr("Show") = LikesAny(dr("Field"), False, "ClientName", "City", "Amount")
        Next

        ' Groups by City, sorts by Amount descending, keeps Amount > 5000, and totals Amount with
        ' SUM and ClientName with COUNT per group and overall; Amount also feeds a chart.
        Dim sHtml As String = CymeVia.CService1.ShowReportInHtml("Клиенты по городам", "", "tblClients", "", dtFields, "City", True, "Amount|SUM", "Amount DESC", "Amount > 5000", "Amount|SUM~ClientName|COUNT", "Amount", False, True, True, True, "", "", "")
        Assert.Contains("<h1>Клиенты по городам</h1>", sHtml)
        Assert.Contains("Отбор: Amount &gt; 5000", sHtml)
        ' That client's 4200 is under 5000, so the filter drops the row.
        Assert.DoesNotContain("Иванов", sHtml)
        ' Inside the group 6000 precedes 5800, and the group precedes the next city's.
        Assert.True(sHtml.IndexOf("Казань-3") < sHtml.IndexOf("Казань-2") And sHtml.IndexOf("Казань-2") < sHtml.IndexOf("Москва"))
        ' Group footer: the count 2 goes in the caption and 5800 + 6000 = 11800 under Amount, with
        ' the City cell left blank.
        Assert.Contains("<tr class=""GroupFooter""><td>Итого (2):</td><td></td><td align=""right"">11800</td></tr>", sHtml)
        ' The grand footer puts the overall count, four filtered rows, in the first cell and the
        ' filtered total under Amount.
        Assert.Contains("<tr class=""Footer""><td>4</td><td></td><td align=""right"">124800.5</td></tr>", sHtml)
        ' The chart is a second table after the data table; one bar width of 36px is asserted.
        Assert.Matches("</table>\s*<table class=""Chart""(.|\s)*Москва - Сумма(.|\s)*width: 36px", sHtml)

        ' Saving returns the report's name and adds an OpenReport menu item for it. Deleting by
        ' title answers "1" and removes that item.
        Assert.Equal("Report1", CymeVia.CService1.SaveReport("", "<Report><txtReportTitle>Клиенты по городам</txtReportTitle></Report>", "1"))
        Assert.Contains("|Клиенты по городам|OpenReport|Report1", CymeVia.CService1.GetMenuString("1"))
        Assert.Equal("1", CymeVia.CService1.DeleteReport("1", "Клиенты по городам"))
        Assert.DoesNotContain("OpenReport|Report1", CymeVia.CService1.GetMenuString("1"))
    End Sub

    <Fact>
    Public Sub WordAndExcelByTemplateFillTheRecord()
        ServiceHost.StartNew()
        ' Program kind, extension, record ID 2 and user; the form proposes a template ending in
        ' шаблон.docx.
        Dim dsForm As DataSet = CymeVia.CService1.GetFormExportByTemplate("tblClients", "Word", ".docx", "2", "1")
        Assert.EndsWith("шаблон.docx", dsForm.ExtendedProperties("Template"))
        ' The output file is named after the record ID.
        Dim sFile As String = CymeVia.CService1.ExportToWordByTemplate("1", "tblClients", "2", dsForm.ExtendedProperties("Template"), dsForm.ExtendedProperties("FileOrFolder"), True, False, False)
        Assert.EndsWith("2.docx", sFile)
        Using oDoc = DocumentFormat.OpenXml.Packaging.WordprocessingDocument.Open(sFile, False)
            ' InnerText joins all runs with no separators, so captions and values run together.
            Assert.Equal("Карточка клиентаКлиент: ИП Иванов И.И.Город: КазаньСумма: 4200", oDoc.MainDocumentPart.Document.Body.InnerText)
        End Using
        ' An empty field is typed as empty text.
        CymeVia.CService1.ExecSqlQuery("UPDATE tblClients SET City = NULL WHERE ID = 4")
        ' A NULL field yields empty text, so "Город: " is followed directly by the next caption.
        Using oDoc = DocumentFormat.OpenXml.Packaging.WordprocessingDocument.Open(CymeVia.CService1.ExportToWordByTemplate("1", "tblClients", "4", dsForm.ExtendedProperties("Template"), "4.docx", True, False, False), False)
            Assert.Equal("Карточка клиентаКлиент: ООО ""Вектор""Город: Сумма: 1200", oDoc.MainDocumentPart.Document.Body.InnerText)
        End Using
        ' A field that only a subtable holds gets the value of the subtable's first row.
        Dim sOrderTemplate As String = IO.Path.Combine(IO.Path.GetDirectoryName(dsForm.ExtendedProperties("Template")), "order.docx")
        ' Built here with one empty bookmark named ItemName, so the body text afterwards is
        ' exactly what the export wrote into it.
        Using oDoc = DocumentFormat.OpenXml.Packaging.WordprocessingDocument.Create(sOrderTemplate, DocumentFormat.OpenXml.WordprocessingDocumentType.Document)
            oDoc.AddMainDocumentPart().Document = New DocumentFormat.OpenXml.Wordprocessing.Document(New DocumentFormat.OpenXml.Wordprocessing.Body(New DocumentFormat.OpenXml.Wordprocessing.Paragraph(
                New DocumentFormat.OpenXml.Wordprocessing.BookmarkStart With {.Name = "ItemName", .Id = "1"}, New DocumentFormat.OpenXml.Wordprocessing.BookmarkEnd With {.Id = "1"})))
        End Using
        Using oDoc = DocumentFormat.OpenXml.Packaging.WordprocessingDocument.Open(CymeVia.CService1.ExportToWordByTemplate("1", "tblOrders", "1", sOrderTemplate, "order1.docx", True, False, False), False)
            Assert.Equal("Бумага", oDoc.MainDocumentPart.Document.Body.InnerText)
        End Using

        dsForm = CymeVia.CService1.GetFormExportByTemplate("tblClients", "Excel", ".xlsx", "3", "1")
        ' Unlike the Word call, the Excel export receives only the template's file name.
        sFile = CymeVia.CService1.ExportToExcelByTemplate("1", "tblClients", "3", IO.Path.GetFileName(dsForm.ExtendedProperties("Template")), dsForm.ExtendedProperties("FileOrFolder"), True, False, False)
        ' Cells read in document order: each caption cell followed by its value cell.
        Assert.Equal(ExcelCells(sFile), "Клиент|АО ""Северный ветер""|Город|Санкт-Петербург|Сумма|98000")

        ' A cell with text and two fields keeps its text and gets both values; a global constant
        ' and, for a view, a field of its table fill their cells.
        CymeVia.CService1.ExecSqlQuery("CREATE VIEW qdfClients AS SELECT ID, ClientName FROM tblClients")
        ' This template is made through the Excel object model and read back through OpenXML.
        Dim oBook As Excel.Workbook = New Excel.Application().Workbooks.Add()
        oBook.Worksheets(1).Cells(1, 1).Value = "Клиент [ClientName] из [City]"
        oBook.Worksheets(1).Cells(2, 1).Value = "[APPNAME]"
        oBook.Worksheets(1).Cells(3, 1).Value = "[tblClients.City]"
        oBook.SaveAs(IO.Path.Combine(IO.Path.GetDirectoryName(dsForm.ExtendedProperties("Template")), "text.xlsx"))
        sFile = CymeVia.CService1.ExportToExcelByTemplate("1", "tblClients", "2", "text.xlsx", "text2.xlsx", True, False, False)
        ' With the table itself, the qualified [tblClients.City] stays literal.
        Assert.Equal("Клиент ИП Иванов И.И. из Казань|Простой сайт|[tblClients.City]", ExcelCells(sFile))
        ' With the view, which has no City column, the plain [City] stays literal and the
        ' qualified form is filled from the table.
        Assert.Equal("Клиент ИП Иванов И.И. из [City]|Простой сайт|Казань", ExcelCells(CymeVia.CService1.ExportToExcelByTemplate("1", "qdfClients", "2", "text.xlsx", "text3.xlsx", True, False, False)))
    End Sub

    <Fact>
    Public Sub TablePrintToWordAndExcel()
        ServiceHost.StartNew()
        Dim dsForm As DataSet = CymeVia.CService1.GetFormExportTable("tblClients", "Word", ".docx", "", "1")
        ' The query limits output to three records, the caption list picks two columns, and the
        ' title is written above the table.
        Dim sFile As String = CymeVia.CService1.ExportTableToWord("1", "tblClients", "", "SELECT * FROM tblClients WHERE ID <= 3 ORDER BY ID", dsForm.ExtendedProperties("File"), True, "Список клиентов", True, False, "Клиент;Город", "", False, False, False, "")
        Using oDoc = DocumentFormat.OpenXml.Packaging.WordprocessingDocument.Open(sFile, False)
            Dim oTable = oDoc.MainDocumentPart.Document.Body.Elements(Of DocumentFormat.OpenXml.Wordprocessing.Table).Single()
            ' A header row plus the three records.
            Assert.Equal(4, oTable.Elements(Of DocumentFormat.OpenXml.Wordprocessing.TableRow).Count())
            Assert.Equal("КлиентГород", oTable.Elements(Of DocumentFormat.OpenXml.Wordprocessing.TableRow)(0).InnerText)
            Assert.Equal("ИП Иванов И.И.Казань", oTable.Elements(Of DocumentFormat.OpenXml.Wordprocessing.TableRow)(2).InnerText)
            Assert.StartsWith("Список клиентов", oDoc.MainDocumentPart.Document.Body.InnerText)
        End Using

        ' Captions Клиент;Сумма choose the columns; the last rule string makes amounts above 10000
        ' bold.
        sFile = CymeVia.CService1.ExportTableToExcel("1", "tblClients", "", "SELECT * FROM tblClients WHERE ID <= 3 ORDER BY ID", "clients.xlsx", False, "", True, False, True, "Клиент;Сумма", "", False, False, False, "Amount|>|10000|FontBold|0", False)
        ' Only text is compared: the header, then three records, with amounts as plain numbers
        ' using a dot.
        Assert.Equal("Клиент|Сумма|ООО ""Ромашка""|15000.5|ИП Иванов И.И.|4200|АО ""Северный ветер""|98000", ExcelCells(sFile))
    End Sub

    ''' <summary>
    ''' Joins with '|' the InnerText of every cell in the first worksheet part, row by row in
    ''' document order. InnerText is the cell's raw text, so a shared-string cell would give its
    ''' index rather than its string.
    ''' </summary>
    Private Function ExcelCells(ByVal sFile As String) As String
        Using oBook = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Open(sFile, False)
            Return String.Join("|", oBook.WorkbookPart.WorksheetParts.First().Worksheet.Descendants(Of DocumentFormat.OpenXml.Spreadsheet.Cell)().Select(Function(c) c.InnerText))
        End Using
    End Function

End Class
