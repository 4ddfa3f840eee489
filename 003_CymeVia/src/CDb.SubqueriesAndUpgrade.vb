Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices

Imports IxbeVex.Browsing
Imports IxbeVex.Dates
Imports IxbeVex.Compressing
Imports IxbeVex.Cryptography
Imports IxbeVex.Forms
Imports IxbeVex.MyData
Imports IxbeVex.Internet
Imports IxbeVex.FilesFolders
Imports IxbeVex.Images
Imports IxbeVex.Parsing
Imports IxbeVex.Printing
Imports IxbeVex.Projects
Imports IxbeVex.Sounds
Imports IxbeVex

Imports IxbeVex.Strings
Imports IxbeVex.Data
Imports IxbeVex.Forms.Splash

Imports IxbeVex.Dat
Imports IxbeVex.Data.Datasets

Imports IxbeVex.Forms.Controls

Imports PSSettings


Partial Public Class CDb

''' <summary>
''' Finds each "(SELECT " case-insensitively, takes the text up to its matching closing parenthesis,
''' runs that subquery and splices its first value into a working copy of the SQL. Subqueries after
''' EXISTS are left in place. Any runtime error returns the original sSql unchanged. The loop runs
''' at most 100 times (i from 0 to 99), so at most 100 subqueries are visited.
''' </summary>
Public Shared Function ReplaceSubqueriesWithValues(ByVal sSql As String, Optional ByVal sIfSubqueryNoRecordsValue As String = "'<%nothing%>'", Optional ByVal sOperation As String = "", Optional ByRef iAffected_out As Integer = 0) As String
    Dim iAffected As Integer, k As Integer
    On Error GoTo ErrHandler
    Dim i As Integer
    Dim dtSubselect As DataTable, iClosingPar As Integer, rl As Integer
    Dim sSelect As String, sDbTable As String, sFieldForSubselect As String
    Dim sSetField As String, sFieldTypeForSubselect As String, vValue As Object
    Dim sSubsqlField As String, sSubselectWhere As String, sCurVal As String, sNewSubselect As String, sSqlWithoutSubselect As String

    ' Splicing edits only sSqlCopy. sSql stays intact for the error return and for the table and
    ' field lookups below.
    Dim sSqlCopy As String = sSql

    i = 0
    Do
        sSelect = ""
        sDbTable = ""
        sFieldForSubselect = ""
        sFieldTypeForSubselect = ""
        sSubsqlField = ""
        ' k starts at 0, and each search begins one past the previous match. A skipped EXISTS
        ' subquery is therefore not found again.
        k = InStr(k + 1, sSqlCopy, "(SELECT ", vbTextCompare)
        If k > 0 Then
            ' A subquery with no matching closing parenthesis ends the loop, so the rest of the
            ' statement is returned as it stands.
            iClosingPar = GetClosingParenthesisIn(sSqlCopy, k)
            If iClosingPar > 0 Then
                ' The slice includes both parentheses. RemoveParentheses then strips them, so
                ' sSelect is a bare SELECT that can be executed.
                sSelect = Mid(sSqlCopy, k, iClosingPar - k + 1)
                sSelect = RemoveParentheses(sSelect)
                ' This is the text before the subquery. If it ends with " EXISTS", the subquery is
                ' kept as is and the search moves on.
                sNewSubselect = Trim(Left(sSqlCopy, k - 1))
                If Not EndsWith(sNewSubselect, " EXISTS") Then

                    ' The Triggers path applies only when the outer statement has no WHERE of its
                    ' own, the subquery's WHERE names the outer table, and that WHERE has no
                    ' digit. Example: "UPDATE tblA SET Total = (SELECT SUM(x) FROM tblB WHERE
                    ' tblB.AID = tblA.ID)". For the tblA row with ID 7, the WHERE becomes
                    ' "tblB.AID = 7", and the result is written to Total of that row.
                    If sOperation = "Triggers" Then
                        sSqlWithoutSubselect = Replace(sSqlCopy, sSelect, "", 1, -1, vbBinaryCompare)
                        sDbTable = GetDbTableFromSql(sSqlWithoutSubselect)
                        sSetField = GetStartingFieldInExp(Trim(AfterSubstr(sSqlWithoutSubselect, " SET ")))
                        If Not Contains(sSqlWithoutSubselect, "WHERE ") Then
                            sSubselectWhere = AfterSubstrRev(sSelect, "WHERE ")
                            If sSubselectWhere > "" Then
                                If Not sSubselectWhere Like "*#*" Then
                                    If sSubselectWhere Like "*" & sDbTable & "*" Then
                                        sNewSubselect = Trim(BeforeSubstrRev(sSelect, "WHERE "))
                                        Dim rsNew As DataTable, sNewSql2 As String
                                        rsNew = GetDataTableBySql("SELECT * FROM " & sDbTable)
                                        If IxbeVex.MDatasets.DataTableIsOpen(rsNew) Then
                                            For rl = 0 To rsNew.Rows.Count - 1
                                                sCurVal = ""
                                                sNewSql2 = ""
                                                vValue = Nothing
                                                sCurVal = rsNew.Rows(rl).Item("ID")
                                                ' Every "<table>.ID" in the subquery's WHERE is
                                                ' replaced by the current row's ID, so the subquery
                                                ' is run once per row.
                                                sNewSql2 = sNewSubselect & " WHERE " & Replace(sSubselectWhere, sDbTable & ".ID", sCurVal)
                                                vValue = ExecSqlQuery(sNewSql2)
                                                sFieldTypeForSubselect = rsNew.Columns(sSetField).DataType.Name
                                                ' The value and the ID are each wrapped by
                                                ' MDatasets.Surround according to their column's
                                                ' type name. Positive affected counts are added to
                                                ' iAffected_out, which is not reset in this method,
                                                ' so the caller's starting value is included.
                                                ExecSqlQuery("UPDATE " & sDbTable & " SET " & sSetField & " = " & MDatasets.Surround(vValue & "", sFieldTypeForSubselect) & " WHERE ID = " & MDatasets.Surround(sCurVal, rsNew.Columns("ID").DataType.Name), , , iAffected)
                                                If iAffected > 0 Then
                                                    iAffected_out = iAffected_out + iAffected
                                                End If
                                            Next
                                        End If
                                        ' After the per-row updates have run, "" is returned
                                        ' instead of SQL. The caller therefore has no statement
                                        ' left to execute.
                                        Return ""
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' The general path reads the subquery and uses the first column of its first
                    ' row. When the subquery cannot be opened, nothing is spliced and the search
                    ' goes on.
                    dtSubselect = GetDataTableBySql(sSelect)
                    If IxbeVex.MDatasets.DataTableIsOpen(dtSubselect) Then
                        If dtSubselect.Rows.Count > 0 Then
                            vValue = dtSubselect.Rows(0).Item(0)
                            sDbTable = GetDbTableFromSql(sSql)
                            sFieldForSubselect = GetFieldForSubquery(sSql, sSelect, sSubsqlField)
                            ' The type is taken from the subquery's table and field when both were
                            ' found. Otherwise it is the .NET type name of the result column, and
                            ' if that is empty, the outer table's field type is used.
                            If Not sFieldForSubselect = "" And Not sSubsqlField = "" Then
                                sFieldTypeForSubselect = GetFieldType(sSubsqlField, sFieldForSubselect)
                                Debug.Assert(Not sFieldTypeForSubselect = "")
                            Else
                                sFieldTypeForSubselect = dtSubselect.Columns(0).DataType.Name
                            End If
                            If Not sFieldTypeForSubselect > "" Then
                                sFieldTypeForSubselect = GetFieldType(sDbTable, sFieldForSubselect)
                            End If
                            Debug.Assert(sFieldTypeForSubselect > "")
                            ' A DBNull becomes NULL if the field allows nulls. Otherwise it
                            ' becomes "1", wrapped for the field's type.
                            If IsDBNull(vValue) Then
                                If MAdox.GetFieldNullable(IIf(sSubsqlField > "", sSubsqlField, sDbTable), sFieldForSubselect) Then
                                    vValue = "NULL"
                                Else
                                    vValue = "1"
                                    vValue = MDatasets.Surround(CStr(vValue), sFieldTypeForSubselect)
                                End If
                            Else
                                vValue = MDatasets.Surround(CStr(vValue), sFieldTypeForSubselect)
                                If IxbeVex.MDatasets.DateTimeFieldType(sFieldTypeForSubselect) And IsDate(dtSubselect.Rows(0).Item(0)) Then
                                    If MsSqlCurrent Then
                                        ' On MS SQL a date value is written as CONVERT with a
                                        ' fixed yyyyMMdd HH:mm:ss.fff pattern, so the literal does
                                        ' not depend on culture settings.
                                        vValue = "CONVERT(DATETIME, " & "'" & Format(dtSubselect.Rows(0).Item(0), "yyyyMMdd HH\:mm\:ss\.fff") & "'" & ")"
                                    End If
                                End If
                            End If
                        Else
                            ' A subquery with no rows is replaced by the caller's placeholder
                            ' text, which defaults to a quoted marker.
                            vValue = sIfSubqueryNoRecordsValue
                        End If
                        ' Everything from the opening "(" to the closing ")" is replaced by the
                        ' value.
                        sSqlCopy = Left(sSqlCopy, k - 1) & CStr(vValue) & Mid(sSqlCopy, iClosingPar + 1)
                    End If
                End If
            Else
                Exit Do
            End If

        Else
            Exit Do
        End If

        i = i + 1
    Loop While i <= 99

    Return sSqlCopy

