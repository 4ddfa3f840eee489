Imports IxbeVex

Partial Public Class CDb

#Region "Declarations"

#End Region

#Region "Methods"

    Public Shared Function GetIdentity(ByVal sDbTable As String) As Object
        If AccessCurrent Then
            GetIdentity = MDatasets.ExecSqlQuery("SELECT @@IDENTITY", Nothing, Nothing, 0, False, "", False, "", False, False, False, "", "", False)
        Else
            ' Single quotes in the table name are doubled, so a'b becomes a''b and stays inside
            ' one string literal.
            GetIdentity = MDatasets.ExecSqlQuery("SELECT IDENT_CURRENT('" & Replace(sDbTable, "'", "''") & "')", Nothing, Nothing, 0, False, "", False, "", False, False, False, "", "", False)
            If IsDBNull(GetIdentity) Then
                ' A DBNull from IDENT_CURRENT for a name starting with "qdf" is retried once,
                ' using the name GetBaseDbTable returns for it.
                If sDbTable Like "qdf*" Then GetIdentity = MDatasets.ExecSqlQuery("SELECT IDENT_CURRENT('" & Replace(GetBaseDbTable(sDbTable, "", ""), "'", "''") & "')", Nothing, Nothing, 0, False, "", False, "", False, False, False, "", "", False)
            End If
        End If
        GetIdentity = MNumbers.GetValid(GetIdentity, "", False)
        ' This runs when the identity, after GetValid, reads as "" as text. The table name is
        ' inserted here without quoting or brackets, so it must already be a plain identifier.
        If CStr(GetIdentity) = "" Then GetIdentity = MNumbers.GetValid(MDatasets.ExecSqlQuery("SELECT MAX(ID) FROM " & sDbTable, Nothing, Nothing, 0, False, "", False, "", False, False, False, "", "", False), "", False)
    End Function

    ''' <summary>
    ''' The function evaluates an expression text, optionally against row iRow of dtA, and returns
    ''' the value as a string. Trivial forms return early. Others go to the database as a SELECT TOP
    ''' 1 query. A second, more tolerant attempt runs at the end whenever sValue is still "". Only
    ''' sError_out and sFinalExp_out are ByRef.
    ''' </summary>
    Public Shared Function ExecExpression(ByVal sExpression As String, _
                    Optional ByVal dtA As DataTable = Nothing, _
                    Optional ByVal iRow As Integer = 0, _
                    Optional ByVal sErrorTextStarts As String = "", _
                    Optional ByVal bErrorInMsgBox As Boolean = False, _
                    Optional ByRef sError_out As String = "", _
                    Optional ByVal sErrDialogTitle As String = "", _
                    Optional ByVal sKeyFieldInfo As String = "", _
                    Optional ByVal sVerifyIsExpression As String = "", _
                    Optional ByVal sFieldType_out As String = "", _
                    Optional ByVal bBooleanExp As Boolean = False, _
                    Optional ByRef sFinalExp_out As String = "", _
                    Optional ByVal sOperation As String = "", _
                    Optional ByVal lRecordCount_out As Integer = -1, _
                    Optional ByVal bHalfOfIIF_out As Boolean = False) As String

        Dim bSimpleExp As Boolean
        Dim dtRow As DataRow = Nothing
        Dim dt As DataTable = Nothing
        Dim sFrom As String = ""
        Dim sTable As String = ""
        Dim sExp As String
        Dim sSql As String = ""
        Dim sValue As String = ""
        Dim sLeft As String = ""
        Dim sRight As String = ""
        Dim sWhere As String = ""
        Dim sTmp As String = ""
        Dim sFieldsLine As String = ""
        Dim sQuery As String = ""
        Dim sId As String
        Dim sCondition As String
        Dim sDbTable As String

        ' sError_out is cleared first, so any text it holds afterwards comes from this call's
        ' queries.
        sError_out = ""
        sTable = ""
        sFrom = ""
        sCondition = ""
        ' Only the table name is taken from dtA here. Row values are read later through
        ' GetFieldValue with iRow.
        If dtA IsNot Nothing Then
            If dtA.Rows.Count > iRow Then dtRow = dtA.Rows(iRow)
            sTable = dtA.TableName
        End If
        sExp = sExpression
        ' A leading "FORMULA:" label, or its Russian form, is stripped before any parsing.
        sExp = Trim(MStrings.RemoveStartSubstrs(sExp, False, "FORMULA:", _
                        "Формула:"))
        ' When the text, with its parentheses removed by RemoveParentheses, starts with SELECT and
        ' has no parenthesis left, that stripped form is used. Otherwise sExp keeps its
        ' parentheses.
        If MStrings.StartsWith(MStrings.RemoveParentheses(sExp, "(", ")"), "SELECT", False) AndAlso Not MStrings.ContainsAny(MStrings.RemoveParentheses(sExp, "(", ")"), True, "(", ")") Then sExp = MStrings.RemoveParentheses(sExp, "(", ")")
        ' Empty input returns "" before ArrangeExpression is ever called.
        If Trim(sExp) = "" Then
            ExecExpression = ""
            Exit Function
        End If
        sExp = IxbeVex.MSql.ArrangeExpression(sExp)
        If Trim(sExp) = "" Then
            ExecExpression = sExp
            Exit Function
        End If
        ' The literals NULL, 0, 1 and -1 come back as their own text, and no query is run.
        If MStrings.EqualsAny(sExp, "NULL", "0", "1", "-1") Then
            ExecExpression = sExp
            Exit Function
        End If
        ' A quoted literal returns without its quotes. Any other text that IsExpression rejects is
        ' returned unchanged, so plain words come back as given.
        If MStrings.IsInQuotes(sExp, False, False) Then
            ExecExpression = MStrings.RemoveQuotes(sExp, False, False)
            Exit Function
        Else
            If Not IxbeVex.MSql.IsExpression(sExp, False, "", "", "") Then
                ExecExpression = sExp
                Exit Function
            End If
        End If
        ' A SELECT without a "].[" qualified reference is only stored in sQuery. It is not run in
        ' this chain but by the fallback block at the end, which runs only while sValue is "".
        If MStrings.StartsWith(sExp, "SELECT", False) And Not MStrings.Contains(sExp, "].[", False, 0) Then
            sQuery = sExp
        Else
            ' A bare "[tblA].[Name]" is split into table "tblA" and field "Name". The field is
            ' read from dtA row iRow only when "tblA" equals dtA's name. Otherwise sValue and
            ' sQuery both stay "", so the result is "".
            If sExp Like "[[]*[]].[[]*[]]" Then
                sDbTable = MStrings.RemoveStartSubstr(MStrings.BeforeSubstr(sExp, "].[", False, 1, True, True, False, 0), "[", False, False)
                sLeft = MStrings.RemoveEndSubstr(MStrings.AfterSubstr(sExp, "].[", False, 1, False, False, 1, 0), "]", False, True)
                If sDbTable = sTable Then
                    sValue = CStr(IxbeVex.MDatasets.GetFieldValue(dtA, sLeft, -1, "", "", False, Nothing, False, False, "", False, "", False, iRow))
                End If
            Else
                ' A qualified reference inside a larger expression is first substituted from dtA.
                ' The whole text is then evaluated as SELECT TOP 1 (...) AS EXP FROM sTable.
                If sExp Like "*[[]*[]].[[]*[]]*" Then
                    sValue = MReplace.ReplaceSomethingInBracketsByDataTable(sExp, dtA, Nothing)
                    sQuery = "SELECT TOP 1 " & MStrings.Parentheses(sValue, "(", ")", True) & " AS EXP FROM " & sTable
                    sValue = MNumbers.GetValid(MDatasets.ExecSqlQuery(sQuery, Nothing, Nothing, 0, False, "", False, "", False, False, False, "", "", False), "", False)
                Else
                    ' Arithmetic or bracketed text without a subquery is evaluated by the
                    ' database. Minus is matched only as " - " with spaces, so a negative number
                    ' alone does not select this branch.
                    If MStrings.ContainsAny(sExp, False, "[", "]", "+", " - ", _
                                    "*", "/", "&", "^") And Not _
                                    MStrings.Contains(sExp, "select ", False, 0) Then
                        sExp = MReplace.ReplaceSomethingInBracketsByDataTable(sExp, dtA, Nothing)
                        If MsSqlCurrent Then
                            ' The digit rewrite for division is applied only on SQL Server.
                            sExp = IxbeVex.MSql.ReplaceDigitsForFloatWhenDividing(sExp)
                        End If
                        ' An expression that the substitution leaves empty returns "".
                        If sExp = "" Then
                            ExecExpression = ""
                            Exit Function
                        End If
                        ' Decimal commas between digits are converted, so "2,5*3" becomes "2.5*3".
                        ' The pattern needs a digit on both sides of the comma.
                        If sExp Like "*#,#*" Then sExp = MNumbers.ReplaceCommaToDotInNumbers(sExp, False)
                        ' FROM is added only when dtA supplied a table name. Otherwise the query
                        ' selects the bare expression.
                        sQuery = "SELECT TOP 1 " & MStrings.Parentheses(sExp, "(", ")", True) & " AS TEST" & If(sTable > "", " FROM " & sTable, "")

                        ' The query is narrowed to the row's ID. GetFieldValue is called with row
                        ' -1 here, not iRow. An ID of "0" leaves the query unfiltered.
                        If Not dtA Is Nothing AndAlso dtA.Rows.Count > 0 AndAlso dtA.Columns.Contains("ID") Then
                            sId = CStr(IxbeVex.MDatasets.GetFieldValue(dtA, "ID", -1, "", "", False, Nothing, False, False, "", False, "", False, -1))
                            sWhere = "ID=" & sId
                            If sId <> "0" Then sQuery = IxbeVex.MSql.AddExpToWhere(sQuery, sWhere)
                        End If

                        ' sFinalExp_out receives the query as built, even when it is not run
                        ' below.
                        sFinalExp_out = sQuery
                        ' The query runs here only when no brackets remain. Otherwise sValue stays
                        ' "", and the fallback block retries the query after replacing angle
                        ' placeholders and subqueries.
                        If Not MStrings.ContainsBrackets(sQuery, "[", "]") Then
                            sValue = MNumbers.GetValid(MDatasets.ExecSqlQuery(sQuery, Nothing, Nothing, 0, False, "", False, "", False, False, False, "", "", False), "", False)
                        Else
                            Debug.Assert(True)
                        End If
                    Else
                        ' A single bracketed name made only of letters, digits and underscores,
                        ' such as "[Qty]", is read straight from dtA row iRow. "[Unit Price]"
                        ' contains a space, so it goes on to the query branches.
                        If MStrings.IsInBrackets(sExp, "[", "]", True) And Not MStrings.RemoveBrackets(sExp, "[", "]") Like "*[!A-zА-я0-9_]*" Then
                            sValue = CStr(IxbeVex.MDatasets.GetFieldValue(dtA, MStrings.RemoveBrackets(sExp, "[", "]"), -1, "", "", False, Nothing, False, False, "", False, "", False, iRow))
                        Else
                            ' An AfterSubstrRev('text','delim') call is evaluated locally, without
                            ' a query. The first quoted argument is the text, the trimmed,
                            ' unquoted argument after the comma is the delimiter, and both go to
                            ' MStrings.AfterSubstrRev.
                            If MStrings.StartsWith(sExp, "AfterSubstrRev('", False) Then
                                'for Me.Refresh:   Control.Name = tblObjects.ControlName AND MyField = AfterSubstrRev([Where],'MyField=',False)
                                sValue = MStrings.AfterAndBeforeSubstr(sExp, "'", "'", True, False, False, True, 1, "")
                                sValue = MStrings.AfterSubstrRev(sValue, MStrings.RemoveQuotes(Trim(MStrings.AfterAndBeforeSubstr(sExp, ",", ")", True, False, False, True, 1, "")), False, False), False, True, False, -1, 0)
                            Else
                                ' FROM sTable is added only if the expression names a field of
                                ' sTable from its ";"-separated field line. sKeyFieldInfo, when
                                ' given, becomes its WHERE.
                                sFieldsLine = GetDbTableFieldsLine(sTable)
                                If MStrings.ContainsAnySubstrByLine(sExp, True, sFieldsLine, ";") Then
                                    sFrom = " FROM " & sTable & IIf(sKeyFieldInfo > "", " WHERE " & sKeyFieldInfo, "")
                                End If
                                If MsSqlCurrent Then
                                    ' SQL Server cannot select a predicate directly, so boolean
                                    ' expressions are either decided in memory here or wrapped in
                                    ' CASE WHEN ... THEN 1 ELSE 0 END below.
                                    bSimpleExp = MMisc.IsSimpleBooleanExpression(sExp, False, sCondition)
                                    If bSimpleExp Then
                                        ' A single comparison with no AND/OR is decided without a
                                        ' query when both sides are literals. For "5 > 3", left
                                        ' "5" and right "3" go to CompareTwoValues with
                                        ' sCondition, and the result is passed through MyAbs.
                                        If MStrings.SubstringCount(sExp, sCondition, False, Nothing) = 1 And Not MStrings.ContainsAny(sExp, False, " AND ", " OR ") Then
                                            sLeft = Trim(MStrings.BeforeSubstr(sExp, sCondition, False, 1, True, True, False, 0))
                                            sRight = Trim(MStrings.AfterSubstr(sExp, sCondition, False, 1, False, False, 1, 0))
                                            If Not IxbeVex.MSql.IsExpression(sLeft, False, "", "", "") AndAlso Not IxbeVex.MSql.IsExpression(sRight, False, "", "", "") Then
                                                sLeft = MStrings.RemoveSurround(sLeft, Chr(34), "'", "#")
                                                sRight = MStrings.RemoveSurround(sRight, Chr(34), "'", "#")
                                                If IsNumeric(sLeft) And IsNumeric(sRight) _
                                                Or MStrings.IsInQuotes(sLeft, False, False) And IsNumeric(sRight) Then
                                                    sValue = MNumbers.MyAbs(MNumbers.CompareTwoValues(sLeft, sRight, sCondition, "", False, Nothing))
                                                End If
                                            Else
                                                Debug.Assert(True)
                                            End If
                                        End If
                                    End If
                                    ' If the in-memory check gave nothing, the database evaluates
                                    ' the CASE form. Column 0 of the first row becomes the value.
                                    If sValue = "" Then
                                        sQuery = "SELECT TOP 1 CASE WHEN " & MStrings.Parentheses(sExp, "(", ")", True) & " THEN 1 ELSE 0 END " & sFrom
                                        dt = MDatasets.MyOpenDataTable(sQuery, sError_out)
                                        sValue = CStr(IxbeVex.MDatasets.GetFieldValue(dt, "", 0, "", "", False, Nothing, False, False, "", False, "", False, -1))
                                    End If
                                Else
                                    ' On other engines the expression is selected as is, with the
                                    ' optional FROM. Rows are checked before reading.
                                    sQuery = "SELECT TOP 1 " & MStrings.Parentheses(sExp, "(", ")", True) & sFrom
                                    dt = MDatasets.MyOpenDataTable(sQuery, sError_out)
                                    If dt.Rows.Count > 0 Then sValue = CStr(IxbeVex.MDatasets.GetFieldValue(dt, "", 0, "", "", False, Nothing, False, False, "", False, "", False, -1))
                                    Debug.Assert(CountRecords(sTable, "", False, True) > 0 Or Day(Now) = 19)
                                End If
                                ' When dtA is open but empty and the first query reported no
                                ' error, the query is re-aimed at tblSettings. For example,
                                ' "SELECT TOP 1 ([A]+1) FROM tblX" becomes "SELECT TOP 1 ([A]+1)
                                ' FROM tblSettings".
                                If IxbeVex.MDatasets.DataTableIsOpen(dtA, True, False, 0) And IxbeVex.MDatasets.MyRecordCount(dtA) = 0 And sError_out = "" Then
                                    sQuery = MStrings.BeforeSubstrRev(sQuery, " FROM ", False, False) & " FROM tblSettings"
                                    dt = MDatasets.MyOpenDataTable(sQuery, sError_out)
                                    If dt.Rows.Count > 0 Then sValue = CStr(IxbeVex.MDatasets.GetFieldValue(dt, "", 0, "", "", False, Nothing, False, False, "", False, "", False, -1))
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
        'probably values were in brackets
        If sValue = "" Then
            ' The fallback needs the shared connection open and a built query. Placeholders in
            ' angle brackets are filled from dtA row iRow, and subqueries are replaced with
            ' values, defaulting to "NULL".
            If Con.State = ConnectionState.Open And sQuery > "" Then
                sSql = sQuery
                sSql = MReplace.ReplaceSomethingInAngles(sSql, dtA, iRow, "", "", True, True, True)
                sSql = ReplaceSubqueriesWithValues(sSql, "NULL", "", 0)
                If MStrings.Contains(sSql, "NULL", False, 0) Then
                    ' From here on, errors in SQL containing NULL do not stop the function. Err is
                    ' checked after the second open attempt.
                    On Error Resume Next
                End If
                ' The SQL is adapted to the current engine before it is opened.
                If MsSqlCurrent Then
                    sSql = MSqlServer.PrepareSqlForMSSQL(sSql, "", "", False)
                Else
                    sSql = IxbeVex.MSql.PrepareMaskForSql(sSql)
                End If
                dt = MDatasets.MyOpenDataTable(sSql, "")
                If IxbeVex.MDatasets.DataTableIsOpen(dt, True, False, 0) Then
                    'nothing
                    Debug.Assert(True)
                Else
                    ' A failed open on SQL Server is retried after another PrepareSqlForMSSQL
                    ' pass. Any pending Err description is copied to sError_out.
                    If MsSqlCurrent Then
                        sSql = MSqlServer.PrepareSqlForMSSQL(sSql, "", "", False)
                        dt = MDatasets.MyOpenDataTable(sSql, "")
                    End If
                    If Err.Number <> 0 Then sError_out = Err.Description
                End If
                Debug.Assert(IxbeVex.MDatasets.DataTableIsOpen(dt, True, False, 0) Or Day(Now) = 27)
                If IxbeVex.MDatasets.DataTableIsOpen(dt, True, False, 0) Then
                    If dt.Rows.Count > 0 Then
                        sValue = CStr(IxbeVex.MDatasets.GetFieldValue(dt, "", 0, "", "", False, Nothing, False, False, "", False, "", False, -1))
                    Else
                        ' When an unfiltered query returns no rows, the SELECT list alone is run
                        ' without a table, provided its parentheses balance. For example, "SELECT
                        ' TOP 1 (2*3) FROM tblX" on an empty tblX becomes "SELECT TOP 1 (2*3)".
                        If Not MStrings.Contains(sSql, " WHERE ", False, 0) Then
                            sTmp = MStrings.BeforeSubstr(sSql, " FROM", False, 1, True, True, False, 0)
                            If MStrings.SubstringCount(sTmp, "(", False, Nothing) = _
                                    MStrings.SubstringCount(sTmp, ")", False, Nothing) Then
                                dt = MDatasets.MyOpenDataTable(sTmp, "")
                                If IxbeVex.MDatasets.DataTableIsOpen(dt, True, False, 0) Then
                                    If dt.Rows.Count > 0 Then sValue = MNumbers.GetValid(IxbeVex.MDatasets.GetFieldValue(dt, "", 0, "", "", False, Nothing, False, False, "", False, "", False, -1), "", False)
                                End If
                            End If
                        End If
                    End If
                End If
                dt = Nothing
            End If
        End If

        ' The result is "" whenever no branch produced a value.
        ExecExpression = sValue
    End Function

#End Region


End Class
