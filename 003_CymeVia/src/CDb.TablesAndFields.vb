' Lists the database's tables, views, fields, field captions and saved reports, and reshapes those
' lists as strings, Collections or DataTables. Object lists come from cached text in which each
' record is separated by ROWD and each column by COLD: GetDbTablesLine splits that text, and
' GetColOfDbTables, GetColOfDbTablesAsString and GetDbTables filter and relabel its output. Field
' lists come either from a zero-row query against the object or from the cached record returned by
' GetTableLine. Captions are read from tblSettings rows named "<table>.<field>.Caption". Each
' function runs under On Error Resume Next, so a failing statement is skipped and the function
' returns whatever it has built so far instead of raising.
Imports IxbeVex.MStrings
Imports System.Data.OleDb

Partial Public Class CDb



#Region "3.3."
    ''' <summary>
    ''' Splits DbTablesFullLine into records and keeps the first column, the object name, putting
    ''' names starting with "tbl" in the tables part and names starting with "qdf" in the views
    ''' part; names with neither prefix are never returned. Example with the defaults: records tblA,
    ''' qdfB and tbl_X give "tblA qdfB", because tbl_X matches "*_*".
    ''' </summary>
    Public Shared Function GetDbTablesLine(Optional ByVal bTables As Boolean = True, Optional ByVal bViews As Boolean = True, Optional ByVal bViewsGoFirst As Boolean = False, Optional ByVal bShowInnerTables As Boolean = False, Optional ByVal sDelim As String = " ") As String
        On Error Resume Next
        Dim sTablesLine As String = ""
        Dim sViewsLine As String = ""
        Dim vars() As String, cols() As String
        Dim i As Integer
        Dim sName As String, sOneLine As String
        Dim sAllLine As String
        Dim sReturn As String
        sAllLine = DbTablesFullLine
        vars = Split(sAllLine, ROWD)
        For i = 0 To UBound(vars)
            cols = Split(vars(i), COLD)
            sName = cols(0)
            ' LikesAny with the patterns "~*" and "*_*" marks a name as an inner object; such
            ' names are kept only when bShowInnerTables is True.
            If Not LikesAny(sName, False, "~*", "*_*") Or bShowInnerTables _
            Then
                If sName Like "tbl*" Then
                    sTablesLine = sTablesLine & IIf(sTablesLine > "", sDelim, "") & sName
                    If UBound(cols) <> 5 Then Debug.Assert(True)
                ElseIf sName Like "qdf*" Then
                    sViewsLine = sViewsLine & IIf(sViewsLine > "", sDelim, "") & sName
                    If UBound(cols) <> 6 Then Debug.Assert(True)
                End If
            End If
        Next
        ' The two parts are joined with sDelim even when one of them is empty or switched off, so
        ' the result can start or end with a delimiter; the next statement removes it. Example:
        ' bViews = False gives "tblA tblB " before trimming.
        If Not bViewsGoFirst Then
            sReturn = IIf(bTables, sTablesLine, "") & sDelim & IIf(bViews, sViewsLine, "")
        Else
            sReturn = IIf(bViews, sViewsLine, "") & sDelim & IIf(bTables, sTablesLine, "")
        End If
        sReturn = Trim(RemoveStartAndEndSubstrs(Trim(sReturn), sDelim, sDelim, False))
        GetDbTablesLine = sReturn
    End Function

    ''' <summary>
    ''' Returns one "~"-separated item per grid column of the table for this user, each shaped
    ''' "internalName|caption|0 or 1". GetGridColVisible supplies entries "name=flag", and captions
    ''' come from one tblSettings query. Example: "Name=1;Age=0" with a saved caption "Full name"
    ''' for Name gives "Name|Full name|1~Age|Age|0".
    ''' </summary>
    Public Shared Function GetFieldsFullString(ByVal sDbTable As String, ByVal iUserID As Integer) As String
        On Error Resume Next
        Dim vllFields, sFieldItem As String, fnd, bCheck As Boolean
        Dim i As Integer
        Dim sReturn As String
        Dim colAllFields As String
        Dim sDelim As String
        Dim arrFields() As String, arrOneField() As String
        Dim sInternalName As String, sCaptionSettingName As String, sFieldCaption As String
        Dim dicCaptions As Dictionary(Of String, String)
        Dim rst As DataTable
        Dim sBySql As String
        sReturn = ""
        colAllFields = GetGridColVisible(iUserID, sDbTable, "", False, True, "")
        sDelim = GetDelimSemicolonOrSpace(colAllFields, ";")
        arrFields = Split(colAllFields, sDelim)
        ' Quotes in the table name are doubled so it stays inside the SQL literal; the % matches
        ' any field name between "table." and ".Caption", so all of the table's captions load in
        ' one query instead of one query per field.
        sBySql = "SELECT * FROM tblSettings WHERE SettingName LIKE '" & Replace(sDbTable, "'", "''") & ".%.Caption'"
        rst = GetDataTableBySql(sBySql, Nothing, Nothing, False, False, False, Nothing, "", "", "", 0)
        dicCaptions = GetDictionaryByDataTable(rst)
        For i = 0 To UBound(arrFields)
            ' Every per-field variable is reset because a failing statement is skipped under On
            ' Error Resume Next; without the reset a value from the previous field would carry
            ' over. For example, an entry without "=" makes the CBool line fail, and bCheck stays
            ' False.
            sInternalName = ""
            bCheck = False
            sFieldCaption = ""
            sCaptionSettingName = ""
            sFieldItem = ""
            arrOneField = Split(arrFields(i), "=")
            sInternalName = arrOneField(0)
            bCheck = CBool(arrOneField(1)) 'если последний эл-т = 1, т.е. "checked", то bCheck = True  
            sCaptionSettingName = sDbTable & "." & sInternalName & ".Caption"
            ' Captions are keyed by the full setting name, so the key is rebuilt here exactly as
            ' it is stored; if no caption is saved, the internal name is shown.
            If dicCaptions.ContainsKey(sCaptionSettingName) Then
                sFieldCaption = dicCaptions(sCaptionSettingName)
            End If
            ' A Boolean True converts to -1 in Visual Basic, so Abs turns it into 1 and False into
            ' 0.
            sFieldItem = sInternalName & "|" & IIf(sFieldCaption > "", sFieldCaption, sInternalName) & "|" & Abs(CInt(bCheck))
            sReturn = sReturn & IIf(sReturn > "", "~", "") & sFieldItem
        Next
        GetFieldsFullString = sReturn
        rst = Nothing
        dicCaptions = Nothing
    End Function

    ''' <summary>
    ''' The views line is built only on the first read and is cached in m_sViewsFullLine; an empty
    ''' result is rebuilt on the next read. The settings pattern "[tq][bd][lf]%" catches names
    ''' starting with tbl and qdf, among other three-letter mixes. The builder is chosen by
    ''' g_oConfig.MsSqlCurrent: the MS SQL routine or the ADOX routine, both given the same
    ''' delimiters.
    ''' </summary>
    Public Shared ReadOnly Property ViewsFullLine() As String
        Get
            If m_sViewsFullLine = "" Then
                Dim iUserID As Integer, sViewsNames As String
                Dim ustSettings As Dictionary(Of String, String)
                ustSettings = GetDictionaryBySql("SELECT * FROM tblSettings WHERE SettingName LIKE '[tq][bd][lf]%'")
                If g_oConfig.MsSqlCurrent Then
                    '------------ ms sql current
                    m_sViewsFullLine = MSqlServer.GetViewsFullLineForMsSql(COLD, ROWD, ustSettings, m_sViewsNames)
                Else
                    m_sViewsFullLine = MAdox.GetViewsFullLineByADO(COLD, ROWD, ustSettings, m_sViewsNames)
                End If
            End If
            Return m_sViewsFullLine
        End Get
    End Property

#End Region

#Region "3.4."
    ''' <summary>
    ''' There is no declared return type, so the result is an Object: a DataTable when
    ''' bReturnDataTable is set, otherwise a string. A blank name returns Nothing. In string form
    ''' each item is "name or caption", followed by "|type" and then "|0/1" when those options are
    ''' set, and items are joined by sDelim.
    ''' </summary>
    Public Shared Function GetDbTableFields(ByVal sDbTableOrView As String, Optional ByVal sDelim As String = ";", Optional ByVal bFieldCaptions As Boolean = False, Optional ByVal bAddCheckedFlag As Boolean = False, Optional ByVal sCheckedItems As String = "", Optional ByVal bReturnDataTable As Boolean = False, Optional ByVal bWithFieldTypes As Boolean = False, Optional ByVal bIncludeBinary As Boolean = False)
        On Error Resume Next
        Dim sReturn As String = "", sFieldCaption As String, sFieldType As String
        Dim sFieldName As String, sOneRozpLine As String
        If Trim(sDbTableOrView) = "" Then Return Nothing
        Dim rst As DataSet, bCheck As Boolean, bOk As Boolean
        Dim dt As DataTable = Nothing
        Dim sBySql As String
        ' The "WHERE 0 = 1" condition returns the column schema with no rows, so the cost does not
        ' depend on the table's size; Brackets puts the name in [ ] so names with spaces still
        ' parse.
        sBySql = "SELECT * FROM " & Brackets(sDbTableOrView, "[", "]") & " WHERE 0 = 1"
        rst = GetDataSetBySql(sBySql, Nothing, Nothing, False, False, False, Nothing, "", "", False, "", False, True)
        If Not rst Is Nothing AndAlso rst.Tables.Count > 0 Then
            If bReturnDataTable Then
                dt = New DataTable
                dt.TableName = "Fields"
                dt.Columns.Add("Field", GetType(String))
                dt.Columns.Add("FieldCaption", GetType(String))
                If bWithFieldTypes Then dt.Columns.Add("FieldType", GetType(String))
            End If
            For i As Integer = 0 To rst.Tables(0).Columns.Count - 1
                sFieldName = "" : sFieldCaption = "" : sFieldType = ""
                bCheck = False : bOk = False
                sOneRozpLine = ""
                sFieldName = rst.Tables(0).Columns(i).ColumnName
                sFieldType = rst.Tables(0).Columns(i).DataType.Name
                ' Binary columns report the type name "Byte[]" (or "LongVarBinary") and are left
                ' out unless bIncludeBinary is set.
                If sFieldType = "Byte[]" Or sFieldType = "LongVarBinary" Then
                    bOk = bIncludeBinary
                Else
                    bOk = True
                End If
                If bOk Then  'и т.н. не binary, 
                    If bFieldCaptions Then
                        sFieldCaption = GetFieldCaption(sDbTableOrView, sFieldName, True)
                    End If
                    If bAddCheckedFlag Then
                        ' Both the checked list and the candidate are wrapped in sDelim so only
                        ' whole items match. Example: sCheckedItems "Name;Age" becomes
                        ' ";Name;Age;", which matches "*;Age;*" but not "*;Ag;*". The caption is
                        ' compared when bFieldCaptions is set, otherwise the field name.
                        bCheck = ((sDelim & sCheckedItems & sDelim) Like ("*" & sDelim & IIf(bFieldCaptions, sFieldCaption, sFieldName) & sDelim & "*"))
                    End If
                    If bReturnDataTable Then
                        If bWithFieldTypes Then
                            dt.Rows.Add(sFieldName, sFieldCaption, sFieldType)
                        Else
                            dt.Rows.Add(sFieldName, sFieldCaption)
                        End If
                    Else
                        sOneRozpLine = IIf(bFieldCaptions, sFieldCaption, sFieldName)
                        If bWithFieldTypes Then sOneRozpLine = sOneRozpLine & "|" & sFieldType
                        If bAddCheckedFlag Then sOneRozpLine = sOneRozpLine & "|" & Abs(CInt(bCheck))
                        sReturn = sReturn & IIf(sReturn > "", sDelim, "") & sOneRozpLine
                    End If
                End If
            Next
        End If
        rst = Nothing
        ' In DataTable mode the result is Nothing when the query returned no table, because dt is
        ' created only inside the schema check.
        If bReturnDataTable Then
            GetDbTableFields = dt
        Else
            GetDbTableFields = sReturn
        End If
    End Function


    ''' <summary>
    ''' Builds a DataTable with Field and FieldCaption and, optionally, CaptionAndField, which is
    ''' "caption (field)" when a caption exists and otherwise the bare field name. Example: "Full
    ''' name (Name)". The table's caption is returned through sTableCaption_out.
    ''' </summary>
    Public Shared Function GetDbTableFieldsDataTable(ByVal sDbTableOrView As String, _
            Optional ByVal sTableName As String = "Fields", _
            Optional ByVal bAddCaptionAndFieldColumn As Boolean = False, _
            Optional ByRef sTableCaption_out As String = "" _
            ) As DataTable
        'returns DataTable for specified sDbTableOrView
        On Error Resume Next

        ' The out value is cleared before the early return so a caller never keeps a caption from
        ' an earlier call.
        sTableCaption_out = ""
        If sDbTableOrView = "" Then Return Nothing

        Dim sFieldName As String, sFieldCaption As String, sCaptionAndField As String
        Dim dt As New DataTable, rst As DataTable
        Dim i As Integer
        Dim sBySql As String

        '          GetDbTableFieldsDataTable - create a new DataTable
        dt.TableName = sTableName
        dt.Columns.Add("Field", GetType(String))
        dt.Columns.Add("FieldCaption", GetType(String))
        If bAddCaptionAndFieldColumn Then dt.Columns.Add("CaptionAndField", GetType(String))

        sBySql = "SELECT * FROM " & Brackets(sDbTableOrView, "[", "]") & " WHERE 0 = 1"
        rst = GetDataTableBySql(sBySql, Nothing, Nothing, False, False, False, Nothing, "", "", "", 0)
        For i = 0 To rst.Columns.Count - 1
            sFieldName = "" : sFieldCaption = "" : sCaptionAndField = ""
            sFieldName = rst.Columns(i).ColumnName
            sFieldCaption = GetFieldCaption(sDbTableOrView, sFieldName, True)
            If bAddCaptionAndFieldColumn Then
                If sFieldCaption > "" Then
                    sCaptionAndField = sFieldCaption & " (" & sFieldName & ")"
                Else
                    sCaptionAndField = sFieldName
                End If
                dt.Rows.Add(sFieldName, sFieldCaption, sCaptionAndField)
            Else
                dt.Rows.Add(sFieldName, sFieldCaption)
            End If
        Next
        sTableCaption_out = GetTableCaption(sDbTableOrView, True)
        ' When GetTableCaption gives nothing, the raw setting "<table>.Caption" is read as a
        ' fallback.
        If sTableCaption_out = "" Then sTableCaption_out = MyTrim(ReadDbSetting(sDbTableOrView & ".Caption", "", Nothing, Nothing, False, False, False), "")
        GetDbTableFieldsDataTable = dt
    End Function
