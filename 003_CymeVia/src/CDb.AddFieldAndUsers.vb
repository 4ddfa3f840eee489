Imports System.Math
Imports IxbeVex

Partial Public Class CDb

#Region "Поля"

    ''' <summary>
    ''' Adds a field to a table or view and stores its display and input settings. It returns
    ''' "table.field" on success or an error text on failure, and never throws. A field counts as
    ''' calculated when a formula or either other-table name is given. Plain fields are created as
    ''' columns of the base table, while calculated ones exist only in a view, so sDbTable may be
    ''' switched to a view and the returned name then carries the view.
    ''' </summary>
    Public Shared Function AddField(sUserIdOrRole As String, sDbTable As String, sField As String, sFieldCaption As String, sDescription As String, sFormat As String, iLinkButton As Integer, bWrapText As Boolean, bMerge As Boolean, bReadOnly As Boolean, sMyFieldType As String, sEditMask As String, sValidationRool As String, iUnique As Integer, sDefaultValue As String, bFillOnFocus As Boolean, bRequired As Boolean, bConfidential As Boolean, sLookups As String, sLookupsTable As String, sLookupsTableField As String, bAddIntoList As Boolean, bDropDownList As Boolean, bSortLookups As Boolean, bMultipleCheck As Boolean, sFormula As String, sOtherTable As String, sOtherTableField As String, sForeignKey As String, sOtherTableKey As String, bCreateForeignKey As Boolean, bOtherTableFieldInput As Boolean) As String

        On Error GoTo ErrorHandler

        ' A string compared with "" is greater for any non-empty value, so any one of these three
        ' arguments being set makes the field calculated.
        Dim bCalcField As Boolean = sFormula > "" Or sOtherTable > "" Or sOtherTableField > ""
        Dim iStep As Integer
        Dim sBaseDbTable, sTableType As String
        Dim bWasFirstCreateView As Boolean

        sTableType = GetTableType(sDbTable)

        iStep = 1
        sBaseDbTable = GetBaseDbTable(sDbTable)

        iStep = 2
        If Not bCalcField Then
            AddFieldByQuery(sBaseDbTable, sField, sMyFieldType)

            If sMyFieldType = "Картинка" Then
                ' The pattern matches a caption that starts with this 11-character prefix followed
                ' by a digit; Mid from 12 keeps the number onward, e.g. "Новое поле 3" becomes
                ' "Картинка 3".
                If sFieldCaption Like "Новое поле #*" Then
                    sFieldCaption = "Картинка " & Mid(sFieldCaption, 12)
                End If
            End If

            ' A view gets the new column added to its own SELECT. For a table, the companion view
            ' is named by replacing the first three characters with "qdf" (e.g. "tblOrders" gives
            ' "qdfOrders"), and it is rebuilt if it exists so that it picks up the new column.
            If sTableType = "VIEW" Then
                AddFieldToView(sDbTable, sField, sFieldCaption, , sBaseDbTable)
            Else
                If DbTableExists("qdf" & Mid$(sDbTable, 4), False) Then
                    ReCreateView("qdf" & Mid$(sDbTable, 4), sDbTable)
                End If
            End If

            ' Only the value 1 creates an index here; the same value is stored in the Unique
            ' setting below.
            If iUnique = 1 Then
                CreateUniqueIndex(sBaseDbTable, sField)
            End If
        Else
            If sFormula > "" Then
                ' A formula field needs a view. For a table, the paired view is used if it exists,
                ' otherwise one is created, and from here on every setting is written under the
                ' view's name.
                If sTableType = "TABLE" Then
                    If DbTableExists(GetPairTable(sBaseDbTable)) Then
                        sDbTable = GetPairTable(sBaseDbTable)
                    Else
                        sDbTable = FirstCreateView(sDbTable, sBaseDbTable)
                        bWasFirstCreateView = True
                    End If
                End If
                AddFieldToView(sDbTable, sField, sFieldCaption, sFormula)
            Else
                ' An other-table field is added only when all four names are given; if any is
                ' empty, nothing is added to the schema, but the caption and settings below are
                ' still written.
                If sOtherTable > "" And sOtherTableField > "" And sForeignKey > "" And sOtherTableKey > "" Then
                    If sTableType = "TABLE" Then
                        sDbTable = FirstCreateView(sDbTable, sBaseDbTable)
                        bWasFirstCreateView = True
                    End If
                    AddFieldFromOtherTable(sDbTable, sOtherTable, sOtherTableField, sForeignKey, sOtherTableKey, sField, sFieldCaption)
                End If
            End If
        End If


        ' At this point sDbTable may name the view, so the caption and every setting key below
        ' belong to it.
        UpdateFieldCaption(sDbTable, sField, sFieldCaption)


        WriteDbSetting(sDbTable & "." & sField & ".Description", sDescription)
        WriteDbSetting(sDbTable & "." & sField & ".Format", sFormat)

        WriteDbSetting(sDbTable & "." & sField & ".LinkButton", CStr(iLinkButton), "0")

        ' True converts to -1 in VB, so Abs(CInt(...)) stores booleans as "1" or "0".
        WriteDbSetting(sDbTable & "." & sField & ".WrapText", CStr(Abs(CInt(bWrapText))), "0")
        WriteDbSetting(sDbTable & "." & sField & ".Merge", CStr(Abs(CInt(bMerge))), "0")

        WriteDbSetting(sDbTable & "." & sField & ".ReadOnly", CStr(Abs(CInt(bReadOnly))), "0")

        ' Input rules apply only to stored columns; a calculated field keeps just its formula or,
        ' for an other-table field, the OtherTableFieldInput flag.
        If Not bCalcField Then
            WriteDbSetting(sDbTable & "." & sField & ".EditMask", sEditMask)
            WriteDbSetting(sDbTable & "." & sField & ".ValidationRool", sValidationRool)

            WriteDbSetting(sDbTable & "." & sField & ".Unique", CStr(iUnique), "0")

            WriteDbSetting(sDbTable & "." & sField & ".DefaultValue", sDefaultValue)
            WriteDbSetting(sDbTable & "." & sField & ".FillOnFocus", CStr(Abs(CInt(bFillOnFocus))), "0")

            WriteDbSetting(sDbTable & "." & sField & ".Required", CStr(Abs(CInt(bRequired))), "0")
            WriteDbSetting(sDbTable & "." & sField & ".Confidential", CStr(Abs(CInt(bConfidential))), "0")

            WriteDbSetting(sDbTable & "." & sField & ".Lookups", sLookups)
            WriteDbSetting(sDbTable & "." & sField & ".LookupsTable", sLookupsTable)
            WriteDbSetting(sDbTable & "." & sField & ".LookupsTableField", sLookupsTableField)

            WriteDbSetting(sDbTable & "." & sField & ".AddIntoList", CStr(Abs(CInt(bAddIntoList))), "0")
            WriteDbSetting(sDbTable & "." & sField & ".DropDownList", CStr(Abs(CInt(bDropDownList))), "0")
            WriteDbSetting(sDbTable & "." & sField & ".SortLookups", CStr(Abs(CInt(bSortLookups))), "0")
            WriteDbSetting(sDbTable & "." & sField & ".MultipleCheck", CStr(Abs(CInt(bMultipleCheck))), "0")
        Else
            If sFormula > "" Then
                WriteDbSetting(sDbTable & "." & sField & ".Formula", sFormula)
            Else
                WriteDbSetting(sDbTable & "." & sField & ".OtherTableFieldInput", CStr(Abs(CInt(bOtherTableFieldInput))), "0")
            End If
        End If

        ' Cleared after schema and settings changes, because GetFieldsLine reads table field lists
        ' from this string.
        DbTablesFullLine = ""

        AddField = sDbTable & "." & sField

        Exit Function
ErrorHandler:
        ' Any error raised by the helpers lands here, so callers must inspect the returned text
        ' rather than catch an exception.
        AddField = "ОШИБКА добавления поля CDb.AddField: " & Err.Description
    End Function

    ''' <summary>
    ''' Updates an existing field's caption, settings and unique index. It returns "1" on success,
    ''' "0" when the table or field name is empty, or an error text otherwise. Whether the field is
    ''' calculated is decided by IsCalcField rather than by the arguments, so the formula branch
    ''' runs only for fields already known as calculated.
    ''' </summary>
    Public Shared Function UpdateField(sUserIdOrRole As String, sDbTable As String, sField As String, sFieldCaption As String, sDescription As String, sFormat As String, iLinkButton As Integer, bWrapText As Boolean, bMerge As Boolean, bReadOnly As Boolean, sMyFieldType As String, sEditMask As String, sValidationRool As String, iUnique As Integer, sDefaultValue As String, bFillOnFocus As Boolean, bRequired As Boolean, bConfidential As Boolean, sLookups As String, sLookupsTable As String, sLookupsTableField As String, bAddIntoList As Boolean, bDropDownList As Boolean, bSortLookups As Boolean, bMultipleCheck As Boolean, sFormula As String, sOtherTable As String, sOtherTableField As String, sForeignKey As String, sOtherTableKey As String, bCreateForeignKey As Boolean, bOtherTableFieldInput As Boolean) As String

        Dim n As Integer
        Dim bCalcField As Boolean

        On Error GoTo ErrorHandler

        If sDbTable = "" Or sField = "" Then
            UpdateField = "0"
            Exit Function
        End If

        Dim sBaseDbTable As String = GetBaseDbTable(sDbTable)

        bCalcField = IsCalcField(sField)

        Dim sql, sKeyField, sNotUniqueValues As String
        Dim dt As DataTable

        'Подготовка к созданию уникального индекса
        If Not bCalcField Then
            ' n is the stored Unique setting ("0" if absent); it is compared with iUnique later to
            ' decide whether the index must change.
            n = ReadDbSetting(sDbTable & "." & sField & ".Unique", "0")
            If iUnique = 1 Then
                'Поскольку уникальный индекс в БД не создается напрямую из приложения, необходимо сначала проверить наличие повторяющихся значений, а затем уже предлагать пользователю получить ошибку при невозможности его создания

                If n <> 1 Then
                    ' Duplicates are searched only when uniqueness is being turned on and the
                    ' table has a key field; without a key field no check is made, and
                    ' CreateUniqueIndex below meets the data as it is.
                    sKeyField = GetKeyFieldByDbTable(sBaseDbTable)
                    If sKeyField > "" Then
                        ' The self-join selects each row whose field value equals that of another
                        ' row with a different key, so every duplicated value appears at least
                        ' twice, sorted by the first column.
                        sql = "SELECT * FROM " & Brackets(sBaseDbTable, "[", "]") & " T1 WHERE"
                        sql = sql & " EXISTS ("
                        sql = sql & "SELECT * FROM " & Brackets(sBaseDbTable, "[", "]") & " T2 WHERE"
                        sql = sql & " T2." & BracketedName(sField) & " = T1." & BracketedName(sField)
                        sql = sql & " AND T2." & BracketedName(sKeyField) & " <> T1." & BracketedName(sKeyField)
                        sql = sql & " AND LEN(" & BracketedName(sField) & ") > ''"
                        sql = sql & ")"
                        sql = sql & " ORDER BY 1"

                        dt = GetDataTableBySql(sql)
                        If MyRecordCount(dt) > 0 Then
                            sNotUniqueValues = GetAllRecordsString(dt, sField)
                            ' This returns before any caption or setting is written, so a refused
                            ' unique index leaves the field unchanged.
                            If sNotUniqueValues > "" Then
                                UpdateField = "ОШИБКА: Создание уникального индекса невозможно, поскольку поле " & Quotes(sField, , False, False) & " уже содержит повторяющиеся значения:" & vbCr & sNotUniqueValues

                                Exit Function
                            End If
                        End If
                    End If
                End If
            End If
        End If

        UpdateFieldCaption(sDbTable, sField, sFieldCaption)

        WriteDbSetting(sDbTable & "." & sField & ".Description", sDescription)
        WriteDbSetting(sDbTable & "." & sField & ".Format", sFormat)
        WriteDbSetting(sDbTable & "." & sField & ".LinkButton", CStr(iLinkButton), "0")

        WriteDbSetting(sDbTable & "." & sField & ".WrapText", CStr(Abs(CInt(bWrapText))), "0")
        WriteDbSetting(sDbTable & "." & sField & ".Merge", CStr(Abs(CInt(bMerge))), "0")

        WriteDbSetting(sDbTable & "." & sField & ".ReadOnly", CStr(Abs(CInt(bReadOnly))), "0")


        If Not bCalcField Then
            ' The index changes only when the requested value differs from the stored one: 1
            ' creates it, and 0 or 2 drops it only if it was 1. For example, stored 2 and
            ' requested 0 changes nothing in the schema.
            If iUnique <> n Then
                If iUnique = 1 Then
                    CreateUniqueIndex(sBaseDbTable, sField)
                ElseIf (iUnique = 0 Or iUnique = 2) And n = 1 Then
                    DeleteIndex(sBaseDbTable, sField)
                End If
            End If

            WriteDbSetting(sDbTable & "." & sField & ".EditMask", sEditMask)
            WriteDbSetting(sDbTable & "." & sField & ".ValidationRool", sValidationRool)

            ' Written after the index step, so if CreateUniqueIndex raises an error the handler
            ' returns first and the stored Unique value stays as before, although the caption and
            ' display settings above are already saved.
            WriteDbSetting(sDbTable & "." & sField & ".Unique", CStr(iUnique), "0")

            WriteDbSetting(sDbTable & "." & sField & ".DefaultValue", sDefaultValue)
            WriteDbSetting(sDbTable & "." & sField & ".FillOnFocus", CStr(Abs(CInt(bFillOnFocus))), "0")

            WriteDbSetting(sDbTable & "." & sField & ".Required", CStr(Abs(CInt(bRequired))), "0")
            WriteDbSetting(sDbTable & "." & sField & ".Confidential", CStr(Abs(CInt(bConfidential))), "0")

            WriteDbSetting(sDbTable & "." & sField & ".Lookups", sLookups)
            WriteDbSetting(sDbTable & "." & sField & ".LookupsTable", sLookupsTable)
            WriteDbSetting(sDbTable & "." & sField & ".LookupsTableField", sLookupsTableField)

            WriteDbSetting(sDbTable & "." & sField & ".AddIntoList", CStr(Abs(CInt(bAddIntoList))), "0")
            WriteDbSetting(sDbTable & "." & sField & ".DropDownList", CStr(Abs(CInt(bDropDownList))), "0")
            WriteDbSetting(sDbTable & "." & sField & ".SortLookups", CStr(Abs(CInt(bSortLookups))), "0")
            WriteDbSetting(sDbTable & "." & sField & ".MultipleCheck", CStr(Abs(CInt(bMultipleCheck))), "0")
        Else
            Dim sNewFormula, sOldFormula As String
            If sFormula > "" Then
                sNewFormula = sFormula
                ' Validation comes after the caption and display settings are written, so a
                ' rejected formula still leaves those saved.
                If Not ValidateCalcFieldFormula(sNewFormula, sDbTable) Then
                    UpdateField = "ОШИБКА в формуле вычисляемого поля."
                    Exit Function
                End If
                ' The current formula is read from the view's SQL; the setting and the view are
                ' rewritten only when the text differs.
                sOldFormula = GetFieldExpBySql(sField, , sDbTable)
                If sNewFormula <> sOldFormula Then
                    WriteDbSetting(sDbTable & "." & sField & ".Formula", sNewFormula)
                    ChangeCalcFieldFormula(sDbTable, sField, sOldFormula, sNewFormula)
                End If
            Else
                WriteDbSetting(sDbTable & "." & sField & ".OtherTableFieldInput", CStr(Abs(CInt(bOtherTableFieldInput))), "0")
            End If
        End If

        DbTablesFullLine = ""

        UpdateField = "1"

        Exit Function
ErrorHandler:
        UpdateField = "ОШИБКА обновления поля CDb.UpdateField: " & Err.Description
    End Function

    ''' <summary>
    ''' Wraps a name in square brackets and doubles any closing bracket inside it, e.g. "a]b"
    ''' becomes "[a]]b]", so the name stays a single identifier in SQL.
    ''' </summary>
    Private Shared Function BracketedName(sName As String) As String
        Return "[" & Replace(sName, "]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Rebuilds a view's SQL from every column of its base table plus the calculated fields stored
    ''' in settings for the view. It returns True only if ValidateSql accepted the new SQL and it
    ''' was set without error, and False otherwise.
    ''' </summary>
    Public Shared Function ReCreateView(sViewName As String, Optional sBaseDbTable As String = "", Optional bDropFirst As Boolean = True) As Boolean
        Dim iStep As Integer
        Dim bExists As Boolean

        On Error GoTo ErrorHandler

        iStep = 1
        If bDropFirst Then
            bExists = DbTableExists(sViewName)

            iStep = 2
        End If

        If sBaseDbTable = "" Then
            sBaseDbTable = GetFromClauseByView(sViewName)

            iStep = 6
            sBaseDbTable = GetBaseDbTable(sViewName)

            iStep = 7
        Else
            iStep = 8
            sBaseDbTable = GetBaseDbTable(sBaseDbTable)
        End If

        ' The column list comes from DbTablesFullLine, so a newly added column appears only after
        ' that string has been cleared.
        Dim sFieldsLine As String = GetFieldsLine(sBaseDbTable, ", ", True)

        iStep = 9
        Dim sCalcFieldsLine As String = EnumCalcFields(sViewName)
        Dim sSql As String

        iStep = 10

        ' E.g. a base table "tblOrders" with ID and Name and one calculated field gives "SELECT
        ' [ID], [Name], <calc field> FROM [tblOrders]".
        sSql = "SELECT " & sFieldsLine & IIf(sCalcFieldsLine > "", ", " & sCalcFieldsLine, "") & " FROM " & Brackets(sBaseDbTable, "[", "]")

        iStep = 11
        ' An invalid SELECT leaves the view untouched and returns False.
        If ValidateSql(sSql) Then
            SetViewSql(sViewName, sSql)
        Else
            Return False
        End If

        If Err.Number = 0 Then ReCreateView = True

        Exit Function

