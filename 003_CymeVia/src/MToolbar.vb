' Holds the toolbar definitions that the forms use, each a "~"-separated list of records with nine
' "|" fields in the order Key Caption ToolTip Image Visible Enabled Command Parameter HotKey.
' GetFormToolbar and GetDefaultToolbar parse such a string into a "Toolbar" DataTable. They then
' add a list of users, a list of database tables and two extended properties (UserRole,
' ToolbarCaptionsVisible), which gives the caller one DataSet. UpdateToolbar turns an edited table
' or string back into that format and stores it through CDb.SaveToolbar. CopyToolbarToUsers reads
' one user's string and pushes it through UpdateToolbar for each target user.
Imports IxbeVex

Public Module MToolbar

    ''' <summary>
    ''' Record delimiter for the default string; the parsing and serialising calls below pass "~"
    ''' literally, so the two must stay equal.
    ''' </summary>
    Private Const ROWD As String = "~"


    '=============================================================================
    Public Function GetDefaultToolbarString() As String
        Dim s As String

        ' Field order matches the column list given to BuildDataTableByFullString; for example,
        ' Add has caption ДОБАВИТЬ, image "ADD", Visible 1, Enabled 1, and empty Command,
        ' Parameter and HotKey. Only Add carries a caption.
        s = "Add|ДОБАВИТЬ|Добавить новую запись|ADD|1|1|||"
        s = s & ROWD & "Edit||Изменить|EDIT|1|1|||"
        s = s & ROWD & "Duplicate||Дублировать|DUPLICATE|1|1|||"
        s = s & ROWD & "Delete||Удалить|DELETE|1|1|||"
        ' DeleteAll and DeleteField start hidden and disabled, while CheckFilters and similar
        ' entries are hidden but enabled, so the two flags are independent.
        s = s & ROWD & "DeleteAll||Удалить все|DELETEALL|0|0|||"
        ' Separators have no tooltip or image, and their numbered keys keep every Key unique.
        s = s & ROWD & "Separator1||||1|1|||"
        s = s & ROWD & "AddFilter||Добавить фильтр|ADDFILTER|1|1|||"
        s = s & ROWD & "DeleteFilter||Удалить фильтр|DELETEFILTER|1|1|||"
        s = s & ROWD & "DeleteFilters||Удалить все фильтры|DELETEFILTERS|1|1|||"
        s = s & ROWD & "CheckFilters||Включить все фильтры|CHECKFILTERS|0|1|||"
        s = s & ROWD & "UncheckFilters||Выключить все фильтры|UNCHECKFILTERS|0|1|||"
        s = s & ROWD & "LoadFilters||Загрузить фильтры из файла|LOADFILTERS|0|1|||"
        s = s & ROWD & "SaveFilters||Сохранить фильтры в файле|SAVEFILTERS|0|1|||"
        s = s & ROWD & "Separator2||||1|1|||"
        s = s & ROWD & "Refresh||Обновить (F5)|REFRESH|1|1|||"
        s = s & ROWD & "TreeVisible||Показывать дерево|TREEVISIBLE|1|1|||"
        s = s & ROWD & "FiltersVisible||Показывать фильтры|FILTERSVISIBLE|1|1|||"
        s = s & ROWD & "SqlVisible||SQL запрос (F11)|SQLVISIBLE|1|1|||"
        s = s & ROWD & "Find||Найти (Ctrl+F)|FIND|1|1|||"
        s = s & ROWD & "Print||Печать|PRINT|1|1|||"
        s = s & ROWD & "Preview||Предварительный просмотр|PREVIEW|1|1|||"
        s = s & ROWD & "Separator3||||1|1|||"
        s = s & ROWD & "ExportToWord||Экспорт таблицы в Word|EXPORTTOWORD|1|1|||"
        s = s & ROWD & "ExportToExcel||Экспорт таблицы в Excel|EXPORTTOEXCEL|1|1|||"
        s = s & ROWD & "NewWordDoc||Новый документ Word по шаблону|NEWWORDDOC|1|1|||"
        s = s & ROWD & "NewExcelDoc||Новый документ Excel по шаблону|NEWEXCELDOC|1|1|||"
        s = s & ROWD & "ExportToCsv||Экспорт в текстовый формат CSV|EXPORTTOCSV|1|1|||"
        s = s & ROWD & "ExportToRtf||Экспорт в RTF|EXPORTTORTF|1|1|||"
        s = s & ROWD & "ExportToHtml||Экспорт в HTML|EXPORTTOHTML|1|1|||"
        s = s & ROWD & "DocumentsPacket||Создание пакета документов|DOCUMENTSPACKET|0|1|||"
        s = s & ROWD & "Chart||График|CHART|1|1|||"
        s = s & ROWD & "Separator4||||1|1|||"
        s = s & ROWD & "AddField||Добавить поле в таблицу|ADDFIELD|1|1|||"
        s = s & ROWD & "DeleteField||Удалить поле...|DELETEFIELD|0|0|||"
        s = s & ROWD & "FieldProp||Свойства поля...|FIELDPROP|1|1|||"
        s = s & ROWD & "TableProp||Свойства таблицы|TABLEPROP|1|1|||"
        s = s & ROWD & "SetFields||Настройка полей|SETFIELDS|1|1|||"
        s = s & ROWD & "Triggers||Триггеры|TRIGGERS|0|1|||"
        s = s & ROWD & "Separator5||||1|1|||"
        s = s & ROWD & "MoveFirst||Первая запись|MOVEFIRST|1|1|||"
        s = s & ROWD & "MovePrevious||Предыдущая запись|MOVEPREVIOUS|1|1|||"
        s = s & ROWD & "MoveNext||Следующая запись|MOVENEXT|1|1|||"
        s = s & ROWD & "MoveLast||Последняя запись|MOVELAST|1|1|||"
        Return s
    End Function

    '=============================================================================
    Public Function GetFormToolbar(ByVal sUserIdOrRole As String,
                                   ByVal sDbTable As String) As DataSet
        ' A failing step is skipped, so the caller can receive a DataSet with only some of its
        ' tables or properties.
        On Error Resume Next
        Dim dtToolbar As DataTable
        Dim dtDbTables As DataTable
        Dim dsToolbar As New DataSet
        Dim iCaptionsVisible As Integer

        Dim sToolbar As String
        Dim sUserRole As String

        ' iCaptionsVisible is handed to GetToolbarString and is the value later stored as
        ' ToolbarCaptionsVisible.
        sToolbar = CDb.GetToolbarString(sUserIdOrRole, sDbTable, iCaptionsVisible)
        ' With no stored string the DataSet is returned empty, with no tables and no properties.
        If sToolbar > "" Then
            dtToolbar = BuildDataTableByFullString(sToolbar, "~", "|", "Toolbar", "Key Caption ToolTip Image Visible Enabled Command Parameter HotKey")
            dsToolbar.Tables.Add(dtToolbar)


            Dim sMSG As String = ""
            ' dsToolbar is passed in and replaced by the result, so the tables and properties
            ' added next go onto whatever DataSet this call returns.
            dsToolbar = GetDataSetBySql("SELECT ID, UserName FROM tblUsers ORDER BY ID", Nothing, Nothing, False, False, False, dsToolbar, "", "", False, sMSG,
                                        False,
                                        True)

            dtDbTables = CDb.GetDbTables(True, True, 2, "tblSettings", "~*", "Tmp_*", False, False)
            dsToolbar.Tables.Add(dtDbTables)

            sUserRole = CDb.GetUserRoleByID(sUserIdOrRole)
            dsToolbar.ExtendedProperties.Add("UserRole", sUserRole)
            dsToolbar.ExtendedProperties.Add("ToolbarCaptionsVisible", iCaptionsVisible)
        End If
        Return dsToolbar
    End Function

    '=============================================================================
    Public Function UpdateToolbar(ByVal sUserIdOrRole As String, ByVal sDbTable As String,
                                  Optional ByRef dtToolbar As DataTable = Nothing,
                                  Optional ByVal sToolbarFullString As String = "") As String
        ' Any error returns "ОШИБКА: " with the error text instead of "1", which
        ' CopyToolbarToUsers checks for.
        On Error GoTo L0

        ' A supplied table takes precedence and overwrites sToolbarFullString, so the string
        ' argument matters only when no table is given.
        If dtToolbar IsNot Nothing Then
            sToolbarFullString = GetFullStringByDataTable(dtToolbar, "~", "|", "Key Caption ToolTip Image Visible Enabled Command Parameter HotKey", True)
        End If

        ' An empty string saves nothing, yet "1" is still returned.
        If sToolbarFullString > "" Then
            CDb.SaveToolbar(sUserIdOrRole, sDbTable, sToolbarFullString, -1, False)
        End If

        UpdateToolbar = "1"
        Exit Function

