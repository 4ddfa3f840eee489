#Region "Imports"

Imports System.Data.OleDb
Imports IxbeVex.MDatasets
Imports CymeVia.MApp
Imports IxbeVex.MString
Imports IxbeVex.MErr
Imports IxbeVex.MStrings
Imports IxbeVex.MFile
Imports IxbeVex.MSql
Imports System.Data.SqlClient

#End Region

Partial Public Class CDb

#Region "Methods"

#Region "DB Schema"

    ''' <summary>
    ''' Adds a physical column to the base table, with the SQL type chosen by the field-type name,
    ''' and returns True when sError is still empty after the statements. It exits with False if the
    ''' field already exists; an unknown type name adds nothing but still returns True.
    ''' </summary>
    Private Shared Function AddFieldByQuery(ByVal sBaseDbTable As String, ByVal sField As String, ByVal sMyFieldType As String) As Boolean
        'This method is obsolete
        'If we need to make an any change to the dbtable then we do it using special ExecSqlQuery for this. We don't use this function.


#If Debug Then
        ' The handler exists only in Debug builds; otherwise errors pass to the caller's handler,
        ' such as the one in AddField.
        On Error GoTo err_
#End If


        Dim sError As String = ""
        If FieldExistsInDbTable(sBaseDbTable, sField) Then Exit Function

        Dim sSql As String

        Select Case sMyFieldType
            Case "Текстовый", ""
                ' Text columns are created NOT NULL with an empty default; when the zero-length
                ' property can be set, existing NULLs are then filled with "".
                sSql = "ALTER TABLE " & Brackets(sBaseDbTable) & " ADD COLUMN " & Brackets(sField) & " TEXT(255) WITH COMP NOT NULL DEFAULT """""
                ExecSqlQuery(sSql, , , , , , , sError)
                If SetAllowZeroLenthByADOX(sBaseDbTable, sField, True) Then
                    sSql = "UPDATE " & Brackets(sBaseDbTable) & " SET " & Brackets(sField) & "='' WHERE " & Brackets(sField) & " IS NULL"
                    ExecSqlQuery(sSql, , , , , , , sError)
                End If
            Case "Большой текст"
                'Работает только для MsAccess
                sSql = "ALTER TABLE " & Brackets(sBaseDbTable) & " ADD COLUMN " & Brackets(sField) & " LONGTEXT WITH COMP NOT NULL DEFAULT """""
                ExecSqlQuery(sSql, , , , , , , sError)
                'Команда "WITH COMP NOT NULL" подходит только для MsAccess, поэтому SetAllowZeroLenthByADOX для MsSql не сработает
                If SetAllowZeroLenthByADOX(sBaseDbTable, sField, True) Then
                    sSql = "UPDATE " & Brackets(sBaseDbTable) & " SET " & Brackets(sField) & "='' WHERE " & Brackets(sField) & " IS NULL"
                    ExecSqlQuery(sSql, , , , , , , sError)
                End If
            Case "Числовой"
                'Работает только для MsAccess
                sSql = "ALTER TABLE " & Brackets(sBaseDbTable) & " ADD COLUMN " & Brackets(sField) & " INTEGER"
                ExecSqlQuery(sSql, , , , , , , sError)
            Case "Числовой дробный"
                'Работает только для MsAccess
                sSql = "ALTER TABLE " & Brackets(sBaseDbTable) & " ADD COLUMN " & Brackets(sField) & " DOUBLE"
                ExecSqlQuery(sSql, , , , , , , sError)
            ' Yes/No columns get default 0 and existing NULLs are set to 0. On a non-MsSql
            ' database, the default is also set on the catalog column after its column list is
            ' refreshed.
            Case "Да/Нет"
                sSql = "ALTER TABLE " & Brackets(sBaseDbTable) & " ADD COLUMN " & Brackets(sField) & " YESNO NOT NULL DEFAULT 0"
                ExecSqlQuery(sSql, , , , , , , sError)
                sSql = "UPDATE " & Brackets(sBaseDbTable) & " SET " & Brackets(sField) & "=0 WHERE " & Brackets(sField) & " IS NULL"
                ExecSqlQuery(sSql, , , , , , , sError)
                If Not g_oConfig.MsSqlCurrent Then
                    Dim it As Object = CDb.Cat.Tables(sBaseDbTable)
                    'Бывали случаи, когда при вызове it.Refresh() возникала ошибка, которая не перехватывалась On Error GoTo err_.
                    it.Columns.Refresh()
                    it.Columns(sField).Properties("Default").Value = 0
                End If
            Case "Дата и время"
                'Работает только для MsAccess
                sSql = "ALTER TABLE " & Brackets(sBaseDbTable) & " ADD COLUMN " & Brackets(sField) & " DATETIME"
                ExecSqlQuery(sSql, , , , , , , sError)
            Case "Картинка"
                ' A picture column must carry a picture name; if it does not, a new name based on
                ' "FieldPic" is generated for this table before the ALTER runs.
                If Not IsPicField(sField, , True) Then sField = GetNewFieldName(sBaseDbTable, "FieldPic", False)
                sSql = "ALTER TABLE " & Brackets(sBaseDbTable) & " ADD COLUMN " & Brackets(sField) & " LONGBINARY"
                ExecSqlQuery(sSql, , , , , , , sError)
        End Select
        ' Cleared because the table's field list has just changed.
        DbTablesFullLine = ""
        Return sError = ""
#If Debug Then
        Exit Function
err_:
        Debug.Print(Err.Description)
#End If

    End Function

    ''' <summary>
    ''' On a non-MsSql database, sets the column's Jet "Allow Zero Length" property and, if asked,
    ''' turns on Unicode compression. On MsSql it returns True without changing anything, so callers
    ''' still run their NULL-filling update.
    ''' </summary>
    Private Shared Function SetAllowZeroLenthByADOX(ByVal sDbTable As String, ByVal sField As String, _
           Optional ByVal bAndUnicodeCompressed As Boolean = True) As Boolean

