' Keeps per-user or per-role grid and toolbar settings in a settings store, under keys of the form
' "<user or role>.<table>.<setting>", and builds the list of roles. GetToolbarString reads a
' toolbar string through a chain of fallbacks, and SaveToolbar writes the keys that this chain
' checks first. GetFormSetFields joins the session value "<table>.FieldsFullString", the stored
' visibility, merge and colour settings and the table's real columns into one DataSet for editing.
' UpdateSetFields takes the edited table and writes it back in the same text formats, and it also
' refreshes the session string that GetFormSetFields reads. GetRoles reads the "Roles" setting and
' can merge it with the user-role lookup list through AddInnerRolesWithCustomRoles.
Imports IxbeVex.MStrings
Imports IxbeVex.MUsers
Imports System.Drawing
Imports System.Web

Partial Public Class CDb

#Region " Toolbar "

    ''' <summary>
    ''' Returns Toolbar string from [Settings]
    ''' </summary>
    '''<param name="bDefault_out">Returns True, if default buttons returned</param>
    '''<param name="bDetailsToolbar">If True, returns "DetailsToolbarFullString" value else "ToolbarFullString"</param>
    Public Shared Function GetToolbarString(ByVal sUserIdOrRole As String, ByVal sDbTable As String, Optional ByRef iToolbarCaptionsVisible_out As Integer = -1, Optional ByRef bWasBuilt_out As Boolean = False, Optional ByRef bDefault_out As Boolean = False, Optional ByVal bDetailsToolbar As Boolean = False, Optional ByRef sToolbarKey_out As String = "") As String
        ' Cleared first so a caller never sees a stale key. The order of lookups is: own key, then
        ' the role's first user (or the admin user when permissions are by user), then the admin
        ' toolbar for administrators, then the pair table, then the defaults.
        sToolbarKey_out = ""
        ' Picks which second lookup is tried when the own key is empty.
        Dim bPermissionsByRoles As Boolean = HttpContext.Current.Session("PermissionsByRoles")
        Dim i As Integer, sToolbarKey As String, sPairTable As String, sToolbarString As String, sPos As String, sSecondPart As String
        Dim sToolbarSetting As String = IIf(bDetailsToolbar, "DetailsToolbarFullString", "ToolbarFullString")
        ' For example, user "12", table "tblOrders" and a main toolbar give the key
        ' "12.tblOrders.ToolbarFullString".
        sToolbarKey = sUserIdOrRole & "." & sDbTable & "." & sToolbarSetting
        sToolbarString = ReadDbSetting(sToolbarKey, "", Nothing, Nothing, False, False, False)
        If sToolbarString = "" AndAlso sToolbarString = "" Then
            If bPermissionsByRoles Then
                'Get toolbar by role
                i = Val(GetFirstUserOfRole(sUserIdOrRole, True))
                System.Diagnostics.Debug.Assert(i <> 0 Or Day(Now) = 7)
                'If no user of sUserIdOrRole, get from role
                sToolbarKey = i & "." & sDbTable & "." & sToolbarSetting
                sToolbarString = MyTrim(ReadDbSetting(sToolbarKey, "", Nothing, Nothing, False, False, False), "")
            Else
                'Get toolbar by UserID
                sToolbarKey = AdminUserID() & "." & sDbTable & "." & sToolbarSetting
                sToolbarString = ReadDbSetting(sToolbarKey, "", Nothing, Nothing, False, False, False)
            End If
        End If
        'If no Toolbar found and role is not Administrator
        If sToolbarString = "" AndAlso sUserIdOrRole <> CStr(AdminUserID()) Then
            ' Reached only when the caller is not the admin user ID itself but GetUserRole reports
            ' the role "Администратор"; such a caller then gets the admin's toolbar.
            If GetUserRole("", 0, sUserIdOrRole) = "Администратор" Then
                'Get toolbar for Administrator
                sToolbarKey = AdminUserID() & "." & sDbTable & "." & sToolbarSetting
                sToolbarString = ReadDbSetting(sToolbarKey, "", Nothing, Nothing, False, False, False)
            End If
        End If
        'if no Toolbar buttons found for sDbTable, get buttons from pair table
        If sToolbarString = "" Then
            'Get toolbar of pair table
            sPairTable = GetPairTable(sDbTable, True)
            sToolbarKey = sUserIdOrRole & "." & sPairTable & "." & sToolbarSetting
            sToolbarString = ReadDbSetting(sToolbarKey, "", Nothing, Nothing, False, False, False)
        End If
        ' bDefault_out is set for both toolbar kinds. Only the main toolbar is filled from
        ' GetDefaultToolbarString, so a details toolbar comes back empty.
        If sToolbarString = "" Then
            bDefault_out = True
            If Not bDetailsToolbar Then
                sToolbarString = GetDefaultToolbarString()
            End If
        End If
        'Add CopyUserSetting button, just to be confident that the button is in toolbar
        If Not bDetailsToolbar AndAlso sDbTable = "tblUsers" AndAlso UserIsAdmin() Then
            If Not Contains(sToolbarString, "CopyUserSettings", False, 0) Then
                sPos = AfterAndBeforeSubstr(sToolbarString, "~MoveLast", "~", True, True, False, False, 1, "")
                If sPos > "" Then
                    sSecondPart = sPos & "~Separator66||||1|1|||~CopyUserSettings||Копировать настройки пользователя|EXCLAMATION|1|1|||"
                    ' The count of 1 replaces only the first match, so the new separator and
                    ' button land right after the MoveLast item.
                    sToolbarString = Replace(sToolbarString, sPos, sSecondPart, , 1)
                End If
            End If
        End If
        ' Gives back the last key tried, which after a default is the pair-table key and not a key
        ' that held a value.
        sToolbarKey_out = sToolbarKey
        Return sToolbarString
    End Function

    ''' <summary>
    ''' Writes to the keys GetToolbarString checks first, so a saved toolbar wins over every
    ''' fallback. The captions flag is stored only for the main toolbar.
    ''' </summary>
    Public Shared Sub SaveToolbar(ByVal sUserIdOrRole As String, ByVal sDbTable As String, ByVal sToolbarString As String, Optional ByVal iToolbarCaptionsVisible As Integer = -1, Optional bDetailsToolbar As Boolean = False)
        'Save toolbar
        If Not bDetailsToolbar Then
            WriteDbSetting(sUserIdOrRole & "." & sDbTable & ".ToolbarFullString", sToolbarString, "", 0)
            ' The default of -1 means the captions setting is left untouched.
            If iToolbarCaptionsVisible > -1 Then
                WriteDbSetting(sUserIdOrRole & "." & sDbTable & ".ToolbarCaptionsVisible", IxbeVex.MNumbers.MyAbs(iToolbarCaptionsVisible), "0", 0)
            End If
        Else
            WriteDbSetting(sUserIdOrRole & "." & sDbTable & ".DetailsToolbarFullString", sToolbarString, "", 0)
        End If
    End Sub

#End Region

#Region " Fields "

    ''' <summary>
    ''' Returns Nothing for user "0", an empty table or an empty session field list. Otherwise the
    ''' result holds the users, the "Fields" table and extended properties for role, roles, caption
    ''' and, when no mode was given, the modes found.
    ''' </summary>
    Public Shared Function GetFormSetFields(ByVal sUserIdOrRole As String, ByVal sDbTable As String, ByVal sMode As String) As DataSet
        If sUserIdOrRole = "0" Or sDbTable = "" Then Return Nothing
        Dim i As Integer, nOrder As Integer 'indexes
        Dim sFieldsAll As String, sGridColVisible As String, sGridColMerge As String 'under sUserIdOrRole\sDbTable\ in tblSettings 
        Dim sFieldsMod As String, sField As String, sCaption As String, sMerge As String
        Dim FieldPair() As String, FieldsMod() As String, sGridColOrder As String
        Dim sGridColBackColors As String, sGridColForeColors As String, sBackColor As String, sForeColor As String
        Dim sKey As String, sVal As String, sParentTable As String, sDbFields As String
        Dim sUserRole As String, sRoles As String, sTableCaption As String
        Dim sRetval As String = ""
        Dim ds As New DataSet
        Dim dt As DataTable = New DataTable("Fields")
        Dim dt2 As DataTable
        IxbeVex.MDatasets.AddColumns(dt, "Order:Integer", "Field:String", "Caption:String", "Visible:String", "Merge:String", "BackColor:String", "ForeColor:String")
        ' Expected as "~"-separated entries of "Field|Caption|Visible", the format UpdateSetFields
        ' stores.
        sFieldsAll = HttpContext.Current.Session(sDbTable & ".FieldsFullString")
        If sFieldsAll = "" Then Return Nothing
        Dim sPairTable As String = GetPairTable(sDbTable, True)
        ' With no mode given, the main-table mode is used, and every parent table listing this
        ' table or its pair table as a subtable is offered as a "Подчиненная <parent>" mode.
        If sMode = "" Then
            'Если не зашли в режим главной таблицы напрямую, получаем список режимов, включая главную таблицу
            sMode = "Главная таблица"
            sRetval = sMode
            'Get list of modes
            dt2 = GetDataTableBySql("SELECT * FROM tblSettings WHERE SettingName LIKE '[tq][bd][lf]%.SubTables'", Nothing, Nothing, False, False, False, Nothing, "", "", "", 0)
            For i = 0 To dt2.Rows.Count - 1
                sKey = dt2.Rows(i)("SettingName")
                sVal = dt2.Rows(i)("SettingValue")
                ' Prefixing "~" lets the first entry match too. For example, "tblOrders.SubTables"
                ' = "tblItems|x" with sDbTable "tblItems" gives FoundModes "Главная
                ' таблица|Подчиненная tblOrders".
                If ContainsAny("~" & sVal, True, "~" & sDbTable & "|", "~" & sPairTable & "|") Then
                    sRetval = IIf(sRetval > "", sRetval & "|", "") & "Подчиненная " & BeforeSubstr(sKey, ".", False, 1, True, True, False, 0)
                End If
            Next
            ds.ExtendedProperties.Add("FoundModes", sRetval)
        End If
        ' The parent table is the text after the first space. Visibility and merge then come from
        ' parent-scoped settings, while colours below always use the plain user.table keys.
        If sMode Like "Подчиненная *" Then
            sParentTable = AfterSubstr(sMode, " ", False, 1, False, False, 1, 0)
            sGridColVisible = GetGridColVisible(sUserIdOrRole, sDbTable, sParentTable, False, False, "")
            sGridColMerge = ReadDbSetting(sUserIdOrRole & "." & sParentTable & "." & sDbTable & ".GridColMerge", "", Nothing, Nothing, False, False, False)
        Else
            sGridColVisible = GetGridColVisible(sUserIdOrRole, sDbTable, "", False, True, "")
            sGridColMerge = ReadDbSetting(sUserIdOrRole & "." & sDbTable & ".GridColMerge", "", Nothing, Nothing, False, False, False)
        End If
        sGridColBackColors = ReadDbSetting(sUserIdOrRole & "." & sDbTable & ".GridColBackColors", "", Nothing, Nothing, False, False, False)
        sGridColForeColors = ReadDbSetting(sUserIdOrRole & "." & sDbTable & ".GridColForeColors", "", Nothing, Nothing, False, False, False)
        FieldsMod = Split(sFieldsAll, "~")
        '1 - add fields
        For i = 0 To FieldsMod.Length - 1
            sFieldsMod = ""
            sField = "" : sMerge = ""
            sGridColOrder = "" : sBackColor = "" : sForeColor = ""
            sCaption = ""
            sFieldsMod = FieldsMod(i)
            FieldPair = Split(sFieldsMod, "|")
            ' Malformed entries are skipped without using up an order number.
            If FieldPair.Length <> 3 Then Debug.Assert(True) : Continue For
            If FieldPair.Length = 3 Then
                nOrder += 1
                sField = FieldPair(0)
                sCaption = FieldPair(1)
                ' Although named as order, this holds the first character of the field's
                ' visibility flag. With GridColVisible "Name=1;Age=0", searching ";Age=" in
                ' ";Name=1;Age=0" gives "0". The leading ";" keeps "Name=" from matching inside
                ' "LastName=".
                sGridColOrder = Left(AfterSubstr(";" & sGridColVisible, ";" & sField & "=", False, 1, False, False, 1, 0), 1)
                If sGridColOrder = "" Then sGridColOrder = FieldPair(2)
                If sGridColOrder = "" Then sGridColOrder = "0"
                ' Same lookup for merge, but the list is space-separated, matching how
                ' UpdateSetFields writes it.
                sMerge = Left(AfterSubstr(" " & sGridColMerge, " " & sField & "=", False, 1, False, False, 1, 0), 1)
                If sMerge = "" Then sMerge = "0"
                sBackColor = AfterAndBeforeSubstr(" " & sGridColBackColors, " " & sField & "=", " ", True, False, False, False, 1, "")
                ' Stored colours are Win32 integers in BGR order, so 255 becomes "#FF0000".
                If sBackColor > "" Then sBackColor = ColorTranslator.ToHtml(ColorTranslator.FromWin32(sBackColor))
                sForeColor = AfterAndBeforeSubstr(" " & sGridColForeColors, " " & sField & "=", " ", True, False, False, False, 1, "")
                If sForeColor > "" Then sForeColor = ColorTranslator.ToHtml(ColorTranslator.FromWin32(sForeColor))
                IxbeVex.MDatasets.AddDataRow(dt, CStr(nOrder), sField, sCaption, sGridColOrder, sMerge, sBackColor, sForeColor)
            End If
        Next
        '2 - add DB fields
        dt2 = GetDataTableBySql("SELECT * FROM [" & Replace(sDbTable, "]", "]]") & "] WHERE 0 = 1", Nothing, Nothing, False, False, False, Nothing, "", "", "", 0)
        sDbFields = IxbeVex.MDatasets.EnumDataTableFields(dt2, ";", True, -1, "", "", False, 0)
        ' Runs only when the table has more columns than there are configured entries. For
        ' example, 5 columns give 4 separators, and 3 entries give an upper bound of 2, so 4 > 2.
        If SubstringCount(sDbFields, ";", False, Nothing) > UBound(FieldsMod) Then
            Dim ArrDifFields() As String
            ArrDifFields = Split(sDbFields, ";")
            For i = 0 To ArrDifFields.Length - 1
                sField = ArrDifFields(i)
                ' Columns missing from the configured list are appended after it, with order
                ' numbers continuing.
                If Not ContainsWholeWord(sFieldsAll, sField, False, "[!A-zА-я0-9_]", 0, "", "") Then
                    nOrder += 1
                    IxbeVex.MDatasets.AddDataRow(dt, "Order:" & nOrder, "Field:" & sField, "BackColor:0", "ForeColor:0")
                End If
            Next
        End If
        'id user
        ds = GetDataSetBySql("SELECT ID, UserName FROM tblUsers ORDER BY ID", Nothing, Nothing, False, False, False, ds, "", "", False, "", False, True)
        ds.Tables.Add(dt)
        sUserRole = GetUserRoleByID(sUserIdOrRole)
        ds.ExtendedProperties.Add("UserRole", sUserRole)
        sRoles = GetRoles(True, True, "~")
        ds.ExtendedProperties.Add("Roles", sRoles)
        sTableCaption = GetTableCaption(sDbTable, True)
        ds.ExtendedProperties.Add("TableCaption", sTableCaption)
        Return ds
    End Function

    ''' <summary>
    ''' Returns values of ReadDbSetting("Roles")
    ''' </summary>
    ''' <param name="bOnlyNames">If True, returns values only</param>
    ''' <param name="bWithInnerRoles">If True, adds InnerRoles to returned list</param>
    ''' <param name="sDelim">Default is ~</param>
    Public Shared Function GetRoles(Optional ByVal bOnlyNames As Boolean = False, Optional ByVal bWithInnerRoles As Boolean = False, Optional ByVal sDelim As String = "~") As String
        On Error Resume Next
        Dim sRoles As String = ReadDbSetting("Roles", "", Nothing, Nothing, False, False, False)
        If bOnlyNames Then
            Dim sLookups As String
            Dim aRoles() As String
            aRoles = Split(sRoles, "~")
            Dim i As Integer
            For i = 0 To UBound(aRoles)
                aRoles(i) = BeforeSubstr(aRoles(i), "|", False, 1, True, True, False, 0)
            Next
            sRoles = Join(aRoles, "~")
            If bWithInnerRoles Then
                sLookups = ReadDbSetting("tblUsers.UserRole.Lookups", "", Nothing, Nothing, False, False, False)
                If sLookups > "" Then
                    sRoles = AddInnerRolesWithCustomRoles(sLookups, sRoles)
                Else
                    System.Diagnostics.Debug.Assert(Day(Now) = 16)
                End If
            End If
        End If
        ' The delimiter is swapped last. Without bOnlyNames this also replaces the "~" separators
        ' inside the raw setting.
        If sDelim <> "~" Then
            sRoles = Replace(sRoles, "~", sDelim)
        End If
        Return sRoles
    End Function

    ''' <summary>
    ''' The inner roles come first, and each non-empty custom role not already present as a whole
    ''' word is appended with "~". If either list is empty, the inner roles are returned unchanged.
    ''' </summary>
    Private Shared Function AddInnerRolesWithCustomRoles(ByVal sInnerRoles As String, ByVal sCustomRoles As String) As String
        On Error Resume Next
        AddInnerRolesWithCustomRoles = sInnerRoles
        If AddInnerRolesWithCustomRoles > "" And sCustomRoles > "" Then
            Dim aRoles() As String
            Dim iOne As Integer
            Dim sOneRole As String
            'Add custom role without already existing InnerRoles
            aRoles = Split(sCustomRoles, "~")
            For iOne = 0 To aRoles.Length - 1
                sOneRole = aRoles(iOne)
                If sOneRole > "" Then
                    ' For example, inner "Admin~User" and custom "User~Guest" give
                    ' "Admin~User~Guest".
                    Select Case ContainsWholeWord(AddInnerRolesWithCustomRoles, sOneRole, False, "[!A-zА-я0-9_]", 0, "", "")
                        Case True
                            System.Diagnostics.Debug.Assert(True)
                        Case Else
                            AddInnerRolesWithCustomRoles = IIf(AddInnerRolesWithCustomRoles > "", AddInnerRolesWithCustomRoles & "~", "") & sOneRole
                    End Select
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Returns "1" on success, "0" for user "0", an empty table or a missing DataTable, and
    ''' "ОШИБКА: " plus the error text on any failure.
    ''' </summary>
    Public Shared Function UpdateSetFields(ByVal sUserIdOrRole As String, ByVal sDbTable As String, ByVal dtFields As DataTable, ByVal sMode As String) As String
        On Error GoTo L0
        If sUserIdOrRole = "0" Or sDbTable = "" Or dtFields Is Nothing Then Return "0"
        Dim dicSet As Dictionary(Of String, String)
        Dim i As Integer, nOrder As Integer 'indexes
        Dim sOrder As String, sField As String, sCaption As String, sVisible As String, sMerge As String, sBackColor As String, sForeColor As String
        Dim sFieldsOrdered As String = "", sVisibleFields As String = "", sMergeFields As String = "", sBackColors As String = "", sForeColors As String = "", sFieldsNames As String = ""
        'Get current form's settings for the sDbTable 
        Dim sSql As String = "SELECT * FROM tblSettings WHERE SettingName LIKE '" & Replace(sUserIdOrRole, "'", "''") & "." & Replace(sDbTable, "'", "''") & ".%' OR SettingName LIKE '" & Replace(sDbTable, "'", "''") & ".%'"
        dicSet = GetDictionaryBySql(sSql)
        For i = 0 To dtFields.Rows.Count - 1
            nOrder = 0 : sOrder = "" : sField = ""
            sCaption = "" : sVisible = "" : sMerge = ""
            sBackColor = "" : sForeColor = ""
            nOrder = dtFields.Rows(i)("Order")
            sField = dtFields.Rows(i)("Field")
            sCaption = Trim(dtFields.Rows(i)("Caption"))
            ' CBool then CInt turns True into -1, and Math.Abs makes it "1"; False gives "0".
            sVisible = Math.Abs(CInt(CBool(dtFields.Rows(i)("Visible"))))
            sMerge = Math.Abs(CInt(CBool(dtFields.Rows(i)("Merge"))))
            sBackColor = Trim(dtFields.Rows(i)("BackColor"))
            sForeColor = Trim(dtFields.Rows(i)("ForeColor"))
            If sBackColor > "" Then
                ' Colours go back to integers so that GetFormSetFields can read them with
                ' ColorTranslator.FromWin32.
                sBackColor = IxbeVex.MConvert.ConvertColorToInteger(sBackColor)
                sBackColors = Trim(sBackColors & " " & sField & "=" & sBackColor)
            End If
            If sForeColor > "" Then
                sForeColor = IxbeVex.MConvert.ConvertColorToInteger(sForeColor)
                sForeColors = Trim(sForeColors & " " & sField & "=" & sForeColor)
            End If
            ' For rows (1, Name, "Full name", True, False) and (2, Age, "", False, True), this
            ' builds visibility "Name=1;Age=0", merge "Name=0 Age=1", field string "Name|Full
            ' name|1~Age||0" and order "Name=1 Age=2".
            sVisibleFields = IIf(sVisibleFields > "", sVisibleFields & ";", "") & sField & "=" & sVisible
            sMergeFields = IIf(sMergeFields > "", sMergeFields & " ", "") & sField & "=" & sMerge
            ' Captions are stored per table, not per user, so every user or role shares them.
            UpdateDbSettingIfDiffer(dicSet, sDbTable & "." & sField & ".Caption", sCaption, "", 0)
            sFieldsNames = IIf(sFieldsNames > "", sFieldsNames & "~", "") & sField & "|" & sCaption & "|" & sVisible
            sOrder = sField & "=" & CStr(nOrder)
            sFieldsOrdered = sFieldsOrdered & IIf(sFieldsOrdered > "", " ", "") & sOrder
        Next
        ' Mirrors GetFormSetFields: in a subordinate mode, visibility and merge go to
        ' parent-scoped keys.
        If sMode Like "Подчиненная *" Then
            Dim sParentTable As String = AfterSubstr(sMode, " ", False, 1, False, False, 1, 0)
            UpdateDbSettingIfDiffer(dicSet, sUserIdOrRole & "." & sParentTable & "." & sDbTable & ".GridColVisible", sVisibleFields, "", 0)
            UpdateDbSettingIfDiffer(dicSet, sUserIdOrRole & "." & sParentTable & "." & sDbTable & ".GridColMerge", sMergeFields, "", 0)
        Else
            WriteDbSetting(sUserIdOrRole & "." & sDbTable & ".GridColVisible", sVisibleFields, "", 0)
            WriteDbSetting(sUserIdOrRole & "." & sDbTable & ".GridColMerge", sMergeFields, "", 0)
        End If
        WriteDbSetting(sUserIdOrRole & "." & sDbTable & ".GridColBackColors", sBackColors, "", 0)
        WriteDbSetting(sUserIdOrRole & "." & sDbTable & ".GridColForeColors", sForeColors, "", 0)
        ' The session field string is replaced before the order is written, so the next
        ' GetFormSetFields call uses the new order and captions.
        HttpContext.Current.Session(sDbTable & ".FieldsFullString") = sFieldsNames
        WriteDbSetting(sUserIdOrRole & "." & sDbTable & ".GridColOrder", sFieldsOrdered, "", 0)
        dicSet = Nothing
        Return "1"
L0:
        Return "ОШИБКА: " & Err.Description
    End Function

#End Region

End Class
