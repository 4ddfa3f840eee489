' Reads per-table sub table definitions from settings and turns them into a dataset of child
' tables for an opened record, with helpers for sorting, existence checks, relation lookup and
' link button settings. A definition string holds rows, each naming a sub table followed by
' pipe-separated relation type, bound field, operator, master field, an optional extra condition
' and an optional flag. GetSubTables chooses between a shared setting and a per-user or per-role
' setting. GetSubTablesDataSet walks those rows, builds each child query through GetSubTableSql,
' applies or toggles a requested sort, and attaches captions, keys and totals to each filled table
' as extended properties. The link button helpers read and rewrite a space-separated list of
' Field=Number pairs kept in a table setting.
Option Strict Off
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Drawing
Imports IxbeVex
Imports IxbeVex.MCases


Partial Public Class CDb

#Region "SubTables: new design"

    ''' <summary>
    ''' Returns the trimmed sub table definition for sDbTable and reports through
    ''' bPersonateSubTables_out whether the per-user or per-role variant was used; dtSettings, when
    ''' given, is searched before the database settings.
    ''' </summary>
    Shared Function GetSubTables(sUserIdOrRole As String, sDbTable As String, Optional ByRef bPersonateSubTables_out As Boolean = False,
    Optional ByRef dtSettings As DataTable = Nothing) As String
        Dim sSubTables As String = ""
        Dim bFoundInSession As Boolean
        Dim sPersonateSubTables As String = ""
        Dim sSettingName As String

        ' Cleared first so the early return for "0" also reports False.
        bPersonateSubTables_out = False
        ' A user or role of "0" never gets sub tables.
        If sUserIdOrRole = "0" Then
            GetSubTables = ""
            Exit Function
        End If
        ' The personate flag is read from dtSettings first, and the database setting is read only
        ' when FindValue reports no match there.
        sSettingName = sDbTable & ".PersonateSubtables"
        If dtSettings IsNot Nothing Then
            sPersonateSubTables = FindValue(dtSettings, sSettingName, "", "0", "SettingValue", Nothing, bFoundInSession)
        End If
        If bFoundInSession = False Then
            sPersonateSubTables = ReadDbSetting(sSettingName, "", Nothing, Nothing, False, False, False)
        End If
        ' Example: for tblOrders with flag "1" and role "5" the setting read is
        ' "5.tblOrders.SubTables"; with an empty or "0" flag it is "tblOrders.SubTables".
        If sPersonateSubTables = "" Or sPersonateSubTables = "0" Then
            sSettingName = sDbTable & ".SubTables"
        ElseIf sPersonateSubTables = "1" Then
            sSettingName = sUserIdOrRole & "." & sDbTable & ".SubTables"
        End If
        ' Reset so a hit in the first lookup does not stop the database read for the second
        ' setting.
        bFoundInSession = False
        If dtSettings IsNot Nothing Then
            sSubTables = FindValue(dtSettings, sSettingName, "", "0", "SettingValue", Nothing, bFoundInSession)
        End If
        If bFoundInSession = False Then
            sSubTables = ReadDbSetting(sSettingName, "", Nothing, Nothing, False, False, False)
        End If
        bPersonateSubTables_out = CBoolPS(sPersonateSubTables)
        Return Trim(sSubTables)
    End Function

    ''' <summary>
    ''' Parses the definition into a DataTable with one row per sub table and stores each sub
    ''' table's field list on it as an extended property.
    ''' </summary>
    Shared Function GetSubTablesDefinitionDataTable(sUserIdOrRole As String, sDbTable As String,
    Optional ByRef sSubTables_out As String = "",
    Optional ByRef bPersonateSubtables_out As Boolean = False) As DataTable

        Dim iSubTable As Integer
        Dim sSubTable, sSubTableFields As String

        ' A non-empty sSubTables_out is used as given and skips the settings read; when read here,
        ' the personate flag also flows back to the caller.
        If sSubTables_out = "" Then
            sSubTables_out = GetSubTables(sUserIdOrRole, sDbTable, bPersonateSubtables_out)
        End If
        ' "~" separates rows and "|" separates the columns, which are named in this order.
        GetSubTablesDefinitionDataTable = GetDataTableByFullString(sSubTables_out, "~", "|", "SubTable RelationType BoundField Op MainTableField AddCondition ReadOnly", "SubTables", Nothing)
        For iSubTable = 0 To GetSubTablesDefinitionDataTable.Rows.Count - 1
            sSubTable = ""
            sSubTableFields = ""
            sSubTable = GetSubTablesDefinitionDataTable.Rows(iSubTable).Item("SubTable") & ""
            ' Each field list goes under "<SubTable>Fields"; a row with an empty name writes an
            ' empty value under "Fields".
            If sSubTable > "" Then sSubTableFields = GetDbTableFields(sSubTable, ";", False, False, "", False, False, False)
            WriteExtendedProperty(GetSubTablesDefinitionDataTable, sSubTable & "Fields", sSubTableFields, False)
        Next

    End Function

    'Initialize and fill sub tables with data when opening record
    Shared Function GetSubTablesDataSet(sUserIdOrRole As String,
    iUserID As Integer,
    sDbTable As String,
    sKeyFieldValue As String,
    Optional sSubTableSort As String = "",
    Optional dsResult As DataSet = Nothing,
    Optional sSubTables As String = "") _
    As DataSet
        'Result:
        'DataSet dsResult with indexes containing required SubTable names

        On Error Resume Next

        ' GetSubTables returns nothing for "0", so that role is read as "1" here.
        If (sUserIdOrRole = "0") Then
            sUserIdOrRole = "1"
        End If

        Dim arrSubTablesList() As String
        Dim arrSubTableRow() As String
        Dim bPersonateSubTables As Boolean
        Dim dicSettings As Dictionary(Of String, String)
        Dim dtParentRecord As DataTable = Nothing
        Dim dtSettings As DataTable = Nothing
        Dim dtToFill As DataTable = Nothing
        Dim drParentRecord As DataRow
        Dim sError As String = ""
        Dim sDelimRows, sSubTable, sBoundField, sRelationType, sMasterTableField, sAddCondition, sSql, sKeyField, sSettingName, sColorizeCaption As String
        Dim sTableCaption, sFieldCaptions, sKeyFieldParentValue, sTotalsLine As String
        Dim sTableDescription As String
        Dim sMasterTableFieldValue As String = ""
        Dim iRow As Integer

        If dsResult Is Nothing Then
            dsResult = New DataSet
            ' Called on its own, the parent record is read by its key, so the sub tables bind to it.
            Dim oAdapter As New OleDbDataAdapter With {.SelectCommand = New OleDbCommand("SELECT * FROM " & Brackets(sDbTable, "[", "]") & " WHERE " & Brackets(GetKeyFieldByDbTable(sDbTable), "[", "]") & " = ?", Con())}
            ' The key value is sent as a positional OleDb parameter rather than joined into the
            ' SQL text.
            oAdapter.SelectCommand.Parameters.AddWithValue("?", sKeyFieldValue)
            dtParentRecord = New DataTable
            oAdapter.Fill(dtParentRecord)
        Else
            ' A passed dataset must hold the parent record under sDbTable. Its first column is the
            ' key used by FindInDataTable below.
            dtParentRecord = dsResult.Tables(sDbTable)
            sKeyFieldParentValue = dtParentRecord.Columns(0).ColumnName
        End If

        If sSubTables = "" Then
            sSubTables = GetSubTables(sUserIdOrRole, sDbTable)
        End If

        ' With no definition the dataset is returned without its "SubTables" extended property.
        If Trim(sSubTables) = "" Then
            Return dsResult
        End If

        Dim sSubTableRow, sSubTableSort_1, sSubTableSort_2 As String

        ' Rows are split on the delimiter GetDelim reports for this string.
        sDelimRows = GetDelim(sSubTables, vbCr)
        arrSubTablesList = Split(sSubTables, sDelimRows)

        ' Each row reads "SubTable|RelationType|BoundField|Op|MasterField[|AddCondition[|Flag]]";
        ' Op at index 3 is not read here, and rows with an empty first part, such as one left by a
        ' trailing delimiter, are skipped.
        For iRow = 0 To UBound(arrSubTablesList)
            ' All per-row values are cleared so nothing carries over from the previous sub table,
            ' notably the master field value when the parent lacks that column.
            sSubTableRow = ""
            sSubTable = ""
            sRelationType = ""
            sBoundField = ""
            sMasterTableField = ""
            sAddCondition = ""
            bPersonateSubTables = False
            sSql = ""
            sColorizeCaption = ""
            sMasterTableFieldValue = ""
            sSubTableRow = arrSubTablesList(iRow)
            arrSubTableRow = Split(sSubTableRow, "|")
            sSubTable = arrSubTableRow(0)
            If sSubTable > "" Then
                ' A name containing Cyrillic letters is taken as a table caption and mapped to its
                ' table name.
                If sSubTable Like "*[А-я]*" Then
                    sSubTable = GetDbTableByCaption(sSubTable, False, Con())
                End If
                Debug.Assert(LikesAny(sSubTable, True, "tbl*", "qdf*"))
                sRelationType = arrSubTableRow(1)
                sBoundField = arrSubTableRow(2)
                Debug.Assert(Not sBoundField Like "*[А-я]*")
                sMasterTableField = arrSubTableRow(4)
                ' Parts 5 and 6 are optional; shorter rows keep an empty condition and a False
                ' flag.
                If UBound(arrSubTableRow) >= 5 Then
                    sAddCondition = arrSubTableRow(5)
                End If
                If UBound(arrSubTableRow) >= 6 Then
                    bPersonateSubTables = CBoolPS(arrSubTableRow(6))
                End If
                ' The parent row is found by matching its first column to the key value; if it is
                ' missing, or lacks the master field, an empty master value goes to
                ' GetSubTableSql.
                drParentRecord = FindInDataTable(dtParentRecord, 0, sKeyFieldValue)
                If Not (drParentRecord Is Nothing) Then
                    If drParentRecord.Table.Columns.Contains(sMasterTableField) Then
                        sMasterTableFieldValue = GetValid(drParentRecord(sMasterTableField), "", False)
                    End If
                End If

                If sSubTable = "qdfCompanyMembers" Then
                    Debug.Assert(True)
                End If

                sSql = GetSubTableSql(sUserIdOrRole, sDbTable, sSubTable, sRelationType, sBoundField, sMasterTableField, sMasterTableFieldValue, sAddCondition, "", False)

                ' sSubTableSort has the form "SubTable|sort" and applies only when it names this
                ' sub table and every sort field exists in it.
                If sSubTableSort Like sSubTable & "|*" AndAlso
                    IsSortOnFields(AfterSubstr(sSubTableSort, sSubTable & "|", False, 1, False, False, 1, 0),
                        GetDbTableFields(sSubTable, ";", False, False, "", False, False, False)) Then
                    sSubTableSort_2 = AfterSubstr(sSubTableSort, sSubTable & "|", False, 1, False, False, 1, 0)
                    sSubTableSort_1 = GetGridSort(sUserIdOrRole, sDbTable, sSubTable, "")
                    ' Requesting the stored sort again flips its direction: stored and requested
                    ' "Amount" gives "Amount DESC", and stored and requested "Amount DESC" gives
                    ' "Amount". The result replaces the ORDER BY and is saved as the grid sort for
                    ' this user or role, table and sub table.
                    If sSubTableSort_2 = sSubTableSort_1 And sSubTableSort_2 > "" Then
                        If sSubTableSort_2 Like "* DESC" Then
                            sSubTableSort_2 = RemoveEndSubstr(sSubTableSort_2, " DESC", False, True)
                        Else
                            sSubTableSort_2 = sSubTableSort_2 & " DESC"
                        End If
                    End If
                    sSql = ChangeOrderByClause(sSubTableSort_2, sSql, Nothing, False)
                    UpdateGridSort(sUserIdOrRole, sDbTable, sSubTable, sSubTableSort_2)
                Else
                    ' Otherwise the reported sort is whatever ORDER BY the built SQL already has.
                    sSubTableSort_2 = GetOrderByClauseBySql(sSql)
                End If

                dtToFill = GetDataTableBySql(sSql, Nothing, Nothing, False, True, True, dsResult, "", sError, "", 0)
                ' A result with no columns is treated as a failed query and retried, first without
                ' ORDER BY and then with the WHERE clause replaced by "ID = 1"; in every case the
                ' first column becomes the key field.
                If dtToFill.Columns.Count > 0 Then
                    sKeyField = dtToFill.Columns(0).ColumnName
                Else
                    Debug.Print("GETSUBTABLESDATASET Debug.Assert FALSE")
                    sSql = ChangeOrderByClause("", sSql, Nothing, False)
                    dtToFill = GetDataTableBySql(sSql, Nothing, Nothing, False, True, True, dsResult, "", sError, "", 0)
                    If dtToFill.Columns.Count > 0 Then
                        Debug.Assert(True)
                    Else
                        sSql = ChangeWhereClause(sSql, "ID = 1")
                        dtToFill = GetDataTableBySql(sSql, Nothing, Nothing, False, True, True, dsResult, "", sError, "", 0)
                    End If
                    sKeyField = dtToFill.Columns(0).ColumnName
                End If
                sTableCaption = GetTableCaption(sSubTable, True)
                sTableDescription = ReadDbSetting(sSubTable & ".TableDescription", "", Nothing, Nothing, False, False, False)
                sFieldCaptions = GetFieldCaptions(sSubTable)
                ' PropertyCollection.Add throws when a key is already present, so these entries
                ' assume a table that does not carry them yet.
                dtToFill.ExtendedProperties.Add("SubTable", sSubTable)
                dtToFill.ExtendedProperties.Add("TableCaption", sTableCaption)
                dtToFill.ExtendedProperties.Add("TableDescription", sTableDescription)
                dtToFill.ExtendedProperties.Add("FieldCaptions", sFieldCaptions)
                dtToFill.ExtendedProperties.Add("KeyField", sKeyField)
                dtToFill.ExtendedProperties.Add("BoundField", sBoundField)
                dtToFill.ExtendedProperties.Add("SubTableSort", sSubTableSort_2)
                sTotalsLine = GetTotalsLine(sSubTable, sSql, True)
                ' An existing TotalsLine is overwritten only by a non-empty line, so an empty
                ' result never erases it.
                If dtToFill.ExtendedProperties.ContainsKey("TotalsLine") Then
                    If sTotalsLine > "" Then
                        dtToFill.ExtendedProperties("TotalsLine") = sTotalsLine
                    End If
                Else
                    dtToFill.ExtendedProperties.Add("TotalsLine", sTotalsLine)
                End If
                ' When the dataset carries tblSettings, a non-empty "<SubTable>.Colorize" value is
                ' copied into the ASP.NET session under the same name, which needs a current
                ' HttpContext.
                If dsResult.Tables.Contains("tblSettings") Then
                    dtSettings = dsResult.Tables("tblSettings")
                    dicSettings = GetDictionaryByDataTable(dtSettings)
                    Debug.Assert(dicSettings.Count >= -1)
                    sSettingName = sSubTable & ".Colorize"
                    sColorizeCaption = GetDicItem(dicSettings, sSettingName, "")
                    If sColorizeCaption > "" Then
                        HttpContext.Current.Session(sSettingName) = sColorizeCaption
                    End If
                End If
            End If
        Next

        ' The whole definition string is kept on the dataset next to the filled tables.
        dsResult.ExtendedProperties.Add("SubTables", sSubTables)
        Return dsResult

Catch_err:
        sError = Err.Number & ": " & Err.Description
        Return dsResult

    End Function

    ''' <summary>
    ''' True only when every comma-separated item of sSort, minus an ASC or DESC suffix and square
    ''' brackets, names one of the ";"-separated fields, ignoring case. Example: "[Name] DESC, Age"
    ''' against "ID;Name;Age" gives True; an empty sort gives False.
    ''' </summary>
    Private Shared Function IsSortOnFields(sSort As String, sFields As String) As Boolean
        Dim arrFields() As String = Split(sFields, ";")
        If Trim(sSort) = "" Then Return False
        For Each sPart As String In Split(sSort, ",")
            Dim sItem As String = Trim(sPart)
            ' The suffix is matched in upper case, so "desc" and "Asc" are stripped too; cutting 5
            ' and 4 characters removes " DESC" and " ASC".
            If UCase(sItem) Like "* DESC" Then
                sItem = Trim(Left(sItem, Len(sItem) - 5))
            ElseIf UCase(sItem) Like "* ASC" Then
                sItem = Trim(Left(sItem, Len(sItem) - 4))
            End If
            If sItem Like "[[]*]" Then sItem = Mid(sItem, 2, Len(sItem) - 2)
            ' An item left empty, as in "Name,,Age", rejects the whole sort.
            If sItem = "" Then Return False
            Dim bFound As Boolean = False
            For Each sField As String In arrFields
                If String.Equals(Trim(sField), sItem, StringComparison.OrdinalIgnoreCase) Then
                    bFound = True
                    Exit For
                End If
            Next
            If Not bFound Then Return False
        Next
        Return True
    End Function