#End Region


    ''' <summary>
    ''' ROWD is added on both sides of m_sDbTablesFullLine so the first and last records match the
    ''' same "ROWD name COLD" pattern. The text after that marker, up to the next ROWD, is the rest
    ''' of the record, and the part before its first COLD is the record's second column.
    ''' </summary>
    Public Shared Function GetDbTableFieldsLine(ByVal sDbTableOrView As String) As String
        On Error Resume Next
        Dim i As Integer, sLine As String
        Dim vars() As String
        GetDbTableFieldsLine = ""
        Return BeforeSubstr(AfterAndBeforeSubstr(ROWD & m_sDbTablesFullLine & ROWD, _
            ROWD & sDbTableOrView & COLD, ROWD, True, False, False, True, 1, ""), _
            COLD, False, 1, True, True, False, 0)
    End Function


#Region "3.54."
    ''' <summary>
    ''' The first COLD column of the table line is the ";"-separated field list. "ID" is returned
    ''' when it is one of the fields, otherwise the first field; an empty table line returns "".
    ''' </summary>
    Public Shared Function GetKeyFieldByDbTable(ByVal sDbTable As String) As String
        On Error Resume Next
        Dim sTableLine As String, sCols() As String, vars() As String
        Dim sFields As String, i As Integer
        GetKeyFieldByDbTable = ""
        sTableLine = GetTableLine(sDbTable)
        If sTableLine > "" Then
            vars = Split(sTableLine, COLD)
            sFields = vars(0)
            sCols = Split(sFields, ";")
            For i = 0 To UBound(sCols)
                If sCols(i) = "ID" Then
                    GetKeyFieldByDbTable = "ID"
                    Exit Function
                End If
            Next
            GetKeyFieldByDbTable = sCols(0) : Exit Function
        End If
    End Function

    ''' <summary>
    ''' Column 4 of the base table's line holds the ";"-separated indexed fields, and wrapping it in
    ''' ";" makes the Like test match whole names only. A line with fewer than five columns leaves
    ''' the result False.
    ''' </summary>
    Public Shared Function FieldHasIndex(ByVal sDbTable As String, ByVal sField As String) As Boolean
        On Error Resume Next
        Dim sMainDbTable As String, arrLine() As String, sIndexes As String
        FieldHasIndex = False
        If sDbTable Like "tbl" Then
            sMainDbTable = sDbTable
        Else
            sMainDbTable = GetBaseDbTable(sDbTable, "", "")
        End If
        arrLine = Split(GetTableLine(sMainDbTable), COLD)
        If UBound(arrLine) >= 4 Then
            sIndexes = arrLine(4)
            Return ((";" & sIndexes & ";") Like ("*" & ";" & sField & ";" & "*"))
        End If
    End Function

    ''' <summary>
    ''' Finds the highest number in the fields that start with sPrefix and returns sPrefix followed
    ''' by that number plus one. Example: fields Col2 and Col5 give "Col6". With no matching field,
    ''' iNewSuffix stays 0 and becomes 1, which gives "Col1", or the bare "Col" when bShowOneNumber
    ''' is False.
    ''' </summary>
    Public Shared Function GetNewFieldName(ByVal sDbTable As String, ByVal sPrefix As String, Optional ByVal bShowOneNumber As Boolean = True) As String
        'По заданному префиксу возвращает НЕсуществующее поле sPrefixN
        On Error Resume Next
        Dim sFieldsLine As String, arrFields() As String, sField As String
        Dim i As Integer, iNewSuffix As Integer, iIndex As Integer
        sFieldsLine = GetFieldsLine(sDbTable, ";", False)
        arrFields = Split(sFieldsLine, ";")
        For i = 0 To UBound(arrFields)
            sField = arrFields(i)
            If sField Like sPrefix & "*" Then
                iIndex = fNoLess(CInt(Val(GetFirstIntegerNumber(sField, "", ""))), 1)
                If iIndex > iNewSuffix Then iNewSuffix = iIndex
            End If
        Next
        iNewSuffix = iNewSuffix + 1
        GetNewFieldName = sPrefix & IIf(iNewSuffix = 1 And Not bShowOneNumber, "", iNewSuffix)
    End Function

    ''' <summary>
    ''' Works like GetNewFieldName on the caption list held in a later COLD column of the table
    ''' line, but puts a space before the number and leaves the number off when it is 1. Example: an
    ''' existing "Новое поле 2" gives "Новое поле 3".
    ''' </summary>
    Public Shared Function GetNewFieldCaption(ByVal sDbTable As String, Optional ByVal sPrefix As String = "Новое поле") As String
        'По заданному префиксу возвращает НЕсуществующий caption
        On Error Resume Next
        Dim sTableLine As String, sFieldsCaptionsLine As String, arrFieldsCaptions() As String, sFieldCaption As String
        Dim i As Integer, iNewSuffix As Integer, iIndex As Integer
        sTableLine = GetTableLine(sDbTable)
        sFieldsCaptionsLine = BeforeSubstr(AfterSubstrEx(sTableLine, COLD, True, 1, False, False, 2), COLD, False, 1, True, True, False, 0)
        arrFieldsCaptions = Split(sFieldsCaptionsLine, ";") 'Внутри sFieldsCaptionsLine поля разделены ';'
        For i = 0 To UBound(arrFieldsCaptions)
            sFieldCaption = arrFieldsCaptions(i)
            If sFieldCaption Like sPrefix & "*" Then
                iIndex = fNoLess(CInt(Val(GetFirstIntegerNumber(sFieldCaption, "", ""))), 1)
                If iIndex > iNewSuffix Then iNewSuffix = iIndex
            End If
        Next
        iNewSuffix = iNewSuffix + 1
        GetNewFieldCaption = sPrefix & IIf(iNewSuffix = 1, "", " " & iNewSuffix)
    End Function

    ''' <summary>
    ''' The default for sExceptPattern2 here is "~*", while GetColOfDbTables defaults it to "".
    ''' Entries are joined with single spaces, so once captions (which can contain spaces) are
    ''' requested the result cannot be split back into entries.
    ''' </summary>
    Public Shared Function GetColOfDbTablesAsString(ByVal bTables As Boolean, ByVal bViews As Boolean, _
            Optional ByVal iNamesOrCaptionsOrBoth As Integer = 0, _
            Optional ByVal sExceptPattern1 As String = "tblSettings", _
            Optional ByVal sExceptPattern2 As String = "~*", Optional ByVal sExceptPattern3 As String = "", _
            Optional ByVal bViewsGoFirst As Boolean = False) As String
        On Error Resume Next
        Dim kol As Collection, i As Integer, iMax As Integer, sReturn As String = ""
        kol = GetColOfDbTables(bTables, bViews, iNamesOrCaptionsOrBoth, sExceptPattern1, sExceptPattern2, sExceptPattern3, bViewsGoFirst)
        iMax = kol.Count : Debug.Assert(iMax > 0)
        For i = 1 To iMax
            sReturn = IIf(sReturn > "", sReturn & " ", "") & kol(i)
        Next
        Return sReturn
    End Function

    ''' <summary>
    ''' Always requests names without inner objects, separated by spaces, then drops entries that
    ''' match any except pattern. iNamesOrCaptionsOrBoth selects the text: 0 is the name, 1 the
    ''' caption, 2 "caption (name)" such as "Clients (tblClients)", and 3 "name (caption)"; any
    ''' other value adds nothing.
    ''' </summary>
    Public Shared Function GetColOfDbTables(ByVal bTables As Boolean, ByVal bViews As Boolean, _
            Optional ByVal iNamesOrCaptionsOrBoth As Integer = 0, _
            Optional ByVal sExceptPattern1 As String = "tblSettings", _
            Optional ByVal sExceptPattern2 As String = "", Optional ByVal sExceptPattern3 As String = "", _
            Optional ByVal bViewsGoFirst As Boolean = False) As Collection

        On Error Resume Next
        Dim kol As New Collection, i As Integer, sOneRozpLine As String, arrCols() As String
        Dim sReturnLine As String = GetDbTablesLine(bTables, bViews, bViewsGoFirst, False, " ")
        Debug.Assert(sReturnLine > "")
        arrCols = Split(sReturnLine, " ")
        For i = 0 To UBound(arrCols)
            sOneRozpLine = arrCols(i)
            If Not LikesAny(sOneRozpLine, True, sExceptPattern1, sExceptPattern2, sExceptPattern3) Then
                If iNamesOrCaptionsOrBoth = 0 Then
                    kol.Add(sOneRozpLine)
                Else
                    If iNamesOrCaptionsOrBoth = 1 Then
                        kol.Add(GetTableCaption(sOneRozpLine, True))
                    Else
                        If iNamesOrCaptionsOrBoth = 2 Then
                            kol.Add(GetTableCaption(sOneRozpLine, True) & " (" & sOneRozpLine & ")")
                        Else
                            If iNamesOrCaptionsOrBoth = 3 Then
                                kol.Add(sOneRozpLine & " (" & GetTableCaption(sOneRozpLine, True) & ")")
                            End If
                        End If
                    End If
                End If
            End If
        Next
        GetColOfDbTables = kol
    End Function

    ''' <summary>
    ''' Returns the filtered list as a "DbTables" DataTable. When bAddFieldsLines is set, a Fields
    ''' column is filled by calling GetFieldsLine with each listed entry exactly as it appears in
    ''' the list.
    ''' </summary>
    Public Shared Function GetDbTables(ByVal bTables As Boolean, ByVal bViews As Boolean, _
            Optional ByVal iNamesOrCaptionsOrBoth As Integer = 0, _
            Optional ByVal sExceptPattern1 As String = "tblSettings", _
            Optional ByVal sExceptPattern2 As String = "~*", Optional ByVal sExceptPattern3 As String = "Tmp_*", _
            Optional ByVal bViewsGoFirst As Boolean = False, Optional ByVal bAddFieldsLines As Boolean = False) As DataTable
        On Error Resume Next
        Dim kol As Collection, i As Integer, sDbTable As String, sFields As String
        Dim dtb As New DataTable
        dtb.TableName = "DbTables"
        dtb.Columns.Add("DbTable", GetType(String))
        If bAddFieldsLines Then dtb.Columns.Add("Fields", GetType(String))
        kol = GetColOfDbTables(bTables, bViews, iNamesOrCaptionsOrBoth, sExceptPattern1, sExceptPattern2, sExceptPattern3, bViewsGoFirst)
        For i = 1 To kol.Count
            sDbTable = kol(i)
            If Not bAddFieldsLines Then
                dtb.Rows.Add(sDbTable)
            Else
                sFields = GetFieldsLine(sDbTable, ";", False)
                dtb.Rows.Add(sDbTable, sFields)
            End If
        Next
        GetDbTables = dtb
    End Function

    Public Shared Function GetColOfReports() As DataTable
        On Error Resume Next
        Dim rst As DataTable, dtb As DataTable = Nothing, i As Integer
        Dim sReportName As String, sReportText As String, sReportTitle As String
        Dim sBySql As String

        ' Only settings named Report followed by a digit from 1 to 9 are read. They are sorted by
        ' the numeric value starting at character 7, the first character after "Report", so
        ' Report10 follows Report9 rather than Report1.
        sBySql = "SELECT * FROM tblSettings WHERE SettingName LIKE 'Report[1-9]%' ORDER BY VAL(MID(SettingName, 7))"
        rst = GetDataTableBySql(sBySql, Nothing, Nothing, False, False, False, Nothing, "", "", "", 0)

        If Not rst Is Nothing Then
            dtb = New DataTable
            dtb.TableName = "Reports"
            dtb.Columns.Add("ReportName", GetType(String))
            dtb.Columns.Add("ReportTitle", GetType(String))
            For i = 0 To rst.Rows.Count - 1
                sReportText = "" : sReportTitle = "" : sReportName = ""
                sReportText = rst.Rows(i)("SettingValue")
                sReportName = rst.Rows(i)("SettingName") 'Report1 , Report2 , etc
                ' The title is the text between the txtReportTitle tags of the setting value.
                sReportTitle = AfterAndBeforeSubstr(sReportText, _
                    "<txtReportTitle>", "</txtReportTitle>", False, False, False, True, 1, "")
                ' Splitting "name|title" gives a two-item array that fills the two columns in
                ' order.
                dtb.Rows.Add(Split(sReportName & "|" & sReportTitle, "|"))
            Next
        End If

        rst = Nothing
        GetColOfReports = dtb
    End Function
#End Region

#Region "3.6."


#End Region

    ''' <summary>
    ''' Read-only access to m_lDbVersion; nothing in these routines changes it.
    ''' </summary>
    Public Shared ReadOnly Property DbVersion() As Integer
        Get
            Return m_lDbVersion
        End Get
    End Property
End Class
