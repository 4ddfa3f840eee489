' Reads, searches, reshapes and serializes ADO.NET DataTable and DataSet contents, classifies
' columns by the type-name strings that DataType.Name produces, and turns values into SQL
' literals. Values mostly travel one of three ways: located by column name or caption (name tried
' before caption), read through GetFieldValue and GetRowValue with optional formatting and
' defaults, or written back through SetFieldValue with per-type coercion. Tables are flattened to
' delimiter-joined text and parsed back by GetDataTableByFullString and
' BuildDataTableByFullString, with GuessFieldTypeByFieldName choosing column types from names.
' Surround is the shared SQL-literal builder used by GetRowValue, EnumFieldValues, GetColumnText
' and ReplaceSomethingInAngles. EnumFieldValues leaves its sort and filter on the table's
' DefaultView, ReNumberDataTable sets them only for the length of the call, and
' ReplaceSomethingInAngles also reads the ASP.NET session.
Imports System.Web

Public Module MDatasets

    ''' <summary>
    ''' Заполняет словарь по двум полям табл
    ''' </summary>
    Public Function FillDictionaryByDataTable(ByVal dtA As DataTable) As Dictionary(Of String, String)
        ' Builds a map from the first column's text to the second column's text, row by row; a
        ' table with no rows gives an empty dictionary. A table with fewer than two columns throws
        ' on the first row, and a repeated first-column value throws because Dictionary.Add
        ' rejects duplicate keys; DBNull cells become empty strings through ToString. A null table
        ' gives Nothing rather than an empty dictionary, so callers must test for it.
        If dtA Is Nothing Then
            Return Nothing
        End If
        Dim dictRes As New Dictionary(Of String, String)

        For iRow = 0 To dtA.Rows.Count - 1
            dictRes.Add(dtA.Rows(iRow)(0).ToString, dtA.Rows(iRow)(1).ToString)
        Next
        Return dictRes
    End Function

    ''' <summary>
    ''' Only the first table of the set is used; dsA is dereferenced without a null check, so a null
    ''' set or a set with no tables throws here instead of returning Nothing.
    ''' </summary>
    Public Function FillDictionaryByDataSet(ByVal dsA As DataSet) As Dictionary(Of String, String)
        Return FillDictionaryByDataTable(dsA.Tables(0))
    End Function
    ''' <summary>
    ''' Reports whether a column of this name exists through DataColumnCollection.Contains and
    ''' returns its DataType.Name, for example Int32 or String, through sFieldType_out. On a miss,
    ''' sFields_out receives the space-separated list of all field names from GetDataTableFields,
    ''' which a caller can show to explain the failure; on success sFields_out stays empty.
    ''' sFieldType_out is not touched on a miss.
    ''' </summary>
    Public Function FieldExistsInDataTable(ByRef dtA As DataTable, ByVal sField As String, Optional ByRef sFieldType_out As String = "", _
           Optional ByRef sFields_out As String = "") As Boolean
        On Error Resume Next
        FieldExistsInDataTable = False

        sFields_out = ""
        If dtA Is Nothing Then Return False
        If sField = "" Then Return False
        If dtA.Columns.Contains(sField) Then
            FieldExistsInDataTable = True
            sFieldType_out = dtA.Columns(sField).DataType.Name
        Else
            sFields_out = GetDataTableFields(dtA)
        End If
    End Function
    ''' <summary>
    ''' Finds a column whose ColumnName or Caption equals the text, scanning columns left to right;
    ''' within each column the name is tried before the caption, so the first column that matches
    ''' either way wins. The matched DataColumn comes back through colA_out, reset to Nothing first
    ''' so a miss never leaves a stale column behind. A null table or empty text gives False.
    ''' </summary>
    Public Function ColumnExistsEx(ByRef dtA As DataTable, ByVal sFieldOrCaption As String, Optional ByRef colA_out As DataColumn = Nothing) As Boolean
        On Error Resume Next
        colA_out = Nothing
        If dtA Is Nothing Then Return Nothing
        If sFieldOrCaption = "" Then Return Nothing
        For i = 0 To dtA.Columns.Count - 1
            If dtA.Columns(i).ColumnName = sFieldOrCaption Then
                ColumnExistsEx = True
                colA_out = dtA.Columns(i)
                Exit For
            End If
            If dtA.Columns(i).Caption = sFieldOrCaption Then
                ColumnExistsEx = True
                colA_out = dtA.Columns(i)
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Resolves a name-or-caption to the real ColumnName with the same left-to-right,
    ''' name-before-caption order as ColumnExistsEx; an empty string means no match. Example: a
    ''' column Qty captioned Quantity is returned as Qty for either Qty or Quantity.
    ''' </summary>
    Public Function GetColumnDataField(ByRef dtA As DataTable, ByVal sFieldOrCaption As String) As String
        On Error Resume Next

        If dtA Is Nothing Then Return ""
        If sFieldOrCaption = "" Then Return ""
        Dim iCol As Integer
        GetColumnDataField = ""
        For iCol = 0 To dtA.Columns.Count - 1
            If dtA.Columns(iCol).ColumnName = sFieldOrCaption Then
                GetColumnDataField = dtA.Columns(iCol).ColumnName
                Exit For
            End If
            If dtA.Columns(iCol).Caption = sFieldOrCaption Then
                GetColumnDataField = dtA.Columns(iCol).ColumnName
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Searches every table of the set in index order and every column within it, returning the
    ''' ColumnName of the first column whose name or caption matches through EqualsAny. Because the
    ''' first hit across tables wins, a name present in several tables always resolves to the column
    ''' in the lowest-indexed table; no match gives an empty string.
    ''' </summary>
    Public Function GetExistingField(ByVal dsA As DataSet, ByVal sField As String) As String
        If dsA Is Nothing Or sField = "" Then Return ""
        For i = 0 To dsA.Tables.Count - 1
            For j = 0 To dsA.Tables(i).Columns.Count - 1
                If EqualsAny(sField, dsA.Tables(i).Columns(j).ColumnName, dsA.Tables(i).Columns(j).Caption) Then
                    Return dsA.Tables(i).Columns(j).ColumnName
                End If
            Next
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Maps a caption to its ColumnName by Caption only, so a column whose name equals the text but
    ''' whose caption differs is not found. The loop does not stop at a hit, so when several columns
    ''' share the caption the last one wins, unlike ColumnExistsEx and GetColumnDataField, which
    ''' return the first.
    ''' </summary>
    Public Function GetFieldByCaptionInDataTable(ByVal dtA As DataTable, ByVal sFieldCaption As String) As String
        Dim j As Integer

        If dtA Is Nothing Then Return ""
        If dtA.Columns.Count <= 0 Then Return ""
        GetFieldByCaptionInDataTable = ""
        For j = 0 To dtA.Columns.Count - 1
            If dtA.Columns(j).Caption = sFieldCaption Then
                GetFieldByCaptionInDataTable = dtA.Columns(j).ColumnName
            End If
        Next
    End Function

    ''' <summary>
    ''' A field counts as calculated when its name, after RemoveAllEndNumbers, matches the Like
    ''' pattern *Calc; GetFirstFieldOfType relies on this to skip calculated columns.
    ''' </summary>
    Public Function IsCalcField(ByVal sField As String) As Boolean
        IsCalcField = RemoveAllEndNumbers(sField) Like "*Calc"
    End Function
    ''' <summary>
    ''' Возвращает true, если это поле Pic (картинка)
    ''' </summary>
    Public Function IsPicField(ByVal sField As String, Optional ByVal sFieldType As String = "", Optional ByVal bIncludingCalc As Boolean = True) As Boolean
        ' Only an untyped call or the LongVarBinary type is considered; any other type string
        ' returns False whatever the name is. The name is first tested against the Pic patterns
        ' through LikesAny, where # in a Like pattern is one digit, so PhotoPic, PhotoPicCalc and
        ' PhotoPic12 fit. When that fails and bIncludingCalc is set, the same patterns are tried
        ' again on the name after RemoveEndSubstr removes a trailing Calc. EnumDataTableFields
        ' maps Byte[] to LongVarBinary before calling so binary columns pass the type test.
        Dim bRes As Boolean
        If sFieldType = "" OrElse sFieldType = "LongVarBinary" Then
            bRes = LikesAny(sField, True, "*Pic", "*PicCalc", "*Pic#", "*Pic##")
            If Not bRes And bIncludingCalc Then
                bRes = LikesAny(RemoveEndSubstr(sField, "Calc", True, True), True, "*Pic", "*PicCalc", "*Pic#", "*Pic##")
            End If
        End If
        Return bRes
    End Function
    ''' <summary>
    ''' Возвращает true, если это поле файл (картинка в ImageEdit)
    ''' </summary>
    Public Function IsFileField(ByVal sField As String, Optional ByVal sFieldType As String = "", Optional ByVal bIncludingCalc As Boolean = True) As Boolean
        ' Same two-stage test as IsPicField with the FileField patterns: the raw name first, then,
        ' when bIncludingCalc is set, the name with a trailing Calc removed. A name such as
        ' PhotoFileField2 fits *FileField#; a non-binary type string returns False before any
        ' pattern is tried.
        Dim bRes As Boolean
        If sFieldType = "" OrElse sFieldType = "LongVarBinary" Then
            bRes = LikesAny(sField, True, "*FileField", "*FileField#", "*FileField##")
            If Not bRes And bIncludingCalc Then
                bRes = LikesAny(RemoveEndSubstr(sField, "Calc", True, True), True, "*FileField", "*FileField#", "*FileField##")
            End If
        End If
        Return bRes
    End Function
    ''' <summary>
    ''' Возвращает все записи табл в ОДНУ строку
    ''' </summary>
    Public Function GetDataTableFullString(ByVal dtA As DataTable) As String
        ' Produces a header line of column names joined by ' | ', followed by one line per row
        ' with cell texts joined the same way; every line, the last included, ends with vbCr.
        ' Example: columns ID and Name with one row 1, Alpha give 'ID | Name' + vbCr + '1 | Alpha'
        ' + vbCr. A null or column-less table gives an empty string, while a table with columns
        ' but no rows still gives the header line.
        Dim i, j As Integer
        Dim s, sL As String

        If dtA Is Nothing OrElse dtA.Columns.Count = 0 Then Return ""
        s = ""
        sL = ""
        For j = 0 To dtA.Columns.Count - 1
            sL = IIf(sL > "", sL & " | ", "") & dtA.Columns(j).ColumnName
        Next
        s = s & sL & vbCr
        For i = 0 To dtA.Rows.Count - 1
            sL = ""
            For j = 0 To dtA.Columns.Count - 1
                sL = IIf(sL > "", sL & " | ", "") & dtA.Rows(i)(j).ToString
            Next
            s = s & sL & vbCr
        Next
        GetDataTableFullString = s
    End Function

    ''' <summary>
    ''' Возвращает все записи табл в ОДНУ строку, используя заданные разделители
    ''' </summary>
    Public Function GetFullStringByDataTable(ByVal dtA As DataTable, Optional ByVal sRowDelim As String = vbCr, _
                                Optional ByVal sColDelim As String = "|", Optional ByVal sFields As String = "", _
                                Optional ByVal bIgnoreEmptyRows As Boolean = True) As String
        ' Unlike GetDataTableFullString there is no header line and no trailing delimiter: rows
        ' are joined by sRowDelim and cells by sColDelim. With sFields, the list is split on
        ' single spaces and only those fields are emitted, in that order, through GetFieldValue by
        ' name; otherwise every column is emitted by index. GetFullStringByGrid feeds this with a
        ' table built from a grid.
        Dim i, j As Integer
        Dim sL, sItem As String
        Dim arrFields() As String
        Dim oValue As Object

        If dtA Is Nothing Then Return ""

        GetFullStringByDataTable = ""
        For i = 0 To dtA.Rows.Count - 1
            sL = ""
            If sFields = "" Then
                For j = 0 To dtA.Columns.Count - 1
                    ' The row index is passed explicitly because GetFieldValue otherwise reads the
                    ' first row; the delimiter follows every cell except the last, so two columns
                    ' give 'a|b'.
                    sL = sL & GetFieldValue(dtA, , j, iRow:=i) & IIf(j < dtA.Columns.Count - 1, sColDelim, "")
                Next
            Else
                arrFields = Split(sFields, " ")
                For j = 0 To UBound(arrFields)
                    oValue = ""
                    sItem = arrFields(j)
                    oValue = GetFieldValue(dtA, sItem, iRow:=i)
                    ' Here the delimiter goes before every item except the first, giving the same
                    ' layout as the index branch above.
                    sL = IIf(j > 0, sL & sColDelim, "") & oValue
                Next
            End If
            ' Emptiness is judged after removing every delimiter, so a row of blank or null cells,
            ' e.g. '|' for two empty cells, becomes '' and is dropped when bIgnoreEmptyRows is
            ' set; a row with at least one non-empty cell is always kept.
            If Replace(sL, sColDelim, "") = "" And bIgnoreEmptyRows Then
                ' Пустая строка не заносится
            Else
                ' The row delimiter is placed only between kept rows, so dropped rows leave no
                ' blank lines behind.
                GetFullStringByDataTable = IIf(GetFullStringByDataTable > "", GetFullStringByDataTable & sRowDelim, "") & sL
            End If
        Next
    End Function
    ''' <summary>
    ''' Возвращает все записи ГРИДА в ОДНУ строку, используя заданные разделители
    ''' </summary>
    Public Function GetFullStringByGrid(ByVal grdA As System.Web.UI.WebControls.DataGrid, Optional ByVal sRowDelim As String = vbCr, _
                                Optional ByVal sColDelim As String = "|") As String
        ' The grid is turned into a table by BuildDataTableByGrid and then serialized by
        ' GetFullStringByDataTable, so the same empty-row dropping applies; sFields is not passed,
        ' so every column of the built table is included.
        Dim dtA As DataTable
        dtA = BuildDataTableByGrid(grdA, True)
        Return GetFullStringByDataTable(dtA, sRowDelim, sColDelim)
    End Function

    ''' <summary>
    ''' Возвращает value по полю, транслируя в валидное значение число или дату
    ''' </summary>
    Public Function GetFieldValue(ByRef dtA As DataTable, Optional ByVal sField As String = "", Optional ByVal iColumnIndex As Integer = -1, _
                                        Optional ByVal sFormat As String = "", Optional ByVal sReplaceCRsWith As String = "", _
                                        Optional ByVal bDoGetValid As Boolean = False, Optional ByVal oDefault As Object = Nothing, _
                                        Optional ByVal bBooleanToYesNo As Boolean = False, Optional ByVal bBooleanToAbs As Boolean = False, _
                                        Optional ByVal sSpellNumber As String = "", Optional ByVal bSurround As Boolean = False, _
                                        Optional ByRef sFieldType_out As String = "", Optional ByRef bFound_out As Boolean = False, _
                                        Optional ByVal iRow As Integer = -1) As Object
        ' Picks one row and hands it to GetRowValue, which does all formatting; this wrapper
        ' resolves only the column type, the row index and the null or empty-table cases. On Error
        ' Resume Next covers the whole body, so a failure inside continues at the next statement
        ' instead of reaching the caller. Result is Nothing for a null table, a table with no
        ' rows, or a row index at or past the row count.
        On Error Resume Next
        Dim oRes As Object
        Dim iRowsCount As Integer
        Dim r As DataRow
        ' Both out parameters are reset first so a caller reusing its variables never sees a type
        ' or found flag left from an earlier lookup.
        sFieldType_out = ""
        bFound_out = False
        If dtA Is Nothing Then Return Nothing
        ' The type comes from the named column when it exists, otherwise from the index;
        ' GetRowValue sets sFieldType_out again from the column it actually reads.
        If dtA.Columns.Contains(sField) Then
            sFieldType_out = dtA.Columns(sField).DataType.Name
        Else
            If iColumnIndex > -1 Then
                sFieldType_out = dtA.Columns(iColumnIndex).DataType.Name
            End If
        End If
        iRowsCount = dtA.Rows.Count
        If iRowsCount = 0 Then Return Nothing
        ' With several rows and no row argument, the row falls back to the first; a single-row
        ' table needs no row argument at all.
        If iRowsCount > 1 Then
            If iRow = -1 Then
                System.Diagnostics.Debug.Assert(True) ' есть строки в табл, но строка не задана
                iRow = fNoLess(iRow, 0)
            End If
        End If
        ' fNoLess is applied with 0 before the bounds test, and the test itself rejects only
        ' indexes at or past the row count.
        iRow = fNoLess(iRow, 0)
        If iRow < iRowsCount And iRowsCount > 0 Then
            r = dtA.Rows(iRow)
        Else
            Return Nothing
        End If
        If sField = "" Then
            If iColumnIndex = -1 Then
                ' не задано ни поле, ни индекс колонки
            End If
        End If
        ' Formatting, default substitution and quoting all happen in GetRowValue on the selected
        ' DataRow; the out parameters are passed on so the caller receives the type and found flag
        ' it sets.
        oRes = GetRowValue(r, sField, iColumnIndex, sFormat, sReplaceCRsWith, bDoGetValid, oDefault, bBooleanToYesNo, _
                                bBooleanToAbs, sSpellNumber, bSurround, sFieldType_out, bFound_out)
        GetFieldValue = oRes
        Exit Function
ERM:
        GetFieldValue = "ОШИБКА: " & Err.Description
    End Function

    ''' <summary>
    ''' Reads one cell and shapes it as requested. The column is sField, or the column at
    ''' iColumnIndex when the name is empty; a missing column gives Nothing with bFound_out False.
    ''' Byte[] cells return raw at once, skipping every later step, default substitution included.
    ''' Other values pass, in order, through Boolean normalization or optional GetValid2, then
    ''' number spelling or per-type formatting, then replacement of DBNull or empty text by
    ''' oDefault, and finally SQL quoting through Surround when bSurround is set.
    ''' </summary>
    Public Function GetRowValue(ByRef drRow As DataRow, Optional ByVal sField As String = "", Optional ByVal iColumnIndex As Integer = -1, _
                                        Optional ByVal sFormat As String = "", Optional ByVal sReplaceCRsWith As String = "", _
                                        Optional ByVal bDoGetValid As Boolean = False, Optional ByVal oDefault As Object = Nothing, _
                                        Optional ByVal bBooleanToYesNo As Boolean = False, Optional ByVal bBooleanToAbs As Boolean = False, _
                                        Optional ByVal sSpellNumber As String = "", Optional ByVal bSurround As Boolean = False, _
                                        Optional ByRef sFieldType_out As String = "", Optional ByRef bFound_out As Boolean = False) As Object
        Dim oRes As Object
        sFieldType_out = ""
        bFound_out = False
        If drRow Is Nothing Then Return Nothing
        If sField = "" Then sField = drRow.Table.Columns(iColumnIndex).ColumnName
        If drRow.Table.Columns.Contains(sField) Then
            bFound_out = True
            sFieldType_out = drRow.Table.Columns(sField).DataType.Name
            If sFieldType_out = "Byte[]" Then
                oRes = drRow(sField)
                Return oRes
            ElseIf sFieldType_out = "Boolean" Then
                ' не будем заморачиваться
                oRes = drRow(sField)
                ' Boolean cells become an integer 1 or 0: DBNull is replaced by '0', and
                ' Math.Abs(CInt(...)) turns True, which CInt gives as -1, into 1 and False into 0.
                ' bBooleanToYesNo then maps the number to Да or Нет, and bBooleanToAbs keeps the
                ' 1/0 form.
                If IsDBNull(oRes) Then oRes = "0"
                oRes = Math.Abs(CInt(oRes))
                If bDoGetValid AndAlso IsDBNull(oRes) Then oRes = "0"
                If bBooleanToYesNo Then
                    oRes = IIf(oRes, "Да", "Нет")
                ElseIf bBooleanToAbs Then
                    oRes = IIf(oRes, 1, 0)
                End If
            Else
                ' Non-boolean values go through GetValid2 with an empty default only when
                ' bDoGetValid is set; otherwise the raw cell, DBNull included, flows on to the
                ' formatting below.
                If bDoGetValid Then
                    ' Делается не только для числ, но и для дат...
                    oRes = GetValid2(drRow(sField), "", False)
                Else
                    oRes = drRow(sField)
                End If
            End If

            ' A non-empty sSpellNumber takes priority over all type-specific formatting: the value
            ' is converted to text and passed to SpellNumberEx with that argument, and sFormat is
            ' then not applied.
            If sSpellNumber > "" Then
                ' Если полю присвоено значение сумма прописью...
                oRes = SpellNumberEx(CStr(oRes), sSpellNumber)
            Else
                ' Post-processing keyed on DataType.Name: String may have line breaks replaced
                ' through ReplaceCRs, Boolean becomes Да/Нет when any format or replacement text
                ' is given, DateTime is formatted through MyFormat, and every other type goes
                ' through the format translators and the VB Format function.
                Select Case sFieldType_out
                    Case "String"
                        If sReplaceCRsWith > "" Then
                            oRes = ReplaceCRs(CStr(oRes), sReplaceCRsWith, True)
                        End If
                    Case "Boolean"
                        If sFormat > "" Or sReplaceCRsWith > "" Then
                            oRes = IIf(oRes, "Да", "Нет")
                        End If
                    Case "DateTime"
                        If sFormat > "" AndAlso CStr(oRes) > "" Then
                            ' По формату переводимя value в дату, а потом назад в строку
                            oRes = MyFormat(oRes, sFormat, sFieldType_out)
                        End If
                        ' На всякий случай, если после приведения к формату время по Нолям
                        If CStr(oRes) Like "* 0:00:00" Then
                            ' Only text ending in ' 0:00:00' reaches RemoveEndSubstr, e.g.
                            ' '01.02.2010 0:00:00', while a value with a real time of day such as
                            ' '01.02.2010 9:30:00' is left as it is.
                            oRes = RemoveEndSubstr(CStr(oRes), " 0:00:00", False, True)
                        End If
                    Case Else
                        ' The format string goes through TranslateFormatInEng and then
                        ' TranslateFormatForFormat, in that order, before the VB Format call.
                        If sFormat > "" Then
                            sFormat = TranslateFormatInEng(sFormat)
                            oRes = Format(oRes, TranslateFormatForFormat(sFormat))
                        End If
                End Select
            End If
        Else
            Return Nothing
        End If
        ' DBNull and empty text both collapse to oDefault, which is Nothing unless the caller
        ' supplies one; this runs after formatting, so a format that produces an empty string also
        ' yields the default.
        If IsDBNull(oRes) Then
            oRes = oDefault
        ElseIf CStr(oRes) = "" Then
            oRes = oDefault
        End If
        ' Quoting comes last so the literal reflects the formatted value; Surround is told to
        ' render nulls as NULL.
        If bSurround Then
            oRes = Surround(oRes, sFieldType_out, "NULL", True, True)
        End If
        Return oRes
    End Function

    ''' <summary>
    ''' Writes one cell with coercion chosen by the column's DataType.Name, recognized through
    ''' StringFieldType, NumericFieldType, the Boolean name and DateTimeFieldType; any other type,
    ''' such as Byte[], is not written. On Error Resume Next swallows failures, so a missing column,
    ''' a bad row index or an unconvertible value leaves the cell unchanged without any report. iRow
    ''' defaults to the first row.
    ''' </summary>
    Public Sub SetFieldValue(ByRef dtA As DataTable, ByVal sField As String, ByVal oValue As Object, Optional ByVal iRow As Integer = 0)
        On Error Resume Next
        If dtA Is Nothing Or sField = "" Then Exit Sub
        Dim sFieldType As String
        sFieldType = dtA.Columns(sField).DataType.Name
        ' String cells never receive DBNull: a null input is stored as an empty string.
        If StringFieldType(sFieldType) Then
            If IsDBNull(oValue) Then
                dtA.Rows(iRow)(sField) = ""
                Exit Sub
            End If
            ' A value whose first character is a line feed or carriage return is passed through
            ' MyTrim before storing.
            If Len(oValue) > 0 Then
                Dim sFirstChar As String
                sFirstChar = Left(oValue, 1)
                If EqualsAny(Asc(sFirstChar), 10, 13) Then
                    ' перевод строки в начале значения не нужен
                    oValue = MyTrim(oValue, "")
                End If
            End If
            dtA.Rows(iRow)(sField) = oValue
        ElseIf NumericFieldType(sFieldType) Then
            If IsDBNull(oValue) Then
                dtA.Rows(iRow)(sField) = oValue
                Exit Sub
            End If
            ' Аргумент значения для числового поля
            If CStr(oValue) > "" Then
                ' Numbers are tried as given, then with dots turned into commas, then with commas
                ' turned into dots, and the first form IsNumeric accepts is stored, so '1.5' and
                ' '1,5' both land whatever the current culture's decimal separator is. Text that
                ' fails all three forms, and empty text, leave the cell as it was.
                If IsNumeric(oValue) Then
                    ' Число в валидном формате
                    dtA.Rows(iRow)(sField) = oValue
                ElseIf IsNumeric(Replace(oValue, ".", ",")) Then
                    dtA.Rows(iRow)(sField) = Replace(oValue, ".", ",")
                ElseIf IsNumeric(Replace(oValue, ",", ".")) Then
                    dtA.Rows(iRow)(sField) = Replace(oValue, ",", ".")
                End If
            End If
        ElseIf sFieldType = "Boolean" Then
            ' A null for a Boolean column is stored as False rather than DBNull; non-empty text
            ' goes through CBoolPS and empty text leaves the cell unchanged.
            If IsDBNull(oValue) Then
                dtA.Rows(iRow)(sField) = False
                Exit Sub
            End If
            If CStr(oValue) > "" Then
                dtA.Rows(iRow)(sField) = CBoolPS(oValue)
            End If
        ElseIf DateTimeFieldType(sFieldType) Then
            ' Dates keep DBNull as DBNull; non-empty text is parsed by MyCDate, and empty text
            ' leaves the cell untouched.
            If IsDBNull(oValue) Then
                dtA.Rows(iRow)(sField) = oValue
                Exit Sub
            End If
            If CStr(oValue) > "" Then
                dtA.Rows(iRow)(sField) = MyCDate(CStr(oValue))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Finds the first row whose sSoughtField equals oSoughtValue with a late-bound = comparison
    ''' and either overwrites sSetField or, with bAddToExistent, adds to it. The existing value
    ''' passes through GetValid2 with default 0 first, so an existing 5 plus 3 stores 8 and a null
    ''' plus 3 stores 3. When no row matches, nothing is written and no row is added.
    ''' </summary>
    Public Sub FindRecordAndSetValue(ByRef dtA As DataTable, sSoughtField As String, ByVal oSoughtValue As Object, ByVal sSetField As String, _
                    ByVal oSetValue As Object, Optional ByVal bAddToExistent As Boolean = False)
        Dim i As Integer
        Dim bFound As Boolean
        If dtA.Rows.Count = 0 Then Exit Sub
        For i = 0 To dtA.Rows.Count - 1
            If dtA.Rows(i)(sSoughtField) = oSoughtValue Then
                bFound = True
                Exit For
            End If
        Next
        If bFound Then
            If bAddToExistent Then
                Dim oExistingValue As Object
                oExistingValue = GetValid2(dtA.Rows(i)(sSetField), 0, False)
                dtA.Rows(i)(sSetField) = oExistingValue + oSetValue
            Else
                dtA.Rows(i)(sSetField) = oSetValue
            End If
        End If
    End Sub
    ''' <summary>
    ''' A set counts as open only if it exists, has at least one table, and its first table has at
    ''' least one column; rows are not required.
    ''' </summary>
    Public Function DataSetIsOpen(ByVal dsA As DataSet) As Boolean
        DataSetIsOpen = (Not dsA Is Nothing) AndAlso (dsA.Tables.Count > 0) AndAlso (dsA.Tables(0).Columns.Count > 0)
    End Function

    ''' <summary>
    ''' A non-null table with columns is required; rows matter only when bRowsCountNotZero is set.
    ''' iRowsCount_out receives the row count whenever the column test passes and stays 0 otherwise.
    ''' Example: a two-column table with no rows returns True by default and False with
    ''' bRowsCountNotZero, both times setting iRowsCount_out to 0.
    ''' </summary>
    Public Function DataTableIsOpen(ByVal dtA As DataTable, Optional ByVal bColumnsCountNotZero As Boolean = True, Optional ByVal bRowsCountNotZero As Boolean = False, Optional ByRef iRowsCount_out As Integer = 0) As Boolean
        iRowsCount_out = 0
        If Not (dtA Is Nothing) AndAlso (dtA.Columns.Count > 0) Then
            If Not bRowsCountNotZero Then
                DataTableIsOpen = True
                iRowsCount_out = dtA.Rows.Count
            ElseIf bRowsCountNotZero Then
                iRowsCount_out = dtA.Rows.Count
                DataTableIsOpen = iRowsCount_out > 0
            End If
        End If

    End Function

    ''' <summary>
    ''' Replaces or toggles the ORDER BY clause of sSql. The last ' ORDER BY ', found
    ''' case-insensitively by InStrRev, splits the statement; everything after it is the current
    ''' sort. When the new sort equals the current one and bStrictSort is off, the direction flips:
    ''' 'Name' becomes 'Name DESC', 'Name DESC' becomes 'Name', 'Name ASC' becomes 'Name DESC', so
    ''' repeated requests for one column alternate direction. An empty sNewSort strips the clause.
    ''' </summary>
    Public Function ChangeOrderByClause(ByVal sNewSort As String, Optional ByVal sSql As String = "", Optional ByVal rstA As DataTable = Nothing, Optional ByVal bStrictSort As Boolean = False) As String
        Dim sSort As String
        Dim iPos As Integer
        sSort = ""
        Dim sResult As String
        sResult = sSql
        iPos = InStrRev(sSql, " ORDER BY ", , CompareMethod.Text)
        If iPos > 0 Then
            sSort = Mid(sSql, iPos + Len(" ORDER BY "))
            sResult = Left(sSql, iPos - 1)
        End If
        If sNewSort > "" Then
            If sNewSort = sSort AndAlso Not bStrictSort Then
                If EndsWith(sNewSort, " DESC", False) Then
                    sNewSort = Replace(sNewSort, " DESC", "")
                ElseIf EndsWith(sNewSort, " ASC", False) Then
                    sNewSort = Replace(sNewSort, " ASC", " DESC")
                Else
                    sNewSort = sNewSort & " DESC"
                End If
            End If
            sResult = sResult & " ORDER BY " & sNewSort
        End If
        ChangeOrderByClause = sResult
    End Function

    ''' <summary>
    ''' Builds a delimited list of column names, applying in turn: picture or file columns
    ''' (IsPicField or IsFileField) only when bIncludeBinary is set, a count limit, a whitelist in
    ''' sOnlyFields tested through ContainsWholeWord, and an exact DataType.Name filter. Names of
    ''' the form Table.Field are reduced to the part after the last dot. iCount_out returns how many
    ''' names were emitted, and a table without columns gives an empty string.
    ''' </summary>
    Public Function EnumDataTableFields(ByRef dtA As DataTable, Optional ByVal sDelim As String = " ", _
                Optional ByVal bIncludeBinary As Boolean = True, _
                Optional ByRef lFieldsCountLimit As Integer = -1, Optional ByVal sOnlyFields As String = "", _
                Optional ByVal sOnlyFieldType As String = "", Optional ByVal bAddDelimToTheEnd As Boolean = False, _
                Optional ByRef iCount_out As Integer = 0) As String
        Dim i, iDots, iField As Integer
        Dim sField, sFieldType, sRes As String
        Dim bAdd As Boolean

        If Not DataTableIsOpen(dtA) Then Return ""

        sRes = ""
        For i = 0 To dtA.Columns.Count - 1
            sField = ""
            sField = ""
            sFieldType = ""
            bAdd = False
            sField = dtA.Columns(i).ColumnName
            ' Если поле типа имяТаблицы.имяПоля, то берется только имя поля
            If sField Like "*.*" Then
                sField = AfterSubstrRev(sField, ".", False, False, False, -1, 0)
            End If
            sFieldType = dtA.Columns(i).DataType.Name
            Contains(sField, sDelim, False, 0)
            If sField Like "*.*" Then
                iDots = SubstringCount(sField, ".", False, Nothing)
                If iDots = 1 AndAlso Not ContainsSpaces(sField) Then
                    sField = AfterSubstrRev(sField, ".", False, False, False, -1, 0)
                End If
            End If
            ' Binary columns report DataType.Name Byte[], which is translated to LongVarBinary
            ' here so the type gate inside IsPicField and IsFileField lets them through; columns
            ' of other types pass their own type name and are never classed as pictures or files.
            If IsPicField(sField, IIf(sFieldType = "Byte[]", "LongVarBinary", sFieldType)) Or IsFileField(sField, IIf(sFieldType = "Byte[]", "LongVarBinary", sFieldType)) Then
                bAdd = bIncludeBinary
            Else
                bAdd = True
            End If
            ' iField counts names already added and a column is excluded only once that count
            ' exceeds the limit, so a limit of 2 admits three names; -1 switches the limit off.
            If lFieldsCountLimit > -1 Then
                If iField > lFieldsCountLimit Then
                    bAdd = False
                End If
            End If
            If sOnlyFields > "" And bAdd Then
                ' Если заданы только некоторые поля, то другие поля не включаем
                If Not ContainsWholeWord(sOnlyFields, sField, False, "[!A-zА-я0-9_]", 0, "", "") Then
                    bAdd = False
                End If
            End If
            If sOnlyFieldType > "" AndAlso sFieldType <> sOnlyFieldType Then
                ' Если задан только некоторый тип полей, то поля другого типа не включаем
                bAdd = False
            End If
            If bAdd Then
                sRes = IIf(sRes > "", sRes & sDelim, "") & sField
                iField = iField + 1
            End If
        Next
        ' The trailing delimiter is added only to a non-empty list, so an empty result stays truly
        ' empty.
        If sRes > "" Then
            If bAddDelimToTheEnd Then
                sRes = sRes & sDelim
            End If
        End If
        iCount_out = iField
        Return sRes
    End Function
    ''' <summary>
    ''' Функция получения списка всех полей табл
    ''' </summary>
    Public Function GetFieldsLineByDataTable(ByVal dtA As DataTable, Optional ByVal sDelim As String = " ") As String
        ' Wrapper with every filter at its default: binary columns included, no limit, no
        ' whitelist, no type filter.
        Return EnumDataTableFields(dtA, sDelim)
    End Function
    ''' <summary>
    ''' Возвращает строку со списком всех полей табл
    ''' </summary>
    Public Function GetDataTableFields(ByRef dtA As DataTable, Optional ByVal sDelim As String = " ", _
                        Optional ByRef iCount_out As Integer = 0) As String
        ' Same list as GetFieldsLineByDataTable plus the count of names; FieldExistsInDataTable
        ' uses it to report the available fields on a miss.
        Return EnumDataTableFields(dtA, sDelim, , , , , , iCount_out)
    End Function
    ''' <summary>
    ''' Joins one column's values over all rows with sDelim, formatting each through VB Format when
    ''' sFormat is given; an empty sField means the first column. DBNull values become empty strings
    ''' through concatenation with '', and the closing Trim removes spaces only at the very start
    ''' and end of the joined text.
    ''' </summary>
    Public Function EnumDataTableRecords(ByRef dtA As DataTable, ByVal sField As String, Optional ByVal sDelim As String = "~", Optional ByVal sFormat As String = "") As String
        Dim i As Integer
        Dim sValue As String
        If Not DataTableIsOpen(dtA) Then Return ""
        EnumDataTableRecords = ""
        If sField = "" Then sField = dtA.Columns(0).ColumnName
        For i = 0 To dtA.Rows.Count - 1
            If sFormat > "" Then
                sValue = Format(dtA.Rows(i)(sField), sFormat)
            Else
                sValue = dtA.Rows(i)(sField) & ""
            End If
            EnumDataTableRecords = IIf(EnumDataTableRecords > "", EnumDataTableRecords & sDelim, "") & sValue
        Next
        EnumDataTableRecords = Trim(EnumDataTableRecords)
    End Function

    ''' <summary>
    ''' Формирует строку значений поля, разделенных разделителем
    ''' </summary>
    Public Function EnumFieldValues(ByRef dtA As DataTable, Optional ByVal sField As String = "", Optional ByVal bSurround As Boolean = True, _
            Optional ByVal sDelim As String = ", ", Optional ByVal lLimit As Integer = -1, Optional ByVal sRecordsetFilter As String = "", _
            Optional ByVal sSortField As String = "") As String
        ' может применяться например в формировании списка VALUES для sqlINSERT
        Dim i As Integer
        ' Builds a delimited list of one column's values read through the table's DefaultView. The
        ' Sort and RowFilter set here are written to dtA.DefaultView and not restored, so later
        ' readers of the default view see the same order and filter. With bSurround each value
        ' becomes a SQL literal through Surround according to the column type. lLimit stops after
        ' that many values, any limit of 0 or 1 yields a single value, and -1 means no limit.
        Dim sFieldType As String
        Dim dv As DataView

        If dtA Is Nothing Then Return Nothing
        EnumFieldValues = ""
        dv = dtA.DefaultView
        If sSortField > "" Then
            ' The sort column is wrapped by Brackets in square brackets so names containing spaces
            ' still form a valid DataView sort expression.
            dv.Sort = Brackets(sSortField, "[", "]") & " ASC"
        End If
        If sField = "" Then sField = dtA.Columns(0).ColumnName
        If sRecordsetFilter > "" Then
            dv.RowFilter = sRecordsetFilter
        End If
        For i = 0 To dv.Count - 1
            If bSurround Then
                sFieldType = dtA.Columns(sField).DataType.Name
                EnumFieldValues = IIf(EnumFieldValues > "", EnumFieldValues & sDelim, "") & Surround(dv(i)(sField) & "", sFieldType)
            Else
                EnumFieldValues = IIf(EnumFieldValues > "", EnumFieldValues & sDelim, "") & dv(i)(sField)
            End If
            If lLimit > -1 Then
                If i >= lLimit - 1 Then
                    Exit For
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Lists table and query names in a SQL text by looking for words starting with tbl or qdf
    ''' after a space, found through GetNearestSubstrInEx. Square brackets are removed first through
    ''' RemoveSubstrs, so [tblOrders] is found like tblOrders. Each hit is cut at the first space,
    ''' dot or bracket located by GetNearestSubstrIn and added once. The loop runs at most 1000
    ''' passes and ends at the first pass with no further hit; errors are swallowed, so malformed
    ''' input returns whatever was collected.
    ''' </summary>
    Public Function EnumTablesInSql(ByVal sSql As String, Optional ByVal sDelim As String = "|") As String
        On Error Resume Next
        Dim i, iPosBeforeDot, iPos As Integer
        Dim sRes, sFrom, sSqlClean As String
        sRes = ""
        sSqlClean = RemoveSubstrs(sSql, True, "[", "]")
        For i = 0 To 999
            iPos = GetNearestSubstrInEx(sSqlClean, False, iPos + 1, " tbl", " qdf")
            If iPos > 0 Then
                sFrom = Mid(sSqlClean, iPos + 1)
                iPosBeforeDot = GetNearestSubstrIn(sFrom, True, " ", ".", "]")
                If iPosBeforeDot > 0 Then
                    sFrom = Left(sFrom, iPosBeforeDot - 1)
                    ' The duplicate test wraps the list and the candidate in delimiters so tblA is
                    ' not taken for part of tblAB: checking tblA against 'tblA|tblAB' tests
                    ' '|tblA|tblAB|' Like '*|tblA|*'.
                    If Not sDelim & sRes & sDelim Like "*" & sDelim & sFrom & sDelim & "*" Then
                        sRes = IIf(sRes > "", sRes & sDelim, "") & sFrom
                    End If
                End If
            Else
                Exit For
            End If
        Next
        Return sRes
    End Function
    ''' <summary>
    ''' Отыскивает запись в dtA по значению поля sField, равному sSoughtValue
    ''' </summary>
    Public Function FindInDataTable(ByVal dtA As DataTable, ByVal sField As String, ByVal sSoughtValue As String) As DataRow
        ' Returns the first row whose cell text equals sSoughtValue, or Nothing. The comparison
        ' uses ToString, so a DBNull cell matches an empty sSoughtValue and numbers compare by
        ' their text under the current culture. dtA is not checked for null.
        Dim i As Integer
        Dim dr As DataRow
        FindInDataTable = Nothing
        For i = 0 To dtA.Rows.Count - 1
            If dtA.Rows(i)(sField).ToString = sSoughtValue Then
                dr = dtA.Rows(i)
                ' отыскана, дальше искать без толку
                Exit For
            End If
        Next
        FindInDataTable = dr
    End Function
    ''' <summary>
    ''' Index-based overload with the same ToString comparison; a null table gives Nothing and the
    ''' first matching row is returned at once.
    ''' </summary>
    Public Function FindInDataTable(ByVal dtA As DataTable, ByVal iColIndex As Integer, ByVal sSoughtValue As String) As DataRow
        If dtA Is Nothing Then Return Nothing
        For Each dr As DataRow In dtA.Rows
            If dr(iColIndex).ToString = sSoughtValue Then
                Return dr
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Finds the first row matching one or two field values. The first field is compared as text,
    ''' exactly first and then, unless bMatchCase, after LCase on both sides, so a sought 'abc'
    ''' finds 'ABC'. When sField2 is given, the same two-step comparison is applied to it and only a
    ''' row matching both fields is returned. iRowIndex_out receives the row's index, or stays -1
    ''' when nothing matches.
    ''' </summary>
    Public Function MyFind(ByVal dtA As DataTable, ByVal sField As String, ByVal oSoughtValue As Object, _
        Optional ByVal sField2 As String = "", Optional ByVal oSoughtValue2 As Object = Nothing, _
        Optional ByRef iRowIndex_out As Integer = -1, _
        Optional ByVal bMatchCase As Boolean = False) As DataRow
        Dim bFound As Boolean
        Dim dr As DataRow
        Dim sValue As String
        Dim i As Integer
        iRowIndex_out = -1
        If dtA Is Nothing Then Return Nothing
        dr = Nothing
        oSoughtValue = CStr(oSoughtValue)
        For i = 0 To dtA.Rows.Count - 1
            sValue = "" : bFound = False
            sValue = dtA.Rows(i)(sField).ToString
            If sValue = oSoughtValue Then
                bFound = True
            Else
                If Not bMatchCase Then
                    sValue = LCase(sValue)
                    oSoughtValue = LCase(oSoughtValue)
                    If sValue = oSoughtValue Then
                        bFound = True
                    End If
                End If
            End If
            If bFound Then
                If sField2 = "" Then
                    dr = dtA.Rows(i)
                    iRowIndex_out = i
                    Exit For
                End If
                sValue = dtA.Rows(i)(sField2).ToString
                If sValue = oSoughtValue2 Then
                    dr = dtA.Rows(i)
                    iRowIndex_out = i
                    Exit For
                End If
                ' In case-sensitive mode a row whose second field differs clears dr and the search
                ' continues with later rows.
                If Not bMatchCase Then
                    sValue = LCase(sValue)
                    oSoughtValue2 = LCase(oSoughtValue2)
                    If sValue = oSoughtValue2 Then
                        dr = dtA.Rows(i)
                        iRowIndex_out = i
                        Exit For
                    End If
                Else
                    dr = Nothing
                End If
            End If
        Next
        Return dr
    End Function

    Public Function FindByPattern(ByVal dtA As DataTable, ByVal sField As String, ByVal oSoughtPattern As Object, Optional bMatchCase As Boolean = False) As DataRow
        Dim i As Integer
        Dim dr As DataRow
        Dim sValue As String
        If dtA Is Nothing Then Return Nothing
        dr = Nothing
        ' The search returns the first row whose text matches the Like pattern; without case
        ' matching both sides are upper-cased.
        If Not bMatchCase Then
            oSoughtPattern = UCase(CStr(oSoughtPattern))
        End If
        For i = 0 To dtA.Rows.Count - 1
            sValue = IIf(bMatchCase, dtA.Rows(i)(sField).ToString, UCase(dtA.Rows(i)(sField).ToString))
            ' Like treats *, ?, # and [...] as wildcards, so a literal bracket or # in the pattern
            ' has to be written inside brackets, e.g. [#].
            If sValue Like oSoughtPattern Then
                dr = dtA.Rows(i)
                ' отыскана, дальше искать без толку
                Exit For
            End If
        Next
        Return dr
    End Function

    ''' <summary>
    ''' Возвращает значение sReturnField из записи, в которой sSoughtField имеет значение oSoughtValue
    ''' </summary>
    Public Function FindValue(ByVal dtA As DataTable, ByVal oSoughtValue As Object, _
            Optional ByVal oDefault As Object = "", _
            Optional ByVal sSoughtField As String = "0", Optional ByVal sReturnField As String = "1", _
            Optional ByRef drRow_out As DataRow = Nothing, Optional ByRef bFound_out As Boolean = False) As Object
        ' Looks up a row by a key and returns another of its fields. Field arguments that are
        ' numeric strings are column indexes, so the defaults '0' and '1' mean search column 0 and
        ' return column 1, and an empty return field returns the key column itself. The first row
        ' whose key is not DBNull and equals oSoughtValue wins, reported through drRow_out and
        ' bFound_out. No match, or a found value that is DBNull or empty, gives oDefault. Example:
        ' rows (1, Red) and (2, Blue) with oSoughtValue 2 return Blue.
        On Error Resume Next
        Dim i As Integer
        Dim v, oRes As Object
        drRow_out = Nothing
        bFound_out = False
        If dtA Is Nothing Then Return Nothing
        oRes = oDefault
        ' Брать поле по индексу или имени
        If IsNumeric(sSoughtField) Then
            sSoughtField = dtA.Columns(CInt(sSoughtField)).ColumnName
        End If
        If IsNumeric(sReturnField) Then
            sReturnField = dtA.Columns(CInt(sReturnField)).ColumnName
        End If
        If sReturnField = "" Then ' если Возвращаемое поле не задано берется искомое
            sReturnField = sSoughtField
        End If
        For i = 0 To dtA.Rows.Count - 1
            v = dtA.Rows(i)(sSoughtField)
            ' DBNull keys are skipped before comparing, since a late-bound = against DBNull would
            ' raise an error instead of giving False.
            If Not IsDBNull(v) AndAlso v = oSoughtValue Then
                drRow_out = dtA.Rows(i)
                bFound_out = True
                Exit For
            End If
        Next
        If Not drRow_out Is Nothing Then
            oRes = drRow_out(sReturnField)
        End If
        If IsDBNull(oRes) Then
            oRes = oDefault
        ElseIf CStr(oRes) = "" Then
            oRes = oDefault
        End If
        Return oRes
    End Function

    ''' <summary>
    ''' Answers whether FindValue found a row, independently of whether its return field was empty;
    ''' sFound_out carries whatever FindValue produced, which may be oDefault. A null table gives
    ''' False.
    ''' </summary>
    Public Function RecordExists(ByVal dtA As DataTable, ByVal oSoughtValue As Object, _
            Optional ByVal oDefault As Object = "", _
            Optional ByVal sSoughtField As String = "0", Optional ByVal sReturnField As String = "1", _
            Optional ByRef sFound_out As String = "") As Boolean
        Dim drRow As DataRow = Nothing
        sFound_out = ""
        If dtA Is Nothing Then Return Nothing
        Dim sRes As String
        RecordExists = False
        sRes = FindValue(dtA, oSoughtValue, oDefault, sSoughtField, sReturnField, drRow)
        If Not drRow Is Nothing Then
            RecordExists = True
            sFound_out = sRes
        End If
    End Function

    ''' <summary>
    ''' Returns the name of the column directly to the right of sField, or an empty string when
    ''' sField is the last column or is not present.
    ''' </summary>
    Public Function GetFieldAfterField(ByVal dtA As DataTable, ByVal sField As String) As String
        On Error Resume Next
        Dim iCol As Integer
        GetFieldAfterField = ""
        For iCol = 0 To dtA.Columns.Count - 1
            If dtA.Columns(iCol).ColumnName = sField Then
                If iCol < dtA.Columns.Count - 1 Then
                    GetFieldAfterField = dtA.Columns(iCol + 1).ColumnName
                End If
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Writes consecutive numbers into sField for the rows visible through DefaultView, in view
    ''' order, starting at iStartNumValue. sSort and sFilter are applied to the default view only
    ''' for this call and the previous Sort and RowFilter are put back at the end. Cells that
    ''' already hold the expected number are not assigned. With a prefix, only cells starting with
    ''' it are renumbered and counted: prefix P over P5, X, P9 gives P1, X, P2.
    ''' </summary>
    Public Sub ReNumberDataTable(ByVal dtA As DataTable, ByVal sField As String, Optional ByVal sPrefix As String = "", Optional ByVal iStartNumValue As Integer = 1, Optional ByVal sSort As String = "", Optional ByVal sFilter As String = "")
        Dim i, iNumber As Integer
        Dim sSortWas, sFilterWas, sValue As String
        If dtA Is Nothing Or sField = "" Then Exit Sub
        If dtA.Rows.Count = 0 Then Exit Sub
        sSortWas = ""
        sFilterWas = ""
        iNumber = iStartNumValue
        If sSort > "" Then
            sSortWas = dtA.DefaultView.Sort
            If dtA.DefaultView.Sort <> sSort Then
                dtA.DefaultView.Sort = sSort
            End If
        End If
        If sFilter > "" Then
            sFilterWas = dtA.DefaultView.RowFilter
            If dtA.DefaultView.RowFilter <> sFilter Then
                dtA.DefaultView.RowFilter = sFilter
            End If
        End If
        If sPrefix = "" Then
            For i = 0 To dtA.DefaultView.Count - 1
                If GetValid(dtA.DefaultView(i)(sField), "", False) <> CStr(iNumber) Then
                    dtA.DefaultView(i)(sField) = iNumber
                End If
                iNumber = iNumber + 1
            Next
        Else
            For i = 0 To dtA.DefaultView.Count - 1
                sValue = GetValid(dtA.DefaultView(i)(sField), "", False)
                If sValue Like sPrefix & "*" Then
                    If sValue <> sPrefix & iNumber Then
                        dtA.DefaultView(i)(sField) = sPrefix & iNumber
                    End If
                    iNumber = iNumber + 1
                End If
            Next
        End If
        If sSort > "" Then
            dtA.DefaultView.Sort = sSortWas
        End If
        If sFilter > "" Then
            dtA.DefaultView.RowFilter = IIf(sFilterWas = "0", "", sFilterWas)
        End If
    End Sub
    ''' <summary>
    ''' Возвращает DataTable с полями, указанными в sFields, разбирая строку sFullString по разделителям
    ''' </summary>
    ''' <param name="sFields">Строка с именами полей, разделенных пробелами или пустая</param>
    ''' <param name="sRowDelim">Разделитель записей строки</param>
    ''' <param name="dtResult">Табл для заполнения/дозаполнения или null</param>
    ''' <param name="sTableName">Имя табл для создания или пустое</param>
    ''' <param name="sColDelim">Разделитель полей в строке записи</param>
    ''' <param name="sFullString">Строка с записями</param>
    ''' <returns>Табл</returns>
    Public Function GetDataTableByFullString(ByVal sFullString As String, Optional ByVal sRowDelim As String = vbCr, Optional ByVal sColDelim As String = "|", _
                        Optional ByVal sFields As String = "", Optional ByVal sTableName As String = "", _
                        Optional ByRef dtResult As DataTable = Nothing) As DataTable
        ' Parses sFullString into rows. Columns come from sFields, split at the delimiter
        ' GetColDelim finds (a space by default), with types guessed from the names; without
        ' sFields they are "Field0", "Field1"... of type String. The columns are created from the
        ' first record only. An empty sFullString gives a table with columns but no rows.
        Dim arrFields, arrRecords, arrColumns As String()
        ReDim arrFields(-1)
        Dim drRow As DataRow
        Dim iColumnsCount, i, j As Integer
        Dim sField, sFieldType, sL As String
        ' A table passed in receives the rows and keeps its existing columns, which cells then
        ' fill by position; otherwise a new table is named sTableName, or Table1 when that is
        ' empty.
        If dtResult Is Nothing Then
            dtResult = New DataTable
            dtResult.TableName = IIf(sTableName > "", sTableName, "Table1")
        End If
        ' When the requested row delimiter never occurs but '~' does, '~' is used instead, so text
        ' joined with '~' between rows parses with the default argument.
        If Not Contains(sFullString, sRowDelim, False, 0) And Contains(sFullString, "~", False, 0) Then
            sRowDelim = "~"
        End If
        arrRecords = Split(sFullString, sRowDelim)
        If sFields > "" Then
            ' With sFields the column count comes from the field list; without it, from the cell
            ' count of the first record.
            iColumnsCount = UBound(Split(sFields, GetColDelim(sFields, " "))) + 1
        End If
        For i = 0 To UBound(arrRecords)
            sL = arrRecords(i)
            If sL Like "|#|И|*" Or sL Like "|#|AND|*" Then
                ' 21.11.2011 - в строке перед номером границы добавлялся лишний разделитель
                sL = Mid(sL, 2)
            End If
            arrColumns = Split(sL, sColDelim)
            If sFields > "" Then
                arrFields = Split(sFields, GetColDelim(sFields, " "))
            End If
            If iColumnsCount = 0 Then
                ' При режиме sFields = ""
                iColumnsCount = UBound(arrColumns) + 1
            End If
            If i = 0 Then
                For j = 0 To iColumnsCount - 1
                    sField = ""
                    sFieldType = ""
                    If sFields > "" Then
                        sField = arrFields(j)
                        sFieldType = GuessFieldTypeByFieldName(sField)
                    Else
                        sField = "Field" & j
                        sFieldType = "String"
                    End If
                    ' Columns whose name already exists are kept as they are, so parsing again
                    ' into the same table does not add duplicate columns.
                    If Not dtResult.Columns.Contains(sField) Then
                        dtResult.Columns.Add(sField, GetTypeByName(sFieldType))
                    End If
                Next
            End If
            If sFullString > "" Then
                drRow = dtResult.NewRow
                ' Cells map to columns by position, so a record with more cells than the table has
                ' columns fails on the extra cell, while fewer cells leave the remaining columns
                ' DBNull. Empty cells are left DBNull instead of being converted.
                For j = 0 To UBound(arrColumns)
                    sField = dtResult.Columns(j).ColumnName
                    sFieldType = dtResult.Columns(j).DataType.Name
                    If arrColumns(j) > "" Then
                        If sFieldType = "String" Then
                            ' Line feeds are removed from string cells, which drops the LF left
                            ' behind when CRLF text is split on vbCr.
                            drRow(sField) = Replace(arrColumns(j), vbLf, "")
                        ElseIf sFieldType = "DateTime" Then
                            ' Dates and booleans are converted by CDate and CBool under the
                            ' current culture; other types are assigned as text and converted by
                            ' the DataRow to the column type.
                            drRow(sField) = CDate(arrColumns(j))
                        ElseIf sFieldType = "Boolean" Then
                            drRow(sField) = CBool(arrColumns(j))
                        Else
                            drRow(sField) = arrColumns(j)
                        End If
                    End If
                Next
                dtResult.Rows.Add(drRow)
            End If
        Next
        Return dtResult
    End Function

    ''' <summary>
    ''' Makes a one-column String table from a VB Collection, one row per item in collection order;
    ''' the column is named sFieldName or Field1 and each item is converted by the DataRow when
    ''' stored.
    ''' </summary>
    Public Function GetDataTableByCollection(ByRef colCollection As Collection, Optional ByVal sTableName As String = "", Optional ByVal sFieldName As String = "") As DataTable
        Dim dtOut As DataTable
        Dim drNewRow As DataRow
        Dim oItem As Object
        If colCollection Is Nothing Then Return Nothing
        dtOut = New DataTable
        dtOut.TableName = IIf(sTableName > "", sTableName, "Table1")
        dtOut.Columns.Add(IIf(sFieldName > "", sFieldName, "Field1"), GetType(String))
        For Each istr In colCollection
            oItem = istr
            drNewRow = dtOut.NewRow
            drNewRow(0) = oItem
            dtOut.Rows.Add(drNewRow)
        Next
        Return dtOut
    End Function

    ''' <summary>
    ''' Returns the column's DataType.Name, e.g. Int32, or an empty string for a missing column, a
    ''' null table or an empty name.
    ''' </summary>
    Public Function GetFieldTypeByDataTable(ByRef dtA As DataTable, ByVal sField As String) As String
        If dtA Is Nothing Or sField = "" Then Return ""
        GetFieldTypeByDataTable = ""
        If dtA.Columns.Contains(sField) Then
            GetFieldTypeByDataTable = dtA.Columns(sField).DataType.Name
        End If
    End Function

    ''' <summary>
    ''' Unknown names map to String. The SQL-style integer names map to Integer, and the 64-bit
    ''' names map to Long.
    ''' </summary>
    Public Function GetTypeByName(ByVal sTypeName As String) As Type
        Select Case sTypeName
            Case "String"
                GetTypeByName = GetType(String)
            Case "DateTime", "Date"
                GetTypeByName = GetType(Date)
            Case "Boolean"
                GetTypeByName = GetType(Boolean)
            Case "Int16", "Int32", "Integer", "SmallInt", "TinyInt"
                GetTypeByName = GetType(Integer)
            Case "Int64", "Long", "BigInt"
                GetTypeByName = GetType(Long)
            Case "Single"
                GetTypeByName = GetType(Single)
            Case "Double", "Float", "Real", "Numeric"
                GetTypeByName = GetType(Double)
            Case "Decimal"
                GetTypeByName = GetType(Decimal)
            ' Both the .NET spelling Byte[], which DataType.Name reports for binary columns, and
            ' the VB spelling Byte() give a byte-array type.
            Case "Byte[]", "Byte()"
                GetTypeByName = GetType(Byte())
            Case Else
                GetTypeByName = GetType(String)
        End Select
    End Function
    ' При создании таблицы - типы полей для создания таблицы
    Public Function GetFieldDefinition(ByVal sDBMS As String, ByVal sField As String, ByVal sFieldType As String, Optional ByVal bIDAsAutoIncrement As Boolean = True, Optional ByVal sDbTable As String = "", Optional ByVal bWithFieldName As Boolean = True, Optional ByVal lDefinedSize As Integer = 0) As String
        Dim sRes As String
        sRes = ""
        If sDBMS = "MS Access" Then
            ' 20.08.2011
            If sField = "ID" And bIDAsAutoIncrement Then
                sRes = "AutoIncrement CONSTRAINT PrimaryKey PRIMARY KEY"
            Else
                Select Case UCase(sFieldType)
                    Case "STRING"
                        If lDefinedSize > 255 Then
                            sRes = "LONGTEXT WITH COMP NOT NULL DEFAULT """""
                        Else
                            sRes = "TEXT(255) WITH COMP NOT NULL DEFAULT """""
                        End If
                    Case "LONGTEXT"
                        sRes = "LONGTEXT WITH COMP NOT NULL DEFAULT """""
                End Select
            End If
        End If

        ' Without the field name only the first word of the definition is kept through
        ' BeforeSubstr, e.g. TEXT(255), LONGTEXT or AutoIncrement.
        If Not bWithFieldName Then
            sRes = BeforeSubstr(sRes, " ", False, 1, True, True, False, 0)
        End If
        If sRes > "" And bWithFieldName Then
            sRes = Brackets(sField, "[", "]") & " " & sRes
        End If
        Return sRes
    End Function

    ''' <summary>
    ''' True for the .NET name String and for the type codes listed; every other text, an empty one
    ''' included, gives False because the function result starts as False.
    ''' </summary>
    Public Function StringFieldType(ByVal sFieldType As String) As Boolean
        ' Нужно проверять по всевозможным вариантам
        Select Case sFieldType
            Case "String", "130", "200", "201", "202", "203"
                StringFieldType = True
        End Select
    End Function

    ''' <summary>
    ''' Возвращает True если тип поля - Числовой без учета типов даты и Boolean
    ''' </summary>
    <Extension()>
    Public Function NumericFieldType(ByVal sFieldType As String, Optional ByVal bIncludeBoolean As Boolean = False, Optional ByVal bIncludeDateTime As Boolean = False, _
                Optional ByRef bFractional_out As Boolean = False) As Boolean
        ' Нужно проверять по всевозможным вариантам
        If IsNumeric(sFieldType) Then
            ' Numeric type codes are first turned into names by TranslateFieldTypeInEng so one
            ' Select covers both forms. bFractional_out is only ever set to True, never reset, so
            ' a caller reusing the variable should clear it first. Boolean and date types count as
            ' numeric only when their flag is set; unknown names give False.
            sFieldType = TranslateFieldTypeInEng(sFieldType)
        End If
        Select Case sFieldType
            Case "String"
                NumericFieldType = False
            Case "Int16", "Int32", "Int64", "Integer", "Long", "BigInt", "SmallInt", "TinyInt"
                NumericFieldType = True
            Case "Currency", "Double", "Single", "Decimal", "Numeric"
                NumericFieldType = True
                bFractional_out = True
            Case "Boolean"
                If bIncludeBoolean Then
                    NumericFieldType = True
                End If
            Case "DateTime", "Date", "DBTimeStamp"
                If bIncludeDateTime Then
                    NumericFieldType = True
                End If
            Case "Byte[]", "Byte()"
                NumericFieldType = False
            Case Else
                Debug.Assert(True)
        End Select
    End Function

    ''' <summary>
    ''' Возвращает True если поле типа True/False
    ''' </summary>
    Public Function BooleanFieldType(ByVal sFieldType As String) As Boolean
        BooleanFieldType = sFieldType = "Boolean"
    End Function
    ''' <summary>
    ''' Integer test by name only, unsigned variants included; unlike NumericFieldType, numeric type
    ''' codes are not translated first and therefore give False.
    ''' </summary>
    Public Function IntNumericFieldType(ByVal sFieldType As String) As Boolean
        ' Нужно проверять по всевозможным вариантам
        Select Case sFieldType
            Case "Int16", "Int32", "Int64", "Integer", "Long", "BigInt", "SmallInt", "TinyInt"
                IntNumericFieldType = True
            Case "UnsignedInt", "UnsignedBigInt", "UnsignedSmallInt", "UnsignedTinyInt"
                ' В зеркальной БД могут находиться беззнаковые поля
                IntNumericFieldType = True

            Case Else
                IntNumericFieldType = False
        End Select
    End Function

    ''' <summary>
    ''' Возвращает True если поле дробного числового типа
    ''' </summary>
    <Extension()>
    Public Function FractionalNumericFieldType(ByVal sFieldType As String) As Boolean
        ' Нужно проверять по всевозможным вариантам
        If IsNumeric(sFieldType) Then
            ' After translating numeric codes, Double, Single, Currency, Decimal and Numeric count
            ' as fractional; FractionalNumericFieldTypeByTypeName accepts a narrower set.
            sFieldType = TranslateFieldTypeInEng(sFieldType)
        End If
        Select Case sFieldType
            Case "Double", "Single", "Currency", "Decimal"
                FractionalNumericFieldType = True
            Case "Numeric"
                FractionalNumericFieldType = True
        End Select
    End Function
    ''' <summary>
    ''' Выяснение что тип - числовой, дата или булевский
    ''' </summary>
    Public Function NumericOrDateFieldType(ByVal sFieldType As String) As Boolean
        ' Delegates to NumericFieldType with both the Boolean and the date flags set, so Boolean,
        ' date and every numeric name qualify.
        NumericOrDateFieldType = NumericFieldType(sFieldType, True, True)
    End Function

    ''' <summary>
    ''' Empty input gives False. Numeric codes are translated first, and the codes 7 and 135 are
    ''' accepted as well as the names DateTime, Date and DBTimeStamp.
    ''' </summary>
    Public Function DateTimeFieldType(ByVal sFieldType As String) As Boolean
        ' Нужно проверять по всевозможным вариантам
        If sFieldType = "" Then Return Nothing
        If IsNumeric(sFieldType) Then
            sFieldType = TranslateFieldTypeInEng(sFieldType)
        End If
        If sFieldType = "DateTime" Or sFieldType = "Date" Or sFieldType = "DBTimeStamp" Then
            DateTimeFieldType = True
        ElseIf sFieldType = "7" Or sFieldType = "135" Then
            DateTimeFieldType = True
            Debug.Assert(True)
        End If

    End Function

    ''' <summary>
    ''' Chooses a display format by type: integers get none, fractional numbers 'Standard', Boolean
    ''' 'Да/Нет', and dates a day-month-year pattern with hours and minutes added when the
    ''' upper-cased name contains TIME. Example: StartTime gives 'dd.MM.yyyy HH:mm' and BirthDate
    ''' gives 'dd.MM.yyyy'. Unknown types give an empty string.
    ''' </summary>
    Public Function GetFieldFormatByFieldType(ByVal sFieldType As String, ByVal sField As String) As String
        GetFieldFormatByFieldType = ""
        If IsNumeric(sFieldType) Then
            sFieldType = TranslateFieldTypeInEng(sFieldType)
        End If
        Select Case sFieldType
            Case "Int16", "Int32", "Int64", "Integer", "Long", "BigInt", "SmallInt", "TinyInt"
                GetFieldFormatByFieldType = ""
            Case "Currency", "Double", "Single", "Decimal", "Numeric"
                GetFieldFormatByFieldType = "Standard"
            Case "Boolean"
                GetFieldFormatByFieldType = "Да/Нет"
            Case "DateTime", "Date", "DBTimeStamp"
                If UCase(sField) Like "*TIME*" Then
                    GetFieldFormatByFieldType = "dd.MM.yyyy HH:mm"
                Else
                    GetFieldFormatByFieldType = "dd.MM.yyyy"
                End If
            Case Else
                Debug.Assert(True)
        End Select
    End Function

    ''' <summary>
    ''' Преобразует строку со всеми строками табл в DataTable
    ''' </summary>
    ''' <param name="sFullString">Строка с записями табл</param>
    ''' <param name="sRowDelim">Разделитель записей в строке</param>
    ''' <param name="sColDelim">Разделитель полей в записи</param>
    ''' <param name="sFields">Строка со списком полей</param>
    Public Function BuildDataTableByFullString(ByVal sFullString As String, Optional ByVal sRowDelim As String = vbCrLf, Optional ByVal sColDelim As String = "|", Optional ByVal sTableName As String = "", Optional ByVal sFields As String = "") As DataTable
        ' Simpler parser than GetDataTableByFullString: every column is String and named from
        ' sFields by position, and each record is added as a whole array. sFields must hold at
        ' least as many space-separated names as the first record has cells, and later records
        ' must not have more cells than that, or Rows.Add fails. An empty sFullString gives a
        ' table with no columns. The default row delimiter here is vbCrLf rather than vbCr.
        Dim arrFields, arrRecords, arrColumns As String()
        Dim i, j As Integer
        Dim sL As String
        Dim dtTmp As DataTable
        dtTmp = New DataTable
        dtTmp.TableName = IIf(sTableName > "", sTableName, "Table1")
        If sFullString > "" Then
            arrFields = Split(sFields, " ")
            arrRecords = Split(sFullString, sRowDelim)
            For i = 0 To UBound(arrRecords)
                ' Строка записи берется из массива полученных строк
                sL = arrRecords(i)
                ' поля по разделителям
                arrColumns = Split(sL, sColDelim)
                If i = 0 Then
                    For j = 0 To UBound(arrColumns)
                        dtTmp.Columns.Add(arrFields(j), GetType(String))
                    Next
                End If
                ' Добавление строки записи табл
                dtTmp.Rows.Add(arrColumns)
            Next
        End If
        Return dtTmp
    End Function

    ''' <summary>
    ''' Пробует угадать тип поля по его названию
    ''' </summary>
    ''' <param name="sField">Имя поля</param>
    ''' <returns>Строка с типом поля</returns>
    Public Function GuessFieldTypeByFieldName(ByVal sField As String, Optional ByVal sValue As String = "") As String
        ' Rules run in a fixed order and the first that fits wins: names containing ID or starting
        ' with Width, and a few ordinal names, are Integer; names containing Date or Time are
        ' DateTime; a long list of known names is String; a few flag names are Boolean. Only when
        ' no rule fits is sValue inspected: yes/no words give Boolean, numeric text with a comma
        ' or dot Double, other numeric text Integer, parseable dates DateTime. Anything left is
        ' String. Example: CreatedByID gives Integer, StartDate DateTime, Visible Boolean.
        GuessFieldTypeByFieldName = ""
        If sField Like "*ID*" Or sField Like "Width*" Or sField = "Order" Or sField = "OrderNumber" Or sField = "Ordinal" Then
            GuessFieldTypeByFieldName = "Integer"
        ElseIf sField Like "*Date*" Or sField Like "*Time*" Then
            GuessFieldTypeByFieldName = "DateTime"
        ElseIf sField = "Field2" Then
            GuessFieldTypeByFieldName = "String"
        ElseIf sField = "Value" Or sField = "Sql" Then
            GuessFieldTypeByFieldName = "String"
        ElseIf sField = "Command" Or sField = "Parameter" Or sField = "Condition" Or sField = "Confirm" Then
            GuessFieldTypeByFieldName = "String"
        ElseIf sField Like "*Field" Or sField Like "Field#" Or sField = "Conj" Or sField = "Op" _
            Or sField = "LeftBracket" Or sField = "RightBracket" _
            Or sField = "BackColor" Or sField = "ForeColor" _
            Or sField = "Template" Or sField = "File" Or sField = "FileFormula" _
            Or sField = "AddCondition" Then
            GuessFieldTypeByFieldName = "String"
        ElseIf sField Like "*Table" Or sField = "Do" Or sField = "ShowFields" Or sField = "Action" Or sField Like "Param#*" Then
            GuessFieldTypeByFieldName = "String"
        ElseIf sField Like "*Name" Or sField Like "*Caption" Or sField = "RelationType" Or sField = "Color" _
                Or sField = "GroupOperation" Or sField = "Level" Or sField = "Sort" _
                Or sField = "Permission" Or sField = "Visibility" Or sField = "Property" Then
            GuessFieldTypeByFieldName = "String"
        ElseIf sField = "SortDir" Or sField = "DataFrom" Or sField = "When" Or sField = "OperationType" _
                Or sField = "MyFieldType" Then
            GuessFieldTypeByFieldName = "String"
        ElseIf sField = "TurnOn" Or sField = "Visible" Or sField = "Enabled" Or sField = "Merge" _
                  Or sField = "ReadOnly" Or sField = "OpenAfter" Then
            GuessFieldTypeByFieldName = "Boolean"
        End If
        If GuessFieldTypeByFieldName = "" Then
            ' 16.02.2012 - по названию поля не удалось опознать тип, пробуем по значению
            If sValue > "" Then
                If sValue = "True" Or sValue = "False" _
                    Or sValue = "Да" Or sValue = "Нет" Or sValue = "Yes" Or sValue = "No" Then
                    GuessFieldTypeByFieldName = "Boolean"
                ElseIf IsNumeric(sValue) Then
                    If ContainsAny(sValue, True, ",", ".") Then
                        GuessFieldTypeByFieldName = "Double"
                    Else
                        GuessFieldTypeByFieldName = "Integer"
                    End If
                ElseIf IsDate(sValue) Then
                    GuessFieldTypeByFieldName = "DateTime"
                End If
            End If
        End If
        If GuessFieldTypeByFieldName = "" Then
            GuessFieldTypeByFieldName = "String"
        End If
    End Function

    ''' <summary>
    ''' Row count for a table that has columns; a null or column-less table gives 0.
    ''' </summary>
    Public Function MyRecordCount(ByRef dtA As DataTable) As Integer
        If Not dtA Is Nothing AndAlso dtA.Columns.Count > 0 Then
            MyRecordCount = dtA.Rows.Count
        End If
    End Function
    ''' <summary>
    ''' Lists one column's values, one per line joined by vbCr, optionally followed by the first
    ''' column's value as ' (Key=value)'. A numeric sField is a column index. Values are cut to 255
    ''' characters and empty ones are skipped. bOnlyUnique only suppresses a value equal to the
    ''' previous non-empty one, so A, A, B, A gives A, B, A. The limit counts every row read, empty
    ''' ones too, and stops once the count exceeds it, so the default 1000 reads up to 1001 rows.
    ''' </summary>
    Public Function GetAllRecordsString(ByRef dtA As DataTable, ByVal sField As String, _
            Optional ByVal iRecordsLimit As Integer = 1000, _
            Optional ByVal bOnlyUnique As Boolean = False, Optional ByVal bAddKeyField As Boolean = False) As String
        Dim i, iRecordsCount As Integer
        Dim sValue, sPrevValue As String
        Dim sKeyFieldValue, sKeyFieldName, sL As String
        sPrevValue = "" : GetAllRecordsString = ""
        If DataTableIsOpen(dtA) Then
            sKeyFieldName = dtA.Columns(0).ColumnName
            If IsNumeric(sField) Then
                sField = dtA.Columns(CInt(sField)).ColumnName
            End If
            For i = 0 To dtA.Rows.Count - 1
                sValue = "" : sKeyFieldValue = "" : sL = ""
                If iRecordsCount > iRecordsLimit Then Exit For
                sValue = Left(dtA.Rows(i)(sField).ToString, 255)
                If sValue > "" Then
                    If sValue <> sPrevValue Or Not bOnlyUnique Then
                        sKeyFieldValue = dtA.Rows(i)(sKeyFieldName).ToString
                        sL = sValue & IIf(bAddKeyField, " (" & sKeyFieldName & "=" & sKeyFieldValue & ")", "")
                        GetAllRecordsString = GetAllRecordsString & _
                                IIf(GetAllRecordsString > "", vbCr, "") & sL
                    End If
                    sPrevValue = sValue
                End If
                iRecordsCount = iRecordsCount + 1
            Next
        End If
    End Function

    ''' <summary>
    ''' Продвигает запись на уровень выше в табле, перенумеровывая значения в поле sRenumberField
    ''' </summary>
    Public Function MoveRecordUp(ByRef dtA As DataTable, ByVal iRowIndex As Integer, Optional ByVal sRenumberField As String = "") As DataTable
        ' Moves a row one position up by copying its values into a new row, removing the original
        ' with RemoveAt and inserting the copy at the previous index. The copy is a new row in
        ' Added state, and the original leaves the collection instead of being marked Deleted.
        ' sRenumberField optionally swaps sequence numbers embedded in the two rows' values. Row 0
        ' or a negative index returns Nothing; otherwise the same table is returned.
        Dim iDestRowIndex As Integer
        Dim drA, drNew As DataRow
        Dim oValue As Object
        Dim i As Integer
        Dim sField, sFieldType As String
        Dim sOldNumber, sNewNumber As String
        sOldNumber = "" : sNewNumber = ""
        If iRowIndex > 0 Then
            iDestRowIndex = iRowIndex - 1
            If iDestRowIndex >= 0 Then
                drNew = dtA.NewRow
                For i = 0 To dtA.Columns.Count - 1
                    sField = ""
                    oValue = Nothing
                    sFieldType = ""
                    sField = dtA.Columns(i).ColumnName
                    sFieldType = dtA.Columns(i).DataType.Name
                    oValue = dtA.Rows(iRowIndex)(sField)
                    ' Renumbering applies only when the moved value and the previous row's value
                    ' are equal once RemoveNumbers strips digits and their first integers differ
                    ' by exactly one. Example: moving Step3 above Step2 turns the moved row into
                    ' Step2, and after the insert the row now below it goes from 2 to 3, giving
                    ' Step3. Any other gap leaves both values as they were.
                    If sField = sRenumberField Then
                        If StringFieldType(sFieldType) Then
                            sOldNumber = GetFirstIntegerNumber(CStr(oValue), "", "")
                        ElseIf NumericFieldType(sFieldType) Then
                            sOldNumber = oValue
                        End If
                        If sOldNumber > "" Then
                            drA = dtA.Rows(iRowIndex - 1)
                            ' Только если одинаковые без номеров, то можно повышать
                            If RemoveNumbers(CStr(oValue)) = RemoveNumbers(CStr(drA(sRenumberField))) Then
                                sNewNumber = GetFirstIntegerNumber(CStr(drA(sRenumberField)), "", "")
                                If sNewNumber > "" Then
                                    ' Предыдущая запись имеет номер в обозначении
                                    If Val(sOldNumber) - Val(sNewNumber) = 1 Then
                                        ' Соседние записи
                                        sNewNumber = Val(sOldNumber) - 1
                                        If sNewNumber <> "0" Then
                                            oValue = Replace(oValue, sOldNumber, sNewNumber)
                                        End If
                                    Else
                                        sNewNumber = ""
                                    End If
                                End If
                            End If
                        End If
                    End If
                    drNew(sField) = oValue
                Next
                dtA.Rows.RemoveAt(iRowIndex)
                dtA.Rows.InsertAt(drNew, iDestRowIndex)
                ' The neighbor's number is adjusted only after the insert, once the former
                ' previous row sits at iDestRowIndex + 1.
                If sOldNumber > "" And sNewNumber > "" Then
                    ' Изменяется номер следующей записи...
                    oValue = dtA.Rows(iDestRowIndex + 1)(sRenumberField)
                    sOldNumber = GetFirstIntegerNumber(CStr(oValue), "", "")
                    sNewNumber = Val(sOldNumber) + 1
                    oValue = Replace(oValue, sOldNumber, sNewNumber)
                    dtA.Rows(iDestRowIndex + 1)(sRenumberField) = oValue
                End If
            End If
            Return dtA
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Mirror of MoveRecordUp: copies the row into a new row, removes the original and inserts the
    ''' copy one index lower, with the same Added-state result. The last row or an out-of-range
    ''' index returns Nothing. Renumbering works the other way round: moving Step2 below Step3 makes
    ''' it Step3 and the row now above it Step2.
    ''' </summary>
    Public Function MoveRecordDown(ByRef dtA As DataTable, ByVal iRowIndex As Integer, Optional ByVal sRenumberField As String = "") As DataTable
        Dim iDestRowIndex As Integer
        Dim drA, drNew As DataRow
        Dim oValue As Object
        Dim i As Integer
        Dim sField, sFieldType As String
        Dim sOldNumber, sNewNumber As String
        sOldNumber = "" : sNewNumber = ""
        If iRowIndex >= 0 And iRowIndex < dtA.Rows.Count - 1 Then
            iDestRowIndex = iRowIndex + 1
            If iDestRowIndex >= 0 And iDestRowIndex < dtA.Rows.Count Then
                drNew = dtA.NewRow
                For i = 0 To dtA.Columns.Count - 1
                    sField = ""
                    oValue = Nothing
                    sFieldType = ""
                    sField = dtA.Columns(i).ColumnName
                    sFieldType = dtA.Columns(i).DataType.Name
                    oValue = dtA.Rows(iRowIndex)(sField)
                    If sField = sRenumberField Then
                        If StringFieldType(sFieldType) Then
                            sOldNumber = GetFirstIntegerNumber(CStr(oValue), "", "")
                        ElseIf NumericFieldType(sFieldType) Then
                            sOldNumber = oValue
                        End If
                        If sOldNumber > "" Then
                            drA = dtA.Rows(iRowIndex + 1)
                            ' Только если одинаковые без номеров, то можно изменять
                            If RemoveNumbers(CStr(oValue)) = RemoveNumbers(CStr(drA(sRenumberField))) Then
                                sNewNumber = GetFirstIntegerNumber(CStr(drA(sRenumberField)), "", "")
                                If sNewNumber > "" Then
                                    ' Следующая запись имеет номер в обозначении
                                    If Val(sNewNumber) - Val(sOldNumber) = 1 Then
                                        ' Соседние записи
                                        sNewNumber = Val(sOldNumber) + 1
                                        If sNewNumber <> "0" Then
                                            oValue = Replace(oValue, sOldNumber, sNewNumber)
                                        End If
                                    Else
                                        sNewNumber = ""
                                    End If
                                End If
                            End If
                        End If
                    End If
                    drNew(sField) = oValue
                Next
                dtA.Rows.RemoveAt(iRowIndex)
                dtA.Rows.InsertAt(drNew, iDestRowIndex)

                If sOldNumber > "" And sNewNumber > "" Then
                    ' Изменяется номер предыдущей записи...
                    oValue = dtA.Rows(iDestRowIndex - 1)(sRenumberField)
                    sOldNumber = GetFirstIntegerNumber(CStr(oValue), "", "")
                    sNewNumber = Val(sOldNumber) - 1
                    oValue = Replace(oValue, sOldNumber, sNewNumber)
                    dtA.Rows(iDestRowIndex - 1)(sRenumberField) = oValue
                End If
            End If
            Return dtA
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Заключает значение в кавычки, если оно подходит по типу
    ''' </summary>
    ''' <param name="sValue"></param>
    ''' <param name="sFieldType"></param>
    ''' <param name="sReplaceNullWith"></param>
    ''' <param name="bDecimalSepToDot"></param>
    ''' <param name="bBooleanToAbs"></param>
    Public Function Surround(ByVal sValue As String, ByVal sFieldType As String, Optional ByVal sReplaceNullWith As String = "NULL", _
                             Optional ByVal bDecimalSepToDot As Boolean = True, Optional ByVal bBooleanToAbs As Boolean = True, Optional ByVal sSurrCharQuoteOrDbl As String = "'", _
                             Optional ByVal sCalledFrom As String = "", Optional bMSSQLCurrent As Boolean = False) As String
        ' Turns a value into a SQL literal for the given type name. Text already wrapped in one
        ' pair of the chosen quote character, an apostrophe by default, comes back unchanged, NULL
        ' passes through, and True/False/Да/Нет for a Boolean column go through CBoolPS. Otherwise
        ' the Select formats by type: strings quoted through Quotes, dates through AbsDateFormat
        ' or AbsDateTimeFormat, integers cut at a decimal separator, fractional numbers converted
        ' for SQL. Afterwards an empty numeric result becomes 0 and NULL is swapped for
        ' sReplaceNullWith; errors are swallowed.
        On Error Resume Next
        If sValue = "" And sFieldType = "" Then
            Debug.Assert(Day(Now) = 10)
            Return ""
        End If

        If IsDBNull(sValue) Then
            Return ""
        End If
        ' IsSurrounded is told to count the quote character, so text holding more than two of
        ' them, such as 'O'Brien', is not treated as already quoted and goes on to Quotes.
        If IsSurrounded(sValue, sSurrCharQuoteOrDbl, , True) Then
            ' если заключено в кавычки или апострофы
            Return sValue
        End If
        Dim sRes, sQuote As String
        sRes = ""
        If sValue = "NULL" Then
            sRes = sValue
        ElseIf EqualsAny(sValue, "True", "False", "Да", "Нет") And sFieldType = "Boolean" Then
            ' если строка True/False и поле - типа Boolean, то опознание в логический тип
            sRes = CBoolPS(sValue)
        Else
            Select Case sFieldType
                Case "String"
                    sRes = Quotes(sValue, sSurrCharQuoteOrDbl, False, True, sCalledFrom, False)
                Case "DateTime", "Date"
                    sQuote = "'"
                    ' Dates whose GetValid text is empty become NULL and a value of 0 stays 0,
                    ' before any date formatting is attempted.
                    If GetValid(sValue, "", False) = "" Then
                        sRes = "NULL"
                    ElseIf GetValid(sValue, "", False) = "0" Then
                        sRes = "0"
                    Else
                        ' Date text is classified by shape: any digit:digit pattern means a time
                        ' is present; exactly 10 characters is a plain date such as 22.12.2010;
                        ' longer text, the ##.#### shape and eight digits go through the date-time
                        ' formatter; anything else falls back to the date formatter. With
                        ' bMSSQLCurrent every hyphen is removed from the result.
                        If sValue Like "*#:#*" Then ' Если тут есть время...
                            sRes = AbsDateTimeFormat(sValue, sQuote, True, True, True, False)
                        ElseIf Len(sValue) = 10 Then
                            ' 21.03.2011
                            ' Обычно даты передаются в виде "22.12.2010" или "22/12/2010"
                            sRes = AbsDateFormat(sValue, sQuote, True, True, False)
                        ElseIf Len(sValue) > 10 Then
                            sRes = AbsDateTimeFormat(sValue, sQuote, True, True, True, False)
                        ElseIf sValue Like "##.####" Then
                            sRes = AbsDateTimeFormat(sValue, sQuote, True, True, True, False)
                        ElseIf sValue Like "########" Then
                            sRes = AbsDateTimeFormat(sValue, sQuote, True, True, True, False)
                        Else
                            Debug.Assert(Day(Now) = 7)
                            sRes = AbsDateFormat(sValue, sQuote, True, True, False)
                        End If
                        If bMSSQLCurrent Then
                            sRes = Replace(sRes, "-", "")
                        End If
                    End If

                ' Binary values are never written as literals: empty ones become NULL and
                ' non-empty ones yield an empty string.
                Case "Byte[]", "Byte()"
                    ' Бинарные поля при сохранении записи не участвуют
                    If sValue = "" Then
                        sRes = "NULL"
                    End If
                ' An empty Boolean gives 0; otherwise the value goes through CBoolPS and then,
                ' with bBooleanToAbs, through MyAbs.
                Case "Boolean"
                    If sValue = "" Then
                        ' сюда иногда передается пустое значение
                        sRes = "0"
                    Else
                        sRes = CBoolPS(sValue)
                        If bBooleanToAbs Then
                            sRes = MyAbs(sRes)
                        End If
                    End If
                ' Integer types keep the text before the nearest comma or dot through
                ' BeforeNearestSubstr. An empty remainder becomes NULL, '*' is quoted, the
                ' <ИНДЕКС> marker becomes 987654321, and any other non-numeric text goes through
                ' Val.
                Case "Int16", "Int32", "Int64", "Integer", "Long", "BigInt", "SmallInt", "TinyInt"
                    sRes = GetValid(sValue, "", False)
                    '03.09.2012
                    ' value может быть текстом вида "1 (<ИНДЕКС>)"
                    sRes = BeforeNearestSubstr(sValue, True, ",", ".")
                    If IsNumeric(sRes) Then
                        ' Нет смысла перезаписывать число в строку
                        Debug.Assert(True)
                    Else
                        If sRes = "" Then
                            sRes = "NULL"
                        ElseIf sRes = "*" Then
                            sRes = Quotes(sRes, sSurrCharQuoteOrDbl, False, True, sCalledFrom, False)
                        ElseIf sRes = "<ИНДЕКС>" Then
                            sRes = "987654321"
                        Else
                            Debug.Assert(Day(Now) = 9)
                            sRes = Val(sRes)
                        End If
                    End If
                ' Fractional types: numeric text is converted by ConvertFractionalNumberForSql
                ' when bDecimalSepToDot is set, text that MyCDbl can read as a number is treated
                ' the same way, and anything else becomes NULL. MyReplaceSpaces then runs on every
                ' result of this branch, NULL included.
                Case "Single", "Double", "Currency", "Decimal", "Numeric", "Float", "Real"
                    sRes = GetValid(sValue, "", False)
                    If sRes = "<ИНДЕКС>" Then
                        sRes = "987654321"
                    ElseIf IsNumeric(sRes) Then
                        If bDecimalSepToDot Then
                            sRes = ConvertFractionalNumberForSql(sRes)
                        End If
                    Else
                        If IsNumeric(MyCDbl(sRes, "")) And Trim(sRes) > "" Then
                            If bDecimalSepToDot Then
                                sRes = ConvertFractionalNumberForSql(sRes)
                            End If
                        Else
                            Debug.Assert(sRes = "")
                            sRes = "NULL"
                        End If
                    End If
                    sRes = MyReplaceSpaces(sRes)
                Case "GUID"
                    sRes = Quotes(sValue, sSurrCharQuoteOrDbl, False, True, sCalledFrom, False)
                ' Unknown type names: numeric text stays bare, other non-empty text is quoted, and
                ' empty text stays empty.
                Case Else
                    If sValue > "" Then
                        If IsNumeric(sValue) Then
                            sRes = sValue
                        Else
                            sRes = Quotes(sValue, sSurrCharQuoteOrDbl, False, True, sCalledFrom, False)
                        End If
                    Else
                        sRes = ""
                    End If

            End Select
        End If
        ' Numeric types never return an empty literal; a NULL set earlier is kept because it is
        ' not empty.
        If sRes = "" And NumericFieldType(sFieldType) Then
            sRes = "0"
        End If
        If sRes = "##" Then
            ' Ошибка предположительно
            sRes = "NULL"
        End If
        ' NULL is replaced only here, so every branch above can produce NULL and the caller's
        ' sReplaceNullWith, e.g. '' or '0', still applies.
        If sRes = "NULL" And Not sReplaceNullWith = "NULL" Then
            sRes = sReplaceNullWith
        End If
        Return sRes
    End Function

    ''' <summary>
    ''' Returns the first column whose DataType.Name equals sFieldType exactly, e.g. Int32,
    ''' optionally passing over calculated columns (IsCalcField) and a column named ID; a skipped
    ''' column does not stop the search. No qualifying column gives an empty string.
    ''' </summary>
    Public Function GetFirstFieldOfType(ByVal dtA As DataTable, ByVal sFieldType As String, Optional ByVal bDoNotReturnCalc As Boolean = False, Optional ByVal bDoNotReturnID As Boolean = False) As String
        Dim i As Integer
        Dim sRes As String
        If dtA Is Nothing Or sFieldType = "" Then Return ""
        sRes = ""
        For i = 0 To dtA.Columns.Count - 1
            If dtA.Columns(i).DataType.Name = sFieldType Then
                sRes = dtA.Columns(i).ColumnName
                If bDoNotReturnCalc And IsCalcField(sRes) Then
                    sRes = ""
                ElseIf bDoNotReturnID And sRes = "ID" Then
                    sRes = ""
                Else
                    Exit For
                End If
            End If
        Next
        Return sRes
    End Function
    ''' <summary>
    ''' Трансляция значений полей записи в строку
    ''' </summary>
    ''' <param name="bBooleanToAbs">Обозначает - true в 1, а false в 0</param>
    Public Function GetRecordString(ByRef dtA As DataTable, Optional ByVal sColDelim As String = "|", Optional ByVal bBooleanToAbs As Boolean = True, Optional ByVal r As Integer = 0, Optional ByVal bWithFields As Boolean = False) As String
        ' Joins the values of row r with sColDelim, or as Name:value pairs with bWithFields;
        ' Byte[] columns are left out, and Boolean values go through MyAbs when bBooleanToAbs is
        ' set. Example: ID 5 and Name Alpha give '5|Alpha', or 'ID:5|Name:Alpha' with bWithFields.
        ' A null, column-less or row-less table gives an empty string.
        On Error Resume Next
        Dim i As Integer
        Dim sField, sFieldType As String
        Dim oValue As Object
        If Not DataTableIsOpen(dtA) Then Return ""
        If MyRecordCount(dtA) = 0 Then Return ""

        Dim sLine As String
        sLine = ""
        For i = 0 To dtA.Columns.Count - 1
            oValue = Nothing
            sField = dtA.Columns(i).ColumnName
            sFieldType = dtA.Columns(i).DataType.Name
            If Not sFieldType = "Byte[]" Then
                oValue = dtA.Rows(r)(sField)
                If sFieldType = "Boolean" And bBooleanToAbs Then
                    oValue = MyAbs(oValue)
                End If
                If bWithFields Then
                    sLine = sLine & IIf(sLine > "", sColDelim, "") & sField & ":" & oValue
                Else
                    sLine = sLine & IIf(sLine > "", sColDelim, "") & oValue
                End If
            End If
        Next
        Return sLine
    End Function

    ''' <summary>
    ''' Добавление строки - создает новую строку, заполняя ее поля
    ''' </summary>
    ''' <param name="a_sValuesOrPairs">либо значения по полям, либо пары Поле:Значение</param>
    Public Sub AddDataRow(ByRef dtA As DataTable, ParamArray a_sValuesOrPairs() As String)
        ' The first argument decides the mode for all of them: if it contains a colon, every
        ' argument is a Field:Value pair split by BeforeSubstr and AfterSubstr; otherwise
        ' arguments fill columns by position, so a positional first value that contains a colon
        ' switches the whole call to pair mode. Example: AddDataRow(dt, "ID:5", "Name:Alpha")
        ' versus AddDataRow(dt, "5", "Alpha"). Values are assigned as strings and converted by the
        ' DataRow; the row is added only after every value is set.
        Dim sPair As String
        Dim sField As String
        Dim sValue As String
        If dtA Is Nothing Then Return
        Dim bPairs As Boolean
        Dim drn As DataRow = dtA.NewRow
        For i = 0 To UBound(a_sValuesOrPairs)
            sPair = ""
            sField = ""
            sValue = ""
            sPair = a_sValuesOrPairs(i)
            If i = 0 Then
                bPairs = Contains(sPair, ":", False, 0)
            End If
            If bPairs Then
                sField = BeforeSubstr(sPair, ":", False, 1, True, True, False, 0)
                sValue = AfterSubstr(sPair, ":", False, 1, False, False, 1, 0)
            Else
                sField = dtA.Columns(i).ColumnName
                sValue = sPair
            End If
            drn(sField) = sValue
        Next
        dtA.Rows.Add(drn)
    End Sub
    ''' <summary>
    ''' Добавление колонок к таблу по парам Поле:Тип
    ''' </summary>
    Public Sub AddColumns(ByRef dtA As DataTable, ParamArray a_sFieldAndTypesPairs() As String)
        ' Each argument is a Field:Type pair such as 'Qty:Int32' or 'Name:String'; the type name
        ' goes through GetTypeByName, so unknown names give a String column. Columns.Add throws
        ' when a name already exists, since nothing here handles errors.
        Dim sPair As String
        Dim sField As String
        Dim sFieldType As String
        Dim t As Type
        If dtA Is Nothing Then Exit Sub
        For i = 0 To UBound(a_sFieldAndTypesPairs)
            sPair = ""
            sField = ""
            sFieldType = ""
            sPair = a_sFieldAndTypesPairs(i)
            sField = BeforeSubstr(sPair, ":", False, 1, True, True, False, 0)
            sFieldType = AfterSubstr(sPair, ":", False, 1, False, False, 1, 0)
            t = GetTypeByName(sFieldType)
            dtA.Columns.Add(sField, t)
        Next
    End Sub
    ''' <summary>
    ''' Добавляет структуру табл на основании другой таблицы
    ''' </summary>
    Public Sub AddColumnsByOtherDataTable(ByRef dtAddIn As DataTable, ByRef dtBy As DataTable)
        ' Copies every column name and DataType from dtBy into dtAddIn, without rows or
        ' constraints. On Error Resume Next lets a column whose name already exists in dtAddIn be
        ' skipped while the others are still added.
        On Error Resume Next
        If dtAddIn Is Nothing Then Exit Sub
        If dtBy Is Nothing Then Exit Sub
        Dim i, iCount As Integer
        Dim sField, sFieldType As String
        Dim t As Type
        iCount = dtBy.Columns.Count
        For i = 0 To iCount - 1
            sField = dtBy.Columns(i).ColumnName
            sFieldType = dtBy.Columns(i).DataType.Name
            t = dtBy.Columns(i).DataType
            dtAddIn.Columns.Add(sField, t)
        Next
    End Sub

    ''' <summary>
    ''' Добавляет в dtAddIn структуру и содержание из drRow
    ''' </summary>
    ''' <param name="bAddValues">если false - добавляется только структура</param>
    Public Sub AddColumnsByDataRow(ByRef dtAddIn As DataTable, ByRef drRow As DataRow, Optional ByVal bAddValues As Boolean = False, Optional ByRef sFields_out As String = "")
        ' Like AddColumnsByOtherDataTable, but the structure comes from the DataRow's own table
        ' and sFields_out collects the column names joined by ';'. Names already present in
        ' dtAddIn are skipped by the error handler yet still listed in sFields_out. With
        ' bAddValues the row's ItemArray is added by position, which lines up only when dtAddIn's
        ' columns follow the source order.
        On Error Resume Next
        If dtAddIn Is Nothing Then Exit Sub
        If drRow Is Nothing Then Exit Sub
        sFields_out = ""
        Dim i, iCount As Integer
        Dim sField, sFieldType As String
        Dim t As Type
        iCount = drRow.Table.Columns.Count
        For i = 0 To iCount - 1
            sField = drRow.Table.Columns(i).ColumnName
            sFieldType = drRow.Table.Columns(i).DataType.Name
            t = drRow.Table.Columns(i).DataType
            dtAddIn.Columns.Add(sField, t)
            sFields_out = sFields_out & IIf(sFields_out > "", ";", "") & sField
        Next
        If bAddValues Then
            dtAddIn.Rows.Add(drRow.ItemArray)
        End If
    End Sub

    ''' <summary>
    ''' Возвращает текст колонки по ее индексу или названию
    ''' </summary>
    Public Function GetColumnText(ByRef dtA As DataTable, Optional ByVal sField As String = "", Optional ByVal iColumnIndex As Integer = -1, _
        Optional ByVal bSurround As Boolean = False, Optional ByVal bGetValid As Boolean = False, Optional ByVal bBooleanToYesNo As Boolean = False, _
        Optional ByVal sEndingType As String = "", Optional ByVal bFooterText As Boolean = False, _
        Optional ByVal bCount As Boolean = False, Optional ByVal bRemoveNumberFormat As Boolean = False, _
        Optional ByVal iRow As Integer = 0, Optional ByVal bProcessEndings As Boolean = True, _
        Optional ByVal sCurrencyLevel1 As String = "", Optional ByVal sCurrencyLevel2 As String = "", _
        Optional ByRef sFieldType_out As String = "") As Object
        ' Reads one cell, or a count, and prepares it for display. The column is sField or the one
        ' at iColumnIndex, and sFieldType_out reports its DataType.Name. bFooterText leaves the
        ' value Nothing and bCount returns the row count instead of a cell. Then DBNull becomes ''
        ' with bGetValid, ProcessEndings runs for sEndingType when bProcessEndings is set, and
        ' either Surround or Да/Нет formatting follows, Surround taking precedence. For fractional
        ' types bRemoveNumberFormat strips formatting detected by ValueHasNumberFormat.
        Dim oRes As Object = Nothing

        If dtA Is Nothing Then Return Nothing
        If dtA.Rows.Count = 0 Then Return Nothing
        If dtA Is Nothing Then Return Nothing
        If dtA.Rows.Count = 0 Then Return Nothing
        If sField = "" Then sField = dtA.Columns(iColumnIndex).ColumnName
        sFieldType_out = dtA.Columns(sField).DataType.Name
        If bFooterText Then
        ElseIf bCount Then
            oRes = dtA.Rows.Count
        ElseIf sEndingType > "" Then
            oRes = dtA.Rows(iRow)(sField)
        Else
            ' Просто текст
            oRes = dtA.Rows(iRow)(sField)
        End If
        If IsDBNull(oRes) Then
            If bGetValid Then
                oRes = ""
            End If
        End If
        If sEndingType > "" And bProcessEndings Then
            ' Падеж ставится в последнюю очередь
            oRes = ProcessEndings(oRes, sEndingType)
        End If

        If bSurround Then
            oRes = Surround(oRes, sFieldType_out)
        ElseIf bBooleanToYesNo Then
            If sFieldType_out = "Boolean" Then
                ' Empty text is replaced with '0' before IIf treats it as a Boolean, so an empty
                ' value shows as Нет.
                oRes = IIf(CStr(oRes) = "", "0", oRes)
                oRes = IIf(oRes, "Да", "Нет")
            End If
        End If
        If FractionalNumericFieldType(sFieldType_out) Then
            ' Удаление формата у чисел
            If bRemoveNumberFormat AndAlso ValueHasNumberFormat(CStr(oRes)) Then
                oRes = RemoveNumberFormat(CStr(oRes), "", True, False)
            End If
        End If
        Return oRes
    End Function
    ''' <summary>
    ''' Определение что значение заключено в кавычки, которые могут являться разными символами
    ''' </summary>
    Public Function IsSurrounded(ByVal sValue As String, Optional ByVal sSurrCharQuoteOrDbl_inout As String = "", Optional ByRef lSurrCharCount_out As Integer = 0, _
        Optional ByVal bSurrCharOnlyTwo As Boolean = False) As Boolean
        ' Decides whether the first and last characters form a quote pair. With a character given,
        ' only that character counts; otherwise an apostrophe pair, a double-quote pair, or a #
        ' pair around valid date text such as #01.02.2010# is recognized, the last needing exactly
        ' two # characters. lSurrCharCount_out returns how often the character occurs in the whole
        ' value, and with bSurrCharOnlyTwo a count above two makes the result False. Empty or
        ' whitespace text gives False.
        On Error Resume Next
        Dim sLeft, sRight, sDate As String
        lSurrCharCount_out = 0
        If Trim(sValue) = "" Then Return False
        sLeft = Left(sValue, 1)
        sRight = Right(sValue, 1)
        If sSurrCharQuoteOrDbl_inout > "" Then
            IsSurrounded = sLeft = sSurrCharQuoteOrDbl_inout And sLeft = sRight
        ElseIf sLeft = "'" And sRight = "'" Then
            IsSurrounded = True
            sSurrCharQuoteOrDbl_inout = "'"
        ElseIf sLeft = """" And sRight = """" Then
            IsSurrounded = True
            sSurrCharQuoteOrDbl_inout = """"
        ElseIf sLeft = "#" And sRight = "#" Then
            If SubstringCount(sValue, "#", False, Nothing) = 2 Then
                sDate = Mid(sValue, 2, Len(sValue) - 2)
                If IsDate(sDate) Then
                    IsSurrounded = True
                    sSurrCharQuoteOrDbl_inout = "#"
                End If
            End If
        End If
        If IsSurrounded Then
            lSurrCharCount_out = SubstringCount(sValue, sSurrCharQuoteOrDbl_inout, False, Nothing)
        End If
        If bSurrCharOnlyTwo Then
            If lSurrCharCount_out > 2 Then
                IsSurrounded = False
            End If
        End If
    End Function

    ''' <summary>
    ''' Looser than the # branch of IsSurrounded: exactly two # characters, one at each end, suffice
    ''' with no date check, so '#abc#' returns True.
    ''' </summary>
    Public Function IsSurroundedWithSharps(ByVal sValue As String) As Boolean
        On Error Resume Next
        Dim sLeft, sRight As String

        If Trim(sValue) = "" Then Return False
        sLeft = Left(sValue, 1)
        sRight = Right(sValue, 1)
        If sLeft = "#" And sRight = "#" Then
            If SubstringCount(sValue, "#", False, Nothing) = 2 Then
                IsSurroundedWithSharps = True
            End If
        End If
    End Function
    ''' <summary>
    ''' Возвращает строку табл по индексу
    ''' </summary>
    Public Function GetDataRow(ByRef dtA As DataTable, Optional ByVal iRowIndex As Integer = 0) As DataRow
        ' Row access with bounds checks: a null table, a negative index or one at or past the row
        ' count gives Nothing instead of an exception.
        On Error Resume Next
        If dtA Is Nothing Then Return Nothing
        GetDataRow = Nothing
        If iRowIndex >= 0 Then
            If iRowIndex < dtA.Rows.Count Then
                GetDataRow = dtA.Rows(iRowIndex)
            End If
        End If
    End Function
    ''' <summary>
    ''' Возвращает названия полей табл, используя обозначения в заголовках (Captions)
    ''' </summary>
    ''' <param name="sFieldCaptionsEnum">Список обозначений полей</param>
    ''' <param name="dtA">Табл</param>
    ''' <param name="sDelim">Разделитель</param>
    Public Function GetFieldNamesByCaptions(ByRef dtA As DataTable, ByVal sFieldCaptionsEnum As String, Optional ByVal sDelim As String = ";") As String
        ' Turns a list of captions or names split by sDelim into the matching column names joined
        ' by the same delimiter; entries with no matching column are dropped, so the result can be
        ' shorter than the input. Example with columns Qty (caption Quantity) and Price:
        ' 'Quantity;Price;Other' gives 'Qty;Price'.
        On Error Resume Next
        Dim arrFields() As String
        Dim i As Integer
        Dim sCap, sField As String
        If sFieldCaptionsEnum = "" OrElse dtA Is Nothing Then Return ""
        Dim colA As DataColumn
        GetFieldNamesByCaptions = ""
        arrFields = Split(sFieldCaptionsEnum, sDelim)
        For i = 0 To UBound(arrFields)
            colA = Nothing
            sCap = ""
            sField = ""
            sCap = arrFields(i)
            ' Each entry is matched by name or caption through ColumnExistsEx, and the matched
            ' column's ColumnName is what gets appended.
            If ColumnExistsEx(dtA, sCap, colA) Then
                sField = colA.ColumnName
                GetFieldNamesByCaptions = GetFieldNamesByCaptions & IIf(GetFieldNamesByCaptions > "", sDelim, "") & sField
            End If
        Next
    End Function

    ''' <summary>
    ''' По типу поля определяет - является поле дробно-числовым или нет
    ''' </summary>
    ''' <param name="sTypeName">Название типа</param>
    ''' <returns>Boolean</returns>
    Public Function FractionalNumericFieldTypeByTypeName(ByVal sTypeName As String) As Boolean
        ' Narrower than FractionalNumericFieldType: only Double, Single and Currency qualify, so
        ' Decimal and Numeric give False here and numeric type codes are not translated.
        Return sTypeName = "Double" Or sTypeName = "Single" Or sTypeName = "Currency"
    End Function

    ''' <summary>
    ''' Returns the first field name matching sPattern through LikesAny, taken from one of three
    ''' sources: an array of names, a string of names split by the delimiter GetDelim returns with
    ''' ';' as its second argument, or a DataTable's columns. TypeName tells the sources apart; any
    ''' other object gives an empty string.
    ''' </summary>
    Public Function GetFieldByPattern(ByRef vRecordsetOrArrayOrString As Object, bMatchCase As Boolean, sPattern As String) As String
        Dim a_sFields() As String
        Dim bIsArray As Boolean
        Dim dtA As DataTable
        Dim i As Integer
        Dim sField, sRes, sDelim As String
        sRes = ""
        Dim sRecordsetClassName As String
        sRecordsetClassName = TypeName(vRecordsetOrArrayOrString)
        bIsArray = IsArray(vRecordsetOrArrayOrString)
        If bIsArray Then a_sFields = vRecordsetOrArrayOrString
        If sRecordsetClassName = "String" Then
            sDelim = GetDelim(CStr(vRecordsetOrArrayOrString), ";")
            a_sFields = Split(CStr(vRecordsetOrArrayOrString), sDelim)
            bIsArray = True
        End If
        If bIsArray Then
            For i = 0 To UBound(a_sFields)
                sField = a_sFields(i)
                If LikesAny(sField, bMatchCase, sPattern) Then
                    sRes = sField
                    If sRes > "" Then Exit For
                End If
            Next
        ElseIf sRecordsetClassName = "Recordset" Or sRecordsetClassName = "DataTable" Then
            dtA = vRecordsetOrArrayOrString
            If DataTableIsOpen(dtA) Then
                For i = 0 To dtA.Columns.Count - 1
                    sField = dtA.Columns(i).ColumnName
                    If LikesAny(sField, bMatchCase, sPattern) Then
                        sRes = sField
                        Exit For
                    End If
                Next
            End If
        End If
        Return sRes
    End Function

    ''' <summary>
    ''' Pattern order has priority: every column is tried against the first pattern before the
    ''' second one is considered, and the first column that matches is returned at once. Example:
    ''' columns Sum and SumCalc with patterns 'Sum*' and 'X*' give Sum.
    ''' </summary>
    Public Function GetFieldByOneOfPatterns(ByVal dtA As DataTable, bMatchCase As Boolean, ParamArray a_sPatterns() As String) As String
        Dim i, j As Integer
        Dim sField, sRes As String
        sRes = ""
        For i = 0 To UBound(a_sPatterns)
            For j = 0 To dtA.Columns.Count - 1
                sField = dtA.Columns(j).ColumnName
                If LikesAny(sField, bMatchCase, a_sPatterns(i)) Then
                    sRes = sField
                    Return sRes
                End If
            Next
        Next
        Return sRes
    End Function

    ''' <summary>
    ''' Same scan as GetFieldByOneOfPatterns without stopping, so the result is the last column
    ''' matching the last pattern that matched anything. With columns Sum and SumCalc and patterns
    ''' 'Sum*' and 'X*' this gives SumCalc.
    ''' </summary>
    Public Function GetFieldByPatterns(ByVal dtA As DataTable, bMatchCase As Boolean, ParamArray a_sPatterns() As String) As String
        Dim i, j As Integer
        Dim sField, sRes As String
        sRes = ""
        For i = 0 To UBound(a_sPatterns)
            For j = 0 To dtA.Columns.Count - 1
                sField = dtA.Columns(j).ColumnName
                If LikesAny(sField, bMatchCase, a_sPatterns(i)) Then
                    sRes = sField
                End If
            Next
        Next
        Return sRes
    End Function

    ''' <summary>
    ''' Возвращает строку со всеми полями записи, заголовки полей не предусмотрены
    ''' </summary>
    Public Function GetOneRowString(ByVal dA As DataTable, Optional ByVal sFieldsOrPattern As String = "", _
            Optional ByVal bNotEmpty As Boolean = True, Optional ByVal bFieldCaptions As Boolean = True, _
            Optional ByVal sDbTable As String = "", Optional ByVal sFieldsDelim As String = "~", _
            Optional ByVal sCharAfterField As String = ":") As String
        ' Describes the first row as 'label|value' items joined by sFieldsDelim, e.g.
        ' 'Quantity|3~Name|Alpha'. Column choice: an empty string or '*' takes all columns, text
        ' with special characters (SpecialCharPresent) is a Like pattern on the name, and anything
        ' else is a list of names split by ', ', ',' or a space, tried in that order. Replica
        ' fields (IsReplicaField) are skipped, bNotEmpty drops empty values, bFieldCaptions picks
        ' Caption over ColumnName as label, and Boolean values become Да or Нет.
        Dim i As Integer
        Dim sField, sFieldType As String
        Dim sText As String
        Dim bUse As Boolean
        Dim oValue As Object
        Dim arrFields() As String
        Dim sDelim As String
        If dA Is Nothing Then Return ""
        GetOneRowString = ""
        sText = ""
        For i = 0 To dA.Columns.Count - 1
            sField = dA.Columns(i).ColumnName
            sFieldType = dA.Columns(i).DataType.Name
            If Not sFieldType = "LongVarBinary" And Not IsReplicaField(sField) Then
                bUse = False
                oValue = ""
                If dA.Rows.Count > 0 Then
                    oValue = GetValid(dA.Rows(0)(sField), "", False)
                End If
                If sFieldsOrPattern = "" Or sFieldsOrPattern = "*" Then
                    bUse = True
                ElseIf SpecialCharPresent(sFieldsOrPattern) Then
                    bUse = sField Like sFieldsOrPattern
                Else
                    If Contains(sFieldsOrPattern, ", ", False, 0) Then
                        sDelim = ", " ' разделители - это запятая и пробел
                    ElseIf Contains(sFieldsOrPattern, ",", False, 0) Then
                        sDelim = "," ' разделитель - запятая
                    Else
                        sDelim = " " ' разделитель - пробел
                    End If
                    arrFields = Split(sFieldsOrPattern, sDelim)
                    bUse = ArrayContainsValue(arrFields, sField)
                End If
                If bNotEmpty And oValue = "" Then bUse = False
                If bUse Then
                    If bFieldCaptions Then
                        sText = dA.Columns(i).Caption
                    Else
                        ' Импорт в БД
                        sText = sField
                    End If
                    If sFieldType = "Boolean" Then
                        oValue = IIf(CBoolPS(oValue), "Да", "Нет")
                    End If
                    GetOneRowString = GetOneRowString & IIf(GetOneRowString > "", sFieldsDelim, "") & sText & "|" & oValue
                End If
            End If
        Next

    End Function
    ''' <summary>
    ''' Возвращает выражение с замененными на значения ссылками в угловых скобках
    ''' </summary>
    ''' <param name="sExp">Выражение</param>
    ''' <param name="dtA">Табл, откуда берутся данные</param>
    ''' <param name="sReplaceNullWith">Замена нулевых значений</param>
    Public Function ReplaceSomethingInAngles(ByVal sExp As String, ByVal dtA As DataTable, Optional ByVal sReplaceNullWith As String = "NULL", _
            Optional ByVal sOperation As String = "", Optional ByVal sSurround As String = "") As Object
        ' Replaces angle-bracket placeholders with values. The first pass handles
        ' '<Table>.<Field>' where Table equals dtA.TableName, substituting row 0's field as a
        ' literal through Surround, or '0' when the field is missing (row 0's ID for names ending
        ' in ID). The second pass handles '<Name>': a field of dtA, then for ID the session, then
        ' MDb.GetGlobalConstantBySession. Names starting with tbl or qdf, and MaxID, stay in
        ' place. Replace substitutes every occurrence at once: 'Qty > <Qty>' with Qty 5 gives 'Qty
        ' > 5'.
        Dim iPosOpen, iPosClose, iPosDot, i As Integer
        Dim sTableName, sTable, sField, sFieldType As String

        On Error Resume Next
        ReplaceSomethingInAngles = ""

        If Trim(sExp) = "" Then Exit Function
        Dim bFound As Boolean
        ' обозначение полей в форме пишется <Таблица.Поле>
        Dim sRes As String
        sRes = ReplaceSomethingInAngles
        Dim sExpWas As String
        sExpWas = sExp
        Dim sTableNameInDt As String
        sTableNameInDt = ""
        If dtA Is Nothing Then
            Debug.Assert(True)
        Else
            sTableNameInDt = dtA.TableName
        End If
        ' The '>.<' test limits this pass to texts containing the two-bracket form; each iteration
        ' searches on from the last hit, at most 1000 times.
        If Contains(sExp, ">.<", False, 0) Then
            ' Поиск <Таблица>.<ПолеТаблицы>
            iPosClose = 0
            For i = 0 To 999
                bFound = False
                sTable = ""
                sRes = ""
                iPosClose = InStr(iPosClose + 1, sExp, ">.<")
                If iPosClose > 0 Then
                    sRes = Left(sExp, iPosClose)
                    iPosOpen = InStrRev(sRes, "<")
                    iPosDot = InStr(iPosClose + 2, sExp, ">")
                    If iPosOpen > 0 And iPosDot > iPosClose Then
                        sTable = MyMid(sExp, iPosOpen, iPosDot, False)
                        sTableName = RemoveAngles(BeforeDot(sTable), "<", ">")
                        sField = RemoveAngles(AfterDot(sTable), "<", ">")
                        If sTable > "" Then
                            If LikesAny(sTable, True, "tbl*", "qdf*", "MaxID") Then
                                Debug.Assert(True)
                            Else
                                If sTableName = sTableNameInDt Then
                                    If FieldExistsInDataTable(dtA, sField, sFieldType) Then
                                        ' Если искомое поле найдено и таблица совпадает с подставляемой таблицей
                                        sRes = GetValid(dtA.Rows(0)(sField), "", False)
                                        sRes = Surround(sRes, sFieldType, sReplaceNullWith)
                                        sExp = Replace(sExp, sTable, sRes)
                                        bFound = True
                                    Else
                                        sRes = "0"
                                        If sField Like "*ID" Then
                                            sRes = GetValid(dtA.Rows(0)("ID"), "", False)
                                        End If
                                        sExp = Replace(sExp, sTable, sRes)
                                        bFound = True
                                    End If
                                End If

                                If Not bFound Then
                                    Debug.Assert(Day(Now) = 13) ' отладка
                                End If
                            End If
                        End If
                    Else
                        Exit For
                    End If
                Else
                    Exit For
                End If
            Next
        End If
        ' '<>' is removed before the pattern test so that a not-equal operator on its own does not
        ' start the placeholder pass.
        If Replace(sExp, "<>", "") Like "*<*?*>*" Then
            ' Находим <Таблица.Поле> и <Поле>
            iPosClose = 0 : i = 0
            Do
                bFound = False : sTable = "" : sRes = ""
                iPosClose = InStr(iPosClose + 1, sExp, "<")
                If iPosClose > 0 Then
                    ' GetClosingAnglesIn locates the '>' closing the '<' just found; a position
                    ' not past the opening one ends the pass.
                    iPosOpen = GetClosingAnglesIn(sExp, iPosClose)
                    If iPosOpen > iPosClose Then
                        sTable = Mid(sExp, iPosClose + 1, iPosOpen - iPosClose - 1)
                        If sTable > "" Then
                            If LikesAny(sTable, True, "tbl*", "qdf*", "MaxID") Then
                                Debug.Assert(True)
                            Else
                                ' Ищем совпадение по названию поля
                                If FieldExistsInDataTable(dtA, sTable, sFieldType) Then
                                    sRes = GetValid(dtA.Rows(0)(sTable), "", False)
                                    sRes = Surround(sRes, sFieldType, sReplaceNullWith)
                                    sExp = Replace(sExp, "<" & sTable & ">", sRes)
                                    bFound = True
                                End If
                                If Not bFound Then
                                    If sTable = "ID" Then
                                        ' 01.08.2012
                                        ' В выражении может быть использовано обращение к ID последней записи
                                        sRes = HttpContext.Current.Session("LastID")
                                        If IsNothing(sRes) Then
                                            sTableName = HttpContext.Current.Session("DbTable")
                                            sRes = HttpContext.Current.Session(sTableName & "|KeyFieldValue")
                                        End If
                                        ' A session value counts only when Val gives a positive
                                        ' number, so a missing or zero key falls through to the
                                        ' session-constant lookup below.
                                        If Val(sRes) > 0 Then
                                            bFound = True
                                        End If
                                    End If
                                End If
                                If Not bFound Then
                                    ' Поиск по всем возможным переменным в сессии
                                    sRes = MDb.GetGlobalConstantBySession(sTable, "", bFound, "", sFieldType, Nothing, Nothing)
                                End If
                                ' Session values are quoted with apostrophes unless numeric and do
                                ' not go through Surround, so the column type plays no part for
                                ' them.
                                If bFound Then
                                    If IsNumeric(sRes) Then
                                        Debug.Assert(True)
                                    Else
                                        sRes = Quotes(sRes, "'", False, True, "", False)
                                    End If
                                    sExp = Replace(sExp, "<" & sTable & ">", sRes)
                                End If

                            End If
                        End If
                    Else
                        Exit Do
                    End If
                Else
                    Exit Do
                End If
                ' На случай закольцовки...
                i = i + 1
                If i > 999 Then Exit Do
            Loop
        End If
        Return sExp
    End Function
    ''' <summary>
    ''' Возвращает строку с разобранными условиями WHERE
    ''' </summary>
    Public Function GetFiltersByWhere(ByVal sWhere As String, ByVal sDbTable As String, Optional ByVal bIgnoreParenthesis As Boolean = False) As String
        ' Parses a WHERE clause into filter records
        ' '1|Conj|OpenParen|Field|Operator|Value|CloseParen' joined by '~'. The clause is
        ' normalized by ArrangeExpression and SurroundEqualSignWithSpaces and split into AND/OR
        ' parts by SplitExpressionByAndOr; each part gets its leading conjunction, AND when none,
        ' plus field, operator and value. Table-qualified fields lose their prefix, a field inside
        ' a call to a known function is taken from within the call, and quotes or # around values
        ' are removed. Parts where no field is found give no record.
        On Error Resume Next
        Dim arrWhere() As String
        Dim i As Integer
        Dim sItem, sStartingConj, sParenthesisOpen, sExpression, sOperator, sValue, sParenthesisClose, sFieldLeft As String
        Dim sValueRight As String
        Dim sValueInClause As String
        Dim bSpecialCondition, bSave As Boolean
        Dim sQueryDefOrTable As String
        Dim sAndIn As String
        If sWhere = "" Then Return ""
        GetFiltersByWhere = ""
        Dim sOutput As String

        sWhere = ArrangeExpression(sWhere)
        sWhere = SurroundEqualSignWithSpaces(sWhere)
        sOutput = ""
        arrWhere = SplitExpressionByAndOr(sWhere, "")
        For i = 0 To UBound(arrWhere)
            sItem = ""
            sStartingConj = ""
            sParenthesisOpen = ""
            sParenthesisClose = ""
            sFieldLeft = ""
            sOperator = ""
            sValueRight = ""
            sExpression = ""
            bSpecialCondition = False
            bSave = False
            sAndIn = ""

            sItem = arrWhere(i)
            ' Сначала определяется AND это или OR
            sStartingConj = GetStartingConjunction(sItem)
            If sStartingConj = "" Then sStartingConj = "AND"
            sItem = Trim(RemoveStartSubstr(sItem, sStartingConj, False, False))
            sItem = RemoveAllParentheses(sItem)
            If Right(sItem, 1) = ")" Then
                sParenthesisClose = ")"
                sItem = RemoveEndSubstr(sItem, ")", False, True)
            End If
            sItem = Trim(sItem)
            ' ' IS ' becomes ' = ', so 'Col IS NULL' is parsed as an equality whose value is NULL.
            If ContainsAny(sItem, False, " IS ") Then
                Debug.Assert(Day(Now) = 14)
                sItem = Replace(sItem, " IS ", " = ")
            End If

            ' A CHARINDEX(...) > 0 test becomes the Contains operator, with the text in
            ' apostrophes as value and the field found by GetStartingFieldInExp after the opening
            ' parenthesis.
            If Likes(sItem, "CHARINDEX(*) > 0", False) Then
                sFieldLeft = GetStartingFieldInExp(AfterSubstr(sItem, "(", False, 1, False, False, 1, 0), False)
                sOperator = "Contains"
                sValueRight = GetContentInQuotes(sItem, "'", False)
            ElseIf ContainsAny(sItem, False, " NOT IN ") Then
                Debug.Assert(Day(Now) = 14)
                sOperator = "NOT IN"
                sFieldLeft = GetStartingFieldInExp(sItem, False)
                sValueRight = AfterSubstr(sItem, " NOT IN ", False, 1, False, False, 1, 0)
            ElseIf ContainsAny(sItem, False, " IS ") Then
                Debug.Assert(Day(Now) = 2)
            ElseIf ContainsAny(sItem, False, "BETWEEN ") Then
                ' BETWEEN spans two parts because the split happens at AND: the lower bound is
                ' this part's quoted text and the upper bound the next part's, which is consumed
                ' by advancing i so the loop does not visit it again. The record is written here
                ' with operator Между, so Qty BETWEEN '1' AND '9' gives the value '1 AND 9'.
                sFieldLeft = GetStartingFieldInExp(sItem, False)
                sValue = GetContentInQuotes(sItem, "'", False)
                If UBound(arrWhere) > i Then
                    sAndIn = arrWhere(i + 1)
                    sValueInClause = GetContentInQuotes(sAndIn, "'", False)
                    i = i + 1
                End If
                sOperator = IIf(True, "Между", "BETWEEN")
                sValueRight = ""
                sOutput = IIf(sOutput > "", sOutput & "~", "") & "1|" & sStartingConj _
                    & "|" & sParenthesisOpen & "|" & sFieldLeft _
                    & "|" & sOperator & "|" & sValue _
                    & " AND " & sValueInClause _
                    & "|" & sParenthesisClose
                sFieldLeft = ""
            End If
            If sFieldLeft = "" Then
                ' When no special form has supplied a field, SearchForOperator splits the part
                ' into expression, operator and value.
                sOperator = SearchForOperator(sItem, sExpression, sValueRight)
                If ContainsParenthesis(sExpression, "(", ")") Then
                    If IsKnownFunction(BeforeSubstr(sExpression, "(", False, 1, True, True, False, 0), "") Then
                        ' Условие типа: DATEDIFF(dd, u_Billing.DateAdd, @_Today) > 90
                        sFieldLeft = GetStartingFieldInExp(AfterSubstr(sExpression, "(", False, 1, False, False, 1, 0), False)
                    Else
                        Debug.Assert(Day(Now) = 2)
                    End If
                Else
                    ' Не содержится скобок в выражении
                    If Contains(sExpression, ".", False, 0) Then
                        ' Поле указано через точку
                        sQueryDefOrTable = BeforeSubstr(sExpression, ".", False, 1, True, True, False, 0)
                        ' A Table.Field expression keeps only the part after the dot, whether or
                        ' not the prefix equals sDbTable.
                        If sQueryDefOrTable = sDbTable Then
                            sFieldLeft = AfterSubstr(sExpression, ".", False, 1, False, False, 1, 0)
                        Else
                            Debug.Assert(Day(Now) = 14)
                            sFieldLeft = AfterSubstr(sExpression, ".", False, 1, False, False, 1, 0)
                            If sQueryDefOrTable Like "[tq][bd][lf]*" Then
                                Debug.Assert(True)
                            Else
                                Debug.Assert(True)
                            End If

                        End If
                    Else
                        sFieldLeft = sExpression
                    End If
                End If
            End If


            If sFieldLeft > "" Then
                sValueRight = RemoveSurround(sValueRight, """", "'", "#")
                ' bIgnoreParenthesis empties both parenthesis slots so the records come out flat.
                If bIgnoreParenthesis Then
                    sParenthesisOpen = ""
                    sParenthesisClose = ""
                End If
                sOutput = IIf(sOutput > "", sOutput & "~", "") & "1|" & sStartingConj _
                    & "|" & sParenthesisOpen & "|" & sFieldLeft _
                    & "|" & sOperator & "|" & sValueRight _
                    & "|" & sParenthesisClose
            End If
        Next i
        GetFiltersByWhere = sOutput
        Debug.Assert(Not Contains(sOutput, " AND NULL", False, 0))
    End Function

    ''' <summary>
    ''' Возвращает формат поля по его типу и имени
    ''' </summary>
    ''' <param name="sField">Название поля</param>
    ''' <param name="sFieldType">Тип поля</param>
    ''' <param name="sValue">Значение к проверке на формат</param>
    Public Function GuessFieldFormatByFieldName(ByVal sField As String, ByVal sFieldType As String, Optional ByVal sValue As String = "") As String
        ' Suggests a display format for date columns from the end of the name; other types give an
        ' empty string. A trailing Plan or PlanCalc is removed first, so EndDatePlan is judged as
        ' EndDate. Endings Date, DateTime and Time give 'dd.MM.yyyy', 'dd.MM.yyyy HH:mm' and
        ' 'HH:mm'; failing those, a name containing Date but not Time still gets the date-only
        ' format. Example: StartDateTime gives 'dd.MM.yyyy HH:mm' and BeginTime 'HH:mm'.
        On Error Resume Next
        GuessFieldFormatByFieldName = ""
        If DateTimeFieldType(sFieldType) Then
            ' Если это поле типа date
            If EndsWithAny(sField, "Plan", "PlanCalc") Then
                sField = RemoveEndSubstrs(sField, False, "Plan", "PlanCalc")
            End If
            If EndsWithAny(sField, "Date", "DateCalc") Then
                GuessFieldFormatByFieldName = "dd.MM.yyyy"
            ElseIf EndsWithAny(sField, "DateTime", "DateTimeCalc") Then
                GuessFieldFormatByFieldName = "dd.MM.yyyy HH:mm"
            ElseIf EndsWithAny(sField, "Time", "TimeCalc") Then
                GuessFieldFormatByFieldName = "HH:mm"

            End If
            If GuessFieldFormatByFieldName = "" Then
                If Contains(sField, "Date", False, 0) Then
                    If Not Contains(sField, "Time", False, 0) Then
                        GuessFieldFormatByFieldName = "dd.MM.yyyy"
                    End If
                End If
            End If
        End If
    End Function
End Module