ErrorHandler:

    End Function

    ''' <summary>
    ''' Returns the field names of a table or view from DbTablesFullLine, joined by sDelim and
    ''' optionally each wrapped in brackets; an empty name returns Nothing.
    ''' </summary>
    Public Shared Function GetFieldsLine(sDbTableOrView As String, Optional sDelim As String = ";", Optional bBrackets As Boolean = False) As String
        If sDbTableOrView = "" Then Return Nothing

        Dim arrFields() As String
        Dim i As Integer
        Dim sLine As String

        ' Prefixing ROWD lets the first entry match as well and ties the match to a name at the
        ' start of a row. The text after "name COLD" is then cut at the next COLD, which leaves
        ' the ";"-separated field list.
        sLine = AfterSubstr(ROWD & DbTablesFullLine, ROWD & sDbTableOrView & COLD, True, 1, False, False, 1)
        sLine = BeforeSubstr(sLine, COLD, True, 1, True, True, False)

        If sDelim <> ";" Then sLine = Replace(sLine, ";", sDelim)

        ' E.g. "ID;Name" with ", " and brackets becomes "[ID], [Name]"; splitting on sDelim works
        ' because the semicolons were just replaced by it.
        If bBrackets Then
            arrFields = Split(sLine, sDelim)
            For i = 0 To UBound(arrFields)
                arrFields(i) = Brackets(arrFields(i), "[", "]")
            Next
            sLine = Join(arrFields, sDelim)
        End If

        Return sLine
    End Function