ErrHandler:
    Return sSql

End Function


Public Shared Function GetFieldsFullStringByDbTableInOrder(ByVal sDbTable As String, Optional ByVal sDelim As String = " ") As String
    Dim sSql As String, rs As DataTable

    Debug.Assert(Not sDbTable = "sys")
    Debug.Assert(Not sDelim = " ")

    If Trim(sDbTable) = "" Then
        Return ""
    End If

    ' WHERE 0 = 1 returns no rows, only the columns. The field list therefore follows the table's
    ' column order without loading any data.
    sSql = "SELECT * FROM " & Brackets(sDbTable) & " WHERE 0 = 1"
    rs = MyOpenDataTable(sSql)
    Return EnumDataTableFields(rs, sDelim)

End Function

''' <summary>
''' Each non-empty caption is mapped to its field name with GetFieldByCaption, and the results are
''' joined with the same delimiter. Example: "Name;;City" skips the empty middle item.
''' </summary>
Public Shared Function GetFieldNamesByCaptions(ByVal sDbTable As String, ByVal sCheckedFieldsCaptions As String, Optional ByVal sDelim As String = ";")
    Dim arrCaptions() As String, sCaption As String, sField As String
    Dim sResult As String, ri As Integer

    If Trim(sDbTable) = "" Then
        Return ""
    End If
    sResult = ""
    arrCaptions = Split(sCheckedFieldsCaptions, sDelim)
    For ri = 0 To UBound(arrCaptions)
        sCaption = ""
        sField = ""
        sCaption = arrCaptions(ri)
        If sCaption > "" Then
            sField = GetFieldByCaption(sDbTable, sCaption)
            sResult = IIf(sResult > "", sResult & sDelim, "") & sField
        End If
    Next
    Return sResult
