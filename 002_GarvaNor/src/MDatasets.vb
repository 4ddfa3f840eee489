' Helpers over ADO.NET DataTable and DataSet objects: reading and writing typed cell values,
' finding rows and columns by name, caption or pattern, turning tables into delimited text and
' back, quoting values as SQL literals, and editing ORDER BY and WHERE text. The module keeps no
' state of its own. Only ReplaceSomethingInAngles reads the ASP.NET session, through
' HttpContext.Current. EnumFieldValues leaves Sort and RowFilter set on a table's DefaultView,
' while ReNumberDataTable sets them and then restores them. GetFieldValue picks a row and hands
' off to GetRowValue, which formats by the column's DataType.Name and can end in Surround.
Imports System.Web

Public Module MDatasets

    ''' <summary>
    ''' Keys come from column 0 and values from column 1, both through ToString, so DBNull cells
    ''' become empty strings. Dictionary.Add throws on a repeated key, and a table with fewer than
    ''' two columns throws on its first row. An empty table gives an empty dictionary, and a Nothing
    ''' table gives Nothing.
    ''' </summary>
    Public Function FillDictionaryByDataTable(dtA As Data.DataTable) As Collections.Generic.Dictionary(Of String, String)
        If dtA Is Nothing Then Return Nothing
        Dim dicResult As New Collections.Generic.Dictionary(Of String, String)

        For i As Integer = 0 To dtA.Rows.Count - 1
            dicResult.Add(dtA.Rows(i)(0).ToString(), dtA.Rows(i)(1).ToString())
        Next

        Return dicResult
    End Function

    Public Function FillDictionaryByDataSet(dsA As Data.DataSet) As Collections.Generic.Dictionary(Of String, String)
        ' Only the first table of the set is read. The null check lives in
        ' FillDictionaryByDataTable, so a Nothing set, or a set with no tables, throws here rather
        ' than returning Nothing.
        FillDictionaryByDataSet = FillDictionaryByDataTable(dsA.Tables(0))
    End Function

    ''' <summary>
    ''' The Boolean result stays at its default False on every early exit and whenever On Error
    ''' Resume Next skips a failing line, so False covers both an absent column and unusable input.
    ''' The reported type is the .NET DataType.Name, such as Int32, String, DateTime or Byte[].
    ''' </summary>
    Function FieldExistsInDataTable(ByRef dtA As DataTable, ByVal sField As String, _
           Optional ByRef sFieldType_out As String = "", Optional ByRef sFields_out As String = "") As Boolean
        '' проверяет, что в DtA (таблицы DataSet) есть поле Field, где SFieldType_out это тип поля (Text, Char, Boolean, Integer,...)
        On Error Resume Next

        ' Cleared before the input checks so that a caller never sees a list left from an earlier
        ' call; it is filled only on a miss.
        sFields_out = ""
        If dtA Is Nothing Then Exit Function
        If sField = "" Then Exit Function

        If dtA.Columns.Contains(sField) Then
            FieldExistsInDataTable = True
            sFieldType_out = dtA.Columns(sField).DataType.Name
        Else
            ' On a miss the caller gets every column name joined by spaces, which suits error
            ' text. The list comes from EnumDataTableFields, which cuts dotted names with
            ' AfterSubstrRev, so an entry can differ from the stored ColumnName.
            sFields_out = GetDataTableFields(dtA, " ")
        End If

    End Function

    ''' <summary>
    ''' Columns are scanned in order, and each is tested first by ColumnName, then by Caption; the
    ''' first column that matches either way wins. DataColumn.Caption returns ColumnName when no
    ''' caption was set, so an uncaptioned column also matches by its name in the second test.
    ''' </summary>
    Public Function ColumnExistsEx(ByRef dtA As Data.DataTable, ByVal sFieldOrCaption As String, _
                       Optional ByRef colA_out As Data.DataColumn = Nothing) As Boolean
        On Error Resume Next
        ' Cleared up front so that a miss, including the early exits below, never leaves a column
        ' from a previous call in the ByRef argument; the function result then stays False.
        colA_out = Nothing
        If dtA Is Nothing Then Exit Function
        If sFieldOrCaption = "" Then Exit Function

        For i As Integer = 0 To dtA.Columns.Count - 1
            If dtA.Columns(i).ColumnName = sFieldOrCaption Then
                ColumnExistsEx = True
                colA_out = dtA.Columns(i)
                Exit For
            ElseIf dtA.Columns(i).Caption = sFieldOrCaption Then
                ColumnExistsEx = True
                colA_out = dtA.Columns(i)
                Exit For
            End If
        Next
    End Function


    ''' <summary>
    ''' Uses the same scan as ColumnExistsEx but returns the stored ColumnName, which turns a
    ''' caption into the real field name. A column Price captioned Unit price gives Price for either
    ''' Price or Unit price. No match, a Nothing table or empty text give an empty string.
    ''' </summary>
    Public Function GetColumnDataField(ByRef dtA As Data.DataTable, ByVal sFieldOrCaption As String) As String
        On Error Resume Next
        If dtA Is Nothing Then Return ""
        If sFieldOrCaption = "" Then Return ""

        Dim i As Integer
        Dim sResult As String = ""

        For i = 0 To dtA.Columns.Count - 1
            If dtA.Columns(i).ColumnName = sFieldOrCaption Then
                sResult = dtA.Columns(i).ColumnName
                Exit For
            ElseIf dtA.Columns(i).Caption = sFieldOrCaption Then
                sResult = dtA.Columns(i).ColumnName
                Exit For
            End If
        Next

        GetColumnDataField = sResult
    End Function

    ''' <summary>
    ''' Searches every table of the set in order, and every column in each, returning the ColumnName
    ''' of the first column whose name or caption EqualsAny accepts. Or does not short-circuit, but
    ''' both sides can be evaluated because the second does not touch dsA.
    ''' </summary>
    Function GetExistingField(ByVal dsA As DataSet, _
            ByVal sField As String) As String
        If dsA Is Nothing Or sField = "" Then Return ""

        Dim i As Integer
        Dim j As Integer
        For i = 0 To dsA.Tables.Count - 1
            For j = 0 To dsA.Tables(i).Columns.Count - 1
                If EqualsAny(sField, dsA.Tables(i).Columns(j).ColumnName, _
                    dsA.Tables(i).Columns(j).Caption) Then Return dsA.Tables(i).Columns(j).ColumnName
            Next
        Next
        GetExistingField = ""
    End Function

    Function GetFieldByCaptionInDataTable(dtA As DataTable, ByVal sFieldCaption As String) As String
        '' возвращает имя поля ColumnName по SFieldCaption из DtA таблицы
        Dim i As Integer
        Dim sField As String

        If dtA Is Nothing OrElse dtA.Columns.Count <= 0 Then Return ""

        sField = ""

        ' There is no Exit For, so when several columns share the caption the last one wins,
        ' unlike ColumnExistsEx, which stops at the first. An uncaptioned column reports its name
        ' as caption, so it can match by name too.
        For i = 0 To dtA.Columns.Count - 1
            If dtA.Columns(i).Caption = sFieldCaption Then
                sField = dtA.Columns(i).ColumnName
            End If
        Next

        GetFieldByCaptionInDataTable = sField

    End Function

    '' Возвращает True, если sField - поле Calc
    Function IsCalcField(ByVal sField As String) As Boolean
        ' The name is passed through RemoveAllEndNumbers before the Like test against *Calc.
        ' GetFirstFieldOfType relies on this check to skip such columns when asked.
        IsCalcField = RemoveAllEndNumbers(sField) Like "*Calc"
    End Function

    '' Возвращает True, если sField - поле картинки или файла
    Public Function IsPicField(ByVal sField As String, _
            Optional ByVal sFieldType As String = "", _
            Optional ByVal bIncludingCalc As Boolean = True) As Boolean
        Dim bPicOrCalc As Boolean
        Dim sCalc As String

        ' The name test runs only when the type is empty or LongVarBinary. Any other type string,
        ' including the .NET name Byte[], gives False, which is why EnumDataTableFields maps
        ' Byte[] to LongVarBinary before calling. The patterns accept names ending in Pic or
        ' PicCalc, or in Pic with one or two trailing digits: PhotoPic12 passes and PhotoPic123
        ' does not.
        If sFieldType = "" Or sFieldType = "LongVarBinary" Then

            bPicOrCalc = LikesAny(sField, True, _
                    "*Pic", "*PicCalc", "*Pic#", "*Pic##")

            ' When the plain name fails and Calc fields are wanted, a trailing Calc is removed
            ' with RemoveEndSubstr and the same patterns are tried again on what is left.
            If Not bPicOrCalc And bIncludingCalc Then
                sCalc = RemoveEndSubstr(sField, "Calc", True, True)
                bPicOrCalc = LikesAny(sCalc, True, _
                    "*Pic", "*PicCalc", "*Pic#", "*Pic##")
            End If

        End If

        IsPicField = bPicOrCalc
    End Function

    ''' <summary>
    ''' Works like IsPicField for file columns: the same type gate, then the patterns FileField with
    ''' no, one or two trailing digits, then a retry after removing a trailing Calc.
    ''' </summary>
    Public Function IsFileField(ByVal sField As String, _
            Optional ByVal sFieldType As String = "", _
             Optional ByVal bIncludingCalc As Boolean = True) As Boolean
        Dim bFileOrCalc As Boolean
        Dim sCalc As String

        If sFieldType = "" Or sFieldType = "LongVarBinary" Then

            bFileOrCalc = LikesAny(sField, True, "*FileField", "*FileField#", "*FileField##")

            If Not bFileOrCalc And bIncludingCalc Then
                sCalc = RemoveEndSubstr(sField, "Calc", True, True)
                bFileOrCalc = LikesAny(sCalc, True, "*FileField", "*FileField#", "*FileField##")
            End If

        End If

        IsFileField = bFileOrCalc
    End Function

    ''' <summary>
    ''' Produces a readable dump: a header line of column names, then one line per row, with values
    ''' joined by ' | '. Every line ends in vbCr, the last one included. A table with columns but no
    ''' rows yields only the header line; a Nothing table, or one without columns, yields an empty
    ''' string.
    ''' </summary>
    Public Function GetDataTableFullString(dtA As DataTable) As String
        If dtA Is Nothing OrElse dtA.Columns.Count = 0 Then Return ""

        Dim sFullString As String = ""
        Dim sRowDelim As String = vbCr
        Dim sColDelim As String = " | "
        Dim sRow As String = ""
        Dim i As Integer
        Dim j As Integer

        'заголовки
        For i = 0 To dtA.Columns.Count - 1
            sRow = sRow & IIf(sRow > "", sColDelim, "") & dtA.Columns(i).ColumnName
        Next
        sFullString = sFullString & sRow & sRowDelim

        'строки-рекорды
        For i = 0 To dtA.Rows.Count - 1
            sRow = ""
            For j = 0 To dtA.Columns.Count - 1
                sRow = sRow & IIf(sRow > "", sColDelim, "") & dtA.Rows(i)(j).ToString
            Next
            sFullString = sFullString & sRow & sRowDelim
        Next

        Return sFullString
    End Function


    ''' <summary>
    ''' Unlike GetDataTableFullString, this writes no header line and no trailing row delimiter.
    ''' Each cell is read through GetFieldValue, so DBNull and empty values come back as the default
    ''' oDefault of Nothing and join as empty text. With sFields empty, all columns are taken by
    ''' index; otherwise only the space-separated names are taken, in that order, and an unknown
    ''' name contributes an empty value.
    ''' </summary>
    Public Function GetFullStringByDataTable(dtA As DataTable, Optional ByVal sRowDelim As String = vbCr, _
            Optional ByVal sColDelim As String = "|", _
            Optional ByVal sFields As String = "", Optional ByVal bIgnoreEmptyRows As Boolean = True) As String
        If dtA Is Nothing Then Return ""

        Dim sRow As String
        Dim sResult As String = ""
        Dim i As Integer
        Dim j As Integer
        Dim arrFields() As String
        Dim sValue As Object

        For i = 0 To dtA.Rows.Count - 1
            sRow = ""
            If sFields = "" Then
                For j = 0 To dtA.Columns.Count - 1
                    ' GetFieldValue gets an empty name here, so its Columns.Contains test fails
                    ' and the index j selects the column; GetRowValue then turns the index back
                    ' into the name. The delimiter follows every value except the last column's.
                    sRow = sRow & GetFieldValue(dtA, iColumnIndex:=j, iRow:=i) & IIf(j < dtA.Columns.Count - 1, sColDelim, "")
                Next
            Else
                arrFields = Split(sFields, " ")
                For j = 0 To UBound(arrFields)
                    sValue = ""
                    sValue = GetFieldValue(dtA, arrFields(j), iRow:=i)
                    ' Each pass rebuilds sRow from itself, adding the delimiter only from the
                    ' second field on. For fields A B with values 1 and x, the row becomes 1|x.
                    sRow = IIf(j > 0, sRow & sColDelim, "") & sValue
                Next
            End If

            ' A row counts as empty when nothing is left after every delimiter is removed, as with
            ' || for three empty cells. Such rows are dropped only while bIgnoreEmptyRows is set.
            If Replace(sRow, sColDelim, "") = "" And bIgnoreEmptyRows Then Continue For
            ' Rows are joined with sRowDelim between them and never after the last, so rows 1|x
            ' and 2|y give 1|x, then vbCr, then 2|y.
            sResult = IIf(sResult > "", sResult & sRowDelim, "") & sRow
        Next

        Return sResult
    End Function

    ''' <summary>
    ''' The grid is first turned into a table by BuildDataTableByGrid, and the result is then
    ''' serialised with GetFullStringByDataTable's defaults: all columns, with empty rows skipped.
    ''' </summary>
    Public Function GetFullStringByGrid(grdA As Web.UI.WebControls.DataGrid, _
           Optional ByVal sRowDelim As String = vbCr, Optional ByVal sColDelim As String = "|") As String
        Return GetFullStringByDataTable(BuildDataTableByGrid(grdA, True), sRowDelim, sColDelim)
    End Function

    ''' <summary>
    ''' Возвращает значение определенного поля Field записи-рекордсета (Recordset) или строки данных (DataRow)
    ''' </summary>
    ''' <param name="oDefault">значение по умолчанию, если значение поля - NULL или ""</param>
    Public Function GetFieldValue(ByRef dtA As Data.DataTable, Optional ByVal sField As String = "", _
       Optional ByVal iColumnIndex As Integer = -1, _
       Optional ByVal sFormat As String = "", Optional ByVal sReplaceCRsWith As String = "", _
       Optional ByVal bDoGetValid As Boolean = False, _
       Optional ByVal oDefault As Object = Nothing, Optional ByVal bBooleanToYesNo As Boolean = False, Optional ByVal bBooleanToAbs As Boolean = False, _
       Optional ByVal sSpellNumber As String = "", _
       Optional ByVal bSurround As Boolean = False, _
       Optional ByRef sFieldType_out As String = "", Optional ByRef bFound_out As Boolean = False, _
       Optional ByVal iRow As Integer = -1) As Object
        ' Errors are skipped line by line, and a failure on a Return line leaves the result at
        ' Nothing. The column type is reported by name when that column exists, else by index,
        ' before any row is read. As a result sFieldType_out is set even for an empty table.
        On Error Resume Next
        sFieldType_out = ""
        bFound_out = False
        If dtA Is Nothing Then Return Nothing

        ' Columns.Contains is tried first, so a valid name wins over iColumnIndex when both are
        ' given.
        If dtA.Columns.Contains(sField) Then
            sFieldType_out = dtA.Columns(sField).DataType.Name
        Else
            If iColumnIndex > -1 Then
                sFieldType_out = dtA.Columns(iColumnIndex).DataType.Name
            End If
        End If

        Dim iRowsCount As Integer = dtA.Rows.Count
        If iRowsCount = 0 Then Return Nothing
        If iRowsCount > 1 Then
            If iRow = -1 Then
                Debug.Assert(True)
                iRow = fNoLess(iRow, 0)
            End If
        End If
        ' The row index goes through fNoLess with 0 as its second argument whatever the row count.
        ' An index at or past Rows.Count then returns Nothing instead of throwing.
        iRow = fNoLess(iRow, 0)

        Dim drA As System.Data.DataRow

        If iRow < iRowsCount And iRowsCount > 0 Then
            drA = dtA.Rows(iRow)
        Else
            Return Nothing
        End If

        If sField = "" Then
            If iColumnIndex = -1 Then
            End If
        End If

        ' All reading and formatting happens in GetRowValue. The two ByRef outputs are passed on,
        ' so the values GetRowValue sets reach this method's caller.
        Return GetRowValue(drA, sField, iColumnIndex, sFormat, sReplaceCRsWith, bDoGetValid, oDefault, bBooleanToYesNo, bBooleanToAbs, sSpellNumber, bSurround, sFieldType_out, bFound_out)

Error_Handler:
        GetFieldValue = "ОШИБКА: " & Err.Description
        Exit Function

    End Function

    ''' <summary>
    ''' Reads one cell of drRow and shapes it for display or SQL. The column is chosen by name, or
    ''' by iColumnIndex when the name is empty; nothing traps errors here, so an empty name with an
    ''' index outside the columns throws. A name that is not a column returns Nothing with
    ''' bFound_out False. The steps run in a fixed order: read by type, then spelling or type
    ''' formatting, then swapping DBNull or empty text for oDefault, and Surround last.
    ''' </summary>
    Function GetRowValue(ByRef drRow As Data.DataRow, Optional ByVal sField As String = "", _
                  Optional ByVal iColumnIndex As Integer = -1, _
                  Optional ByVal sFormat As String = "", Optional ByVal sReplaceCRsWith As String = "", _
                  Optional ByVal bDoGetValid As Boolean = False, _
                  Optional ByVal oDefault As Object = Nothing, Optional ByVal bBooleanToYesNo As Boolean = False, _
                  Optional ByVal bBooleanToAbs As Boolean = False, _
                  Optional ByVal sSpellNumber As String = "", Optional ByVal bSurround As Boolean = False, _
                  Optional ByRef sFieldType_out As String = "", Optional ByRef bFound_out As Boolean = False) As Object
        sFieldType_out = ""
        bFound_out = False
        If drRow Is Nothing Then Return Nothing
        If sField = "" Then
            sField = drRow.Table.Columns(iColumnIndex).ColumnName
        End If

        If Not drRow.Table.Columns.Contains(sField) Then Return Nothing

        bFound_out = True

        sFieldType_out = drRow.Table.Columns(sField).DataType.Name
        Dim vValue As Object
        ' Byte[] values leave at once, untouched by formatting, oDefault and Surround, so a DBNull
        ' binary cell comes back as DBNull.
        If sFieldType_out = "Byte[]" Then
            vValue = drRow(sField)
            Return vValue
        ElseIf sFieldType_out = "Boolean" Then
            vValue = drRow(sField)
            ' CInt of True is -1 in VB, so Math.Abs turns booleans into 1 or 0, and DBNull, read
            ' as "0", gives 0. From here on the value is an Integer rather than a Boolean.
            ' bBooleanToYesNo then gives Да or Нет, and bBooleanToAbs keeps 1 or 0.
            If IsDBNull(vValue) Then vValue = "0"
            vValue = Math.Abs(CInt(vValue))
            If bDoGetValid Then
                If IsDBNull(vValue) Then vValue = "0"
            End If

            If bBooleanToYesNo Then
                vValue = IIf(vValue, "Да", "Нет")
            ElseIf bBooleanToAbs Then
                vValue = IIf(vValue, 1, 0)
            End If
        Else
            ' For every other type, bDoGetValid routes the raw cell through GetValid2. Without it
            ' the raw value, DBNull included, goes on unchanged.
            If bDoGetValid Then
                vValue = GetValid2(drRow(sField))
            Else
                vValue = drRow(sField)
            End If
        End If

        ' A non-empty sSpellNumber hands the value to SpellNumberEx and skips all the per-type
        ' formatting below.
        If sSpellNumber > "" Then
            vValue = SpellNumberEx(vValue, sSpellNumber)
        Else
            Select Case sFieldType_out
                ' Strings change only when sReplaceCRsWith is given, and then ReplaceCRs handles
                ' the line breaks.
                Case "String"
                    If sReplaceCRsWith > "" Then
                        vValue = ReplaceCRs(vValue, sReplaceCRsWith)
                    End If
                ' For booleans, any non-empty sFormat or sReplaceCRsWith, whatever its content,
                ' switches the output to Да or Нет.
                Case "Boolean"
                    If sFormat > "" Or sReplaceCRsWith > "" Then
                        vValue = IIf(vValue, "Да", "Нет")
                    End If
                Case "DateTime"
                    ' A format is applied through MyFormat only to non-empty values. Afterwards,
                    ' any value whose text ends in ' 0:00:00' loses that suffix, so a midnight
                    ' timestamp shows only its date part.
                    If sFormat > "" AndAlso CStr(vValue) > "" Then vValue = MyFormat(vValue, sFormat, sFieldType_out)
                    If CStr(vValue) Like "* 0:00:00" Then vValue = RemoveEndSubstr(vValue, " 0:00:00")
                Case Else
                    ' Other types translate the format name with TranslateFormatInEng and then
                    ' TranslateFormatForFormat before calling VB Format. Without a format the
                    ' value passes as is.
                    If sFormat > "" Then
                        sFormat = TranslateFormatInEng(sFormat)
                        vValue = Format(vValue, TranslateFormatForFormat(sFormat))
                    End If
            End Select
        End If

        ' DBNull and empty text both become oDefault, so with its default of Nothing a caller gets
        ' Nothing for missing data. Zero and False are not treated as empty, because their text is
        ' not empty.
        If IsDBNull(vValue) Then
            vValue = oDefault
        ElseIf CStr(vValue) = "" Then
            vValue = oDefault
        End If

        ' Surround gets the column's type name, so the literal style follows the column type even
        ' after booleans became numbers or Да/Нет text.
        If bSurround Then
            vValue = Surround(vValue, sFieldType_out)
        End If

        Return vValue
    End Function

    ''' <summary>
    ''' Writes oValue into row iRow, default 0, after normalising it by the column's .NET type name.
    ''' With On Error Resume Next, any failure skips the write silently, such as an unknown column,
    ''' a row index out of range, or a value the column rejects. For an unknown column the type
    ''' lookup fails, so no branch below matches.
    ''' </summary>
    Public Sub SetFieldValue(ByRef dtA As Data.DataTable, ByVal sField As String, ByVal oValue As Object, _
                                   Optional ByVal iRow As Integer = 0)
        On Error Resume Next
        If dtA Is Nothing Or sField = "" Then Exit Sub
        Dim sFieldType As String = dtA.Columns(sField).DataType.Name

        ' Strings: DBNull is stored as an empty string, and a value that starts with a line feed
        ' or carriage return is passed through MyTrim first.
        If StringFieldType(sFieldType) Then
            If IsDBNull(oValue) Then
                dtA.Rows(iRow)(sField) = ""
            Else
                If Len(oValue) > 0 Then
                    If EqualsAny(Asc(Left(oValue, 1)), 10, 13) Then
                        oValue = MyTrim(oValue)
                    End If
                End If
                dtA.Rows(iRow)(sField) = oValue
            End If
        ElseIf NumericFieldType(sFieldType) Then
            ' Numbers: DBNull is written as is and empty text is ignored. Otherwise the value is
            ' stored as given if IsNumeric accepts it, else with dots turned into commas, else
            ' with commas turned into dots. The first form IsNumeric accepts is written; if none
            ' is accepted, nothing is written, so text 1.5 that IsNumeric rejects is retried as
            ' 1,5.
            If IsDBNull(oValue) Then
                dtA.Rows(iRow)(sField) = oValue
            Else
                If CStr(oValue) > "" Then
                    If IsNumeric(oValue) Then
                        dtA.Rows(iRow)(sField) = oValue
                    ElseIf IsNumeric(Replace(oValue, ".", ",")) Then
                        dtA.Rows(iRow)(sField) = Replace(oValue, ".", ",")
                    ElseIf IsNumeric(Replace(oValue, ",", ".")) Then
                        dtA.Rows(iRow)(sField) = Replace(oValue, ",", ".")
                    Else
                    End If
                End If
            End If
        ElseIf sFieldType = "Boolean" Then
            ' Booleans: DBNull becomes False and non-empty values go through CBoolPS, while empty
            ' text leaves the cell unchanged.
            If IsDBNull(oValue) Then
                dtA.Rows(iRow)(sField) = False
            ElseIf CStr(oValue) > "" Then
                dtA.Rows(iRow)(sField) = CBoolPS(oValue)
            End If
        ElseIf DateTimeFieldType(sFieldType) Then
            ' Dates: DBNull is written as is, non-empty text goes through MyCDate, and empty text
            ' is ignored. Types that match none of these branches, such as Byte[], are never
            ' written.
            If IsDBNull(oValue) Then
                dtA.Rows(iRow)(sField) = oValue
            ElseIf CStr(oValue) > "" Then
                dtA.Rows(iRow)(sField) = MyCDate(oValue)
            End If
        Else

        End If

    End Sub

    ''' <summary>
    ''' Finds the first row whose sSoughtField equals oSoughtValue under late-bound = and writes
    ''' sSetField in it; after Exit For, i still holds that row's index. With bAddToExistent, the
    ''' old value, read through GetValid2 with a default of 0, is combined with oSetValue by the
    ''' late-bound + operator. No match changes nothing, an empty table returns at once, and a
    ''' Nothing table throws.
    ''' </summary>
    Public Sub FindRecordAndSetValue(ByRef dtA As Data.DataTable, ByVal sSoughtField As String, ByVal oSoughtValue As Object, _
             ByVal sSetField As String, ByVal oSetValue As Object, Optional ByVal bAddToExistent As Boolean = False)
        If dtA.Rows.Count = 0 Then Exit Sub
        Dim i As Integer
        Dim vVal1 As Object
        Dim bFound As Boolean
        Dim vExistingValue As Object

        For i = 0 To dtA.Rows.Count - 1
            If dtA.Rows(i)(sSoughtField) = oSoughtValue Then
                bFound = True
                Exit For
            End If
        Next

        If bFound Then
            If bAddToExistent Then
                vExistingValue = GetValid2(dtA.Rows(i)(sSetField), 0)
                dtA.Rows(i)(sSetField) = vExistingValue + oSetValue
            Else
                dtA.Rows(i)(sSetField) = oSetValue
            End If
        End If

    End Sub

    ''' <summary>
    ''' True only when there is a first table and it has at least one column; rows are not required.
    ''' </summary>
    Public Function DataSetIsOpen(dsA As DataSet) As Boolean
        DataSetIsOpen = (dsA IsNot Nothing AndAlso dsA.Tables.Count > 0 AndAlso dsA.Tables(0).Columns.Count > 0)
    End Function

    ''' <summary>
    ''' A table counts as open when it has at least one column, and with bRowsCountNotZero it also
    ''' needs a row. iRowsCount_out is filled whenever columns exist, even when the answer is False
    ''' for lack of rows: three columns and no rows with bRowsCountNotZero give False and 0. A
    ''' Nothing table, or one without columns, gives False and 0.
    ''' </summary>
    Public Function DataTableIsOpen(dtA As Data.DataTable, Optional ByVal bColumnsCountNotZero As Boolean = True, _
               Optional ByVal bRowsCountNotZero As Boolean = False, Optional ByRef iRowsCount_out As Integer = 0) As Boolean
        iRowsCount_out = 0
        If dtA IsNot Nothing Then
            If dtA.Columns.Count > 0 Then
                If Not bRowsCountNotZero Then
                    DataTableIsOpen = True
                    iRowsCount_out = dtA.Rows.Count
                ElseIf bRowsCountNotZero Then
                    iRowsCount_out = dtA.Rows.Count
                    DataTableIsOpen = iRowsCount_out > 0
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Replaces or toggles the ORDER BY clause of sSql. The last ' ORDER BY ' is found
    ''' case-insensitively, everything after it is taken as the old sort, and the SQL before it is
    ''' kept. An empty sNewSort therefore strips the clause entirely.
    ''' </summary>
    Public Function ChangeOrderByClause(ByVal sNewSort As String, Optional ByVal sSql As String = "", _
            Optional ByVal rstA As Data.DataTable = Nothing, Optional ByVal bStrictSort As Boolean = False) As String
        Dim iStartSort As Integer
        Dim sOldSort As String = ""
        Dim sCurrentSql As String

        If sSql = "" And Not rstA Is Nothing Then
        End If

        sCurrentSql = sSql

        iStartSort = InStrRev(sSql, " ORDER BY ", , vbTextCompare)
        If iStartSort > 0 Then
            ' The offset 10 is the length of ' ORDER BY ' with both spaces, so Mid starts at the
            ' first character of the sort list.
            sOldSort = Mid(sSql, iStartSort + 10)
            sCurrentSql = Left(sSql, iStartSort - 1)
        End If

        If sNewSort > "" Then
            ' Asking again for the same sort reverses it unless bStrictSort is set: Name becomes
            ' Name DESC, Name DESC becomes Name, and Name ASC becomes Name DESC. The comparison is
            ' on exact text, so Name and name count as different sorts. Replace changes every
            ' occurrence, so A DESC, B DESC toggles to A, B.
            If sNewSort = sOldSort Then
                If Not bStrictSort Then
                    If EndsWith(sNewSort, " DESC") Then
                        sNewSort = Replace(sNewSort, " DESC", "")
                    ElseIf EndsWith(sNewSort, " ASC") Then
                        sNewSort = Replace(sNewSort, " ASC", " DESC")
                    Else
                        sNewSort = sNewSort & " DESC"
                    End If
                End If
            End If
            ' The clause is rebuilt with single spaces. SELECT * FROM t ORDER BY Name with
            ' sNewSort Name gives SELECT * FROM t ORDER BY Name DESC.
            sCurrentSql = sCurrentSql & " " & "ORDER BY" & " " & sNewSort
        End If

        ChangeOrderByClause = sCurrentSql
    End Function

    Public Function EnumDataTableFields(ByRef dtA As Data.DataTable, Optional ByVal sDelim As String = " ", _
        Optional ByVal bIncludeBinary As Boolean = True, _
        Optional ByRef lFieldsCountLimit As Integer = -1, Optional ByVal sOnlyFields As String = "", _
        Optional ByVal sOnlyFieldType As String = "", _
        Optional ByVal bAddDelimToTheEnd As Boolean = False, _
        Optional ByRef iCount_out As Integer = 0) As String
        '' Перечисляет все поля таблицы dtA, разделяя их разделителем SDelim

        Dim i As Integer
        Dim sField As String
        Dim sFieldType As String
        Dim sFieldsEnum As String
        Dim bOkey As Boolean
        Dim iFieldCounter As Integer
        Dim iDotCount As Integer

        ' A Nothing table, or one without columns, returns an empty list before iCount_out is
        ' assigned, so that argument keeps whatever the caller passed in.
        If Not DataTableIsOpen(dtA) Then Return ""

        sFieldsEnum = ""
        For i = 0 To dtA.Columns.Count - 1
            sField = ""
            sField = ""
            sFieldType = ""
            bOkey = False
            ' Column names containing a dot are cut with AfterSubstrRev before any test, and the
            ' name filters below all see this shortened name.
            sField = dtA.Columns(i).ColumnName
            If sField Like "*.*" Then
                sField = AfterSubstrRev(sField, ".")
            End If
            sFieldType = dtA.Columns(i).DataType.Name
            If Contains(sField, sDelim) Then
            End If
            If sField Like "*.*" Then
                iDotCount = SubstringCount(sField, ".")
                If iDotCount = 1 Then
                    If Not ContainsSpaces(sField) Then
                        sField = AfterSubstrRev(sField, ".")
                    End If
                End If
            End If
            ' DataType.Name is never empty, so IsPicField and IsFileField can only match a Byte[]
            ' column, which is passed as LongVarBinary. Binary picture and file columns are then
            ' kept or dropped by bIncludeBinary, and every other column starts out accepted.
            bOkey = IsPicField(sField, IIf(sFieldType = "Byte[]", "LongVarBinary", sFieldType)) Or IsFileField(sField, IIf(sFieldType = "Byte[]", "LongVarBinary", sFieldType))
            If bOkey Then
                bOkey = bIncludeBinary
            Else
                bOkey = True
            End If
            ' The limit is compared with the number already accepted, before the current name is
            ' counted, so up to lFieldsCountLimit + 1 names are listed; -1 means no limit.
            If lFieldsCountLimit > -1 Then
                If iFieldCounter > lFieldsCountLimit Then bOkey = False
            End If
            ' sOnlyFields is searched for the name as a whole word through ContainsWholeWord,
            ' which is given a character class describing what separates words.
            If sOnlyFields > "" And bOkey Then
                If Not ContainsWholeWord(sOnlyFields, sField, , "[!A-zА-я0-9_]") Then bOkey = False
            End If
            ' sOnlyFieldType is compared with the .NET type name, such as Int32 or String, and it
            ' applies even when bOkey is already False.
            If sOnlyFieldType > "" Then
                If sFieldType <> sOnlyFieldType Then bOkey = False
            End If
            If bOkey Then
                sFieldsEnum = IIf(sFieldsEnum > "", sFieldsEnum & sDelim, "") & sField
                iFieldCounter = iFieldCounter + 1
            End If
        Next

        ' The trailing delimiter is added only to a non-empty list; iCount_out then reports how
        ' many names were listed.
        If sFieldsEnum > "" Then
            If bAddDelimToTheEnd Then sFieldsEnum = sFieldsEnum & sDelim
        End If

        iCount_out = iFieldCounter

        Return sFieldsEnum
    End Function

    Public Function GetFieldsLineByDataTable(dtA As DataTable, Optional ByVal sDelim As String = " ") As String
        ' Keeps every default of EnumDataTableFields, binary columns included.
        Return EnumDataTableFields(dtA, sDelim)
    End Function

    Public Function GetDataTableFields(ByRef dtA As Data.DataTable, Optional ByVal sDelim As String = " ", _
                   Optional ByRef iCount_out As Integer = 0) As String

        ' Lists every column, with no limit or filter, and passes the count back.
        ' FieldExistsInDataTable uses it to report the fields that are available.
        GetDataTableFields = EnumDataTableFields(dtA, sDelim, True, -1, "", "", False, iCount_out)
    End Function

    ''' <summary>
    ''' Joins the values of one column in row order, with ~ by default; the first column is used
    ''' when sField is empty. DBNull &amp; "" gives an empty string, and sFormat goes to VB Format.
    ''' Only the outer spaces of the whole result are trimmed.
    ''' </summary>
    Public Function EnumDataTableRecords(ByRef dtA As Data.DataTable, ByVal sField As String, Optional ByVal sDelim As String = "~", _
            Optional ByVal sFormat As String = "") As String
        Dim i As Integer
        Dim sValue As String
        Dim sResult As String

        If Not DataTableIsOpen(dtA) Then Return ""

        sResult = ""
        If sField = "" Then sField = dtA.Columns(0).ColumnName

        For i = 0 To dtA.Rows.Count - 1
            If sFormat > "" Then
                sValue = Format(dtA.Rows(i)(sField), sFormat)
            Else
                sValue = dtA.Rows(i)(sField) & ""
            End If
            sResult = IIf(sResult > "", sResult & sDelim, "") & sValue
        Next

        EnumDataTableRecords = Trim(sResult)

    End Function

    ''' <summary>
    ''' Joins one column's values in DefaultView order. sSortField sets an ascending sort on the
    ''' name passed through Brackets, and sRecordsetFilter sets RowFilter. Both stay on
    ''' dtA.DefaultView after the call, so later code reading the view sees them. With bSurround,
    ''' the default, each value becomes a literal from Surround using the column type.
    ''' </summary>
    Public Function EnumFieldValues(ByRef dtA As DataTable, Optional ByVal sField As String = "", _
               Optional ByVal bSurround As Boolean = True, Optional ByVal sDelim As String = ", ", _
               Optional ByVal lLimit As Integer = -1, Optional ByVal sRecordsetFilter As String = "", _
               Optional ByVal sSortField As String = "") As String
        If dtA Is Nothing Then Return Nothing
        Dim i As Integer
        Dim sResult As String = ""
        Dim sFieldType As String
        Dim oCurrentView As DataView = dtA.DefaultView

        If sSortField > "" Then
            oCurrentView.Sort = Brackets(sSortField) & " " & "ASC"
        End If


        If sField = "" Then sField = dtA.Columns(0).ColumnName

        If sRecordsetFilter > "" Then oCurrentView.RowFilter = sRecordsetFilter

        For i = 0 To oCurrentView.Count - 1

            If bSurround Then
                sFieldType = dtA.Columns(sField).DataType.Name
                sResult = IIf(sResult > "", sResult & sDelim, "") & _
                        Surround(oCurrentView(i)(sField) & "", sFieldType)
            Else
                sResult = IIf(sResult > "", sResult & sDelim, "") & oCurrentView(i)(sField)
            End If

            ' The limit is checked after the value is appended, so lLimit 3 gives three values and
            ' lLimit 0 still gives one; -1 means no limit.
            If lLimit > -1 Then If i >= lLimit - 1 Then Exit For
        Next

        Return sResult
    End Function

    ''' <summary>
    ''' Lists the distinct names that follow ' tbl' or ' qdf' in sSql, in order of first appearance,
    ''' joined with sDelim. Square brackets are removed first, and each hit is cut at the first
    ''' space, dot or ]. SELECT tblA.x FROM tblA JOIN qdfB ON x gives tblA|qdfB. A candidate with no
    ''' such terminator after it is skipped. The loop stops after 1000 hits.
    ''' </summary>
    Public Function EnumTablesInSql(sSql As String, Optional ByVal sDelim As String = "|") As String
        On Error Resume Next
        Dim iTbl, iFieldStart, iFieldEnd As Integer
        Dim sTblList As String = ""
        Dim sSql1 As String
        Dim sTbl As String

        sSql1 = RemoveSubstrs(sSql, True, "[", "]")
        For iTbl = 0 To 999
            iFieldStart = GetNearestSubstrInEx(sSql1, False, iFieldStart + 1, " tbl", " qdf")
            If iFieldStart > 0 Then
                sTbl = Mid(sSql1, iFieldStart + 1)
                iFieldEnd = GetNearestSubstrIn(sTbl, True, " ", ".", "]")
                If iFieldEnd > 0 Then
                    sTbl = Left(sTbl, iFieldEnd - 1)
                    ' The duplicate test wraps the list in delimiters before the Like test, so
                    ' only a whole entry counts as already present.
                    If Not (sDelim & sTblList & sDelim Like "*" & sDelim & sTbl & sDelim & "*") Then
                        sTblList = IIf(sTblList > "", sTblList & sDelim, "") & sTbl
                    End If
                End If
            Else
                Exit For
            End If
        Next

        EnumTablesInSql = sTblList

    End Function

    ''' <summary>
    ''' Compares each cell's ToString with the text, so a DBNull cell matches an empty string.
    ''' Returns the first matching row or Nothing; a Nothing table throws here, unlike in the
    ''' overload by index.
    ''' </summary>
    Public Function FindInDataTable(dtA As DataTable, ByVal sField As String, ByVal sSoughtValue As String) _
                    As DataRow
        FindInDataTable = Nothing
        For i As Integer = 0 To dtA.Rows.Count - 1
            If dtA.Rows(i)(sField).ToString = sSoughtValue Then
                FindInDataTable = dtA.Rows(i)
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Runs the same search by column position, and a Nothing table returns Nothing.
    ''' </summary>
    Public Function FindInDataTable(dtA As DataTable, ByVal iColIndex As Integer, ByVal sSoughtValue As String) _
                     As DataRow
        If dtA Is Nothing Then Return Nothing
        For Each dr As DataRow In dtA.Rows
            If dr(iColIndex).ToString = sSoughtValue Then Return dr
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the first row whose sField text equals oSoughtValue and, when sField2 is given,
    ''' whose sField2 text also equals oSoughtValue2; iRowIndex_out gets its index or stays -1. Each
    ''' comparison is tried exactly first and then, unless bMatchCase is set, again after LCase on
    ''' both sides. A row that matches the first field but not the second does not end the search.
    ''' </summary>
    Public Function MyFind(ByVal dtA As Data.DataTable, ByVal sField As String, _
            ByVal oSoughtValue As Object, Optional ByVal sField2 As String = "", _
            Optional ByVal oSoughtValue2 As Object = Nothing, Optional ByRef iRowIndex_out As Integer = -1, Optional ByVal bMatchCase As Boolean = False) As DataRow
        iRowIndex_out = -1
        If dtA Is Nothing Then Return Nothing

        MyFind = Nothing

        ' The sought value becomes text once, so every comparison is string against string. After
        ' a failed exact test it stays lower-cased for the remaining rows, which does not change
        ' the outcome of case-insensitive matching.
        oSoughtValue = CStr(oSoughtValue)
        Dim i As Integer
        Dim vVal1 As String
        Dim bFound As Boolean
        For i = 0 To dtA.Rows.Count - 1
            vVal1 = ""
            bFound = False
            vVal1 = dtA.Rows(i)(sField).ToString
            If vVal1 = oSoughtValue Then
                bFound = True
            ElseIf Not bMatchCase Then
                vVal1 = LCase(vVal1)
                oSoughtValue = LCase(oSoughtValue)
                If vVal1 = oSoughtValue Then
                    bFound = True
                End If
            End If
            If bFound Then
                If sField2 = "" Then
                    MyFind = dtA.Rows(i)
                    iRowIndex_out = i
                    Exit For
                Else
                    vVal1 = dtA.Rows(i)(sField2).ToString
                    If vVal1 = oSoughtValue2 Then
                        MyFind = dtA.Rows(i)
                        iRowIndex_out = i
                        Exit For
                    ElseIf Not bMatchCase Then
                        vVal1 = LCase(vVal1)
                        oSoughtValue2 = LCase(oSoughtValue2)
                        If vVal1 = oSoughtValue2 Then
                            MyFind = dtA.Rows(i)
                            iRowIndex_out = i
                            Exit For
                        End If
                    Else
                        MyFind = Nothing
                    End If
                End If
            End If
        Next
    End Function

    Function FindByPattern(ByVal dtA As DataTable, ByVal sField As String, ByVal oSoughtPattern As Object, _
            Optional ByVal bMatchCase As Boolean = False) As DataRow
        Dim i As Integer

        If dtA Is Nothing Then Return Nothing

        FindByPattern = Nothing

        ' The cell text and the pattern are upper-cased only when bMatchCase is False. The
        ' pattern uses Like syntax (*, ?, #, [list]), and the first matching row is returned.
        If Not bMatchCase Then
            oSoughtPattern = UCase(CStr(oSoughtPattern))
        End If

        For i = 0 To dtA.Rows.Count - 1
            ' IIf evaluates both branches, so the upper-cased text is computed for every row even
            ' when bMatchCase is set. DBNull cells test as empty text.
            If IIf(bMatchCase, dtA.Rows(i)(sField).ToString, UCase(dtA.Rows(i)(sField).ToString)) Like oSoughtPattern Then
                FindByPattern = dtA.Rows(i)
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Looks up a value by key: finds the first row whose sSoughtField equals oSoughtValue and
    ''' returns its sReturnField. Either field may be a column position written as digits, which is
    ''' the default (column 0 is searched and column 1 returned). Numeric text is always taken as a
    ''' position, so a column named 2 cannot be addressed by name. An empty sReturnField returns the
    ''' sought column itself.
    ''' </summary>
    Public Function FindValue(ByVal dtA As Data.DataTable, ByVal oSoughtValue As Object, _
      Optional ByVal oDefault As Object = "", Optional ByVal sSoughtField As String = "0", _
      Optional ByVal sReturnField As String = "1", _
      Optional ByRef drRow_out As DataRow = Nothing, Optional ByRef bFound_out As Boolean = False) As Object
        On Error Resume Next
        drRow_out = Nothing
        bFound_out = False
        If dtA Is Nothing Then Return Nothing

        Dim i As Integer
        Dim vResult As Object
        Dim vVal1 As Object
        vResult = oDefault

        If IsNumeric(sSoughtField) Then sSoughtField = dtA.Columns(CInt(sSoughtField)).ColumnName
        If IsNumeric(sReturnField) Then sReturnField = dtA.Columns(CInt(sReturnField)).ColumnName

        If sReturnField = "" Then sReturnField = sSoughtField

        For i = 0 To dtA.Rows.Count - 1
            vVal1 = dtA.Rows(i)(sSoughtField)
            ' DBNull cells are skipped before the late-bound =, so they never match and never
            ' reach that comparison.
            If Not IsDBNull(vVal1) AndAlso vVal1 = oSoughtValue Then
                drRow_out = dtA.Rows(i)
                bFound_out = True
                Exit For
            End If
        Next

        ' No match, DBNull and empty text all give oDefault, while drRow_out and bFound_out let a
        ' caller tell a match with an empty value from no match. With a table holding Code A and
        ' Name Alpha, FindValue(dt, "A") returns Alpha.
        If Not (drRow_out Is Nothing) Then _
            vResult = drRow_out(sReturnField)

        If IsDBNull(vResult) Then
            vResult = oDefault
        ElseIf CStr(vResult) = "" Then
            vResult = oDefault
        End If

        FindValue = vResult
    End Function

    ''' <summary>
    ''' The answer rests on whether FindValue matched a row, not on the value it returned, so a
    ''' match whose return field is empty still counts; sFound_out then holds oDefault as text.
    ''' </summary>
    Public Function RecordExists(ByVal dtA As Data.DataTable, ByVal oSoughtValue As Object, _
       Optional ByVal oDefault As Object = "", Optional ByVal sSoughtField As String = "0", _
       Optional ByVal sReturnField As String = "1", Optional ByRef sFound_out As String = "") As Boolean
        sFound_out = ""
        If dtA Is Nothing Then Return False
        Dim drA As DataRow = Nothing
        Dim sResult As String = FindValue(dtA, oSoughtValue, oDefault, sSoughtField, sReturnField, drA)
        If Not (drA Is Nothing) Then
            RecordExists = True
            sFound_out = sResult
        End If

    End Function

    ''' <summary>
    ''' Returns the name of the column right after sField, or an empty string when sField is the
    ''' last column or is not present.
    ''' </summary>
    Public Function GetFieldAfterField(ByVal dtA As Data.DataTable, ByVal sField As String) As String
        On Error Resume Next
        Dim i As Integer
        Dim sResult As String

        sResult = ""

        For i = 0 To dtA.Columns.Count - 1
            If dtA.Columns(i).ColumnName = sField Then
                If i < dtA.Columns.Count - 1 Then
                    sResult = dtA.Columns(i + 1).ColumnName
                    Exit For
                End If
            End If
        Next

        GetFieldAfterField = sResult

    End Function

    Public Sub ReNumberDataTable(ByVal dtA As Data.DataTable, ByVal sField As String, _
      Optional ByVal sPrefix As String = "", Optional ByVal iStartNumValue As Integer = 1, _
       Optional ByVal sSort As String = "", Optional ByVal sFilter As String = "")
        '' сбрасывает нумерацию значений поля SField путем перенумерации его значений
        Dim i As Integer
        Dim iStandartNumber As Integer
        Dim sCurrentSort As String
        Dim sCurrentFilter As String
        Dim sItemValue As String

        If dtA Is Nothing Or sField = "" Then Exit Sub
        If dtA.Rows.Count = 0 Then Exit Sub

        sCurrentSort = ""
        sCurrentFilter = ""
        ' The view's current sort and filter are saved only when new ones are given. Numbering
        ' walks dtA.DefaultView, so it follows the order set by sSort, and rows hidden by sFilter
        ' keep their values.
        iStandartNumber = iStartNumValue

        '' устанавливаем сортировку рекордсета
        If sSort > "" Then
            sCurrentSort = dtA.DefaultView.Sort
            If dtA.DefaultView.Sort <> sSort Then dtA.DefaultView.Sort = sSort
        End If

        '' устанавливаем фильтр рекордсета
        If sFilter > "" Then
            sCurrentFilter = dtA.DefaultView.RowFilter
            If dtA.DefaultView.RowFilter <> sFilter Then dtA.DefaultView.RowFilter = sFilter
        End If

        ' Without a prefix, each visible row gets the next number counted from iStartNumValue:
        ' three rows holding 4, 9, 9 become 1, 2, 3. A cell is written only when its text differs
        ' from the number it should get.
        If sPrefix = "" Then
            For i = 0 To dtA.DefaultView.Count - 1
                If GetValid(dtA.DefaultView(i)(sField)) <> CStr(iStandartNumber) Then
                    dtA.DefaultView(i)(sField) = iStandartNumber
                End If
                iStandartNumber = iStandartNumber + 1
            Next
        Else
            ' With a prefix, only rows whose text starts with it are counted and rewritten as
            ' prefix plus number, and other rows are left alone. Item7, Other, Item9 with prefix
            ' Item become Item1, Other, Item2.
            For i = 0 To dtA.DefaultView.Count - 1
                sItemValue = GetValid(dtA.DefaultView(i)(sField))
                If sItemValue Like sPrefix & "*" Then
                    If sItemValue <> sPrefix & iStandartNumber Then
                        dtA.DefaultView(i)(sField) = sPrefix & iStandartNumber
                    End If
                    iStandartNumber = iStandartNumber + 1
                End If
            Next
        End If

        ' The saved sort and filter are put back only if they were replaced, and a saved filter of
        ' 0 is restored as no filter.
        If sSort > "" Then dtA.DefaultView.Sort = sCurrentSort

        If sFilter > "" Then dtA.DefaultView.RowFilter = IIf(sCurrentFilter = "0", "", sCurrentFilter)

    End Sub

    ''' <summary>
    ''' Parses delimited text into a table. A new table is created when dtResult is Nothing;
    ''' otherwise rows are appended to the given one, which is handed back through the ByRef
    ''' argument. If the text lacks sRowDelim but contains ~, ~ serves as the row delimiter. Columns
    ''' are defined from the first row only, and every row, the first included, becomes a data row.
    ''' </summary>
    Public Function GetDataTableByFullString(ByVal sFullString As String, _
            Optional ByVal sRowDelim As String = vbCr, Optional ByVal sColDelim As String = "|", _
            Optional ByVal sFields As String = "", Optional ByVal sTableName As String = "", _
            Optional ByRef dtResult As Data.DataTable = Nothing) As DataTable
        '' Возвращает таблицу, созданную на основе значений полно-строчной переменной

        Dim iFieldsCount As Integer
        Dim arrValues() As String
        Dim arrFields() As String
        Dim i As Integer
        Dim sRow As String
        Dim drRow As Data.DataRow
        Dim sField As String
        Dim sFieldType As String

        If dtResult Is Nothing Then
            dtResult = New DataTable
            dtResult.TableName = IIf(sTableName > "", sTableName, "Table1")
        End If

        ReDim arrFields(-1)
        If Not Contains(sFullString, sRowDelim) And Contains(sFullString, "~") Then
            sRowDelim = "~"
        End If

        Dim arrValuesOuter() As String = Split(sFullString, sRowDelim)

        ' With sFields, the column count comes from the field list, split on the delimiter
        ' GetColDelim picks, and the first row's width is ignored. Without it, the first row's
        ' value count fixes the number of columns.
        If sFields > "" Then
            iFieldsCount = UBound(Split(sFields, GetColDelim(sFields, " "))) + 1
        End If

        Dim j As Integer
        For j = 0 To UBound(arrValuesOuter)
            sRow = arrValuesOuter(j)

            ' Rows that start with a pipe, a digit, and then |И| or |AND| lose their first
            ' character before splitting.
            If sRow Like "|#|И|*" Or sRow Like "|#|AND|*" Then
                sRow = Mid(sRow, 2)
            End If

            arrValues = Split(sRow, sColDelim)

            If sFields > "" Then
                arrFields = Split(sFields, GetColDelim(sFields, " "))
            End If

            If iFieldsCount = 0 Then
                iFieldsCount = UBound(arrValues) + 1
            End If

            ' Named columns get their types from GuessFieldTypeByFieldName without a sample value,
            ' so the name alone decides. Unnamed ones become Field0, Field1 and so on, as String.
            ' A name already in the table is reused with its existing type.
            If j = 0 Then
                For i = 0 To iFieldsCount - 1
                    sField = ""
                    sFieldType = ""

                    If sFields > "" Then
                        sField = arrFields(i)
                        sFieldType = GuessFieldTypeByFieldName(sField)
                    Else
                        sField = "Field" & i
                        sFieldType = "String"
                    End If
                    If Not dtResult.Columns.Contains(sField) Then dtResult.Columns.Add(sField, GetTypeByName(sFieldType))
                Next
            End If


            ' Values go by position into dtResult.Columns(i), so in a table passed in with columns
            ' the first values land in the existing columns, and a row with more values than
            ' columns throws. An empty cell is left DBNull. A trailing row delimiter leaves an
            ' empty last segment that still adds an all-DBNull row, and an empty input creates the
            ' single column Field0 and no rows.
            If sFullString > "" Then

                drRow = dtResult.NewRow
                For i = 0 To UBound(arrValues)

                    sField = dtResult.Columns(i).ColumnName
                    sFieldType = dtResult.Columns(i).DataType.Name

                    If arrValues(i) > "" Then
                        ' Line feeds are removed from text, so input split on vbCr alone, such as
                        ' lines ending in vbCrLf, keeps no stray line feed. Dates and booleans go
                        ' through CDate and CBool, which throw on text they cannot read; other
                        ' types rely on the DataTable's own conversion.
                        If sFieldType = "String" Then
                            drRow(sField) = Replace(arrValues(i), Chr(10), "")
                        ElseIf sFieldType = "DateTime" Then
                            drRow(sField) = CDate(arrValues(i))
                        ElseIf sFieldType = "Boolean" Then
                            drRow(sField) = CBool(arrValues(i))
                        Else
                            drRow(sField) = arrValues(i)
                        End If
                    End If
                Next

                dtResult.Rows.Add(drRow)

            End If
        Next

        GetDataTableByFullString = dtResult
    End Function

    ''' <summary>
    ''' Builds a one-column String table, named Table1 with column Field1 by default, holding one
    ''' row per item in enumeration order. A Nothing collection returns Nothing.
    ''' </summary>
    Public Function GetDataTableByCollection(ByRef colCollection As Collection, Optional ByVal sTableName As String = "", _
            Optional ByVal sFieldName As String = "") As Data.DataTable

        If colCollection Is Nothing Then Exit Function
        Dim drDataRow As System.Data.DataRow
        Dim dtResult As New Data.DataTable

        dtResult.TableName = IIf(sTableName > "", sTableName, "Table1")
        dtResult.Columns.Add(IIf(sFieldName > "", sFieldName, "Field1"), GetType(String))
        Dim vItem As Object
        For Each vItem In colCollection
            drDataRow = dtResult.NewRow
            drDataRow(0) = vItem
            dtResult.Rows.Add(drDataRow)
        Next

        GetDataTableByCollection = dtResult

    End Function

    ''' <summary>
    ''' Returns the column's .NET type name, or an empty string when the table is Nothing, the name
    ''' is empty, or no such column exists.
    ''' </summary>
    Function GetFieldTypeByDataTable(ByRef dtA As Data.DataTable, ByVal sField As String) As String

        If dtA Is Nothing Or sField = "" Then Return ""

        GetFieldTypeByDataTable = ""
        If dtA.Columns.Contains(sField) Then
            GetFieldTypeByDataTable = dtA.Columns(sField).DataType.Name
        End If

    End Function

    ''' <summary>
    ''' Maps type names from several vocabularies to .NET types for new columns. Any name not
    ''' listed, including a misspelling or an empty string, falls back to String.
    ''' </summary>
    Function GetTypeByName(ByVal sTypeName As String) As Type
        Dim tResult As Type

        Select Case sTypeName
            Case "String"
                tResult = GetType(String)
            Case "DateTime", "Date"
                tResult = GetType(DateTime)
            Case "Boolean"
                tResult = GetType([Boolean])
            ' The integer names listed here give Int32; the 64-bit names below give Int64.
            Case "Int16", "Int32", "Integer", "SmallInt", "TinyInt"
                tResult = GetType(Int32)
            Case "Int64", "Long", "BigInt"
                tResult = GetType(Int64)
            Case "Single"
                tResult = GetType(Single)
            Case "Double", "Float", "Real", "Numeric"
                tResult = GetType(Double)
            Case "Decimal"
                tResult = GetType([Decimal])
            Case "Byte[]", "Byte()"
                tResult = GetType(Byte())
            Case Else
                tResult = GetType(String)
        End Select

        GetTypeByName = tResult
    End Function

    ''' <summary>
    ''' Builds SQL column-definition text, but only for MS Access, and there only for an ID key or
    ''' string types; every other case returns an empty string. ID becomes an AutoIncrement primary
    ''' key while bIDAsAutoIncrement is on. Strings with lDefinedSize over 255 become LONGTEXT, and
    ''' all others TEXT(255) whatever their smaller size, both with an empty-string default.
    ''' </summary>
    Function GetFieldDefinition(sDBMS As String, ByVal sField As String, _
            ByVal sFieldType As String, _
            Optional ByVal bIDAsAutoIncrement As Boolean = True, _
            Optional ByVal sDbTable As String = "", Optional ByVal bWithFieldName As Boolean = True, _
            Optional lDefinedSize As Integer = 0) As String
        Dim sResult As String = ""

        If sDBMS = "MS Access" Then
            If sField = "ID" And bIDAsAutoIncrement Then
                sResult = "AutoIncrement CONSTRAINT PrimaryKey PRIMARY KEY"
            Else
                Select Case UCase(sFieldType)
                    Case "STRING"
                        If lDefinedSize > 255 Then
                            sResult = "LONGTEXT WITH COMP NOT NULL DEFAULT """ & """"
                        Else
                            sResult = "TEXT(255) WITH COMP NOT NULL DEFAULT """ & """"
                        End If
                    Case "LONGTEXT"
                        sResult = "LONGTEXT WITH COMP NOT NULL DEFAULT """ & """"
                    Case Else
                End Select
            End If
        Else
        End If

        ' Without the field name, BeforeSubstr keeps only the text before the first space, such as
        ' TEXT(255) or AutoIncrement. With it, the name passed through Brackets is put in front of
        ' a non-empty definition.
        If Not bWithFieldName Then
            sResult = BeforeSubstr(sResult, " ")
        End If

        If sResult > "" And bWithFieldName Then
            sResult = Brackets(sField) & " " & sResult
        End If

        GetFieldDefinition = sResult

    End Function

    ''' <summary>
    ''' True only for the exact name String and the listed numeric codes; every other name,
    ''' including Char, gives False.
    ''' </summary>
    Function StringFieldType(ByVal sFieldType As String) As Boolean
        Select Case sFieldType
            Case "String", "130", "200", "201", "202", "203"
                StringFieldType = True
        End Select
    End Function

    Public Function NumericFieldType(ByVal sFieldType As String,
                                     Optional bIncludeBoolean As Boolean = False,
                                     Optional ByVal bIncludeDateTime As Boolean = False,
                                     Optional ByRef bFractional_out As Boolean = False) As Boolean
        ' Numeric codes are translated into names by TranslateFieldTypeInEng first, so both forms
        ' are accepted.
        If IsNumeric(sFieldType) Then sFieldType = TranslateFieldTypeInEng(sFieldType)
        Select Case sFieldType
            Case "String"
                NumericFieldType = False
            Case "Int16", "Int32", "Int64", "Integer", "Long", "BigInt", _
                 "SmallInt", "TinyInt"
                NumericFieldType = True
            ' Fractional types also set bFractional_out, which is only ever set to True here, so a
            ' caller must start it at False to rely on it.
            Case "Currency", "Double", "Single", "Decimal", "Numeric"
                NumericFieldType = True
                bFractional_out = True
            ' Booleans and dates count as numeric only on request, and NumericOrDateFieldType asks
            ' for both. Names not listed, such as UInt32, Byte or the unsigned names
            ' IntNumericFieldType accepts, give False.
            Case "Boolean"
                If bIncludeBoolean Then NumericFieldType = True
            Case "DateTime", "Date", "DBTimeStamp"
                If bIncludeDateTime Then NumericFieldType = True
            Case "Byte[]", "Byte()"
                NumericFieldType = False
            Case Else
                Debug.Assert(True)
        End Select
    End Function

    Function BooleanFieldType(ByVal sFieldType As String) As Boolean
        BooleanFieldType = (sFieldType = "Boolean")
    End Function

    ''' <summary>
    ''' Unlike the nearby predicates, this one does not translate numeric codes, so only names
    ''' match; it also accepts the unsigned names.
    ''' </summary>
    Function IntNumericFieldType(ByVal sFieldType As String) As Boolean
        Select Case sFieldType
            Case "Int16", "Int32", "Int64", "Integer", "Long", "BigInt", "SmallInt", "TinyInt"
                IntNumericFieldType = True
            Case "UnsignedInt", "UnsignedBigInt", "UnsignedSmallInt", "UnsignedTinyInt"
                IntNumericFieldType = True
            Case Else
                IntNumericFieldType = False
        End Select
    End Function

    ''' <summary>
    ''' Decimal and Numeric count here but not in FractionalNumericFieldTypeByTypeName, which knows
    ''' only Double, Single and Currency; GetColumnText uses this one.
    ''' </summary>
    Function FractionalNumericFieldType(ByVal sFieldType As String) As Boolean
        If IsNumeric(sFieldType) Then sFieldType = TranslateFieldTypeInEng(sFieldType)
        Select Case sFieldType
            Case "Double", "Single", "Currency", "Decimal", "Numeric"
                FractionalNumericFieldType = True
        End Select

    End Function

    Public Function NumericOrDateFieldType(ByVal sFieldType As String) As Boolean
        NumericOrDateFieldType = NumericFieldType(sFieldType, True, True)
    End Function

    ''' <summary>
    ''' Empty text is rejected before translation. After TranslateFieldTypeInEng the names DateTime,
    ''' Date and DBTimeStamp match, and the two listed codes are also accepted as given.
    ''' </summary>
    Function DateTimeFieldType(ByVal sFieldType As String) As Boolean
        If sFieldType = "" Then Return False
        If IsNumeric(sFieldType) Then sFieldType = TranslateFieldTypeInEng(sFieldType)
        If sFieldType = "DateTime" Or sFieldType = "Date" Or sFieldType = "DBTimeStamp" Then
            DateTimeFieldType = True
        ElseIf sFieldType = "7" Or sFieldType = "135" Then
            DateTimeFieldType = True
            Debug.Assert(True)
        End If

    End Function

    ''' <summary>
    ''' Gives a display format for a type: empty for integers, Standard for fractional numbers, and
    ''' Да/Нет for booleans. Dates get dd.MM.yyyy, with HH:mm added when the upper-cased name
    ''' contains TIME, so StartTime gets dd.MM.yyyy HH:mm. Unlisted types give an empty string.
    ''' </summary>
    Function GetFieldFormatByFieldType(ByVal sFieldType As String, _
            ByVal sField As String) As String
        Dim sResult As String = ""

        If IsNumeric(sFieldType) Then sFieldType = TranslateFieldTypeInEng(sFieldType)
        Select Case sFieldType
            Case "Int16", "Int32", "Int64", "Integer", "Long", "BigInt", _
                "SmallInt", "TinyInt"
                sResult = ""
            Case "Currency", "Double", "Single", "Decimal", "Numeric"
                sResult = "Standard"
            Case "Boolean"
                sResult = "Да/Нет"
            Case "DateTime", "Date", "DBTimeStamp"
                If UCase(sField) Like "*TIME*" Then
                    sResult = "dd.MM.yyyy HH:mm"
                Else
                    sResult = "dd.MM.yyyy"
                End If
            Case Else
                Debug.Assert(True)
        End Select

        GetFieldFormatByFieldType = sResult
    End Function

    ''' <summary>
    ''' Every column is String, named from sFields split on single spaces. The first row's value
    ''' count decides how many columns are added, so sFields must hold at least that many names or
    ''' an index error is thrown. Each row, the first included, is added through Rows.Add with a
    ''' string array: more values than columns throw, and fewer leave the rest DBNull. The default
    ''' row delimiter is vbCrLf, and empty text gives a table with no columns.
    ''' </summary>
    Function BuildDataTableByFullString(ByVal sFullString As String, Optional ByVal sRowDelim As String = vbCrLf, _
            Optional ByVal sColDelim As String = "|", Optional ByVal sTableName As String = "", _
            Optional ByVal sFields As String = "") As Data.DataTable

        Dim dtA As New Data.DataTable
        Dim arrFields() As String
        Dim arrFullStringValues() As String
        Dim arrColValues() As String
        Dim i As Integer
        Dim j As Integer

        dtA.TableName = IIf(sTableName > "", sTableName, "Table1")

        If sFullString > "" Then
            arrFields = Split(sFields, " ")
            arrFullStringValues = Split(sFullString, sRowDelim)

            For i = 0 To UBound(arrFullStringValues)
                arrColValues = Split(arrFullStringValues(i), sColDelim)

                If i = 0 Then
                    For j = 0 To UBound(arrColValues)
                        dtA.Columns.Add(arrFields(j), GetType(String))
                    Next
                End If
                dtA.Rows.Add(arrColValues)
            Next
        End If

        BuildDataTableByFullString = dtA
    End Function

    ''' <summary>
    ''' Rules are tested in the order written, so the first rule that fits wins: StartDateID
    ''' contains ID and becomes Integer before the Date rule is reached, and WidthDate is Integer
    ''' through Width*.
    ''' </summary>
    Function GuessFieldTypeByFieldName(ByVal sField As String, _
            Optional ByVal sValue As String = "") As String
        Dim sResult As String = ""

        If sField Like "*ID*" Or sField Like "Width*" Or sField = "Order" _
                    Or sField = "OrderNumber" Or sField = "Ordinal" Then
            sResult = "Integer"
        ElseIf sField Like "*Date*" Or sField Like "*Time*" Then
            sResult = "DateTime"
        ElseIf sField = "Field2" Then
            sResult = "String"
        ElseIf sField = "Value" Or sField = "Sql" Then
            sResult = "String"
        ElseIf sField = "Command" Or sField = "Parameter" Or _
                sField = "Condition" Or sField = "Confirm" Then
            sResult = "String"
        ElseIf sField Like "*Field" Or sField Like "Field#" Or _
                sField = "Conj" Or sField = "Op" Or sField = "LeftBracket" _
                Or sField = "RightBracket" Or sField = "BackColor" _
                Or sField = "ForeColor" Or sField = "Template" Or sField = "File" _
                Or sField = "FileFormula" Or sField = "AddCondition" Then
            sResult = "String"
        ElseIf sField Like "*Table" Or sField = "Do" Or sField = "ShowFields" _
                    Or sField = "Action" Or sField Like "Param#*" Then
            sResult = "String"
        ElseIf sField Like "*Name" Or sField Like "*Caption" Or sField = "RelationType" _
                    Or sField = "Color" Or sField = "GroupOperation" Or sField = "Level" _
                    Or sField = "Sort" Or sField = "Permission" Or sField = "Visibility" Or _
                    sField = "Property" Then
            sResult = "String"
        ElseIf sField = "SortDir" Or sField = "DataFrom" Or sField = "When" Or sField = "OperationType" Or sField = "MyFieldType" Then
            sResult = "String"
        ElseIf sField = "TurnOn" Or sField = "Visible" Or sField = "Enabled" Or sField = "Merge" Or sField = "ReadOnly" Or _
             sField = "OpenAfter" Then
            sResult = "Boolean"
        End If

        ' Only when no name rule applied does the sample value decide. One of the listed yes/no
        ' words gives Boolean, numeric text gives Double with a comma or dot and Integer without,
        ' and date text gives DateTime. Everything else ends as String, and
        ' GetDataTableByFullString passes no value, so for it unknown names are always String.
        If sResult = "" Then
            If sValue > "" Then
                If sValue = "True" Or sValue = "False" Or sValue = "Да" Or sValue = "Нет" _
                        Or sValue = "Yes" Or sValue = "No" Then
                    sResult = "Boolean"
                ElseIf IsNumeric(sValue) Then
                    If ContainsAny(sValue, True, ",", ".") Then
                        sResult = "Double"
                    Else
                        sResult = "Integer"
                    End If
                ElseIf IsDate(sValue) Then
                    sResult = "DateTime"
                End If
            End If
        End If

        If sResult = "" Then sResult = "String"

        GuessFieldTypeByFieldName = sResult
    End Function

    ''' <summary>
    ''' Returns the row count, or 0 for a Nothing table or one without columns.
    ''' </summary>
    Function MyRecordCount(ByRef dtA As Data.DataTable) As Integer
        If Not (dtA Is Nothing) Then
            If dtA.Columns.Count > 0 Then
                MyRecordCount = dtA.Rows.Count
            End If
        End If
    End Function

    ''' <summary>
    ''' Lists the non-empty values of one column, one per line, joined by vbCr; sField may be a
    ''' column position written as digits. Each value is cut to 255 characters. bOnlyUnique compares
    ''' only with the previous non-empty value, so only runs collapse: A, A, B, A gives A, B, A.
    ''' bAddKeyField appends the first column in parentheses, as in Alpha (ID=5).
    ''' </summary>
    Public Function GetAllRecordsString(ByRef dtA As DataTable, ByVal sField As String, _
              Optional ByVal iRecordsLimit As Integer = 1000, _
                Optional ByVal bOnlyUnique As Boolean = False, Optional ByVal bAddKeyField As Boolean = False) As String
        Dim i As Integer
        Dim sValue As String
        Dim sPrevValue As String = ""
        Dim sKeyValue As String
        Dim sKeyField As String
        Dim sResult As String = ""
        Dim sFullValue As String = ""
        Dim iCurrentNumber As Integer

        ' The first column supplies the key shown with bAddKeyField.
        If DataTableIsOpen(dtA) Then
            sKeyField = dtA.Columns(0).ColumnName
            If IsNumeric(sField) Then
                sField = dtA.Columns(CInt(sField)).ColumnName
            End If
            For i = 0 To dtA.Rows.Count - 1
                sValue = ""
                sKeyValue = ""
                sFullValue = ""

                ' The counter includes rows with empty values and is tested before the row is
                ' read, so a limit of 1000 examines up to 1001 rows.
                If iCurrentNumber > iRecordsLimit Then
                    Exit For
                End If
                sValue = Left(dtA.Rows(i)(sField).ToString, 255)
                If sValue > "" Then
                    If sValue <> sPrevValue Or bOnlyUnique = False Then
                        sKeyValue = dtA.Rows(i)(sKeyField).ToString
                        sFullValue = sValue & IIf(bAddKeyField, " (" & sKeyField & "=" & sKeyValue & ")", "")
                        sResult = sResult & IIf(sResult > "", vbCr, "") & sFullValue
                    End If
                    sPrevValue = sValue
                End If
                iCurrentNumber = iCurrentNumber + 1
            Next
        End If

        GetAllRecordsString = sResult
    End Function

    ''' <summary>
    ''' Moves row iRowIndex up one place by copying it into a new row, removing the original and
    ''' inserting the copy at the previous index; the row above shifts down by itself. Rows.RemoveAt
    ''' drops the original instead of marking it Deleted, and the copy is a new Added row, so a
    ''' DataAdapter sees an insert, not an update. An index of 0 or less returns Nothing; otherwise
    ''' the same table is returned.
    ''' </summary>
    Public Function MoveRecordUp(ByRef dtA As DataTable, ByVal iRowIndex As Integer, _
        Optional ByVal sRenumberField As String = "") As DataTable
        Dim drNew As Data.DataRow
        Dim drPrev As Data.DataRow
        Dim iPrevIndex As Integer
        Dim vValue As Object
        Dim sField As String
        Dim sFieldType As String
        Dim sNewNumber As String
        Dim sOldNumber As String
        Dim sNumber As String

        sOldNumber = ""
        sNewNumber = ""

        If iRowIndex > 0 Then
            iPrevIndex = iRowIndex - 1
            If iPrevIndex >= 0 Then

                drNew = dtA.NewRow
                For i As Integer = 0 To dtA.Columns.Count - 1
                    sField = ""
                    vValue = Nothing
                    sFieldType = ""
                    sField = dtA.Columns(i).ColumnName
                    sFieldType = dtA.Columns(i).DataType.Name
                    vValue = dtA.Rows(iRowIndex)(sField)

                    ' For sRenumberField, the moving row's first integer is compared with the row
                    ' above. If their text matches after RemoveNumbers and the numbers differ by
                    ' exactly one, the moving row takes the lower number, never 0. With Step 1 and
                    ' Step 2, moving Step 2 up leaves Step 1 on top and Step 2 below, the other
                    ' row being fixed after the move.
                    If sField = sRenumberField Then
                        If StringFieldType(sFieldType) Then
                            sOldNumber = GetFirstIntegerNumber(vValue)
                        ElseIf NumericFieldType(sFieldType) Then
                            sOldNumber = CStr(vValue)
                        End If

                        If sOldNumber > "" Then
                            drPrev = dtA.Rows(iRowIndex - 1)
                            If RemoveNumbers(vValue) = RemoveNumbers(drPrev(sRenumberField)) Then
                                sNumber = GetFirstIntegerNumber(drPrev(sRenumberField))
                                If sNumber > "" Then
                                    If Val(sOldNumber) - Val(sNumber) = 1 Then
                                        sNewNumber = Val(sOldNumber) - 1
                                        If Not sNewNumber = "0" Then
                                            vValue = Replace(vValue, sOldNumber, sNewNumber)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    drNew(sField) = vValue
                Next
                dtA.Rows.RemoveAt(iRowIndex)
                dtA.Rows.InsertAt(drNew, iPrevIndex)

                ''Теперь возвращаем второму рекорду его предыдущее значение
                If sOldNumber > "" And sNewNumber > "" Then
                    ' The former upper row, now one place below, gets its first integer raised by
                    ' one, and only when the moving row was renumbered.
                    vValue = dtA.Rows(iPrevIndex + 1)(sRenumberField)
                    sOldNumber = GetFirstIntegerNumber(vValue)
                    sNewNumber = Val(sOldNumber) + 1
                    vValue = Replace(vValue, sOldNumber, sNewNumber)
                    dtA.Rows(iPrevIndex + 1)(sRenumberField) = vValue
                End If

            End If

            Return dtA

        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Works like MoveRecordUp, but the copy is inserted after the row that followed it. The last
    ''' row, a negative index, or one past the end returns Nothing.
    ''' </summary>
    Public Function MoveRecordDown(ByRef dtA As DataTable, ByVal iRowIndex As Integer, _
       Optional ByVal sRenumberField As String = "") As DataTable
        Dim drNew As Data.DataRow
        Dim drNext As Data.DataRow
        Dim iNextIndex As Integer
        Dim vValue As Object
        Dim sField As String
        Dim sFieldType As String
        Dim sNewNumber As String
        Dim sOldNumber As String
        Dim sNumber As String

        sOldNumber = ""
        sNewNumber = ""

        If iRowIndex >= 0 And iRowIndex < dtA.Rows.Count - 1 Then
            iNextIndex = iRowIndex + 1
            If iNextIndex >= 0 And iNextIndex < dtA.Rows.Count Then

                drNew = dtA.NewRow
                For i As Integer = 0 To dtA.Columns.Count - 1
                    sField = ""
                    vValue = Nothing
                    sFieldType = ""
                    sField = dtA.Columns(i).ColumnName
                    sFieldType = dtA.Columns(i).DataType.Name
                    vValue = dtA.Rows(iRowIndex)(sField)

                    If sField = sRenumberField Then
                        If StringFieldType(sFieldType) Then
                            sOldNumber = GetFirstIntegerNumber(vValue)
                        ElseIf NumericFieldType(sFieldType) Then
                            sOldNumber = CStr(vValue)
                        End If

                        If sOldNumber > "" Then
                            drNext = dtA.Rows(iRowIndex + 1)
                            If RemoveNumbers(vValue) = RemoveNumbers(drNext(sRenumberField)) Then
                                sNumber = GetFirstIntegerNumber(drNext(sRenumberField))
                                If sNumber > "" Then
                                    ' Renumbering applies when the row below holds the next number
                                    ' with the same surrounding text. The moving row takes that
                                    ' number, and the row now above it is lowered by one after the
                                    ' move, so moving Step 1 down still leaves Step 1 on top and
                                    ' Step 2 below.
                                    If Val(sNumber) - Val(sOldNumber) = 1 Then
                                        sNewNumber = Val(sOldNumber) + 1
                                        If Not sNewNumber = "0" Then
                                            vValue = Replace(vValue, sOldNumber, sNewNumber)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    drNew(sField) = vValue
                Next
                dtA.Rows.RemoveAt(iRowIndex)
                dtA.Rows.InsertAt(drNew, iNextIndex)

                ''Теперь возвращаем предыдущему рекорду его предыдущее значение
                If sOldNumber > "" And sNewNumber > "" Then
                    vValue = dtA.Rows(iNextIndex - 1)(sRenumberField)
                    sOldNumber = GetFirstIntegerNumber(vValue)
                    sNewNumber = Val(sOldNumber) - 1
                    vValue = Replace(vValue, sOldNumber, sNewNumber)
                    dtA.Rows(iNextIndex - 1)(sRenumberField) = vValue
                End If

            End If

            Return dtA

        Else

            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Turns a text value into a SQL literal chosen by sFieldType. The text NULL, and values
    ''' already wrapped in the quote character with no more than two of it, pass unchanged. Two last
    ''' rules apply to every result: ## becomes NULL, and NULL is swapped for sReplaceNullWith
    ''' unless that is NULL itself. Errors are skipped line by line.
    ''' </summary>
    Public Function Surround(ByVal sValue As String, ByVal sFieldType As String, _
             Optional ByVal sReplaceNullWith As String = "NULL", _
            Optional ByVal bDecimalSepToDot As Boolean = True, _
            Optional ByVal bBooleanToAbs As Boolean = True, _
            Optional ByVal sSurrCharQuoteOrDbl As String = "'", _
            Optional ByVal sCalledFrom As String = "", _
            Optional ByVal bMSSQLCurrent As Boolean = False) As String
        'Функция обрамляет величину sValue по виду её типа sFieldType
        On Error Resume Next
        Dim sResult As String

        If sValue = "" And sFieldType = "" Then
            Debug.Assert(Day(Now) = 10)
            Return ""
        End If

        If IsDBNull(sValue) Then
            Return ""
        End If

        If IsSurrounded(sValue, sSurrCharQuoteOrDbl, , True) Then
            Return sValue
        End If

        sResult = ""

        ' The boolean words get special handling only for Boolean columns; the same words in a
        ' String column are quoted like any other text.
        If sValue = "NULL" Then
            sResult = sValue
        ElseIf EqualsAny(sValue, "True", "False", "Да", "Нет") And sFieldType = "Boolean" Then
            sResult = CBoolPS(sValue)
        Else
            Select Case sFieldType
                Case "String"
                    sResult = Quotes(sValue, sSurrCharQuoteOrDbl, False, True, sCalledFrom)
                ' Dates are always quoted with a single quote, whatever sSurrCharQuoteOrDbl says.
                ' Text GetValid reduces to empty gives NULL, and 0 stays 0. Text with a
                ' digit-colon-digit time goes to AbsDateTimeFormat, exactly ten characters go to
                ' AbsDateFormat, and longer text goes to AbsDateTimeFormat. bMSSQLCurrent strips
                ' every hyphen from the result.
                Case "DateTime", "Date"
                    sSurrCharQuoteOrDbl = "'"
                    If GetValid(sValue) = "" Then
                        sResult = "NULL"
                    ElseIf GetValid(sValue) = "0" Then
                        sResult = "0"
                    ElseIf sValue Like "*#:#*" Then '' Если время есть - выбираем соответствующий формат
                        sResult = AbsDateTimeFormat(sValue, sSurrCharQuoteOrDbl)
                    ElseIf Len(sValue) = 10 Then '' Если была дата - выбираем соответствующий формат
                        sResult = AbsDateFormat(sValue, sSurrCharQuoteOrDbl)
                    ElseIf Len(sValue) > 10 Then '' Если была дата вместе с время - выбираем соответствующий формат
                        sResult = AbsDateTimeFormat(sValue, sSurrCharQuoteOrDbl)
                    ElseIf sValue Like "##.####" Then '' Если была дата без года
                        sResult = AbsDateTimeFormat(sValue, sSurrCharQuoteOrDbl)
                    ElseIf sValue Like "########" Then
                        sResult = AbsDateTimeFormat(sValue, sSurrCharQuoteOrDbl)
                    Else
                        Debug.Assert(Day(Now) = 7)
                        sResult = AbsDateFormat(sValue, sSurrCharQuoteOrDbl)
                    End If
                    If bMSSQLCurrent Then sResult = Replace(sResult, "-", "")
                ' Binary values give NULL when empty; anything else leaves an empty result, which
                ' the numeric fallback below does not touch, since Byte[] is not numeric.
                Case "Byte[]", "Byte()"
                    If sValue = "" Then
                        sResult = "NULL"
                    End If
                Case Else
                    ' Booleans: empty text gives 0; otherwise the value goes through CBoolPS, and
                    ' with bBooleanToAbs through MyAbs as well.
                    If sFieldType = "Boolean" Then
                        If sValue = "" Then
                            sResult = "0"
                        Else
                            sResult = CBoolPS(sValue)
                            If bBooleanToAbs Then sResult = MyAbs(sResult)
                        End If
                    ElseIf sFieldType = "Int16" Or sFieldType = "Int32" Or sFieldType = "Int64" _
                        Or sFieldType = "Integer" Or sFieldType = "Long" Or sFieldType = "BigInt" _
                        Or sFieldType = "SmallInt" Or sFieldType = "TinyInt" Then
                        sResult = GetValid(sValue)
                        ' Integers keep what BeforeNearestSubstr returns for a comma or a dot. A
                        ' non-numeric remainder is then mapped: empty to NULL, * to a quoted
                        ' literal, <ИНДЕКС> to 987654321, and anything else to its Val.
                        sResult = BeforeNearestSubstr(sValue, True, ",", ".")
                        If IsNumeric(sResult) Then
                            Debug.Assert(True)
                        Else
                            If sResult = "" Then
                                sResult = "NULL"
                            ElseIf sResult = "*" Then
                                sResult = Quotes(sResult, sSurrCharQuoteOrDbl, False, True, sCalledFrom)
                            ElseIf sResult = "<ИНДЕКС>" Then
                                sResult = "987654321"
                            Else
                                Debug.Assert(Day(Now) = 9)
                                sResult = Val(sResult)
                            End If
                        End If
                    ElseIf sFieldType = "Single" Or sFieldType = "Double" Or _
                            sFieldType = "Currency" Or sFieldType = "Decimal" Or _
                            sFieldType = "Numeric" Or sFieldType = "Float" Or sFieldType = "Real" Then
                        ' Fractional numbers: <ИНДЕКС> maps to 987654321. Numeric text, or text
                        ' MyCDbl can read, goes through ConvertFractionalNumberForSql when
                        ' bDecimalSepToDot is set, and anything else becomes NULL. MyReplaceSpaces
                        ' runs on every outcome.
                        sResult = GetValid(sValue)
                        If sResult = "<ИНДЕКС>" Then
                            sResult = "987654321"
                        Else
                            Dim sError As String
                            If IsNumeric(sResult) Then
                                If bDecimalSepToDot Then sResult = ConvertFractionalNumberForSql(sResult)
                            Else
                                sError = ""
                                If IsNumeric(MyCDbl(sResult, sError)) And Trim(sResult) > "" Then
                                    If bDecimalSepToDot Then sResult = ConvertFractionalNumberForSql(sResult)
                                Else
                                    Debug.Assert(sResult = "")
                                    sResult = "NULL"
                                End If
                            End If
                        End If
                        sResult = MyReplaceSpaces(sResult)
                    ElseIf sFieldType = "GUID" Then
                        sResult = Quotes(sValue, sSurrCharQuoteOrDbl, False, True, sCalledFrom)
                    Else
                        ' Unknown types keep numeric text bare and quote anything else; empty text
                        ' stays empty.
                        If sValue > "" Then
                            If IsNumeric(sValue) Then
                                sResult = sValue
                            Else
                                sResult = Quotes(sValue, sSurrCharQuoteOrDbl, False, True, sCalledFrom)
                            End If
                        Else
                            sResult = ""
                        End If
                    End If
            End Select

            ' An empty result for any type NumericFieldType accepts is turned into 0.
            If sResult = "" And NumericFieldType(sFieldType) Then
                sResult = "0"
            End If
        End If

        If sResult = "##" Then sResult = "NULL"

        If sResult = "NULL" And Not sReplaceNullWith = "NULL" Then
            sResult = sReplaceNullWith
        End If

        Surround = sResult

    End Function

    ''' <summary>
    ''' Returns the first column whose .NET type name equals sFieldType, such as Int32 or DateTime.
    ''' Skipping a Calc or ID column resets the result and the scan goes on, so the next suitable
    ''' column is returned, or an empty string if none follows.
    ''' </summary>
    Public Function GetFirstFieldOfType(dtA As DataTable, ByVal sFieldType As String, Optional ByVal bDoNotReturnCalc As Boolean = False, _
            Optional ByVal bDoNotReturnID As Boolean = False) As String
        If dtA Is Nothing Or sFieldType = "" Then Return ""

        Dim sField As String = ""
        Dim sCurrentFieldType As String
        Dim i As Integer

        For i = 0 To dtA.Columns.Count - 1
            sCurrentFieldType = dtA.Columns(i).DataType.Name
            If sCurrentFieldType = sFieldType Then
                sField = dtA.Columns(i).ColumnName
                If bDoNotReturnCalc And IsCalcField(sField) Then
                    sField = ""
                ElseIf bDoNotReturnID And sField = "ID" Then
                    sField = ""
                Else
                    Exit For
                End If
            End If
        Next

        Return sField
    End Function

    ''' <summary>
    ''' Joins the values of row r, default 0, with sColDelim. Byte[] columns are left out, and
    ''' booleans pass through MyAbs when bBooleanToAbs is set. bWithFields puts each column's name
    ''' and a colon before its value, as in Name:Bob|Age:5. An empty table, or one without columns,
    ''' gives an empty string.
    ''' </summary>
    Public Function GetRecordString(ByRef dtA As Data.DataTable, _
            Optional ByVal sColDelim As String = "|", _
            Optional ByVal bBooleanToAbs As Boolean = True, Optional r As Integer = 0, _
      Optional ByVal bWithFields As Boolean = False) As String
        On Error Resume Next
        Dim i As Integer
        Dim sField As String
        Dim sFieldType As String
        Dim OutValue As Object
        Dim sRecordString As String


        If Not DataTableIsOpen(dtA) Then Return ""
        If MyRecordCount(dtA) = 0 Then Return ""

        sRecordString = ""
        For i = 0 To dtA.Columns.Count - 1
            OutValue = Nothing
            sField = dtA.Columns(i).ColumnName
            sFieldType = dtA.Columns(i).DataType.Name
            If Not sFieldType = "Byte[]" Then
                OutValue = dtA.Rows(r)(sField)
                If sFieldType = "Boolean" And bBooleanToAbs Then OutValue = MyAbs(OutValue)
                If bWithFields Then
                    sRecordString = sRecordString & IIf(sRecordString > "", sColDelim, "") & _
                       sField & ":" & OutValue
                Else
                    sRecordString = sRecordString & IIf(sRecordString > "", sColDelim, "") & OutValue
                End If
            End If
        Next

        Return sRecordString
    End Function

    ''' <summary>
    ''' The first argument sets the mode for all. If it contains a colon, each argument is read as
    ''' Field:value, split with BeforeSubstr and AfterSubstr; otherwise values fill columns 0, 1, 2
    ''' in order. A plain first value that happens to contain a colon switches the whole call to
    ''' pair mode. Values are strings converted by the DataTable, and a failure throws before the
    ''' row is added.
    ''' </summary>
    Public Sub AddDataRow(ByRef dtA As DataTable, ByVal ParamArray a_sValuesOrPairs() As String)
        If dtA Is Nothing Then Exit Sub

        Dim drNew As DataRow = dtA.NewRow

        Dim i As Integer
        Dim bPairs As Boolean

        Dim sPair As String
        Dim sField As String
        Dim sValue As String

        For i = 0 To UBound(a_sValuesOrPairs)

            sPair = ""
            sField = ""
            sValue = ""

            sPair = a_sValuesOrPairs(i)
            If i = 0 Then
                bPairs = Contains(sPair, ":")
            End If

            If bPairs Then
                sField = BeforeSubstr(sPair, ":")
                sValue = AfterSubstr(sPair, ":")
            Else
                sField = dtA.Columns(i).ColumnName
                sValue = sPair
            End If
            drNew(sField) = sValue

        Next

        dtA.Rows.Add(drNew)

    End Sub

    ''' <summary>
    ''' Each argument is Name:Type, and the type goes through GetTypeByName, so an unknown or
    ''' missing type gives String. A name already in the table makes Columns.Add throw.
    ''' </summary>
    Public Sub AddColumns(ByRef dtA As DataTable, ByVal ParamArray a_sFieldAndTypesPairs() As String)
        If dtA Is Nothing Then Exit Sub

        Dim sPair As String
        Dim sColumn As String
        Dim sType As String
        Dim tType As Type

        For i As Integer = 0 To UBound(a_sFieldAndTypesPairs)
            sPair = ""
            sColumn = ""
            sType = ""

            sPair = a_sFieldAndTypesPairs(i)
            sColumn = BeforeSubstr(sPair, ":")
            sType = AfterSubstr(sPair, ":")

            tType = GetTypeByName(sType)

            dtA.Columns.Add(sColumn, tType)
        Next

    End Sub

    ''' <summary>
    ''' Copies each column's name and type, but not its values, constraints or caption. A name
    ''' already present makes Columns.Add fail, which On Error Resume Next skips, so existing
    ''' columns are kept and the loop goes on.
    ''' </summary>
    Public Sub AddColumnsByOtherDataTable(ByRef dtAddIn As Data.DataTable, ByRef dtBy As Data.DataTable)
        On Error Resume Next
        If dtAddIn Is Nothing Then Exit Sub
        If dtBy Is Nothing Then Exit Sub

        Dim i As Integer
        Dim sField As String
        Dim sFieldType As String
        Dim tFieldType As Type
        For i = 0 To dtBy.Columns.Count - 1
            sField = dtBy.Columns(i).ColumnName
            sFieldType = dtBy.Columns(i).DataType.Name
            tFieldType = dtBy.Columns(i).DataType
            dtAddIn.Columns.Add(sField, tFieldType)
        Next
    End Sub

    ''' <summary>
    ''' Adds the columns of drRow's table to dtAddIn and records their names joined by ;. A failing
    ''' Add for a name already present is skipped, but that name is still appended to sFields_out.
    ''' bAddValues then adds drRow.ItemArray as a new row. Its values go in by position, so they
    ''' line up with the new columns only when dtAddIn had no columns before.
    ''' </summary>
    Public Sub AddColumnsByDataRow(ByRef dtAddIn As Data.DataTable, ByRef drRow As Data.DataRow, _
                Optional ByVal bAddValues As Boolean = False, _
                Optional ByRef sFields_out As String = "")
        On Error Resume Next
        If dtAddIn Is Nothing Then Exit Sub
        If drRow Is Nothing Then Exit Sub

        sFields_out = ""

        Dim i As Integer
        Dim sField As String
        Dim sFieldType As String
        Dim tFieldType As Type
        For i = 0 To drRow.Table.Columns.Count - 1
            sField = drRow.Table.Columns(i).ColumnName
            sFieldType = drRow.Table.Columns(i).DataType.Name
            tFieldType = drRow.Table.Columns(i).DataType
            dtAddIn.Columns.Add(sField, tFieldType)
            sFields_out = sFields_out & IIf(sFields_out > "", ";", "") & sField
        Next

        If bAddValues Then
            dtAddIn.Rows.Add(drRow.ItemArray)
        End If

    End Sub

    ''' <summary>
    ''' Reads one cell of row iRow for display or SQL, by name, or by iColumnIndex when the name is
    ''' empty; bCount returns the row count instead. A DBNull becomes an empty string only with
    ''' bGetValid. ProcessEndings runs when sEndingType is set and bProcessEndings allows it.
    ''' </summary>
    Public Function GetColumnText(ByRef dtA As DataTable, Optional ByVal sField As String = "", _
                Optional ByVal iColumnIndex As Integer = -1, Optional ByVal bSurround As Boolean = False, _
                       Optional ByVal bGetValid As Boolean = False, Optional ByVal bBooleanToYesNo As Boolean = False, _
                       Optional ByVal sEndingType As String = "", _
                       Optional ByVal bFooterText As Boolean = False, Optional ByVal bCount As Boolean = False, _
                       Optional ByVal bRemoveNumberFormat As Boolean = False, _
                       Optional ByVal iRow As Integer = 0, Optional ByVal bProcessEndings As Boolean = True,
                       Optional ByVal sCurrencyLevel1 As String = "", _
                       Optional ByVal sCurrencyLevel2 As String = "",
                       Optional ByRef sFieldType_out As String = "") As Object
        Dim vRes As Object
        If dtA Is Nothing Then
            Return Nothing
        End If
        If dtA.Rows.Count = 0 Then
            Return Nothing
        End If
        vRes = Nothing

        If dtA Is Nothing Then
            Return Nothing
        End If
        If dtA.Rows.Count = 0 Then
            Return Nothing
        End If

        ' Nothing traps errors here, so an empty name with the default index of -1 throws.
        If sField = "" Then
            sField = dtA.Columns(iColumnIndex).ColumnName
        End If

        sFieldType_out = dtA.Columns(sField).DataType.Name

        If bFooterText Then
        ElseIf bCount Then
            vRes = dtA.Rows.Count
        Else
            If sEndingType > "" Then
                vRes = dtA.Rows(iRow)(sField)
            Else
                vRes = dtA.Rows(iRow)(sField)
            End If
        End If

        If IsDBNull(vRes) Then
            If bGetValid Then
                vRes = ""
            Else

            End If
        End If

        If sEndingType > "" And bProcessEndings Then vRes = ProcessEndings(vRes, sEndingType)

        ' Surround and the yes/no conversion exclude each other. Да/Нет applies only to Boolean
        ' columns, with empty text read as 0 first.
        If bSurround Then
            vRes = Surround(vRes, sFieldType_out)
        Else
            If bBooleanToYesNo Then
                If sFieldType_out = "Boolean" Then
                    vRes = IIf(CStr(vRes) = "", "0", vRes)
                    vRes = IIf(vRes, "Да", "Нет")
                End If
            End If
        End If

        ' Number formatting is removed only for types FractionalNumericFieldType accepts, with
        ' bRemoveNumberFormat set, and when ValueHasNumberFormat finds formatting.
        If FractionalNumericFieldType(sFieldType_out) Then
            If bRemoveNumberFormat Then
                If ValueHasNumberFormat(vRes) Then
                    vRes = RemoveNumberFormat(vRes)
                End If
            End If
        End If

        Return vRes
    End Function

    ''' <summary>
    ''' With a character given, a value counts as surrounded when it starts and ends with that
    ''' character. Without one, single quotes, then double quotes, then a pair of # around date text
    ''' are tried. The character count is returned, and with bSurrCharOnlyTwo more than two make the
    ''' answer False, so 'a'b' fails while 'ab' passes. The argument is ByVal, so the detected
    ''' character is not handed back. Blank text is never surrounded.
    ''' </summary>
    Public Function IsSurrounded(ByVal sValue As String, _
       Optional ByVal sSurrCharQuoteOrDbl_inout As String = "", _
       Optional ByRef lSurrCharCount_out As Integer = 0,
       Optional ByVal bSurrCharOnlyTwo As Boolean = False) As Boolean
        On Error Resume Next
        lSurrCharCount_out = 0
        If Trim(sValue) = "" Then Exit Function

        Dim bReturn As Boolean
        Dim sFirst As String = Left(sValue, 1)
        Dim sLast As String = Right(sValue, 1)

        If sSurrCharQuoteOrDbl_inout > "" Then
            bReturn = (sFirst = sSurrCharQuoteOrDbl_inout And sFirst = sLast)
        Else
            If sFirst = "'" And sLast = "'" Then
                bReturn = True
                sSurrCharQuoteOrDbl_inout = "'"
            ElseIf sFirst = """" And sLast = """" Then
                bReturn = True
                sSurrCharQuoteOrDbl_inout = """"
            ElseIf sFirst = "#" And sLast = "#" Then
                If SubstringCount(sValue, "#") = 2 Then
                    Dim sDateValue As String = Mid(sValue, 2, Len(sValue) - 2)
                    If IsDate(sDateValue) Then
                        bReturn = True
                        sSurrCharQuoteOrDbl_inout = "#"
                    End If
                End If
            End If
        End If

        If bReturn Then
            lSurrCharCount_out = SubstringCount(sValue, sSurrCharQuoteOrDbl_inout)
        End If
        If bSurrCharOnlyTwo Then
            If lSurrCharCount_out > 2 Then
                bReturn = False
            End If
        End If

        Return bReturn
    End Function

    ''' <summary>
    ''' Checks only the outer characters and that exactly two # occur; unlike IsSurrounded, it does
    ''' not test that the content is a date.
    ''' </summary>
    Public Function IsSurroundedWithSharps(ByVal sValue As String) As Boolean
        On Error Resume Next
        If Trim(sValue) = "" Then Exit Function

        Dim bReturn As Boolean
        Dim sFirst As String = Left(sValue, 1)
        Dim sLast As String = Right(sValue, 1)

        If sFirst = "#" And sLast = "#" Then
            If SubstringCount(sValue, "#") = 2 Then
                bReturn = True
            End If
        End If

        Return bReturn
    End Function

    ''' <summary>
    ''' Returns the row at a valid index, and Nothing for a Nothing table or any index outside 0 to
    ''' Rows.Count - 1.
    ''' </summary>
    Public Function GetDataRow(ByRef dtA As Data.DataTable, Optional ByVal iRowIndex As Integer = 0) As Data.DataRow
        On Error Resume Next
        If dtA Is Nothing Then Return Nothing

        GetDataRow = Nothing
        If iRowIndex >= 0 And iRowIndex < dtA.Rows.Count Then
            GetDataRow = dtA.Rows(iRowIndex)
        End If
    End Function

    ''' <summary>
    ''' Output keeps the input order and the same delimiter, and repeated entries stay repeated.
    ''' With columns Price, captioned Unit price, and Qty, the input Unit price;Qty gives Price;Qty.
    ''' </summary>
    Public Function GetFieldNamesByCaptions(ByRef dtA As Data.DataTable, ByVal sFieldCaptionsEnum As String, _
             Optional ByVal sDelim As String = ";") _
            As String
        On Error Resume Next
        If sFieldCaptionsEnum = "" Or dtA Is Nothing Then Return ""

        Dim arrCaptions() As String
        Dim sFieldNamesEnum As String = ""
        Dim dc As Data.DataColumn
        Dim i As Integer
        Dim sFieldCaption As String
        Dim sField As String

        arrCaptions = Split(sFieldCaptionsEnum, sDelim)
        For i = 0 To UBound(arrCaptions)
            dc = Nothing
            sFieldCaption = ""
            sField = ""

            sFieldCaption = arrCaptions(i)
            If ColumnExistsEx(dtA, sFieldCaption, dc) Then
                ' The name of the matched column is collected. The input may name a column
                ' either by name or by caption, and unknown entries are skipped silently.
                sField = dc.ColumnName
                sFieldNamesEnum = IIf(sFieldNamesEnum > "", sFieldNamesEnum & sDelim, "") & sField
            End If
        Next

        GetFieldNamesByCaptions = sFieldNamesEnum
    End Function

    ''' <summary>
    ''' Matches only Double, Single and Currency, by exact name.
    ''' </summary>
    Public Function FractionalNumericFieldTypeByTypeName(ByVal sTypeName As String) As Boolean
        Return (sTypeName = "Double") Or (sTypeName = "Single") Or (sTypeName = "Currency")
    End Function


    ''' <summary>
    ''' Returns the first entry that matches sPattern. The input may be a string array, a string
    ''' split on the delimiter GetDelim finds (default ;), or a DataTable, whose column names are
    ''' then searched. A matching entry that is empty does not end the search. Any other input type
    ''' gives an empty string.
    ''' </summary>
    Public Function GetFieldByPattern(ByRef vRecordsetOrArrayOrString As Object, ByVal bMatchCase As Boolean, _
                    ByVal sPattern As String) As String
        Dim arrRecords() As String
        Dim bIsArray As Boolean
        Dim dtA As Data.DataTable
        Dim i As Integer
        Dim sField As String
        Dim sValue As String
        Dim sDelim As String
        Dim sResult As String = ""
        Dim sVarType As String = TypeName(vRecordsetOrArrayOrString)

        bIsArray = IsArray(vRecordsetOrArrayOrString)
        If bIsArray Then arrRecords = vRecordsetOrArrayOrString
        If sVarType = "String" Then
            sDelim = GetDelim(vRecordsetOrArrayOrString, ";")
            arrRecords = Split(vRecordsetOrArrayOrString, sDelim)
            bIsArray = True
        End If

        If bIsArray Then
            For i = 0 To UBound(arrRecords)
                sValue = arrRecords(i)
                If LikesAny(sValue, bMatchCase, sPattern) Then
                    sResult = sValue
                    If sResult > "" Then
                        Exit For
                    End If
                End If
            Next
        ElseIf sVarType = "Recordset" Or sVarType = "DataTable" Then

            dtA = vRecordsetOrArrayOrString
            If DataTableIsOpen(dtA) Then

                For i = 0 To dtA.Columns.Count - 1
                    sField = dtA.Columns(i).ColumnName
                    If LikesAny(sField, bMatchCase, sPattern) Then
                        sResult = sField
                        Exit For
                    End If
                Next
            End If
        Else

        End If

        Return sResult

    End Function

    Public Function GetFieldByOneOfPatterns(dtA As DataTable, ByVal bMatchCase As Boolean, ByVal ParamArray a_sPatterns() As String) As String
        Dim i As Integer
        Dim j As Integer
        Dim sField As String

        Dim sResult As String = ""

        ' The first pattern that matches wins, and within it the first matching column.
        For i = 0 To UBound(a_sPatterns)
            For j = 0 To dtA.Columns.Count - 1
                sField = dtA.Columns(j).ColumnName
                If LikesAny(sField, bMatchCase, a_sPatterns(i)) Then
                    Return sField
                End If
            Next
        Next

        Return sResult
    End Function

    ''' <summary>
    ''' Unlike GetFieldByOneOfPatterns, the scan never stops, so the result is the last column
    ''' matched by the last pattern that matches anything. With columns StartDate, UserName, EndDate
    ''' and patterns *Date then *Name, this returns UserName, while GetFieldByOneOfPatterns returns
    ''' StartDate.
    ''' </summary>
    Public Function GetFieldByPatterns(dtA As DataTable, ByVal bMatchCase As Boolean, ByVal ParamArray a_sPatterns() As String) As String
        Dim i As Integer
        Dim j As Integer
        Dim sField As String

        Dim sResult As String = ""

        For i = 0 To UBound(a_sPatterns)
            For j = 0 To dtA.Columns.Count - 1
                sField = dtA.Columns(j).ColumnName
                If LikesAny(sField, bMatchCase, a_sPatterns(i)) Then
                    sResult = sField
                End If
            Next
        Next

        Return sResult
    End Function

    ''' <summary>
    ''' Only the first row is read. A column is included when sFieldsOrPattern is empty or *, when
    ''' SpecialCharPresent sees a pattern that matches its name under Like, or when its name is in a
    ''' list split on comma-space, comma or space. IsReplicaField columns are left out, and
    ''' bNotEmpty drops empty values, so a table with no rows gives an empty result. Entries are
    ''' label|value joined by ~, as in Name|Bob~Age|5, with booleans as Да or Нет.
    ''' </summary>
    Function GetOneRowString(dA As Data.DataTable, _
       Optional ByVal sFieldsOrPattern As String = "", _
       Optional ByVal bNotEmpty As Boolean = True, Optional ByVal bFieldCaptions As Boolean = True, _
       Optional ByVal sDbTable As String = "", _
     Optional ByVal sFieldsDelim As String = "~", Optional ByVal sCharAfterField As String = ":") As String
        ''' На основе рекорда записывает его данные с разделителями SFieldsDelim для передачи в БД.
        If dA Is Nothing Then
            GetOneRowString = ""
            Exit Function
        End If

        Dim i As Integer
        Dim bAdd As Boolean
        Dim sField As String
        Dim sFieldType As String
        Dim sFieldRu As String = ""
        Dim vValue As String
        Dim arrFields() As String
        Dim sReturn As String = ""
        Dim sDelim1 As String

        For i = 0 To dA.Columns.Count - 1
            sField = dA.Columns(i).ColumnName
            sFieldType = dA.Columns(i).DataType.Name
            If Not sFieldType = "LongVarBinary" And Not IsReplicaField(sField) Then
                bAdd = False
                vValue = ""
                If dA.Rows.Count > 0 Then vValue = GetValid(dA.Rows(0)(sField), , False)
                If sFieldsOrPattern = "" Or sFieldsOrPattern = "*" Then
                    bAdd = True
                Else
                    If SpecialCharPresent(sFieldsOrPattern) Then
                        bAdd = sField Like sFieldsOrPattern
                    Else
                        If Contains(sFieldsOrPattern, ", ") Then
                            sDelim1 = ", "
                        ElseIf Contains(sFieldsOrPattern, ",") Then
                            sDelim1 = ","
                        Else
                            sDelim1 = " "
                        End If
                        arrFields = Split(sFieldsOrPattern, sDelim1)

                        bAdd = ArrayContainsValue(arrFields, sField)
                    End If
                End If
                If bNotEmpty And vValue = "" Then bAdd = False
                If bAdd Then
                    If bFieldCaptions Then
                        sFieldRu = dA.Columns(i).Caption
                    Else
                        sFieldRu = sField
                    End If
                    If sFieldType = "Boolean" Then vValue = IIf(CBoolPS(vValue), "Да", "Нет")
                    sReturn = IIf(sReturn > "", sReturn & sFieldsDelim, "") & _
                                     sFieldRu & "|" & vValue
                End If
            End If
        Next

        GetOneRowString = sReturn

    End Function

    ''' <summary>
    ''' Expands placeholders in sExp using row 0 of dtA, the ASP.NET session and global constants.
    ''' The first pass handles &lt;Table&gt;.&lt;Field&gt; and the second handles &lt;Name&gt;. Each
    ''' pass looks at up to 1000 placeholders and stops when no further one is found. In both
    ''' passes, names starting with tbl or qdf, and MaxID, are left in place.
    ''' </summary>
    Public Function ReplaceSomethingInAngles(ByVal sExp As String, dtA As Data.DataTable, _
            Optional ByVal sReplaceNullWith As String = "NULL", Optional ByVal sOperation As String = "", _
                Optional ByVal sSurround As String = "") As Object
        On Error Resume Next
        If Trim(sExp) = "" Then
            Return ""
        End If

        Dim bFound As Boolean
        Dim i, iStart, iEnd, j As Integer
        Dim sExp1 As String = ""
        Dim sVar As String = ""
        Dim sTblFieldRecord As String
        Dim sField1 As String
        Dim sResult As String
        Dim sFieldType As String = ""
        Dim sDbTable As String = ""

        ' Заменяет в выражении sExp в угловых скобках <Поле табл.Запись> на конкретные величины

        sExp1 = sExp

        If dtA Is Nothing Then
            Debug.Assert(True)
        Else
            sDbTable = dtA.TableName
        End If

        ' Each >.< found is widened back to the preceding < and forward to the next >. Only
        ' placeholders naming dtA.TableName are replaced, by Surround's literal for the row-0
        ' value. A missing field gives 0, or the row's ID for names ending in ID, and placeholders
        ' for other tables stay as written.
        If Contains(sExp1, ">.<") Then
            iEnd = 0
            For i = 0 To 999
                bFound = False
                sVar = ""
                sResult = ""
                iEnd = InStr(iEnd + 1, sExp1, ">.<")
                If iEnd > 0 Then
                    sTblFieldRecord = Left(sExp1, iEnd)
                    iStart = InStrRev(sTblFieldRecord, "<")
                    j = InStr(iEnd + 2, sExp1, ">")
                    If iStart > 0 And j > iEnd Then
                        sVar = MyMid(sExp1, iStart, j)
                        sTblFieldRecord = RemoveAngles(BeforeDot(sVar))
                        sField1 = RemoveAngles(AfterDot(sVar))
                        If sVar > "" Then
                            If LikesAny(sVar, True, "tbl*", "qdf*", "MaxID") Then
                                Debug.Assert(True)
                            Else
                                If sTblFieldRecord = sDbTable Then
                                    If FieldExistsInDataTable(dtA, sField1, sFieldType) Then
                                        sResult = GetValid(dtA.Rows(0)(sField1))
                                        sResult = Surround(sResult, sFieldType, sReplaceNullWith)
                                        sExp1 = Replace(sExp1, sVar, sResult)
                                        bFound = True
                                    Else
                                        sResult = "0"
                                        If sField1 Like "*ID" Then
                                            sResult = GetValid(dtA.Rows(0)("ID"))
                                        End If

                                        sExp1 = Replace(sExp1, sVar, sResult)
                                        bFound = True
                                    End If
                                End If
                                If Not bFound Then
                                    Debug.Assert(Day(Now) = 13)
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

        '' Бывают выражения, относящиеся к глобальным переменным
        '' типа <ID> или <Lang.CatSelection> (где сочетание Lang. - это табл.поле таблицы GlobCons)
        If Replace(sExp1, "<>", "") Like "*<*?*>*" Then
            ' Reaching this pass means that, with every <> removed, some <...> text remained, so
            ' an expression whose only angle text is the <> operator skips it.
            iEnd = 0
            For i = 0 To 999
                bFound = False
                sVar = ""
                sResult = ""
                iEnd = InStr(iEnd + 1, sExp1, "<")
                If iEnd > 0 Then
                    j = GetClosingAnglesIn(sExp1, iEnd)
                    If j > iEnd Then

                        sVar = Mid(sExp1, iEnd + 1, j - iEnd - 1)

                        If sVar > "" Then
                            If LikesAny(sVar, True, "tbl*", "qdf*", "MaxID") Then
                                '' это выражение МаксИД табл.[] - подзапрос
                                Debug.Assert(True)
                            Else
                                ' A column of the table is tried first, and its value is
                                ' surrounded according to the column type.
                                If FieldExistsInDataTable(dtA, sVar, sFieldType) Then
                                    sResult = GetValid(dtA.Rows(0)(sVar))
                                    sResult = Surround(sResult, sFieldType, sReplaceNullWith)
                                    sExp1 = Replace(sExp1, "<" & sVar & ">", sResult)
                                    bFound = True
                                End If

                                '' выражение может быть глобальной переменной в Session
                                If Not bFound Then
                                    ' ID falls back to the session value LastID, then to the
                                    ' session key built from the session DbTable plus
                                    ' |KeyFieldValue. It counts as found only when its Val is
                                    ' above 0, and this path needs HttpContext.Current with a
                                    ' session.
                                    If sVar = "ID" Then
                                        sResult = HttpContext.Current.Session("LastID")
                                        If IsNothing(sResult) Then
                                            sDbTable = HttpContext.Current.Session("DbTable")
                                            sResult = HttpContext.Current.Session(sDbTable & "|KeyFieldValue")
                                        End If

                                        If Val(sResult) > 0 Then
                                            bFound = True
                                        End If
                                    End If
                                End If

                                If Not bFound Then

                                    ' Anything still unknown is looked up with
                                    ' GetGlobalConstantBySession, which also reports whether it
                                    ' found the name.
                                    sResult = GetGlobalConstantBySession(sVar, , bFound, , sFieldType)

                                End If

                                ' Session and global values are quoted unless numeric. Table
                                ' values were already replaced above, so this Replace finds
                                ' nothing more for them, and names found nowhere stay as
                                ' placeholders.
                                If bFound Then
                                    If IsNumeric(sResult) Then
                                        Debug.Assert(True)
                                    Else
                                        sResult = Quotes(sResult)
                                    End If
                                    sExp1 = Replace(sExp1, "<" & sVar & ">", sResult)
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

        ReplaceSomethingInAngles = sExp1

    End Function

    ''' <summary>
    ''' Converts WHERE text into filter records joined by ~, each holding conjunction, opening
    ''' parenthesis, field, operator, value and closing parenthesis after a leading 1. A condition
    ''' read as field Price, operator &gt; and value 10 with conjunction AND gives
    ''' 1|AND||Price|&gt;|10|.
    ''' </summary>
    Function GetFiltersByWhere(ByVal sWhere As String, ByVal sDbTable As String, _
            Optional ByVal bIgnoreParenthesis As Boolean = False) As String
        On Error Resume Next
        If sWhere = "" Then
            Return ""
        End If

        Dim arrFilters() As String
        Dim bParenthesis, bBrackets As Boolean
        Dim iFilter As Integer
        Dim sField As String
        Dim sValue1 As String
        Dim sValue2 As String
        Dim sOutStr As String
        Dim sConj As String
        Dim sOperation As String
        Dim sWhereFilter As String
        Dim sOnlyExp As String
        Dim sParenthesisBefore As String
        Dim sParenthesisAfter As String
        Dim bBetween As Boolean
        Dim sSecondValue, sSecondValue1 As String
        Dim sField2 As String
        Dim sField1 As String
        Dim sFilterPrevious As String


        ' The text is normalised and split into conditions by AND and OR before each piece is
        ' parsed, and a piece without a leading conjunction is treated as AND.
        sWhere = ArrangeExpression(sWhere)
        sWhere = SurroundEqualSignWithSpaces(sWhere)

        sWhereFilter = ""

        arrFilters = SplitExpressionByAndOr(sWhere)

        For iFilter = 0 To UBound(arrFilters)
            sOnlyExp = "" : sConj = "" : sParenthesisBefore = "" : sParenthesisAfter = "" : sField = ""
            sOperation = "" : sValue1 = "" : sOutStr = "" : sSecondValue1 = "" : sValue1 = ""
            bParenthesis = False : bBetween = False
            sFilterPrevious = ""

            sOnlyExp = arrFilters(iFilter)
            sConj = GetStartingConjunction(sOnlyExp)
            If sConj = "" Then sConj = "AND"

            sOnlyExp = Trim(RemoveStartSubstr(sOnlyExp, sConj))
            ' RemoveAllParentheses strips parentheses inside the piece, and a trailing ) that
            ' remains is kept as the closing column. IS is rewritten as = before the operator
            ' checks.
            sOnlyExp = RemoveAllParentheses(sOnlyExp)
            If Right(sOnlyExp, 1) = ")" Then
                sParenthesisAfter = ")"
                sOnlyExp = RemoveEndSubstr(sOnlyExp, ")")
            End If
            sOnlyExp = Trim(sOnlyExp)
            If ContainsAny(sOnlyExp, False, " IS ") Then
                Debug.Assert(Day(Now) = 14)
                sOnlyExp = Replace(sOnlyExp, " IS ", " = ")
            End If
            ' CHARINDEX(...) > 0 becomes a Contains filter on the first field inside the call,
            ' with the quoted text as its value.
            If Likes(sOnlyExp, "CHARINDEX(*) > 0", False) Then

                sField = GetStartingFieldInExp(AfterSubstr(sOnlyExp, "("))
                sOperation = "Contains"
                sValue1 = GetContentInQuotes(sOnlyExp)

            ElseIf ContainsAny(sOnlyExp, False, " NOT IN ") Then
                Debug.Assert(Day(Now) = 14)
                sOperation = "NOT IN"
                sField = GetStartingFieldInExp(sOnlyExp)
                sValue1 = AfterSubstr(sOnlyExp, " NOT IN ")
            ElseIf ContainsAny(sOnlyExp, False, " IS ") Then
                Debug.Assert(Day(Now) = 2)
            ElseIf ContainsAny(sOnlyExp, False, "BETWEEN ") Then
                ' Splitting on AND has cut BETWEEN x AND y in two, so the quoted value of this
                ' piece and that of the next form the range, and the next piece is consumed by
                ' advancing iFilter. The record is written here with the operator Между and the
                ' value x AND y, and clearing sField keeps the general path below from writing it
                ' again.
                sField = GetStartingFieldInExp(sOnlyExp)
                sSecondValue = GetContentInQuotes(sOnlyExp)
                If UBound(arrFilters) > iFilter Then
                    sFilterPrevious = arrFilters(iFilter + 1)
                    sValue2 = GetContentInQuotes(sFilterPrevious)
                    iFilter = iFilter + 1
                End If
                sOperation = IIf(True, "Между", "BETWEEN")
                sValue1 = ""
                sOutStr = "1|" & sConj & "|" & sParenthesisBefore & "|" & sField & "|" & sOperation & "|" & _
                    sSecondValue & " AND " & sValue2 & "|" & sParenthesisAfter
                sWhereFilter = IIf(sWhereFilter > "", sWhereFilter & "~", "") & sOutStr
                sField = ""
            End If

            ' The general path lets SearchForOperator return the operator, the left side and the
            ' value. A left side that calls a function IsKnownFunction accepts is unwrapped to its
            ' first field, and a Table.Field left side is reduced to the field part whatever the
            ' table.
            If sField = "" Then
                sOperation = SearchForOperator(sOnlyExp, sSecondValue1, sValue1)

                If ContainsParenthesis(sSecondValue1, "(", ")") Then
                    sField1 = BeforeSubstr(sSecondValue1, "(")

                    If IsKnownFunction(sField1) Then
                        sField = GetStartingFieldInExp(AfterSubstr(sSecondValue1, "("))
                    Else
                        Debug.Assert(Day(Now) = 2)
                    End If
                ElseIf Contains(sSecondValue1, ".") Then
                    sField2 = BeforeSubstr(sSecondValue1, ".")

                    If sField2 = sDbTable Then
                        sField = AfterSubstr(sSecondValue1, ".")
                    Else
                        Debug.Assert(Day(Now) = 14)
                        sField = AfterSubstr(sSecondValue1, ".")
                        If sField2 Like "[tq][bd][lf]*" Then
                            Debug.Assert(True)
                        Else
                            Debug.Assert(True)
                        End If
                    End If
                Else
                    sField = sSecondValue1
                End If
            End If
            ' Values pass through RemoveSurround with double quote, single quote and #.
            ' bIgnoreParenthesis blanks both parenthesis columns.
            If sField > "" Then
                sValue1 = RemoveSurround(sValue1, """", "'", "#")
                If bIgnoreParenthesis Then
                    sParenthesisBefore = ""
                    sParenthesisAfter = ""
                End If

                sOutStr = "1|" & sConj & "|" & sParenthesisBefore & "|" & sField & "|" & sOperation & "|" & _
                         sValue1 & "|" & sParenthesisAfter
                sWhereFilter = IIf(sWhereFilter > "", sWhereFilter & "~", "") & sOutStr

            End If
        Next

        GetFiltersByWhere = sWhereFilter
        Debug.Assert(Not Contains(sWhereFilter, " AND NULL"))

    End Function

    ''' <summary>
    ''' Only date types whose name ends in Date or DateCalc get dd.MM.yyyy. Every other field gets
    ''' an empty format, whatever sValue holds.
    ''' </summary>
    Function GuessFieldFormatByFieldName(ByVal sField As String, ByVal sFieldType As String, _
            Optional ByVal sValue As String = "") As String
        Dim sResult As String = ""

        If DateTimeFieldType(sFieldType) Then
            If LikesAny(sField, True, "*Date", "*DateCalc") Then
                sResult = "dd.MM.yyyy"
            Else
                Debug.Assert(True)
            End If
        End If

        Return sResult
    End Function

End Module
