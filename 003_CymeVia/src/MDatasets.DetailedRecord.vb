Imports System.Web.HttpContext
Imports System.Diagnostics.Debug
Imports IxbeVex.MStrings
Imports IxbeVex.MSql
Imports IxbeVex.MNumbers
Imports IxbeVex.MFiles
Imports IxbeVex.MFind
Imports IxbeVex.MApp

Partial Public Module MDatasets

#Region "ReadRecord"

    Public Function GetDetailedRecord(ByVal sDbTable As String, ByVal sKeyField As String, ByVal sKeyFieldValue As String, _
       ByVal sSubTableSort As String, _
       ByVal bMainOrSub As Boolean) As DataSet
        'в SS грузим всё сразу: основную таблицу + подчиненные

        Dim bAdding As Boolean

        Dim sKeyFieldType As String
        Dim sToolbarString As String

        Dim sGridColVisible As String
        Dim sGridColProperties As String 'пока не используется

        Dim sGridID As String = "" 'ID грида нужен для сохранения св-в мелких редакт-х контролов.

        Dim bShowHiddenFields As Boolean
        Dim bShowCalcFields As Boolean
        Dim sEditProperties As String

        Dim datasetMain As DataSet
        Dim bReturnKeyFieldValue As Boolean
        Dim sSql As String

        Dim sVisibleFieldList As String
        Dim sPairTable As String

        Dim sTableCaption As String

        Dim nUserId As Integer
        ' The user's identity comes from the current HTTP session, not from the parameters.
        nUserId = CInt(Current.Session("UserID"))
        Dim sUserIdOrRole As String = Current.Session("UserIdOrRole")
        Dim sGridSubTable As String = ""

        If Not bMainOrSub Then
            '?UNITED ADDED
        End If

        ' EditProperties is a "Name=Value;..." line read through GetCustomProperty. For example,
        ' "ShowHiddenFields=1;ShowCalcFields=0" gives True and False.
        sEditProperties = CDb.ReadDbSetting(sDbTable & ".EditProperties", "", Nothing, Nothing, False, False, False)
        bShowHiddenFields = CBoolPS(MApp.GetCustomProperty(sEditProperties, "ShowHiddenFields"))
        bShowCalcFields = CBoolPS(MApp.GetCustomProperty(sEditProperties, "ShowCalcFields"))

        ' A key value that is itself a SELECT is run first, and its scalar result becomes the key.
        If IsSelectQuery(sKeyFieldValue, False, 0, "") Then
            sKeyFieldValue = CStr(ExecSqlQuery(sKeyFieldValue, Nothing, Nothing, 0, False, "", False, "", False, False, False, "", "", False))
        End If

        ' A key of "" or "0" is treated as a new record. This flag is passed on to
        ' GetDataSetBySql.
        bReturnKeyFieldValue = (sKeyFieldValue = "") Or (sKeyFieldValue = "0")


        ' sGridSubTable is set to "" above, so the key here is "<user>.<table>.GridColVisible",
        ' for example "5.tblOrders.GridColVisible".
        If bMainOrSub Or (sGridSubTable = "") Then
            sGridID = sUserIdOrRole & "." & sDbTable & ".GridColVisible"
        Else
            sGridID = sUserIdOrRole & "." & sGridSubTable & "." & sDbTable & ".GridColVisible"
        End If


        sGridColVisible = CDb.GetGridColVisible(sUserIdOrRole, sDbTable, sGridSubTable, False, bMainOrSub, sGridID)
        Dim nGridColCaptionCountVisible2 As Integer = SubstringCount(sGridColVisible, "=1", False, Nothing)

        ' With no saved layout, every field is marked visible: "A;B;C" becomes "A=1;B=1;C=1".
        If sGridColVisible = "" Then
            sGridColVisible = GetFieldsFullStringByDbTable(sDbTable, ";")
            sGridColVisible = Replace(sGridColVisible, ";", "=1;") & "=1"
        End If

        sGridColProperties = CDb.ReadDbSetting(sGridID, "", Nothing, Nothing, False, False, False)
        sVisibleFieldList = ConvertToVisibleFieldsEnum(sGridColVisible, True, sDbTable, "")
        ' When the layout yields no visible field, the pair table's saved layout is used instead.
        If sVisibleFieldList = "" Then
            sPairTable = CDb.GetPairTable(sDbTable, True)
            sVisibleFieldList = CDb.GetGridColVisible(sUserIdOrRole, sPairTable, "", False, True, "")
            sVisibleFieldList = ConvertToVisibleFieldsEnum(sVisibleFieldList, True, sPairTable, "")
        End If

        sSql = "SELECT " & IIf(sVisibleFieldList > "", sVisibleFieldList, "*") & " FROM " & sDbTable

        Debug.Assert(sDbTable > "")
        sKeyFieldType = CDb.GetFieldType(sDbTable, sKeyField, True, False)

        ' Surround formats the key according to the key field's type, with "NULL" passed for the
        ' empty case. The WHERE clause thus targets the single record.
        sSql = sSql & " WHERE " & sKeyField & "=" & Surround(sKeyFieldValue, sKeyFieldType, "NULL", True, True, "'", "", False)

        datasetMain = GetDataSetBySql(sSql, Nothing, Nothing, False, True, True, Nothing, sDbTable, sUserIdOrRole, True, "", bReturnKeyFieldValue, True)

        Debug.Assert(datasetMain.Tables(sDbTable) IsNot Nothing)
        Debug.Assert(datasetMain.Tables(sDbTable).Rows.Count >= 0)

        sTableCaption = CDb.GetTableCaption(sDbTable, True)

        bAdding = True

        ' These properties carry the key and layout context to the client along with the data.
        datasetMain.ExtendedProperties.Add("KeyField", sKeyField)
        datasetMain.ExtendedProperties.Add("KeyFieldValue", sKeyFieldValue)
        datasetMain.ExtendedProperties.Add("KeyFieldType", sKeyFieldType)
        datasetMain.ExtendedProperties.Add("TableCaption", sTableCaption)
        datasetMain.ExtendedProperties.Add("GridColVisible", sGridColVisible)
        datasetMain.ExtendedProperties.Add("EditProperties", sEditProperties)


        sToolbarString = CDb.GetToolbarString(CDb.UserIdentifierOrRole(), sDbTable, -1, False, False, True, sGridID)
        datasetMain.ExtendedProperties.Add("DetailsToolbarFullString", sToolbarString)

        ' bAdding is always True here, so sub-tables are loaded whenever the key is non-empty,
        ' including "0".
        If bAdding And (sKeyFieldValue > "") Then
            datasetMain = CDb.GetSubTablesDataSet(sUserIdOrRole, nUserId, sDbTable, sKeyFieldValue, sSubTableSort, datasetMain, "")
        End If

        Return datasetMain
    End Function 'GetDetailedRecord

#End Region

End Module