L0:
        UpdateToolbar = "ОШИБКА: " & Err.Description
    End Function

    '=============================================================================
    Public Function GetDefaultToolbar(sUserIdOrRole As String, sDbTable As String) As DataSet
        Dim dtToolbar As DataTable
        Dim dtDbTables As DataTable
        Dim dsToolbar As New DataSet

        Dim sToolbar As String
        Dim sUserRole As String

        ' Same assembly as GetFormToolbar but from the built-in string, without error trapping so
        ' failures reach the caller, and with ToolbarCaptionsVisible fixed at 0.
        sToolbar = GetDefaultToolbarString()
        If sToolbar > "" Then
            dtToolbar = BuildDataTableByFullString(sToolbar, "~", "|", "Toolbar", "Key Caption ToolTip Image Visible Enabled Command Parameter HotKey")
            dsToolbar.Tables.Add(dtToolbar)


            Dim sMSG As String = ""
            dsToolbar = GetDataSetBySql("SELECT ID, UserName FROM tblUsers ORDER BY ID", Nothing, Nothing, False, False, False, dsToolbar, "", "", False, sMSG,
                                        False,
                                        True)
            dtDbTables = CDb.GetDbTables(True, True, 2, "tblSettings", "~*", "Tmp_*", False, False)
            dsToolbar.Tables.Add(dtDbTables)

            sUserRole = CDb.GetUserRoleByID(sUserIdOrRole)
            dsToolbar.ExtendedProperties.Add("UserRole", sUserRole)
            dsToolbar.ExtendedProperties.Add("ToolbarCaptionsVisible", 0)
        End If
        Return dsToolbar
    End Function

    '=============================================================================
    Public Function CopyToolbarToUsers(ByVal sUserFrom As String,
                                       ByVal sDbTable As String,
                                       ByVal sTargetUsers As String) As String
        ' Copies sUserFrom's toolbar for sDbTable to each name in the "|"-separated sTargetUsers.
        ' Returns "1" when the source user resolves to a non-zero id, the list is non-empty and
        ' every save succeeds, the first save's error text when one fails, otherwise "".
        Dim a() As String
        Dim sMsg As String = ""
        Dim sToolbar As String
        Dim sUserIdOrRole As String
        Dim iFrom As Integer
        Dim iTo As Integer
        Dim iCount As Integer

        ' Names resolve to ids, and 0 is treated as not found.
        iFrom = CDb.GetUserIdByName(sUserFrom)
        sToolbar = CDb.GetToolbarString(iFrom, sDbTable)
        If iFrom <> 0 And sTargetUsers > "" Then
            a = Split(sTargetUsers, "|")
            For iCount = 0 To UBound(a)
                sUserIdOrRole = a(iCount)
                iTo = CDb.GetUserIdByName(sUserIdOrRole)
                ' In release builds Debug.Assert does nothing, so an unknown target name is
                ' skipped silently.
                Debug.Assert(iTo > 0)
                If iTo <> 0 Then
                    Dim dtToolbar As DataTable = Nothing
                    ' The empty table makes UpdateToolbar save the string. A result other than
                    ' "1" is returned at once.
                    Dim sResult As String = UpdateToolbar(iTo, sDbTable, dtToolbar, sToolbar)
                    If sResult <> "1" Then Return sResult
                End If
            Next
            sMsg = "1"
        End If
        Return sMsg
    End Function

End Module
