Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports IxbeVex.MVariables
Imports IxbeVex.MNumbers
Imports IxbeVex.MArraysAndCollections
Imports IxbeVex.MStrings
Imports IxbeVex.MSystem
Imports IxbeVex.MUi
Imports IxbeVex.MWords
Imports IxbeVex.MSql
Imports IxbeVex.MDatasets
Imports CymeVia.MReplace
Imports CymeVia.CDb


Partial Public Module MDatasets

    'Определяет выполнение отдельного условия, заданного одной строкой в текущей записи
    Public Function RecordMeetParams(ByVal dtA As DataTable, ByVal sField As String, ByVal sOp As String, ByVal oRoolValue As Object, Optional ByVal sDbTable As String = "",
                              Optional ByVal bConsiderSemicolon As Boolean = True,
                              Optional ByVal iRow As Integer = 0) As Boolean
        ' Any runtime error jumps to err_ and leaves the function with its default result of
        ' False, so a failed read, query or conversion counts as "condition not met".
        On Error GoTo err_
        Dim i As Integer
        Dim values() As String
        Dim fld_b() As Boolean
        Dim sS As String
        Dim bIsFormula As Boolean
        Dim vRecordValue As Object
        Dim nVal As Object
        Dim SourceFieldType As String
        Dim sValueField As String
        Dim sTemp As String

        Dim sSql As String
        Dim sRVal As String

        sS = ""
        SourceFieldType = ""
        vRecordValue = Nothing
        nVal = Nothing

        ' A field text starting with "FORMULA:" is not a column name: the text after those 8
        ' characters is SQL whose <...> placeholders are filled from dtA, and the query result
        ' becomes the value under test.
        bIsFormula = Left(sField, 8) = "FORMULA:"

        If Not bIsFormula Then
            ' A missing plain column ends the call with False, so a rule on an absent field never
            ' matches.
            If Not FieldExistsInDataTable(dtA, sField, "", "") Then
                Exit Function
            End If
        End If

        If bIsFormula Then

            sRVal = Trim(Mid(sField, 9))
            sSql = ReplaceSomethingInAnglesByDataTable(sRVal, dtA, Nothing, 0, Nothing)

            vRecordValue = ExecSqlQuery(sSql, Nothing, Nothing, 0, False, SourceFieldType, False, "", False, False, False, "", "", False)

            Debug.Assert(vRecordValue IsNot Nothing)

        Else

            ' This .NET type name of the column picks the comparison branch below.
            SourceFieldType = dtA.Columns(sField).DataType.Name

            ' When the table is not open, vRecordValue stays Nothing and the later comparison runs
            ' against Nothing.
            If DataTableIsOpen(dtA, True, True, 0) Then
                vRecordValue = GetFieldValue(dtA, sField, -1, "", "", False, Nothing, False, False, "", False, "", False, iRow)
            End If

        End If

        If bConsiderSemicolon Then

            ' A rule value such as "A;B" is split and each part is tested by a recursive call with
            ' bConsiderSemicolon False, so the parts are not split again.
            If CStr(oRoolValue) Like "*;*" Then

                values = Split(oRoolValue, ";")
                ReDim fld_b(UBound(values))

                For i = 0 To UBound(values)
                    fld_b(i) = RecordMeetParams(dtA, sField, sOp, values(i), , False, iRow)
                    If i = 0 Then
                        ' sS keeps the running result as text and is converted back with CBoolPS
                        ' at every step.
                        sS = fld_b(i)
                    Else
                        ' Equality and substring operators join the parts with OR, and all others
                        ' join them with AND. With "=", "A;B" matches when the field equals A or
                        ' B. With "<>", it matches only when the field differs from both.
                        Select Case Trim(sOp)
                            Case "=", "Contains", "Starts with", "Ends with", "Содержит", "Начинается с", "Кончается на", "LIKE"
                                sS = CBoolPS(sS) Or fld_b(i)
                            Case Else
                                sS = CBoolPS(sS) And fld_b(i)
                        End Select
                    End If
                Next i
                RecordMeetParams = CBoolPS(sS)
                Exit Function

            End If

        End If

        nVal = oRoolValue
        ' A rule value in [ ] or < > names another field of the same row, and that field's value
        ' is used instead. If no such field exists, the text goes through ConsiderGlobalConstant.
        If IsInBrackets(nVal, "[", "]", True) Then

            sValueField = RemoveBrackets(nVal, "[", "]")
            If FieldExistsInDataTable(dtA, sValueField, "", "") Then

                nVal = GetFieldValue(dtA, sValueField, -1, "", "", False, Nothing, False, False, "", False, "", False, iRow)

            Else

                nVal = ConsiderGlobalConstant(nVal)

            End If

        ElseIf IsInAngles(nVal, "<", ">", True) Then

            sValueField = RemoveAngles(nVal, "<", ">")
            If FieldExistsInDataTable(dtA, sValueField, "", "") Then

                nVal = GetFieldValue(dtA, sValueField, -1, "", "", False, Nothing, False, False, "", False, "", False, iRow)

            Else

                nVal = ConsiderGlobalConstant(nVal)

            End If

        End If

        ' Text fields are compared after upper-casing both sides, so the match ignores case.
        If StringFieldType(SourceFieldType) Then
            Debug.Assert(Not IsDBNull(vRecordValue) Or IsCalcField(sField) Or Day(Now) = 21)

            vRecordValue = UCase(vRecordValue)
            nVal = UCase(nVal)

        ElseIf SourceFieldType = "Boolean" Then

            ' Both sides are normalised to Boolean so that words and numbers compare as truth
            ' values.
            nVal = CBoolPS(nVal)
            vRecordValue = CBoolPS(vRecordValue)

        ElseIf DateTimeFieldType(SourceFieldType) Then
            'значение тип дата

            If CStr(nVal) = "NOW" Then
                ' The bare word NOW becomes the current moment, and "NOW - 1" becomes the same
                ' time one day earlier.
                nVal = Replace(nVal, "NOW", Now)
                nVal = CDate(nVal)
            ElseIf CStr(nVal) = "NOW - 1" Then
                nVal = DateAdd(DateInterval.Day, -1, Now)
            ElseIf ContainsAnyWholeWord(nVal, False, "NOW", "DATE", "GETDATE") = True Then
                ' Other expressions get NOW, DATE and GETDATE (with "()" removed) swapped for
                ' formatted current-date literals, and field references are then filled from dtA.
                nVal = Replace(nVal, "()", "")
                nVal = ReplaceWholeWord(nVal, "NOW", AbsDateTimeFormat(Now, "", True, True, False, MsSqlCurrent), False, False, 1, "[!A-zА-я0-9_]")
                nVal = ReplaceWholeWord(nVal, "DATE", AbsDateFormat(Now, "", True, False, MsSqlCurrent), False, False, 1, "[!A-zА-я0-9_]")
                nVal = ReplaceWholeWord(nVal, "GETDATE", AbsDateFormat(Now, "", True, False, MsSqlCurrent), False, False, 1, "[!A-zА-я0-9_]")
                nVal = ReplaceBracketsForAngles(nVal)

                nVal = ReplaceSomethingInAnglesByDataTable(nVal, dtA, Nothing, 0, Nothing)

                ' With no brackets left, the comparison is handed to the database as "SELECT TOP 1
                ' 1 WHERE (record op expression)". Access needs a FROM clause, so tblSettings is
                ' used there. The query result lands in sS, so CompareTwoValues is skipped later.
                If Not Contains(nVal, "[", False, 0) Then

                    sSql = "SELECT TOP 1 1" & IIf(AccessCurrent, " FROM tblSettings ", "") & " WHERE (" & Surround(vRecordValue, SourceFieldType, "NULL", True, True, "'", "", False) & " " & sOp & " " & nVal & ")"
                    sSql = PrepareSql(sSql, False)

                    sS = ExecSqlQuery(sSql, Nothing, Nothing, 0, False, "", False, "", False, False, False, "", "0", False)

                ElseIf CStr(nVal) Like "* ?*? *" Then
                    Debug.Assert(False)
                    sSql = ReadExtendedProperty(dtA, "SQL", False)

                    sSql = Replace(sSql, "SELECT * FROM ", "SELECT " & nVal & " FROM ")
                    nVal = ExecSqlQuery(sSql, Nothing, Nothing, 0, False, "", False, "", False, False, False, "", "", False)

                    nVal = ReplaceSomethingInBracketsByDataTable(nVal, dtA, Nothing)

                End If

            ElseIf CStr(nVal) = "" Then

                ' An empty date rule value becomes 0.
                nVal = 0

            ElseIf IsExpression(CStr(nVal), False, "", "", "") Then

                nVal = ReplaceAllAnglesForBrackets(nVal)
                nVal = ReplaceSomethingInBracketsByDataTable(nVal, dtA, Nothing)

            Else
                Debug.Assert(True)
            End If

        ElseIf SourceFieldType = "Byte[]" Then
            Debug.Assert(False)
        ElseIf IsDBNull(nVal) Then
            ' A NULL rule value decides the result at once: it matches only when the record value
            ' is also NULL, and setting sS skips the general comparison.
            sS = IIf(IsDBNull(vRecordValue), "1", "0")

        ElseIf IsNumeric(nVal) Then

            ' Numeric rule text becomes a Double so that the comparison is numeric rather than
            ' textual.
            nVal = CDbl(nVal)

        ElseIf IsInBrackets(nVal, "[", "]", True) Then

            sValueField = RemoveBrackets(nVal, "[", "]")
            If FieldExistsInDataTable(dtA, sValueField, "", "") Then

                nVal = GetFieldValue(dtA, sValueField, -1, "", "", False, Nothing, False, False, "", False, "", False, iRow)

            End If

        ElseIf CStr(nVal) = "" Then

            nVal = 0

        Else
            Debug.Assert(CStr(nVal) Like "*;*" Or LikesAny(nVal, False, "четное", "нечетное", "SELECT *") Or Day(Now) = 8)
        End If

        sTemp = GetValid(nVal, "", False)

        ' A rule value that begins with SELECT or EXISTS, even after leading "(" characters, is
        ' run as a query, and its result becomes the value compared.
        If StartsWithAny(RemoveStartSubstrs(sTemp, True, "("), "SELECT", "EXISTS") Then
            nVal = ExecSqlQuery(nVal, Nothing, Nothing, 0, False, "", False, "", False, False, False, "", "", False)
        ElseIf TypeOf nVal Is Boolean Then
            Debug.Assert(True)
        Else
            Debug.Assert(True)
        End If

        ' For non-text types, NULL on either side is treated as 0, so an empty numeric field
        ' matches a rule value of 0.
        If Not StringFieldType(SourceFieldType) Then
            If IsDBNull(vRecordValue) Then
                vRecordValue = 0
            End If
            If IsDBNull(nVal) Then
                nVal = 0
            End If
        End If

        ' An empty sS means no earlier branch settled the result, so the generic comparison with
        ' the trimmed operator decides it.
        If sS = "" Then
            sS = CompareTwoValues(vRecordValue, nVal, Trim(sOp), SourceFieldType, True, Nothing)
        End If

        RecordMeetParams = CBoolPS(sS)

