''' <summary>
''' Fills RTF templates with data from a DataSet. ExportToRtf reads a template in code page 1251 and
''' replaces its header with a fixed one that has its own font table. It then hands the body to
''' InsertIntoTextBookmarksAndWithRepeat, which expands one [REPEAT]-style block per row of the
''' given table. SearchBookmarksAndInsert replaces each [name] bookmark with a row value, a row
''' number or a whole RTF table. The two DataTableToRtfTable overloads build tables as RTF row
''' definitions, taking widths and alignment from FillColWidthAndAlignment or from a stored width
''' string; InsertIntoRtfBookmarksAndWithRepeat is a wider scanner that also resolves counts,
''' related tables, constants and inline SELECT queries. Failures come back as strings starting with
''' "ОШИБКА" rather than as exceptions.
''' </summary>
Public Module MRtf
''' <summary>
''' Экспорт в таблицу rtf на основе табличного шаблона.
''' </summary>
''' <param name="sUserIdOrRole">Текущая роль или имя пользователя</param>
''' <param name="sDbTable">Таблица источника данных, связанная с шаблоном</param>
''' <param name="sKeyFieldValue">Ключевое поле записи, по которой идет экспорт</param>
''' <param name="sTargetFile">Полный путь к результирующему файлу</param>
''' <param name="bTableFieldHeaders">Наличие заголовка таблицы</param>
''' <param name="bTableFieldFooters">Наличие итога таблицы</param>
''' <returns>Путь к результирующему файлу при успехе или сообщение об ошибке</returns>
Public Function ExportToRtf(ByVal sUserIdOrRole As String, _
                            ByVal sDbTable As String, ByVal sKeyFieldValue As String, _
                            ByVal sTemplate As String, ByVal sTargetFile As String, _
                            Optional ByVal bTableFieldHeaders As Boolean = True, _
                            Optional ByVal bTableFieldFooters As Boolean = True, _
                            Optional ByVal bPrint As Boolean = False, _
                            Optional ByVal sSaveFileNameInField As String = "", _
                            Optional ByVal bEachRecord As Boolean = False, _
                            Optional ByVal sInTable As String = "", _
                            Optional ByRef dsData As DataSet = Nothing, _
                            Optional ByRef oCon As OleDbConnection = Nothing) As String
    ' Any runtime error here or in the fill functions called below jumps to err_. That handler
    ' closes whichever streams are open and returns the error number and text behind an "ОШИБКА: "
    ' prefix instead of throwing. A Nothing dsData also ends up there, when its Tables are read.
    On Error GoTo err_
    Dim dt As DataTable
    Dim i As Integer
    Dim oFile As System.IO.StreamReader
    Dim oDocFile As System.IO.StreamWriter
    Dim sDocText As String
    Dim sDocContent As String
    Dim sHeader As String = ""
    Dim sTemplateContent As String
    Dim sErr As String = ""
    Dim lFilledBookmarksCount As Integer
    Dim sTargetPath As String
    Dim sTargetFileOnly As String = ""

    ' A missing template is reported before any folder or target file is created. An empty
    ' sTemplate skips both this check and the export block below, so the function returns an empty
    ' string and at most creates the target folder.
    If sTemplate > "" Then
        If Not FileExists(sTemplate) Then
            Return "ОШИБКА: Не найден файл-шаблон " & sTemplate
        End If
    End If

    ' The folder part of sTargetFile is created when absent, so that File.Create below does not
    ' fail on a missing directory.
    sTargetPath = GetPathToFile(sTargetFile)
    If Not FolderExists(sTargetPath) Then
        Call CreateFolder(sTargetPath)
    End If

    If sTemplate > "" Then
        ' The target file is created, truncating any existing file, before the template is read.
        ' Both streams use code page 1251, which matches the \ansicpg1251 in the replacement
        ' header.
        oDocFile = New System.IO.StreamWriter( _
            System.IO.File.Create(sTargetFile), _
            System.Text.Encoding.GetEncoding(1251))
        oFile = New System.IO.StreamReader(sTemplate, System.Text.Encoding.GetEncoding(1251))
        sDocText = oFile.ReadToEnd
        Debug.Assert(sDocText.Length > 0)
        ' The template's own header is cut at the first ";}}" and everything after it is kept. For
        ' example, with ";}}" at position 120 the kept body starts at character 123. When the
        ' marker is absent, sHeader stays empty and the whole template, original header included,
        ' is used.
        i = InStr(1, sDocText, ";}}")
        Debug.Assert(i > 0)
        If i > 0 Then
            sDocText = Mid(sDocText, i + 3)
            sHeader = _
            "{\rtf1\ansi\ansicpg1251\deff0\deflang1049{\fonttbl{\f0\fswiss\fcharset204{\*\fname Arial;}Arial CYR;}}"
        End If
        sDocContent = sDocText

        ' The table named sDbTable supplies the rows for a repeat block. Row 0 is used for
        ' bookmarks outside that block, and the flag True selects RTF handling of bookmark names
        ' and values.
        dt = dsData.Tables(sDbTable)
        sDocContent = InsertIntoTextBookmarksAndWithRepeat(sDocContent, sDbTable, bTableFieldHeaders, bTableFieldFooters, _
                                                           lFilledBookmarksCount, True, dt, 0, dsData)
        ' On a fill error the unfilled body is still written under the new header, and the error
        ' text is returned in place of the path. Callers tell the two results apart by the
        ' "ОШИБКА" prefix.
        If sDocContent Like "ОШИБКА*" Then
            sTemplateContent = sHeader & sDocText
            sTargetFileOnly = sDocContent
        Else
            sTemplateContent = sHeader & sDocContent
            sTargetFileOnly = sTargetFile
        End If

        oDocFile.Write(sTemplateContent)

        ' Closing the writer flushes the buffered text to the file; until then the target may be
        ' empty on disk.
        oFile.Close()
        oDocFile.Close()
    End If

    Return sTargetFileOnly

err_:
    ' Both streams are closed here as well, so a failure after File.Create leaves the target file
    ' unlocked, though possibly empty.
    sErr = Err.Number & " " & Err.Description
    If oFile IsNot Nothing Then oFile.Close()
    If oDocFile IsNot Nothing Then oDocFile.Close()

    Return "ОШИБКА: " & sErr
End Function


''' <summary>
''' Вставляет в документ закладки и ряды таблиц
''' </summary>
''' <param name="sUserIdOrRole">Текущая роль или имя пользователя, для настроек ширины колонок</param>
''' <param name="dsData">Объект DataSet</param>
''' <param name="sContent">Содержание всего контейнера</param>
''' <param name="bTableFieldHeaders">Наличие заголовка таблицы</param>
''' <param name="bTableFieldFooters">Наличие итога таблицы</param>
''' <param name="lFilledBookmarksCount_out">Количество заполненных закладок</param>
''' <param name="oCon">Объект OleDbConnection</param>
''' <returns>Строка - содержание после обработки контейнера</returns>
Private Function InsertIntoRtfBookmarksAndWithRepeat(ByVal sUserIdOrRole As String, _
                                              ByVal dsData As DataSet, _
                                              ByVal sContent As String, _
                                              Optional ByVal bTableFieldHeaders As Boolean = True, _
                                              Optional ByVal bTableFieldFooters As Boolean = False, _
                                              Optional ByRef lFilledBookmarksCount_out As Integer = 0, _
                                              Optional ByRef oCon As OleDbConnection = Nothing) As String
    ' Any error, including a failed inline SELECT below, abandons the whole pass. The partly
    ' filled content is then discarded, and only the "ОШИБКА: " text is returned.
    On Error GoTo err_
    Dim i As Integer
    Dim rs As DataTable
    Dim dt As DataTable
    Dim rsConstants As DataTable = Nothing
    Dim rsTable As DataTable

    Dim iCol As Integer
    Dim lIn As Integer
    Dim lEndIn As Integer
    Dim lColCount As Integer
    Dim lRowCount As Integer
    Dim bEndings As Boolean
    Dim bFilled As Boolean

    Dim sBkFullName As String
    Dim sPreText As String
    Dim sPostText As String
    Dim sFieldValue As String
    Dim sBkSign As String
    Dim sField As String
    Dim sCaption As String
    Dim sCaptions As String
    Dim sCurrTable As String
    Dim sCurrentKeyField As String
    Dim sCurrentKeyValue As String
    Dim sFromClauseTable As String
    Dim sTempBkFullName As String
    Dim sTemplateContent As String
    Dim sBkColsOnly As String = ""
    Dim sErr As String = ""
    Dim sKeyField As String = ""
    Dim sSql As String = ""
    Dim sCaptionSql As String = ""
    Dim sGridColWidth As String = ""
    Dim sValue As String = ""
    Dim sTargetFile As String = ""
    Dim sEndings As String = ""

    ' The count is reset first, so a caller sees only the bookmarks filled by this call, even on
    ' an early return or an error.
    lFilledBookmarksCount_out = 0

    ' With no DataSet or no tables the result is an empty string, not the unchanged content.
    If dsData Is Nothing OrElse dsData.Tables.Count = 0 Then Return ""

    ' The current table is the first table in the DataSet, unless that one is tblSettings, in
    ' which case the second is used. A DataSet holding only tblSettings raises an index error
    ' here, which goes to err_.
    sCurrTable = dsData.Tables(0).TableName
    If sCurrTable = "tblSettings" Then sCurrTable = dsData.Tables(1).TableName

    rs = dsData.Tables(sCurrTable)

    ' The Constants table is optional. When it is missing, rsConstants stays Nothing and is still
    ' passed to RecordExists below.
    If dsData.Tables.Contains("Constants") Then
        rsConstants = dsData.Tables("Constants")
    End If

    sTemplateContent = sContent
    Debug.Assert(sTemplateContent.Length > 0)

    ' Закладка
    lIn = 0
    lEndIn = 0

    ' Bookmarks are scanned only when both bracket characters occur somewhere in the content;
    ' otherwise the content comes back unchanged.
    If ContainsAll(sTemplateContent, "[", "]") Then
        ' Цикл по закладкам

    For i = 0 To 999
        sBkFullName = ""
        sPreText = ""
        sPostText = ""
        sFieldValue = ""
        sBkSign = ""
        bEndings = False
        sField = ""
        sSql = ""
        bFilled = False

        ' At most 1000 bookmarks are examined. Each pass finds the next "[" after the previous one
        ' and the first "]" after that, so nested brackets are not paired. lIn is not moved past
        ' inserted text: the next search starts one character after where the replaced bookmark
        ' began, so a "[" inside an inserted value is scanned as a bookmark too.
        lIn = InStr(lIn + 1, sTemplateContent, "[")
        If lIn > 0 Then
            lEndIn = InStr(lIn + 1, sTemplateContent, "]")
            ' The scan stops when no "]" follows (InStr gives 0) or when the pair is an empty
            ' "[]", leaving the rest of the content as it is.
            If lEndIn <= lIn + 1 Then
                Exit For
            End If

            ' Текст до закладки
            sPreText = Left(sTemplateContent, lIn - 1)
            ' Текст после закладки
            sPostText = Mid(sTemplateContent, lEndIn + 1)

            ' The bookmark name is everything between the brackets, trimmed. Surrounding braces
            ' are then stripped, and any RTF control words are removed by ConvertRtfLine, so
            ' formatting inside the brackets does not change the name that is looked up.
            sBkFullName = Trim(Mid(sTemplateContent, lIn + 1, lEndIn - lIn - 1))
            ' Если это рамка
            sBkFullName = RemoveAllStartAndEndSubstrs(sBkFullName, True, "{", "}")

            If Contains(sBkFullName, "\") Then
                sBkFullName = ConvertRtfLine(sBkFullName)
            End If

            If sBkFullName = "EndDate" Then
                Debug.Assert(True)
                sBkFullName = sBkFullName
            End If

            ' ParseEnding splits an ending suffix off the name into sEndings and bEndings.
            ' ProcessEndings then applies it to each value inserted below.
            ParseEnding(RemoveBrackets(sBkFullName, "[", "]"), sBkFullName, sEndings, bEndings)

            ' Count bookmarks: the part before the "." or "_" names a DataSet table, and that
            ' table's row count is inserted. For example, [tblItems.COUNT] with 5 rows in tblItems
            ' gives "5". A name that is not a table in the DataSet raises an error, and the pass
            ' ends through err_.
            If LikesAny(sBkFullName, False, "*.COUNT", "*_COUNT") Then
                sKeyField = BeforeAnySubstr(sBkFullName, True, ".", "_")
                sFieldValue = CStr(dsData.Tables(sKeyField).Rows.Count)
                sTemplateContent = sPreText & _
                                       ProcessEndings(sFieldValue, _
                                                      sEndings) & sPostText
                bFilled = True
            ElseIf sBkFullName = sCurrTable Then
                ' Заполнение таблицы
                sGridColWidth = ""
                ' A bookmark equal to the current table's name becomes the full RTF table of all
                ' its columns. No width string is passed, so every column gets the 1500-twip
                ' default.
                sFieldValue = DataTableToRtfTable(rs, _
                                                  bTableFieldHeaders, bTableFieldFooters, "", _
                                                  sGridColWidth)
                sTemplateContent = sPreText & _
                       ProcessEndings(sFieldValue, _
                                      sEndings) & sPostText
                bFilled = True
            ' Проверка на наличие поля в таблице
            ElseIf FieldExistsInDataTable(rs, sBkFullName) Then
                ' A column of the current table is checked before the table.field and table-list
                ' forms below, so it takes precedence over a constant or another table's column
                ' with the same name.
                sFieldValue = GetColumnText(rs, sBkFullName, -1, False, True, True, _
                                            sBkSign, bEndings, False, False, 0, True, _
                                            sValue, sTargetFile)
                sTemplateContent = sPreText & _
                       ProcessEndings(sFieldValue, _
                                      sEndings) & sPostText
                bFilled = True
            ElseIf (sBkFullName Like "[tq][bd][lf]*.*") Then
                ' Names whose first three letters are t or q, b or d, and l or f, followed later
                ' by a dot (e.g. tblOrders.Total, qdfMain.Name), are split at the "." into a table
                ' and a field. The value is then looked up, in order, in the current table, a
                ' paired table, another DataSet table, and finally the database.
                sKeyField = BeforeSubstr(sBkFullName, ".")
                sField = AfterSubstr(sBkFullName, ".")
                    If sCurrTable = sKeyField Then
                        sFieldValue = GetColumnText(rs, sField, -1, False, False, True, _
                                                    sBkSign, bEndings, UCase(sField) = "COUNT", _
                                                    False, 0, True, "", "")
                        sTemplateContent = sPreText & _
                            ProcessEndings(sFieldValue, _
                                           sEndings) & sPostText
                        bFilled = True
                    ElseIf IsPairTables(sCurrTable, sKeyField) Then
                        ' IsPairTables lets a related table name read its field straight from the
                        ' current rows of rs.
                        sFieldValue = GetColumnText(rs, sField, -1, False, False, True, _
                                                    sBkSign, bEndings, UCase(sField) = "COUNT", _
                                                    False, 0, True, "", "")
                        sTemplateContent = sPreText & _
                            ProcessEndings(sFieldValue, _
                                           sEndings) & sPostText
                        bFilled = True
                    ElseIf dsData.Tables.Contains(sKeyField) Then
                        Dim rsRel As DataTable
                        ' The related table is already loaded in the DataSet, so its field is read
                        ' without a database query.
                        rsRel = dsData.Tables(sKeyField)
                        sFieldValue = GetColumnText(rsRel, sField, -1, False, False, True, _
                                                    sBkSign, bEndings, UCase(sField) = "COUNT", _
                                                    False, 0, True, "", "")
                        sTemplateContent = sPreText & _
                            ProcessEndings(sFieldValue, _
                                           sEndings) & sPostText
                        bFilled = True
                    Else
                        ' Last resort: find the key column in the current table that points at the
                        ' related table, then load that table's record from the database by its
                        ' ID. For the qdfOrders/qdfMain pair the key is fixed as ClientID; every
                        ' other pair uses GuessForeignKeyByDbTable.
                        If sCurrTable = "qdfOrders" And sKeyField = "qdfMain" Then
                            sCurrentKeyField = "ClientID"
                        Else
                            sCurrentKeyField = GuessForeignKeyByDbTable(sKeyField)
                        End If
                        ' If the current table has no such key column, nothing is inserted and the
                        ' bookmark stays in the text unfilled.
                        If FieldExistsInDataTable(rs, sCurrentKeyField) Then
                            sCurrentKeyValue = GetFieldValue(rs, sCurrentKeyField, -1, "", "", _
                                                             False, Nothing, False, False, "", False, _
                                                             "", False, -1)
                            If sCurrentKeyValue > "" Then
                                Dim lKeyValue As Long
                                ' The key goes into the SQL text only after it parses as a Long.
                                ' For example, key "42" gives SELECT * FROM qdfMain WHERE ID = 42.
                                ' A non-numeric key leaves sFieldValue empty.
                                If Long.TryParse(sCurrentKeyValue, lKeyValue) Then
                                    sSql = "SELECT * FROM " & _
                                        sKeyField & " WHERE ID = " & _
                                        CStr(lKeyValue)
                                    dt = DbGetDataTableBySql(sSql, oCon)
                                    If DataTableIsOpen(dt) Then
                                        sFieldValue = GetColumnText(dt, _
                                                            sField, -1, False, False, False, _
                                                            "", False, False, False, 0, True, _
                                                            "", "")
                                    End If
                                End If
                            Else
                                sFieldValue = ""
                            End If
                            ' An empty key, a non-numeric key or a query that returned no open
                            ' table still counts as filled, and the bookmark text is replaced by
                            ' the empty value.
                            sTemplateContent = sPreText & _
                                ProcessEndings(sFieldValue, _
                                               sEndings) & sPostText
                            bFilled = True
                        End If
                    End If
            ElseIf (sBkFullName Like "[tq][bd][lf]*") Then
                ' Постфикс подстановки формата таблицы
                If (sBkFullName Like "*_*") Then
                    ' A table bookmark with a column list: the part before the "_" is the table,
                    ' and the part after it is the column list. Each remaining "_" becomes ", ",
                    ' so a column part Name_Price turns into "Name, Price" for the whole-word
                    ' filter in DataTableToRtfTable.
                    sBkColsOnly = AfterSubstr(sBkFullName, "_")
                    sKeyField = BeforeSubstr(sBkFullName, "_")
                    sBkColsOnly = Replace(sBkColsOnly, "_", ", ")
                    ' Column widths come from a stored setting keyed by user or role. For another
                    ' table the key is role.currentTable.table.GridColWidth, and for the current
                    ' table it is role.table.GridColWidth. An empty setting leaves every column at
                    ' the 1500-twip default.
                    If sKeyField <> sCurrTable Then
                        sTempBkFullName = sUserIdOrRole & "." & sCurrTable & _
                                        "." & sKeyField & ".GridColWidth"
                    Else
                        sTempBkFullName = sUserIdOrRole & "." & _
                            sKeyField & ".GridColWidth"
                    End If
                    sGridColWidth = DbGetDbSetting(sTempBkFullName, oCon)
                End If
                ' The table is taken from the DataSet, not queried, so only tables already loaded
                ' can be rendered this way.
                sFieldValue = DataTableToRtfTable(dsData.Tables(sKeyField), _
                                                  bTableFieldHeaders, _
                                                  bTableFieldFooters, _
                                                  sBkColsOnly, _
                                                  sGridColWidth)
                sTemplateContent = sPreText & _
                    ProcessEndings(sFieldValue, _
                                   sEndings) & sPostText
                bFilled = True
            ElseIf RecordExists(rsConstants, sBkFullName _
                                , "", "0", "1", sFieldValue) Then
                ' Вставка из глобальной таблицы констант
                sTemplateContent = sPreText & _
                       ProcessEndings(sFieldValue, _
                                      sEndings) & sPostText
                bFilled = True
            ElseIf IsSelectQuery(sBkFullName) Then
                Debug.Assert(True)
                ' A bookmark holding a whole SELECT statement is run against oCon. Any <Field>
                ' placeholders in it are first filled from the current table, with "NULL" passed
                ' as the default, so the query can depend on the current record.
                sSql = sBkFullName
                If ContainsBookmarksInAngles(sSql, _
                                             "<", ">", False, True) Then
                    sSql = ReplaceSomethingInAngles(sSql, rs, "NULL", "", "")
                End If
                ' Параметрическая выборка на листе
                sFromClauseTable = GetFromClauseTable(sSql, True)
                dt = DbGetDataTableBySql(sSql, oCon, sErr)
                ' Either an unopened result or a non-empty error text aborts the pass through
                ' err_.
                If Not (DataTableIsOpen(dt) And sErr = "") Then
                    GoTo err_
                End If

                lColCount = dt.Columns.Count
                Debug.Assert(lColCount > 0)

                lRowCount = dt.Rows.Count
                ' A single value (one row, one column) is inserted as plain text; any other result
                ' shape becomes a table with captions.
                If lColCount = 1 And lRowCount = 1 Then
                    ' Простая запись без заголовка
                    sField = dt.Columns(0).ColumnName
                    sFieldValue = GetFieldValue(dt, _
                                                sField, -1, "", "", _
                                                False, Nothing, False, False, "", False, _
                                                "", False, -1)
                Else
                    ' Полнофункциональная таблица с заголовком
                    sCaptions = ""
                    For iCol = 0 To dt.Columns.Count - 1
                        sField = ""
                        sTempBkFullName = ""
                        sCaption = ""
                        sField = dt.Columns(iCol).ColumnName
                        sCaption = dt.Columns(iCol).Caption
                        ' Each column's caption is read from tblSettings under
                        ' FromTable.Column.Caption, e.g. tblItems.Price.Caption, which costs one
                        ' query per column. When the lookup returns nothing, the column name is
                        ' used instead. The captions are joined with ";" in column order.
                        sTempBkFullName = sFromClauseTable & _
                                          "." & sField & _
                                          ".Caption"
                        sCaptionSql = "SELECT SettingValue FROM tblSettings WHERE SettingName = " & _
                                    Quotes(sTempBkFullName, "'", False, True, "", False)
                        sCaption = DbExecSqlQuery(sCaptionSql, 0, False, False, _
                                                  sErr, oCon, Nothing)
                        ' Если не было найдено заголовка в таблице настроек
                        sCaptions = IIf(sCaptions > "", sCaptions & ";", "") & _
                                    IIf(sCaption > "", sCaption, sField)
                    Next
                    ' GetTableDataRtf takes the field list from the SELECT clause of sSql when no
                    ' column list is passed.
                    sFieldValue = GetTableDataRtf(dt, sSql, _
                                                   bTableFieldHeaders, _
                                                   bTableFieldFooters, _
                                                   sBkColsOnly, _
                                                   sCaptions)
                End If

                sTemplateContent = sPreText & _
                   ProcessEndings(sFieldValue, _
                                  sEndings) & sPostText
                bFilled = True
            Else
                ' Просто закладка - поиск по всем таблицам
                For Each rsTable In dsData.Tables
                    ' Fallback: every table except the current one and tblSettings is searched for
                    ' the name. Each match rebuilds the content from the same sPreText and
                    ' sPostText, so when several tables have the column, the last one in DataSet
                    ' order supplies the value.
                    If Not EqualsAny(rsTable.TableName, sCurrTable, "tblSettings") Then
                        If ColumnExistsEx(rsTable, sBkFullName) Then
                            sField = GetColumnDataField(rsTable, sBkFullName)

                            sFieldValue = GetColumnText(rsTable, _
                                                        sField, -1, False, False, True, _
                                                        sBkSign, bEndings, False, False, 0, True, _
                                                        "", "")
                            sTemplateContent = sPreText & _
                                   ProcessEndings(sFieldValue, _
                                                  sEndings) & sPostText
                            bFilled = True
                        End If
                    End If
                Next
                ' A bookmark that matched nothing stays in the text. The Debug.Assert block only
                ' checks the name's shape and has no effect on the result.
                If Not bFilled Then
                    If Not ContainsAny(sBkFullName, False, " ", ":") And _
                       Len(sBkFullName) > 2 And Len(sBkFullName) < 16 Then
                        Debug.Assert(True)
                    End If
                End If
            End If

            ' Only replaced bookmarks are counted; bookmarks left in place still advance the scan.
            lFilledBookmarksCount_out = lFilledBookmarksCount_out + _
                IIf(bFilled, 1, 0)
        Else
            lIn = 0
            lEndIn = 0
            Exit For
        End If
    Next

    End If

    Return sTemplateContent

err_:
    sErr = Err.Number & " " & Err.Description

    Return "ОШИБКА: " & sErr
End Function


''' <summary>
''' Вставляет в текст закладки, повторяя помеченный блок для каждой записи таблицы
''' </summary>
Public Function InsertIntoTextBookmarksAndWithRepeat(ByVal sContent As String, _
                                              ByVal sDbTable As String, _
                                              Optional ByVal bTableFieldHeaders As Boolean = True, _
                                              Optional ByVal bTableFieldFooters As Boolean = False, _
                                              Optional ByVal lFilledBookmarksCount_out As Integer = 0, _
                                              Optional ByVal bIsRtf As Boolean = False, _
                                              Optional ByVal dtA As DataTable = Nothing, _
                                              Optional ByVal iRow As Integer = 0, _
                                              Optional ByVal dsMain As DataSet = Nothing) As String
    Dim lIn As Integer
    Dim lEndIn As Integer
    lFilledBookmarksCount_out = 0
    Dim lPos As Integer
    Dim sOperation As String
    Dim sEndRepeatMark As String
    Dim sRepeatMark As String = ""
    Dim sRepeatedContent As String = ""
    Dim sRowContent As String
    Dim sRepeatResult As String = ""
    Dim sBefore As String = ""
    Dim sRest As String
    Dim sResult As String
    Dim sAfter As String = ""
    Dim i As Integer

    sOperation = "InsertIntoTextBookmarksAndWithRepeat"
    sResult = sContent

    ' At most one repeat mark is expanded per call. A second repeat block later in the text is
    ' filled as ordinary text: its marks stay in place and its bookmarks get the values of row
    ' iRow.
    sRepeatMark = SearchForRepeatMark(sResult, lIn, lEndIn)
    If lIn > 0 Then
        sBefore = Left(sResult, lIn - 1)
        sRest = Mid(sResult, lEndIn + 1)
        ' The closing mark is the opening one with "[" turned into "[/", e.g. [REPEAT] … [/REPEAT]
        ' or [R] … [/R], and it is found regardless of case.
        sEndRepeatMark = Replace(sRepeatMark, "[", "[/")
        lPos = InStr(1, sRest, sEndRepeatMark, CompareMethod.Text)
        If lPos > 0 Then
            ' The text between the marks is the per-row template. MyTrim is applied to it and to
            ' the text after the closing mark.
            sRepeatedContent = MyTrim(Left(sRest, lPos - 1))
            sAfter = MyTrim(Mid(sRest, lPos + Len(sEndRepeatMark)))
        End If
    End If

    ' With no mark, no closing mark or an empty block, the whole text is filled once from row iRow
    ' of dtA, and any marks are treated as ordinary text.
    If sRepeatedContent = "" Then
        sResult = SearchBookmarksAndInsert(sResult, dtA, iRow, sDbTable, _
                                           bTableFieldHeaders, bTableFieldFooters, _
                                           sOperation, lFilledBookmarksCount_out, bIsRtf)
    Else
        ' The text before and after the block is filled from row iRow, while the block itself is
        ' filled from every row in turn.
        sBefore = SearchBookmarksAndInsert(sBefore, dtA, iRow, sDbTable, _
                                           bTableFieldHeaders, bTableFieldFooters, _
                                           sOperation, lFilledBookmarksCount_out, bIsRtf)
        sAfter = SearchBookmarksAndInsert(sAfter, dtA, iRow, sDbTable, _
                                          bTableFieldHeaders, bTableFieldFooters, _
                                          sOperation, lFilledBookmarksCount_out, bIsRtf)
        ' Plain repeat marks copy the block once per row of dtA, so dtA must not be Nothing here.
        ' This function has no error handler, so that exception reaches the caller, where
        ' ExportToRtf turns it into an "ОШИБКА" string.
        If Not RemoveBrackets(sRepeatMark, "[", "]") Like "REPEATSUB_[tq][bd][lf]*" AndAlso _
           RemoveBrackets(sRepeatMark, "[", "]") <> "REPEATSUB" Then
            For i = 0 To dtA.Rows.Count - 1
                sRowContent = ""
                sRowContent = SearchBookmarksAndInsert(sRepeatedContent, dtA, i, sDbTable, _
                                                       bTableFieldHeaders, bTableFieldFooters, _
                                                       sOperation, lFilledBookmarksCount_out, bIsRtf)
                ' A copy that starts with "\par" and CrLf has those four characters cut off and
                ' MyTrim applied, so the joined copies do not gain an extra paragraph between
                ' them. Copies are joined with CrLf, e.g. three rows give copy1, CrLf, copy2,
                ' CrLf, copy3.
                If StartsWith(sRowContent, "\par" & vbCrLf, False) Then
                    sRowContent = MyTrim(Mid(sRowContent, 5))
                End If
                sRepeatResult = IIf(sRepeatResult > "", sRepeatResult & vbCrLf, "") & sRowContent
            Next
            ' The rows are placed between the filled surrounding parts with a CrLf on each side.
            ' RTF ignores bare line breaks, so these affect only the raw text.
            sResult = sBefore & vbCrLf & sRepeatResult & vbCrLf & sAfter
        Else
            ' A sub-repeat block is kept as written, marks included, between the filled parts.
            sResult = sBefore & Mid(sContent, lIn, lEndIn - lIn + lPos + Len(sEndRepeatMark)) & vbCrLf & sAfter
        End If
    End If

    Return sResult
End Function


''' <summary>
''' Преобразует строку rtf в строку txt
''' </summary>
''' <param name="sRtfLine">Строка rtf</param>
''' <returns>Строка txt</returns>
Private Function ConvertRtfLine(ByVal sRtfLine As String) As String
    ' Errors inside are skipped by On Error Resume Next, so a malformed escape is not raised to
    ' the caller.
    On Error Resume Next
    Dim i As Integer
    Dim j As Integer
    Dim k As Integer
    Dim bIsUnicode As Boolean
    Dim sSymbol As String
    Dim sHexCode As String
    Dim sRtfSymbol As String

    Dim sRest As String
    Dim sBeginning As String
    Dim sEnding As String

    sRtfLine = MyTrim(sRtfLine)

    ' Line breaks and the two \lang codes are removed up front, so they cannot split the name or
    ' end up in it.
    sRtfLine = Replace(sRtfLine, vbCrLf, "")
    sRtfLine = Replace(sRtfLine, vbCr, "")

    sRtfLine = Replace(sRtfLine, "\lang1049", "")
    sRtfLine = Replace(sRtfLine, "\lang1033", "")

    ' First pass, left to right: the first control word runs from its "\" up to the next "\",
    ' space or brace. A \'hh escape is replaced by Chr of its two hex digits; any other control
    ' word is removed everywhere in the line at once and the result trimmed. For example, "\b
    ' Name" loses "\b" and becomes "Name". The pass repeats until no backslash remains.
    Do
        j = InStr(1, sRtfLine, "\")
        If j > 0 Then
            sBeginning = Left(sRtfLine, j - 1)
            sRest = Mid(sRtfLine, j)
            i = GetNearestSubstrIn(Mid(sRest, 2), True, "\", " ", _
                                   "{", "}")
            If i > 0 Then
                sRtfSymbol = Left(sRest, i)
            Else
                sRtfSymbol = sRest
            End If
            If sRtfSymbol Like "\'??*" Then
                ' Only the four characters of \'hh are consumed, so text right after the two hex
                ' digits is kept.
                sEnding = Left(sRest, 4)
                sHexCode = "&H" & UCase(Mid(sRest, 3, 2))
                k = CInt(CLng(sHexCode))
                If k > 0 Then
                    ' Chr maps codes above 127 through the system ANSI code page, so such
                    ' characters depend on that setting.
                    sSymbol = Chr(k)
                    sRtfLine = sBeginning & sSymbol & _
                        RemoveStartSubstr(sRest, sEnding)
                    bIsUnicode = True
                End If
            Else
                sRtfLine = MyTrim(Replace(sRtfLine, _
                    sRtfSymbol, ""))
            End If
        Else
            Exit Do
        End If
    Loop

    ' Second pass, from the end: the last backslash and everything after it are either a \'hh
    ' escape, replaced throughout the line, or removed as a trailing control word.
    Do
        j = InStrRev(sRtfLine, "\")
        If j > 0 Then
            sRtfSymbol = Mid(sRtfLine, j)
            If sRtfSymbol Like "\'??*" Then
                sEnding = Left(sRtfSymbol, 4)
                sHexCode = "&H" & UCase(Mid(sEnding, 3, 2))
                k = CInt(CLng(sHexCode))
                If k > 0 Then
                    sSymbol = Chr(k)
                    sRtfLine = Replace(sRtfLine, _
                             sEnding, sSymbol)
                    bIsUnicode = True
                End If
            Else
                sRtfLine = MyTrim( _
                    RemoveEndSubstr(sRtfLine, _
                                    sRtfSymbol))
            End If
        Else
            Exit Do
        End If
    Loop

    ' All spaces are dropped, so a bookmark written as [Client Name] is looked up as ClientName.
    ' Outer braces are then stripped once more.
    sRtfLine = Replace(sRtfLine, " ", "")
    sRtfLine = MyTrim(RemoveAllStartAndEndSubstrs(sRtfLine, True, "{", "}"))

    Return sRtfLine
End Function


''' <summary>
''' Возвращает форматированный rtf-код таблицы, составленной из значений 
''' колонок таблицы источника
''' </summary>
''' <param name="dtA">Объект таблица источника</param>
''' <param name="bTableFieldHeaders">Заголовки таблицы: True - вставлять заголовки 
''' в первую строку таблицы. False - не вставлять</param>
''' <param name="bTableFieldFooters">Итоговая строка таблицы: True - вставлять итоги 
''' в последнюю строку. False - не вставлять</param>
''' <param name="sFields">Ограничение по полям вставляемой таблицы</param>
''' <param name="sGridColWidth">Ширины колонок в таблице</param>
Private Function DataTableToRtfTable(ByVal dtA As DataTable, _
                             Optional ByVal bTableFieldHeaders As Boolean = True, _
                             Optional ByVal bTableFieldFooters As Boolean = False, _
                             Optional ByVal sFields As String = "", _
                             Optional ByVal sGridColWidth As String = "") As String
    ' Nothing is produced for an unopened table or one with no rows, so the bookmark is replaced
    ' by an empty string.
    If Not DataTableIsOpen(dtA) Then Return ""

    Dim bIsChangedFields As Boolean
    Dim iCol As Integer
    Dim iStart As Integer
    Dim sField As String
    Dim sFieldType As String
    Dim sAlign As String
    Dim sFormat As String
    Dim sValue As String
    Dim sResult As String = ""
    Dim lRowCount As Integer
    Dim bHasH As Boolean
    Dim bHasF As Boolean
    Dim sFirstPart As String
    Dim lColWidth As Integer
    Dim iRow As Integer
    Dim sCommand As String

    lRowCount = dtA.Rows.Count
    If lRowCount <= 0 Then Return ""

    bHasH = bTableFieldHeaders
    bHasF = bTableFieldFooters

    ' Row definition repeated before every row: a 50-twip cell gap, automatic height, a left edge
    ' at 0, and single 10-twip borders on all outer and inner edges.
    sFirstPart = "\trowd"
    sFirstPart = sFirstPart & _
                 "\trgaph50"
    sFirstPart = sFirstPart & _
                 "\trrh0"
    sFirstPart = sFirstPart & _
                 "\trleft0"
    sFirstPart = sFirstPart & _
                 "\trbrdrt"
    sFirstPart = sFirstPart & _
                 "\brdrs\brdrw10\trbrdrl"
    sFirstPart = sFirstPart & _
                 "\brdrs\brdrw10\trbrdrb"
    sFirstPart = sFirstPart & _
                 "\brdrs\brdrw10\trbrdrr"
    sFirstPart = sFirstPart & _
                 "\brdrs\brdrw10\trbrdrh"
    sFirstPart = sFirstPart & _
                 "\brdrs\brdrw10\trbrdrv"
    sFirstPart = sFirstPart & _
                 "\brdrs\brdrw10"

    ' With a field list, a copy of the table is trimmed to the listed columns, so the caller's
    ' table keeps all of its columns. Matching is by whole word, so "Name, Price" keeps Name and
    ' Price but drops PriceCalc. Going from the last column down keeps the indexes of unvisited
    ' columns valid while columns are removed.
    If sFields > "" Then
        dtA = dtA.Copy()
        For iCol = dtA.Columns.Count - 1 To 0 Step -1
            sField = ""
            bIsChangedFields = False
            sField = dtA.Columns(iCol).ColumnName
            If ContainsWholeWord(sFields, sField, False, "[!A-zА-я0-9_]") Then
                Debug.Assert(True)
            Else
                bIsChangedFields = True
                ' Keep Product fields
                If EqualsAny(sField, "ProductCalc", "ProductName") Then
                    ' ProductCalc and ProductName survive when "Product" is listed, so that one
                    ' name in the list keeps both product columns.
                    If ContainsWholeWord(sFields, "Product", False, "[!A-zА-я0-9_]") Then
                        bIsChangedFields = False
                    End If
                End If
            End If
            If bIsChangedFields Then
                dtA.Columns.Remove(sField)
            End If
        Next
    End If
    ' Row index -1 stands for the header row and lRowCount for the footer row. For example, 3 data
    ' rows with both give iRow -1, 0, 1, 2 and 3.
    iStart = IIf(bHasH, -1, 0)
    For iRow = iStart To lRowCount - 1 + IIf(bHasF, 1, 0)
        lColWidth = 0
        sResult = sResult & vbCrLf & _
                       sFirstPart
        For iCol = 0 To dtA.Columns.Count - 1
            sField = dtA.Columns(iCol).ColumnName
            sResult = sResult & _
                       vbCrLf & _
                       "\clvertalt"
            sResult = sResult & _
                       vbCrLf & _
                       "\clbrdrt\brdrs\brdrw10"
            sResult = sResult & _
                       vbCrLf & _
                       "\clbrdrl\brdrs\brdrw10"
            sResult = sResult & _
                       vbCrLf & _
                       "\clbrdrb\brdrs\brdrw10"
            sResult = sResult & _
                       vbCrLf & _
                       "\clbrdrr\brdrs\brdrw10"
            sResult = sResult & _
                       vbCrLf & _
                       "\clcbpat8"
            sResult = sResult & _
                       vbCrLf & "\cltxlrtb"
            ' The width is read from this column's entry in sGridColWidth, as the integer after
            ' the "=" that follows the column name; "Name=3000" gives 3000. A missing or
            ' non-positive value falls back to 1500. \cellx takes a right edge, so widths add up:
            ' Name=3000, Price unset and Qty=800 give edges 3000, 4500 and 5300.
            iStart = GetWholeWordIn(sGridColWidth, sField, 1)
            sCommand = If(iStart > 0, Mid(sGridColWidth, iStart), "")
            sValue = GetStartingIntegerNumber( _
                     AfterSubstr(sCommand, "="))
            lColWidth = lColWidth + _
                IIf(Val(sValue) > 0, _
                    Val(sValue), 1500)
            sResult = sResult & _
                       vbCrLf & "\cellx" & _
                       CStr(lColWidth)
        Next
        sResult = sResult & vbCrLf & _
                       "\pard"
        sResult = sResult & vbCrLf & _
                       "\ri0"
        sResult = sResult & vbCrLf & _
                       "\nowidctlpar"
        sResult = sResult & vbCrLf & _
                       "\widctlpar"
        sResult = sResult & vbCrLf & _
                       "\intbl"
        sResult = sResult & vbCrLf & _
                       "{\cgrid0"
        For iCol = 0 To dtA.Columns.Count - 1
            sField = ""
            sFieldType = ""
            sAlign = ""
            sFormat = ""
            sValue = ""
            sField = dtA.Columns(iCol).ColumnName
            sFieldType = dtA.Columns(iCol).DataType.Name
            ' Here alignment depends only on the column type, not on the column name as in
            ' FillColWidthAndAlignment.
            If NumericFieldType(sFieldType) Then
                ' Числительные выравниваются по правому краю
                sAlign = "\qr "
            ElseIf sFieldType = "Boolean" Then
                ' Булевы по центру
                sAlign = "\qc "
            Else
                ' Текстовые по левому
                sAlign = "\ql "
            End If
            ' Header cells hold the column caption, centred and italic. The italic lasts until the
            ' row's group closes after the last cell, and backslashes are doubled so that a
            ' caption cannot start a control word.
            If bTableFieldHeaders And iRow = -1 Then
                sValue = dtA.Columns(iCol).Caption
                sValue = _
                       Replace(sValue, "\", "\\")
                sResult = sResult & vbCrLf & _
                               "\qc \i " & sValue & _
                               "\cell "
            ElseIf bTableFieldFooters And iRow = lRowCount Then
                ' No totals are computed for the footer: sValue is still empty here, so each
                ' footer cell is an empty cell with the column's alignment.
                sValue = _
                       Replace(sValue, "\", "\\")
                sValue = _
                       Replace(sValue, vbCr, "\par ")
                sResult = sResult & vbCrLf & _
                               sAlign & sValue & _
                               "\cell "
            Else
                ' Body values are read formatted from row iRow, and backslashes are doubled; line
                ' breaks are left as they are.
                sValue = GetFieldValue(dtA, _
                                       sField, -1, sFormat, "", True, Nothing, True, False, "", False, _
                                       "", False, iRow)
                sValue = Replace(sValue, "\", "\\")
                sResult = sResult & vbCrLf & _
                           sAlign & sValue & _
                           "\cell "
            End If
        Next
        sResult = sResult & vbCrLf & "}"
        sResult = sResult & vbCrLf & _
                       "\pard\nowidctlpar\widctlpar\intbl\adjustright {\row}"
    Next
    ' The closing \pard ends table paragraph mode, so the text after the table is not laid out
    ' inside a cell.
    sResult = sResult & vbCrLf & "\pard"
    Return sResult
End Function


''' <summary>
''' Возвращает rtf-код таблицы по данным таблицы и запросу
''' </summary>
Public Function GetTableDataRtf(ByVal dtA As DataTable, ByVal sSql As String, _
                                Optional ByVal bTableFieldHeaders As Boolean = True, _
                                Optional ByVal bTableFieldFooters As Boolean = True, _
                                Optional ByVal sFields As String = "", _
                                Optional ByVal sFieldCaptions As String = "") As String
    Dim sResult As String
    Dim sFieldsList As String
    Dim sTable As String
    Dim sTempSql As String

    ' With a query, the field list defaults to the fields in its SELECT clause; a field list
    ' passed in is used as given.
    If sSql > "" Then
        sTempSql = sSql
        If sFields = "" Then
            sFields = GetSelectClause(sSql, -1, True)
        End If
        If sFields > "" Then
            sFieldsList = sFields
            If Contains(sFieldsList, "#;") Then
                sFieldsList = Replace(sFieldsList, "#;", "'AbsolutePosition';")
            End If
            sFieldsList = Replace(sFieldsList, ";", ", ")
            sTempSql = ReplaceStartSubstr(sTempSql, "SELECT * ", "SELECT " & sFieldsList & " ", False)
        End If
    Else
        ' Without a query, the table's SQL is read from its "SQL" extended property, which the
        ' loading code must have set, and that SELECT clause gives the field list.
        If DataTableIsOpen(dtA) Then
            sSql = CStr(dtA.ExtendedProperties("SQL"))
            sFields = GetSelectClause(sSql, -1, True)
        End If
    End If

    Debug.Assert(sFields > "")
    ' The field list, e.g. "ID;Name;Price" or "*", decides which columns appear and in what order.
    sTable = DataTableToRtfTable(dtA, sFields, bTableFieldHeaders, bTableFieldFooters, sFieldCaptions)
    sResult = sTable
    Return sResult
End Function


''' <summary>
''' Возвращает rtf-код таблицы по списку полей и заголовков
''' </summary>
Public Function DataTableToRtfTable(ByVal dtA As DataTable, ByVal sFields As String, _
                                    Optional ByVal bTableFieldHeaders As Boolean = True, _
                                    Optional ByVal bTableFieldFooters As Boolean = False, _
                                    Optional ByVal sFieldCaptions As String = "") As String
    Dim aCaptions() As String
    Dim aFields() As String
    Dim bHasF As Boolean
    Dim bHasH As Boolean
    Dim oColumn As Object
    Dim iCol As Integer
    Dim lRow As Integer
    Dim iUBound As Integer
    Dim lAbsPos As Integer
    Dim lColWidth As Integer
    Dim lColStartWidth As Integer
    Dim lFieldsCount As Integer
    Dim lRowCount As Integer
    Dim lCellX As Integer
    Dim iRow As Integer
    Dim sAlign As String
    Dim sDelim As String
    Dim sField As String
    Dim sCaption As String
    Dim sFieldType As String
    Dim sFormat As String
    Dim sResult As String
    Dim sFirstPart As String
    Dim sValue As String

    ' An unopened or empty table gives an empty string, without even a header row.
    If Not DataTableIsOpen(dtA) Then Return ""
    sResult = ""
    oColumn = Nothing
    sAlign = ""
    sFormat = ""

    lRowCount = dtA.Rows.Count
    If lRowCount <= 0 Then Return ""
    ' "*" expands to every column name, in table order, joined by ";".
    If Trim(sFields) = "*" Then sFields = Join(dtA.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray(), ";")

    bHasH = bTableFieldHeaders
    bHasF = bTableFieldFooters
    ' lRowCount becomes the number of RTF rows: the data rows, plus one for the header and one for
    ' the footer when requested. For example, 4 rows with both give 6.
    If bHasH Then
        lRowCount = lRowCount + 1
    End If
    If bHasF Then
        lRowCount = lRowCount + 1
    End If

    ' Fields and captions are split on the delimiter that GetDelim picks. Caption i belongs to
    ' field i, and a field without a caption falls back to the column's Caption.
    sDelim = GetDelim(sFields, ";")
    aFields = Split(sFields, sDelim)
    lFieldsCount = UBound(aFields) + 1
    If sFieldCaptions > "" Then
        sDelim = GetDelim(sFieldCaptions, ";")
        aCaptions = Split(sFieldCaptions, sDelim)
    Else
        Debug.Assert(True)
    End If
    lColStartWidth = CInt(9700 / lFieldsCount)

    sFirstPart = "\trowd"
    sFirstPart = sFirstPart & "\trgaph50"
    sFirstPart = sFirstPart & "\trrh0"
    sFirstPart = sFirstPart & "\trleft0"
    sFirstPart = sFirstPart & "\trbrdrt"
    sFirstPart = sFirstPart & "\brdrs\brdrw10\trbrdrl"
    sFirstPart = sFirstPart & "\brdrs\brdrw10\trbrdrb"
    sFirstPart = sFirstPart & "\brdrs\brdrw10\trbrdrr"
    sFirstPart = sFirstPart & "\brdrs\brdrw10\trbrdrh"
    sFirstPart = sFirstPart & "\brdrs\brdrw10\trbrdrv"
    sFirstPart = sFirstPart & "\brdrs\brdrw10"

    For iRow = 1 To lRowCount
        lCellX = 0
        sResult = sResult & vbCrLf & sFirstPart
        iUBound = UBound(aFields)
        For iCol = 0 To iUBound
            sField = ""
            sFieldType = ""
            sCaption = ""
            sField = Trim(aFields(iCol))
            ' An empty field entry is named by its index for the width lookup; in the cell loop
            ' below it reads the column at that index.
            If sField = "" Then
                sField = CStr(iCol)
            End If
            If aCaptions IsNot Nothing AndAlso iCol <= UBound(aCaptions) Then
                sCaption = aCaptions(iCol)
            End If
            If dtA.Columns.Contains(sField) Then sFieldType = dtA.Columns(sField).DataType.Name
            sResult = sResult & vbCrLf & "\clvertalt"
            sResult = sResult & vbCrLf & "\clbrdrt\brdrs\brdrw10"
            sResult = sResult & vbCrLf & "\clbrdrl\brdrs\brdrw10"
            sResult = sResult & vbCrLf & "\clbrdrb\brdrs\brdrw10"
            sResult = sResult & vbCrLf & "\clbrdrr\brdrs\brdrw10"
            sResult = sResult & vbCrLf & "\clcbpat8"
            sResult = sResult & vbCrLf & "\cltxlrtb"
            FillColWidthAndAlignment(sField, sFieldType, sCaption, lColWidth, sAlign)
            ' Right edges: the first column ends at its own width, middle columns add theirs, and
            ' the last is fixed at 9600 twips. For example, ID;Name;Price with Name a string
            ' column gives 400, 2800 and 9600, so the last column takes the rest. With a single
            ' field the first branch applies.
            If iCol = 0 Then
                lCellX = lColWidth
            ElseIf iCol = UBound(aFields) Then
                lCellX = 9600
            Else
                lCellX = lCellX + lColWidth
            End If
            sResult = sResult & vbCrLf & "\cellx" & CStr(lCellX)
        Next
        sResult = sResult & vbCrLf & "\pard"
        sResult = sResult & vbCrLf & "\ri0"
        sResult = sResult & vbCrLf & "\nowidctlpar"
        sResult = sResult & vbCrLf & "\widctlpar"
        sResult = sResult & vbCrLf & "\intbl"
        sResult = sResult & vbCrLf & "{\cgrid0"
        For iCol = 0 To UBound(aFields)
            sField = ""
            sFieldType = ""
            lAbsPos = 0
            sAlign = ""
            sFormat = ""
            sValue = ""
            sField = Trim(aFields(iCol))
            If dtA.Columns.Contains(sField) Then sFieldType = dtA.Columns(sField).DataType.Name
            ' "#" needs no column: its header is "№" and its cells hold the 1-based row number.
            If sField = "#" Then
                Debug.Assert(True)
            ElseIf sField = "" Then
                oColumn = dtA.Columns(iCol)
            ElseIf Not IsPicField(sField, sFieldType, True) Then
                oColumn = dtA.Columns(sField)
            End If
            ' This second call supplies the cell's alignment and number format; Amount and decimal
            ' columns get "Standard".
            FillColWidthAndAlignment(sField, sFieldType, sFieldCaptions, lColWidth, sAlign, sFormat)
            If bHasH And iRow = 1 Then
                If sField = "#" Then
                    sValue = "№"
                ElseIf oColumn IsNot Nothing Then
                    If aCaptions IsNot Nothing AndAlso iCol <= UBound(aCaptions) Then
                        sValue = aCaptions(iCol)
                    Else
                        sValue = oColumn.Caption
                    End If
                End If
                sValue = Replace(sValue, "\", "\\")
                sResult = sResult & vbCrLf & "\qc \i " & sValue & "\cell "
            Else
                If sField = "#" Then
                    ' With a header, RTF row 2 is data row 0, so both the number and the index
                    ' shift down by one. For example, iRow 3 gives "#" = 2 and reads row index 1.
                    sValue = CStr(iRow - IIf(bHasH, 1, 0))
                Else
                    lRow = iRow - 1 - IIf(bHasH, 1, 0)
                    sValue = GetFieldValue(dtA, sField, -1, sFormat, "", True, Nothing, True, False, "", False, _
                                           "", False, lRow)
                    Debug.Assert(True)
                End If
                ' Backslashes are doubled and each CR becomes \par, so multi-line values break
                ' inside the cell.
                sValue = Replace(sValue, "\", "\\")
                sValue = Replace(sValue, vbCr, "\par ")
                sResult = sResult & vbCrLf & sAlign & sValue & "\cell "
            End If
        Next
        sResult = sResult & vbCrLf & "}"
        sResult = sResult & vbCrLf & "\pard\nowidctlpar\widctlpar\intbl\adjustright {\row}"
    Next
    sResult = sResult & vbCrLf & "\pard"
    Return sResult
End Function


''' <summary>
''' Ищет в тексте метку повторяемого блока
''' </summary>
Public Function SearchForRepeatMark(ByVal sAllContent As String, ByRef lIn_out As Integer, ByRef lEndIn_out As Integer) As String
    On Error Resume Next
    lIn_out = 0
    ' The four plain marks, comma-separated for GetAnySubstrIn, which also returns in sMark the
    ' mark it found.
    Dim sMarks As String = "[REPEAT],[RECORD],[R],[REPEATSUB]"
    Dim lPos As Integer
    Dim sMark As String = ""

    lPos = GetAnySubstrIn(sAllContent, sMarks, ",", False, sMark)
    If lPos > 0 Then
        ' lEndIn_out points at the mark's closing "]". For example, [REPEAT] found at 10 gives 10
        ' and 17.
        lIn_out = lPos
        lEndIn_out = lPos + Len(sMark) - 1
    End If
    ' A [REPEATSUB_…] mark is searched for only when no plain mark is present, and its name runs
    ' to the next "]". When neither is found, lIn_out stays 0, which callers test.
    If lPos = 0 Then
        lPos = InStr(1, sAllContent, "[REPEATSUB_")
        If lPos > 0 Then
            lIn_out = lPos
            sMark = Mid(sAllContent, lPos + 1)
            sMark = BeforeSubstr(sMark, "]")
            lEndIn_out = lPos + Len(sMark) - 1
        End If
    End If
    Return sMark
End Function


''' <summary>
''' Определяет ширину колонки, выравнивание и формат по имени и типу поля
''' </summary>
Private Sub FillColWidthAndAlignment(ByVal sField As String, ByVal sFieldType As String, _
                                     Optional ByRef sFieldCaption As String = "", _
                                     Optional ByRef lColWidth As Integer = 0, _
                                     Optional ByRef sAlign As String = "", _
                                     Optional ByRef sFormat As String = "")
    ' A trailing "Calc" is ignored, so AmountCalc is sized like Amount. Widths are in twips and
    ' feed \cellx.
    sField = RemoveEndSubstr(sField, "Calc")
    ' Left alignment is the default. A type that matches no branch below, such as Boolean, keeps
    ' it and leaves lColWidth as it was passed in.
    sAlign = "\ql "
    Dim bDecimal As Boolean
    ' Names are checked before types, so a numeric Price column gets 1000 rather than the generic
    ' numeric width.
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
    ElseIf NumericFieldType(sFieldType, False, False, bDecimal) Or sField = "#" Then
        If bDecimal Then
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


''' <summary>
''' Ищет закладки в тексте и заполняет их значениями строки таблицы
''' </summary>
Private Function SearchBookmarksAndInsert(ByVal sText As String, ByVal dtA As DataTable, ByVal iRow As Integer, _
                                          ByVal sDbTable As String, ByVal bTableFieldHeaders As Boolean, _
                                          ByVal bTableFieldFooters As Boolean, ByVal sOperation As String, _
                                          ByRef lFilledBookmarksCount_out As Integer, ByVal bIsRtf As Boolean) As String
    Dim i As Integer
    Dim lIn As Integer
    Dim lEndIn As Integer
    Dim bEndings As Boolean
    Dim bFilled As Boolean
    Dim sPostText As String
    Dim sPreText As String
    Dim sBkFullName As String
    Dim sBkName As String
    Dim sEndings As String
    Dim sField As String
    Dim sResult As String = sText

    ' This is the same bracket scan as in InsertIntoRtfBookmarksAndWithRepeat, up to 1000
    ' bookmarks, but values come from a single row, iRow, of dtA. lIn starts at 0 as a fresh
    ' local.
    For i = 0 To 999
        sBkFullName = ""
        sPreText = ""
        sPostText = ""
        sEndings = ""
        bEndings = False
        sField = ""
        Dim sKeyField As String
        Dim sFieldValue As String = ""
        bFilled = False

        lIn = InStr(lIn + 1, sResult, "[")
        If lIn > 0 Then
            lEndIn = InStr(lIn + 1, sResult, "]")
            If lEndIn <= lIn + 1 Then
                Exit For
            End If
            sBkFullName = Trim(Mid(sResult, lIn + 1, lEndIn - lIn - 1))
            Debug.Assert(sBkFullName > "")
            ' In RTF mode, braces and control words inside the brackets are removed so that the
            ' plain name is matched.
            If bIsRtf Then
                sBkFullName = RemoveAllStartAndEndSubstrs(sBkFullName, True, "{", "}")
                If Contains(sBkFullName, "\") Then
                    sBkFullName = ConvertRtfLine(sBkFullName)
                End If
                Debug.Assert(Not sBkFullName = "REPEAT")
            End If
            sBkName = sBkFullName
            sPreText = Left(sResult, lIn - 1)
            sPostText = Mid(sResult, lEndIn + 1)

            ParseEnding(RemoveBrackets(sBkFullName, "[", "]"), sBkFullName, sEndings, bEndings)

            ' Bookmarks with a _COUNT ending are left in place by this function.
            If sEndings <> "_COUNT" Then
                If EqualsAny(UCase(sBkFullName), "ABSOLUTEPOSITION", "#") Then
                    ' [#] or [AbsolutePosition] gives the 1-based row number, e.g. iRow 0 gives 1.
                    sFieldValue = CStr(iRow + 1)
                    sResult = sPreText & IIf(sFieldValue = "", "&nbsp;", sFieldValue) & sPostText
                    bFilled = True
                ElseIf sBkFullName = sDbTable Then
                    ' A bookmark naming sDbTable is replaced by the whole table, built from the
                    ' SQL stored on dtA.
                    sFieldValue = GetTableDataRtf(dtA, "", bTableFieldHeaders, bTableFieldFooters, "", "")
                    sResult = sPreText & sFieldValue & sPostText
                    bFilled = True
                ElseIf FieldExistsInDataTable(dtA, sBkFullName) Then
                    ' Field values are read formatted from row iRow and, for RTF output, escaped
                    ' by PrepareValueForRTF.
                    sFieldValue = GetFieldValue(dtA, sBkFullName, -1, "", "", False, Nothing, True, False, "", False, _
                                                "", False, iRow)
                    If bIsRtf Then
                        sFieldValue = PrepareValueForRTF(sFieldValue)
                    End If
                    sResult = sPreText & sFieldValue & sPostText
                    bFilled = True
                ElseIf sBkFullName Like "[tq][bd][lf]*.*" Then
                    sKeyField = BeforeSubstr(sBkFullName, ".")
                    sField = AfterSubstr(sBkFullName, ".")
                End If
            End If

            lFilledBookmarksCount_out = lFilledBookmarksCount_out + IIf(bFilled, 1, 0)
        Else
            lIn = 0
            lEndIn = 0
            Exit For
        End If

        Debug.Assert(Not Contains(sFieldValue, vbCr) Or Day(Now) = 28)
    Next

    Return sResult
End Function


''' <summary>
''' Подготавливает значение для вставки в rtf
''' </summary>
Private Function PrepareValueForRTF(ByVal sValue As String) As String
    On Error Resume Next
    Dim bHasCR As Boolean
    Dim sResult As String = sValue

    bHasCR = Contains(sResult, vbCr)
    ' Backslashes are doubled before CRs are turned into \par followed by CR. The reverse order
    ' would double the added \par as well and print it as text. For example, "a\b" becomes "a\\b".
    If Contains(sResult, "\") Then
        sResult = Replace(sResult, "\", "\\")
    End If
    If bHasCR Then
        sResult = ReplaceCRs(sResult, "\par" & vbCr, True)
    End If
    Return sResult
End Function


End Module