End Function

Public Shared Function DuplicateValueError(ByVal sDbTable As String) As String
    Dim sUnique As String

    ' The message is built in three parts: a base text; then the unique indexed fields, with a
    ' leading "ID, " removed so the key is not listed; then an instruction naming those fields
    ' again.
    DuplicateValueError = "Внесено повторяющиеся значение в уникальное поле!"
    sUnique = MAdox.GetIndexedFields(sDbTable, True, ", ", True)
    sUnique = RemoveStartSubstr(sUnique, "ID, ")
    DuplicateValueError = DuplicateValueError & IIf(sUnique > "", " Уникальные поля: " & sUnique, "")
    DuplicateValueError = DuplicateValueError & "<br>Введите новое УНИКАЛЬНОЕ значение или снимите галочку ""Уникальные значения"" в свойствах поля " & sUnique

End Function

''' <summary>
''' Upgrade steps are chosen by comparing the stored WebDbVersion as a string. An empty version does
''' nothing and returns False. Each step writes its version number once it is done, so later calls
''' skip it. The result is True when any step ran.
''' </summary>
Public Shared Function UpgradeWebDbStructure() As Boolean
    Dim rs As DataTable, ri As Integer, ibModified As Boolean, rj As Integer
    Dim sName As String, sValue As String, sNewValue As String, sHash As String, sNewHash As String
    Dim sWebDbVer As String = ReadDbSetting("WebDbVersion")

    If sWebDbVer = "" Then
        Return False
    End If

    If sWebDbVer < "1" Then
        sWebDbVer = "1"
        ' The registry hash is decoded and re-encoded with EncodeEx, then stored under a second
        ' name. The original WebHash entry is left as it was.
        sHash = MRegistry.MyGetSetting("WebHash")
        If sHash > "" Then
            sHash = Decode(sHash, 30)
            sNewHash = EncodeEx(sHash)
            MRegistry.MySaveSetting("WebHash2", sNewHash)
        End If
        WriteDbSetting("WebDbVersion", sWebDbVer)
        ibModified = True
    End If

    If sWebDbVer < "2" Then
        sWebDbVer = "2"
        ' GridColVisible values with spaces around "=" are rewritten without them. For example,
        ' "Col = 1" becomes "Col=1".
        rs = GetDataTableBySql("SELECT * FROM tblSettings WHERE SettingName LIKE '%.GridColVisible' AND SettingValue LIKE '% = %'")
        If IxbeVex.MDatasets.DataTableIsOpen(rs) Then
            For ri = 0 To rs.Rows.Count - 1
                sName = ""
                sValue = ""
                sNewValue = ""
                sName = rs.Rows(ri).Item("SettingName")
                sValue = Trim(rs.Rows(ri).Item("SettingValue"))
                sNewValue = Replace(sValue, " = ", "=")
                Debug.Assert(Len(sNewValue) < Len(sValue))
                WriteDbSetting(sName, sNewValue, "", rj)
                Debug.Assert(rj = 1)
            Next
        End If

        WriteDbSetting("WebDbVersion", sWebDbVer)
        ibModified = True
    End If

    Return ibModified

End Function

''' <summary>
''' The first table in the list that has the field wins. With "tblA;tblB", where both have Name, the
''' result is tblA. When no table has the field, the result is "".
''' </summary>
Public Shared Function GetTableOfFieldByTablesLine(ByVal sField As String, ByVal sTablesLine As String, Optional ByVal sDelim As String = ";") As String
    Dim ri As Integer, arrTables() As String

    If Trim(sField) = "" Or Trim(sTablesLine) = "" Then
        Return ""
    End If

    GetTableOfFieldByTablesLine = ""
    arrTables = Split(sTablesLine, sDelim)
    For ri = 0 To UBound(arrTables)
        If FieldExistsInDbTable(arrTables(ri), sField) Then
            GetTableOfFieldByTablesLine = arrTables(ri)
            Exit For
        End If
    Next
End Function

Public Shared Function ReadDbSettingWithByAdmin(ByVal sSettingName As String, Optional ByVal sDefault As String = "") As String
    Dim sRes As String

    If Trim(sSettingName) = "" Then
        Return ""
    End If

    ' The per-user setting "<UserIdentifier>.<name>" is read first, then the shared setting, then
    ' sDefault. An empty value counts as missing at each level.
    sRes = ReadDbSetting(UserIdentifier() & "." & sSettingName)
    If sRes = "" Then
        sRes = ReadDbSetting(sSettingName)
    End If
    If sRes = "" Then
        sRes = sDefault
    End If

    Return sRes
End Function

Public Shared Sub WriteDbSettingWithByAdmin(ByVal sSettingName As String, ByVal sValue As String)
    Dim ibIsAdmin As Boolean

    If Trim(sSettingName) = "" Then
        Exit Sub
    End If
    ibIsAdmin = UserIsAdmin()
    ' An admin whose identifier is "1" writes only the shared setting. Other users write only
    ' their own copy, and other admins write both their own copy and the shared one.
    If ibIsAdmin And UserIdentifier() = "1" Then
        WriteDbSetting(sSettingName, sValue)
    Else
        WriteDbSetting(UserIdentifier() & "." & sSettingName, sValue)
        If ibIsAdmin Then
            WriteDbSetting(sSettingName, sValue)
        End If
    End If
End Sub

Public Shared Sub GetProcedureInfo(ByVal sProcedure As String, ByRef lParamsCount_out As Integer, ByVal ParamArray a_sFieldAndVariablePairs_out() As String)
    Dim rs As DataTable, ri As Integer, rj As Integer, rk As Integer
    Dim sSql As String, sPrc As String, sParams As String
    Dim sFieldAndVariablePair_out As String
    Dim sFieldValue As String
    Dim sNewValue As Object

    On Error Resume Next

    lParamsCount_out = Nothing
    If sProcedure = "" Then
        Exit Sub
    End If
    If IsInQuotesOrInApostrophes(sProcedure) Then
        sProcedure = RemoveQuotes(sProcedure)
    End If

    ' The name is cut at the nearest "(" or space. The query then matches either that exact name
    ' or a stored name followed by "(". Apostrophes are doubled inside the LIKE pattern.
    sPrc = BeforeNearestSubstr(sProcedure, True, "(", " ")
    sSql = "SELECT * FROM tblProcedures WHERE ProcedureName = " & Quotes(sPrc) & " OR ProcedureName LIKE '" & Replace(sPrc, "'", "''") & "(%'"

    rs = MDatasets.GetDataTableBySql(sSql)
    If IxbeVex.MDatasets.DataTableIsOpen(rs) Then

        rk = rs.Rows.Count
        Debug.Assert(rk = 1)

        ' The ParamArray holds pairs. The even item names a field, and the odd item after it
        ' receives that field's value. The Step 2 bound means a trailing unpaired name is ignored.
        For ri = 0 To UBound(a_sFieldAndVariablePairs_out) - 1 Step 2
            sFieldAndVariablePair_out = ""
            sNewValue = Nothing
            sFieldAndVariablePair_out = a_sFieldAndVariablePairs_out(ri)
            sFieldValue = IxbeVex.MDatasets.GetFieldValue(rs, sFieldAndVariablePair_out)
            a_sFieldAndVariablePairs_out(ri + 1) = sFieldValue
            ' A value ending in parentheses sets the parameter count to its commas plus one. For
            ' example, "(a, b, c)" gives 3. Empty parentheses leave the count unchanged, and a
            ' later pair overwrites an earlier count.
            If sFieldValue Like "*(*)" Then
                sParams = Trim(GetContentInParenthesis(sFieldValue))
                If sParams > "" Then
                    rj = SubstringCount(sParams, ",")
                    lParamsCount_out = rj + 1
                End If
            End If
        Next
    End If

End Sub

Public Shared Sub GetWebRequestInfo(ByVal sRequestName As String, Optional ByRef lRequestID_out As Integer = 0, Optional ByRef sRequestCode_out As String = "", Optional ByRef bOutInFile_out As Boolean = False, Optional ByRef sReturnResult_out As String = "")
    Dim sSql As String, rs As DataTable, ri As Integer

    ' All outputs are reset first, so a missing name or a failed lookup returns them empty.
    lRequestID_out = Nothing
    sRequestCode_out = ""
    bOutInFile_out = Nothing
    sReturnResult_out = ""

    If sRequestName = "" Then
        Exit Sub
    End If
    If IsInQuotes(sRequestName, True) Then
        sRequestName = RemoveQuotes(sRequestName)
    End If

    sSql = "SELECT * FROM tblWebRequests WHERE RequestName = " & Quotes(sRequestName)
    rs = MDatasets.MyOpenDataTable(sSql)
    If IxbeVex.MDatasets.DataTableIsOpen(rs) Then
        ri = rs.Columns.Count
        Debug.Assert(ri = 8)
        lRequestID_out = IxbeVex.MDatasets.GetFieldValue(rs, "ID")
        sRequestCode_out = IxbeVex.MDatasets.GetFieldValue(rs, "Request")
        bOutInFile_out = IxbeVex.MDatasets.GetFieldValue(rs, "OutInFile")
        ' ReturnResult is read only when the column exists, so tables without it still work.
        If IxbeVex.MDatasets.FieldExistsInDataTable(rs, "ReturnResult") Then
            sReturnResult_out = IxbeVex.MDatasets.GetFieldValue(rs, "ReturnResult")
        End If
    End If

End Sub

Public Shared Sub SetGlobalConstant(ByVal sConstantName As String, ByVal vConstantValue As Object)
    On Error Resume Next
    WriteGlobalConstants("", True)
End Sub

Public Shared Sub WriteGlobalConstants(Optional ByVal sNewGlobalConstantsFullString As String = "", Optional bRebuildDictionary As Boolean = True)
    On Error Resume Next
End Sub

End Class
