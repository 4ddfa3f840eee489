Imports IxbeVex

''' <summary>
''' Fills placeholders in SQL and script text with values, and decides how each value must be quoted
''' for the spot where it lands. ReplaceSomethingInAngles resolves "&lt;table&gt;.&lt;field&gt;"
''' pairs through GetReplaceWith, then single "&lt;Name&gt;" tokens from global constants, DataTable
''' rows or ASP.NET session values. Every value goes through DoSurroundOrNot, which reads the text
''' to its left and right plus the field type to choose apostrophes, double quotes, "0", NULL or no
''' quoting. ReplaceSubqueriesWithValues runs parenthesised "(SELECT ...)" subqueries and splices in
''' their first cell, also through DoSurroundOrNot. The other functions are simpler substitutions
''' over one or two DataTables, and type lookups driven by SQL text. Most routines use On Error
''' Resume Next, so a failing helper leaves a partly substituted string instead of raising.
''' </summary>
Public Module MReplace

    ''' <summary>
    ''' Works in fixed stages. First it resolves "&lt;tbl&gt;.&lt;fld&gt;" pairs (at most 100), then
    ''' single "&lt;Name&gt;" tokens (at most 1000), then optionally rewrites comparisons with NULL.
    ''' Next it evaluates INSTRREV('..','..') and PROPERCASE('..') literals and trims the result.
    ''' Values come from row iRow of dtA when a field is found there.
    ''' </summary>
    Public Function ReplaceSomethingInAngles(sExp As String, Optional ByRef dtA As DataTable = Nothing, _
                                             Optional iRow As Integer = 0, Optional sOperation As String = "", Optional sSurround As String = "", _
                                             Optional bConsiderOnlyCurrentTab As Boolean = True, Optional bReplaceInputBoxWithValues As Boolean = True, _
                                             Optional bCheckComparing As Boolean = True) As String
        ' With Resume Next, an error in any helper skips that statement, and the function returns
        ' whatever text has been built so far.
        On Error Resume Next

        ' Blank or whitespace-only input is returned exactly as given, without trimming and
        ' without touching the session.
        If Trim(sExp) = "" Then
            ReplaceSomethingInAngles = sExp
            Exit Function
        End If

        Dim drR As DataRow = Nothing
        Dim sTable As String
        Dim sField As String
        Dim sFieldNewBase As String
        Dim bField As Boolean
        Dim sFieldType As String
        Dim bCalcField As Boolean
        Dim sLeft As String
        Dim sRight As String
        Dim i As Integer
        Dim iEndAngle As Integer
        Dim x As Integer
        Dim sReplaceTableField As String
        Dim sReplaceWith As String
        Dim sFun As String
        Dim ss As System.Web.SessionState.HttpSessionState
        Dim sLastTable As String
        Dim sMainTableKeyField As String
        Dim sMainTableFieldText As String
        Dim sComparedField As String
        Dim bSearchInRelatedTables As Boolean
        Dim bHadQuotes As Boolean
        Dim sCurrentTable As String
        Dim sFieldsList As String
        Dim sFieldVal As String

        ReplaceSomethingInAngles = ""

        sCurrentTable = ""
        sFieldNewBase = ""
        sReplaceWith = ""
        sTable = ""
        sField = ""
        x = 0
        iEndAngle = 0
        sReplaceTableField = ""
        sFieldType = ""

        ' drR is only assigned when iRow is inside the row count. sCurrentTable is needed by the
        ' "add" rule in the first pass, where the current table's ID is not looked up.
        If Not dtA Is Nothing Then
            If dtA.Rows.Count > iRow Then
                drR = dtA.Rows(iRow)
            End If
            sCurrentTable = dtA.TableName
        End If

        ReplaceSomethingInAngles = sExp
        ' Like "*[А-я]*" checks for at least one Cyrillic letter. A Cyrillic operation label is
        ' kept as the function caption, and any other operation gets the default caption.
        sFun = IIf(sOperation > "" And sOperation Like "*[А-я]*", sOperation, "Замена контента в угловых скобках")
        ' Session access needs an active HTTP request. Without one the failing statements are
        ' skipped by Resume Next, and the ss(...) reads below yield nothing.
        ss = System.Web.HttpContext.Current.Session

        ' The flag is False only when the table is the session's "SubTable" and differs from its
        ' "DbTable".
        If sCurrentTable = ss("SubTable") And sCurrentTable <> ss("DbTable") Then
            bSearchInRelatedTables = False
        Else
            bSearchInRelatedTables = True
        End If

        ' First pass: each ">.<" marks a "<table>.<field>" pair. The search resumes one character
        ' after the previous ">.<", in text that already holds earlier substitutions.
        For i = 0 To 99
            sTable = ""
            sField = ""
            sFieldType = ""
            bCalcField = False
            sReplaceWith = ""
            bHadQuotes = False
            sLeft = ""
            sRight = ""

            x = InStr(x + 1, ReplaceSomethingInAngles, ">.<")

            If x > 0 Then
                ' Table name is the text between the last "<" before the match and the match
                ' itself. For "ID=<tblA>.<ID>" this gives "tblA".
                sTable = MStrings.AfterSubstrRev(Left(ReplaceSomethingInAngles, x - 1), "<")

                Debug.Assert(sTable Like "[tq][bd][lf]*")

                ' Field name is the first word after ">.<", cut at ">". For "<tblA>.<Name> AND X"
                ' this gives "Name".
                sField = MStrings.BeforeSubstr(GetStartingWord(Mid(ReplaceSomethingInAngles, x + 3)), ">")

                bCalcField = IsCalcField(sField)

                ' When the table or field name is rejected, the pair stays in the text as written
                ' and the search moves on.
                If IsTableName(sTable) And IsFieldName(sField) Then

                    sReplaceTableField = "<" & sTable & ">.<" & sField & ">"

                    ' sLeft drops "<" plus the table name. For "a=<tbl>.<F>", x is 7, so 7-3-2 = 2
                    ' characters are kept ("a="). sRight starts at 7+1+4 = 12, just past the
                    ' closing ">".
                    sLeft = Left(ReplaceSomethingInAngles, x - Len(sTable) - 2)
                    sRight = Mid(ReplaceSomethingInAngles, x + Len(sField) + 4)

                    ' When adding a record, the current table's ID has no value yet. Such pairs
                    ' become the "<table>.<NewID>" placeholder so a later step can supply the new
                    ' key.
                    If sOperation = "add" And sTable = sCurrentTable And (sField = "ID" Or sField = "NewID") Then
                        sReplaceWith = "<" & sTable & ">.<NewID>"
                    Else
                        ' Calculated fields get no value during "add". The empty string then goes
                        ' to DoSurroundOrNot, which turns it into '' or 0 or a date default by
                        ' type.
                        If sOperation = "add" And bCalcField Then
                        Else
                            ' Looks the pair up with "<" and ">" as brackets and with
                            ' number-format removal on. sFieldType comes back with the type that
                            ' DoSurroundOrNot needs next.
                            sReplaceWith = GetReplaceWith(dtA, iRow, sReplaceTableField, bConsiderOnlyCurrentTab, False, sOperation, "<", ">", bHadQuotes, , , , sFieldType, True)
                        End If

                        sReplaceWith = DoSurroundOrNot(sReplaceTableField, sReplaceWith, sExp, sLeft, sRight, sTable, sField, sFieldType, sSurround, , , sOperation)
                    End If

                    Debug.Assert(sReplaceWith > "")

                    ' sLeft can be shortened by DoSurroundOrNot, which receives it ByRef, before
                    ' the text is rebuilt here.
                    ReplaceSomethingInAngles = sLeft & BeforeCR(sReplaceWith) & sRight
                End If
            Else
                Exit For
            End If
        Next

        ' The second pass restarts from the beginning of the text produced by the first pass.
        x = 0

        ' Second pass: each "<" followed by a letter starts a token. An unclosed token ends the
        ' pass, because the loop exits when no closing angle follows.
        For i = 0 To 999
            bField = False

            sReplaceTableField = ""
            sFieldType = ""
            sReplaceWith = ""

            bHadQuotes = False

            x = GetPatternIn(ReplaceSomethingInAngles, "<[A-z]", True, x + 1)

            If x > 0 Then
                ' GetClosingAnglesIn gives the position of the matching ">". A result not beyond x
                ' exits the loop, so later tokens remain unreplaced.
                iEndAngle = GetClosingAnglesIn(ReplaceSomethingInAngles, x)

                If iEndAngle > x Then

                    sLeft = Left(ReplaceSomethingInAngles, x - 1)
                    sRight = Mid(ReplaceSomethingInAngles, iEndAngle + 1)

                    sReplaceTableField = Mid(ReplaceSomethingInAngles, x + 1, iEndAngle - x - 1)
                    Debug.Assert(sReplaceTableField > "")

                    If sReplaceTableField > "" Then
                        ' Table and query names, "MaxID", "SQL" and "CONDITIONSQL" are not treated
                        ' as values. bField stays False, so the token is left in place and the
                        ' scan continues after it.
                        If Not LikesAny(sReplaceTableField, True, "tbl*", "qdf*", "MaxID") Then
                            If Not LikesAny(sReplaceTableField, False, "SQL", "CONDITIONSQL") Then
                                bField = True
                            End If
                        End If
                    End If

                    If bField Then
                        ' Global constants take precedence over row values. The flag passed third
                        ' comes back True when the constant exists (GetReplaceWith reads the same
                        ' argument as its found flag).
                        sReplaceWith = CDb.GetGlobalConstant(sReplaceTableField, "", bHadQuotes, , , dtA)
                        If bHadQuotes Then
                            ' For constants whose names do not end in "ID": when sLeft ends with a
                            ' comparison operator, the field on the other side decides the type.
                            ' Its table is found from the SQL text, so the constant is quoted to
                            ' match that field.
                            If Not sReplaceTableField Like "*ID" Then
                                If EndsWithOperator(sLeft) Then
                                    sComparedField = GetEndingFieldInExp(RemoveEndingOperator(sLeft))
                                    sTable = MSql.GetTableOfFieldBySql(ReplaceSomethingInAngles, sComparedField)
                                    Debug.Assert(sTable Like "[tq][bd][lf]*")

                                    sFieldType = CDb.GetFieldType(sTable, sComparedField)
                                End If

                                sReplaceWith = DoSurroundOrNot(sReplaceTableField, sReplaceWith, sExp, sLeft, sRight, sTable, sField, sFieldType, sSurround, , , sOperation)
                            Else
                                Debug.Assert(True)
                            End If
                        End If

                        ' Not a constant: the value comes from dtA, row iRow. Numeric fields and
                        ' names ending in "ID" must yield a number, and other types go through
                        ' DoSurroundOrNot.
                        If Not bHadQuotes Then
                            If FieldExistsInDataTable(dtA, sReplaceTableField, sFieldType) Then
                                ' A non-zero numeric sSurround is passed on as a flag to
                                ' GetFieldValue.
                                sReplaceWith = GetFieldValue(dtA, sReplaceTableField, , , , , , , , , MNumbers.MyAbs(sSurround) <> 0, sFieldType, , iRow)

                                If NumericFieldType(sFieldType) Or sReplaceTableField Like "*ID" Then
                                    If IsNumeric(sReplaceWith) Then
                                        sReplaceWith = sReplaceWith
                                    Else
                                        ' An empty numeric value becomes "0". A non-numeric but
                                        ' non-empty one, such as a formatted amount, has its
                                        ' number formatting stripped.
                                        If MNumbers.MyIsEmpty(sReplaceWith, "String", True, False) Then
                                            sReplaceWith = "0"
                                        Else
                                            sReplaceWith = MNumbers.RemoveNumberFormat(sReplaceWith)
                                        End If
                                    End If
                                Else
                                    sReplaceWith = DoSurroundOrNot(sReplaceTableField, sReplaceWith, sExp, sLeft, sRight, sTable, sField, sFieldType, sSurround, , , sOperation)
                                End If
                            Else
                                Debug.Assert(True)

                                ' Not in dtA: fall back to session values about the last main
                                ' table. The token matches when it equals LastTable minus its
                                ' first three characters plus the key field. For "tblOrders" and
                                ' "ID" that is "OrdersID".
                                sLastTable = ss("LastTable")
                                sMainTableKeyField = ss("MainTableKeyField")
                                sMainTableFieldText = ss("MainTableFieldText")

                                If sReplaceTableField = Mid(sLastTable, 4) & sMainTableKeyField Then
                                    sReplaceWith = sMainTableFieldText
                                Else
                                    ' Spaces are removed before the test, so "X ID =" and "XID="
                                    ' both receive "0". Any other unknown token is replaced by the
                                    ' literal text NOTFOUND.
                                    If RemoveSpaces(sLeft) Like "*ID=" Then
                                        sReplaceWith = "0"
                                    Else
                                        sReplaceWith = "NOTFOUND"
                                    End If
                                End If
                            End If
                        End If

                        If sReplaceWith > "" Then
                            ' A NULL value becomes "0" for numeric types. For date types it
                            ' becomes "0" only outside ISNULL( and IS tests. For other types it
                            ' becomes "0" only next to a math operator, so arithmetic never meets
                            ' NULL.
                            If sReplaceWith = "NULL" Then
                                Debug.Assert(Not EndsWithAny(sLeft, "ISNULL(", " IS "))
                                If NumericFieldType(sFieldType) Then
                                    sReplaceWith = "0"
                                ElseIf DateTimeFieldType(sFieldType) Then
                                    If Not ContainsAny(sLeft, False, "ISNULL(", " IS ") And Not StartsWith(Trim(sRight), "IS ") Then
                                        sReplaceWith = "0"
                                    End If
                                ElseIf EndsWithMathOperator(Trim(sLeft)) Or StartsWithMathOperator(Trim(sRight)) Then
                                    sReplaceWith = "0"
                                Else
                                    Debug.Assert(Not DateTimeFieldType(sFieldType) Or Day(Now) = 16)
                                End If
                            End If

                            ' A value followed by "]" sits inside square brackets, so its quotes
                            ' or # delimiters are stripped and a trailing " & " on the left is
                            ' dropped.
                            If StartsWith(sRight, "]") Then
                                sReplaceWith = RemoveSurround(sReplaceWith, """", "'", "#")
                                If EndsWith(sLeft, " & ") Then
                                    sLeft = RemoveEndSubstr(sLeft, " & ")
                                End If
                            ElseIf EndsWith(sLeft, "[") Then
                            End If

                            Debug.Assert(Not sReplaceWith = "NULL" Or Day(Now) = 16)

                            ReplaceSomethingInAngles = sLeft & sReplaceWith & sRight
                        Else
                            ' An empty value takes its type from dtA. String or unknown types
                            ' become NULL. Other types get GetEmptyValue's default, with NULL only
                            ' as its fallback.
                            sFieldType = GetFieldTypeByDataTable(dtA, sReplaceTableField)
                            bHadQuotes = sFieldType > ""
                            If sFieldType = "" Then
                                sReplaceWith = "NULL"
                            ElseIf StringFieldType(sFieldType) Then
                                sReplaceWith = "NULL"
                            Else
                                sReplaceWith = GetEmptyValue(sFieldType, , "NULL")
                                Debug.Assert(sReplaceWith <> "NULL")
                            End If

                            ' Only the first occurrence is replaced (start 1, count 1). Later
                            ' copies of the same token are handled on later iterations.
                            ReplaceSomethingInAngles = Replace(ReplaceSomethingInAngles, "<" & sReplaceTableField & ">", sReplaceWith, 1, 1)
                        End If

                    End If
                Else
                    Exit For
                End If
            Else
                Exit For
            End If
        Next

        If bCheckComparing Then
            ' Runs last over the whole text, so comparisons produced by NULL substitutions in
            ' either pass are rewritten together.
            ReplaceSomethingInAngles = IxbeVex.MSql.ProcessCompareWithNulls(ReplaceSomethingInAngles)
        End If

        If bReplaceInputBoxWithValues Then
        End If

        ' Evaluates a literal INSTRREV('value','search') call with VB InStrRev in text-compare
        ' mode. For 'a.b.c' and '.' the result is 4, which replaces the extracted argument text.
        If UCase(ReplaceSomethingInAngles) Like "*INSTRREV('*" Then
            sFieldsList = AfterAndBeforeSubstr(ReplaceSomethingInAngles, "INSTRREV('", "')", False, True, True, True)
            sFieldVal = AfterAndBeforeSubstr(sFieldsList, "'", "'", True, False, False, True)
            sField = AfterAndBeforeSubstr(AfterSubstr(sFieldsList, ","), "'", "'", True, False, False, True)

            sReplaceWith = InStrRev(sFieldVal, sField, , vbTextCompare)

            ReplaceSomethingInAngles = Replace(ReplaceSomethingInAngles, sFieldsList, sReplaceWith)
        End If

        ' StrConv with vbProperCase capitalises each word, so 'john smith' becomes 'John Smith'.
        ' The result is re-quoted before it replaces the argument text.
        If (UCase(ReplaceSomethingInAngles) Like "*PROPERCASE('*") Then
            sFieldsList = AfterAndBeforeSubstr(ReplaceSomethingInAngles, "PROPERCASE('", "')", False, True, True, True)
            sFieldVal = AfterAndBeforeSubstr(sFieldsList, "'", "'", True, False, False, True)

            sReplaceWith = StrConv(sFieldVal, vbProperCase)

            ReplaceSomethingInAngles = Replace(ReplaceSomethingInAngles, sFieldsList, Quotes(sReplaceWith))
        End If
        ReplaceSomethingInAngles = Trim(ReplaceSomethingInAngles)
    End Function

    ''' <summary>
    ''' Simpler substitution: each "&lt;Name&gt;" is replaced by dtA's value, quoted by
    ''' MDatasets.Surround with sReplaceNullWith for nulls, or else by a non-empty global constant.
    ''' Blank input returns "", unlike ReplaceSomethingInAngles, which returns the input itself.
    ''' </summary>
    Public Function ReplaceSomethingInAngles2(sExp As String, dtA As DataTable, Optional sReplaceNullWith As String = "NULL")
        On Error Resume Next

        If Trim(sExp) = "" Then
            ReplaceSomethingInAngles2 = ""
            Exit Function
        End If

        Dim bFound As Boolean
        Dim i As Integer
        Dim k As Integer
        Dim x As Integer
        Dim sFieldType As String
        Dim sField As String
        Dim sReplaceWith As String

        ReplaceSomethingInAngles2 = ""
        sFieldType = ""

        ReplaceSomethingInAngles2 = sExp

        ' Quick pre-check: once every "<>" operator is removed, a "<" then at least one character
        ' then ">" must remain. "a <> b" fails it and is returned unchanged.
        If Replace(ReplaceSomethingInAngles2, "<>", "") Like "*<*?*>*" Then

            x = 0
            For i = 0 To 999
                bFound = False
                sField = ""
                sReplaceWith = ""

                ' x moves one past each "<". Because the Replace calls below change every
                ' occurrence of the token, repeats of the same name are already gone when the scan
                ' reaches them.
                x = InStr(x + 1, ReplaceSomethingInAngles2, "<")

                If x > 0 Then
                    ' A "<" without a later closing angle ends the whole scan, not just this
                    ' token.
                    k = GetClosingAnglesIn(ReplaceSomethingInAngles2, x)
                    If k > x Then

                        sField = Mid(ReplaceSomethingInAngles2, x + 1, k - x - 1)

                        If sField > "" Then
                            ' Table, query and MaxID tokens are skipped through the Cont label
                            ' without any lookup.
                            If LikesAny(sField, True, "tbl*", "qdf*", "MaxID") Then
                                GoTo Cont
                            End If

                            ' FieldExistsInDataTable returns the column type in sFieldType, which
                            ' Surround uses to pick quoting.
                            If FieldExistsInDataTable(dtA, sField, sFieldType) Then
                                sReplaceWith = MDatasets.GetDataTableValue(dtA, sField, False)
                                sReplaceWith = MDatasets.Surround(sReplaceWith, sFieldType, sReplaceNullWith)

                                ReplaceSomethingInAngles2 = Replace(ReplaceSomethingInAngles2, "<" & sField & ">", sReplaceWith)
                                bFound = True
                            End If

                            If Not bFound Then
                                ' Constants are only substituted when non-empty, so an unknown
                                ' name stays in the text as "<Name>".
                                sReplaceWith = CDb.GetGlobalConstant(sField, "", , "", "")
                                If sReplaceWith > "" Then
                                    ReplaceSomethingInAngles2 = Replace(ReplaceSomethingInAngles2, "<" & sField & ">", sReplaceWith)
                                End If
                            End If
                        End If
