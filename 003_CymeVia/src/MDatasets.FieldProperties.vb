' Attaches per-column settings to a DataTable and rewrites SQL fragments that name its fields.
' FillFieldsProperties handles one property name per call. It reads "Table.Field.Property" keys
' from dicSettings and applies formats, default values, lookup lists and captions. Columns with no
' key are queued, then resolved from a tblSettings query over related tables and saved back
' through CDb.WriteDbSetting. Formats, default definitions and validation rules are also placed in
' the web session under "Table.Field.Property" keys. The other functions split SELECT lists and
' turn bracketed field names into angle-bracket placeholders.
Imports System.Data.OleDb
Imports System.Web
Imports IxbeVex

Partial Public Module MDatasets

    ''' <summary>
    ''' Works on one property name (Format, DefaultValue, LookupsTableField, Caption or any other)
    ''' for every column of dtA. dicSettings2_out is filled only when it comes in as Nothing, so a
    ''' caller can pass the same dictionary on later calls and skip the query. Fields with no key in
    ''' dicSettings are resolved in the second pass, which also writes each value it finds back as a
    ''' setting under this table's own name.
    ''' </summary>
    Private Sub FillFieldsProperties(ByRef dtA As DataTable, _
                                     sProperty As String, _
                                     ByRef dicSettings As Dictionary(Of String, String), _
                                     ByRef dicSettings2_out As Dictionary(Of String, String), _
                                     Optional ByVal bDoCalcDefaultValues As Boolean = False, _
                                     Optional ByVal sLeftPanelFilters As String = "")
        Dim drA As DataRow = Nothing
        Dim col As DataColumn
        Dim sField As String
        Dim sPropName As String
        Dim sPropValue As String
        Dim sPropLocal As String
        Dim bFound As Boolean
        Dim sDefaultValueDef As String
        Dim sLookupsListTable As String
        Dim sFutureDefaultValue As String
        Dim sLookupsList As String
        Dim sWic As String
        Dim sDefValOverride As String
        Dim sFieldValue As String
        Dim sTableName As String
        Dim sFieldsCommaDelim As String
        Dim sWhere As String
        Dim sSelectedItem As String
        ' Holds field names, not tables. With iSelectedItem starting at -1, the first ReDim
        ' Preserve reuses slot 0, so the array ends with exactly iSelectedItem + 1 queued fields.
        Dim asDBTables(0) As String
        Dim sUseTables As String
        Dim sTableBASE As String
        Dim sTable1 As String
        Dim sTable2 As String
        Dim sValidationRool As String
        Dim sLookupsFieldType As String
        Dim sLookupsTableField As String
        Dim sLookupsTable As String
        Dim iSelectedItem As Integer
        Dim sFormat As String
        Dim i As Integer
        Dim j As Integer
        Dim iCnt As Integer
        Dim X As Integer
        sWhere = ""
        sUseTables = ""
        sTable1 = ""
        sTable2 = ""
        sValidationRool = ""
        sValidationRool = ""
        sDefValOverride = ""
        sDefaultValueDef = ""
        iSelectedItem = -1
        sSelectedItem = ""
        sLookupsList = ""
        If Not dtA Is Nothing Then
            If dtA.Rows.Count > 0 Then
                drA = dtA.Rows(0)
            End If
        End If
        sTableName = dtA.TableName
        sFieldsCommaDelim = GetFieldsLineByDataTable(dtA, " ")
        For i = 0 To dtA.Columns.Count - 1
            col = Nothing
            sField = ""
            sPropName = ""
            sPropLocal = ""
            sFutureDefaultValue = ""
            sPropValue = ""
            bFound = False
            sFormat = ""
            sLookupsTableField = ""
            sLookupsFieldType = ""
            sLookupsTable = ""
            sLookupsList = ""
            sValidationRool = ""
            sLookupsListTable = ""
            col = dtA.Columns(i)
            sField = col.ColumnName
            sFieldValue = dtA.Columns(i).DataType.Name
            '''''''''''''''''  Single Field Properties ''''''''''''''''''''''''''''''
            sPropName = sTableName & "." & sField & "." & sProperty
            If dicSettings.ContainsKey(sPropName) Then
                sPropValue = dicSettings(sPropName)
                '''''''Format'''
                If sProperty = "Format" Then
                    ' This key is the same as sPropName, so it yields sPropValue. When that is
                    ' empty, a format is guessed from the field name and the .NET type name of the
                    ' column.
                    sFormat = GetDicItem(dicSettings, sTableName & "." & sField & ".Format", "")
                    If sFormat = "" Then
                        sFormat = GuessFieldFormatByFieldName(sField, sFieldValue, sPropValue)
                    End If
                    If sFormat > "" Then
                        Debug.Assert(True)
                        HttpContext.Current.Session(sTableName & "." & sField & ".Format") = sFormat
                        WriteExtendedProperty(col, "Format", sFormat, False)
                    End If
                End If
                '''''''DefaultValue'''
                If sProperty = "DefaultValue" Then
                    ' The rule is looked up under this table first and then under its pair table
                    ' (GetPairTable with False). Only a non-empty rule is copied into the session.
                    If dicSettings.ContainsKey(sTableName & "." & sField & ".ValidationRool") Then
                        sValidationRool = GetDicItem(dicSettings, sTableName & "." & sField & ".ValidationRool", "")
                    ElseIf dicSettings.ContainsKey(CDb.GetPairTable(sTableName, False) & "." & sField & ".ValidationRool") Then
                        sValidationRool = GetDicItem(dicSettings, CDb.GetPairTable(sTableName, False) & "." & sField & ".ValidationRool", "")
                    End If
                    If sValidationRool > "" Then
                        HttpContext.Current.Session(sTableName & "." & sField & ".ValidationRool") = sValidationRool
                    End If 'sValidationRool > ""
                    If LikesAny(sField, False, "*Amount", "Amount*") Then
                        Debug.Assert(True)
                    End If
                    If LikesAny(sField, False, "AddTime") Then
                        Debug.Assert(True)
                    End If
                    If sPropValue > "" Then
                        ' The raw definition is kept as "DefaultValueDef" in the column and in the
                        ' session. sPropValue may then be replaced by the computed value, which is
                        ' what later becomes the "DefaultValue" extended property. Row index 0 is
                        ' passed as the context row.
                        sDefaultValueDef = sPropValue
                        WriteExtendedProperty(col, "DefaultValueDef", sDefaultValueDef, False)
                        If bDoCalcDefaultValues Then
                            sPropValue = GetDefaultValue(sTableName, sField, col.DataType.Name, dtA, 0, sDefaultValueDef, "", sDefValOverride)
                        Else
                            ' Even without bDoCalcDefaultValues, a validation rule equal to the
                            ' default-value marker forces the value to be computed. The value is
                            ' written into the first row when the table has one.
                            If EqualsAny(sValidationRool, "= <DefaulyValue>", "= <ЗначениеПоУмолчанию>") Then
                                sPropValue = GetDefaultValue(sTableName, sField, col.DataType.Name, dtA, 0, sDefaultValueDef, "", sDefValOverride)
                                If dtA.Rows.Count > 0 Then dtA.Rows(0)(sField) = sPropValue
                            End If
                        End If
                        HttpContext.Current.Session(sTableName & "." & sField & ".DefaultValueDef") = sDefaultValueDef
                    End If
                End If
                '''''''LookupsTableField'''
                If sProperty Like "LookupsTableField" Then
                    If sField Like "Place3" Then
                        Debug.Assert(True)
                    End If
                    If sPropValue > "" Then
                        ' The lookup list is built only when ChooseButtonOrDropDownLogic returns
                        ' "0". The format of the lookup field is read under this table's name, not
                        ' the lookup table's.
                        sLookupsTableField = sPropValue
                        sLookupsTable = GetDicItem(dicSettings, sTableName & "." & sField & ".LookupsTable", "")
                        sLookupsFieldType = ChooseButtonOrDropDownLogic(sLookupsTable)
                        If sLookupsFieldType = "0" Then
                            sFormat = GetDicItem(dicSettings, sTableName & "." & sLookupsTableField & ".Format", "")
                            sLookupsList = GetLookupsByLookupsTable(sLookupsTable, sLookupsTableField, False, sFormat)
                            col.ExtendedProperties.Add("LookupsList", sLookupsList)
                            ' A formula lookup source is reduced to its FROM table before the
                            ' existence check. If the field is not in that table, sPropValue is
                            ' cleared, so no LookupsTableField extended property is added below.
                            If IsFormula(sLookupsTable) Then
                                sLookupsTable = GetFromClauseTable(sLookupsTable, True)
                            End If
                            If Not CDb.FieldExistsInDbTable(sLookupsTable, sPropValue, "", "") Then
                                sPropValue = ""
                            End If
                        End If
                    Else
                        ' With no lookup field set, a configured lookup table still gets a list.
                        ' Both sLookupsTableField and sFormat are empty here, because they were
                        ' reset for this column.
                        sLookupsTable = GetDicItem(dicSettings, sTableName & "." & sField & ".LookupsTable", "")
                        If sLookupsTable > "" Then
                            sLookupsFieldType = ChooseButtonOrDropDownLogic(sLookupsTable)
                            If sLookupsFieldType = "0" Then
                                sLookupsList = GetLookupsByLookupsTable(sLookupsTable, sLookupsTableField, False, sFormat)
                                col.ExtendedProperties.Add("LookupsList", sLookupsList)
                            End If
                        End If
                    End If ' sPropValue > ""
                End If
                '''''''Caption'''
                If sProperty = "Caption" Then
                    ' An empty setting clears the caption here. The second pass, by contrast,
                    ' assigns only non-empty captions.
                    col.Caption = sPropValue
                Else
                    ' The ContainsKey check stops a duplicate Add, which would throw. This matters
                    ' for Format, because WriteExtendedProperty may already have stored that key
                    ' above.
                    If sPropValue > "" AndAlso Not col.ExtendedProperties.ContainsKey(sProperty) Then
                        col.ExtendedProperties.Add(sProperty, sPropValue)
                    End If
                End If
            Else '//// dicSettings.ContainsKey(sPropName)
                ' Fields with no entry for this property are queued for the fallback lookup below.
                iSelectedItem += 1
                ReDim Preserve asDBTables(iSelectedItem)
                asDBTables(iSelectedItem) = sField
            End If '/// dicSettings.ContainsKey(sPropName)
        Next

        ' The three names start empty, so all of them are always derived here. sTable2 is the pair
        ' of this table, sTable1 is its base table, and sUseTables is the pair of that base table.
        If iSelectedItem > -1 Then ''' Пробегаем по полям '''''''''''''''''''
            If sTable2 = "" Then
                sTable2 = CDb.GetPairTable(sTableName, True)
            End If
            If sTable1 = "" Then
                sTable1 = CDb.GetBaseDbTable(sTableName, "", "")
            End If
            If sUseTables = "" Then
                sUseTables = CDb.GetPairTable(sTable1, True)
            End If
            ' One OR clause is built for each related table name that differs from the names
            ' before it. Quotes are doubled for the SQL literal.
            If dicSettings2_out Is Nothing Then
                If sTable2 <> sTableName Then
                    sWhere = " OR SettingName LIKE '" & Replace(sTable2, "'", "''") & ".%'"
                End If
                If Not EqualsAny(sTable1, sTableName, sTable2) Then
                    sWhere = sWhere & " OR SettingName LIKE '" & Replace(sTable1, "'", "''") & ".%'"
                End If
                If Not EqualsAny(sUseTables, sTableName, sTable2, sTable1) Then
                    sWhere = sWhere & " OR SettingName LIKE '" & Replace(sUseTables, "'", "''") & ".%'"
                End If
                If sWhere > "" Then
                    ' For example, sTable2 "tblX2", sTable1 "tblX" and sUseTables "tblX2" give "
                    ' OR SettingName LIKE 'tblX2.%' OR SettingName LIKE 'tblX.%'". The leading "
                    ' OR " is then stripped.
                    sWhere = "SELECT * FROM tblSettings WHERE " & RemoveStartSubstr(sWhere, " OR ", False, False)
                End If
                dicSettings2_out = GetDictionaryBySql(sWhere)
            End If
            For j = 0 To iSelectedItem ''' Пробегаем по полям '''''''''''''''''''
                sField = ""
                sPropLocal = ""
                sField = asDBTables(j)
                col = dtA.Columns(sField)
                ' Precedence is the pair table first, then the base table, then sUseTables.
                If dicSettings2_out.ContainsKey(sTable2 & "." & sField & "." & sProperty) Then
                    sPropLocal = dicSettings2_out(sTable2 & "." & sField & "." & sProperty)
                Else
                    If dicSettings2_out.ContainsKey(sTable1 & "." & sField & "." & sProperty) Then
                        sPropLocal = dicSettings2_out(sTable1 & "." & sField & "." & sProperty)
                        If sPropLocal > "" Then
                            ' LookupsTable and WrapText values from the base table are dropped
                            ' when the two names differ from the fourth character on. "tblOrders"
                            ' and "qryOrders" both give "Orders" and keep the value; "tblOrders"
                            ' and "tblOrderLines" differ, so the value is dropped.
                            If Mid(sTable1, 4) <> Mid(sTableName, 4) And LikesAny(sProperty, True, "*LookupsTable*", "*WrapText*") Then
                                sPropLocal = ""
                            End If
                        End If
                    ElseIf dicSettings2_out.ContainsKey(sUseTables & "." & sField & "." & sProperty) Then
                        sPropLocal = dicSettings2_out(sUseTables & "." & sField & "." & sProperty)
                    End If
                End If
                If sProperty = "DefaultValue" Then
                    If sPropLocal > "" Then
                        sDefaultValueDef = sPropLocal
                        WriteExtendedProperty(col, "DefaultValueDef", sDefaultValueDef, False)
                        ' Unlike the first pass, no override is passed here, and the
                        ' validation-rule marker does not trigger a calculation.
                        If bDoCalcDefaultValues Then
                            sPropLocal = GetDefaultValue(sTableName, sField, col.DataType.Name, dtA, 0, sDefaultValueDef, "", "")
                        End If
                    End If
                End If
                If sProperty = "Caption" Then
                    If sPropLocal > "" Then
                        dtA.Columns(sField).Caption = sPropLocal
                    ElseIf sPropLocal = "" And dtA.Columns(sField).Caption <> "" Then
                        Debug.Assert(True)
                    End If
                Else
                    If sPropLocal > "" Then
                        col.ExtendedProperties.Add(sProperty, sPropLocal)
                    Else
                        Debug.Assert(True)
                    End If
                End If
                ' The value found is persisted under the current table's name. For DefaultValue
                ' the definition is saved, not the value computed from it.
                If sPropLocal > "" Then
                    If sProperty = "DefaultValue" AndAlso sDefaultValueDef > "" Then
                        CDb.WriteDbSetting(sTableName & "." & sField & "." & sProperty, sDefaultValueDef, "", 0)
                    Else
                        CDb.WriteDbSetting(sTableName & "." & sField & "." & sProperty, sPropLocal, "", 0)
                    End If
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Returns the records of a lookup source joined by EnumDataTableRecords with "~", or "" for an
    ''' empty source name. A plain name is read with SELECT * from the bracketed table. Sorting uses
    ''' the lookup field, or column 1 when no field is given, and happens only when bSortLookups is
    ''' True.
    ''' </summary>
    Private Function GetLookupsByLookupsTable(ByVal sLookupsTable As String, _
                                        ByVal sLookupsTableField As String, _
                                        ByVal bSortLookups As Boolean, _
                                      Optional ByVal sFormat As String = "") As String
        Dim dtLookup As DataTable
        Dim sSql As String
        Dim oCon As OleDbConnection
        Dim oTran As OleDbTransaction
        Dim sError As String = ""
        Dim sErrorMessage As String = ""
        Dim iCnt As Integer
        If sLookupsTable = "" Then
            Return ""
        End If
        If Not LikesAny(sLookupsTable, True, "Формула: *", "FORMULA: *") Then
            sSql = "SELECT * FROM " & Brackets(sLookupsTable, "[", "]") & IIf(bSortLookups, " ORDER BY " & IIf(sLookupsTableField > "", sLookupsTableField, "1"), "")
            dtLookup = GetDataTableBySql(sSql, oCon, oTran, False, False, False, Nothing, "", sError, sErrorMessage, 0)
        Else
            ' "FORMULA:" and "Формула:" are both 8 characters, so Mid from 9 keeps the SQL after
            ' the colon and Trim drops the space. Angle placeholders are resolved before the query
            ' runs.
            sSql = Microsoft.VisualBasic.Trim(Mid(sLookupsTable, 9))
            sSql = ReplaceSomethingInAngles(sSql, Nothing, 0, "", "", True, True, True)
            ' A formula query is reordered whatever bSortLookups says, unless it contains
            ' DISTINCT, in which case its ORDER BY is left as written.
            If Contains(sSql, "DISTINCT", False, 0) Then
                Debug.Assert(True)
            Else
                sSql = ChangeOrderByClause(IIf(sLookupsTableField > "", sLookupsTableField, "1"), sSql, Nothing, False)
            End If
            dtLookup = GetDataTableBySql(sSql, oCon, oTran, False, False, False, Nothing, "", sErrorMessage, sError, 0)
        End If
        Return EnumDataTableRecords(dtLookup, sLookupsTableField, "~", sFormat)
    End Function

    ''' <summary>
    ''' Takes a list of "Name=flag" entries separated by ";" or by a space. It forces the flag to
    ''' "1" for every name that appears in the ", "-separated sFields, and leaves other entries
    ''' unchanged. For example, "A=0;B=0;C=1" with "B, C" gives "A=0;B=1;C=1".
    ''' </summary>
    Private Function BuildGridColVisibleBySelFields(ByVal sGridColVisible As String, _
                                                    ByVal sFields As String) As String
        Dim sDelim As String
        Dim asColVisible() As String
        Dim sColVisible As String
        Dim sElement As String
        Dim i As Integer
        sDelim = GetDelimSemicolonOrSpace(sGridColVisible, ";")
        asColVisible = Split(sGridColVisible, sDelim)
        For i = 0 To UBound(asColVisible)
            sColVisible = BeforeSubstr(asColVisible(i), "=", True, 1, True, True, False, 0)
            sElement = AfterSubstr(asColVisible(i), "=", True, 1, False, False, 1, 0)
            ' Wrapping both ends in ", " lets a whole-name match work at the start and end of the
            ' list. Because this is a Like pattern, characters such as "[", "?" or "#" in a name
            ' act as pattern syntax.
            If ", " & sFields & ", " Like "*, " & sColVisible & ",*" Then
                If sElement <> "1" Then
                    sElement = "1"
                End If
            End If
            asColVisible(i) = sColVisible & "=" & sElement
        Next
        Return Join(asColVisible, sDelim)
    End Function

    ''' <summary>
    ''' Splits the select list of a SQL statement into an array of field expressions. It also
    ''' returns the text from FROM onward and the first word after FROM. Errors are swallowed by On
    ''' Error Resume Next. When no SELECT or FROM is found, or a star query is not expanded, the
    ''' result is a single-element array whose element was never set.
    ''' </summary>
    Public Function GetSelectArray(ByVal sSql As String, _
                                   Optional ByVal bRemoveAS As Boolean = False, _
                                   Optional ByRef sFromAndRest_out As String = "", _
                                   Optional ByRef sFromClauseTable_out As String = "", _
                                   Optional ByVal bAsteriskToFields As Boolean = False) As String()
        On Error Resume Next
        sFromAndRest_out = ""
        sFromClauseTable_out = ""
        Dim asFields(0) As String
        Dim bNoDbLookup As Boolean
        Dim dtA As DataTable
        Dim iFieldsCount As Integer
        Dim iFromPos As Integer
        Dim iPos As Integer
        Dim iIndex As Integer
        Dim sTable As String
        Dim sField As String
        Dim sFieldsLine As String = ""
        Dim sMasked As String
        Dim sSelectList As String
        Debug.Assert(UBound(asFields) = 0)
        Dim sSelect As String = sSql
        sSelect = AfterSubstr(sSelect, "SELECT ", False, 1, False, True, 1, 0)
        If sSelect = "" Then
            Return asFields
        End If
        sSelect = CleanSql(sSelect)
        If StartsWithAny(Trim(sSelect), "SELECT * FROM ", "SELECT TOP 1 * FROM ") Then
            If bAsteriskToFields Then
                If Not bNoDbLookup Then
                    ' A star query is expanded by running it with the WHERE clause replaced by "0
                    ' = 1", so only the column schema comes back. This path sets sFromAndRest_out
                    ' but leaves sFromClauseTable_out empty.
                    dtA = GetDataTableBySql(ReplaceWhere(sSelect, "0 = 1"), Nothing, Nothing, False, False, False, Nothing, "", "", "", 0)
                    If DataTableIsOpen(dtA, True, False, 0) Then
                        sSelectList = EnumDataTableFields(dtA, ", ", True, -1, "", "", False, 0)
                        asFields = Split(sSelectList, ", ")
                        GetSelectArray = asFields
                        ' The remainder starts at the first FROM after the star.
                        sFromAndRest_out = Trim(Mid(sSelect, InStr(1, sSelect, " FROM ", CompareMethod.Text)))
                        Exit Function
                    End If
                    Debug.Assert(False Or Day(Now) = 7)
                End If
            Else
                GetSelectArray = asFields
                Exit Function
            End If
        End If
        sSelectList = sSelect
        ' A result of 0 means no FROM was found, which ends the parse with the empty array.
        iFromPos = GetFromClauseIn(sSelectList)
        If iFromPos = 0 Then
            GetSelectArray = asFields
            Exit Function
        End If
        sFromAndRest_out = Trim(Mid(sSelectList, iFromPos))
        ' The FROM table is the first space-delimited word after "FROM ".
        sFromClauseTable_out = BeforeSubstr(RemoveStartSubstr(sFromAndRest_out, "FROM ", False, False), " ", False, 1, True, True, False, 0)
        Debug.Assert(sFromClauseTable_out > "")
        sSelectList = Trim(Left(sSelectList, iFromPos - 1))
        sSelectList = RemoveStartSubstr(sSelectList, "SELECT ", False, False)
        ' Text inside parentheses, brackets and quotes is overwritten with "x". This way, commas
        ' inside function calls, bracketed names and literals do not split fields. Positions found
        ' in the masked copy are used to cut the original list, so the masking must keep lengths
        ' unchanged. For example, "a, f(b, c) AS d" masks to "a, f(xxxx) AS d", which yields "a"
        ' and "f(b, c) AS d".
        sMasked = sSelectList
        sMasked = ReplaceContentInParenthesesWithChars(sMasked, True, "x")
        sMasked = ReplaceContentInBracketsWithChars(sMasked, True, "x", "[", "]")
        sMasked = ReplaceContentInQuotesWithChars(sMasked, True, "x", " ", False)
        iFieldsCount = SubstringCount(sMasked, ",", False, Nothing) + 1
        iPos = 0
        iIndex = -1
        Do
            iPos = InStr(1, sMasked, ",")
            If iPos = 0 Then
                iPos = Len(sMasked) + 1
            End If
            sField = Left(sSelectList, iPos - 1)
            If sField > "" Then
                If bAsteriskToFields Or Not bAsteriskToFields Then
                    ' "t.*" is replaced by all fields of database table t, joined with ", ". They
                    ' are stored as a single array element, not split.
                    If Contains(sField, ".*", False, 0) Then
                        sTable = BeforeSubstr(sField, ".", False, 1, True, True, False, 0)
                        sField = CDb.GetFieldsFullStringByDbTableInOrder(sTable, ", ")
                    End If
                End If
                sFieldsLine = IIf(sFieldsLine > "", sFieldsLine & ", ", "") & Trim(sField)
                iIndex += 1
                ReDim Preserve asFields(iIndex)
                asFields(iIndex) = Trim(sField)
                ' Keeps only the text before the " AS ", so "f(b) AS d" becomes "f(b)".
                If bRemoveAS Then
                    asFields(iIndex) = BeforeSubstrRev(asFields(iIndex), " AS ", False, True)
                End If
                sMasked = Mid(sMasked, iPos + 1)
                sMasked = Trim(RemoveStartSubstr(sMasked, ",", False, False))
                sSelectList = Mid(sSelectList, iPos + 1)
                sSelectList = Trim(RemoveStartSubstr(sSelectList, ",", False, False))
            Else
                Exit Do
            End If
            If iPos = 0 Then
                Exit Do
            End If
        Loop
        GetSelectArray = asFields
    End Function

    ''' <summary>
    ''' Turns every "[" into "&lt;" and every "]" into "&gt;", so "[Qty]*[Price]" becomes
    ''' "&lt;Qty&gt;*&lt;Price&gt;". Blank input returns "".
    ''' </summary>
    Public Function ReplaceBracketsForAngles(ByVal sSqlOrExp As String) As String
        On Error Resume Next
        If Trim(sSqlOrExp) = "" Then
            Return ""
        End If
        Dim sReturn As String = sSqlOrExp
        sReturn = Replace(sReturn, "[", "<")
        sReturn = Replace(sReturn, "]", ">")
        Return sReturn
    End Function

    ''' <summary>
    ''' Runs two passes over the text and converts only names that exist as fields of dtA's table in
    ''' the database; other bracketed names stay bracketed. The first pass turns "[T].[F]" into
    ''' "&lt;F&gt;" when T is dtA's table name. The second pass turns a bare "[F]" into "&lt;F&gt;".
    ''' </summary>
    Public Function ReplaceBracketsForAnglesEx(ByVal sSqlOrExp As String, ByRef dtA As DataTable) As String
        On Error Resume Next
        If Trim(sSqlOrExp) = "" Then
            Return ""
        End If
        Dim iPos As Integer
        Dim iBracketPos As Integer
        Dim iEndPos As Integer
        Dim sTableName As String
        Dim sFind As String
        Dim sField As String
        Dim sLeft As String
        Dim sAngles As String
        Dim sReturn As String = sSqlOrExp
        sTableName = dtA.TableName
        Dim sRight As String
        Dim sTable As String
        Do
            sTable = ""
            sField = ""
            ' Each search starts just past the previous hit, and a replacement shortens the text
            ' before it. For example, with table tblA and field Qty, "[tblA].[Qty] * 2" becomes
            ' "<Qty> * 2".
            iPos = InStr(iPos + 1, sReturn, "].[")
            If iPos > 0 Then
                sLeft = Left(sReturn, iPos - 1)
                sRight = Mid(sReturn, iPos + 3)
                iBracketPos = InStrRev(sLeft, "[")
                If iBracketPos > 0 Then
                    sTable = Mid(sLeft, iBracketPos + 1)
                End If
                iEndPos = InStr(sRight, "]")
                If iEndPos > 0 Then
                    sField = Left(sRight, iEndPos - 1)
                End If
                If sTable > "" And sField > "" Then
                    sFind = "[" & sTable & "].[" & sField & "]"
                    Debug.Assert(Contains(sReturn, sFind, False, 0))
                    If sTable = sTableName Then
                        If CDb.FieldExistsInDbTable(sTableName, sField, "", "") Then
                            sAngles = "<" & sField & ">"
                            sReturn = Left(sLeft, iBracketPos - 1) & sAngles & Mid(sRight, iEndPos + 1)
                        End If
                    End If
                Else
                    Debug.Assert(False)
                End If
            Else
                Exit Do
            End If
        Loop
        iPos = 0
        iBracketPos = 0
        iEndPos = 0
        Do
            sField = ""
            ' This pass also sees the brackets left over from the first pass, such as names
            ' qualified by another table. Any of those whose name is a field of the current table
            ' is converted too.
            iPos = InStr(iPos + 1, sReturn, "[")
            If iPos > 0 Then
                sLeft = Left(sReturn, iPos - 1)
                sRight = Mid(sReturn, iPos + 1)
                iBracketPos = InStr(sRight, "]")
                If iBracketPos > 0 Then
                    sField = Left(sRight, iBracketPos - 1)
                End If
                If sField > "" Then
                    sFind = "[" & sField & "]"
                    Debug.Assert(Contains(sReturn, sFind, False, 0))
                    If CDb.FieldExistsInDbTable(sTableName, sField, "", "") Then
                        sAngles = "<" & sField & ">"
                        sReturn = sLeft & sAngles & Mid(sRight, iBracketPos + 1)
                    End If
                Else
                    Debug.Assert(False)
                End If
            Else
                Exit Do
            End If
        Loop
        Return sReturn
    End Function

End Module
