' Looks up and stores user captions, field types, column order and row counts for database tables.
' Data comes from two places: a table description line, whose columns are split on COLD, and the
' tblSettings name/value table, read through ReadDbSetting and written through WriteDbSetting. In
' the table line, column 0 is a ";" list of fields, column 1 is a space-separated list of type
' codes and column 2 is a ";" list of captions, matched to the fields by position. Readers try the
' table line first, then a setting named like "table.field.Caption", and often fall back to the
' plain name. Writers change only settings, and can also write the same caption for the table that
' GetPairTable returns.
Imports IxbeVex
Imports System.Data.OleDb

Partial Public Class CDb
    '''======================================================Tbl - глобальные таблицы и макинструменты================================================

#Region "Tbl - глобальные таблицы и макинструменты"

    ''' <summary>
    ''' Reverse lookup in tblSettings: finds setting names whose value equals sSettingValue,
    ''' optionally narrowed by LIKE and NOT LIKE patterns, with single quotes doubled. With no match
    ''' it returns "". With one match it returns that name unchanged. With several, it keeps the
    ''' first name, in SettingName order, whose table part exists: the table itself when
    ''' bTableOrFieldExpected is set, otherwise the middle segment of a three-part name when that
    ''' field exists in the table.
    ''' </summary>
    Public Shared Function GetSettingNameByValue(ByVal sSettingValue As String, _
           Optional ByVal sSettingNameLike As String = "", _
           Optional ByVal sSettingNameNotLike As String = "", _
           Optional ByVal bTableOrFieldExpected As Boolean = False, _
           Optional ByRef Con As OleDbConnection = Nothing) As String
        Dim DSet As DataSet, sSettingName As String = ""
        Dim sSql As String = "SELECT * FROM tblSettings"
        sSql &= " WHERE SettingValue=" & Quotes(sSettingValue, "'", False, True, "", False)
        If sSettingNameLike > "" Then sSql &= " AND SettingName LIKE '" & Replace(sSettingNameLike, "'", "''") & "'"
        If sSettingNameNotLike > "" Then sSql &= " AND SettingName NOT LIKE '" & Replace(sSettingNameNotLike, "'", "''") & "'"
        sSql &= " ORDER BY SettingName"
        DSet = GetDataSetBySql(sSql, Con, Nothing, False, False, False, Nothing, "", "", False, "", False, True)
        If DSet.Tables(0).Rows.Count = 0 Then
            Return sSettingName
        End If
        Dim i As Integer, s As String, sTable As String, sField As String
        If DSet.Tables(0).Rows.Count = 1 Then
            ' A single match is returned as is, whether or not it names a table or field.
            sSettingName = DSet.Tables(0).Rows(0).Item(0)
            If sSettingName Like "tbl*.Caption" And SubstringCount(sSettingName, ".", False, Nothing) = 1 Then
                Dim sPairSettingName As String = "qdf" & Mid(sSettingName, 4)
                Dim iPos As Integer
                If DbTableExists(BeforeSubstr(sPairSettingName, ".", False, 1, True, True, False, iPos), False) Then
                End If
            End If
        Else
            Debug.Assert(DSet.Tables(0).Rows.Count < 4)
            For i = 0 To DSet.Tables(0).Rows.Count - 1
                s = DSet.Tables(0).Rows(i).Item(0)
                ' The pattern accepts names starting with q or t, then d or b, then f or l, such
                ' as "tblOrders.Amount.Caption" or "qdfOrders.Caption". The table part is the text
                ' before the first dot ("tblOrders").
                If s Like "[qt][db][fl]*" Then
                    sTable = BeforeSubstr(s, ".", False, 1, True, True, False, 0)
                    If DbTableExists(sTable, False) Then
                        If sSettingName = "" Then 'select the first found
                            If bTableOrFieldExpected Then
                                sSettingName = sTable
                            ElseIf s Like "[qt][db][fl]*.*.*" Then
                                sField = AfterAndBeforeSubstr(s, ".", ".", True, False, False, True, 1, "")
                                Dim sType As String = ""
                                If FieldExistsInDbTable(sTable, sField, "", sType) Then
                                    sSettingName = sField
                                End If
                            End If
                        End If
                    End If
                End If
            Next i
        End If
        Return sSettingName
    End Function
#End Region 'Tbl -

#Region "Пользовательские подписи на таблицы и поля - глобальные таблицы"

    ''' <summary>
    ''' Caption lookup order: the caption column of this table's row in DbTablesFullLine, then the
    ''' trimmed "table.Caption" setting, then, if requested, the table name itself. An empty table
    ''' name always gives "".
    ''' </summary>
    Public Shared Function GetTableCaption(ByVal sDbTable As String, Optional bReturnTableIfNotFound As Boolean = True) As String
        If sDbTable = "" Then Return ""
        Dim sTableCaption As String = ""
        Dim sDbTablesFullLine As String = DbTablesFullLine
        ' Rows are separated by ROWD and columns by COLD. Adding ROWD in front and COLD at the end
        ' lets the search string ROWD+name+COLD match the first and the last row too. Only a whole
        ' first column equal to the name matches, so "tblA" does not match "tblAB".
        Dim sDbTableFullLine As String = AfterAndBeforeSubstr(ROWD & sDbTablesFullLine & COLD, ROWD & sDbTable & COLD, ROWD, True, False, False, False, 1, "")
        Dim TableParams() As String
        TableParams = Split(sDbTableFullLine, COLD)
        ' Rows with fewer than four parts have no caption column, and the setting is tried
        ' instead.
        If UBound(TableParams) >= 3 Then
            sTableCaption = TableParams(3)
        End If
        ' A caption already present in DbTablesFullLine hides this setting, so a caption written
        ' by UpdateTableCaption is seen here only when that column is empty.
        If sTableCaption = "" Then sTableCaption = MyTrim(ReadDbSetting(sDbTable & ".Caption", "", Nothing, Nothing, False, False, False), " ")
        If sTableCaption = "" And bReturnTableIfNotFound Then sTableCaption = sDbTable
        Return sTableCaption
    End Function
    ''' <summary>
    ''' Stores the caption trimmed of spaces as the setting "table.Caption". The pair table, when
    ''' requested and when GetPairTable finds one, gets the same caption. DbTablesFullLine is left
    ''' as it is.
    ''' </summary>
    Public Shared Sub UpdateTableCaption(ByVal sDbTable As String, ByVal sTableCaption As String, _
                                  Optional ByVal bUpdatePairTable As Boolean = False)
        WriteDbSetting(sDbTable & ".Caption", MyTrim(sTableCaption, " "), "", 0)
        If bUpdatePairTable Then
            Dim sPairTable As String = GetPairTable(sDbTable, True)
            If sPairTable > "" Then
                WriteDbSetting(sPairTable & ".Caption", MyTrim(sTableCaption, " "), "", 0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Field caption lookup: the caption at the field's position in the table line, then the
    ''' "table.field.Caption" setting (not trimmed, unlike table captions), then, if requested, the
    ''' field name.
    ''' </summary>
    Public Shared Function GetFieldCaption(ByVal sDbTable As String, _
                                           ByVal sField As String, _
                                  Optional bReturnFieldIfNotFound As Boolean = True) As String
        ' An empty table or field skips every lookup, so the result is sField or "".
        If sDbTable = "" Or sField = "" Then Return IIf(bReturnFieldIfNotFound, sField, "")
        Dim sTableFullLine As String = GetTableLine(sDbTable)
        Dim sFieldCaption As String = ""
        If sTableFullLine > "" Then
            Dim TableProps() As String = Split(sTableFullLine, COLD)
            Dim sFieldsLine As String = TableProps(0)
            Dim sCaptionsLine As String = TableProps(2)
            Dim Fields() As String = Split(sFieldsLine, ";")
            Dim Captions() As String = Split(sCaptionsLine, ";")
            Dim i As Integer
            For i = 0 To UBound(Fields)
                If Fields(i) = sField Then
                    ' Captions are picked by the field's index, so the caption list must have an
                    ' entry for every field position.
                    sFieldCaption = Captions(i)
                    Exit For
                End If
            Next i
        End If
        If sFieldCaption = "" Then sFieldCaption = ReadDbSetting(sDbTable & "." & sField & ".Caption", "", Nothing, Nothing, False, False, False)
        If sFieldCaption = "" Then
            If bReturnFieldIfNotFound Then sFieldCaption = sField
        End If
        Return sFieldCaption
    End Function
    ''' <summary>
    ''' Writes the "table.field.Caption" setting. Unlike UpdateTableCaption, the pair table is
    ''' updated by default, and only when the field exists in that pair table.
    ''' </summary>
    Public Shared Sub UpdateFieldCaption(ByVal sDbTable As String, _
                                         ByVal sField As String, _
                                         ByVal sFieldCaption As String, _
                                Optional ByVal bUpdateInPairTable As Boolean = True)
        WriteDbSetting(sDbTable & "." & sField & ".Caption", sFieldCaption, "", 0)
        If bUpdateInPairTable Then
            Dim sPairTable As String = GetPairTable(sDbTable, True)
            If sPairTable > "" Then
                Dim sType As String = ""
                If FieldExistsInDbTable(sPairTable, sField, "", sType) Then
                    WriteDbSetting(sPairTable & "." & sField & ".Caption", sFieldCaption, "", 0)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Tries each table in sDbTablesLine in turn, using the delimiter GetDelim picks with ";" as
    ''' the default. The first non-empty caption wins. For "tblA;tblB", tblB is asked only when tblA
    ''' has neither a line caption nor a setting. Field-name fallback happens once, after all
    ''' tables.
    ''' </summary>
    Public Shared Function GetFieldCaptionByOneOfTable(ByVal sField As String, ByVal bReturnFieldIfNotFound As Boolean, ByVal sDbTablesLine As String) As String
        Dim sCaption As String = "", sDbTable As String, i As Integer
        Dim sDelim As String = GetDelim(sDbTablesLine, ";")
        Dim TableParams() As String = Split(sDbTablesLine, sDelim)
        For i = 0 To UBound(TableParams)
            sDbTable = TableParams(i)
            sCaption = GetFieldCaption(sDbTable, sField, False)
            If sCaption > "" Then Exit For
        Next i
        Return IIf(sCaption = "" And bReturnFieldIfNotFound, sField, sCaption)
    End Function

    ''' <summary>
    ''' Column order for a user or role. The setting "user.table.field.GridColOrder" holds
    ''' space-separated "field=n" pairs. Without that setting, the 1-based position of the field in
    ''' the table's field list is used. Empty table or field returns Nothing, which is 0 for
    ''' Integer.
    ''' </summary>
    Public Shared Function GetFieldOrderNumber(ByVal sUserIdOrRole As String, ByVal sDbTable As String, ByVal sField As String) As Integer
        If sDbTable = "" Or sField = "" Then Return Nothing
        Dim sSettingValue As String = ""
        Dim sSettingName As String = sUserIdOrRole & "." & sDbTable & "." & sField & ".GridColOrder"
        Dim r As String = ReadDbSetting(sSettingName, "", Settings, Nothing, False, False, False)
        Dim FieldsLine As String
        If r > "" Then
            ' Padding r with spaces lets " Name=" match the first pair and " " end the last one.
            ' For r = "ID=1 Name=2" and sField "Name" the value is "2".
            sSettingValue = AfterAndBeforeSubstr(" " & r & " ", " " & sField & "=", " ", True, False, False, True, 1, "")
        Else
            FieldsLine = GetFieldsLine(sDbTable, ";", False)
            sSettingValue = GetArrayElementIndex(Split(FieldsLine, ";"), sField, True, False) + 1
        End If
        Debug.Assert(IsNumeric(sSettingValue))
        ' Val turns text that is not a number into 0, so callers get 0 rather than an error.
        Return Val(sSettingValue)
    End Function

    '==================================FieldPropertiesInOtherTables=================================
    Public Shared Function GetFieldFormat(ByVal sDbTable As String, ByVal sField As String) As String
        ' The format is read from the "table.field.Format" setting and passed through
        ' TranslateFormatInEng before it is returned. Empty inputs give "".
        If sDbTable = "" Or sField = "" Then Return ""
        Dim s As String = ReadDbSetting(sDbTable & "." & sField & ".Format", "", Nothing, Nothing, False, False, False)
        s = IxbeVex.MLocalization.TranslateFormatInEng(s)
        Return s
    End Function
    ''' <summary>
    ''' Builds "field=caption|field=caption" from every "table.*.Caption" and "pairtable.*.Caption"
    ''' setting. Each field name is the text between the first two dots of the setting name. A field
    ''' captioned in both tables appears twice, in query order.
    ''' </summary>
    Public Shared Function GetFieldCaptions(ByVal sDbTable As String) As String
        If sDbTable = "" Then Return ""
        Dim DTab As DataTable
        Dim iLastRow As Integer, i As Integer
        Dim sSettingName As String
        Dim sFieldCaption As String
        Dim sResult As String = ""
        Dim sPairTable As String = GetPairTable(sDbTable, True)
        DTab = GetDataTableBySql("SELECT * FROM tblSettings" _
                              & " WHERE SettingName LIKE '" & Replace(sDbTable, "'", "''") & ".%.Caption'" & " OR SettingName LIKE '" & Replace(sPairTable, "'", "''") & ".%.Caption'", _
                              Nothing, Nothing, False, False, False, Nothing, "", "", "", 0)
        iLastRow = DTab.Rows.Count - 1
        For i = 0 To iLastRow
            sSettingName = ""
            sFieldCaption = ""
            sSettingName = DTab.Rows(i).Item(0)
            sSettingName = AfterAndBeforeSubstr(sSettingName, ".", ".", True, False, False, True, 1, "")
            sFieldCaption = DTab.Rows(i).Item(1)
            If sFieldCaption Like "*[A-z]*" And Not EqualsAny(sFieldCaption, "ID", "Email") Then
                Debug.Assert(True)
            End If
            sResult &= IIf(sResult > "", "|", "") & sSettingName & "=" & sFieldCaption
        Next
        Return sResult
    End Function
    ''' <summary>
    ''' Reverse of GetFieldCaption: first looks for a field whose caption equals sFieldCaption, then
    ''' for a field whose name equals it. The matching type code is returned through sFieldType_out
    ''' after TranslateFieldTypeInEng. If nothing matches, sFieldType_out is left unchanged.
    ''' </summary>
    Public Shared Function GetFieldByCaption(ByVal sDbTable As String, ByVal sFieldCaption As String, _
    Optional bReturnFieldCaptionIfNotFound As Boolean = True, _
    Optional ByRef sFieldType_out As String = "") As String
        If sDbTable = "" Or sFieldCaption = "" Then Return ""
        Dim sTableFullLine As String = GetTableLine(sDbTable), sFirstField = ""

        If sTableFullLine > "" Then

            Dim TableProps() As String = Split(sTableFullLine, COLD)
            Dim sFieldsLine As String = TableProps(0)
            Dim sFieldTypesLine As String = TableProps(1)
            Dim sCaptionsLine As String = TableProps(2)
            Dim Fields() As String = Split(sFieldsLine, ";")
            Dim Captions() As String = Split(sCaptionsLine, ";")
            ' Split with no delimiter splits on spaces, which matches the space-separated type
            ' column.
            Dim FieldTypes() As String = Split(sFieldTypesLine)
            Dim i As Integer
            For i = 0 To UBound(Fields)
                If (Captions(i)) = sFieldCaption Then
                    sFirstField = Fields(i)
                    sFieldType_out = IxbeVex.MLocalization.TranslateFieldTypeInEng(FieldTypes(i))
                    Exit For
                End If
            Next i

            If sFirstField = "" Then
                For i = 0 To UBound(Fields)
                    If Fields(i) = sFieldCaption Then
                        sFirstField = Fields(i)
                        sFieldType_out = IxbeVex.MLocalization.TranslateFieldTypeInEng(FieldTypes(i))
                        Exit For
                    End If
                Next i
            End If
        End If
        If sFirstField = "" Then
            If bReturnFieldCaptionIfNotFound Then sFirstField = sFieldCaption
        End If
        Return sFirstField
    End Function

