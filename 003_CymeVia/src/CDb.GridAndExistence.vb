' Reads and stores per-user grid settings (visible columns, filters, sort order) through
' ReadDbSetting and WriteDbSetting, and checks whether tables and fields exist. Setting keys are
' built as user, table and setting name joined by dots. When a user has no column setting,
' GetGridColVisible tries the admin user's value for the table, its pair table, its base table and
' the base pair table, and copies the first hit to the user's own key. Existence checks use cached
' name lists where they are filled, and otherwise run "WHERE 0 = 1" queries that return a table's
' columns but no rows. FillProp resolves a property through a similar chain of table prefixes in a
' dictionary and saves what it finds.
Imports System.Data.OleDb
Imports IxbeVex.MStrings
Imports IxbeVex.MDatasets
Imports IxbeVex.MGrid
Imports IxbeVex.MSql
Imports IxbeVex.MWords

Partial Public Class CDb

    Private Shared d As Single

    ''' <summary>
    ''' Returns the column-visibility string for a grid. For user "5" and table "Orders" the key is
    ''' "5.Orders.GridColVisible"; for a sub grid under main table "Customers" it is
    ''' "5.Customers.Orders.GridColVisible". A caller may pass its own key in sKey_inout, and always
    ''' gets back the key that was used.
    ''' </summary>
    Public Shared Function GetGridColVisible(ByVal sUserIdOrRole As String, ByVal sDbTable As String, _
                                               Optional ByVal sMainDbTable As String = "", _
                                               Optional ByVal bConvertToVisibleFieldsEnum As Boolean = False, _
                                               Optional ByVal bMainOrSub As Boolean = True, _
                                               Optional ByRef sKey_inout As String = "") As String

        Dim sSettings As String
        Dim sKey As String
        Dim sPairTable As String = ""
        Dim sBaseDbTable As String, sBasePairTable As String
        Dim iRoleId As Integer
        Dim i As Integer

        ' User "0" gets an empty result with no setting read.
        If sUserIdOrRole = "0" Then Return ""

        If sKey_inout = "" Then
            If bMainOrSub Or sMainDbTable = "" Then
                sKey = sUserIdOrRole & "." & sDbTable & ".GridColVisible"
            Else
                sKey = sUserIdOrRole & "." & sMainDbTable & "." & sDbTable & ".GridColVisible"
                Debug.Assert(sMainDbTable > "")
            End If
        Else
            sKey = sKey_inout
        End If

        sSettings = ReadDbSetting(sKey)

        sKey_inout = sKey

        If sSettings = "" Then
            ' The admin fallbacks below run only when the caller is not the admin user, since the
            ' admin's own key was just read. A value found there is copied under the user's key,
            ' so later calls find it on the first read.
            iRoleId = AdminUserID()
            If CStr(iRoleId) <> sUserIdOrRole Then
                Dim sRoleKey As String
                sRoleKey = CStr(iRoleId) & "." & AfterSubstr(sKey, ".")
                sSettings = ReadDbSetting(sRoleKey)

                If sSettings > "" Then
                    WriteDbSetting(sKey, sSettings)
                End If
            End If
        End If

        ' iRoleId is only set when the first read came back empty; if it did not, sSettings is
        ' filled and AndAlso stops before the stale iRoleId is compared.
        If sSettings = "" AndAlso CStr(iRoleId) <> sUserIdOrRole Then
            sPairTable = GetPairTable(sDbTable, True)
            Dim sPairKey As String
            ' Same admin key, but with the pair table in place of the table part.
            sPairKey = CStr(iRoleId) & "." & sPairTable & "." & AfterSubstr(sKey, ".", , , , , 2)
            sSettings = ReadDbSetting(sPairKey)
            If sSettings > "" Then
                WriteDbSetting(sKey, sSettings)
            End If
        End If

        If sSettings = "" AndAlso CStr(iRoleId) <> sUserIdOrRole Then
            sBaseDbTable = GetBaseDbTable(sDbTable)

            If sBaseDbTable <> sDbTable Then
                Dim sBaseKey As String
                sBaseKey = CStr(iRoleId) & "." & sBaseDbTable & "." & AfterSubstr(sKey, ".", , , , , 2)
                sSettings = ReadDbSetting(sBaseKey)

                If sSettings > "" Then
                    WriteDbSetting(sKey, sSettings)
                End If
            End If
        End If

        If sSettings = "" AndAlso CStr(iRoleId) <> sUserIdOrRole Then
            ' sPairTable is always set here, because this block runs only when the pair-table
            ' block above also ran.
            sBasePairTable = GetBaseDbTable(sPairTable)
            If sBasePairTable <> sPairTable Then
                Dim sBasePairKey As String
                sBasePairKey = CStr(iRoleId) & "." & sBasePairTable & "." & AfterSubstr(sKey, ".", , , , , 2)
                sSettings = ReadDbSetting(sBasePairKey)

                If sSettings > "" Then
                    WriteDbSetting(sKey, sSettings)
                End If
            End If
        End If

        ' Normalizes "Field = 1" to "Field=1" so the duplicate check below compares entries in one
        ' form.
        If InStr(sSettings, " = ") > 0 Then
            sSettings = Replace(sSettings, " = ", "=")
        End If

        Dim sHeader As String
        ' The header is the first entry, before the first ";". If the same entry appears again
        ' after a ";" (e.g. "Name=1;Qty=0;Name=1"), the list is treated as damaged and rebuilt
        ' from the table's columns. An empty setting never matches, so it is not rebuilt.
        sHeader = BeforeSubstr(sSettings, ";")
        If InStr(2, sSettings, ";" & sHeader) > 0 Then
            Dim sStaticSql As String
            Dim dt As DataTable

            ' "WHERE 0 = 1" returns the columns without reading any row.
            sStaticSql = "SELECT * FROM " & Brackets(sDbTable, "[", "]") & " WHERE 0 = 1"

            dt = GetDataTableBySql(sStaticSql)
            If DataTableIsOpen(dt, True, False, i) Then
                ' The rebuilt list has every column followed by "=1;", and it replaces the stored
                ' value.
                sHeader = EnumDataTableFields(dt, "=1;", True, -1, True)
                WriteDbSetting(sKey, sHeader)
                sSettings = sHeader
            End If
        End If

        If bConvertToVisibleFieldsEnum Then
            sSettings = ConvertToVisibleFieldsEnum(sSettings, , sDbTable)
        End If

        Return sSettings

    End Function

    ''' <summary>
    ''' Note the argument order: table first, then user, unlike the grid column and sort methods.
    ''' </summary>
    Public Shared Function GetFilters(ByVal sDbTable As String, ByVal sUserIdOrRole As String) As String
        Dim sKey As String

        sKey = sUserIdOrRole & "." & sDbTable & ".Filters"
        Return ReadDbSetting(sKey)
    End Function

    Public Shared Sub SaveFilters(ByVal sDbTable As String, ByVal sUserIdOrRole As String, ByVal sValue As String)
        Dim sKey As String

        ' Uses the same key as GetFilters, so a saved value is what GetFilters reads back.
        sKey = sUserIdOrRole & "." & sDbTable & ".Filters"
        WriteDbSetting(sKey, sValue)
    End Sub

    Public Shared Function GetGridSort(ByVal sUserIdOrRole As String, ByVal sMainTable As String, _
                                             Optional ByVal sSubTable As String = "", _
                                             Optional ByVal sDefault As String = "") As String
        Dim sKey As String
        Dim sSort As String

        ' An empty main table returns "" without reading; otherwise sDefault is what ReadDbSetting
        ' falls back to.
        If sMainTable = "" Then Return ""

        sKey = GetKeyForSort(sUserIdOrRole, sMainTable, False, sSubTable)
        sSort = ReadDbSetting(sKey, sDefault)

        Return sSort
    End Function

    Public Shared Sub UpdateGridSort(ByVal sUserIdOrRole As String, ByVal sMainTable As String, ByVal sSubTable As String, ByVal sValue As String)
        Dim sKey As String

        ' Builds the key the same way as GetGridSort, so the two methods read and write one
        ' setting.
        sKey = GetKeyForSort(sUserIdOrRole, sMainTable, False, sSubTable)
        WriteDbSetting(sKey, sValue)

    End Sub

    ''' <summary>
    ''' Uses the cached table list when it is filled, unless bByQuery forces a database probe.
    ''' </summary>
    Public Shared Function DbTableExists(ByVal sDbTableOrView As String, Optional ByVal bByQuery As Boolean = False) As Boolean
        Dim iInStr As Integer

        If Not bByQuery And m_sDbTablesFullLine > "" Then
            ' ROWD is put in front of the whole line so the first entry matches too, and COLD
            ' after the name stops "Order" from matching "Orders".
            iInStr = InStr(ROWD & m_sDbTablesFullLine, ROWD & sDbTableOrView & COLD)
            Return iInStr > 0
        Else
            Return DbTableExistsByQuery(sDbTableOrView)
        End If

    End Function

    ''' <summary>
    ''' Returns True only when the probe query runs. Any error jumps to the handler label, where the
    ''' function ends with its default False.
    ''' </summary>
    Public Shared Function DbTableExistsByQuery(ByVal sDbTableOrView As String) As Boolean
        On Error GoTo L_ErrorHandler
        Dim dbcmd As OleDbCommand
        Dim dbReader As OleDbDataReader
        Dim result As Object

        If sDbTableOrView = "" Then Return False

        dbcmd = New OleDbCommand
        dbReader = Nothing
        result = Nothing

        ' No connection, or a closed one, means False without running a query.
        If Con() Is Nothing OrElse Con.State = ConnectionState.Closed Then
            Return False
        End If

        Dim sSql As String
        sSql = "SELECT 1 FROM " & Brackets(sDbTableOrView, "[", "]") & " WHERE 0 = 1"

        dbcmd.Connection = Con()
        dbcmd.CommandText = sSql

        result = dbcmd.ExecuteScalar()

        Return True