#End Region

#Region "Роли и доступ"

    ''' <summary>
    ''' Returns the ID (or, with bUserIdOrName False, the UserName) of the user with the lowest ID
    ''' in the role. It returns "0" for an empty role, and "" when no user has that role or the
    ''' table cannot be opened.
    ''' </summary>
    Public Shared Function GetFirstUserOfRole(sRole As String, Optional bUserIdOrName As Boolean = True) As String

        GetFirstUserOfRole = ""

        If sRole = "" Then
            GetFirstUserOfRole = "0"
            Exit Function
        End If

        Dim sql, sField As String
        Dim rs As DataTable

        sql = "SELECT * FROM tblUsers WHERE UserRole = " & Quotes(sRole) & " ORDER BY ID"
        rs = MyOpenDataTable(sql)

        If DataTableIsOpen(rs) Then
            sField = IIf(bUserIdOrName, "ID", "UserName")
            If rs.Rows.Count > 0 Then
                GetFirstUserOfRole = CStr(rs.Rows(0).Item(sField))
            End If
        End If

    End Function

    ''' <summary>
    ''' Looks up a role by user name, then by a positive ID, then by sUserIdOrRole, and the first
    ''' non-empty one wins. A numeric sUserIdOrRole is taken as an ID, while any other text is
    ''' returned as the role itself without a query.
    ''' </summary>
    Public Shared Function GetUserRole(Optional sUserName As String = "", Optional iUserID As Integer = 0, Optional sUserIdOrRole As String = "") As String
        Dim sCriteria As String

        GetUserRole = ""

        sCriteria = ""
        If sUserName > "" Then
            sCriteria = "UserName = " & Quotes(sUserName)
        ElseIf iUserID > 0 Then
            sCriteria = "ID = " & iUserID
        ElseIf sUserIdOrRole > "" Then
            If IsNumeric(sUserIdOrRole) Then
                sCriteria = "ID = " & sUserIdOrRole
            Else
                GetUserRole = sUserIdOrRole
            End If
        Else
            Debug.Assert(Day(Now()) = 15)
        End If

        ' The query runs only when a criterion was built and tblUsers exists; otherwise the result
        ' stays "" or the role that was passed in.
        If GetUserRole = "" And sCriteria > "" Then
            If DbTableExists("tblUsers") Then
                sCriteria = "SELECT * FROM tblUsers WHERE " & sCriteria
                ' The column name UserRole is passed so that the single value read back is the
                ' user's role.
                GetUserRole = MDatasets.ExecSqlQuery(sCriteria, Nothing, Nothing, 0, False, "", False, "", True, False, False, "UserRole", "", False)
            End If
        End If

    End Function

    Public Shared Function RoleIsAdministrator(sRole As String) As Boolean
        ' Both the Russian and the English administrator names count as administrator.
        RoleIsAdministrator = sRole = "Администратор" Or sRole = "Administrator"
    End Function

    Public Shared Function UserIsAdmin() As Boolean
        UserIsAdmin = RoleIsAdministrator(UserRole)
    End Function

    ''' <summary>
    ''' The getter reads the current user's row by UserID and returns it as one string via
    ''' GetOneRowString; the setter does nothing.
    ''' </summary>
    Public Shared Property UserFullRecord As String

        Get
            Dim rs As DataTable

            rs = MyOpenDataTable("SELECT * FROM tblUsers WHERE ID = " & UserID)

            UserFullRecord = GetOneRowString(rs)
        End Get

        Set(value As String)

        End Set
    End Property

#End Region
End Class