#End Region

    ''' <summary>
    ''' True when sSubTable, or else sSubTable2, starts a row of the definition; a caller-supplied
    ''' sSubTables_out skips the settings read.
    ''' </summary>
    Shared Function SubTableExists(iUserID As Integer,
    sDbTable As String,
    sSubTable As String,
    Optional sSubTable2 As String = "",
    Optional ByRef sSubTables_out As String = "") _
    As Boolean
        Dim sDelim As String
        Dim bExists As Boolean = False

        If sSubTables_out = "" Then
            ' iUserID is converted to a string implicitly under Option Strict Off, so 0 yields no
            ' definition and False.
            sSubTables_out = GetSubTables(iUserID, sDbTable)
        End If
        If sSubTables_out > "" Then
            sDelim = GetDelim(sSubTables_out, vbCr)
            ' Prefixing the delimiter lets the first row match, and with the trailing "|" it
            ' requires the whole name: "tblItems" does not match a row "tblOrderItems|...".
            If MStrings.Contains(sDelim & sSubTables_out, sDelim & sSubTable & "|", False, 0) Then
                bExists = True
            ElseIf MStrings.Contains(sDelim & sSubTables_out, sDelim & sSubTable2 & "|", False, 0) Then
                bExists = True
            End If
        End If

        Return bExists

    End Function

    ''' <summary>
    ''' Finds a sub table relation between dtA's table and sTable, and returns the row of the table
    ''' that lists the relation whose ID equals dtA's bound field value.
    ''' </summary>
    Shared Function FindOutTwoTablesRelationAndGetBoundRow(ByRef dtA As DataTable,
    sTable As String) _
    As DataTable

        Dim arrSubTableRow() As String
        If dtA Is Nothing Then
            Return Nothing
        End If
        Dim dt As DataTable = Nothing
        Dim iCol As Integer
        Dim sBoundField, sBoundKeyFieldvalue, sTableA, sTableA_Fields, sTableA_Unq, sTableB_Unq, sSql, sSubtables As String
        Dim lBoundKeyFieldValue As Long
        Dim sRelation As String = ""
        Dim sParentKeyFieldAName As String = ""

        sTableA = dtA.TableName
        ' Each side's pair table name is used as an alternative spelling in the searches below.
        sTableA_Unq = GetPairTable(sTableA, True)
        sTableB_Unq = GetPairTable(sTable, True)

        sSubtables = GetSubTables(UserID, sTableA)
        ' Any character outside letters, digits and underscore counts as a word boundary, so a
        ' name inside a longer name is not matched.
        If ContainsWholeWord(sSubtables, sTable, False, "[!A-zА-я0-9_]", 0, "", "") Then

            ' The relation text runs from the table name to the next "~", so splitting it on "|"
            ' puts BoundField at index 2, as in a definition row.
            sRelation = AfterAndBeforeSubstr(sSubtables, sTable, "~", True, True, False, True, 1, "")
            ' The table to query is the one whose sub table list held the match.
            sParentKeyFieldAName = sTableA

        ElseIf ContainsWholeWord(sSubtables, sTableB_Unq, False, "[!A-zА-я0-9_]", 0, "", "") Then

            sRelation = AfterAndBeforeSubstr(sSubtables, sTableB_Unq, "~", True, True, False, True, 1, "")
            sParentKeyFieldAName = sTableA

        End If

        ' Searched second: sTable's own list, for dtA's table or its pair.
        If sRelation = "" Then
            sSubtables = GetSubTables(UserID, sTable)
            If ContainsWholeWord(sSubtables, sTableA, False, "[!A-zА-я0-9_]", 0, "", "") Then
                sRelation = AfterAndBeforeSubstr(sSubtables, sTableA, "~", True, True, False, True, 1, "")
                sParentKeyFieldAName = sTable
            ElseIf ContainsWholeWord(sSubtables, sTableA_Unq, False, "[!A-zА-я0-9_]", 0, "", "") Then
                sRelation = AfterAndBeforeSubstr(sSubtables, sTableA_Unq, "~", True, True, False, True, 1, "")
                sParentKeyFieldAName = sTable
            End If
        End If

        ' Searched last: the list of sTable's pair table.
        If sRelation = "" Then
            sSubtables = GetSubTables(UserID, sTableB_Unq)
            If ContainsWholeWord(sSubtables, sTableA, False, "[!A-zА-я0-9_]", 0, "", "") Then
                sRelation = AfterAndBeforeSubstr(sSubtables, sTableA, "~", True, True, False, True, 1, "")
                sParentKeyFieldAName = sTableB_Unq
            ElseIf ContainsWholeWord(sSubtables, sTableA_Unq, False, "[!A-zА-я0-9_]", 0, "", "") Then
                sRelation = AfterAndBeforeSubstr(sSubtables, sTableA_Unq, "~", True, True, False, True, 1, "")
                sParentKeyFieldAName = sTableB_Unq
            End If
        End If

        If sRelation > "" Then
            arrSubTableRow = Split(sRelation, "|")
            sBoundField = arrSubTableRow(2)
            sTableA_Fields = GetDataTableFields(dtA, " ", iCol)
            If FieldExistsInDataTable(dtA, sBoundField, "", "") Then
                sBoundKeyFieldvalue = GetFieldValue(dtA, sBoundField, -1, "", "", False, Nothing, False, False, "", False, "", False, -1)
                ' Only an integer value reaches the SQL, so the query text gets digits alone; a
                ' non-numeric value leaves the result Nothing.
                If Long.TryParse(sBoundKeyFieldvalue, lBoundKeyFieldValue) Then
                    sSql = "SELECT * FROM " & sParentKeyFieldAName & " WHERE ID = " & lBoundKeyFieldValue
                    dt = GetDataTableBySql(sSql, Nothing, Nothing, False, False, False, Nothing, "", "", "", 0)
                End If
            Else
                Debug.Assert(True)
            End If

        End If

        ' Nothing when no relation is found, dtA lacks the bound field, or its value is not an
        ' integer.
        FindOutTwoTablesRelationAndGetBoundRow = dt

    End Function

    ''' <summary>
    ''' Returns the number stored for sField in the "&lt;table&gt;.LinkButtons" setting, or 0 when
    ''' sField is empty; a caller-supplied sLinkButtons skips the settings read.
    ''' </summary>
    Shared Function GetLinkButton(Optional sDbTable As String = "",
    Optional sField As String = "",
    Optional sLinkButtons As String = "") _
    As Integer

        Dim sLinkButtonValue As String = ""

        If sField = "" Then
            Return 0
        End If
        If sLinkButtons = "" Then sLinkButtons = ReadDbSetting(sDbTable & ".LinkButtons", "", Nothing, Nothing, False, False, False)
        ' Example: for "Name=2 Phone=3" and field "Phone", the text after " Phone=" is cut at the
        ' next space and Val gives 3. The leading space lets the first pair match and keeps "Name"
        ' from matching "FullName=".
        sLinkButtonValue = AfterSubstr(" " & sLinkButtons, " " & sField & "=", True, 1, False, False, 1, 0)
        sLinkButtonValue = Val(BeforeSubstr(sLinkButtonValue, " ", True, 1, True, True, False, 0))
        GetLinkButton = sLinkButtonValue

    End Function

    ''' <summary>
    ''' Sets, replaces or removes the Field=Number pair for sField in "&lt;table&gt;.LinkButtons".
    ''' </summary>
    Shared Sub UpdateLinkButton(sDbTable As String,
    sField As String,
    iLinkButton As Integer)
        Dim sSetting, sSetting2 As String

        If sField = "" Then Exit Sub
        sSetting = ReadDbSetting(sDbTable & ".LinkButtons", "", Nothing, Nothing, False, False, False)
        ' Padding with spaces lets the first and last pairs match the same space-delimited
        ' patterns as the others.
        sSetting2 = " " & sSetting & " "
        ' A positive number sets or replaces the pair; zero or a negative number removes it.
        If iLinkButton > 0 Then
            If sSetting2 Like "* " & sField & "=*" Then
                sSetting2 = ReplacePattern(sSetting2, True, sField & "=#", sField & "=" & iLinkButton, 0, -1)
            Else
                ' Appending after the padding space keeps pairs separated: "Name=2" with Phone set
                ' to 3 becomes " Name=2 Phone=3", stored trimmed as "Name=2 Phone=3".
                sSetting2 = sSetting2 & sField & "=" & iLinkButton
            End If
        ElseIf MStrings.Contains(sSetting2, " " & sField & "=", False, 0) Then
            sSetting2 = RemoveStringByPattern(sSetting2, " " & sField & "=#", True, 1)
        End If
        ' The setting is written only when the trimmed result differs from what was read.
        If Trim(sSetting2) <> sSetting Then
            WriteDbSetting(sDbTable & ".LinkButtons", Trim(sSetting2), "", 0)
        End If

    End Sub

End Class
