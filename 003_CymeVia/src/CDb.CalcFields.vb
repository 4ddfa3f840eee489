' Adds a column taken from another table to a stored view and edits or validates calculated-field
' expressions in view SQL. AddFieldFromOtherTable reads the view text with GetViewSql and splits
' it with ParseSql. It rebuilds the field list and the FROM clause with a LEFT JOIN, or pushes the
' new column down into a "qdf" union subview first. Each rebuilt statement must pass ValidateSql
' before SetViewSql stores it. GetTotalsLine turns the "<table>.Totals" setting into "field=value"
' pairs for a grid footer.
Imports System.ComponentModel
Imports System.Data.OleDb
Imports IxbeVex.MDatasets
Imports IxbeVex.MFiles
Imports IxbeVex.MStrings
Imports IxbeVex.MArraysAndCollections
Imports IxbeVex.MProcesses
Imports IxbeVex.MSql
Imports IxbeVex.MsgBoxes

Partial Public Class CDb

#Region "Table"

    ''' <summary>
    ''' add new field to view from linked new table (outer join)
    ''' </summary>
    '''<param name="sOtherTable">table linked to view or table view</param>
    '''<param name="sOtherTableField">source field of linked table</param>
    '''<param name="sForeignKey">field of current view for linking to new field</param>
    '''<param name="sOtherTableKey">key field of linked table</param>
    '''<param name="sField">new field name of view</param>
    Private Shared Sub AddFieldFromOtherTable(ByVal sView As String, ByVal sOtherTable As String, ByVal sOtherTableField As String, _
            ByVal sForeignKey As String, ByVal sOtherTableKey As String, ByVal sField As String, ByVal sFieldCaption As String)

        Dim sViewSql As String, sTable As String, sFields As String, sWhere As String, sCurTableField As String
        Dim bViewAlreadyHasThisTable As Boolean, bAllFieldsInQuery As Boolean, sSubView As String, sOrigTables As String
        Dim iField As Integer, asFields() As String, asSubViews() As String, iSubView As Integer
        Dim iOpenerBrPos As Integer, iCommaPos As Integer, iAsPos As Integer
        Dim sDbTable As String, iSuccessfulFields As Integer, sDbTables As String
        Dim sAliasTable As String, sSubViews As String, sPartView As String
        Dim sWholeFields As String, sSql As String, sNewFields As String
        Dim iGroupPos As Integer, iTailPos As Integer, iOrderPos As Integer

        bViewAlreadyHasThisTable = False
        bAllFieldsInQuery = False
        iSuccessfulFields = 0

        sViewSql = GetViewSql(sView, True, "")
        sWhere = ""
        sTable = ""
        sFields = ""
        sSql = ""
        sNewFields = ""
        If (sViewSql = "") Then Exit Sub

        sDbTable = GetBaseDbTable(sView, "", "")
        ParseSql(sViewSql, sFields, sTable, sWhere)
        ' The first name in the FROM clause, with leading "(" removed: "((qdfA LEFT JOIN tblB ON
        ' ..." yields "qdfA". Join conditions below use it as the prefix for the foreign key.
        sSubView = RemoveAllStartSubstrs(sTable, True, "(")
        sSubView = BeforeSubstr(sSubView, " ")

        If ContainsWholeWord(sTable, sOtherTable) Then
            bViewAlreadyHasThisTable = True
            ' The pattern needs a space on each side, so it matches a selected "Table.Field" that
            ' is followed by " AS alias" or sits between other tokens.
            bAllFieldsInQuery = sFields Like "* " & sOtherTable & "." & sOtherTableField & " *"
        ElseIf sSubView Like "qdf*" Then
            sSubViews = GetViewSql(sSubView, True, "")
            sDbTables = GetFromClauseTables(sViewSql, sTable)
            ' The union route is taken only when none of the view's FROM tables already has the
            ' source field.
            If NoOneTableHasField(sDbTables, sOtherTableField) Then
                If Contains(sSubViews, " UNION ") Then
                    sOrigTables = GetFromClauseTables(sSubViews)
                    sOrigTables = GetUniqueItems(sOrigTables)
                    ' The list is given a leading ";" so that its first item is also tested for a
                    ' "tbl" start; the route continues only when every union member is another
                    ' view.
                    If Not Contains(";" & sOrigTables, ";tbl", True) Then
                        asSubViews = Split(sOrigTables, ";")
                        For iSubView = 0 To UBound(asSubViews)
                            sPartView = asSubViews(iSubView)
                            ' The recursion adds the field to each union member. It stops at the
                            ' first member that still lacks the field afterwards, leaving earlier
                            ' members changed.
                            AddFieldFromOtherTable(sPartView, sOtherTable, sOtherTableField, sForeignKey, sOtherTableKey, sField, sFieldCaption)
                            If FieldExistsInDbTable(sPartView, sField, "", "") Then
                                iSuccessfulFields = iSuccessfulFields + 1
                            Else
                                Exit Sub
                            End If
                        Next
                        If iSuccessfulFields = UBound(asSubViews) + 1 Then
                            sSql = sSubViews & " "
                            For iSubView = 0 To UBound(asSubViews)
                                sPartView = asSubViews(iSubView)
                                ' Each " FROM member " becomes ", field FROM member ", so every
                                ' SELECT of the union ends with the new column.
                                sSql = Replace(sSql, " FROM " & sPartView & " ", ", " & sField & " FROM " & sPartView & " ", , , CompareMethod.Text)
                            Next iSubView
                        End If
                        If ValidateSql(sSql, True) Then
                            SetViewSql(sSubView, sSql)
                            sSql = sViewSql
                            ' Only the first " FROM " is replaced, so the outer SELECT gains
                            ' "subview.field" at the end of its own field list.
                            sSql = Replace(sSql, " FROM ", ", " & sSubView & "." & sField & " FROM ", , 1, CompareMethod.Text)
                            If Contains(sSql, " GROUP BY ") Then
                                ' Under GROUP BY the new field must also be grouped. The field is
                                ' inserted at the end of the GROUP BY list, before any HAVING or
                                ' ORDER BY.
                                iGroupPos = InStrRev(sSql, " GROUP BY ", -1, CompareMethod.Text)
                                iTailPos = InStr(iGroupPos, sSql, " HAVING ", CompareMethod.Text)
                                iOrderPos = InStr(iGroupPos, sSql, " ORDER BY ", CompareMethod.Text)
                                ' The insert point is whichever of HAVING or ORDER BY comes first
                                ' after the last GROUP BY, or the end of the text. For "SELECT a,
                                ' q.f FROM q GROUP BY a ORDER BY a" this gives "... GROUP BY a,
                                ' q.f ORDER BY a".
                                If iTailPos = 0 Or (iOrderPos > 0 And iOrderPos < iTailPos) Then iTailPos = iOrderPos
                                If iTailPos = 0 Then iTailPos = Len(sSql) + 1
                                sSql = Left(sSql, iTailPos - 1) & ", " & sSubView & "." & sField & Mid(sSql, iTailPos)
                            End If
                            SetViewSql(sView, sSql)
                            UpdateFieldCaption(sView, sField, sFieldCaption, True)
                        End If
                        ' A union of views is finished here whether or not validation passed.
                        ' Other cases fall through to the plain join code below.
                        Exit Sub
                    End If
                    End If
                End If
            End If

        If bViewAlreadyHasThisTable Then
            ' If the field is not yet selected, the table is already joined and only the select
            ' item is added.
            If Not bAllFieldsInQuery Then
                sNewFields = sFields & ", " & sOtherTable & "." & sOtherTableField & " AS " & sField
            Else
                ' The field is already selected, so the table is joined a second time under an
                ' alias not yet used in the SQL. This keeps the two copies apart.
                sAliasTable = GetFreeAliasBySql(sViewSql)
                sNewFields = sFields & ", " & sAliasTable & "." & sOtherTableField & " AS " & sField
                ' Existing joins are wrapped in parentheses before another LEFT JOIN is chained
                ' on.
                If Contains(sTable, " JOIN ") Then sTable = Parentheses(sTable)

                ' The match is tested and the expression is cut on bracket-free SQL, so a
                ' bracketed alias is found and located alike.
                If RemoveAllBrackets(sViewSql) Like "* AS " & sForeignKey & "[, ]*" Then
                    ' When the view aliases some expression as the foreign key, the join uses that
                    ' source instead. It is the text after the nearest preceding comma or space,
                    ' so "t.Id AS CustId" gives "t.Id".
                    sForeignKey = AfterAnySubstrRev(BeforePattern(RemoveAllBrackets(sViewSql), " AS " & sForeignKey & "[, ]"), True, ",", " ")
                    sTable = sTable & " LEFT JOIN " & sOtherTable & " " & sAliasTable & " ON " & sForeignKey & " = " & sAliasTable & "." & sOtherTableKey
                Else
                    sTable = sTable & " LEFT JOIN " & sOtherTable & " " & sAliasTable & " ON " & sSubView & "." & sForeignKey & " = " & sAliasTable & "." & sOtherTableKey
                End If
            End If
        Else 'view not has this table
            sWholeFields = GetFieldsLine(sView, ";", False)
            asFields = Split(sWholeFields, ";")
            ' The trailing comma lets the last item be cut out the same way as the others. The
            ' loop takes one item per known field of the view.
            sFields = Trim(sFields) & ","

            For iField = 0 To UBound(asFields)
                iOpenerBrPos = InStr(sFields, "(")
                iCommaPos = InStr(sFields, ",")

                ' A "(" before the next comma marks a function call whose arguments contain
                ' commas. The item is cut after " AS " plus the alias token instead of at the
                ' first comma.
                If iOpenerBrPos < iCommaPos And iOpenerBrPos > 0 Then
                    iAsPos = InStr(sFields, " AS ")
                    sCurTableField = Left(sFields, iAsPos + 3) & BeforeNearestSubstr(Trim(Mid(sFields, iAsPos + 4)), True, ",", " ")
                    sFields = Trim(Mid(sFields, Len(sCurTableField) + 2))
                Else
                    sCurTableField = Trim(BeforeSubstr(sFields, ","))
                    sFields = Trim(Mid(sFields, Len(sCurTableField) + 2))

                    'if current sCurTable doesn't contain delimiting dot then
                    ' add this table to this sCurTable
                    If Not sCurTableField Like "*.*" Then
                        sAliasTable = MSql.GetTableOfFieldBySql(sViewSql, sCurTableField, True, "")
                        ' A bare field gets its own table as prefix so it cannot become
                        ' ambiguous once the other table is joined.
                        If sAliasTable > "" Then sCurTableField = sAliasTable & "." & sCurTableField
                    End If
                End If

                sNewFields = IIf(sNewFields > "", sNewFields & ", ", "") & sCurTableField
            Next iField

            ' The new item is skipped if the field name already appears as a whole word in the
            ' list.
            If Not ContainsWholeWord(sNewFields, sField, True) Then
                sNewFields = sNewFields & ", " & sOtherTable & "." & sOtherTableField & " AS " & sField
            End If

            If Not ContainsWholeWord(sTable, sOtherTable) Then
                ' Parentheses around existing joins are added only when the current database is
                ' not MS SQL.
                If Contains(sTable, " JOIN ") And Not g_oConfig.MsSqlCurrent Then sTable = Parentheses(sTable)
                If RemoveAllBrackets(sViewSql) Like "* AS " & sForeignKey & "[, ]*" Then
                    sForeignKey = AfterAnySubstrRev(BeforePattern(RemoveAllBrackets(sViewSql), " AS " & sForeignKey & "[, ]"), True, ",", " ")
                    sTable = sTable & " LEFT JOIN " & sOtherTable & " ON " & sForeignKey & " = " & sOtherTable & "." & sOtherTableKey
                Else
                    sTable = sTable & " LEFT JOIN " & sOtherTable & " ON " & sSubView & "." & sForeignKey & " = " & sOtherTable & "." & sOtherTableKey
                End If
            End If
        End If

        sNewFields = Trim(sNewFields)
        ' Stray commas left at either end by the item loop are removed before the SELECT is
        ' assembled.
        sNewFields = Trim(RemoveAllStartAndEndSubstrs(sNewFields, True, ","))

        sSql = "SELECT " & sNewFields & " FROM " & sTable & IIf(sWhere > "", " WHERE " & sWhere, "")

        ' The rebuilt view is stored and its caption set only if the new SQL validates; otherwise
        ' the view is left untouched.
        If ValidateSql(sSql, False) Then
            SetViewSql(sView, sSql)
            UpdateFieldCaption(sView, sField, sFieldCaption, True)
        End If

    End Sub

    ''' <summary>
    ''' Returns True for an empty list, and False as soon as one ";"-separated table has the field.
    ''' </summary>
    Private Shared Function NoOneTableHasField(ByVal sDbTablesLine As String, ByVal sField As String, Optional ByVal sTablesDelim As String = ";") As Boolean
        If sDbTablesLine = "" Then Return True
        Dim asDbTables() As String, iTable As Integer, sDbTable As String
        asDbTables = Split(sDbTablesLine, ";")
        For iTable = 0 To UBound(asDbTables)
            sDbTable = asDbTables(iTable)
            If FieldExistsInDbTable(sDbTable, sField, "", "") Then Return False
        Next iTable
        Return True
    End Function

    Private Shared Function ValidateCalcFieldFormula(ByVal sFormula As String, ByVal sDbTable As String) As Boolean
        Dim sSql As String, oDt As DataTable, sErr As String
        Dim bOpen As Boolean

        If Trim(sFormula) = "" Or Trim(sDbTable) = "" Then Return False
        ' The trial query selects one row with the formula added as an extra column; the formula
        ' is valid if the result opens.
        sSql = "SELECT TOP 1 *, " & Parentheses(sFormula) & " FROM " & Brackets(sDbTable)
        oDt = GetDataTableBySql(sSql, Nothing, Nothing, False, False, False, Nothing, "", "", "", 0)
        bOpen = DataTableIsOpen(oDt)
        If Err.Number <> 0 Then sErr = Err.Description
        If Not bOpen Then
            ' On failure the same formula is retried against the paired table of sDbTable.
            sSql = "SELECT TOP 1 *, " & Parentheses(sFormula) & " FROM " & Brackets(GetPairTable(sDbTable, True))
            oDt = GetDataTableBySql(sSql, Nothing, Nothing, False, False, False, Nothing, "", "", "", 0)
            bOpen = DataTableIsOpen(oDt)
        End If
        ' The table check only runs for its debug assertions; its result is discarded.
        If Not bOpen Then CheckAllTablesExistInSql(sSql)
        Return bOpen
    End Function

    ''' <summary>
    ''' Finds every "tbl" occurrence and asserts in debug builds for each table that does not exist.
    ''' Returns a message naming the last missing table, or "1" when all exist.
    ''' </summary>
    Private Shared Function CheckAllTablesExistInSql(ByVal sSql As String) As String
        Dim iTable As Integer, sDbTable As String, sRes As String, sTableAlias As String
        If Trim(sSql) = "" Then Return ""
        sRes = ""
        Do While True
            iTable = InStr(iTable + 1, sSql, "tbl")
            If iTable > 0 Then
                sDbTable = Mid(sSql, iTable)
                ' A preceding "[" means the name runs to "]". Otherwise it ends at the nearest
                ' space or dot, so "tblA.Price" gives "tblA".
                sTableAlias = Mid(sSql, iTable - 1, 1)
                If sTableAlias = "[" Then
                    sDbTable = BeforeSubstr(sDbTable, "]")
                Else
                    sDbTable = BeforeNearestSubstr(sDbTable, True, " ", ".")
                End If
                If Not DbTableExists(sDbTable, False) Then
                    sRes = "Таблица '" & sDbTable & "' в базе данных не найдена!"
                    Debug.Assert(False, sRes)
                End If
            Else
                Exit Do
            End If
        Loop
        Return IIf(sRes > "", sRes, "1")
    End Function

    ''' <summary>
    ''' Returns the expression behind "expr AS field" or "expr AS [field]" in the SELECT list, e.g.
    ''' "Price*Qty" for "Price*Qty AS Total". The SQL is read from sView when none is given; the
    ''' result is "" when no item matches.
    ''' </summary>
    Private Shared Function GetFieldExpBySql(ByVal sField As String, Optional ByVal sSql As String = "", Optional ByVal sView As String = "") As String
        Dim iField As Integer, asFields() As String, sFieldExp As String, sNextField As String

        If sSql = "" And sView > "" Then sSql = GetViewSql(sView, True, "")
        If sSql = "" Then Return ""
        sFieldExp = ""
        asFields = GetSelectArray(sSql, False, "", "", False)

        For iField = 0 To UBound(asFields)
            sNextField = Trim(asFields(iField))
            If LikesAny(sNextField, False, "* AS " & sField, "* AS [" & sField & "]") Then
                ' The cut is at the last " AS ", so an AS inside the expression itself stays in
                ' the result.
                sFieldExp = BeforeSubstrRev(sNextField, " AS ", False, False)
                Exit For
            End If
        Next

        Return sFieldExp
    End Function

    Private Shared Sub ChangeCalcFieldFormula(ByVal sView As String, ByVal sCalcField As String, _
        ByVal sOldFormula As String, ByVal sNewFormula As String)

        Dim sSql As String
        Dim sNewSql As String

        sSql = GetViewSql(sView, True, "")
        ' Brackets are stripped from the SQL and both formulas, so matching ignores bracket
        ' quoting. The stored SQL therefore loses its brackets.
        sSql = RemoveAllBrackets(sSql)
        sOldFormula = RemoveAllBrackets(sOldFormula)
        sNewFormula = RemoveAllBrackets(sNewFormula)

        ' Four forms are tried in order: the bare formula, then the parenthesized one, each
        ' followed by a comma or a space. Only the first occurrence is replaced.
        If Contains(sSql, sOldFormula & " AS " & sCalcField & ",") Then
            sNewSql = Replace(sSql, sOldFormula & " AS " & sCalcField & ",", sNewFormula & " AS " & sCalcField & ",", , 1)
        ElseIf Contains(sSql, sOldFormula & " AS " & sCalcField & " ") Then
            sNewSql = Replace(sSql, sOldFormula & " AS " & sCalcField & " ", sNewFormula & " AS " & sCalcField & " ", , 1)
        ElseIf Contains(sSql, "(" & sOldFormula & ") AS " & sCalcField & ",") Then
            sNewSql = Replace(sSql, "(" & sOldFormula & ") AS " & sCalcField & ",", "(" & sNewFormula & ") AS " & sCalcField & ",", , 1)
        ElseIf Contains(sSql, "(" & sOldFormula & ") AS " & sCalcField & " ") Then
            sNewSql = Replace(sSql, "(" & sOldFormula & ") AS " & sCalcField & " ", "(" & sNewFormula & ") AS " & sCalcField & " ", , 1)
        Else
            ' No form matched: a debug assertion fires and the bracket-free SQL is saved unchanged
            ' if it validates.
            Debug.Assert(False)
            sNewSql = sSql
        End If

        ' For MS SQL the edited statement is converted with PrepareSqlForMSSQL before validation
        ' and saving.
        If MApp.g_oConfig.MsSqlCurrent Then sNewSql = MSqlServer.PrepareSqlForMSSQL(sNewSql, "", "", False)
        If ValidateSql(sNewSql, True) Then SetViewSql(sView, sNewSql)
    End Sub

    ''' <summary>
    ''' get line for footer of datagrid by dbtable
    ''' </summary>
    Public Shared Function GetTotalsLine(ByVal sDbTable As String, ByVal sGridSql As String, Optional ByVal bSubTable As Boolean = False) As String

        Dim oColls As New Dictionary(Of String, String)
        Dim sRowsLine As String, i As Integer, asTotals() As String, sRowDelim As String, sTotField As String
        Dim sFromClause As String, sWhereClause As String, sGroupExp As String
        Dim sTotExp As String

        ' Any runtime error jumps to L0, so the function returns its default value instead of a
        ' partial line.
        On Error GoTo L0

        ' The setting holds rows of "field|group expression", separated by the delimiter
        ' GetRowDelim picks.
        sRowsLine = ReadDbSetting(sDbTable & ".Totals")

        If sRowsLine > "" Then
            ' The grid's FROM and WHERE clauses are cut out so each total is computed over the
            ' same rows the grid shows.
            sFromClause = AfterSubstr(sGridSql, " FROM ")
            sFromClause = BeforeNearestSubstr(sFromClause, True, " WHERE ", " ORDER BY ")
            sWhereClause = AfterSubstr(sGridSql, " WHERE ")
            sWhereClause = BeforeSubstr(sWhereClause, " ORDER BY ")
            sRowDelim = GetRowDelim(sRowsLine)
            asTotals = Split(sRowsLine, sRowDelim)
            For i = 0 To UBound(asTotals)
                sTotField = ""
                sGroupExp = ""
                sTotExp = ""
                sTotField = BeforeSubstr(asTotals(i), "|")
                sGroupExp = AfterSubstr(asTotals(i), "|")
                If sTotField > "" Then
                    sTotExp = GetGroupOperationValue(sTotField, sGroupExp, sFromClause, sWhereClause)
                    If sTotExp > "" Then
                        ' Several totals for one field are kept in one entry, separated by vbCr.
                        If oColls.ContainsKey(sTotField) Then
                            oColls(sTotField) = oColls(sTotField) & vbCr & sTotExp
                        Else
                            oColls.Add(sTotField, sTotExp)
                        End If
                    End If
                End If
            Next
        End If

        ' The dictionary becomes "field=value" pairs joined by ";"; with no setting it is built
        ' from an empty dictionary.
        GetTotalsLine = GetFullStringByDictionary(oColls, ";", "=")
        oColls = Nothing

        Exit Function
L0:
    End Function

#End Region

End Class