L_ErrorHandler:
    End Function

    ''' <summary>
    ''' Names that are empty, numeric, or contain a space or "&amp;" are rejected before any lookup.
    ''' On a hit, sFieldType_out is filled from the query or, failing that, from GetFieldType.
    ''' </summary>
    Public Shared Function FieldExistsInDbTable(ByVal sDbTable As String, Optional ByVal sField As String = "", Optional ByVal sFieldCaption As String = "", _
                           Optional ByRef sFieldType_out As String = "") As Boolean
        Dim bFieldFound As Boolean
        Dim dtDbTable As DataTable
        Dim sFieldsLine As String
        Dim dt As DataTable, sStaticSql As String

        sFieldType_out = ""
        If sDbTable = "" Then Return False
        If IsNumeric(sDbTable) Then Return False
        If ContainsAny(sDbTable, True, " ", "&") Then Return False

        If sField = "" And sFieldCaption = "" Then Return False

        If sField > "" Then
            sFieldsLine = GetFieldsLine(sDbTable)

            If Trim(sFieldsLine) > "" Then
                ' Whole-word match, where any character outside Latin, Cyrillic, digits and "_"
                ' separates words, so "Qty" is not found inside "QtyTotal".
                bFieldFound = ContainsWholeWord(sFieldsLine, sField, , "[!A-zА-я0-9_]")
            Else
                ' With no cached field list, the field is looked up by a schema query, which also
                ' gives its type.
                bFieldFound = FieldExistsByQuery(sDbTable, sField, sFieldType_out)
            End If
        End If

        If bFieldFound And sFieldType_out = "" Then
            sFieldType_out = GetFieldType(sDbTable, sField)
        End If

        Return bFieldFound

    End Function

    ''' <summary>
    ''' Compares column names case-insensitively and returns the .NET type name of the match (e.g.
    ''' "Int32", "String"). It returns False when the table does not open or has no such column.
    ''' </summary>
    Public Shared Function FieldExistsByQuery(ByVal sDbTable As String, ByVal sField As String, Optional ByRef sFieldType_out As String = "") As Boolean
        Dim dt As DataTable, iCol As Integer

        sFieldType_out = ""

        If sDbTable = "" Or sField = "" Then Return False

        Dim sSql As String

        sSql = "SELECT * FROM " & Brackets(sDbTable, "[", "]") & " WHERE 0 = 1"

        dt = MyOpenDataTable(sSql)

        If DataTableIsOpen(dt, False, False) Then
            For iCol = 0 To dt.Columns.Count - 1
                If LCase(dt.Columns(iCol).ColumnName) = LCase(sField) Then
                    FieldExistsByQuery = True
                    sFieldType_out = dt.Columns(iCol).DataType.Name
                    Exit For
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Takes the field by name or, when no name is given, by column index. It takes the table from
    ''' sDbTable or the query from sSql, and adds "0 = 1" to the query's WHERE so only the schema is
    ''' fetched.
    ''' </summary>
    Public Shared Function GetFieldTypeByQuery(Optional ByVal sDbTable As String = "", Optional ByRef sField_out As String = "", _
                                              Optional ByVal iFieldIndex As Integer = -1, Optional ByVal sSql As String = "", _
                                              Optional ByRef lDefinedSize_out As Integer = 0) As String
        Dim sType As String = ""
        Dim dt As DataTable
        Dim iInStr As Integer
        Dim sField As String
        Dim sStaticSql As String

        If sField_out = "" And iFieldIndex = -1 Then Return ""
        If sDbTable = "" And sSql = "" Then Return ""

        If sSql > "" Then
            sStaticSql = Trim(sSql)
            sStaticSql = AddExpToWhere(sStaticSql, "0 = 1")
        Else
            sStaticSql = "SELECT * FROM " & Brackets(sDbTable) & " WHERE 0 = 1"
        End If

        dt = MyOpenDataTable(sStaticSql)

        If DataTableIsOpen(dt, True, False) Then
            ' With only an index, the column's name is written back to sField_out for the caller.
            If sField_out = "" And iFieldIndex > -1 Then
                sField_out = (dt.Columns(iFieldIndex).ColumnName)
            End If
            If FieldExistsInDataTable(dt, sField_out) Then
                sType = dt.Columns(sField_out).DataType.Name

                Debug.Assert(sType <> "200" Or sDbTable = "_TmpImport")
            Else
                If sSql = "" Then
                    Debug.Assert(Day(Now) = 8)
                End If

                ' When the field is not a result column, it may be wrapped in an aggregate. For
                ' "SELECT Max(Qty) AS MaxQty FROM T" and field "Qty", the text after ") AS "
                ' starts with "MaxQty", and that column's type is returned.
                iInStr = InStr(1, sSql, "(" & sField_out & ") AS ", vbTextCompare)

                If iInStr > 0 Then
                    sField = Mid(sSql, iInStr)
                    sField = AfterSubstr(sField, ") AS ")
                    sField = GetStartingFieldInExp(sField)
                    sType = dt.Columns(sField).DataType.Name
                End If

                Debug.Assert(sType > "" Or Day(Now) = 8)

            End If
        End If

        Return sType

    End Function

    ''' <summary>
    ''' Returns True if at least one field exists, and False for an empty list. Sort terms such as
    ''' "[Qty] DESC" are cut to "Qty" before the check.
    ''' </summary>
    Public Shared Function AnyFieldExistsInDbTable(ByVal sDbTable As String, ByVal ParamArray a_sFields() As String) As Boolean
        Dim i As Integer, sAnyField As String

        For i = 0 To UBound(a_sFields)
            sAnyField = a_sFields(i)
            sAnyField = Trim(RemoveSubstrs(sAnyField, False, " DESC", " ASC"))
            sAnyField = RemoveBrackets(sAnyField)
            If FieldExistsInDbTable(sDbTable, sAnyField) Then
                AnyFieldExistsInDbTable = True
            End If
        Next
    End Function
    
    ''' <summary>
    ''' Looks up "prefix.property" in dicSettings, trying the pair table, base table and base pair
    ''' table, then each table in the ";"-separated from-tables line. Within that line a later match
    ''' overwrites an earlier one. A found value is saved under the table's own key.
    ''' </summary>
    Public Shared Function FillProp(ByVal dicSettings As Dictionary(Of String, String), _
                                    ByVal sProperty As String, _
                                    ByVal sDbTable As String, _
                                    ByVal sPairTable As String, _
                                    Optional ByVal sBaseDbTable As String = "", _
                                    Optional ByVal sBasePairTable As String = "", _
                                    Optional ByVal sFromTablesLine As String = "") As String
        Dim a_sFromTables() As String, i As Integer, sValue As String

        sValue = ""

        If dicSettings.ContainsKey(sPairTable & "." & sProperty) Then
            sValue = dicSettings(sPairTable & "." & sProperty)
            ' A caption stored empty for the pair table falls back to the table's name.
            If sProperty = "Caption" And sValue = "" Then
                sValue = sDbTable
            End If
        End If

        If sValue = "" And sBaseDbTable > "" And sBaseDbTable <> sDbTable Then
            If dicSettings.ContainsKey(sBaseDbTable & "." & sProperty) Then
                sValue = dicSettings(sBaseDbTable & "." & sProperty)
            End If
        End If

        If sValue = "" And sBasePairTable > "" And sBasePairTable <> sDbTable And sBasePairTable <> sBaseDbTable Then
            If dicSettings.ContainsKey(sBasePairTable & "." & sProperty) Then
                sValue = dicSettings(sBasePairTable & "." & sProperty)
            End If
        End If


        If sValue = "" And sFromTablesLine > "" Then
            a_sFromTables = Split(sFromTablesLine, ";")
            For i = 0 To UBound(a_sFromTables)
                If dicSettings.ContainsKey(a_sFromTables(i) & "." & sProperty) Then
                    sValue = dicSettings(a_sFromTables(i) & "." & sProperty)
                End If
            Next
        End If

        ' For calculated properties, "Calc." is replaced by "." and the chain is tried again, e.g.
        ' "SumCalc.Caption" becomes "Sum.Caption". Here a pair-table entry overrides one for the
        ' table itself.
        If sValue = "" AndAlso sProperty Like "*Calc.*" Then
            If dicSettings.ContainsKey(sDbTable & "." & Replace(sProperty, "Calc.", ".")) Then
                sValue = dicSettings.Item(sDbTable & "." & Replace(sProperty, "Calc.", "."))
            End If
            If dicSettings.ContainsKey(sPairTable & "." & Replace(sProperty, "Calc.", ".")) Then
                sValue = dicSettings.Item(sPairTable & "." & Replace(sProperty, "Calc.", "."))
            End If
            If sValue = "" And sBaseDbTable > "" And sBaseDbTable <> sDbTable Then
                If dicSettings.ContainsKey(sBaseDbTable & "." & Replace(sProperty, "Calc.", ".")) Then
                    sValue = dicSettings(sBaseDbTable & "." & Replace(sProperty, "Calc.", "."))
                End If
            End If

            If sValue = "" And sBasePairTable > "" And sBasePairTable <> sDbTable And sBasePairTable <> sBaseDbTable Then
                If dicSettings.ContainsKey(sBasePairTable & "." & Replace(sProperty, "Calc.", ".")) Then
                    sValue = dicSettings(sBasePairTable & "." & Replace(sProperty, "Calc.", "."))
                End If
            End If
            If sValue = "" And sFromTablesLine > "" Then
                a_sFromTables = Split(sFromTablesLine, ";")
                For i = 0 To UBound(a_sFromTables)
                    If dicSettings.ContainsKey(a_sFromTables(i) & "." & Replace(sProperty, "Calc.", ".")) Then
                        sValue = dicSettings(a_sFromTables(i) & "." & Replace(sProperty, "Calc.", "."))
                    End If
                Next
            End If
        End If

        If sValue = "" Then
            ' Three setting-table captions default to their field names when nothing else was
            ' found.
            If sProperty = "ID.Caption" Then
                sValue = "ID"
            ElseIf sProperty = "SettingName.Caption" Then
                sValue = "SettingName"
            ElseIf sProperty = "SettingValue.Caption" Then
                sValue = "SettingValue"
            End If
        End If

        If sValue > "" Then
            WriteDbSetting(sDbTable & "." & sProperty, sValue)
        End If

        Return sValue

    End Function

End Class