Cont:
                    Else
                        Exit For
                    End If
                Else
                    Exit For
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Replaces "&lt;Name&gt;" tokens from a row of dtA, then a row of dtB, then global constants,
    ''' each quoted by DoSurroundOrNot with sSurround "?". Both rows use iRowIndex unless drRow is
    ''' given, in which case dtA is taken from drRow's table when dtA is missing.
    ''' </summary>
    Public Function ReplaceSomethingInAnglesByDataTable(sText As String, Optional ByRef dtA As DataTable = Nothing, _
                                                         Optional ByRef dtB As DataTable = Nothing, _
                                                         Optional iRowIndex As Integer = 0, Optional drRow As DataRow = Nothing) As String
        On Error Resume Next

        Dim drB As DataRow
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim sField As String
        Dim sFieldType As String
        Dim sLeft As String
        Dim sRight As String
        Dim sReplaceWith As String

        ReplaceSomethingInAnglesByDataTable = ""

        sFieldType = ""

        ReplaceSomethingInAnglesByDataTable = sText

        ' When drRow is passed and dtA is Nothing, dtA is set from the row. Because dtA is ByRef,
        ' the caller's variable receives that table too.
        If drRow Is Nothing Then
            drRow = IxbeVex.MDatasets.GetDataRow(dtA, iRowIndex)
        ElseIf dtA Is Nothing Then
            dtA = drRow.Table
        End If
        drB = IxbeVex.MDatasets.GetDataRow(dtB, iRowIndex)

        For j = 0 To 999
            sField = ""
            sLeft = ""
            sRight = ""
            sReplaceWith = ""
            sFieldType = ""
            ' k starts at 0 by VB default and moves one past each "<". After a replacement it
            ' points at the first character of the inserted value.
            k = InStr(k + 1, ReplaceSomethingInAnglesByDataTable, "<")
            If k > 0 Then
                ' An unclosed "<" is stepped over (k + 1) instead of ending the loop, which
                ' ReplaceSomethingInAngles2 does.
                i = InStr(k + 1, ReplaceSomethingInAnglesByDataTable, ">")
                If i > 0 Then
                    sField = Mid(ReplaceSomethingInAnglesByDataTable, k + 1, i - k - 1)
                    sLeft = Left(ReplaceSomethingInAnglesByDataTable, k - 1)
                    sRight = Mid(ReplaceSomethingInAnglesByDataTable, i + 1)

                    If sField > "" Then
                        ' Text between angles that holds spaces, commas, semicolons or brackets is
                        ' not a name. In "a < b AND c > d" the text " b AND c " is skipped, so
                        ' comparison operators survive.
                        If Not ContainsAny(sField, True, " ", ",", ";", "[", "]") Then
                            If IxbeVex.MDatasets.FieldExistsInDataTable(dtA, sField, sFieldType) Then
                                sReplaceWith = drRow.Item(sField).ToString
                                sReplaceWith = DoSurroundOrNot(sField, sReplaceWith, ReplaceSomethingInAnglesByDataTable, sLeft, sRight, "", "", sFieldType, "?")
                                ReplaceSomethingInAnglesByDataTable = sLeft & sReplaceWith & Mid(ReplaceSomethingInAnglesByDataTable, i + 1)
                            ElseIf IxbeVex.MDatasets.FieldExistsInDataTable(dtB, sField, sFieldType) Then
                                sReplaceWith = drB.Item(sField).ToString
                                sReplaceWith = DoSurroundOrNot(sField, sReplaceWith, ReplaceSomethingInAnglesByDataTable, sLeft, sRight, "", "", sFieldType, "?")
                                ReplaceSomethingInAnglesByDataTable = sLeft & sReplaceWith & sRight
                            ElseIf CDb.GlobalConstantExists(sField, sReplaceWith) Then
                                sReplaceWith = DoSurroundOrNot(sField, sReplaceWith, ReplaceSomethingInAnglesByDataTable, sLeft, sRight, "", "", sFieldType, "?")
                                ReplaceSomethingInAnglesByDataTable = sLeft & sReplaceWith & sRight
                            End If
                        End If
                    End If
                Else
                    k = k + 1
                End If
            Else
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Replaces "[Name]" tokens with the trimmed value from the first row of dtA, else of dtB. A
    ''' bracketed name found in neither table is replaced by an empty string, so it disappears from
    ''' the text.
    ''' </summary>
    Public Function ReplaceSomethingInBracketsByDataTable(ByVal sText As String, ByRef dtA As DataTable, _
                                                          Optional ByRef dtB As DataTable = Nothing) As String
        On Error Resume Next

        Dim sField As String
        Dim i As Integer, j As Integer, k As Integer

        ReplaceSomethingInBracketsByDataTable = sText

        For j = 0 To 999
            ' The initializer runs on every iteration, so each token starts from an empty value.
            Dim sReplaceValue As String = ""

            k = InStr(k + 1, ReplaceSomethingInBracketsByDataTable, "[")
            If k > 0 Then
                i = InStr(k + 1, ReplaceSomethingInBracketsByDataTable, "]")
                If i > 0 Then
                    sField = Mid(ReplaceSomethingInBracketsByDataTable, k + 1, i - k - 1)
                    ' Brackets holding spaces, commas, semicolons or brackets are kept as written.
                    If Not ContainsAny(sField, True, " ", ",", ";", "[", "]") Then

                        If IxbeVex.MDatasets.FieldExistsInDataTable(dtA, sField) Then
                            ' With no rows, reading Rows(0) fails. Resume Next skips the
                            ' assignment, sReplaceValue stays "", and the token is removed.
                            sReplaceValue = Trim(dtA.Rows(0).Item(sField).ToString)
                        ElseIf IxbeVex.MDatasets.FieldExistsInDataTable(dtB, sField) Then
                            sReplaceValue = Trim(dtB.Rows(0).Item(sField).ToString)
                        Else
                            sReplaceValue = ""
                        End If

                        ReplaceSomethingInBracketsByDataTable = Left(ReplaceSomethingInBracketsByDataTable, k - 1) & _
                            sReplaceValue & _
                            Mid(ReplaceSomethingInBracketsByDataTable, i + 1)
                    End If
                Else
                    ' An unclosed "[" is stepped over and the scan continues.
                    k = k + 1
                End If
            Else
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Resolves one bookmark to a literal value. "&lt;tbl&gt;.&lt;fld&gt;" or "&lt;tbl.fld&gt;" are
    ''' read from that table in dtA's DataSet or a related row. A plain "&lt;Name&gt;" tries global
    ''' constants, then any DataSet column with that name. bFound_out and sFieldType_out report the
    ''' outcome.
    ''' </summary>
    Public Function GetReplaceWith(dtA As DataTable, iRow As Integer, sBookmark As String, Optional bConsiderOnlyCurrentTab As Boolean = False, _
                                   Optional bSurround As Boolean = False, Optional sOperation As String = "", Optional sLeftBracket As String = "<", _
                                   Optional sRightBracket As String = ">", Optional ByRef bFound_out As Boolean = False, _
                                   Optional sExp As String = "", Optional sLeft As String = "", Optional sRight As String = "", _
                                   Optional ByRef sFieldType_out As String = "", Optional bRemoveNumberFormat As Boolean = False, Optional sReplaceNotFoundWith As String = "NULL") As String
        On Error Resume Next

        ' The outputs are reset first, so a caller sees not found and no type whenever no branch
        ' assigns them.
        bFound_out = False
        sFieldType_out = ""

        Dim bSearchOnlyInCurrentTab As Boolean
        Dim dctA As Object
        Dim dtsDbTables As DataSet = Nothing
        Dim dtB As DataTable = Nothing
        Dim i As Integer
        Dim k As Integer
        Dim sCurrentTable As String
        Dim sFieldName As String
        Dim sTable As String
        Dim sResult As String
        Dim sFun As String
        Dim sFieldNameWithoutTbl As String
        Dim sFieldValue As String

        sFieldValue = ""
        sCurrentTable = ""
        sTable = ""

        sFun = IIf(sOperation > "" And sOperation Like "*[А-я]*", sOperation, "Замена контента в угловых скобках")
        bSearchOnlyInCurrentTab = sLeftBracket = "{"

        ' The DataSet of dtA is the only source for table lookups below. With dtA Nothing those
        ' loops fail and are skipped by Resume Next.
        If Not dtA Is Nothing Then
            sCurrentTable = dtA.TableName
            dtsDbTables = dtA.DataSet
        End If

        ' Accepts both bookmark shapes, "<tblA>.<Name>" and "<tblA.Name>". The table part is taken
        ' before the dot and the field part after it.
        If MStrings.LikesAny(sBookmark, True, sLeftBracket & "*" & sRightBracket & "." & sLeftBracket & "*" & sRightBracket, sLeftBracket & "*.*" & sRightBracket) Then
            sTable = MStrings.RemoveAnyBrackets(MStrings.BeforeSubstr(sBookmark, "."))
            Debug.Assert(sTable Like "[tq][bd][lf]*")
            sFieldNameWithoutTbl = MStrings.RemoveAnyBrackets(MStrings.AfterSubstr(sBookmark, "."))
            Debug.Assert(IxbeVex.MWords.IsFieldOrTableName(sFieldNameWithoutTbl))

            ' No Exit For, so if several tables share the name the last one is used.
            For k = 0 To dtsDbTables.Tables.Count - 1
                If dtsDbTables.Tables(k).TableName = sTable Then
                    dtB = dtsDbTables.Tables(k)
                End If
            Next

            If dtB Is Nothing Then
                ' A table outside the DataSet is reached through a related row that CDb finds. The
                ' value is read only when that row's table has the field, and otherwise it stays
                ' empty.
                dtB = CDb.FindOutTwoTablesRelationAndGetBoundRow(dtA, sTable)
                If FieldExistsInDataTable(dtB, sFieldNameWithoutTbl) Then
                    sFieldValue = GetFieldValue(dtB, sFieldNameWithoutTbl, , , , , , , , , False, sFieldType_out, , iRow)
                End If
            Else
                ' DataType.Name gives .NET type names such as "String", "Int32" or "DateTime". The
                ' type helpers below classify those names.
                If dtB.Columns.Contains(sFieldNameWithoutTbl) Then
                    sFieldType_out = dtB.Columns(sFieldNameWithoutTbl).DataType.Name
                Else
                    sResult = IxbeVex.MDatasets.GetDataTableFields(dtB)

                    If ContainsWholeWord(sResult, sFieldNameWithoutTbl) Then
                        Debug.Assert(True)
                    Else
                        Debug.Assert(True)
                    End If
                End If

                ' "NewID" is not stored in the rows. The current MAX(ID) of the table is queried
                ' from the database instead.
                If sFieldNameWithoutTbl = "NewID" Then
                    sFieldValue = MDatasets.ExecSqlQuery("SELECT MAX(ID) FROM " & sTable)
                Else
                    sFieldValue = IxbeVex.MDatasets.GetFieldValue(dtB, sFieldNameWithoutTbl, , , , , , , , , False, sFieldType_out, , iRow)
                End If
            End If

            ' A missing value becomes NULL for string or unknown types, otherwise the type's empty
            ' default.
            If sFieldValue = "" Then
                If StringFieldType(sFieldType_out) Or sFieldType_out = "" Then
                    sFieldValue = "NULL"
                Else
                    sFieldValue = GetEmptyValue(sFieldType_out, , "NULL")
                    Debug.Assert(sFieldValue <> "NULL")
                End If
            End If

            ' Found means a type was determined. A value read from a table whose column type
            ' stayed unknown still reports not found.
            bFound_out = sFieldType_out > ""
        ElseIf IsInBrackets(sBookmark, sLeftBracket, sRightBracket) Then
            sFieldNameWithoutTbl = MStrings.RemoveAnyBrackets(sBookmark)
            ' Plain bookmarks are looked up as global constants first, and the found flag is
            ' returned directly to the caller.
            sFieldValue = CDb.GetGlobalConstant(sFieldNameWithoutTbl, "", bFound_out)
            If bFound_out Then
                ' Constants whose names end in "ID" are returned unquoted.
                If Not sFieldNameWithoutTbl Like "*ID" Then
                    If EndsWithOperator(sLeft) Then

                        ' For "WHERE Status = <X>" the compared field is Status. Its table is
                        ' searched in the constant's text. If none is found, the current table is
                        ' used when it has that field.
                        sFieldName = GetEndingFieldInExp(RemoveEndingOperator(sLeft))
                        sTable = MSql.GetTableOfFieldBySql(sFieldValue, sFieldName)
                        Debug.Assert(sTable Like "[tq][bd][lf]*" Or sTable = "")
                        If sTable = "" Then
                            If CDb.FieldExistsInDbTable(sCurrentTable, sFieldName) Then
                                sTable = sCurrentTable
                            End If
                        End If

                        sFieldType_out = CDb.GetFieldType(sTable, sFieldName)
                    ElseIf StartsWith(sExp, "INSERT INTO ") Then
                        dctA = MDictionary.GetFieldsAndValuesDictionaryBySql(sExp, sTable)
                        sResult = MDictionary.GetDicItemKeyByValue(dctA, sBookmark)
                        If sResult > "" And sTable > "" Then
                            sFieldType_out = CDb.GetFieldType(sTable, sResult)
                        End If
                    End If

                    ' With no type known, the value is quoted unless it is numeric or an
                    ' expression. String and date types are quoted, and numeric types are left
                    ' bare.
                    If sFieldType_out = "" Then
                        If IsNumeric(sFieldValue) Then
                            Debug.Assert(True)
                        ElseIf IsExpression(sFieldValue) Then
                            Debug.Assert(True)
                        Else
                            sFieldValue = Quotes(sFieldValue)
                        End If
                    ElseIf StringFieldType(sFieldType_out) Then
                        sFieldValue = Quotes(sFieldValue)
                    ElseIf NumericFieldType(sFieldType_out) Then
                        Debug.Assert(True)
                    ElseIf DateTimeFieldType(sFieldType_out) Then
                        sFieldValue = Quotes(sFieldValue)
                    End If
                Else
                    Debug.Assert(True)
                End If
            End If

            ' Not a constant: every table of the DataSet is scanned for a column with this exact
            ' name. There is no exit, so the last table that has it supplies the value.
            If Not bFound_out Then
                For k = 0 To dtsDbTables.Tables.Count - 1
                    dtB = dtsDbTables.Tables(k)
                    For i = 0 To dtB.Columns.Count - 1
                        If dtB.Columns(i).ColumnName = sFieldNameWithoutTbl Then
                            sFieldValue = GetFieldValue(dtB, sFieldNameWithoutTbl, , , , , , , , , False, sFieldType_out, , iRow)
                        End If
                    Next
                Next
            End If
        End If

        ' For messages, quotes are removed and date values are reformatted for display. Values
        ' shaped "####-##-##" show day.month.year, and other dates also show hours and minutes.
        If sOperation = "ReplaceInMessage" Then
            If IsSurrounded(sFieldValue) Then
                sFieldValue = RemoveSurround(sFieldValue)

                If MyIsDate(sFieldValue) Then
                    If sFieldValue Like "####-##-##" Then
                        sFieldValue = Format(sFieldValue, "dd.MM.yyyy")
                    Else
                        sFieldValue = Format(sFieldValue, "dd.MM.yyyy HH:mm")
                    End If
                End If
            End If
        End If

        ' Number-format removal is applied only to fractional types, and only when the caller asks
        ' for it.
        If FractionalNumericFieldType(sFieldType_out) Then
            If bRemoveNumberFormat Then
                If ValueHasNumberFormat(sFieldValue) Then
                    sFieldValue = RemoveNumberFormat(sFieldValue)
                End If
            End If
        End If

        GetReplaceWith = sFieldValue

    End Function

    ''' <summary>
    ''' Decides how sReplaceWith appears in sExpression between sLeft and sRight. NULL, empty and
    ''' special values are handled first. Then a chain of context tests sets sSurroundIt to "1"
    ''' (quote), "0" (bare) or leaves it undecided for fallbacks, and MDatasets.Surround applies
    ''' quoting at the end. sLeft is ByRef and may be shortened.
    ''' </summary>
    Public Function DoSurroundOrNot(sReplaceWhat As String, sReplaceWith As String, sExpression As String, _
                                    ByRef sLeft As String, sRight As String, sTable As String, sField As String,
                                    sFieldType As String, sSurround As String, Optional sCalledFrom As String = "", _
                                    Optional ByVal sSurrChar As String = "'", Optional sOperation As String = "") As String
        On Error Resume Next

        ' Without a placeholder name there is nothing to decide, and an empty string is returned.
        If sReplaceWhat = "" Then
            DoSurroundOrNot = ""
            Exit Function
        End If

        Dim i As Integer
        Dim x As Integer
        Dim iPos As Integer
        Dim sResult As String
        Dim sMaybeSelect As String
        Dim sLeftPart As String
        Dim sPart1 As String
        Dim sPart2 As String
        Dim sResult_Ext As String
        Dim sOperator As String
        Dim sKnownFunc As String
        Dim sFoundWord As String
        Dim sSurroundIt As String
        Dim bIsDate As Boolean
        Dim bIsNumeric As Boolean
        Dim bSelectInside As Boolean
        Dim bIsFile As Boolean
        Dim bSearchOnlyInCurrentTab As Boolean
        Dim sTableName As String
        Dim sFirst As String

        sSurroundIt = ""
        sOperator = ""
        sKnownFunc = ""
        sFoundWord = ""
        sResult = ""

        If sReplaceWith = "Тест15" Then
            Debug.Assert(True)
        End If

        sResult = sReplaceWith

        bIsDate = DateTimeFieldType(sFieldType)

        ' A "0" for a date field is returned at once, skipping the bracket and number handling at
        ' the end.
        If bIsDate And (sResult = "0") Then
            DoSurroundOrNot = "0"
            Exit Function
        End If

        ' Despite its name, bIsNumeric records whether the value parses as a date. It is used
        ' later to assume a DateTime type.
        bIsNumeric = IsDate(sReplaceWith)

        ' sLeftPart is the current line only: sLeft after its last carriage return, trimmed.
        sLeftPart = MStrings.MyTrim(MStrings.AfterSubstrRev(sLeft, vbCr, False, True))

        ' A SQL verb anywhere on the current line sets bSelectInside, which enables type lookups
        ' from the SQL text.
        If ContainsAnySubstrOfLineRev(sLeftPart, False, "SELECT|INSERT|UPDATE|DELETE|CREATE|ALTER|DROP|TRUNCATE", "|", True, iPos, sFoundWord) Then
            bSelectInside = True
        End If

        ' The first part of a command-style expression, before " /", is tested as a file name.
        ' Values in such expressions are inserted unquoted.
        sFirst = Trim(MStrings.BeforeSubstr(sExpression, " /"))

        bIsFile = IsFileName(sFirst)

        Debug.Assert(Not sReplaceWhat Like "*(*" Or LikesAny(sReplaceWhat, False, "rst*", "select*"))

        ' NULL stays NULL inside IsNull( or before IS NULL. It becomes "0" next to a math operator
        ' or for numeric fields, so arithmetic does not yield NULL.
        If UCase(sResult) = "NULL" Then
            If EndsWith(Trim(sLeft), "IsNull(") Or StartsWith(Trim(sRight), "IS NULL") Then
                Debug.Assert(True)
            ElseIf EndsWithMathOperator(Trim(sLeft)) Or StartsWithMathOperator(Trim(sRight)) Then

                Debug.Assert(sFieldType > 0 Or Day(Now) = 24)

                sResult = "0"

            Else
                If NumericFieldType(sFieldType) Then
                    sResult = "0"
                ElseIf bIsDate Then
                    Debug.Assert(True)
                Else
                    Debug.Assert(Not bIsDate Or Day(Now) = 16)
                End If
            End If
        ElseIf sResult = "" Then
            If sFieldType = "" Then
                If IsNumeric(sResult) Then
                    Debug.Assert(True)
                ElseIf IsExpression(sResult) Then
                    Debug.Assert(True)
                ElseIf EndsWith(Trim(sLeft), "&") Then
                    sResult = Quotes(sResult)
                ElseIf LikesAny(Trim(sLeft), True, "*# +") Then
                    If sResult = "" Then
                        sResult = "0"
                    Else
                        Debug.Assert(IsNumeric(sResult))
                    End If
                Else
                    sResult = Quotes(sResult)
                End If
            ElseIf StringFieldType(sFieldType) Then
                ' String fields get two surround characters, '' by default. Numeric fields get
                ' "0", and date fields get MyCDateForSql's form of the empty value.
                sResult = sSurrChar & sSurrChar
            ElseIf NumericFieldType(sFieldType) Then
                sResult = "0"
            ElseIf bIsDate Then

                Debug.Assert(IsDate(RemoveSurround(sResult)) Or sResult = "" Or Day(Now) = 15)

                sResult = MyCDateForSql(sResult)
            End If
        ElseIf sResult = "0" And NumericFieldType(sFieldType, True, True) Then
            sResult = "0"
        ElseIf StartsWith(sResult, "CDb.") Then
            sSurroundIt = "0"
        Else
            ' Inside SQL with no known type, the type is looked up from sField's table in the SQL.
            ' Without a field name, a quoted literal on the right forces quoting; otherwise the
            ' field before the operator is used.
            If bSelectInside Then
                If sFieldType = "" Then
                    If sField > "" Then
                        sTableName = MSql.GetTableOfFieldBySql(sExpression, sField)
                        If sTableName > "" Then
                            sFieldType = CDb.GetFieldType(sTableName, sField)
                        Else
                            Debug.Assert((sField > "") Or Day(Now) = 0)
                        End If
                    Else
                        If IsInQuotesOrInApostrophes(RemoveStartingOperator(Trim(sRight))) Then
                            sSurroundIt = "1"
                        Else
                            sLeftPart = sLeftPart
                        End If
                    End If

                    If sFieldType = "" Then
                        If bSelectInside Then

                            If EndsWithOperator(sLeftPart, sOperator, True) Then
                                sMaybeSelect = GetEndingFieldInExp(RemoveEndingOperator(sLeftPart))
                                If sMaybeSelect > "" Then
                                    sFieldType = GetFieldTypeBySql(sLeftPart, sMaybeSelect)
                                End If
                            ElseIf EndsWith(sLeft, "FORMAT(*") Then
                            End If
                        End If
                    End If

                    ' If the type is still unknown but the value parses as a date, it is treated
                    ' as DateTime.
                    If sFieldType = "" And bIsNumeric Then
                        sFieldType = "DateTime"
                    End If
                End If
            End If

            ' Context chain: the first matching test wins. Numbers, messages and expressions
            ' wrapped in apostrophes stay bare, while values with spaces inside "( ... )" are
            ' quoted.
            If MyIsNumeric(sResult, True, False) Then
                sSurroundIt = "0"
                Debug.Assert(IsIntegerNumber(sResult) Or True)
            ElseIf sOperation = "ReplaceInMessage" Then
                sSurroundIt = "0"
            ElseIf IsInApostrophe(sExpression) Then
                sSurroundIt = "0"
            ElseIf EndsWith(sLeft, "(") And StartsWith(sRight, ")") And ContainsSpaces(sResult) Then
                sSurroundIt = "1"
            ElseIf EndsWith(sLeft, "'") And StartsWith(sRight, "'") Then
                sSurroundIt = "0"
            ElseIf EndsWith(sLeft, "'") Or StartsWith(sRight, "'") Then
                sSurroundIt = "0"

                If bSelectInside Then
                    If Not NumericFieldType(sFieldType) Then
                        If EndsWithOperator(Trim(sLeft)) Then
                            sSurroundIt = "1"
                        End If
                    End If
                End If
            ElseIf EndsWith(sLeft, """") And StartsWith(sRight, """") Then
                sSurroundIt = "0"
            ElseIf EndsWith(sLeft, """") And StartsWith(sRight, """") Then
                sSurroundIt = "0"
            ElseIf EndsWith(sLeft, """") Then
                sSurroundIt = "0"
            ElseIf EndsWithAny(sLeft, """ & ") Then
                sResult = DblQuotes(sResult)
                sSurroundIt = "0"
            ElseIf StartsWithAny(sRight, " & """) Then
                sResult = DblQuotes(sResult)
                sSurroundIt = "0"
            ElseIf StartsWithAny(sExpression, "EmailTo:", "SmsTo:") Then
                If sLeft Like "*To:*SQL:???*" Then
                    sSurroundIt = "1"
                ElseIf sLeft Like "EmailTo: SELECT *" And SubstringCount(sLeft, ": ") = 1 Then
                    sSurroundIt = "1"
                Else
                    sSurroundIt = "0"
                End If
            ElseIf LikesAny(sField, False, "FILTERS", "FILTERSWHERE") Then
                sSurroundIt = "0"
            ElseIf EndsWithAny(sLeft, "' + ", "' & ") Then
                sSurroundIt = "1"
            ElseIf StartsWithAny(sRight, " + '", " & '") Then
                sSurroundIt = "1"
            ElseIf StartsWithAny(sRight, " & ") Then
                If InStr(1, sLeft, """ & ", vbBinaryCompare) > 0 Then
                    sSurrChar = """"
                    sResult = DblQuotes(sResult, , , True)
                    sSurroundIt = "0"
                ElseIf InStr(1, sRight, " & """, vbBinaryCompare) > 0 Then
                    sSurrChar = """"
                    sResult = DblQuotes(sResult, , , True)
                    sSurroundIt = "0"
                ElseIf InStr(1, sLeft, "' & ", vbBinaryCompare) > 0 Then
                    sSurrChar = "'"
                    sResult = Quotes(sResult, , , , , True)
                    sSurroundIt = "0"
                ElseIf InStr(1, sRight, " & '", vbBinaryCompare) > 0 Then
                    sSurrChar = "'"
                    sResult = Quotes(sResult, , , , , True)
                    sSurroundIt = "0"
                ElseIf StartsWith(Trim(Mid(sRight, 4)), "'") Then
                    sSurrChar = "'"
                    sResult = Quotes(sResult)
                    sSurroundIt = "0"
                Else
                    x = SubstringCount(sExpression, "'")
                    i = SubstringCount(sExpression, """")
                    If x > i Then
                        sSurrChar = "'"
                        sResult = Quotes(sResult, , , , , True)
                        sSurroundIt = "0"
                    ElseIf i > x Then
                        sSurrChar = """"
                        sResult = DblQuotes(sResult, , , True)
                        sSurroundIt = "0"
                    Else
                        sSurrChar = """"
                        sResult = DblQuotes(sResult, , , True)
                        sSurroundIt = "0"
                    End If
                End If
            ElseIf StartsWithAny(sRight, " + ") Then
                sSurroundIt = "0"
                If StartsWith(Trim(Mid(sRight, 4)), """") Then
                    sSurrChar = """"
                    sResult = DblQuotes(sResult)
                    sSurroundIt = "0"
                ElseIf StartsWith(Trim(Mid(sRight, 4)), "'") Then
                    sSurrChar = "'"
                    sResult = Quotes(sResult)
                    sSurroundIt = "0"
                ElseIf EndsWith(sLeft, """, ") And StartsWith(MStrings.AfterSubstr(sLeft, "("), """") Then
                    sSurrChar = """"
                    sResult = DblQuotes(sResult)
                    sSurroundIt = "0"
                ElseIf EndsWith(Trim(sLeft), "=") Then
                    If bSelectInside Then
                        sMaybeSelect = GetEndingFieldInExp(RemoveEndingOperator(sLeft))
                        If sFieldType = "" Then
                            sFieldType = GetFieldTypeBySql(sLeftPart, sMaybeSelect)
                        End If
                    End If
                ElseIf EndsWithOperator(Trim(sLeft), , True) Then

                    Debug.Assert(Day(Now) = 2)

                ElseIf EndsWithMathOperator(Trim(RemoveEndSubstr(Trim(sLeft), "(")), "+|-|*|/|^|&") Then
                    sSurroundIt = "0"
                Else
                    Debug.Assert(Day(Now) = 27)
                End If
            ElseIf bIsFile Then
                sSurroundIt = "0"

                If IsSurrounded(sResult, , , True) Then
                    sResult = RemoveSurround(sResult)
                End If
            ElseIf EndsWithAny(sLeft, "\", "/") Then
                sSurroundIt = "0"
            ElseIf StartsWithAny(sRight, "\", "/") Then
                sSurroundIt = "0"
            ElseIf EndsWith(Trim(sLeft), """ &") Or StartsWith(Trim(sRight), "& """) Then
                If IsInApostrophe(sResult) Then
                    sResult = RemoveQuotation(sResult)
                End If
                sResult = DblQuotes(sResult)
                sSurroundIt = "0"
            ElseIf EndsWith(Trim(sLeft), """ +") Or StartsWith(Trim(sRight), "+ """) Then
                sResult = DblQuotes(sResult)
                sSurroundIt = "0"
            ElseIf (EndsWith(Trim(sLeft), " &") Or StartsWith(Trim(sRight), "& ")) And StringFieldType(sFieldType) Then
                If sCalledFrom = "VBScript" Or bSelectInside = False Then
                    sResult = DblQuotes(sResult)
                Else
                    sResult = Quotes(sResult, sSurrChar)
                End If
                sSurroundIt = "0"
            ElseIf EndsWith(Trim(sLeft), "FORMAT(") And sResult Like "#*" Then
                sSurroundIt = "1"
            ElseIf EndsWith(Trim(sLeft), "IIF(") And StartsWithOperator(Trim(sRight), sOperator, True) Then
                sPart2 = Trim(RemoveStartSubstr(Trim(sRight), sOperator))
                sPart1 = Trim(MStrings.BeforeSubstr(sPart2, ","))
                If MyIsNumeric(sPart1, True, False) Then
                    If MyIsNumeric(sResult, True, False) Then
                        Debug.Assert(True)
                    Else
                        If sResult = "" Then
                            sResult = "0"
                        Else
                            sResult = Val(sResult)
                        End If
                    End If
                ElseIf StartsWith(sPart1, "'") Then
                    sResult = Quotes(sResult)
                    sSurroundIt = "0"
                Else

                    Debug.Assert(Day(Now) = 10)

                    sSurroundIt = "1"
                End If
            ElseIf Trim(sRight) Like ", ""*" Then
                sResult = DblQuotes(sResult)
                sSurroundIt = "0"
            ElseIf Trim(sRight) Like ", '*" Then
                sResult = Quotes(sResult)
                sSurroundIt = "0"
            ElseIf (EndsWithOperator(Trim(sLeft), , True) Or StartsWithOperator(Trim(sRight), sOperator, True)) Then
                If StringFieldType(sFieldType) Then
                    sSurroundIt = "1"
                ElseIf BooleanFieldType(sFieldType) Then
                    sSurroundIt = "0"

                    Debug.Assert(EqualsAny(UCase(sResult), "TRUE", "FALSE") Or IsNumeric(sResult))
                ElseIf NumericFieldType(sFieldType) Then

                    sSurroundIt = "0"

                    If MyIsNumeric(sResult, True, False) Then
                        Debug.Assert(True)
                    Else
                        If sResult = "" Then
                            sResult = "0"
                        Else
                            sResult = Val(sResult)
                        End If
                    End If

                ElseIf bIsDate Then

                    ' The flag is reused here to record whether sLeft ends in an expression. Only
                    ' the last 50 characters before the operator are inspected, to find the
                    ' nearest CDate(Format(, Format(, Year( or Month( call.
                    bSearchOnlyInCurrentTab = EndsWithExpression(sLeft)

                    If bSearchOnlyInCurrentTab Then
                        If EndsWithOperator(sLeft, sOperator, True) Then
                            sFirst = Trim(RemoveEndingOperator(sLeft))
                            sFirst = Right(sFirst, 50)

                            If Likes(sFirst, "*CDate(Format(*") Then
                                sResult = MDatasets.Surround(sResult, sFieldType, "NULL", True)
                                sSurroundIt = "0"
                            ElseIf Likes(sFirst, "*Format(*") Then
                                sResult = sSurrChar & sResult & sSurrChar
                                sSurroundIt = "0"
                            ElseIf LikesAny(sFirst, False, "*Year(*", "*Month(*") Then
                                sSurroundIt = "0"
                            Else
                                sSurroundIt = "0"
                            End If
                        Else
                            sSurroundIt = "0"
                        End If
                    Else

                        ' Outside such expressions, the date is unwrapped and re-surrounded for
                        ' SQL. A VBScript assignment of a "##.##.####" date to a variable is
                        ' converted with AbsDateFormat.
                        sResult = RemoveSurround(sResult)

                        If IsDate(sResult) Then

                            If bSelectInside Then
                                sResult = MDatasets.Surround(sResult, sFieldType, "NULL", True, , sSurrChar)
                            Else
                                If IxbeVex.MWords.IsCorrectVariableName(Trim(RemoveEndSubstr(Trim(sLeft), "="))) And sOperation = "VBScript" And sResult Like "##.##.####" Then
                                    sResult = IxbeVex.MSql.AbsDateFormat(sResult)
                                Else
                                    Debug.Assert(True)
                                End If
                            End If

                            sSurroundIt = "1"

                        ElseIf MyIsDate(Left(sResult, 10)) Then
                            sResult = MyCDate(sResult)
                            sSurroundIt = "1"
                        Else
                            If Not IsSurrounded(sResult, , , True) Then
                                sResult = Quotes(sResult, sSurrChar)
                            End If

                            sSurroundIt = "0"
                        End If
                    End If
                ElseIf MyIsNumeric(sResult, True, True) Then
                    sSurroundIt = "0"
                Else
                    ' For other non-numeric values in SQL with unknown type, the field before the
                    ' operator supplies the type. Quoting is requested unless already decided.
                    If sFieldType = "" And bSelectInside Then

                        sMaybeSelect = GetEndingFieldInExp(RemoveEndingOperator(sLeft))

                        If sMaybeSelect > "" Then
                            sFieldType = GetFieldTypeBySql(sExpression, sMaybeSelect)
                            sResult = MDatasets.Surround(sResult, sFieldType, "NULL", True, , sSurrChar)
                        End If
                    End If

                    If sSurroundIt = "" Then sSurroundIt = "1"
                End If
            Else
                ' With no operator nearby, strings are quoted and numbers are bare. A date passed
                ' straight to MsgBox is quoted as a literal.
                If StringFieldType(sFieldType) Then
                    sSurroundIt = "1"
                ElseIf NumericFieldType(sFieldType, True) Then
                    sSurroundIt = "0"
                ElseIf bIsDate Then

                    If ContainsWholeWord(sLeft, "MsgBox") Then
                        If Likes(sLeft, "MsgBox[ (]") And (sRight = "" Or sRight = ")") Then
                            sResult = Quotes(sResult)
                            sSurroundIt = "0"
                        Else
                            sResult = sResult
                            sSurroundIt = "0"
                        End If
                    Else
                        ' A date already surrounded stays as is. A full date is surrounded by
                        ' type, and anything else is quoted unless already wrapped.
                        If IsSurrounded(sResult, , , True) Then
                            sSurroundIt = "0"
                        ElseIf MyIsDate(sResult) Then
                            sResult = MDatasets.Surround(sResult, sFieldType, "NULL", True, , sSurrChar)
                            sSurroundIt = "0"
                        ElseIf MyIsDate(Left(sResult, 10)) Then
                            sResult = MyCDate(sResult)
                            sSurroundIt = "1"
                        Else

                            Debug.Assert(sResult = "0" Or Day(Now) = 19)

                            If Not IsSurrounded(sResult, , , True) Then
                                sResult = Quotes(sResult, sSurrChar)
                            End If

                            sSurroundIt = "0"
                        End If
                    End If
                End If
            End If

            ' Fallbacks for undecided cases: an argument of a known function is quoted, and a
            ' non-empty numeric value stays bare.
            If sSurroundIt = "" Then
                If sLeft Like "*(" Then
                    sResult_Ext = GetEndingWord(RemoveEndSubstr(sLeft, "("))

                    If IsKnownFunction(sResult_Ext, sKnownFunc) Then
                        sSurroundIt = "1"
                    End If
                End If

                If sSurroundIt = "" Then
                    If IsKnownFunction(MStrings.BeforeSubstr(sLeft, "("), sKnownFunc) Then
                        sSurroundIt = "1"
                    End If
                End If

                If sSurroundIt = "" Then
                    If sResult > "" Then
                        If IsNumeric(sResult) Then
                            sSurroundIt = "0"
                        End If
                    End If
                End If
            End If

            ' Still undecided: the caller's sSurround, converted by CBoolPS, decides.
            If sSurroundIt = "" Then
                sSurroundIt = CBoolPS(sSurround)
            End If

            ' sSurround "no" (any case) overrides everything before it and strips quotes that the
            ' value already carries.
            If LCase(sSurround) = "no" Then
                sSurroundIt = "0"

                If IsSurrounded(sResult, , , True) Then
                    sResult = RemoveSurround(sResult)
                End If
            End If

            ' Surround applies the chosen character with the field type, and NULL stands for null
            ' values.
            If CBoolPS(sSurroundIt) Then
                sResult = MDatasets.Surround(sResult, sFieldType, "NULL", True, , sSurrChar, sCalledFrom)
            Else
                Debug.Assert(True)
            End If

        End If

        ' Before "]" the value is unwrapped, and a trailing " & " or " + " is removed from sLeft.
        ' Callers that rebuild from sLeft see the shortened text.
        If StartsWith(sRight, "]") Then
            sResult = RemoveSurround(sResult)
            If EndsWith(sLeft, " & ") Then
                sLeft = RemoveEndSubstr(sLeft, " & ")
            ElseIf EndsWith(sLeft, " + ") Then
                sLeft = RemoveEndSubstr(sLeft, " + ")
            End If
        ElseIf EndsWith(sLeft, "[") Then
        End If

        ' Only values IsNumeric accepts are converted, so a quoted number such as '5' is left
        ' untouched.
        If IsNumeric(sResult) Then
            sResult = IxbeVex.MSql.ConvertFractionalNumberForSql(sResult)
        End If

        DoSurroundOrNot = sResult
        Debug.Assert(Not (sResult = "'0'" And bIsDate))
        Debug.Assert(Not MStrings.Contains(sResult, "'1. "))
    End Function

    ''' <summary>
    ''' Replaces each "(SELECT ...)" subquery in a value position with its first cell, quoted by
    ''' DoSurroundOrNot. An empty result uses sIfSubqueryNoRecordsValue adapted to the context.
    ''' Comparisons with NULL, 0, 1, -1 and boolean expressions are then normalised. On error the
    ''' input SQL is returned.
    ''' </summary>
    Public Function ReplaceSubqueriesWithValues(sSql As String, Optional sIfSubqueryNoRecordsValue As String = "''", _
                                                Optional sOperation As String = "", Optional ByRef iAffected_out As Integer = 0) As String
        Dim bFractional As Boolean

        On Error GoTo L0

        If Trim(sSql) = "" Then
            ReplaceSubqueriesWithValues = ""
            Exit Function
        End If

        Dim bSubqOk As Boolean
        Dim bFieldComplies As Boolean
        Dim bSqlUpd As Boolean
        Dim bMakeLittleCheck As Boolean
        Dim dt As DataTable
        Dim dtCheck As DataTable
        Dim k As Integer
        Dim o As Integer
        Dim x As Integer
        Dim iRecsNumb As Integer

        ' On MS SQL nothing is replaced and the SQL is returned as given.
        If ConsiderSubqueryReplacementPossibility(sSql) = False Then
            ReplaceSubqueriesWithValues = sSql
            Exit Function
        End If

        Dim sAnalysis As String
        Dim sTables As String
        Dim sExcp As String
        Dim sFieldForSubq As String
        Dim sNewFieldType As String
        Dim sAllTables As String
        Dim sLeft As String
        Dim sNewTablesBase As String
        Dim sNewTables As String
        Dim sNewField As String
        Dim sNewFromCondition As String
        Dim sCheckSql As String
        Dim sMessage As String
        Dim sResult As String
        Dim sRight As String
        Dim sSubquery As String
        Dim sTableForSubq As String
        Dim sTablesForSubquery As String
        Dim sSubqCondition As String
        Dim sCaption As String
        Dim sNewUpdate As String
        Dim obj As Object

        sResult = ""
        sSubquery = ""
        sFieldForSubq = ""
        sNewUpdate = ""
        obj = Nothing
        sTableForSubq = ""
        sTables = ""
        sExcp = ""
        bMakeLittleCheck = True
        x = 0
        o = 0

        sResult = sSql
        bSqlUpd = StartsWith(sResult, "UPDATE ")

        ' At most 100 subqueries, matched case-insensitively. After a replacement the next search
        ' starts one character after x, in text where the value now sits at x.
        For k = 0 To 99
            sSubquery = ""
            sTables = ""
            sFieldForSubq = ""
            sNewFieldType = ""
            sTableForSubq = ""
            sTablesForSubquery = ""
            obj = Nothing

            x = InStr(x + 1, sResult, "(SELECT ", vbTextCompare)
            If x > 0 Then
                ' A subquery without a closing parenthesis ends the loop.
                o = GetClosingParenthesisIn(sResult, x, "(", ")")
                If o > 0 Then
                    sSubquery = RemoveParentheses(Mid(sResult, x, o - x + 1), "(", ")")
                    sLeft = Left(sResult, x - 1)
                    sRight = Mid(sResult, o + 1)

                    ' Subqueries used as table sources, IN/EXISTS lists, or aliased with AS are
                    ' left as SQL.
                    If EndsWithAny(UCase(Trim(sLeft)), " FROM") Then
                        Debug.Assert(True)
                    ElseIf EndsWithAny(UCase(Trim(sLeft)), " IN", " EXISTS") Then
                        Debug.Assert(True)
                    ElseIf StartsWith(Trim(sRight), "AS ") Then
                        Debug.Assert(True)
                    ElseIf EndsWith(Trim(sLeft), " FROM") And StartsWith(Trim(sSubquery), "select *") Then
                        Debug.Assert(True)
                    Else
                        ' For trigger UPDATEs, the subquery's WHERE is checked for a reference to
                        ' the updated table. A condition with no digits and no quotes that names
                        ' that table makes the function return an empty string.
                        If sOperation = "Triggers" And bSqlUpd Then
                            sNewUpdate = Replace(sResult, sSubquery, "")
                            sNewTables = GetFromClauseTable(sNewUpdate)
                            sNewField = GetStartingFieldInExp(Trim(AfterSubstr(sNewUpdate, " SET ")))
                            sNewTablesBase = CDb.GetBaseDbTable(sNewTables, "")
                            sNewFromCondition = AfterSubstrRev(sNewUpdate, " WHERE ")
                            sSubqCondition = AfterSubstrRev(sSubquery, "WHERE ")

                            If sSubqCondition = "" Then
                                Debug.Assert(True)
                            Else
                                ' The Like pattern "*#*" matches any digit, so a condition holding
                                ' a number or a quoted literal is treated as not referring to the
                                ' updated row.
                                If sSubqCondition Like "*#*" Or ContainsAny(sSubqCondition, True, "'", """") Then
                                    bFieldComplies = False
                                Else
                                    bFieldComplies = True
                                End If

                                If bFieldComplies Then
                                    If ContainsAnyWholeWord(sSubqCondition, False, sNewTables, sNewTablesBase) Then
                                        On Error Resume Next

                                        Debug.Assert(Day(Now) = 23)

                                        sTablesForSubquery = Trim(BeforeSubstrRev(sSubquery, "WHERE "))
                                        sCheckSql = "SELECT * FROM " & sNewTables & IIf(sNewFromCondition > "", " WHERE " & sNewFromCondition, "") & " ORDER BY ID"
                                        dtCheck = MDatasets.GetDataTableBySql(sCheckSql)
                                        Debug.Assert(dtCheck.Rows.Count >= 0)

                                        If DataTableIsOpen(dtCheck) Then
                                        End If

                                        ReplaceSubqueriesWithValues = ""
                                        Exit Function
                                    End If
                                End If
                            End If
                        End If

                        bSubqOk = True
                        sAllTables = GetFromClauseTables(sNewUpdate)

                        If ContainsAnySubstrOfLine(sSubquery, True, sAllTables, ";", False) Then
                        End If

                        If bSubqOk Then
                            sTables = GetFromClauseTable(sSql)
                            ' The target field and its table are found so that the subquery's
                            ' value can be typed and quoted like that field.
                            sFieldForSubq = GetFieldForSubquery(sSql, sSubquery, sTableForSubq)
                            If sFieldForSubq > "" Then
                            Else
                                Debug.Assert(True)
                            End If

                            ' sExcp receives the exception text when the subquery fails.
                            dt = MDatasets.GetDataTableBySql(sSubquery, , , , , , , , sExcp)

                            ' Type order: the target field in its table, then the subquery's first
                            ' column .NET type, then the target field in the main FROM table.
                            If sFieldForSubq > "" And sTableForSubq > "" Then
                                sNewFieldType = CDb.GetFieldType(sTableForSubq, sFieldForSubq)
                            Else
                                sNewFieldType = dt.Columns(0).DataType.Name
                            End If

                            If sNewFieldType = "" Then
                                sNewFieldType = CDb.GetFieldType(sTables, sFieldForSubq)
                            End If

                            ' A failed subquery stays in the SQL. A message with an
                            ' operation-specific caption, the subquery, the main SQL, the error
                            ' and an SQL analysis is assembled.
                            If Not DataTableIsOpen(dt) Then
                                Debug.Assert(sSubquery > "")

                                If sExcp > "" Then
                                    If bMakeLittleCheck Then
                                        If sOperation = "Triggers" Then
                                            sCaption = "Триггеры"
                                        ElseIf sOperation = "GetDefaultValue" Then
                                            sCaption = "Значение по умолчанию"
                                        ElseIf sOperation = "RefreshTotals" Then
                                            sCaption = "Итоги"
                                        Else
                                            sCaption = "Ошибка подзапроса"
                                        End If

                                        sMessage = "Не удалось выполнить подзапрос 'select' в скобках:" & vbCr
                                        sMessage = sMessage & Parentheses(sSubquery, "(", ")", True) & vbCr & vbCr
                                        sMessage = sMessage & "Который указан в основном запросе: " & vbCr & sSql
                                        sMessage = sMessage & vbCr & vbCr & "ОШИБКА: " & sExcp

                                        sAnalysis = MSql.AnalyseSql(sSubquery, False, "")
                                        If sAnalysis > "" Then
                                            sMessage = sMessage & vbCr & "АНАЛИЗ SQL: " & sAnalysis
                                        Else
                                            Debug.Assert(True)
                                        End If
                                    End If
                                End If
                            Else
                                iRecsNumb = dt.Rows.Count

                                Debug.Assert(iRecsNumb <= 1 Or Day(Now) = 18)

                                ' Only row 0, column 0 is used, and any further rows are ignored.
                                If iRecsNumb > 0 Then
                                    obj = dt.Rows(0)(0)

                                    ' A DBNull cell becomes '' for strings, 0 for numbers, and
                                    ' NULL for dates and other types.
                                    If IsDBNull(obj) Then
                                        Debug.Assert(sNewFieldType > 0 Or Day(Now) = 4)

                                        If StringFieldType(sNewFieldType) Then
                                            obj = "''"
                                        ElseIf NumericFieldType(sNewFieldType) Then
                                            obj = 0
                                        ElseIf DateTimeFieldType(sNewFieldType) Then
                                            obj = "NULL"
                                        Else
                                            obj = "NULL"
                                            Debug.Assert(Day(Now) = 4)
                                        End If
                                    Else
                                        ' sLeft is passed ByRef, so a " & " before "]" can be
                                        ' removed from the text that is rebuilt below.
                                        obj = DoSurroundOrNot(sSubquery, CStr(obj), sSql, sLeft, sRight, "", "", sNewFieldType, "?")

                                        If sOperation = "ReplaceInMessage" Then
                                            If IsSurrounded(CStr(obj), , , True) Then
                                                obj = RemoveSurround(CStr(obj))

                                                If MyIsDate(CStr(obj)) Then
                                                    If obj Like "####-##-##" Then
                                                        obj = Format(obj, "dd.MM.yyyy")
                                                    Else
                                                        obj = Format(obj, "dd.MM.yyyy HH:mm")
                                                    End If
                                                End If
                                            End If
                                        End If

                                        ' Date cells become a CONVERT(DATETIME, ...) literal when
                                        ' the current database is MS SQL. Fractional numbers go
                                        ' through the SQL number conversion, and a string "NULL"
                                        ' becomes ''.
                                        If DateTimeFieldType(sNewFieldType) And IsDate(dt.Rows(0)(0)) Then
                                            If CDb.MsSqlCurrent Then
                                                obj = "CONVERT(DATETIME, '" & Format(dt.Rows(0)(0), "YYYYMMDD") & "')"
                                            End If
                                        ElseIf NumericFieldType(sNewFieldType, False, False, bFractional) Then
                                            If bFractional Then
                                                obj = IxbeVex.MSql.ConvertFractionalNumberForSql(obj)
                                            End If
                                        ElseIf StringFieldType(sNewFieldType) Then
                                            If CStr(obj) = "NULL" Then
                                                obj = "''"
                                            End If
                                        End If
                                    End If

                                    sResult = sLeft & obj & sRight
                                Else
                                    ' No rows: the default value is adjusted. NULL in an UPDATE
                                    ' assignment of a string field becomes ''. '' after "+"
                                    ' becomes 0 on Access, else it follows the type. An empty
                                    ' default for a numeric field after "=" becomes NULL in
                                    ' UPDATE, else 0.
                                    obj = sIfSubqueryNoRecordsValue

                                    If CStr(obj) = "NULL" Then
                                        If bSqlUpd Then
                                            If EndsWith(Trim(sLeft), "=") Then
                                                If StringFieldType(sNewFieldType) Then
                                                    obj = "''"
                                                End If
                                            End If
                                        End If
                                    ElseIf obj = "''" Then
                                        If EndsWith(Trim(sLeft), "&") Or StartsWith(sRight, "&") Then
                                            obj = "''"
                                        ElseIf EndsWith(Trim(sLeft), "+") Or StartsWith(sRight, "+") Then
                                            obj = IIf(CDb.AccessCurrent, "0", "''")
                                        ElseIf StringFieldType(sNewFieldType) Then
                                            obj = "''"
                                        ElseIf NumericFieldType(sNewFieldType) Then
                                            obj = 0
                                        ElseIf DateTimeFieldType(sNewFieldType) Then
                                            obj = "NULL"
                                        Else
                                            obj = "NULL"
                                        End If
                                    ElseIf obj = "" Then
                                        If NumericFieldType(sNewFieldType) Then
                                            If EndsWith(Trim(sLeft), "=") Then
                                                If bSqlUpd Then
                                                    obj = "NULL"
                                                Else
                                                    obj = "0"
                                                End If
                                            End If
                                        End If
                                    End If

                                    sResult = sLeft & obj & sRight

                                    ' Inserting NULL can produce "= NULL" comparisons, so they are
                                    ' rewritten right away.
                                    If obj = "NULL" Then
                                        sResult = IxbeVex.MSql.ProcessCompareWithNulls(sResult)
                                    End If
                                End If
                            End If

                            If CStr(obj) = "NULL" Then
                                sResult = IxbeVex.MSql.ProcessCompareWithNulls(sResult)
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

        dt = Nothing

        ' The final passes run in this order over the whole statement, after every subquery has
        ' been replaced.
        sResult = IxbeVex.MSql.ProcessCompareWithNulls(sResult)
        sResult = IxbeVex.MSql.ProcessCompareWithZero(sResult, "0")
        sResult = IxbeVex.MSql.ProcessCompareWithOne(sResult)
        sResult = MMisc.ProcessBoolenExpressions(sResult, True)
        sResult = IxbeVex.MSql.ProcessCompareWithMinusOne(sResult)

        ReplaceSubqueriesWithValues = sResult

        Debug.Assert(Not ContainsAny(sResult, False, " = '0'", " > '0'", " < '0'") Or Day(Now) = 20)
        Debug.Assert(Not sResult Like "*#,##*" Or Day(Now) = 18)
        Debug.Assert(Not LikesAny(sResult, True, "*, ,*", "*,  ,*"))
        Debug.Assert(Not LikesAny(sResult, False, "*= WHERE *", "*=  WHERE *"))

        Exit Function

' Reached from On Error GoTo before the trigger branch switches to Resume Next. The untouched
' input SQL is returned.
L0:
        ReplaceSubqueriesWithValues = sSql

    End Function

    ''' <summary>
    ''' The SQL text is not inspected. Only the current database kind decides, with MS SQL excluded.
    ''' </summary>
    Private Function ConsiderSubqueryReplacementPossibility(sSql As String) As Boolean
        On Error Resume Next

        If CDb.MsSqlCurrent Then
            ConsiderSubqueryReplacementPossibility = False
            Exit Function
        End If

        ConsiderSubqueryReplacementPossibility = True

    End Function

    ''' <summary>
    ''' Finds a field's type from SQL text. It checks the FROM table of the part before the last
    ''' "WHERE ", then all tables named in the SQL. An unresolved "ID" is taken as "Integer", and
    ''' empty inputs give "".
    ''' </summary>
    Private Function GetFieldTypeBySql(sSql As String, sField As String) As String
        On Error Resume Next

        If sSql = "" Or sField = "" Then
            GetFieldTypeBySql = ""
            Exit Function
        End If

        Dim sTable As String
        Dim sTables As String

        GetFieldTypeBySql = ""
        sTable = GetFromClauseTable(BeforeSubstrRev(sSql, "WHERE "))

        If sTable > "" Then
            ' The function's own result variable is passed ByRef, so FieldExistsInDbTable writes
            ' the type straight into the return value.
            If CDb.FieldExistsInDbTable(sTable, sField, , GetFieldTypeBySql) Then

                Debug.Assert(True)

            End If
        End If

        If GetFieldTypeBySql = "" Then
            sTables = GetAllDbTablesInSql(sSql)
            If sTables > "" Then
                ' The multi-table search is skipped when the SQL names only the table already
                ' checked.
                If sTables <> sTable Then
                    GetFieldTypeBySql = CDb.GetFieldTypeEx(sField, sTables)
                End If
            End If
        End If
        If GetFieldTypeBySql = "" Then
            If sField = "ID" Then
                GetFieldTypeBySql = "Integer"
            End If
        End If
    End Function

    ''' <summary>
    ''' Определить тип поля по его местопложению на выбранном Keyword (this bookmark)
    ''' </summary>
    Public Function GetFieldTypeByBookmarkPositionInSql(sSql As String, sBookmark As String, Optional ByRef sField_out As String = "") As String
        ' Empty input and "<Cell" bookmarks default to "String". Unrecognised verbs and bookmarks
        ' not found give "".
        On Error Resume Next
        sField_out = ""
        If sSql = "" Or sBookmark = "" Then
            GetFieldTypeByBookmarkPositionInSql = "String"
            Exit Function
        End If

        If StartsWith(sBookmark, "<Cell") Then
            GetFieldTypeByBookmarkPositionInSql = "String"
            Exit Function
        End If

        Dim i As Integer, j As Integer

        Dim sResult_Ext As String
        Dim arrQuery
        Dim sAllTables As String
        Dim sFieldName As String
        Dim sQuery As String
        Dim sTables As String
        Dim sBeforeBkmrk As String
        Dim sAfterBkmrk As String
        Dim sFieldValue As String
        Dim sSqlVerb As String
        Dim obj As Object

        sResult_Ext = ""

        sQuery = sSql
        ' A leading double quote is stripped so the verb is read from the SQL itself.
        If sQuery Like """*" Then
            sQuery = Mid(sQuery, 2)
        ElseIf StartsWithApostrophe(sQuery) Then
        End If
        sSqlVerb = UCase(BeforeSubstr(sQuery, " "))
        If sSqlVerb Like """*" Then
            sSqlVerb = Mid(sSqlVerb, 2)
        End If
        sAllTables = GetFromClauseTables(sQuery)
        ' Only the first table of the semicolon-separated FROM list is used for type lookups.
        sTables = BeforeSubstr(sAllTables, ";")

        ' In INSERT, the first field whose value text contains the bookmark wins. "INSERT INTO
        ' tblA (Name, Qty) VALUES ('x', <Q>)" gives Qty.
        If sSqlVerb = "INSERT" Then
            obj = ParseInsertIntoAndGetDictionary(sQuery)
            j = obj.Count
            arrQuery = obj.Keys
            For i = 0 To j - 1
                sFieldName = arrQuery(i)
                sFieldValue = obj(sFieldName)

                If MStrings.Contains(sFieldValue, sBookmark) Then
                    sResult_Ext = CDb.GetFieldType(sTables, sFieldName)
                    sField_out = sFieldName
                    Exit For
                End If
            Next
        ElseIf sSqlVerb = "UPDATE" Then
            ' In UPDATE and DELETE, the field is the one before the last "=" preceding the
            ' bookmark. "UPDATE tblA SET Qty = <Q>" gives Qty.
            j = InStr(sQuery, sBookmark)
            If j > 0 Then
                sBeforeBkmrk = Trim(Left(sQuery, j - 1))
                sBeforeBkmrk = Trim(BeforeSubstrRev(sBeforeBkmrk, "="))
                sFieldName = GetEndingFieldInExp(sBeforeBkmrk)
                If sFieldName > "" Then
                    sResult_Ext = CDb.GetFieldType(sTables, sFieldName)
                    sField_out = sFieldName
                End If
            End If
        ElseIf sSqlVerb = "DELETE" Then
            j = InStr(sQuery, sBookmark)
            If j > 0 Then
                sBeforeBkmrk = Trim(Left(sQuery, j - 1))
                sBeforeBkmrk = Trim(BeforeSubstrRev(sBeforeBkmrk, "="))
                sFieldName = GetEndingFieldInExp(sBeforeBkmrk)
                If sFieldName > "" Then
                    sResult_Ext = CDb.GetFieldType(sTables, sFieldName)
                    sField_out = sFieldName
                End If
            End If
        ElseIf sSqlVerb = "SELECT" Then
            ' In SELECT, the bookmark is looked for before FROM first and then anywhere. A
            ' preceding "=" takes the type of the field before it, and any other position is
            ' treated as "String".
            sBeforeBkmrk = Trim(Left(sQuery, GetFromClauseIn(sQuery) - 1))
            j = InStr(sBeforeBkmrk, sBookmark)
            If j > 0 Then
                Debug.Assert(True)
            Else
                j = InStr(sQuery, sBookmark)

                Debug.Assert(Day(Now) = 9)

            End If

            If j > 0 Then
                sBeforeBkmrk = Trim(Left(sQuery, j - 1))
                sAfterBkmrk = Trim(Mid(sQuery, j + Len(sBookmark)))

                If EndsWith(sBeforeBkmrk, "=") Then
                    sFieldName = GetEndingFieldInExp(RemoveEndSubstr(sBeforeBkmrk, "="))
                    sResult_Ext = CDb.GetFieldType(sTables, sFieldName)
                    sField_out = sFieldName

                ElseIf EndsWith(sBeforeBkmrk, "&") Or StartsWith(sAfterBkmrk, "&") Then
                    sResult_Ext = "String"
                Else

                    Debug.Assert(Day(Now) = 31)

                    sResult_Ext = "String"
                End If
            Else

                Debug.Assert(Day(Now) = 11)

            End If
        Else
            Debug.Assert(True)
        End If

        ' An unrecognised verb, or a SELECT without the bookmark, returns an empty string as the
        ' type.
        GetFieldTypeByBookmarkPositionInSql = sResult_Ext
    End Function

End Module
