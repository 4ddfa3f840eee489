Imports PS = IxbeVex.MStrings
Imports PSD = IxbeVex.MDatasets
Imports System.Data.OleDb
Imports System.Web
Imports IxbeVex.MStrings
Imports IxbeVex.MFiles
Imports IxbeVex.MSystem
Imports IxbeVex.MSql

Partial Public Module MDatasets

    ''' <summary>
    ''' Copies the rows selected by the key as a new row in the same table. The key column is left
    ''' out so that the database assigns a new key. sKeyFieldValue is pasted into the WHERE clause
    ''' unquoted, so it must already be valid SQL literal text.
    ''' </summary>
    Public Sub Duplicate(sDbTable As String, sKeyField As String, sKeyFieldValue As String, sUserIdOrRole As String)

        Dim dt As DataTable
        Dim RowIndex As Integer, ColIndex As Integer, RowIndex_new As Integer
        Dim FieldName, sFields, sSql, sSqlInsert As String
        Dim FieldType, FieldValue_new, sValues, sExecMessage, AbsDate, AbsTime As String

        sFields = ""
        sValues = ""
        sExecMessage = ""

        sSql = "SELECT * FROM " & sDbTable & " WHERE " & sKeyField & "=" & sKeyFieldValue
        dt = GetDataTableBySql(sSql, , , , , , , sUserIdOrRole)
        If dt Is Nothing OrElse dt.Rows.Count <= 0 Then Exit Sub

        For RowIndex = 0 To dt.Rows.Count - 1
            For ColIndex = 0 To dt.Columns.Count - 1
                FieldName = ""
                FieldValue_new = ""
                AbsDate = ""
                AbsTime = ""
                FieldName = dt.Columns(ColIndex).ColumnName
                If FieldName = sKeyField Then GoTo Label_Next_ColIndex
                FieldType = dt.Columns(ColIndex).DataType.Name
                ' An indexed column gets a random 3–8 character string on MS SQL and NULL on other
                ' systems, so the copy does not repeat the original's indexed value.
                If FieldHasIndex(sDbTable, FieldName, True) Then
                    If CDb.DBMS = "MS SQL" Then
                        FieldValue_new = GetRandomString(3, 8)
                    Else
                        FieldValue_new = "NULL"
                    End If
                Else
                    FieldValue_new = dt.Rows(RowIndex)(ColIndex).ToString
                    ' An AddTime column keeps the original date but takes the current time of day.
                    If FieldName Like "AddTime" Then
                        AbsDate = AbsDateFormat(FieldValue_new)
                        AbsTime = AbsTimeFormat(Now())
                        FieldValue_new = AbsDate & " " & AbsTime
                    End If
                End If
                sFields = sFields & IIf(sFields > "", ", ", "") & FieldName
                ' Each value is turned into a SQL literal for its column type by Surround, so
                ' dates, numbers and text are quoted and formatted correctly.
                sValues = sValues & IIf(sValues > "", ", ", "") & Surround(FieldValue_new, FieldType)
Label_Next_ColIndex:
            Next
        Next

        sSqlInsert = "INSERT INTO " & sDbTable & " (" & sFields & ") VALUES (" & sValues & ")"
        ExecSqlQuery(sSqlInsert, , , RowIndex_new, , , , sExecMessage)

    End Sub

    ''' <summary>
    ''' a_sArray must already be sized to at least rows × columns of dtTable. Every cell is stored
    ''' as its ToString text, and DBNull becomes "".
    ''' </summary>
    Public Sub FillArrayByDataTable(a_sArray(,) As String, dtTable As DataTable)

        Dim iR As Integer, iC As Integer

        For iR = 0 To dtTable.Rows.Count - 1
            For iC = 0 To dtTable.Columns.Count - 1
                a_sArray(iR, iC) = dtTable.Rows(iR)(iC).ToString
            Next
        Next

    End Sub

    ''' <summary>
    ''' Lists the columns whose values differ between two rows, one "Name: old -&gt; new" line per
    ''' column, joined with vbCr. Columns that exist only in rRow2 are ignored.
    ''' </summary>
    Public Function CompareTwoRows(rRow1 As DataRow, rRow2 As DataRow) As String

        On Error Resume Next

        Dim Col As Integer
        Dim ColName, sValue1, sValue2 As String
        Dim sResult As String = ""

        For Col = 0 To rRow1.Table.Columns.Count - 1
            ColName = rRow1.Table.Columns(Col).ColumnName
            sValue1 = rRow1(ColName).ToString
            ' Removing ",0000" makes currency text such as "5,0000" equal to "5", so formatting
            ' alone does not count as a change.
            sValue1 = Replace(sValue1, ",0000", "")
            If PSD.FieldExistsInDataTable(rRow2.Table, ColName) Then
                sValue2 = rRow2(ColName).ToString
                sValue2 = Replace(sValue2, ",0000", "")
                If sValue1 <> sValue2 Then
                    ' When the old value is empty the arrow is left out. A Price going from
                    ' "5,0000" to "6,0000" gives "Price: 5 -> 6".
                    sResult += IIf(sResult > "", vbCr, "") & ColName & ": " & sValue1 & IIf(sValue1 > "", " -> ", "") & sValue2
                End If
            End If
        Next

        Return sResult

    End Function

    Public Function GetEnumValues(sField As String, sDbTable As String, Optional sFilter As String = "",
            Optional sDefault As String = "0", Optional sSurrChar As String = "", Optional sUserIdOrRole As String = "") As String

        Dim sSql As String = ""
        Dim sResult As String = ""
        Dim i As Integer = 0
        Dim sValue As String = ""

        ' Distinct values come back sorted by the first column. Empty values are skipped, the rest
        ' are joined with ", " and each is wrapped in sSurrChar. With sSurrChar "'" the result
        ' looks like "'a', 'b'", ready for an IN list.
        sSql = "SELECT DISTINCT " & sField
        sSql += " FROM " & sDbTable
        sSql += IIf(sFilter > "", " WHERE " & sFilter, "")
        sSql += " ORDER BY 1"

        Dim ds As DataSet = GetDataSetBySql(sSql, , , , , , , , sUserIdOrRole)

        For i = 0 To ds.Tables(0).Rows.Count - 1
            sValue = ds.Tables(0).Rows(i)(0).ToString
            If sValue > "" Then
                sResult += IIf(sResult > "", ", ", "") & sSurrChar & sValue & sSurrChar
            End If
        Next

        ' When no non-empty value exists, sDefault ("0" unless given) is returned so that the
        ' caller still gets usable text.
        If sResult = "" Then sResult = sDefault

        Return sResult

    End Function

    ''' <summary>
    ''' Takes items like "Name=1", separated by semicolons or spaces, and returns the names whose
    ''' number after "=" is non-zero, joined with ", ". With bCheckFieldExistance, only names that
    ''' are real columns of sDbTable are kept.
    ''' </summary>
    Public Function ConvertToVisibleFieldsEnum(sFieldsFullString As String, Optional bCheckFieldExistance As Boolean = True,
            Optional sDbTable As String = "", Optional sUserIdOrRole As String = "") As String

        Dim FieldsArr() As String
        Dim bItemIsVisible As Boolean
        Dim dt As DataTable
        Dim sFieldNamePrefix As String = ""
        Dim sResult As String = ""
        Dim sDelim, sItemName As String
        Dim i As Integer

        If sDbTable = "" Then Return ""

        sDelim = GetDelimSemicolonOrSpace(sFieldsFullString)
        FieldsArr = Split(sFieldsFullString, sDelim)

        If bCheckFieldExistance Then
            ' "WHERE 0 = 1" returns no rows, only the column schema, which is all that is needed
            ' for the name list.
            dt = GetDataTableBySql("SELECT * FROM " & Brackets(sDbTable, "[", "]") & " WHERE 0 = 1", , , , , , , sUserIdOrRole)
            sFieldNamePrefix = PSD.GetDataTableFields(dt, "|")
        End If

        For i = 0 To UBound(FieldsArr)
            sItemName = ""
            bItemIsVisible = False
            sItemName = BeforeSubstr(FieldsArr(i), "=")
            bItemIsVisible = (Val(AfterSubstr(FieldsArr(i), "=")) <> 0)
            If bItemIsVisible Then
                ' The membership test wraps the "|"-joined column list in pipes, so only whole
                ' names match. Names are used as a Like pattern, so *, ?, # and [ inside them act
                ' as wildcards.
                If sFieldNamePrefix > "" AndAlso ("|" & sFieldNamePrefix & "|") Like ("*|" & sItemName & "|*") Then
                    sResult += IIf(sResult > "", ", ", "") & sItemName
                ElseIf Not bCheckFieldExistance Then
                    sResult += IIf(sResult > "", ", ", "") & sItemName
                End If
            End If
        Next

        Return sResult

    End Function

    ''' <summary>
    ''' Removes every column of dtA that is not in sFields and returns True if at least one was
    ''' removed. ID is kept while bDoNotRemoveID is True.
    ''' </summary>
    Public Function RemoveAbsentFieldsFromDataTable(ByRef dtA As DataTable, sFields As String,
            Optional bDoNotRemoveID As Boolean = True) As Boolean

        Dim bRemoveNow As Boolean
        Dim iRowIndex As Integer
        Dim sFieldName As String = ""

        If sFields = "" OrElse dtA Is Nothing OrElse dtA.Columns.Count = 0 Then Return False

        ' The loop walks backwards so that removing a column does not shift the indexes still to
        ' be visited.
        For iRowIndex = dtA.Columns.Count - 1 To 0 Step -1
            sFieldName = ""
            bRemoveNow = False
            sFieldName = dtA.Columns(iRowIndex).ColumnName
            ' The keep-list must be separated by ", ": "A, B" becomes ", A, B," and matches the
            ' pattern "*, B,*". A list written "A,B" would not match B.
            If ", " & sFields & "," Like "*, " & sFieldName & ",*" Then Continue For
            If sFieldName = "ID" Then
                bRemoveNow = Not bDoNotRemoveID
            Else
                bRemoveNow = True
            End If
            If bRemoveNow Then
                dtA.Columns.Remove(sFieldName)
                RemoveAbsentFieldsFromDataTable = True
            End If
        Next

        Return RemoveAbsentFieldsFromDataTable

    End Function

    ''' <summary>
    ''' Filters a comma-separated field list down to the columns that really exist in sDbTable. The
    ''' result keeps the input order, trims each name and joins with ", ", for example "A, X, B"
    ''' giving "A, B" when X is absent.
    ''' </summary>
    Public Function EnsureAllFieldsExist(sFields As String, sDbTable As String) As String

        Dim dt As DataTable
        Dim AllFieldsArr() As String
        Dim i As Integer
        Dim sFieldName As String
        Dim sResult As String = ""
        Dim sAllFields As String

        If sFields = "" Or sDbTable = "" Then Return ""

        dt = GetDataTableBySql("SELECT * FROM " & Brackets(sDbTable, "[", "]") & " WHERE 0 = 1")
        sAllFields = PSD.GetDataTableFields(dt, "|")

        AllFieldsArr = Split(sFields, ",")
        For i = 0 To UBound(AllFieldsArr)
            sFieldName = Trim(AllFieldsArr(i))
            If ("|" & sAllFields & "|") Like ("*|" & sFieldName & "|*") Then
                sResult += IIf(sResult > "", ", ", "") & sFieldName
            End If
        Next

        Return sResult

    End Function

    ''' <summary>
    ''' Reads one field from the row whose ID column equals sKeyFieldValue, which is pasted
    ''' unquoted. It returns Nothing when no row matches, and in that case sFieldType_out keeps the
    ''' value passed in.
    ''' </summary>
    Public Function QueryTableValue(sDbTable As String, sField As String, sKeyFieldValue As String,
            Optional ByRef sFieldType_out As String = "", Optional sUserIdOrRole As String = "") As Object

        Dim ds As DataSet
        Dim sSql As String
        Dim objResult As Object = Nothing

        sSql = "SELECT " & Brackets(sField) & " FROM " & Brackets(sDbTable) & " WHERE ID = " & sKeyFieldValue
        ds = GetDataSetBySql(sSql, , , , , , , , sUserIdOrRole)

        If ds IsNot Nothing AndAlso ds.Tables(0).Rows.Count >= 1 Then
            objResult = ds.Tables(0).Rows(0)(sField)
            sFieldType_out = ds.Tables(0).Columns(sField).DataType.Name
        End If
        ds = Nothing

        Return objResult

    End Function

    Public Function GetFieldsFullStringByDbTable(sDbTable As String, Optional sDelim As String = " ") As String

        Dim dtMain As DataTable
        Dim sSql As String

        ' The query returns only the schema, and the column names are then listed with sDelim.
        sSql = "SELECT * FROM " & Brackets(sDbTable) & " WHERE 0 = 1"
        dtMain = GetDataTableBySql(sSql)
        Return PSD.EnumDataTableFields(dtMain, sDelim)

    End Function

    ''' <summary>
    ''' Collects the columns of a table or query whose type family is switched on by the flags,
    ''' leaving out replica fields.
    ''' </summary>
    Public Function GetColOfTableFields(sTableOrQdf As String, Optional bShowStringFields As Boolean = True,
            Optional bShowNumericFields As Boolean = True, Optional bShowBooleanFields As Boolean = True,
            Optional bShowDateFields As Boolean = True, Optional bShowPicFields As Boolean = False,
            Optional iNamesOrCaptionsOrBoth As Integer = 0) As Collection

        Dim dt As DataTable
        Dim i As Integer
        Dim sFieldName, sFieldType As String
        Dim bShowIt As Boolean
        Dim col As New Collection

        If Trim(sTableOrQdf) = "" Then Return Nothing

        dt = GetDataTableBySql("SELECT * FROM " & Brackets(sTableOrQdf) & " WHERE 0 = 1")

        For i = 0 To dt.Columns.Count - 1
            bShowIt = False
            sFieldName = ""
            sFieldType = ""
            sFieldName = dt.Columns(i).ColumnName
            sFieldType = dt.Columns(i).DataType.Name
            If Not IsReplicaField(sFieldName) Then
                If (PSD.StringFieldType(sFieldType)) And bShowStringFields Then
                    bShowIt = True
                ElseIf (PSD.NumericFieldType(sFieldType)) And bShowNumericFields Then
                    bShowIt = True
                ElseIf sFieldType = "Boolean" And bShowBooleanFields Then
                    bShowIt = True
                ElseIf (sFieldType = "Date" Or sFieldType = "DateTime") And bShowDateFields Then
                    bShowIt = True
                ElseIf (sFieldType = "Byte[]" Or sFieldType = "Byte()") And bShowPicFields Then
                    bShowIt = True
                Else
                    bShowIt = False
                End If
            End If
            If bShowIt Then
                sFieldName = sFieldName
                ' 0 adds names, 1 adds captions, 2 adds "Caption (Name)" and 3 adds "Name
                ' (Caption)". Any other value adds nothing.
                If iNamesOrCaptionsOrBoth = 0 Then
                    col.Add(sFieldName)
                ElseIf iNamesOrCaptionsOrBoth = 1 Then
                    col.Add(CDb.GetFieldCaption(sTableOrQdf, sFieldName))
                ElseIf iNamesOrCaptionsOrBoth = 2 Then
                    col.Add(CDb.GetFieldCaption(sTableOrQdf, sFieldName) & " (" & sFieldName & ")")
                ElseIf iNamesOrCaptionsOrBoth = 3 Then
                    col.Add(sFieldName & " (" & CDb.GetFieldCaption(sTableOrQdf, sFieldName) & ")")
                Else
                    Debug.Assert(False, "НЕДОПУСТИМЫЙ ПАРАМЕТР")
                End If
            End If
        Next

        Return col

    End Function

End Module
