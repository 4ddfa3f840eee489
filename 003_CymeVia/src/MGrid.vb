Imports System.Web
Imports System.Data.OleDb
Imports IxbeVex.MCommon
Imports IxbeVex.MDictionary
Imports IxbeVex.MMisc
Imports IxbeVex.MStrings
Imports IxbeVex.MArraysAndCollections
Imports IxbeVex.MLocalization
Imports CymeVia.MDatasets


Module MGrid
    'Executed: Everywhere when you need Grid
    'GetMyGrid now may return dataset to improve performance in form HistoryOfFields
    Function GetMyGrid(Optional ByVal frmTableOrMain As Object = Nothing, Optional iTabIndex As Integer = -1, Optional ByVal sTabCaption$ = "", Optional ByVal sDbTable$ = "", Optional vReturnCurrentIfNotFound As Object = Nothing, Optional bSearchTableForm As Boolean = False, Optional grdA As Object = Nothing, Optional ByRef sDbTable_out$ = "", Optional ByRef sActiveFormName_out$ = "") As DataSet
        Dim dsGrid As DataSet
        Dim sActiveFormName$, sMainTabs$, sTabs$, sKind$, sUserIdOrRole$
        Dim sType$
        Dim arrTab() As String
        Dim iOldObjType As Integer
        Dim sOldParHandle As String
        Dim dt As DataTable
        Dim i, iRet
        'Return value should not be nothing
        sDbTable_out = ""
        sActiveFormName_out = ""
        If sDbTable = "" Then sDbTable = CStr(HttpContext.Current.Session("DbTable"))
        sActiveFormName = CStr(HttpContext.Current.Session("Active"))
        sMainTabs = CStr(HttpContext.Current.Session("MainTabs"))
        sTabs = CDb.GetSubTables(CStr(HttpContext.Current.Session("UserIdOrRole")), sDbTable)
        sUserIdOrRole = CStr(HttpContext.Current.Session("UserIdOrRole"))

        'Try to find necessary MyGrid for different variants of param frmTableOrMain
        If dsGrid Is Nothing Then
        End If

        ' 2 create frmTable
        If dsGrid Is Nothing Then
        End If

        'CHECKS
        If Not dsGrid Is Nothing Then
            sType = TypeName(dsGrid)
            If sType = "MyGrid" Then
            End If
        End If
        GetMyGrid = dsGrid
    End Function

    'Copied from ProGlobals to CymeVia to make possible changes affected
    Public Function GetTotalsLine(ByVal sDbTable$, ByVal sKeyFieldValue$, ByRef dtData As DataTable) As String
        Dim sTotalLine$ = "", i As Integer, arr() As String, sDelim$, sFieldAndGroupOp$
        Dim sField$, sGroupOperation$, objGroupOperationValue
        Dim sFormat$, sPortion$, sSubtableSQL$, sKeyIDAsName$
        Dim dic As New Dictionary(Of String, String) 'List of Dictionaries with totals is definded in MTotalsCommon: "Excel export" presumed to use local version of it
        Dim sSQL$
        Dim sFrom$, sWhere$, sOrderByIdList$

        sTotalLine$ = CDb.ReadDbSetting(sDbTable & ".Totals", "", Nothing, Nothing, False, False, False) 'This is necessary due to error in definition name in FORMS_TO_DB project
        If sTotalLine > "" Then
            'If we have not SQL, we cannot use this algorithm because of we do not know where is Join
            sSQL = ReadExtendedProperty(dtData, "SQL", False)
            'May be sSql alraedy comes with dtData with ORDER BY
            sFrom = BeforeNearestSubstr(AfterSubstr(sSQL, " FROM ", True, 1, False, True, 1, 0), True, New String() {" WHERE ", " ORDER BY "})
            ' ORDER BY is dropped because an aggregate query without GROUP BY cannot be ordered by
            ' a non-aggregated column.
            sWhere = BeforeSubstr(AfterSubstr(sSQL, " WHERE ", True, 1, False, True, 1, 0), " ORDER BY ", True, 1, True, True, False, 0)
            sDelim = GetDelim(sTotalLine, "~")
            ' Each entry has the form "Field|Operation".
            arr = Split(sTotalLine, sDelim)
            For i = 0 To UBound(arr)
                sField = ""
                sGroupOperation = ""
                objGroupOperationValue = ""
                sField = BeforeSubstr(arr(i), "|", False, 1, True, True, False, 0)
                ' Everything after the first "|" is the operation, so operation text may itself
                ' contain "|".
                sGroupOperation = AfterSubstr(arr(i), "|", False, 1, False, False, 1, 0)
                If sField > "" Then
                    objGroupOperationValue = GetGroupOperationValue(sField, sGroupOperation, sFrom, sWhere)
                    If CStr(objGroupOperationValue) > "" Then
                        ' The value is formatted with the column's own Format property and data
                        ' type, so it matches the grid cells.
                        sFormat = TranslateFormatInEng(ReadExtendedProperty(dtData.Columns(sField), "Format", False))
                        objGroupOperationValue = MyFormat(objGroupOperationValue, sFormat, dtData.Columns(sField).DataType.Name)
                        ' The same field may be listed with several operations; their values share
                        ' one entry separated by vbCr, e.g. SUM 10 and MAX 5 give "10" & vbCr &
                        ' "5".
                        If dic.ContainsKey(sField) Then
                            dic(sField) = dic(sField) & vbCr & CStr(objGroupOperationValue)
                        Else
                            dic.Add(sField, CStr(objGroupOperationValue))
                        End If
                    End If
                End If
            Next
        End If
        ' With no totals setting, or no value found, the dictionary is empty when it is passed
        ' here.
        GetTotalsLine = GetFullStringByDictionary(dic, "~", "=")
        dic = Nothing

        'CRITICAL PROBLEM WITH THIS APPROACH. JOIN IS NECESSARY IN SUBTOTALS
    End Function

    Private Function GetGroupOperationValue(ByVal sField$, ByVal sGroupOperation$, ByVal sFrom$, ByVal sWhere$)
        Dim sSQL$ = ""
        Dim sGroupOperationName As String

        GetGroupOperationValue = Nothing
        ' Formula entries are not evaluated here and return Nothing, which the caller drops.
        If Not LikesAny(sGroupOperation, True, New String() {"Формула: *", "FORMULA: *"}) Then
            ' Both the English and the Russian operation names are accepted.
            Select Case sGroupOperation
                Case "SUM", "Сумма"
                    sGroupOperationName = "SUM"
                Case "AVG", "Среднее арифметическое"
                    sGroupOperationName = "AVG"
                Case "MIN", "Минимальное значение"
                    sGroupOperationName = "MIN"
                Case "MAX", "Максимальное значение"
                    sGroupOperationName = "MAX"
                Case "COUNT", "Общее количество"
                    sGroupOperationName = "COUNT"
            End Select

            If sGroupOperationName > "" Then
                sSQL = "SELECT " & sGroupOperationName & "(" & sField & ") AS Value1 " & sFrom & " " & sWhere
            End If

            GetGroupOperationValue = ExecSqlQuery(sSQL, Nothing, Nothing, 0, False, "", False, "", False, False, False, "", "", False)
            ' An aggregate over no rows gives DBNull; turning it into "" lets the caller skip that
            ' total.
            If IsDBNull(GetGroupOperationValue) Then
                GetGroupOperationValue = ""
            End If
        End If
    End Function
End Module