' The normal path also reaches this label and simply exits with the result already assigned.
err_:
        Exit Function

    End Function


    'Считывает все значения из выбранного столбца в одну строку
    Public Function GetAllRecordsStringByDbTable(ByVal sDbTable As String, _
    ByVal sField As String, Optional ByVal sDelim As String = ";") As String

        ' Builds a single-column query from the table and field names and leaves the reading and
        ' joining to GetAllRecordsStringBySql.
        GetAllRecordsStringByDbTable = GetAllRecordsStringBySql("SELECT " & sField & " FROM " & sDbTable, sDelim)

    End Function


    'Считывает все значения из выбранного столбца в одну строку
    Public Function GetAllRecordsStringBySql(ByVal sSql As String, Optional ByVal sDelim As String = ";") As String
        ' Errors are ignored, so a failed query yields an empty string instead of an exception.
        On Error Resume Next

        Dim TB As DataTable
        Dim iRec As Integer
        Dim sT As String
        Dim s As String: s = ""

        TB = MyOpenDataTable(sSql, "")

        ' Only the first column of each row is read. Empty values are skipped so that no doubled
        ' delimiters appear: rows "a", "" and "b" give "a;b".
        If DataTableIsOpen(TB, True, False, 0) Then
            For iRec = 0 To TB.Rows.Count - 1
                sT = ""
                sT = TB.Rows(iRec).Item(0).ToString
                If sT > "" Then

                    s = s & IIf(s > "", sDelim, "") & sT


                End If
            Next iRec
        End If


        GetAllRecordsStringBySql = s
    End Function

    'Возвращает первое поле в первой строке таблицы, которая удовлетворяет условиям
    Public Function GetFirstField(ByVal dtA As DataTable, _
            Optional ByVal bNumericPreffered As Boolean = True, _
            Optional ByVal bNotIdPreffered As Boolean = False, _
            Optional ByVal bNotEmpty As Boolean = True _
            ) As String
        On Error Resume Next

        Dim iCol As Integer
        Dim s As String
        Dim val As Object:      val = Nothing
        Dim s1 As String:       s1 = ""
        Dim SourceFieldType As String:       SourceFieldType = ""

        ' Three passes look for a column, each less strict than the one before. This first pass
        ' accepts only numeric columns whose value in row 0 is non-empty, unless bNotEmpty is
        ' False.
        If bNumericPreffered Then
            For iCol = 0 To dtA.Columns.Count - 1
                s = dtA.Columns(iCol).ColumnName

                SourceFieldType = dtA.Columns(iCol).DataType.Name

                If NumericFieldType(SourceFieldType, False, False, False) Then
                    ' The column named ID is skipped only when bNotIdPreffered is True.
                    If s <> "ID" Or bNotIdPreffered = False Then

                        val = GetFieldValue(dtA, s, -1, "", "", True, Nothing, False, False, "", False, "", False, 0)

                        If Len(val) > 0 Or bNotEmpty = False Then
                            s1 = s
                            Exit For
                        End If
                    End If
                End If
            Next iCol
        End If

        ' The second pass accepts a column of any type under the same ID and emptiness rules.
        If s1 = "" Then
            For iCol = 0 To dtA.Columns.Count - 1
                s = dtA.Columns(iCol).ColumnName
                If s <> "ID" Or bNotIdPreffered = False Then

                    If Len(GetFieldValue(dtA, s, -1, "", "", True, Nothing, False, False, "", False, "", False, -1)) > 0 Or bNotEmpty = False Then
                        s1 = s
                        Exit For
                    End If
                End If
            Next iCol
        End If

        ' The third pass drops the ID rule and keeps only the emptiness test.
        If s1 = "" Then
            For iCol = 0 To dtA.Columns.Count - 1
                s = dtA.Columns(iCol).ColumnName

                If Len(GetFieldValue(dtA, s, -1, "", "", True, Nothing, False, False, "", False, "", False, -1)) > 0 Or bNotEmpty = False Then
                    s1 = s
                    Exit For
                End If
            Next iCol
        End If

        ' When every pass fails, the first column is returned, so a table without columns raises
        ' an error that On Error Resume Next swallows.
        If s1 = "" Then
            s1 = dtA.Columns(0).ColumnName
        End If

        GetFirstField = s1
    End Function

End Module