#If Debug Then
        On Error GoTo err_
#End If

        If Not g_oConfig.MsSqlCurrent Then
            'Install on field AllowZeroLength = True
            Cat.Tables(sDbTable).Columns.Refresh()

            ' The column list is refreshed just before this so that the catalog sees the column
            ' added by ALTER TABLE.
            Cat.Tables(sDbTable).Columns(sField).Properties("Jet OLEDB:Allow Zero Length").Value = True

            'Turn on compresion
            If bAndUnicodeCompressed Then
                Dim propUnicodeCompressed As Object
                propUnicodeCompressed = Cat.Tables(sDbTable).Columns(sField).Properties("Jet OLEDB:Compressed UNICODE Strings")
                ' Compression is set only when it is not already on.
                If Not propUnicodeCompressed.Value Then
                    propUnicodeCompressed.Value = True
                End If
            End If
        End If
        Return True
#If Debug Then
        Exit Function
err_:
        Debug.Print(Err.Description)
#End If

    End Function
#End Region

#Region "View Schema"

    'Добавление нового поля в View
    Private Shared Sub AddFieldToView(ByVal sView As String, ByVal sField As String, _
           ByVal sFieldCaption As String, Optional ByVal sFormula As String = "", _
           Optional ByVal sBaseDbTable As String = "")
        'sFormula use for new calc field from view which is not in the view

        If sView = "" Or sField = "" Then Exit Sub


        Dim sFields As String = ""
        Dim sTables As String = ""
        Dim sSql, sView_Sql As String
        Dim sWhere As String = ""
        Dim sOrderBy As String = ""

        'Запрос View
        sView_Sql = GetViewSql(sView, True)
        ' The view's SQL is split into its field list, FROM, WHERE and ORDER BY parts. A field is
        ' appended to the list and the statement is rebuilt from the parts, and nothing is saved
        ' unless ValidateSql accepts the result.
        ParseSql(sView_Sql, sFields, sTables, sWhere, sOrderBy)

        'Добавление нового поля в запрос View
        If sFormula = "" Then
            ' With "*", the field is added only if the view does not already expose it. Without
            ' "*", it is added only if the field list lacks it as a whole word, the pattern
            ' treating any other character as a boundary.
            If Contains(sFields, "*") Then
                If FieldExistsInDbTable(sView, sField) Then
                ElseIf sFields Like "*.*" And sBaseDbTable > "" Then
                    ' Если в фильте несколько баз, то добавляем в View поле с указанием имени базовой таблицы в конструкции "iQuest.filField" 
                    sFields = sFields & ", " & sBaseDbTable & "." & sField
                Else
                    sFields = sFields & ", " & sField
                End If
            ElseIf Not ContainsWholeWord(sFields, sField, , "[!A-zА-я0-9_]") Then
                ' A dotted field list names columns by table, so when a base table is given the
                ' new field is qualified with it, e.g. "tblOrders.Price".
                If sFields Like "*.*" And sBaseDbTable > "" Then
                    ' Если в фильте несколько баз, то добавляем в View поле с указанием имени базовой таблицы в конструкции "iQuest.filField" 
                    sFields = sFields & ", " & sBaseDbTable & "." & sField
                Else
                    sFields = sFields & ", " & sField
                End If
            End If
        Else
            ' A formula is added as "formula AS name" unless an "AS name" alias is already
            ' present, so repeated calls do not add it twice.
            If Not ContainsWholeWord(sFields, "AS " & sField, , "[!A-zА-я0-9_]") Then _
                sFields = sFields & ", " & sFormula & " AS " & sField
        End If

        'Запрос View
        sSql = "SELECT " & sFields & " FROM " & sTables
        sSql = sSql & IIf(sWhere > "", " WHERE " & sWhere, "")
        sSql = sSql & IIf(sOrderBy > "", " ORDER BY " & sOrderBy, "")
        ' An invalid statement leaves the view, the caption and the formula setting all unchanged,
        ' and no error is reported.
        If ValidateSql(sSql, True) Then
            'Обновление Запроса View
            SetViewSql(sView, sSql)

            'Поле View должно интерпретироваться как поле какого-либо базового dbTable
            UpdateFieldCaption(sView, sField, sFieldCaption, True)

            If sFormula > "" Then WriteDbSetting(sView & "." & sField & ".Formula", sFormula)
        End If
    End Sub

    ' Enums && returns the calc fields of the view
    Private Shared Function EnumCalcFields(ByVal sViewName As String, Optional ByVal bExcludeLast As Boolean = False) As String
        Dim dt As DataTable
        Dim nRows As Integer
        Dim nRow As Integer
        Dim sField As String
        Dim sCalcFormula As String
        Dim sFields As String = ""

        ' Selects the settings named "view.<part containing Calc>.Formula"; single quotes in the
        ' view name are doubled for the LIKE literal.
        dt = GetDataTableBySql("SELECT * FROM tblSettings WHERE SettingName LIKE '" & Replace(sViewName, "'", "''") & ".%Calc%Formula'")
        If dt IsNot Nothing Then
            nRows = dt.Rows.Count
            ' Each row adds "(formula) AS name", where name is the part of the setting name
            ' between the first and second dots, passed through Brackets. E.g.
            ' "qdfOrders.CalcSum.Formula" holding "Price*Qty" gives "(Price*Qty) AS" followed by
            ' the bracketed CalcSum. A formula that Likes matches with "(select *)" is not wrapped
            ' again.
            For nRow = 1 To nRows
                sField = dt.Rows(nRow - 1)("SettingName")
                sCalcFormula = dt.Rows(nRow - 1)("SettingValue")
                ' With bExcludeLast, the last row returned is deleted from the settings instead of
                ' being listed.
                If bExcludeLast And nRow = nRows Then
                    DeleteDbSetting(sField)
                Else
                    Dim sExpr As String = sCalcFormula
                    If Not Likes(sCalcFormula, "(select *)") Then sExpr = "(" & sCalcFormula & ")"
                    sFields = sFields & IIf(sFields > "", ", ", "") & sExpr & _
                       " AS " & Brackets(BeforeSubstr(AfterSubstr(sField, "."), "."))
                End If
            Next
        End If
        Return sFields
    End Function

    ''' <summary>
    ''' Создается и открывается новый View
    ''' </summary>
    Private Shared Function FirstCreateView(ByVal sDbTableOrView As String, ByVal sBaseDbTable As String) As String

        Dim sView As String

        ' The view name is "qdf" plus the given name with a leading "tbl" or "qdf" removed, e.g.
        ' "tblOrders" gives "qdfOrders".
        sView = "qdf" & RemoveAllStartSubstrs(sDbTableOrView, True, "tbl", "qdf")

        'Открывем View

        If ReCreateView(sView, sBaseDbTable, True) Then
            ' On success, the table's settings are copied to the view, the cached listing is
            ' cleared and the tables menu is rebuilt for the current user. On failure, "" is
            ' returned, and AddFieldToView then returns at once.
            CopyTableDbSettings(sDbTableOrView, sView)
            DbTablesFullLine = ""
            CMenu.RefreshTablesMenu(UserID)
        Else
            Return ""
        End If
        Return sView
    End Function

    ''' <summary>
    ''' Replaces all settings of sTable2 with copies of sTable1's: both the shared ones named
    ''' "table.*" and the per-user ones named "UserID.table.*", renaming the table part of each
    ''' name.
    ''' </summary>
    Private Shared Sub CopyTableDbSettings(ByVal sTable1 As String, ByVal sTable2 As String)
        Dim dt1, dt2 As DataTable
        Dim i As Integer
        Dim sSettingName, sSettingValue, sSql As String

        'Удааление настроек таблицы
        ExecSqlQuery("DELETE FROM tblSettings WHERE SettingName LIKE '" & Replace(sTable2, "'", "''") & ".%'")
        ' The target's per-user settings are deleted for the current user only, through a
        ' parameter; the shared ones were removed by the line before.
        Dim oCmd As New OleDbCommand("DELETE FROM tblSettings WHERE SettingName LIKE ?", Con)
        oCmd.Parameters.AddWithValue("?", CDb.UserID & "." & sTable2 & ".%")
        oCmd.ExecuteNonQuery()

        'Копирование настроек таблицы
        dt1 = GetDataTableBySql("SELECT * FROM tblSettings WHERE SettingName LIKE '" & Replace(sTable1, "'", "''") & ".%'")
        If DataTableIsOpen(dt1) Then
            For i = 0 To dt1.Rows.Count - 1
                ' Replace renames every occurrence of "sTable1." in the setting name to
                ' "sTable2.".
                sSettingName = Replace(dt1.Rows(i)("SettingName"), sTable1 & ".", sTable2 & ".")
                sSettingValue = dt1.Rows(i)("SettingValue")
                sSql = "INSERT INTO tblSettings (SettingName, SettingValue) VALUES (" & Quotes(sSettingName) & ", " & Quotes(sSettingValue) & ")"
                ExecSqlQuery(sSql)
            Next
        End If
        ' Per-user copies match only the current UserID prefix, so other users' settings for
        ' sTable1 are not copied.
        dt2 = GetDataTableBySql("SELECT * FROM tblSettings WHERE SettingName LIKE '" & CDb.UserID & "." & Replace(sTable1, "'", "''") & ".%'")
        If DataTableIsOpen(dt2) Then
            For i = 0 To dt2.Rows.Count - 1
                ' Here the match includes the leading dot, so the UserID part of the name is kept
                ' as it is.
                sSettingName = Replace(dt2.Rows(i)("SettingName"), "." & sTable1 & ".", "." & sTable2 & ".")
                sSettingValue = dt2.Rows(i)("SettingValue")
                sSql = "INSERT INTO tblSettings (SettingName, SettingValue) VALUES (" & Quotes(sSettingName) & ", " & Quotes(sSettingValue) & ")"
                ExecSqlQuery(sSql)
            Next
        End If
        dt1 = Nothing
        dt2 = Nothing
        DbTablesFullLine = ""
    End Sub

#End Region


#End Region

End Class