#End Region '(Пользовательские подписи на таблицы и поля - глобальные таблицы)

#Region "Тип поля"
    ''' <summary>
    ''' Returns "ID" with type code "3" when the field list contains ID as a whole word. Otherwise
    ''' it returns the first listed field with its raw, untranslated type code. sFieldType_out is
    ''' cleared first, so a missing table yields "" for both.
    ''' </summary>
    Public Shared Function GetFirstFieldInDbTable(ByVal sDbTable As String, Optional ByRef sFieldType_out As String = "") As String
        Dim Fields() As String, FieldTypes() As String

        sFieldType_out = ""
        If sDbTable = "" Then Return ""
        Dim sTableFullLine As String = GetTableLine(sDbTable), sFirstField = ""
        If sTableFullLine > "" Then
            Dim sFieldsLine As String = BeforeSubstr(sTableFullLine, COLD, True, 1, True, True, False, 0)

            ' The boundary class excludes Latin and Cyrillic letters, digits and underscore, so
            ' "UserID" or "ID_2" do not count as ID.
            If ContainsWholeWord(sFieldsLine, "ID", False, "[!A-zА-я0-9_]", 0, "", "") Then
                sFirstField = "ID"
                sFieldType_out = "3" 'adInteger
            Else
                ' The text between the first and second COLD is the type column.
                Dim sFieldTypesLine As String = BeforeSubstr(AfterSubstr(sTableFullLine, COLD, True, 1, False, False, 1, 0), COLD, True, 1, True, True, False, 0)
                Fields = Split(sFieldsLine, ";")
                FieldTypes = Split(sFieldTypesLine, " ")
                Debug.Assert(UBound(FieldTypes) = UBound(Fields))
                sFirstField = Fields(0)
                sFieldType_out = FieldTypes(0)
            End If
        End If
        Return sFirstField
    End Function
    ''' <summary>
    ''' Returns the type code stored for the field in the table line. bTranslateToMyFieldType takes
    ''' precedence over bTranslateInEng, and either translation is applied only when the stored
    ''' value is numeric.
    ''' </summary>
    Public Shared Function GetFieldType(ByVal sDbTable As String, ByVal sField As String, _
                                        Optional ByVal bTranslateInEng As Boolean = False, _
                                        Optional ByVal bTranslateToMyFieldType As Boolean = False) As String
        If sDbTable = "" Or sField = "" Then Return ""
        Dim Fields() As String, FieldTypes() As String, i As Integer
        Dim sTableFullLine As String = GetTableLine(sDbTable), sFieldType = ""
        If sTableFullLine > "" Then
            Dim sFieldsLine As String = BeforeSubstr(sTableFullLine, COLD, True, 1, True, True, False, 0)
            Dim sFieldTypesLine As String = BeforeSubstr(AfterSubstr(sTableFullLine, COLD, True, 1, False, False, 1, 0), COLD, True, 1, True, True, False, 0)
            Fields = Split(sFieldsLine, ";")
            FieldTypes = Split(sFieldTypesLine, " ")
            Debug.Assert(UBound(FieldTypes) = UBound(Fields))
            For i = 0 To UBound(Fields)
                If Fields(i) = sField Then
                    sFieldType = FieldTypes(i)
                    Exit For
                End If
            Next i
        End If
        If sFieldType > "" Then
            If bTranslateToMyFieldType Then
                If IsNumeric(sFieldType) Then
                    sFieldType = IxbeVex.MLocalization.TranslateToMyFieldType(sFieldType, 0)
                End If
            ElseIf bTranslateInEng Then
                If IsNumeric(sFieldType) Then sFieldType = IxbeVex.MLocalization.TranslateFieldTypeInEng(Val(sFieldType))
            End If
        End If
        Return sFieldType
    End Function

    ''' <summary>
    ''' Numeric type of a field looked up across a ";" list of tables. The first table giving a code
    ''' above 0 wins; empty entries are skipped. GetFieldType is called without translation so that
    ''' Val sees the numeric code. If no table gives a type and sSql is provided, the table is found
    ''' from the SQL instead. Empty inputs return Nothing, which is 0.
    ''' </summary>
    Public Shared Function GetFieldTypeEx(ByVal sField As String, ByVal sDbTables As String, Optional ByVal sSql As String = "") As Integer
        If sField = "" Or sDbTables = "" Then Return Nothing
        Dim sTables() As String, i As Integer
        sTables = Split(sDbTables, ";")
        Dim sTable As String, iType As Integer
        For i = 0 To UBound(sTables)
            sTable = sTables(i)
            If sTable > "" Then
                iType = Val(GetFieldType(sTable, sField, False, False))
                If iType > 0 Then
                    Exit For
                End If
            End If
        Next i
        If iType = 0 And sSql > "" Then
            Dim sTableBySql As String = GetTableOfFieldBySql(sSql, sField, False, "")
            If sTableBySql > "" Then
                iType = Val(GetFieldType(sTableBySql, sField, False, False))
                Debug.Assert(iType > 0)
            End If
        End If
        Return iType
    End Function
    Public Shared Function GetFieldType2(ByVal sDbTable As String, Optional ByVal sField As String = "", Optional ByVal iFieldIndex As Integer = -1, _
                                         Optional ByVal bTranslateInEng As Boolean = True) As String
        ' And binds tighter than Or, so the call returns Nothing when the table is empty, or when
        ' both the field name and the index are missing. A field name, when given, takes
        ' precedence over the index.
        If sDbTable = "" Or sField = "" And iFieldIndex = -1 Then Return Nothing
        Dim DTab As DataTable, sFieldType As String = ""
        ' "WHERE 0 = 1" returns no rows but still fills in the column schema, so the result is a
        ' .NET type name such as "Int32" or "String".
        DTab = GetDataTableBySql("SELECT * FROM " & Brackets(sDbTable, "[", "]") & " WHERE 0 = 1", Nothing, Nothing, False, False, False, Nothing, "", "", "", 0)
        If Not DTab Is Nothing Then
            If sField > "" Then
                If FieldExistsInDataTable(DTab, sField, "", "") Then sFieldType = DTab.Columns(sField).DataType.Name
            ElseIf iFieldIndex > -1 Then
                sFieldType = DTab.Columns(iFieldIndex).DataType.Name
            End If
        End If
        If bTranslateInEng And sFieldType > "" AndAlso IsNumeric(sFieldType) Then
            sFieldType = IxbeVex.MLocalization.TranslateFieldTypeInEng(Val(sFieldType))
        End If
        Return sFieldType
    End Function
    ''' <summary>
    ''' Counts rows with SELECT COUNT(1), in the base table from GetBaseDbTable when bInBaseDbTable
    ''' is set. sWhere is inserted as raw SQL text. The last query, its count and its time are kept
    ''' in Static locals, shared by every caller.
    ''' </summary>
    Public Shared Function CountRecords(ByVal sDbTable As String,
                                 Optional ByVal sWhere As String = "",
                                 Optional ByVal bInBaseDbTable As Boolean = False,
                                 Optional ByVal bConsiderCaching As Boolean = True) As Integer
        Static sPrevSql As String, iPrevCnt As Integer, TimeLast As Single
        Dim iCnt As Integer, sBaseDbTable As String
        Dim sCountSql As String
        If bInBaseDbTable Then
            sBaseDbTable = GetBaseDbTable(sDbTable, "", "")
            sCountSql = "SELECT COUNT(1) FROM " & Brackets(sBaseDbTable, "[", "]") & IIf(sWhere > "", " WHERE " & sWhere, "")
        Else
            sCountSql = "SELECT COUNT(1) FROM " & Brackets(sDbTable, "[", "]") & IIf(sWhere > "", " WHERE " & sWhere, "")
        End If
        If bConsiderCaching Then
            'Разрешаем повторное использование приблизительно одного и того же запроса в течение секунды
            Dim cSeconds As Single = Timer - TimeLast
            ' Timer counts seconds since midnight. Example: the same SQL asked again 0.4 s later
            ' returns the stored count, and the reuse also resets TimeLast, so calls repeated
            ' within each second keep reusing it.
            If cSeconds <= 1 Then
                If sPrevSql = sCountSql Then
                    TimeLast = Timer
                    iCnt = iPrevCnt
                End If
            End If
        End If
        ' A cache miss leaves iCnt at 0, and so does a stored count of 0, so empty results are
        ' always queried again.
        If iCnt = 0 Then iCnt = ExecSqlQuery(sCountSql, Nothing, Nothing, 0, False, "", False, "", False, False, False, "", "", False)
        sPrevSql = sCountSql
        iPrevCnt = iCnt
        TimeLast = Timer
        Return iCnt
    End Function

#End Region '(Тип поля)

#Region "Настройки"

    Public Shared Sub SetUserLastLogoutTime(ByVal sUserIdOrRole As String)
        ' Only numeric IDs are updated, and only values IsNumeric accepts are placed directly into
        ' the WHERE clause. Role names are ignored. The current time is formatted as SQL by
        ' AbsDateTimeFormat.
        If IsNumeric(sUserIdOrRole) Then
            Dim sSql As String = "UPDATE tblUsers SET LastLogoutTime = " & IxbeVex.MSql.AbsDateTimeFormat(Now(), "", True, True, True, False) _
                               & " WHERE ID = " & sUserIdOrRole
            ExecSqlQuery(sSql, Nothing, Nothing, 0, False, "", False, "", False, True, False, "", "", False)
        End If
    End Sub

#End Region 'Настройки


End Class 'CDb
