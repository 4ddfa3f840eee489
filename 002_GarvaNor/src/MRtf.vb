Imports System.IO
Imports System.Math
Imports Microsoft.VisualBasic.Compatibility
Imports System.Reflection

''' <summary>
''' Fills templates whose bookmarks are written in square brackets with values from a DataSet, and
''' writes the result to a file. ExportToRtf reads an RTF template, swaps its header for a fixed one
''' and passes the body to InsertIntoTextBookmarksAndWithRepeat. That routine splits off at most one
''' repeat block and sends each piece to SearchBookmarksAndInsert, which resolves single bookmarks;
''' a bookmark naming the table becomes an RTF table through GetTableDataRtf and the public
''' DataTableToRtfTable. InsertIntoRtfBookmarksAndWithRepeat is a wider resolver that also covers
''' row counts, constants, related tables and embedded SELECT queries run on the connection.
''' Failures come back as strings starting with "ОШИБКА", which callers test with Like, not as
''' exceptions.
''' </summary>
Public Module MRtf

    'Заполняем RTF-шаблон данными и сохраняем результат в файл
    Public Function ExportToRtf(sUserIdOrRole As String, sDbTable As String, sKeyFieldValue As String, _
                                sTemplate As String, sTargetFile As String, Optional bTableFieldHeaders As Boolean = True, _
                                Optional bTableFieldFooters As Boolean = True, Optional bPrint As Boolean = False, _
                                Optional sSaveFileNameInField As String = "", Optional bEachRecord As Boolean = False, _
                                Optional sInTable As String = "", Optional ByRef dsData As DataSet = Nothing, _
                                Optional ByRef oCon As OleDb.OleDbConnection = Nothing) As String

        ' Any runtime error jumps to PROC_ERR. The function returns the target path on success. It
        ' returns a message starting with "ОШИБКА: " for a missing template, a failed fill or a
        ' runtime error. With an empty template path nothing is written and "" is returned, but
        ' the target folder is still created.
        On Error GoTo PROC_ERR

        Dim lFilledBookmarksCount As Integer
        Dim dtA As DataTable
        Dim lPos As Integer
        Dim oWsr As StreamReader
        Dim oWsw As StreamWriter
        Dim sAllContent As String
        Dim sResultContent As String
        Dim sRtfHeaders As String = ""
        Dim sInfo As String = ""
        Dim sRecord As String
        ' The default result stays "" when sTemplate is empty, because both template branches
        ' below require a non-empty path.
        ExportToRtf = ""

        ' The string comparison sTemplate > "" is true for any non-empty text. An empty template
        ' path skips both the existence check and the whole fill.
        If sTemplate > "" Then
            If Not FileExists(sTemplate) Then Return "ОШИБКА: Не найден файл-шаблон " + sTemplate
        End If

        ' sPath is treated as a folder. If FolderExists reports it missing, it is created, so
        ' File.Create below can open the target in a directory that did not exist yet.
        Dim sPath As String = GetPathToFile(sTargetFile, False, "")
        If Not FolderExists(sPath) Then CreateFolder(sPath)

        If sTemplate > "" Then

            ' The target is created, or truncated if it already exists, before the template is
            ' read, so the output file exists even when the fill fails. Reader and writer use the
            ' same code page (1251), so single-byte template text passes through to the output
            ' unchanged.
            oWsw = New IO.StreamWriter(System.IO.File.Create(sTargetFile), System.Text.Encoding.GetEncoding(1251))

            'Прочитаем шаблон в строку
            oWsr = New StreamReader(sTemplate, System.Text.Encoding.GetEncoding(1251))
            sAllContent = oWsr.ReadToEnd()
            Debug.Assert(sAllContent.Length > 0)

            ' Everything up to and including the first ";}}" is dropped, and Mid with lPos + 3
            ' starts right after those three characters. For example, if ";}}" begins at position
            ' 120, the kept body starts at 123 and the fixed header in sRtfHeaders takes the place
            ' of what was cut. If ";}}" is absent, the whole text is kept and no header is
            ' prepended.
            lPos = InStr(1, sAllContent, ";}}")
            Debug.Assert(lPos > 0)
            If lPos > 0 Then
                sAllContent = Mid(sAllContent, lPos + 3)
                sRtfHeaders = "{\rtf1\ansi\ansicpg1251\deff0\deflang1049{\fonttbl{\f0\fswiss\fcharset204{\*\fname Arial;}Arial CYR;}}"
            End If

            ' sAllContent is kept untouched, so a failed fill can still write the unfilled body
            ' instead of the error text.
            sResultContent = sAllContent

            ' The DataSet must hold a table named sDbTable. It is the row source for every
            ' bookmark. bIsRtf is passed as True so that bookmark names are cleaned of RTF control
            ' words before lookup.
            dtA = dsData.Tables(sDbTable)
            sResultContent = InsertIntoTextBookmarksAndWithRepeat(sResultContent, sDbTable, _
                                                                  bTableFieldHeaders, bTableFieldFooters, lFilledBookmarksCount, True, dtA, , dsData)
            ' Like "ОШИБКА*" detects the error prefix used across the module. The caller receives
            ' the message, while the file still gets the fixed header plus the unfilled template
            ' body.
            If sResultContent Like "ОШИБКА*" Then
                sRecord = sRtfHeaders + sAllContent
                ExportToRtf = sResultContent
            Else
                sRecord = sRtfHeaders + sResultContent
                ExportToRtf = sTargetFile
            End If

            ' The output is header plus body. Closing the writer flushes the encoded text to the
            ' file.
            oWsw.Write(sRecord)
            oWsr.Close()
            oWsw.Close()

        End If

        Exit Function
        '---------------------------------------------------------------------------------------
PROC_ERR:
        ' Builds "number description" from Err. Either stream may still be Nothing if the error
        ' came early, so each is closed only when set. The message is returned with the error
        ' prefix.
        sInfo = Err.Number & " " & Err.Description
        If oWsr IsNot Nothing Then oWsr.Close()
        If oWsw IsNot Nothing Then oWsw.Close()
        Return "ОШИБКА: " + sInfo

    End Function

    'Заполняем закладки RTF-шаблона значениями из таблиц набора данных
    Private Function InsertIntoRtfBookmarksAndWithRepeat(sUserIdOrRole As String, dsData As DataSet, sContent As String, _
                                                     Optional bTableFieldHeaders As Boolean = True, Optional bTableFieldFooters As Boolean = False, _
                                                     Optional ByRef lFilledBookmarksCount_out As Integer = 0, _
                                                     Optional ByRef oCon As OleDb.OleDbConnection = Nothing) As String

        ' Scans the content left to right for "[...]" bookmarks and replaces each with a value
        ' from dsData. It returns the filled text, "" when dsData has no tables, or an error
        ' string. Each bookmark is tried in this order: a .COUNT or _COUNT row count, the main
        ' table's name as a whole RTF table, a field of the main table, a "table.field" reference,
        ' a "table_fields" sub-table, a constant, an embedded SELECT query, and finally a column
        ' in any other table.
        On Error GoTo PROC_ERR

        Dim bIsDateTime As Boolean
        Dim bHasBeenChanged As Boolean
        Dim lColNo As Integer
        Dim dtA As DataTable
        Dim dtE As DataTable = Nothing
        Dim dtB As DataTable
        Dim dtC As DataTable
        Dim dtD As DataTable
        Dim alRepeatAllCount As Integer
        Dim iEnd As Integer
        Dim lColCount As Integer
        Dim lRowCount As Integer
        Dim iStart As Integer
        Dim sB4 As String
        Dim sAftThen As String
        Dim sBm As String
        Dim sLefts As String = ""
        Dim sWidth As String = ""
        Dim sTable2Name As String
        Dim sType As String = ""
        Dim sFormat As String
        Dim sInfo As String = ""
        Dim sField2 As String
        Dim sFieldCaption As String
        Dim sNamePostfix As String
        Dim sNamePrefix As String = ""
        Dim sField1 As String
        Dim keyRecordIdValue As String
        Dim sTable1Name As String
        Dim sRtfGridColWidth As String = ""
        Dim sSetting As String
        Dim sFullTable As String = ""
        Dim sSql As String = ""
        Dim sTable1 As String = ""
        Dim sRecord As String

        ' The counter is restarted, so it reports only bookmarks replaced in this call.
        lFilledBookmarksCount_out = 0

        If dsData Is Nothing OrElse dsData.Tables.Count = 0 Then Return ""

        ' The main table is the first table of the set, unless that table is named "tblSettings";
        ' then the second is used. dtC is the main table, and field bookmarks read from it.
        sTable2Name = dsData.Tables(0).TableName
        If sTable2Name = "tblSettings" Then
            sTable2Name = dsData.Tables(1).TableName
        End If

        dtC = dsData.Tables(sTable2Name)
        ' dtE stays Nothing when the set has no "Constants" table, and the constants lookup below
        ' then receives Nothing.
        If dsData.Tables.Contains("Constants") Then dtE = dsData.Tables("Constants")

        'Откроем шаблон
        InsertIntoRtfBookmarksAndWithRepeat = sContent
        Debug.Assert(InsertIntoRtfBookmarksAndWithRepeat.Length > 0)

        iStart = 0
        iEnd = 0

        ' The scan runs only when the text holds both "[" and "]".
        If ContainsAll(InsertIntoRtfBookmarksAndWithRepeat, "[", "]") Then

            ' The pass counter caps the loop at 1000 bookmarks. This bounds the work even when
            ' inserted values keep bringing in new brackets.
            alRepeatAllCount = 0
            Do

                sBm = ""
                sAftThen = ""
                sB4 = ""
                sRecord = ""
                sFormat = ""
                bIsDateTime = False
                sField2 = ""
                sFullTable = ""
                bHasBeenChanged = False

                'Mark:AllCountRows
                iStart = InStr(iStart + 1, InsertIntoRtfBookmarksAndWithRepeat, "[")
                ' The search restarts one character past the previous "[", not after the inserted
                ' value, so text put in by a replacement is itself scanned on later passes. For
                ' example, replacing "[A]" at position 10 with "x[B]" puts "[" at 11, and the next
                ' search finds "[B]". An unmatched bookmark is simply stepped over.
                If iStart > 0 Then
                    iEnd = InStr(iStart + 1, InsertIntoRtfBookmarksAndWithRepeat, "]")
                    ' A bookmark needs at least one character between its brackets. "[]", where
                    ' iEnd equals iStart + 1, or a "[" with no later "]" ends the scan.
                    If iEnd > iStart + 1 Then
                        ' sAftThen holds the text before the "[" and sB4 the text after the "]".
                        ' Every branch rebuilds the content as sAftThen + value + sB4.
                        sAftThen = Left(InsertIntoRtfBookmarksAndWithRepeat, iStart - 1)
                        sB4 = Mid(InsertIntoRtfBookmarksAndWithRepeat, iEnd + 1)
                        sBm = Trim(Mid(InsertIntoRtfBookmarksAndWithRepeat, iStart + 1, iEnd - iStart - 1))
                        ' Brace groups wrapped around the name are stripped. If a backslash
                        ' control word is still left, ConvertRtfLine reduces the name to plain
                        ' text, so a bookmark broken up by RTF formatting still matches.
                        sBm = RemoveAllStartAndEndSubstrs(sBm, True, "{", "}")
                        If Contains(sBm, "\", False, 0) Then sBm = ConvertRtfLine(sBm)
                        If sBm = "EndDate" Then Debug.Assert(True)
                        ' ParseEnding rewrites sBm from the bracket-free name and fills sType and
                        ' bIsDateTime. Every branch then passes sType with the value to
                        ' ProcessEndings.
                        ParseEnding(RemoveBrackets(sBm, "[", "]"), sBm, sType, bIsDateTime)
                        ' For example, "[tblItems.COUNT]" or "[tblItems_COUNT]" takes the text
                        ' before the first "." or "_" as the table name. The value inserted is
                        ' that table's Rows.Count.
                        If LikesAny(sBm, False, "*.COUNT", "*_COUNT") Then
                            sTable1 = BeforeAnySubstr(sBm, True, ".", "_")
                            sRecord = dsData.Tables(sTable1).Rows.Count
                            InsertIntoRtfBookmarksAndWithRepeat = sAftThen + ProcessEndings(sRecord, sType) + sB4
                            bHasBeenChanged = True

                        ElseIf sBm = sTable2Name Then
                            'Mark:RepeatRec
                            sRtfGridColWidth = ""
                            ' A bookmark equal to the main table's name becomes the whole main
                            ' table, built by the private DataTableToRtfTable overload. Default
                            ' column widths are used because sRtfGridColWidth was just cleared.
                            sRecord = DataTableToRtfTable(dtC, bTableFieldHeaders, bTableFieldFooters, "", sRtfGridColWidth)
                            InsertIntoRtfBookmarksAndWithRepeat = sAftThen + ProcessEndings(sRecord, sType) + sB4
                            bHasBeenChanged = True

                            'Mark:RepeatTable
                            'Ищем отдельно стоящее поле дочерней таблицы
                        ElseIf FieldExistsInDataTable(dtC, sBm, "", "") Then
                            'Mark:InsertFieldIntoRec
                            sRecord = GetColumnText(dtC, sBm, -1, False, True, True, sFormat, bIsDateTime, False, False, 0, True, sLefts, sWidth, "")
                            InsertIntoRtfBookmarksAndWithRepeat = sAftThen + ProcessEndings(sRecord, sType) + sB4
                            bHasBeenChanged = True

                            '<(dbtable)(.(field)|_(field).(calc) / .(calc))>
                            'Ищем поле дочерней таблицы, быть может и с табуляцией, в том числе
                        ElseIf sBm Like "[tq][bd][lf]*.*" Then
                            sTable1 = BeforeSubstr(sBm, ".", False, 1, True, True, False, 0)
                            sField2 = AfterSubstr(sBm, ".", False, 1, False, False, 1, 0)
                            ' The tables are tried in order: the main table itself, then a table
                            ' IsPairTables pairs with it (still read from dtC), then any other
                            ' table in the set, and last a database query.
                            If sTable2Name = sTable1 Then
                                sRecord = GetColumnText(dtC, sField2, -1, False, False, True, sFormat, bIsDateTime, UCase(sField2) = "COUNT", False, 0, True, "", "", "")
                                InsertIntoRtfBookmarksAndWithRepeat = sAftThen + ProcessEndings(sRecord, sType) + sB4
                                bHasBeenChanged = True
                            ElseIf IsPairTables(sTable2Name, sTable1) Then
                                sRecord = GetColumnText(dtC, sField2, -1, False, False, True, sFormat, bIsDateTime, UCase(sField2) = "COUNT", False, 0, True, "", "", "")
                                InsertIntoRtfBookmarksAndWithRepeat = sAftThen + ProcessEndings(sRecord, sType) + sB4
                                bHasBeenChanged = True
                            ElseIf dsData.Tables.Contains(sTable1) Then
                                dtD = dsData.Tables(sTable1)
                                sRecord = GetColumnText(dtD, sField2, -1, False, False, True, sFormat, bIsDateTime, UCase(sField2) = "COUNT", False, 0, True, "", "", "")
                                InsertIntoRtfBookmarksAndWithRepeat = sAftThen + ProcessEndings(sRecord, sType) + sB4
                                bHasBeenChanged = True
                            Else
                                ' For qdfOrders paired with qdfMain the key column is fixed as
                                ' ClientID; otherwise GuessForeignKeyByDbTable derives it. The
                                ' key's value in the main table must be non-empty and numeric to
                                ' run "SELECT * FROM table WHERE ID = value". A non-numeric value
                                ' inserts empty text. A key column missing from dtC leaves the
                                ' bookmark in place.
                                If sTable2Name = "qdfOrders" And sTable1 = "qdfMain" Then
                                    sField1 = "ClientID"
                                Else
                                    sField1 = GuessForeignKeyByDbTable(sTable1)
                                End If
                                If FieldExistsInDataTable(dtC, sField1, "", "") Then
                                    keyRecordIdValue = GetFieldValue(dtC, sField1, -1, "", "", False, Nothing, False, False, "", False, "", False, -1)
                                    If keyRecordIdValue > "" AndAlso IsNumeric(keyRecordIdValue) Then
                                        sFullTable = "SELECT * FROM " + sTable1 + " WHERE ID = " + keyRecordIdValue
                                        dtA = DbGetDataTableBySql(sFullTable, oCon, "")
                                        If DataTableIsOpen(dtA, True, False, 0) Then
                                            sRecord = GetColumnText(dtA, sField2, -1, False, False, False, "", False, False, False, 0, True, "", "", "")
                                        End If
                                    Else
                                        sRecord = ""
                                    End If
                                    InsertIntoRtfBookmarksAndWithRepeat = sAftThen + ProcessEndings(sRecord, sType) + sB4
                                    bHasBeenChanged = True
                                End If
                            End If

                            'Ищем поля таблиц с названиями sTable1_sField2.sField3, но без точки, но с символом подчёркивания (и обычно без табуляции)
                        ElseIf sBm Like "[tq][bd][lf]*" Then

                            'Ищем 1 символ подчёркивания
                            If sBm Like "*_*" Then
                                sNamePrefix = AfterSubstr(sBm, "_", False, 1, False, False, 1, 0)
                                sTable1 = BeforeSubstr(sBm, "_", False, 1, True, True, False, 0)
                                sNamePrefix = Replace(sNamePrefix, "_", ", ")

                                'Применяем установки пользователя к ширине колонок
                                If sTable1 <> sTable2Name Then
                                    sSetting = sUserIdOrRole & "." & sTable2Name & "." & sTable1 & ".GridColWidth"
                                Else
                                    sSetting = sUserIdOrRole & "." + sTable1 + ".GridColWidth"
                                End If
                                sRtfGridColWidth = DbGetDbSetting(sSetting, oCon)
                            End If

                            sRecord = DataTableToRtfTable(dsData.Tables(sTable1), bTableFieldHeaders, bTableFieldFooters, sNamePrefix, sRtfGridColWidth)

                            InsertIntoRtfBookmarksAndWithRepeat = sAftThen + ProcessEndings(sRecord, sType) + sB4
                            bHasBeenChanged = True

                            'Ищем закладку среди констант
                        ElseIf RecordExists(dtE, sBm, "", "0", "1", sRecord) Then
                            InsertIntoRtfBookmarksAndWithRepeat = sAftThen + ProcessEndings(sRecord, sType) + sB4
                            bHasBeenChanged = True

                            'Mark:SelectQuery
                        ElseIf IsSelectQuery(sBm, False, 0, "") Then
                            Debug.Assert(True)
                            sFullTable = sBm
                            If ContainsBookmarksInAngles(sFullTable, "<", ">", False, True) Then
                                sFullTable = ReplaceSomethingInAngles(sFullTable, dtC, "NULL", "", "")
                            End If
                            sTable1Name = GetFromClauseTable(sFullTable, True)
                            dtA = DbGetDataTableBySql(sFullTable, oCon, sInfo)

                            If DataTableIsOpen(dtA, True, False, 0) And sInfo = "" Then
                                lColCount = dtA.Columns.Count
                                Debug.Assert(lColCount > 0)
                                lRowCount = dtA.Rows.Count
                                'Если таблица из 1 строки, 1 колонки
                                If lColCount = 1 And lRowCount = 1 Then
                                    'Если 1 колонка, то поля показываем просто несколько строк подряд, а не в таблице
                                    sField2 = dtA.Columns(0).ColumnName
                                    sRecord = GetFieldValue(dtA, sField2, -1, "", "", False, Nothing, False, False, "", False, "", False, -1)
                                Else
                                    'Если колонок >1 и/или строк >1
                                    sNamePostfix = ""
                                    For lColNo = 0 To dtA.Columns.Count - 1
                                        sField2 = ""
                                        sSetting = ""
                                        sFieldCaption = ""
                                        sField2 = dtA.Columns(lColNo).ColumnName
                                        sFieldCaption = dtA.Columns(lColNo).Caption
                                        sSetting = sTable1Name & "." & sField2 & ".Caption"
                                        sSql = "SELECT SettingValue FROM tblSettings WHERE SettingName = " + Quotes(sSetting, "'", False, True, "", False)
                                        sFieldCaption = DbExecSqlQuery(sSql, 0, False, False, sInfo, oCon, Nothing)
                                        ' Each caption is the tblSettings value named
                                        ' "fromTable.column.Caption", or the column name when no
                                        ' value is stored. The captions are joined with ";". For
                                        ' example, columns Name and Price with a stored caption
                                        ' "Cost" only for Price give "Name;Cost".
                                        sNamePostfix = IIf(sNamePostfix > "", sNamePostfix + ";", "") & IIf(sFieldCaption > "", sFieldCaption, sField2)
                                    Next
                                    'Mark:GetRepeatRows
                                    sRecord = GetTableDataRtf(dtA, sFullTable, bTableFieldHeaders, bTableFieldFooters, sNamePrefix, sNamePostfix)
                                End If
                            Else
                                GoTo PROC_ERR
                            End If
                            InsertIntoRtfBookmarksAndWithRepeat = sAftThen + ProcessEndings(sRecord, sType) + sB4
                            bHasBeenChanged = True

                            'Ищем поле во всех таблицах, кроме основной и Настроек
                        Else
                            ' As a last resort, every table except the main one and tblSettings is
                            ' searched for a column matching the name. Each match rebuilds the
                            ' content from the same sAftThen and sB4, so when several tables
                            ' match, the last one wins.
                            For Each dtB In dsData.Tables
                                If Not EqualsAny(dtB.TableName, sTable2Name, "tblSettings") Then
                                    If ColumnExistsEx(dtB, sBm, Nothing) Then
                                        sField2 = GetColumnDataField(dtB, sBm)
                                        sRecord = GetColumnText(dtB, sField2, -1, False, False, True, sFormat, bIsDateTime, False, False, 0, True, "", "", "")
                                        InsertIntoRtfBookmarksAndWithRepeat = sAftThen + ProcessEndings(sRecord, sType) + sB4
                                        bHasBeenChanged = True
                                    End If
                                End If
                            Next
                            ' This block holds only an assertion that never fails. A bookmark that
                            ' matched nothing stays in the text as written.
                            If Not bHasBeenChanged Then
                                If Not ContainsAny(sBm, False, " ", ":") And Len(sBm) > 2 And Len(sBm) < 16 Then
                                    Debug.Assert(True)
                                End If
                            End If
                        End If
                        ' Only bookmarks whose branch set bHasBeenChanged are counted.
                        lFilledBookmarksCount_out = lFilledBookmarksCount_out + IIf(bHasBeenChanged, 1, 0)
                    Else
                        Exit Do
                    End If
                Else
                    ' No further "[" exists, so the scan is complete.
                    iStart = 0
                    iEnd = 0
                    Exit Do
                End If
                alRepeatAllCount = alRepeatAllCount + 1
            Loop While alRepeatAllCount < 1000
        End If

        Exit Function
        '---------------------------------------------------------------------------------------
PROC_ERR:
        ' The error number and description are returned with the error prefix in place of the
        ' content.
        sInfo = Err.Number & " " & Err.Description
        Return "ОШИБКА: " + sInfo

    End Function

    'Заполняем закладки текстового или RTF-шаблона, повторяя блок между [REPEAT] и [/REPEAT] для каждой строки таблицы
    Public Function InsertIntoTextBookmarksAndWithRepeat(sContent As String, sDbTable As String, Optional bTableFieldHeaders As Boolean = True, _
                                                         Optional bTableFieldFooters As Boolean = False, Optional lFilledBookmarksCount_out As Integer = 0, _
                                                         Optional bIsRtf As Boolean = False, Optional dtA As DataTable = Nothing, _
                                                         Optional iRow As Integer = 0, Optional dsMain As DataSet = Nothing) As String

        ' Fills a template that may hold one repeat block. The text before and after the block is
        ' filled once against row iRow. The block body is filled once per row of dtA, and the
        ' copies are joined by line breaks. Without a block, the whole text is filled once. Only
        ' the first repeat mark found is expanded.
        Dim lEndIn As Integer
        Dim lIn As Integer
        lFilledBookmarksCount_out = 0
        Dim lEndMarkPos As Integer
        Dim sBefore As String
        Dim sOperation As String
        Dim sEndMark As String
        Dim sRepeatMark As String = ""
        Dim sRepeatBody As String = ""
        Dim sRow As String
        Dim sRows As String = ""
        sBefore = ""
        Dim sAfterMark As String
        Dim sResult As String
        Dim sAfter As String = ""
        Dim iRowNo As Integer

        sOperation = "InsertIntoTextBookmarksAndWithRepeat"
        sResult = sContent
        ' SearchForRepeatMark returns the mark text with its start and end positions; lIn stays 0
        ' when there is no mark.
        sRepeatMark = SearchForRepeatMark(sResult, lIn, lEndIn)
        If lIn > 0 Then
            sBefore = Left(sResult, lIn - 1)
            sAfterMark = Mid(sResult, lEndIn + 1)
            'Закрывающая закладка повтора
            sEndMark = Replace(sRepeatMark, "[", "[/")
            lEndMarkPos = InStr(1, sAfterMark, sEndMark, CompareMethod.Text)
            If lEndMarkPos > 0 Then
                ' The body is the text between the two marks, and sAfter begins right after the
                ' closing mark. Without a closing mark, sRepeatBody stays empty and the template
                ' is filled as if it had no block.
                sRepeatBody = MyTrim(Left(sAfterMark, lEndMarkPos - 1), "")
                sAfter = MyTrim(Mid(sAfterMark, lEndMarkPos + Len(sEndMark)), "")
            End If
        End If

        If sRepeatBody = "" Then
            sResult = SearchBookmarksAndInsert(sResult, dtA, iRow, sDbTable, bTableFieldHeaders, bTableFieldFooters, sOperation, lFilledBookmarksCount_out, bIsRtf)
        Else
            sBefore = SearchBookmarksAndInsert(sBefore, dtA, iRow, sDbTable, bTableFieldHeaders, bTableFieldFooters, sOperation, lFilledBookmarksCount_out, bIsRtf)
            sAfter = SearchBookmarksAndInsert(sAfter, dtA, iRow, sDbTable, bTableFieldHeaders, bTableFieldFooters, sOperation, lFilledBookmarksCount_out, bIsRtf)
            ' A sub-repeat block is kept as written, marks included, between the filled parts.
            If RemoveBrackets(sRepeatMark, "[", "]") Like "REPEATSUB_[tq][bd][lf]*" Then
                ' The Mid length runs from the opening "[" to the last character of the closing
                ' mark. For example, with "[REPEATSUB]" at 10..20 and "[/REPEATSUB]" (12
                ' characters) found at position 5 of the text after it, that is absolute position
                ' 25. The length is 20 - 10 + 5 + 12 = 27, covering positions 10 to 36.
                sResult = sBefore & Mid(sContent, lIn, lEndIn - lIn + lEndMarkPos + Len(sEndMark)) & vbCrLf & sAfter
            ElseIf RemoveBrackets(sRepeatMark, "[", "]") = "REPEATSUB" Then
                sResult = sBefore & Mid(sContent, lIn, lEndIn - lIn + lEndMarkPos + Len(sEndMark)) & vbCrLf & sAfter
            Else
                'Повторяем блок для каждой строки таблицы
                For iRowNo = 0 To dtA.Rows.Count - 1
                    sRow = ""
                    sRow = SearchBookmarksAndInsert(sRepeatBody, dtA, iRowNo, sDbTable, bTableFieldHeaders, bTableFieldFooters, sOperation, lFilledBookmarksCount_out, bIsRtf)
                    If StartsWith(sRow, "\par" + vbCrLf, False) Then sRow = MyTrim(Mid(sRow, 5), "")
                    ' Copies are joined by CRLF and placed between the filled before and after
                    ' parts. With zero rows the result is before, two line breaks, then after.
                    sRows = IIf(sRows > "", sRows + vbCrLf, "") & sRow
                Next
                sResult = sBefore + vbCrLf + sRows + vbCrLf + sAfter
            End If
        End If

        Return sResult

    End Function

    'Очищаем содержимое строки, в которой встретился управляющий символ, от RTF-форматирования
    Private Function ConvertRtfLine(sRtfLine As String) As String

        ' Reduces a bookmark name that picked up RTF markup to its plain text. First it drops line
        ' breaks and the \lang1049 and \lang1033 words. It then works from the first backslash: a
        ' hex escape \'hh becomes its character, and any other control word is deleted. A second
        ' pass repeats this from the last backslash. Finally all spaces and surrounding braces are
        ' removed. On Error Resume Next means a failing step is skipped and the partly converted
        ' text is kept.
        On Error Resume Next

        Dim bHasChanged As Boolean
        Dim iPos2 As Integer
        Dim iPos As Integer
        Dim iHex As Integer
        Dim sRepl As String
        Dim sHex As String
        Dim sLeft As String
        Dim sSubstr As String

        ConvertRtfLine = MyTrim(sRtfLine, "")
        ConvertRtfLine = Replace(ConvertRtfLine, vbCrLf, "")
        ConvertRtfLine = Replace(ConvertRtfLine, vbCr, "")
        ConvertRtfLine = Replace(ConvertRtfLine, "\lang1049", "")
        ConvertRtfLine = Replace(ConvertRtfLine, "\lang1033", "")

        Do
            'Найдём в строке начало первого управляющего символа
            iPos = InStr(1, ConvertRtfLine, "\")
            If iPos > 0 Then
                sLeft = Left(ConvertRtfLine, iPos - 1)
                sSubstr = Mid(ConvertRtfLine, iPos)
                ' The control word ends at the nearest "\", space, "{" or "}" after its backslash.
                ' iPos2 is counted from the character after the backslash and is used as a length
                ' from the backslash. For example, in "\b Name" the text after the backslash is "b
                ' Name" with the space at 2, so "\b" is removed and MyTrim leaves "Name".
                iPos2 = GetNearestSubstrIn(Mid(sSubstr, 2), True, "\", " ", "{", "}")
                If iPos2 > 0 Then
                    sRepl = Left(sSubstr, iPos2)
                Else
                    sRepl = sSubstr
                End If

                ' For a hex escape, the two digits after "\'" become "&Hhh" and CInt converts
                ' them; "\'c0" gives &HC0, which is 192, then Chr(192). The four-character escape
                ' is cut from the front of sSubstr, and the character is spliced in after sLeft.
                If sRepl Like "\'??*" Then
                    'Делаем отдельный подзапрос для конца юникодного символа-апострофа
                    sHex = Left(sSubstr, 4)
                    sRepl = "&H" + UCase(Mid(sSubstr, 3, 2))
                    iHex = CInt(sRepl)
                    If iHex > 0 Then
                        sRepl = Chr(iHex)
                        ConvertRtfLine = sLeft + sRepl + RemoveStartSubstr(sSubstr, sHex, False, False)
                        bHasChanged = True
                    End If
                Else
                    ' Any other control word is removed wherever it occurs in the line, not only
                    ' at this position, because Replace covers the whole string.
                    ConvertRtfLine = MyTrim(Replace(ConvertRtfLine, sRepl, ""), "")
                End If
            Else
                Exit Do
            End If
        Loop

        ' This pass works from the last backslash. An escape is replaced everywhere it occurs; any
        ' other control word is cut off from that backslash to the end of the line.
        Do
            'Найдём в строке начало последнего управляющего символа
            iPos = InStrRev(ConvertRtfLine, "\")
            If iPos > 0 Then
                sSubstr = Mid(ConvertRtfLine, iPos)

                If sSubstr Like "\'??*" Then
                    'Делаем отдельный подзапрос для конца юникодного символа-апострофа
                    sHex = Left(sSubstr, 4)
                    sRepl = "&H" + UCase(Mid(sHex, 3, 2))
                    iHex = CInt(sRepl)
                    If iHex > 0 Then
                        sRepl = Chr(iHex)
                        ConvertRtfLine = Replace(ConvertRtfLine, sHex, sRepl)
                        bHasChanged = True
                    End If
                Else
                    ConvertRtfLine = MyTrim(RemoveEndSubstr(ConvertRtfLine, sSubstr, False, True), "")
                End If
            Else
                Exit Do
            End If
        Loop

        ' All spaces are removed, so a name returned from here never contains one; "Start Date"
        ' becomes "StartDate".
        ConvertRtfLine = Replace(ConvertRtfLine, " ", "")

        ConvertRtfLine = MyTrim(RemoveAllStartAndEndSubstrs(ConvertRtfLine, True, "{", "}"), "")

    End Function

    'Строим RTF-таблицу по колонкам таблицы данных, ширину колонок берём из установок
    Private Function DataTableToRtfTable(dtA As DataTable, Optional bTableFieldHeaders As Boolean = True, _
                                         Optional bTableFieldFooters As Boolean = False, _
                                         Optional sFields As String = "", Optional sGridColWidth As String = "") As String

        ' Builds RTF table rows from dtA: an optional header row of captions, one row per data
        ' row, and an optional footer row of empty cells. Each column's right edge adds a width
        ' read from sGridColWidth entries such as "Field=width", or 1500 twips when none is found.
        ' When sFields is given, only the listed columns of a copy of the table are kept. The
        ' result is "" for a closed or empty table.
        Dim bRemove As Boolean
        Dim bFooters As Boolean
        Dim bHeaders As Boolean
        Dim lColNo As Integer
        Dim lPos As Integer
        Dim lColLefts As Integer
        Dim lRowCount As Integer
        Dim lRowNo As Integer
        Dim sAlign As String
        Dim sField As String
        Dim sFieldType As String
        Dim sFormat As String
        Dim sInsert As String
        Dim sTableFullBorder As String
        Dim sValue As String
        Dim sWidth As String
        Dim bHasDateMdy As Boolean

        If Not DataTableIsOpen(dtA, True, False, 0) Then Return ""

        sInsert = ""
        lRowCount = dtA.Rows.Count
        If lRowCount <= 0 Then Return ""

        bHeaders = bTableFieldHeaders
        bFooters = bTableFieldFooters

        ' \trowd opens a row definition with a cell gap and single 10-twip borders on every side
        ' and on the inner lines. Every row repeats it, because each RTF row carries its own
        ' definition.
        sTableFullBorder = "\trowd" + _
            "\trgaph50" + _
             "\trrh0" + _
             "\trleft0" + _
             "\trbrdrt\brdrs\brdrw10" + _
             "\trbrdrl\brdrs\brdrw10" + _
             "\trbrdrb\brdrs\brdrw10" + _
             "\trbrdrr\brdrs\brdrw10" + _
             "\trbrdrh\brdrs\brdrw10" + _
             "\trbrdrv\brdrs\brdrw10" + _
             "\brdrs\brdrw10"

        'Убираем из таблицы колонки, которых нет в списке полей
        If sFields > "" Then
            ' Columns are removed from a copy, so the caller's table keeps all of its columns.
            ' Walking from the last index down keeps the remaining indices valid while removing. A
            ' column not named as a whole word in sFields is dropped. ProductCalc and ProductName
            ' are kept whenever "Product" is listed.
            dtA = dtA.Copy()
            For lColNo = dtA.Columns.Count - 1 To 0 Step -1
                sField = ""
                bRemove = False
                sField = dtA.Columns(lColNo).ColumnName
                If ContainsWholeWord(sFields, sField, False, "[!A-zА-я0-9_]", 0, "", "") Then
                    Debug.Assert(True)
                Else
                    bRemove = True
                    If EqualsAny(sField, "ProductCalc", "ProductName") Then
                        If ContainsWholeWord(sFields, "Product", False, "[!A-zА-я0-9_]", 0, "", "") Then bRemove = False
                    End If
                End If
                If bRemove Then dtA.Columns.Remove(sField)
            Next
        End If

        'Строка -1 - шапка, строка lRowCount - подвал
        For lRowNo = IIf(bHeaders, -1, 0) To lRowCount - 1 + IIf(bFooters, 1, 0)

            lColLefts = 0
            sInsert = sInsert + vbNewLine + sTableFullBorder
            For lColNo = 0 To dtA.Columns.Count - 1
                sField = dtA.Columns(lColNo).ColumnName
                sInsert = sInsert + vbNewLine + "\clvertalt" + _
                        vbNewLine + "\clbrdrt\brdrs\brdrw10" + _
                        vbNewLine + "\clbrdrl\brdrs\brdrw10" + _
                        vbNewLine + "\clbrdrb\brdrs\brdrw10" + _
                        vbNewLine + "\clbrdrr\brdrs\brdrw10" + _
                        vbNewLine + "\clcbpat8" + _
                        vbNewLine + "\cltxlrtb"
                ' The field is found as a whole word in the settings string, and the integer after
                ' the next "=" is taken. With "Name=2000;Price=800" the edges are \cellx2000, then
                ' \cellx2800. A missing or zero width adds 1500.
                lPos = GetWholeWordIn(sGridColWidth, sField, 1)
                sWidth = If(lPos > 0, Mid(sGridColWidth, lPos), "")
                sWidth = GetStartingIntegerNumber(AfterSubstr(sWidth, "=", False, 1, False, False, 1, 0))
                lColLefts = lColLefts + IIf(Val(sWidth) > 0, Val(sWidth), 1500)
                sInsert = sInsert + vbNewLine + "\cellx" + CStr(lColLefts)
            Next

            sInsert = sInsert + vbNewLine + "\pard" + _
            vbNewLine + "\ri0" + vbNewLine + _
            "\nowidctlpar" + vbNewLine + _
            "\widctlpar" + vbNewLine + _
            "\intbl" + vbNewLine + _
            "{\cgrid0"

            For lColNo = 0 To dtA.Columns.Count - 1
                sField = ""
                sFieldType = ""
                sFormat = ""
                sAlign = ""
                sValue = ""
                sField = dtA.Columns(lColNo).ColumnName
                sFieldType = dtA.Columns(lColNo).DataType.Name
                ' Numeric columns are right-aligned, Boolean columns centred, and all others
                ' left-aligned.
                If NumericFieldType(sFieldType, False, False, bHasDateMdy) Then
                    sAlign = "\qr "
                ElseIf sFieldType = "Boolean" Then
                    sAlign = "\qc "
                Else
                    sAlign = "\ql "
                End If

                'Центруем строку шапки и заголовки полей
                If bHeaders And lRowNo = -1 Then
                    ' Header cells show the column Caption in centred italics, with backslashes
                    ' doubled so they print literally.
                    sValue = dtA.Columns(lColNo).Caption
                    sValue = Replace(sValue, "\", "\\")
                    sInsert = sInsert + vbNewLine + "\qc \i " + sValue + "\cell "
                ElseIf bFooters And lRowNo = lRowCount Then
                    sValue = Replace(sValue, "\", "\\")
                    sValue = Replace(sValue, vbCr, "\par ")
                    sInsert = sInsert + vbNewLine + sAlign + sValue + "\cell "
                Else
                    sValue = GetFieldValue(dtA, sField, -1, sFormat, "", True, Nothing, True, False, "", False, "", False, lRowNo)
                    sValue = Replace(sValue, "\", "\\")
                    sInsert = sInsert + vbNewLine + sAlign + sValue + "\cell "
                End If
            Next

            ' The cell group is closed, \row ends the row, and the final \pard after the loop
            ' leaves table mode.
            sInsert = sInsert + vbNewLine + "}"
            sInsert = sInsert + vbNewLine + "\pard\nowidctlpar\widctlpar\intbl\adjustright {\row}"
        Next
        sInsert = sInsert + vbNewLine + "\pard"

        Return sInsert

    End Function


    '20160111
    'Получаем форматированную строку
    Public Function GetTableDataRtf(dtA As DataTable, sSql As String, Optional bTableFieldHeaders As Boolean = True, _
                                   Optional bTableFieldFooters As Boolean = True, _
                                   Optional sFields As String = "", _
                                   Optional sFieldCaptions As String = "") As String

        ' Decides which columns to show and passes them to the public DataTableToRtfTable. When no
        ' field list is given, it is taken from the SELECT clause of sSql if one is passed.
        ' Otherwise it comes from the query text stored on the table.
        Dim sList As String
        Dim sRes As String
        Dim sRtfFields As String

        If sSql > "" Then
            sRtfFields = sSql
            If sFields = "" Then
                sFields = GetSelectClause(sSql, -1, True)
            End If
            If sFields > "" Then
                sList = sFields
                If Contains(sList, "#;", False, 0) Then
                    'Пока исключительно для 7 версии списка заявок
                    sList = Replace(sList, "#;", "'AbsolutePosition';")
                End If
                sList = Replace(sList, ";", ", ")
                sRtfFields = ReplaceStartSubstr(sRtfFields, "SELECT * ", "SELECT " + sList + " ", False)
            End If
        Else
            If DataTableIsOpen(dtA, True, False, 0) Then
                ' The query text is read from the table's "SQL" extended property. If the table is
                ' not open, sFields stays as passed.
                sSql = dtA.ExtendedProperties("SQL")
                sFields = GetSelectClause(sSql, -1, True)
            End If
        End If

        Debug.Assert(sFields > "")

        ' Because a String comes second, this call resolves to the public overload, which takes
        ' the field list and captions in that order.
        sRes = DataTableToRtfTable(dtA, sFields, bTableFieldHeaders, bTableFieldFooters, sFieldCaptions)

        Return sRes

    End Function


    ''' <summary>
    ''' Builds RTF rows for the columns named in sFields, in the listed order, split on the
    ''' delimiter GetDelim finds with ";" as the default. Widths and alignment come from
    ''' FillColWidthAndAlignment. A "#" entry is a running row-number column. Header captions are
    ''' taken by position from sFieldCaptions, or else from the column's Caption.
    ''' </summary>
    Public Function DataTableToRtfTable(dtA As DataTable, sFields As String, Optional bTableFieldHeaders As Boolean = True, _
                                        Optional bTableFieldFooters As Boolean = False, _
                                        Optional sFieldCaptions As String = "") As String

        'Mark:DataTableToRtfTable - начало

        Dim sListFieldCaption() As String
        Dim bFooters As Boolean
        Dim iColWidth As Integer
        Dim sListFields() As String
        Dim bHeaders As Boolean
        Dim ofield As Object
        Dim iCol As Integer
        Dim lShiftDataRowN As Integer
        Dim iColCount As Integer
        Dim iOrdPos As Integer
        Dim iColWidthIfNone As Integer
        Dim iFieldsCount As Integer
        Dim iDtRowCount As Integer
        Dim iColLeftNext As Integer
        Dim iDtRowN As Integer
        Dim sAlign As String
        Dim sDelim As String
        Dim sField As String
        Dim sFieldCaption As String
        Dim sFieldType As String
        Dim sFormat As String
        Dim sAllInsert As String
        Dim sTableFullBorder As String
        Dim sValue As String

        If Not DataTableIsOpen(dtA, True, False, 0) Then
            Return ""
        End If

        sAllInsert = ""
        ofield = Nothing
        sAlign = ""
        sFormat = ""

        iDtRowCount = dtA.Rows.Count
        If iDtRowCount <= 0 Then Return ""

        '1. Добавляем к строкам, выбранным запросом, строки шапки и подвала
        bHeaders = bTableFieldHeaders
        bFooters = bTableFieldFooters
        ' The header and footer each add one row to the loop. For example, four data rows with
        ' both enabled give rows 1 to 6, where row 1 is the header.
        If bHeaders Then iDtRowCount = iDtRowCount + 1
        If bFooters Then iDtRowCount = iDtRowCount + 1

        '2. Разбираем список полей
        sDelim = GetDelim(sFields, ";")
        sListFields = Split(sFields, sDelim)
        ' The field count is the number of split entries, so an empty list still yields a single
        ' entry.
        iFieldsCount = UBound(sListFields) + 1

        ' sListFieldCaption stays Nothing when no captions are given, and both column loops test
        ' for that before indexing it.
        If sFieldCaptions > "" Then
            sDelim = GetDelim(sFieldCaptions, ";")
            sListFieldCaption = Split(sFieldCaptions, sDelim)
        Else
            Debug.Assert(True)
        End If

        '#################################################################


        '######################
        'Вставляем значения полей в строки
        iColWidthIfNone = CInt(9700 / iFieldsCount) 'Делим ширину документа на количество колонок в таблице
        sTableFullBorder = "\trowd" + _
            "\trgaph50" + _
             "\trrh0" + _
             "\trleft0" + _
             "\trbrdrt\brdrs\brdrw10" + _
             "\trbrdrl\brdrs\brdrw10" + _
             "\trbrdrb\brdrs\brdrw10" + _
             "\trbrdrr\brdrs\brdrw10" + _
             "\trbrdrh\brdrs\brdrw10" + _
             "\trbrdrv\brdrs\brdrw10" + _
             "\brdrs\brdrw10"
        'Mark:DataTableToRtfTable
        For iDtRowN = 1 To iDtRowCount

            iColLeftNext = 0
            sAllInsert = sAllInsert + vbNewLine + sTableFullBorder
            ' Each row repeats the cell edges. The first column's edge is its own width, middle
            ' columns add their widths, and the last column is pinned at 9600. Widths 400, 2400
            ' and 1000 give edges 400, 2800 and 9600. With a single column, its edge is just its
            ' width.
            iColCount = UBound(sListFields)
            For iCol = 0 To iColCount

                sField = ""
                sFieldType = ""
                sFieldCaption = ""

                'Mark:DataTableToRtfTable-ColsLoop
                'Выбираем имя i-колонки таблицы из шаблона
                sField = Trim(sListFields(iCol))
                ' An empty entry is replaced by its index as text, so in "Name;;Price" the middle
                ' column is named "1".
                If sField = "" Then sField = CStr(iCol)
                If Not sListFieldCaption Is Nothing Then
                    If iCol <= UBound(sListFieldCaption) Then
                        sFieldCaption = sListFieldCaption(iCol)
                    End If
                End If
                ' The type is read only for names that are real columns. A name matching no width
                ' rule leaves iColWidth at the previous column's value, or 0 for the first column.
                If dtA.Columns.Contains(sField) Then sFieldType = dtA.Columns(sField).DataType.Name

                'Mark:DataTableToRtfTable-DoColHead
                sAllInsert = sAllInsert + vbNewLine + "\clvertalt" + _
                        vbNewLine + "\clbrdrt\brdrs\brdrw10" + _
                        vbNewLine + "\clbrdrl\brdrs\brdrw10" + _
                        vbNewLine + "\clbrdrb\brdrs\brdrw10" + _
                        vbNewLine + "\clbrdrr\brdrs\brdrw10" + _
                        vbNewLine + "\clcbpat8" + _
                        vbNewLine + "\cltxlrtb"

                'Mark:Setup
                'pre Colwidths and Aligns and Formats
                FillColWidthAndAlignment(sField, sFieldType, sFieldCaption, iColWidth, sAlign, "")

                'После того, как определена ширина колонки:
                If iCol = 0 Then
                    'Сохраняем отступ 1 колонки
                    iColLeftNext = iColWidth
                ElseIf iCol = UBound(sListFields) Then
                    'Последняя колонка доходит до края таблицы
                    iColLeftNext = 9600
                Else
                    'Сохраняем отступы остальных колонок
                    iColLeftNext = iColLeftNext + iColWidth
                End If

                'Добавляем все колонки строки вместе
                sAllInsert = sAllInsert + vbNewLine + "\cellx" + CStr(iColLeftNext)
            Next
            'Mark:DataTableToRtfTable-DoRows
            sAllInsert = sAllInsert + vbNewLine + "\pard" + _
            vbNewLine + "\ri0" + vbNewLine + _
            "\nowidctlpar" + vbNewLine + _
            "\widctlpar" + vbNewLine + _
            "\intbl" + vbNewLine + _
            "{\cgrid0"

            'Mark:DataTableToRtfTable-DoValue
            For iCol = 0 To UBound(sListFields)
                'Устанавливаем переменные
                sField = ""
                sFieldType = ""
                iOrdPos = 0 '0 = обычное поле или шапка обычного поля,
                '1 = Шапка №-колонки, 2 = Строка №-колонки, 3 = Подвал №-колонки, 4 = Подвал обычного поля
                sAlign = ""
                sFormat = ""
                sValue = ""

                sField = Trim(sListFields(iCol))
                If dtA.Columns.Contains(sField) Then sFieldType = dtA.Columns(sField).DataType.Name
                ' The "#" column has no DataColumn of its own; its cells are filled from the row
                ' counter below.
                If sField = "#" Then
                    'Обычно мы попадаем с #-колонкой в отдельную внешнюю подтаблицу-список внутри ProtocolObject,
                    'потому что если есть #-колонка, то она же дублируемая-Repeated-таблица (сейчас конец 2015 года)
                    Debug.Assert(True)
                ElseIf sField = "" Then
                    ' An empty field name takes the DataColumn at the same position.
                    ofield = dtA.Columns(iCol)
                ElseIf Not IsPicField(sField, sFieldType, True) Then
                    ofield = dtA.Columns(sField)
                End If

                ' This second call supplies the format and alignment used for the value cells.
                FillColWidthAndAlignment(sField, sFieldType, sFieldCaptions, iColWidth, sAlign, sFormat)

                'Центруем строку шапки и заголовки полей
                If bHeaders And iDtRowN = 1 Then
                    ' The "#" column is headed "№". Other columns use the caption list entry at
                    ' the same position when one exists, otherwise the DataColumn's Caption.
                    If sField = "#" Then
                        sValue = "№"
                    ElseIf Not ofield Is Nothing Then
                        If Not sListFieldCaption Is Nothing AndAlso iCol <= UBound(sListFieldCaption) Then
                            sValue = sListFieldCaption(iCol)
                        Else
                            sValue = CType(ofield, DataColumn).Caption
                        End If
                    End If
                    sValue = Replace(sValue, "\", "\\")
                    sAllInsert = sAllInsert + vbNewLine + "\qc \i " + sValue + "\cell "
                Else
                    If sField = "#" Then
                        ' The number shown excludes the header row, so with headers the first data
                        ' row (iDtRowN 2) shows 1.
                        sValue = CStr(iDtRowN - IIf(bHeaders, 1, 0))
                    Else
                        ' This maps the 1-based RTF row to the 0-based data row. With headers,
                        ' iDtRowN 2 reads row 0; without headers, iDtRowN 1 reads row 0.
                        lShiftDataRowN = iDtRowN - 1 - IIf(bHeaders, 1, 0)
                        sValue = GetFieldValue(dtA, sField, -1, sFormat, "", True, Nothing, True, False, "", False, "", False, lShiftDataRowN)
                        Debug.Assert(True)
                    End If
                    ' Backslashes are doubled and carriage returns become "\par ", so multi-line
                    ' values become paragraphs inside the cell.
                    sValue = Replace(sValue, "\", "\\")
                    sValue = Replace(sValue, vbCr, "\par ")
                    sAllInsert = sAllInsert + vbNewLine + sAlign + sValue + "\cell "
                End If
            Next

            sAllInsert = sAllInsert + vbNewLine + "}"
            sAllInsert = sAllInsert + vbNewLine + "\pard\nowidctlpar\widctlpar\intbl\adjustright {\row}"
        Next
        sAllInsert = sAllInsert + vbNewLine + "\pard"

        Return sAllInsert

    End Function

    'Обнаруживаем внутри шаблона тип начальной закладки, что позволяет начинать нумерацию любого Repeated-списка
    Public Function SearchForRepeatMark(sAllContent As String, ByRef lIn_out As Integer, ByRef lEndIn_out As Integer) As String
        ' Finds the first of "[REPEAT]", "[RECORD]", "[R]" and "[REPEATSUB]" through
        ' GetAnySubstrIn. It returns the mark and sets lIn_out to its "[" and lEndIn_out to its
        ' "]"; for example, "[R]" at 50 gives 50 and 52. lEndIn_out is not reset when nothing is
        ' found, so callers test lIn_out.
        On Error Resume Next
        lIn_out = 0
        Dim sStartMarks As String = "[REPEAT],[RECORD],[R],[REPEATSUB]"
        Dim iIn As Integer

        SearchForRepeatMark = ""

        iIn = GetAnySubstrIn(sAllContent, sStartMarks, ",", False, SearchForRepeatMark)
        If iIn > 0 Then
            lIn_out = iIn
            lEndIn_out = iIn + Len(SearchForRepeatMark) - 1
        End If

        If iIn = 0 Then
            ' "[REPEATSUB_" is searched only if no listed mark was found. The returned mark is
            ' then the text after the "[" up to the next "]", without brackets.
            iIn = InStr(1, sAllContent, "[REPEATSUB_")
            If iIn > 0 Then
                lIn_out = iIn
                SearchForRepeatMark = Mid(sAllContent, iIn + 1)

                SearchForRepeatMark = BeforeSubstr(SearchForRepeatMark, "]", False, 1, True, True, False, 0)

                lEndIn_out = iIn + Len(SearchForRepeatMark) - 1
            End If
        End If

    End Function


    Private Sub FillColWidthAndAlignment(sField As String, sFieldType As String, Optional ByRef sFieldCaption As String = "", Optional ByRef lColWidth As Integer = 0, Optional ByRef sAlign As String = "", Optional ByRef sFormat As String = "")
        ' Sets a column's width in twips, its alignment and sometimes its format, by name first
        ' and then by type. A trailing "Calc" is stripped from the local copy, so "PriceCalc" is
        ' treated like "Price". "Amount" gets 1000, right-aligned, "Standard". "Unit" gets 1400
        ' and other strings 2400, left-aligned; dates get 800, centred. Other numbers get 420, or
        ' 450 with "Standard" when NumericFieldType sets bHasDateMdy. A field matching nothing
        ' gets "\ql " and keeps its incoming width and format.
        Dim bHasDateMdy As Boolean

        sField = RemoveEndSubstr(sField, "Calc", False, True)
        sAlign = "\ql "
        If sField = "#" Or sField = "ID" Then
            lColWidth = 400
            sAlign = "\qr "
        ElseIf EqualsAny(sField, "Ordinal") Then
            lColWidth = 400
            sAlign = "\qr "
        ElseIf EqualsAny(sField, "Quantity") Then
            lColWidth = 1540
            sAlign = "\qr "
        ElseIf EqualsAny(sField, "Price") Then
            lColWidth = 1000
            sAlign = "\qr "
        ElseIf EqualsAny(sField, "Amount") Then
            lColWidth = 1000
            sAlign = "\qr "
            sFormat = "Standard"
        ElseIf NumericFieldType(sFieldType, False, False, bHasDateMdy) Or _
                sField = "#" Then
            If bHasDateMdy Then
                lColWidth = 450
                sFormat = "Standard"
            Else
                lColWidth = 420
            End If
            sAlign = "\qr "
        ElseIf DateTimeFieldType(sFieldType) Then
            lColWidth = 800
            sAlign = "\qc "
        ElseIf StringFieldType(sFieldType) Then
            If EqualsAny(sField, "Service", "Product") Then
                lColWidth = 3250
            ElseIf sField = "Unit" Then
                lColWidth = 1400
            Else
                lColWidth = 2400
            End If
            sAlign = "\ql "
        End If

    End Sub

    Private Function SearchBookmarksAndInsert(sText As String, dtA As DataTable, _
                                              iRow As Integer, sDbTable As String, bTableFieldHeaders As Boolean, _
                                              bTableFieldFooters As Boolean, sOperation As String, _
                                              ByRef lFilledBookmarksCount_out As Integer, bIsRtf As Boolean) As String

        ' Replaces "[name]" bookmarks in sText with values from row iRow of dtA, scanning left to
        ' right and handling at most 1000 bookmarks. "#" or AbsolutePosition becomes the 1-based
        ' row number. The table's own name becomes a full RTF table. A column of dtA becomes its
        ' value in row iRow, escaped when bIsRtf is True. Every other bookmark stays in the text
        ' as written.
        Dim sSbm As String
        Dim sB2 As String
        Dim sB4 As String
        Dim sBm As String
        Dim sBmRaw As String
        Dim sField As String
        Dim bIsDateTime As Boolean
        Dim bHasBeenChanged As Boolean
        Dim sTable1 As String
        Dim sField2 As String
        Dim iIn As Integer
        Dim iEnd As Integer
        Dim iCounter As Integer

        'Заполняем закладки
        SearchBookmarksAndInsert = sText

        For iCounter = 0 To 999

            sSbm = ""
            sB2 = ""
            sB4 = "" '2 дополнительные переменные, введённые, чтобы не возникало ошибок в Word-е в целом и с колонтитулами в частности, когда вместо текста строки вставляется текст с переводами строки, типа всего Raw "ЗАЯВЛЕНИЕ..."
            sBm = ""
            sField = ""
            bIsDateTime = False
            sField2 = ""
            bHasBeenChanged = False

            ' The search continues one character past the previous "[". An unmatched bookmark is
            ' stepped over, and a value containing "[" is scanned in turn.
            iIn = InStr(iIn + 1, SearchBookmarksAndInsert, "[")

            If iIn > 0 Then
                iEnd = InStr(iIn + 1, SearchBookmarksAndInsert, "]")
                ' "[]", or a "[" with no later "]", stops the scan.
                If iEnd > iIn + 1 Then

                    sBm = Trim(Mid(SearchBookmarksAndInsert, iIn + 1, iEnd - iIn - 1))
                    Debug.Assert(sBm > "")

                    ' In RTF templates, surrounding braces and control words are removed from the
                    ' name before it is matched.
                    If bIsRtf Then
                        'Mark:DataTableToRtfTable-ConvS
                        sBm = RemoveAllStartAndEndSubstrs(sBm, True, "{", "}")

                        If Contains(sBm, "\", False, 0) Then sBm = ConvertRtfLine(sBm)
                        Debug.Assert(Not sBm = "REPEAT")
                    End If

                    sBmRaw = sBm

                    'Mark:DataTableToRtfTable-SplitBrs
                    sB2 = Left(SearchBookmarksAndInsert, iIn - 1)
                    sB4 = Mid(SearchBookmarksAndInsert, iEnd + 1)

                    'Mark:DataTableToRtfTable-FillFields
                    ParseEnding(RemoveBrackets(sBm, "[", "]"), sBm, sField, bIsDateTime)

                    If sField = "_COUNT" Then

                    ElseIf EqualsAny(UCase(sBm), "ABSOLUTEPOSITION", "#") Then
                        ' Row index 0 is shown as "1", so numbering in a repeated block starts at
                        ' 1.
                        sSbm = CStr(iRow + 1)
                        SearchBookmarksAndInsert = sB2 & IIf(sSbm = "", "&nbsp;", sSbm) & sB4
                        bHasBeenChanged = True

                    ElseIf sBm = sDbTable Then
                        ' With empty SQL, GetTableDataRtf takes the column list from the query
                        ' text stored on dtA.
                        sSbm = GetTableDataRtf(dtA, "", bTableFieldHeaders, bTableFieldFooters, "", "")
                        SearchBookmarksAndInsert = sB2 + sSbm + sB4
                        bHasBeenChanged = True
                        'Mark-SearchBookmarksAndInsert:InsertSelfField
                        'Ищем отдельно стоящее поле дочерней таблицы
                    ElseIf FieldExistsInDataTable(dtA, sBm, "", "") Then
                        ' Reads row iRow, which is why a repeat body filled with different row
                        ' numbers yields different values.
                        sSbm = GetFieldValue(dtA, sBm, -1, "", "", False, Nothing, True, False, "", False, "", False, iRow)
                        If bIsRtf Then
                            sSbm = PrepareValueForRTF(sSbm)
                        End If
                        SearchBookmarksAndInsert = sB2 + sSbm + sB4
                        bHasBeenChanged = True

                        '<(dbtable)(.(field)|_(field).(calc) / .(calc))>
                        'Ищем поле дочерней таблицы, быть может и с табуляцией, в том числе
                    ElseIf sBm Like "[tq][bd][lf]*.*" Then

                        sTable1 = BeforeSubstr(sBm, ".", False, 1, True, True, False, 0)
                        sField2 = AfterSubstr(sBm, ".", False, 1, False, False, 1, 0)

                        'Ищем поля таблиц с названиями sTable1_sField2.sField3, но без точки, но с символом подчёркивания (и обычно без табуляции)
                    ElseIf sBm Like "[tq][bd][lf]*" Then

                    ElseIf IsSelectQuery(sBm, False, 0, "") Then

                    End If

                Else
                    Exit For
                End If
            Else
                iIn = 0
                iEnd = 0

                Exit For

            End If

            ' Only replaced bookmarks are counted.
            lFilledBookmarksCount_out = lFilledBookmarksCount_out + IIf(bHasBeenChanged, 1, 0)

            '###############################################################

            'Mark-SearchBookmarksAndInsert:DarkPart1
            Debug.Assert(Not Contains(sSbm, vbCr, False, 0) Or Day(Now) = 28)

        Next

        Return SearchBookmarksAndInsert

    End Function


    'Convert to RTF Line
    Private Function PrepareValueForRTF(sValue As String) As String

        ' Escapes a value for RTF: backslashes are doubled first, then carriage returns become
        ' "\par" via ReplaceCRs. Doing it the other way round would double the backslash of the
        ' inserted "\par", and it would print as text. bHasCr is taken before any change, and on
        ' an error the partly escaped value is kept.
        On Error Resume Next

        Dim bHasCr As Boolean

        PrepareValueForRTF = sValue

        bHasCr = Contains(PrepareValueForRTF, vbCr, False, 0)

        If Contains(PrepareValueForRTF, "\", False, 0) Then
            PrepareValueForRTF = Replace(PrepareValueForRTF, "\", "\\")
        End If
        If bHasCr Then
            PrepareValueForRTF = ReplaceCRs(PrepareValueForRTF, "\par" + vbCr, True)
        End If

    End Function


End Module
