Imports IxbeVex

Public Module MDefaultValues
    ''' <summary>
    ''' Fills defaults into the first row of the first table of dsMain, one column at a time, and
    ''' returns the same DataSet, or Nothing when dsMain is Nothing. iFilled_out ends up as the
    ''' number of columns that were written. Each default is computed by GetDefaultValue from the
    ''' column's DefaultValueDef extended property, so the caller must have stored those definitions
    ''' on the columns beforehand.
    ''' </summary>
    Public Function FillAllDefaultValuesInForm(ByRef dsMain As DataSet, ByRef iFilled_out As Integer) As DataSet
        iFilled_out = 0
        ' Passed into GetDefaultValue in the sError_out position, so GetDefaultValue resets it to
        ' "" and may put evaluation error text into it.
        Dim sOnlyForEmpty As String = "" 'поля заполняются даже если уже что-то есть в этих полях
        Dim sResDef As String = ""
        Dim bEmpty As Boolean, bNeed As Boolean, bRecalc As Boolean
        Dim sFullField As String
        Dim j As Integer, rRow As DataRow, drFields As DataRow
        Dim i As Integer
        Dim dc As DataColumn
        Dim v As Object
        Dim sValue As String
        Dim dtMain As DataTable
        Dim sDbTable As String
        Dim iRows As Integer
        Dim sField As String, sFieldType As String
        Dim dr As DataRow
        Dim sDefaultValueDef As String
        Dim sError As String = "", sFinalExp As String = ""

        If dsMain Is Nothing Then Return Nothing

        ' Only Tables(0) is examined, and only its row 0 is compared and written, even when more
        ' rows are present.
        dtMain = dsMain.Tables(0)

        sDbTable = dtMain.TableName

        iRows = dtMain.Rows.Count

        For j = 0 To dtMain.Columns.Count - 1  'столбцам
            ' Every per-column variable is reset here so nothing carries over from the previous
            ' column; v = Nothing matters when the table has no rows, because MyIsEmpty then
            ' judges Nothing.
            dc = Nothing : v = Nothing : sFullField = "" : sValue = ""
            sDefaultValueDef = "" : sFieldType = "" : sResDef = ""
            bEmpty = False : bNeed = False : bRecalc = False

            dc = dtMain.Columns(j)

            sFullField = dc.ColumnName
            sFieldType = dc.DataType.Name
            If sFullField = "UserBirthDate" Then
                Debug.Assert(True)
            End If
            If sFullField = "AddTime" Then
                Debug.Assert(True)
            End If
            ' ID, calculated, picture, file and replica columns never receive a default.
            If sFullField = "ID" Or IsCalcField(sFullField) Or IsPicField(sFullField) Or IsFileField(sFullField) Or IsReplicaField(sFullField) Then
                Debug.Assert(True)
                Continue For
            Else
                ' With zero rows, v stays Nothing, so the field counts as empty wherever MyIsEmpty
                ' treats Nothing as empty.
                If iRows > 0 Then
                    dr = dtMain.Rows(0)
                    v = dr.Item(sFullField)
                End If
                bEmpty = MyIsEmpty(v, sFieldType)
                ' An empty field always qualifies for filling, provided its column carries a
                ' definition.
                If bEmpty Then
                    bNeed = True
                    sDefaultValueDef = ReadExtendedProperty(dc, "DefaultValueDef")
                Else
                    sDefaultValueDef = ReadExtendedProperty(dc, "DefaultValueDef")
                    ' A field that already holds a value is recomputed and refilled only when the
                    ' fresh default is neither "" nor "0" and differs from what is stored. For
                    ' example, an AddTime holding an older date with definition "Текущая дата"
                    ' gets today's date.
                    If sDefaultValueDef > "" Then 'если какое-то значение уже есть, то проверим - не менялось ли оно (а теперь не нужно менять например дату)
                        ' Because sDefaultValueDef is non-empty here, GetDefaultValue uses it
                        ' directly and does not look up the database setting.
                        sResDef = GetDefaultValue(sDbTable, sFullField, sFieldType, dtMain, 0, sDefaultValueDef, sOnlyForEmpty)
                        If sResDef <> "" And sResDef <> "0" And sResDef <> v Then
                            bNeed = True
                        End If
                    End If
                End If

                If bNeed Then
                    If sDefaultValueDef > "" Then
                        ' Computes the value again for both branches; an empty field reaches
                        ' GetDefaultValue only through this call.
                        sResDef = GetDefaultValue(sDbTable, sFullField, sFieldType, dtMain, 0, sDefaultValueDef, sOnlyForEmpty)

                        ' A result of "" or "0" is treated as no default, so a definition that
                        ' legitimately evaluates to 0 is never written and does not count.
                        If sResDef > "" And sResDef <> "0" Then
                            ' Writes the value into row 0 and also stores it on the column as its
                            ' DefaultValue extended property.
                            SetFieldValue(dtMain, sFullField, sResDef, 0)
                            WriteExtendedProperty(dc, "DefaultValue", sResDef)

                            bRecalc = True
                            ' The counter lets the caller tell whether anything changed: it stays
                            ' 0 when no column was written.
                            iFilled_out += 1 'очень важно для сохранения!!!
                        End If 'нужно ли менять?
                    End If
                End If
            End If
        Next j

        Return dsMain
    End Function

    ''' <summary>
    ''' Returns the raw default-value definition stored in the database setting
    ''' "&lt;table&gt;.&lt;field&gt;.DefaultValue", without evaluating it. It returns "" when the
    ''' table or field name is empty or dtA is Nothing. Because sDefaultValueDef_out is cleared
    ''' first, the setting is always read, and the output parameter equals the returned string.
    ''' </summary>
    Public Function GetDefaultValueDefinition(ByVal sDbTable As String, ByVal sField As String, Optional ByVal sFieldType As String = "", Optional ByRef dtA As DataTable = Nothing, Optional ByVal iRow As Integer = 0, Optional ByRef sDefaultValueDef_out As String = "", Optional ByRef sError_out As String = "", Optional ByRef sFinalExp_out As String = "") As String
        ' With On Error Resume Next, any failing statement (for example a missing HTTP session) is
        ' skipped and execution continues with the next one.
        On Error Resume Next

        sDefaultValueDef_out = ""
        sError_out = ""
        sFinalExp_out = ""
        If sDbTable = "" Or sField = "" Then Return ""

        Dim drRow As DataRow = Nothing
        Dim iRows As Integer
        Dim iUserID As Integer, Session As System.Web.SessionState.HttpSessionState
        Dim sEnum As String
        Dim v As Object = Nothing, v2 As Object = Nothing
        Dim sSql As String = "", sFormat As String = "", sValid As String = "", sValue As String = "", sExpr As String = ""
        Dim bCurrentTable As Boolean 'ТЕКУЩАЯ таблица или ПОДЧИНЕННАЯ?

        If sField = "Profit" Then
            Debug.Assert(True)
        End If

        Session = System.Web.HttpContext.Current.Session
        iUserID = Session.Item("UserID")

        sEnum = EnumDataTableFields(dtA)

        If dtA Is Nothing Then Return ""

        iRows = dtA.Rows.Count
        If iRows > iRow Then
            drRow = dtA.Rows(iRow)
            Debug.Print(GetRecordString(dtA))
        End If

        If sFieldType = "" AndAlso drRow IsNot Nothing Then
            If dtA.Columns.Contains(sField) Then sFieldType = dtA.Columns(sField).DataType.Name
        End If

        If sDbTable = Session.Item("SubTable") And sDbTable <> Session.Item("DbTable") Then
            bCurrentTable = False
        Else
            bCurrentTable = True
        End If

        If sDefaultValueDef_out = "" Then sDefaultValueDef_out = CDb.ReadDbSetting(sDbTable & "." & sField & ".DefaultValue")
        If sDefaultValueDef_out = "" Then Return ""

        sValue = sDefaultValueDef_out
        Return sValue
    End Function

    ''' <summary>
    ''' Computes the default value for one field as a string. The definition is taken from
    ''' sDefaultValueDef_out when the caller supplies it, otherwise from the setting
    ''' "&lt;table&gt;.&lt;field&gt;.DefaultValue". It is then matched against fixed keywords
    ''' (current date, time, date and time, user, previous, previous plus one, maximum plus one), an
    ''' angle-bracket constant, a formula, or else returned literally. Formulas report their final
    ''' expression and any error through sFinalExp_out and sError_out.
    ''' </summary>
    Public Function GetDefaultValue(ByVal sDbTable As String, ByVal sField As String, Optional ByVal sFieldType As String = "", Optional ByRef dtA As DataTable = Nothing, Optional ByVal iRow As Integer = 0, Optional ByRef sDefaultValueDef_out As String = "", Optional ByRef sError_out As String = "", Optional ByRef sFinalExp_out As String = "") As String
        ' Errors do not propagate: a failing step is skipped and the function returns whatever
        ' sValue holds at that point, often "".
        On Error Resume Next

        sError_out = ""
        sFinalExp_out = ""

        If sDbTable = "" Or sField = "" Then Return ""

        Dim drRow As DataRow = Nothing
        Dim iRows As Integer
        Dim iUserID As Integer, Session As System.Web.SessionState.HttpSessionState
        Dim sEnum As String
        Dim v As Object = Nothing, v2 As Object = Nothing
        Dim sSql As String = "", sFormat As String = "", sValid As String = "", sValue As String = "", sExpr As String = ""
        Dim sDefaultValueDef As String
        Dim sMainTable As String, sMainTableRow As String
        Dim sMainTableField As String, sSubTableField As String
        Dim bCurrentTable As Boolean 'ТЕКУЩАЯ таблица или ПОДЧИНЕННАЯ?
        Dim sFieldMask As String
        Dim bGlobalDefaultFound As Boolean, bSubquery As Boolean
        Dim i As Integer
        Dim dtLast As DataTable

        If sField = "Profit" Then
            Debug.Assert(True)
        End If

        ' Requires a current HTTP context with session state; the session supplies UserID, the
        ' table names and, later, formats and master-record data.
        Session = System.Web.HttpContext.Current.Session
        iUserID = Session.Item("UserID")

        ' The field list of dtA is gathered here and used later to wrap bare field names of
        ' formulas in angle brackets.
        sEnum = EnumDataTableFields(dtA)

        If dtA Is Nothing Then Return ""

        iRows = dtA.Rows.Count
        ' drRow is set only when iRow lies within the table; otherwise it stays Nothing, and
        ' row-dependent formula steps get no values.
        If iRows > iRow Then
            drRow = dtA.Rows(iRow)
            Debug.Print(GetRecordString(dtA))
        End If

        If sFieldType = "" AndAlso drRow IsNot Nothing Then
            If dtA.Columns.Contains(sField) Then sFieldType = dtA.Columns(sField).DataType.Name
        End If

        ' The table counts as subordinate only when it equals the session's SubTable and differs
        ' from its DbTable; every other case is the current table.
        If sDbTable = Session.Item("SubTable") And sDbTable <> Session.Item("DbTable") Then
            bCurrentTable = False
        Else
            bCurrentTable = True
        End If

        ' Unlike GetDefaultValueDefinition, a caller-supplied definition is kept; for table Orders
        ' and field AddTime the setting key would be "Orders.AddTime.DefaultValue".
        If sDefaultValueDef_out = "" Then sDefaultValueDef_out = CDb.ReadDbSetting(sDbTable & "." & sField & ".DefaultValue")
        If sDefaultValueDef_out = "" Then Return ""

        If sDefaultValueDef_out > "" Then
            ' Format precedence: the session entry "<table>.<field>.Format", then, for date/time
            ' types only, a format guessed from the field name, else "YYYY-MM-DD".
            If sDefaultValueDef_out = "Текущая дата" Then
                sValue = MyFormat(Now, "YYYY-MM-DD")

                sFieldMask = sDbTable & "." & sField & ".Format"
                sFormat = Session.Item(sFieldMask)
                If sFormat = "" Then
                    If DateTimeFieldType(sFieldType) Then
                        sFormat = GuessFieldFormatByFieldName(sField, sFieldType)
                    End If
                End If
                If sFormat > "" Then sValue = MyFormat(Now, sFormat)
                Debug.Assert(True)
            ElseIf sDefaultValueDef_out = "Текущее время" Then
                ' The "HH:mm" fallback applies only to date/time types; other types keep the
                ' "hh:mm" text unless the session defines a format.
                sValue = MyFormat(Now, "hh:mm")
                Debug.Assert(True)

                sFieldMask = sDbTable & "." & sField & ".Format"
                sFormat = Session.Item(sFieldMask)
                If DateTimeFieldType(sFieldType) Then
                    If sFormat = "" Then sFormat = "HH:mm"
                End If
                If sFormat > "" Then sValue = MyFormat(Now, sFormat)
            ElseIf sDefaultValueDef_out = "Текущая дата и время" Then
                sValue = MyFormat(Now, "YYYY-MM-DD hh:mm")

                sFieldMask = sDbTable & "." & sField & ".Format"
                sFormat = Session.Item(sFieldMask)
                If sFormat = "" Then
                    If DateTimeFieldType(sFieldType) Then
                        sFormat = GuessFieldFormatByFieldName(sField, sFieldType)
                    End If
                End If
                If sFormat > "" Then sValue = MyFormat(Now, sFormat)
                Debug.Assert(True)
            ElseIf sDefaultValueDef_out = "Текущий пользователь" Then
                ' The UserName field always gets the user name; otherwise numeric fields get
                ' CDb.UserID and all other types the name.
                If sField = "UserName" Then
                    sValue = CDb.UserName
                Else
                    If sFieldType = "" Then sFieldType = CDb.GetFieldType(sDbTable, sField)
                    If NumericFieldType(sFieldType) Then
                        sValue = CDb.UserID
                    Else
                        sValue = CDb.UserName
                    End If
                End If
            ElseIf sDefaultValueDef_out = "Предыдущее" Or sDefaultValueDef_out = "Предыдущее плюс один" Then
                ' In a subordinate table, "previous" is taken only among rows of the same master
                ' record, using the session's BoundField and MainTableFieldText to build the WHERE
                ' condition.
                If bCurrentTable = False Then
                    sMainTable = Session.Item("BoundField")
                    Debug.Assert(sMainTable > "")
                    sMainTableField = CDb.GetFieldType(sDbTable, sMainTable)
                    sMainTableRow = sMainTable & " = " & Surround(CStr(Session.Item("MainTableFieldText")), sMainTableField)
                    ' When the condition starts or ends with "=", meaning one side is empty, it
                    ' falls back to "1 = 1", so the maximum is taken over the whole table.
                    If LikesAny(Trim$(sMainTableRow), True, "=*", "*=") Then
                        Debug.Assert(False)
                        sMainTableRow = "1 = 1"
                    End If
                    ' For text fields holding only digits, VAL(field & '') compares them as
                    ' numbers, so "10" beats "9", which a plain text MAX would not.
                    If CDb.FieldContainsOnlyNumerics(sDbTable, sField) Then
                        sSql = "SELECT MAX(VAL(" & sField & " & '')) FROM " & Brackets(sDbTable) & " WHERE " & sMainTableRow
                    Else
                        sSql = "SELECT MAX(" & sField & ") FROM " & Brackets(sDbTable) & " WHERE " & sMainTableRow
                    End If
                Else
                    ' In the current table, "previous" means the value in the row with the highest
                    ' ID, not the largest value.
                    If CDb.FieldExistsInDbTable(sDbTable, "ID") Then
                        sSql = "SELECT TOP 1 " & sField & " FROM " & Brackets(sDbTable) & " ORDER BY ID DESC"
                    Else
                        If CDb.FieldContainsOnlyNumerics(sDbTable, sField) Then
                            sSql = "SELECT MAX(VAL(" & sField & " & '')) FROM " & Brackets(sDbTable)
                        Else
                            sSql = "SELECT MAX(" & sField & ") FROM " & Brackets(sDbTable)
                        End If
                    End If
                End If
                v2 = ExecSqlQuery(sSql)
                ' "Plus one" adds one day to dates and 1 to anything else; for example "41"
                ' becomes 42. An empty result is passed to GetValid with 0 as the fallback.
                If sDefaultValueDef_out = "Предыдущее плюс один" Then
                    If DateTimeFieldType(sFieldType) Then
                        sValue = DateAdd("d", 1, v2)
                    Else
                        sValue = Val(GetValid(v2, 0)) + 1
                    End If
                Else
                    sValue = GetValid(v2, "")
                End If
            ElseIf sDefaultValueDef_out = "Максимальное плюс один" Then
                If NumericFieldType(sFieldType, False, True) Then
                    sSql = "SELECT MAX(" & sField & ") FROM " & Brackets(sDbTable)
                    v = ExecSqlQuery(sSql)
                ElseIf StringFieldType(sFieldType) Then
                    If CDb.FieldContainsOnlyNumerics(sDbTable, sField) Then
                        sSql = "SELECT MAX(VAL(" & sField & " & '')) FROM " & Brackets(sDbTable)
                        v = ExecSqlQuery(sSql)

                        ' Reads the last row, ordered by its first column descending, to learn
                        ' whether values are zero-padded. If that row holds "0041" and the numeric
                        ' maximum is 41, stripping the leading zeros gives "41", so the format
                        ' becomes "0000" and the next value is written as "0042". If it held
                        ' "0039" instead, the format is cleared and "42" is returned.
                        sSql = "SELECT TOP 1 * FROM " & Brackets(sDbTable) & " ORDER BY 1 DESC"
                        dtLast = GetDataTableBySql(sSql)
                        If DataTableIsOpen(dtLast) Then
                            sValue = GetValid(dtLast.Rows(0).Item(sField), "")
                            If sValue = "" Then
                                'do nothing
                            ElseIf sValue Like "0*" Then
                                sFormat = sValue
                                If RemoveAllStartSubstr(sFormat, "0") = CStr(v) Then
                                    sFormat = RepeatSubstr("0", Len(sFormat))
                                Else
                                    sFormat = "" 'выводится как есть
                                End If
                            ElseIf sValue Like "#*" Then 'абвг 8888
                                'do nothing
                            Else
                                Debug.Assert(False)
                            End If
                        End If
                    Else
                        sSql = "SELECT MAX(" & sField & ") FROM " & Brackets(sDbTable)
                        v = ExecSqlQuery(sSql)
                    End If
                Else 'не число и не строка
                    Debug.Assert(False)
                End If
                ' This overwrites the sValue read from the last row; that row served only to
                ' derive sFormat.
                If DateTimeFieldType(sFieldType) Then
                    sValue = DateAdd("d", 1, GetValid(v, ""))
                Else
                    sValue = Val(GetValid(v, 0)) + 1
                End If
                ' Applies the zero-padding format derived above; sFormat is non-empty only in the
                ' digit-only text case.
                If sFormat > "" Then sValue = Format(sValue, sFormat)
            ElseIf IsInAngles(sDefaultValueDef_out) Then
                ' An angle-bracket definition is first looked up as a global constant; only when
                ' none is found are placeholders filled from row iRow of dtA, with "0" passed to
                ' ReplaceSomethingInAngles as its last argument.
                sValue = CDb.GetGlobalConstant(sDefaultValueDef_out, "", bGlobalDefaultFound)
                If Not bGlobalDefaultFound Then
                    sValue = ReplaceSomethingInAngles(sDefaultValueDef_out, dtA, iRow, "GetDefaultValue", "0")
                End If
                Debug.Assert(UCase(sValue) <> "<ЗНАЧЕНИЕ...>")
            Else
                ' A definition counts as a formula when it has the "FORMULA:" or "Формула:" prefix
                ' or contains any square bracket.
                If StartsWithAny(sDefaultValueDef_out, "FORMULA:", "Формула:") _
                        Or ContainsAny(sDefaultValueDef_out, False, "[", "]") Then
                    sExpr = sDefaultValueDef_out
                    sExpr = Trim$(RemoveStartSubstrs(sExpr, False, "FORMULA:", "Формула:"))

                    sExpr = ArrangeExpression(sExpr)

                    If ContainsBookmarksInBrackets(sExpr) Then
                        sExpr = ReplaceBracketsForAngles(sExpr)
                    End If

                    ' Each pass replaces one "table.field" or "[table].[field]" reference with the
                    ' current row's value; the pass limit of 100 keeps the loop finite when a
                    ' replacement leaves the pattern in place. A reference must be preceded by a
                    ' space, so " Orders.Price * 2" with Price 10 becomes " 10 * 2".
                    For i = 0 To 99
                        If RemoveAllBrackets(sExpr) Like "* " & sDbTable & ".?*" Then
                            sFormat = AfterAndBeforeSubstr(RemoveAllBrackets(sExpr), " " & sDbTable & ".", " ")
                            sValue = GetRowValue(drRow, sFormat)
                            sExpr = Replace(sExpr, " [" & sDbTable & "].[" & sFormat & "]", " " & sValue)
                            sExpr = Replace(sExpr, " " & sDbTable & "." & sFormat, " " & sValue)
                        ElseIf sExpr Like "* WHERE * = [[]*[]]" Then
                            sFormat = AfterAndBeforeSubstr(sExpr, " = [", "]")
                            If Contains(sExpr, " " & sFormat & " = [" & sFormat & "]") Then
                                sValue = GetRowValue(drRow, sFormat)
                                sExpr = Replace(sExpr, "[" & sFormat & "]", sValue)
                            End If
                        Else
                            Exit For
                        End If
                    Next i

                    ' For non-SELECT expressions, bare field names of the table are wrapped in
                    ' angle brackets; a bracketed expression with no current row is blanked
                    ' instead of being evaluated.
                    If Not StartsWith(sExpr, "SELECT ") Then
                        sExpr = MakeLinksOnFieldsOfCurrentTableInAngles(sExpr, sEnum, drRow)
                        If ContainsBrackets(sExpr) Then
                            If IsExpression(sExpr) Then
                                If drRow Is Nothing Then
                                    Debug.Assert(False)
                                    sExpr = ""
                                End If
                            End If
                        End If
                    End If

                    ' sMainTableRow is reused here as a text description of the field, passed on
                    ' as context to the replacement and subquery calls below.
                    sMainTableRow = "Значение по умолчанию поля """ & sFieldMask & """ (" & sField & ") таблицы " & sDbTable

                    If StartsWith(sExpr, "SELECT ") Then
                        bSubquery = True
                    Else
                        If iRows = 0 Then
                            'do nothing
                        End If
                    End If

                    ' Order matters: angle placeholders are filled first, then subqueries are
                    ' replaced by their values, and only then is the expression evaluated. The
                    ' final expression is returned in sFinalExp_out.
                    sExpr = ReplaceSomethingInAngles(sExpr, dtA, iRow, sMainTableRow, "")
                    sExpr = CDb.ReplaceSubqueriesWithValues(sExpr, , sMainTableRow)
                    sValue = CDb.ExecExpression(sExpr, dtA, iRow, , , sError_out)
                    sFinalExp_out = sExpr
                Else
                    ' Any other definition is a literal and is returned unchanged.
                    sValue = sDefaultValueDef_out
                End If
            End If
        End If

        If ContainsAny(sValue, False, "YY", "MM", "DD") Then
            Debug.Assert(True)
        End If

        Return sValue
    End Function

    ''' <summary>
    ''' Wraps the first whole-word occurrence of each field name in sLeftAngle/sRightAngle; for
    ''' example, "Price * Qty" with fields "Price;Qty" becomes "&lt;Price&gt; * &lt;Qty&gt;". The
    ''' expression is returned untouched when it is blank or already contains fields in angles.
    ''' </summary>
    Private Function MakeLinksOnFieldsOfCurrentTableInAngles(ByVal sExp As String, ByVal sFields As String, Optional ByVal drRow As DataRow = Nothing, Optional ByVal sLeftAngle As String = "<", Optional ByVal sRightAngle As String = ">") As String
        Dim i As Integer, sField As String

        If Trim$(sExp) = "" Then Return sExp

        If FieldsInAnglesExist(sExp) Then Return sExp

        MakeLinksOnFieldsOfCurrentTableInAngles = sExp

        ' With no field list given, the list is built from drRow's table, so drRow must not be
        ' Nothing in that case.
        If sFields = "" Then sFields = GetFieldsLineByDataTable(drRow.Table)

        'если ID есть, то непонятно, это ID записи таблицы или ID SQL-выражения
        sFields = RemoveWholeWord(sFields, "ID")

        ' The field list is semicolon-separated; an empty entry is tested and replaced like any
        ' other name.
        Dim arr() As String = Split(sFields, ";")
        For i = 0 To UBound(arr)
            sField = arr(i)
            If ContainsWholeWord(MakeLinksOnFieldsOfCurrentTableInAngles, sField) Then
                ' The pattern is escaped and "$" is doubled in the replacement, so field names
                ' containing regex characters or "$" are inserted literally; the count of 1 limits
                ' each field to its first match.
                MakeLinksOnFieldsOfCurrentTableInAngles = New System.Text.RegularExpressions.Regex("\b" & System.Text.RegularExpressions.Regex.Escape(sField) & "\b").Replace(MakeLinksOnFieldsOfCurrentTableInAngles, (sLeftAngle & sField & sRightAngle).Replace("$", "$$"), 1)
            End If
        Next i
    End Function
End Module
