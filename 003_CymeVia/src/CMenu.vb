Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports System.Web
Imports IxbeVex.MArraysAndCollections
Imports IxbeVex.MControlsAndObjects
Imports IxbeVex.MDatasets
Imports IxbeVex.MDateAndTime
Imports IxbeVex.MDocuments
Imports IxbeVex.MFiles
Imports IxbeVex.MHttp
Imports IxbeVex.MLocalization
Imports IxbeVex.MMisc
Imports IxbeVex.MNumbers
Imports IxbeVex.MReplace
Imports IxbeVex.MRtf
Imports IxbeVex.MSql
Imports IxbeVex.MStrings
Imports IxbeVex.MVBScript
Imports IxbeVex.MWords
Imports IxbeVex.MXml

''' <summary>
''' Builds, stores and repairs per-user application menus kept as text in database settings, and
''' also holds helpers for running SQL, stored procedures, template documents, HTTP requests and
''' global constants. A menu is a string of rows separated by vbNewLine, each with six
''' pipe-separated fields Name|Visible|Enabled|Caption|Command|Parameter, grouped into File, Tables,
''' Reports, Service, Help and user sections by name prefix. GetMenuString loads a user's menu,
''' falling back to the administrator's and then to GetDefaultMenuString, and leaves it in the
''' thread-static m_sMenuString. The refresh methods edit that working copy to match the database's
''' tables and reports, renumber it and save it through UpdateMenu, so RefreshReportsMenu depends on
''' something having loaded m_sMenuString on the same thread first.
''' </summary>
Public Class CMenu

    ''' <summary>
    ''' Row separator of the menu string; fields within a row are split on "|". The top menu uses
    ''' "~" as its row separator instead.
    ''' </summary>
    Const ROWD As String = vbNewLine
    ''' <summary>
    ''' Working copy of the menu string most recently loaded or edited. ThreadStatic gives each
    ''' thread its own value, so a load and a later parameterless UpdateMenu or RefreshReportsMenu
    ''' that rely on it must run on the same thread.
    ''' </summary>
    <ThreadStatic()> Private Shared m_sMenuString As String
    ''' <summary>
    ''' Set only when GetMenuString falls back to the administrator's stored menu; unlike
    ''' m_sMenuString it is shared by all threads, and it keeps its previous value when the user's
    ''' own setting is found.
    ''' </summary>
    Private Shared m_bWasBuiltByAdmin As Boolean

    ''' <summary>
    ''' Resolves the menu text for a user ID or role name: first the setting "&lt;id&gt;.Menu", then
    ''' the administrator's setting, then a freshly generated default. The result is also stored in
    ''' m_sMenuString. Under On Error Resume Next a failing settings read leaves the string empty,
    ''' so the next source is tried.
    ''' </summary>
    Public Shared Function GetMenuString(ByVal sUserIdOrRole As String, Optional ByVal bDoCheck As Boolean = False) As String
        On Error Resume Next

        Dim sSetting As String = sUserIdOrRole & ".Menu"
        Dim sDefault As String = ""
        Dim iAdminNo, iRow As Integer
        m_sMenuString = MyTrim(CDb.ReadDbSetting(sSetting, sDefault))
        If m_sMenuString = "" Then
            Dim sSettingAdmin As String = CDb.AdminUserID & ".Menu"
            Dim sDefault1 As String = ""
            m_sMenuString = MyTrim(CDb.ReadDbSetting(sSettingAdmin, sDefault1))

            ' True only if the administrator's menu has text; comparing with "" this way treats
            ' any non-empty string as greater.
            m_bWasBuiltByAdmin = m_sMenuString > ""
        End If

        Debug.Assert(Mid(m_sMenuString, 19, 1) <> " ")

        ' Still empty after both settings, so the default is built from the database; nothing is
        ' written back here, so the default is regenerated on each call until some menu is saved.
        If m_sMenuString = "" Then
            m_sMenuString = GetDefaultMenuString(sUserIdOrRole)
        End If

        If m_sMenuString > "" Then
            ' Cuts off a Tables block that appears after the user section. Example: with
            ' "mnuUserMenu" at position 900 and the last "mnuTablesItems" at 1200, everything from
            ' the first "mnuTablesItems" after 900 is dropped. When "mnuUserMenu" is absent,
            ' iAdminNo is 0 and the string is kept whole.
            iAdminNo = InStr(1, m_sMenuString, "mnuUserMenu")
            iRow = InStrRev(m_sMenuString, "mnuTablesItems")
            If iRow > iAdminNo And iAdminNo > 0 Then
                iRow = InStr(iAdminNo + 1, m_sMenuString, "mnuTablesItems")
                If iRow > 0 Then
                    m_sMenuString = MyTrim(Left(m_sMenuString, iRow - 1))
                    Debug.Assert(SubstringCount(m_sMenuString, "mnuReports|") = 1)
                End If
            End If
        End If

        ' A "~" in the menu text would collide with the refresh methods, which replace line breaks
        ' with "~" before pattern-matching rows.
        Debug.Assert(Not m_sMenuString Like "*~*")
        Return m_sMenuString
    End Function

    ''' <summary>
    ''' Returns Nothing when no menu text is found. Otherwise the DataSet holds the tblUsers query
    ''' result plus a "Menu" table parsed from the string into the six named columns, and carries
    ''' the user's role in ExtendedProperties("UserRole") for the caller.
    ''' </summary>
    Public Shared Function GetFormMenu(ByVal sUserIdOrRole As String, Optional ByVal bDoCheck As Boolean = False) As DataSet
        Dim dsFormMenu As DataSet = Nothing

        ' This also refreshes this thread's m_sMenuString, which a later parameterless UpdateMenu
        ' would save.
        m_sMenuString = GetMenuString(sUserIdOrRole, bDoCheck)
        If m_sMenuString > "" Then
            Dim sSql As String = "SELECT ID, UserName FROM tblUsers ORDER BY ID"
            dsFormMenu = GetDataSetBySql(sSql)

            Dim dtMenu As DataTable = BuildDataTableByFullString(m_sMenuString, ROWD, "|", "Menu", "Name Visible Enabled Caption Command Parameter")
            dsFormMenu.Tables.Add(dtMenu)

            Dim sUserRole As String = CDb.GetUserRoleByID(sUserIdOrRole)
            dsFormMenu.ExtendedProperties.Add("UserRole", sUserRole)
        End If
        Return dsFormMenu
    End Function

    ''' <summary>
    ''' Inverse of the parsing in GetFormMenu: serialises a menu table back into rows joined by ROWD
    ''' with "|" between fields.
    ''' </summary>
    Public Shared Function GetMenuStringByDataTable(ByVal dtA As DataTable) As String
        Return IxbeVex.MDatasets.GetFullStringByDataTable(dtA, ROWD, "|", "", True)
    End Function

    ''' <summary>
    ''' Saves a menu string under "&lt;id&gt;.Menu". With no string given it saves this thread's
    ''' m_sMenuString, so the caller must have loaded or edited it on the same thread; the refresh
    ''' methods rely on this form.
    ''' </summary>
    Public Shared Sub UpdateMenu(ByVal sUserIdOrRole As String, Optional ByVal sMenuString As String = "")
        If sMenuString = "" Then
            sMenuString = m_sMenuString
        End If

        CDb.WriteDbSetting(sUserIdOrRole & ".Menu", sMenuString)

        Debug.Assert(sMenuString > "")
    End Sub

    ''' <summary>
    ''' Saves an edited menu table. Columns are written in the fixed order Name, Visible, Enabled,
    ''' Caption, Command, Parameter, so the row layout matches what the parsers expect whatever the
    ''' column order in dtMenu. An empty result is not written but still reports "1"; an error jumps
    ''' to L0 and returns its description after a prefix.
    ''' </summary>
    Public Shared Function UpdateMenu(ByVal sUserIdOrRole As String, ByRef dtMenu As DataTable) As String
        On Error GoTo L0
        Dim sMenuString As String

        sMenuString = IxbeVex.MDatasets.GetFullStringByDataTable(dtMenu, ROWD, "|", "Name Visible Enabled Caption Command Parameter", True)
        If sMenuString > "" Then
            ' Keeps this thread's working copy in step with what is stored.
            m_sMenuString = sMenuString

            CDb.WriteDbSetting(sUserIdOrRole & ".Menu", sMenuString)
        End If
        Return "1"
' Reached only through On Error GoTo, because the success path returns above it.
L0:
        Return "ОШИБКА: " & Err.Description
    End Function

    ''' <summary>
    ''' Returns the top menu as a DataSet with a "TopMenu" table of Text, Link and Image columns.
    ''' Rows are split on "~" and fields on "|", so the default gives four rows, each a caption, an
    ''' .aspx page and an image file. With bDefault the stored "TopMenu" setting is ignored. The raw
    ''' string also goes into ExtendedProperties and the session, which needs HttpContext.Current to
    ''' exist.
    ''' </summary>
    Public Shared Function GetTopMenu(Optional ByVal bDefault As Boolean = False) As DataSet
        Dim dsTopMenu As DataSet = Nothing

        Const DEFAULT_TOP_MENU As String = "О программе|About.aspx|TopImg1.jpg~" & _
                                            "О конфигурации|AboutDb.aspx|TopImg2.jpg~" & _
                                            "О компании|AboutUs.aspx|TopImg3.jpg~" & _
                                            "Обратиться|Feedback.aspx|TopImg4.jpg"

        Dim sTopMenu As String
        Dim dtTopMenu As DataTable

        If bDefault Then
            sTopMenu = DEFAULT_TOP_MENU
        Else
            sTopMenu = MyTrim(CDb.ReadDbSetting("TopMenu", DEFAULT_TOP_MENU))
        End If
        ' The tblUsers query only provides the DataSet that the TopMenu table is added to, the
        ' same pattern GetFormMenu uses.
        Dim sSql As String = "SELECT ID, UserName FROM tblUsers ORDER BY ID"
        dsTopMenu = GetDataSetBySql(sSql)

        dtTopMenu = BuildDataTableByFullString(sTopMenu, "~", "|", "TopMenu", "Text Link Image")
        dsTopMenu.Tables.Add(dtTopMenu)

        dsTopMenu.ExtendedProperties.Add("TopMenu", sTopMenu)
        HttpContext.Current.Session("TopMenu") = sTopMenu

        Return dsTopMenu
    End Function

    ''' <summary>
    ''' Saves an edited top menu in the "~"/"|" layout that GetTopMenu reads, with columns forced
    ''' into Text, Link, Image order. Unlike UpdateMenu, an empty result is written too. Returns "1"
    ''' or the prefixed error text.
    ''' </summary>
    Public Shared Function UpdateTopMenu(ByRef dtMenu As DataTable) As String
        On Error GoTo L0
        Dim sMenuString As String

        sMenuString = IxbeVex.MDatasets.GetFullStringByDataTable(dtMenu, "~", "|", "Text Link Image", True)
        CDb.WriteDbSetting("TopMenu", sMenuString)

        Return "1"
L0:
        Return "ОШИБКА: " & Err.Description
    End Function

    ''' <summary>
    ''' Generates the default menu text: a File section, Tables and Reports sections built from the
    ''' open database, Service, Help and a hidden user section. A numeric argument is taken as a
    ''' user ID and its role looked up; any other text is taken as the role name itself. Items are
    ''' named by section prefix plus a running number, and Visible and Enabled are written as "1" or
    ''' "0".
    ''' </summary>
    Public Shared Function GetDefaultMenuString(ByVal sUserIdOrRole As String) As String
        Dim iAdminNo As Integer
        Dim sUserRole As String
        Dim bIsAdmin As Boolean
        Dim sMenuString As String
        Dim sMenuTable As String
        Dim iRow As Integer

        sMenuTable = ""
        sMenuString = ""
        iRow = 0

        If IsNumeric(sUserIdOrRole) Then
            ' Implicit string-to-integer conversion; "12" becomes user ID 12.
            iAdminNo = sUserIdOrRole
            sUserRole = CDb.GetUserRoleByID(iAdminNo)
        Else
            sUserRole = sUserIdOrRole
        End If
        bIsAdmin = sUserRole = "Администратор"
        ' A role name gives no ID, so for the administrator role the administrator's ID is
        ' substituted; the Tables and Reports helpers look the role up again from this ID to
        ' enable their Add and Delete items. For any other role name the ID stays 0.
        If bIsAdmin And iAdminNo = 0 Then iAdminNo = CDb.AdminUserID

        ' Section header rows have no number in the name and leave Command and Parameter empty;
        ' their items follow with the section prefix plus "Items" and a number.
        sMenuString = sMenuString & "mnuFile|1|1|Файл||" & ROWD
        iRow = iRow + 1
        ' iRow is 1 here, so File items run from mnuFileItems1 upward in the order written.
        sMenuString = sMenuString & "mnuFileItems" & iRow & "|1|1|Создать базу данных...|NewDb|" & ROWD
        iRow = iRow + 1
        sMenuString = sMenuString & "mnuFileItems" & iRow & "|1|1|Открыть базу данных...|OpenDb|" & ROWD
        iRow = iRow + 1
        sMenuString = sMenuString & "mnuFileItems" & iRow & "|1|1|Очистить базу данных...|ClearDb|" & ROWD
        iRow = iRow + 1
        ' A caption of "-" marks a separator row.
        sMenuString = sMenuString & "mnuFileItems" & iRow & "|1|1|-||" & ROWD
        iRow = iRow + 1
        sMenuString = sMenuString & "mnuFileItems" & iRow & "|1|1|Создать резервную копию...|BackupDb|" & ROWD
        iRow = iRow + 1
        sMenuString = sMenuString & "mnuFileItems" & iRow & "|1|1|Восстановить резервную копию...|RestoreDb|" & ROWD
        iRow = iRow + 1
        ' CInt(True) is -1 in Visual Basic, so Abs turns the flag into 1 for administrators and 0
        ' otherwise; the same idiom sets each admin-only Enabled field below.
        sMenuString = sMenuString & "mnuFileItems" & iRow & "|1|" & Abs(CInt(bIsAdmin)) & "|Сжать текущую базу данных...|CompactDb|" & ROWD
        iRow = iRow + 1
        sMenuString = sMenuString & "mnuFileItems" & iRow & "|1|1|-||" & ROWD
        iRow = iRow + 1

        sMenuString = sMenuString & "mnuFileItems" & iRow & "|1|1|Импорт...|Import|" & ROWD
        iRow = iRow + 1
        sMenuString = sMenuString & "mnuFileItems" & iRow & "|1|1|-||" & ROWD
        iRow = iRow + 1

        sMenuString = sMenuString & "mnuFileItems" & iRow & "|1|1|Новый экземпляр программы|NewProgramExample|" & ROWD
        iRow = iRow + 1
        sMenuString = sMenuString & "mnuFileItems" & iRow & "|1|1|Смена пользователя...|ChangeUser|" & ROWD
        iRow = iRow + 1
        sMenuString = sMenuString & "mnuFileItems" & iRow & "|1|1|Выход|EndApp|" & ROWD
        iRow = iRow + 1

        ' Each helper writes its own header row and numbering, so iRow is not passed into them.
        sMenuString = sMenuString & GetDefaultTablesMenuString(iAdminNo)
        sMenuString = sMenuString & GetDefaultReportsMenuString(iAdminNo)

        sMenuString = sMenuString & "mnuService|1|1|Сервис||" & ROWD
        ' Numbering restarts at 1 for each section.
        iRow = 1
        ' The Service items depend on sMenuTable: names starting with "Ad" add two analysis-field
        ' commands, "FindResults" adds three update commands, "CompCount", "DocumentsCount" and
        ' "MyDiscs" add scan commands, and each such group closes with a separator.
        If sMenuTable Like "Ad*" Then
            sMenuString = sMenuString & "mnuServiceItems" & iRow & "|1|1|Очистить аналитические поля...|ClearAnalysisFields|" & ROWD
            iRow = iRow + 1
            sMenuString = sMenuString & "mnuServiceItems" & iRow & "|1|1|Заполнить аналитические поля...|FillAnalysisFields|" & ROWD
            iRow = iRow + 1
            sMenuString = sMenuString & "mnuServiceItems" & iRow & "|1|1|-||" & ROWD
            iRow = iRow + 1
        ElseIf sMenuTable = "FindResults" Then
            sMenuString = sMenuString & "mnuServiceItems" & iRow & "|1|1|Заполнить Тексты страниц...|UpdatePageTexts|" & ROWD
            iRow = iRow + 1
            sMenuString = sMenuString & "mnuServiceItems" & iRow & "|1|1|Заполнить Яндекс тИЦ...|UpdateYandexCY|" & ROWD
            iRow = iRow + 1
            sMenuString = sMenuString & "mnuServiceItems" & iRow & "|1|1|Заполнить Google PR...|UpdateGooglePR|" & ROWD
            iRow = iRow + 1
            sMenuString = sMenuString & "mnuServiceItems" & iRow & "|1|1|-||" & ROWD
            iRow = iRow + 1
        End If
        If sMenuTable = "CompCount" Then
            sMenuString = sMenuString & "mnuServiceItems" & iRow & "|1|1|Сканировать компьютеры в сети...|OpenScanNetwork|" & ROWD
            iRow = iRow + 1
            sMenuString = sMenuString & "mnuServiceItems" & iRow & "|1|1|Сканировать папку...|OpenScanPath|" & ROWD
            iRow = iRow + 1
            sMenuString = sMenuString & "mnuServiceItems" & iRow & "|1|1|-||" & ROWD
            iRow = iRow + 1
        End If

        If EqualsAny(sMenuTable, "DocumentsCount", "MyDiscs") Then
            sMenuString = sMenuString & "mnuServiceItems" & iRow & "|1|1|Сканировать " & IIf(sMenuTable = "MyDiscs", "CD...", "папку...") & "|OpenScanPath|" & ROWD
            iRow = iRow + 1
            sMenuString = sMenuString & "mnuServiceItems" & iRow & "|1|1|-||" & ROWD
            iRow = iRow + 1
        End If

        If Not LikesAny(sMenuTable, True, "Ad*", "FindResults", "CookRecepts", "MyDiscs") Then
            ' Mailing stays visible but is disabled for the guest role and enabled for every other
            ' role.
            sMenuString = sMenuString & "mnuServiceItems" & iRow & "|1|" & Abs(CInt(Not (sUserRole = "Гость"))) & "|Рассылка...|Mailing|" & ROWD
            iRow = iRow + 1
        End If
        sMenuString = sMenuString & "mnuServiceItems" & iRow & "|1|1|Поиск дублей...|FindDuplicates|" & ROWD
        iRow = iRow + 1

        ' DeDuplicate is hidden unless sMenuTable starts with "Ad", and enabled only for
        ' administrators.
        sMenuString = sMenuString & "mnuServiceItems" & iRow & "|" & IIf(sMenuTable Like "Ad*", "1", "0") & "|" & Abs(CInt(bIsAdmin)) & "|Удалить дубли...|DeDuplicate|" & ROWD
        iRow = iRow + 1
        If sMenuTable = "FindResults" Then
            sMenuString = sMenuString & "mnuServiceItems" & iRow & "|1|1|Удалить дубли по домену 2 уровня...||" & ROWD
            iRow = iRow + 1
            sMenuString = sMenuString & "mnuServiceItems" & iRow & "|1|1|Удалить дубли по домену 3 уровня...||" & ROWD
            iRow = iRow + 1
        End If

        ' The generic folder scan is added only when none of the scan groups above has already
        ' supplied one.
        If Not LikesAny(sMenuTable, True, "Ad*", "FindResults", "DocumentsCount", "MyDiscs", "CompCount") Then
            sMenuString = sMenuString & "mnuServiceItems" & iRow & "|1|1|Сканировать папку...|OpenScanPath|" & ROWD
            iRow = iRow + 1
        End If

        sMenuString = sMenuString & "mnuServiceItems" & iRow & "|1|" & Abs(CInt(bIsAdmin)) & "|Групповое обновление...|BulkUpdate|" & ROWD
        iRow = iRow + 1
        If Not LikesAny(sMenuTable, True, "Ad*", "FindResults", "CookRecepts") Then
            sMenuString = sMenuString & "mnuServiceItems" & iRow & "|1|" & Abs(CInt(bIsAdmin)) & "|Настройка напоминаний...|RemindRools|" & ROWD
            iRow = iRow + 1
        End If

        sMenuString = sMenuString & "mnuServiceItems" & iRow & "|1|" & Abs(CInt(bIsAdmin)) & "|Настройка меню...|SetMenu|" & ROWD
        iRow = iRow + 1

        If sMenuTable <> "FindResults" Then
            sMenuString = sMenuString & "mnuServiceItems" & iRow & "|1|1|-||" & ROWD
            iRow = iRow + 1
            sMenuString = sMenuString & "mnuServiceItems" & iRow & "|1|1|Папка с документами|OpenDocumentsFolder|" & ROWD
            iRow = iRow + 1
            sMenuString = sMenuString & "mnuServiceItems" & iRow & "|1|1|Папка с шаблонами документов|OpenTemplatesFolder|" & ROWD
            iRow = iRow + 1
        End If

        sMenuString = sMenuString & "mnuServiceItems" & iRow & "|1|1|-||" & ROWD
        iRow = iRow + 1

        sMenuString = sMenuString & "mnuServiceItems" & iRow & "|1|" & Abs(CInt(bIsAdmin)) & "|Глобальные константы...|ShowGlobalConstants|" & ROWD
        iRow = iRow + 1
        sMenuString = sMenuString & "mnuServiceItems" & iRow & "|1|1|Настройки...|Settings|" & ROWD
        iRow = iRow + 1

        sMenuString = sMenuString & "mnuHelp|1|1|Помощь||" & ROWD
        iRow = 1
        sMenuString = sMenuString & "mnuHelpItems" & iRow & "|1|1|Справка|OpenHelp|" & ROWD
        iRow = iRow + 1
        sMenuString = sMenuString & "mnuHelpItems" & iRow & "|1|1|Ввод лицензионного кода...|InputCode|" & ROWD
        iRow = iRow + 1
        sMenuString = sMenuString & "mnuHelpItems" & iRow & "|1|1|Страница программы в Интернет|OpenSite|" & ROWD
        iRow = iRow + 1
        sMenuString = sMenuString & "mnuHelpItems" & iRow & "|1|1|-||" & ROWD
        iRow = iRow + 1
        sMenuString = sMenuString & "mnuHelpItems" & iRow & "|1|1|О программе...|About|" & ROWD
        iRow = iRow + 1

        ' The user section and its three sample items are written hidden and disabled ("0|0");
        ' each uses the OpenFile command with a program or script path in Parameter, and the
        ' script example passes a bracketed field reference.
        sMenuString = sMenuString & "mnuUserMenu|0|0|Дополнительно||" & ROWD

        iRow = 1
        sMenuString = sMenuString & "mnuUserMenuItems" & iRow & "|0|0|Пользовательский пункт 1|OpenFile|C:\WINDOWS\NOTEPAD.EXE" & ROWD
        iRow = iRow + 1
        sMenuString = sMenuString & "mnuUserMenuItems" & iRow & "|0|0|Пользовательский пункт 2|OpenFile|C:\WINDOWS\system32\mspaint.exe" & ROWD
        iRow = iRow + 1
        sMenuString = sMenuString & "mnuUserMenuItems" & iRow & "|0|0|Пользовательский пункт 3|OpenFile|ScriptExample1.vbs /[qdfMain].[ID]" & ROWD
        iRow = iRow + 1

        Return MyTrim(sMenuString)
    End Function

    ''' <summary>
    ''' Same table shape as GetFormMenu but always from the generated default, ignoring stored
    ''' settings, and in a new DataSet without the tblUsers table or the UserRole property. Returns
    ''' Nothing only if the default string is empty.
    ''' </summary>
    Public Shared Function GetDefaultMenuDataSet(ByVal sUserIdOrRole As String) As DataSet
        Dim dsMenu As DataSet = Nothing

        Dim sMenuString As String = GetDefaultMenuString(sUserIdOrRole)
        If sMenuString > "" Then
            dsMenu = New DataSet
            Dim dtMenu As DataTable = BuildDataTableByFullString(sMenuString, ROWD, "|", "Menu", "Name Visible Enabled Caption Command Parameter")
            dsMenu.Tables.Add(dtMenu)
        End If

        Return dsMenu
    End Function

    ''' <summary>
    ''' Brings the stored Tables section in line with the database: adds items for new tables and
    ''' queries, removes duplicate and vanished items, updates changed captions and replaces raw
    ''' names with captions. The section is cut out, edited as text, spliced back between the text
    ''' before the first Tables item and the text from "mnuReports|" on, renumbered and saved, but
    ''' only when some step set bSettings.
    ''' </summary>
    Public Shared Sub RefreshTablesMenu(ByVal sUserIdOrRole As String)
        Dim i As Integer
        Dim sName As String
        Dim bVisible As Boolean
        Dim bEnabled As Boolean
        Dim sCaption As String
        Dim bSettings As Boolean
        Dim j As Integer
        Dim k As Integer
        Dim sCommand As String
        Dim dbTable As String
        Dim sPairTable As String
        Dim sOldItem As String, sNewItem As String
        Dim sAddedItems As String = ""

        Dim aMenu() As String
        ' Loads into the shared m_sMenuString, which the closing UpdateMenu call saves.
        m_sMenuString = GetMenuString(sUserIdOrRole)
        Dim sAfterTables, sBeforeReports, sTablesString As String
        ' Despite its name, sBeforeReports ends up holding only the Tables item rows: the text
        ' from the first "mnuTablesItems" up to the "mnuReports|" header.
        sAfterTables = AfterSubstr(m_sMenuString, "mnuTablesItems", True, 1, False, True, 1)
        sBeforeReports = BeforeSubstr(sAfterTables, "mnuReports|", True, 1, True, True, False)
        ' Searches from the end for a separator row directly followed by the AddTable row; that
        ' tail (separator, Add, Delete and anything after) is set aside in sAddedItems so new
        ' tables go above it. In these patterns "#" matches one digit, the 0/1 flags, and "*" any
        ' text.
        i = GetPatternInRev(sBeforeReports, "mnuTablesItems*|#|#|-||" & ROWD & "mnuTablesItems*|#|#|Добавить таблицу...|AddTable|", True)
        If i = 0 Then 'Это было если сначала идёт разделитель, а последний пункт - Добавить таблицу, а только мешает реальному удалению последнего пункта после разделителя
            ' With no separator in front, the tail starts at the AddTable row itself.
            i = GetPatternInRev(sBeforeReports, "mnuTablesItems*|#|#|*|AddTable|", False)
        End If
        If i > 0 Then
            sAddedItems = Mid(sBeforeReports, i)
            sBeforeReports = MyTrim(Left(sBeforeReports, i - 1))
        End If

        Dim sAfterReports As String
        sAfterReports = AfterSubstr(m_sMenuString, "mnuReports|", True, 1, False, True, 1)

        'Приводим отдельно, чтобы проверять наличие таблицы в меню
        Dim sColsOfTables As String

        ' Space-separated names of the database's tables and queries; the same list later decides
        ' which OpenTable items have gone.
        sColsOfTables = CDb.GetColOfDbTablesAsString(True, True, 0, "tblSettings", "*_*", "", False)
        aMenu = Split(sColsOfTables, " ")
        For i = 0 To UBound(aMenu, 1)
            sName = aMenu(i)
            ' Line breaks become "~" and a final "~" is added so the pattern can demand that the
            ' name ends the row; otherwise table "tblA" would count as present when only "tblAB"
            ' is listed.
            If Not ReplaceCRs(sBeforeReports, "~", True) & "~" Like "*mnuTablesItems*|#|#|*|OpenTable|" & sName & "~*" Then
                sCaption = CDb.GetTableCaption(sName, True)
                sPairTable = CDb.GetPairTable(sName, True)
                ' A query whose paired table already has an item is placed right after that item,
                ' and the table row's visible flag goes from 1 to 0, so the query shows in its
                ' place. The match needs the pair's row to carry the same caption as the query.
                If sName Like "qdf*" And Contains(sBeforeReports, "|OpenTable|" & sPairTable & ROWD, False) Then
                    sOldItem = "|1|1|" & sCaption & "|OpenTable|" & sPairTable & ROWD
                    sNewItem = "|0|1|" & sCaption & "|OpenTable|" & sPairTable & ROWD & "mnuTablesItems|1|1|" & sCaption & "|OpenTable|" & sName & ROWD
                    sBeforeReports = Replace(sBeforeReports, sOldItem, sNewItem)
                    If Not Contains(sBeforeReports, sOldItem, False) Then
                        sOldItem = "|" & sCaption & "|OpenTable|" & sPairTable & ROWD
                        sNewItem = "|" & sCaption & "|OpenTable|" & sPairTable & ROWD & "mnuTablesItems|1|1|" & sCaption & "|OpenTable|" & sName & ROWD
                        sBeforeReports = Replace(sBeforeReports, sOldItem, sNewItem)
                    End If
                Else
                    ' Otherwise the item is appended at the end; its name has no number until
                    ' ReNumberTablesAndReportsMenu runs.
                    sBeforeReports = sBeforeReports & ROWD & "mnuTablesItems|1|1|" & sCaption & "|OpenTable|" & sName
                End If
                bSettings = True
            End If
        Next

        Dim aNewMenu() As String
        aMenu = Split(MyTrim(sBeforeReports), ROWD)
        ' Removes duplicate items for one table: while the parameter ends two rows, rows matching
        ' the hidden (0) pattern are removed first and, if a duplicate still remains, visible
        ' ones. The loop ends when no duplicate is found or after 1000 passes. The rows walked
        ' come from aMenu, split before these removals, so one may already be gone from
        ' sBeforeReports.
        For i = 0 To UBound(aMenu, 1)
            If aMenu(i) > "" Then
                aNewMenu = Split(aMenu(i), "|")
                sName = aNewMenu(0)
                ' The flag text "1" or "0" converts to True or False.
                bVisible = aNewMenu(1)
                bEnabled = aNewMenu(2)
                sCaption = aNewMenu(3)
                sCommand = aNewMenu(4)
                dbTable = aNewMenu(5)

                If dbTable > "" Then
                    j = 0
                    Do
                        If sBeforeReports Like "*|" & dbTable & ROWD & "*|" & dbTable & ROWD & "*" Then
                            sBeforeReports = RemoveLinesByPattern(sBeforeReports, "mnuTablesItems*|0|#|*|OpenTable|" & dbTable, True, ROWD, 1)
                            If sBeforeReports Like "*|" & dbTable & ROWD & "*|" & dbTable & ROWD & "*" Then
                                sBeforeReports = RemoveLinesByPattern(sBeforeReports, "mnuTablesItems*|1|#|*|OpenTable|" & dbTable, True, ROWD, 1)
                            End If
                            bSettings = True
                        Else
                            Exit Do
                        End If
                        j = j + 1
                    Loop While j < 1000
                End If

            End If
        Next

        ' Drops OpenTable items whose table is no longer in the database list and refreshes
        ' captions that changed. Spaces are added around the list so "* name *" matches whole
        ' names only.
        For i = 0 To UBound(aMenu, 1)
            If aMenu(i) > "" Then
                aNewMenu = Split(aMenu(i), "|")
                Debug.Assert(UBound(aNewMenu, 1) = 5)
                sName = aNewMenu(0)
                bVisible = aNewMenu(1)
                bEnabled = aNewMenu(2)
                sCaption = aNewMenu(3)
                sCommand = aNewMenu(4)
                dbTable = aNewMenu(5)

                If sCommand = "OpenTable" Then
                    If Not " " & sColsOfTables & " " Like "* " & dbTable & " *" Then
                        sBeforeReports = RemoveLinesByPattern(sBeforeReports, "mnuTablesItems*|#|#|*|OpenTable|" & dbTable, False, ROWD, -1)
                        bSettings = True
                    Else
                        'Обновляем Подпись, если она изменилась, упорядочиваем по новым подписям при запуске
                        Dim sNewCaption As String = CDb.GetTableCaption(dbTable, True)
                        If sCaption <> sNewCaption And sNewCaption > "" Then
                            aNewMenu(3) = sNewCaption
                            ' Replace swaps the whole old row text, so every identical row
                            ' receives the new caption.
                            sBeforeReports = Replace(sBeforeReports, aMenu(i), Join(aNewMenu, "|"))
                            bSettings = True
                        End If
                    End If
                End If
            End If
        Next
        ' Reattaches the saved tail, or builds a new separator, AddTable and DeleteTable block
        ' enabled only for the administrator role. Its numbers start at the row count plus 2, e.g.
        ' 5 rows (UBound 4) give 6, 7 and 8; renumbering later adjusts them.
        If sAddedItems > "" Then
            sBeforeReports = MyTrim(sBeforeReports) & ROWD & MyTrim(sAddedItems)
        Else
            k = UBound(Split(sBeforeReports, ROWD)) + 2
            bEnabled = CDb.GetUserRoleByID(sUserIdOrRole) = "Администратор"
            sBeforeReports = MyTrim(sBeforeReports) & ROWD & "mnuTablesItems" & k & "|1|1|-||" & ROWD
            k = k + 1
            sBeforeReports = sBeforeReports & "mnuTablesItems" & k & "|1|" & Abs(CInt(bEnabled)) & "|Добавить таблицу...|AddTable|" & ROWD
            k = k + 1
            sBeforeReports = sBeforeReports & "mnuTablesItems" & k & "|1|" & Abs(CInt(bEnabled)) & "|Удалить таблицу...|DeleteTable|" & ROWD
            k = k + 1
        End If

        ' Last pass over the edited rows; these are the rows joined into the final section.
        aMenu = Split(MyTrim(sBeforeReports), ROWD)
        For i = 0 To UBound(aMenu, 1)
            sName = ""
            bVisible = False
            bEnabled = False
            sCaption = ""
            sCommand = ""
            dbTable = ""
            If aMenu(i) > "" Then
                aNewMenu = Split(aMenu(i), "|")
                Debug.Assert(UBound(aNewMenu, 1) = 5)
                sName = aNewMenu(0)
                bVisible = aNewMenu(1)
                bEnabled = aNewMenu(2)
                sCaption = aNewMenu(3)
                sCommand = aNewMenu(4)
                dbTable = aNewMenu(5)

                ' A caption still looking like a raw table or query name (such as "tbl..." or
                ' "qdf...") gets a caption lookup; the row is rebuilt only if a friendlier caption
                ' comes back, rewriting the flags as 1/0.
                If sCaption Like "[qt][db][fl]*" Then
                    sCaption = CDb.GetTableCaption(sCaption, True)
                    If Not sCaption Like "[qt][db][fl]*" Then
                        aMenu(i) = sName & "|" & Abs(CInt(bVisible)) & "|" & Abs(CInt(bEnabled)) & "|" & sCaption & "|" & sCommand & "|" & dbTable
                        bSettings = True
                    End If
                End If
            End If
        Next

        ' Reassembles the menu from the text before the first Tables item (File section and Tables
        ' header), the edited rows and the Reports section onward; renumbering gives inserted
        ' unnumbered rows their numbers before this thread's m_sMenuString is saved.
        If bSettings Then
            sTablesString = Join(aMenu, ROWD)
            m_sMenuString = MyTrim(BeforeSubstr(m_sMenuString, "mnuTablesItems", False, 1, True, True, False)) & ROWD & _
                            MyTrim(sTablesString) & ROWD & _
                            MyTrim(sAfterReports)
            m_sMenuString = ReNumberTablesAndReportsMenu(m_sMenuString)
            UpdateMenu(sUserIdOrRole)
        End If

    End Sub

    ''' <summary>
    ''' Same synchronisation for the Reports section against the stored Report settings: adds
    ''' missing reports, removes ones whose setting is gone, refreshes titles and keeps the
    ''' Add/Delete tail last. It reads m_sMenuString without loading it, so GetMenuString or
    ''' RefreshTablesMenu must have run on this thread first.
    ''' </summary>
    Public Shared Sub RefreshReportsMenu(ByVal sUserIdOrRole As String)
        Dim i As Integer
        Dim sName As String
        Dim bVisible As Boolean
        Dim bEnabled As Boolean
        Dim sCaption As String
        Dim bSettings As Boolean
        Dim sCommand As String
        Dim dbTable As String
        Dim sAddedItems As String = ""

        Dim aMenu() As String

        Dim sAfterTables, sBeforeReports As String
        ' Report rows run from the first "mnuReportsItems" up to the Service header; everything
        ' from "mnuService|" on is reattached unchanged.
        sAfterTables = AfterSubstr(m_sMenuString, "mnuReportsItems", True, 1, False, True, 1)
        sBeforeReports = BeforeSubstr(sAfterTables, "mnuService|", True, 1, True, True, False)

        ' Same tail search as for tables: a separator followed by the AddReport row, or else the
        ' AddReport row alone.
        i = GetPatternInRev(sBeforeReports, "mnuReportsItems*|#|#|-||" & ROWD & _
                                            "mnuReportsItems*|#|#|Добавить отчет...|AddReport|", True)
        If i = 0 Then 'Это было если сначала идёт разделитель, а последний пункт - Добавить отчет, а только мешает реальному удалению последнего пункта после разделителя
            i = GetPatternInRev(sBeforeReports, "mnuReportsItems*|#|#|*|AddReport|", False)
        End If
        If i > 0 Then
            sAddedItems = Mid(sBeforeReports, i)
            sBeforeReports = MyTrim(Left(sBeforeReports, i - 1))
        End If

        Dim sAfterReports As String
        sAfterReports = AfterSubstr(m_sMenuString, "mnuService|", True, 1, False, True, 1)

        Dim sListOfReports As String
        Dim aNewMenu() As String

        ' Setting names such as "Report3", one per stored report; the "~" handling below again
        ' ties each name to the end of its row.
        sListOfReports = GetReportNamesString()
        aMenu = Split(sListOfReports, " ")
        For i = 0 To UBound(aMenu, 1)
            If Not ReplaceCRs(sBeforeReports, "~", True) & "~" Like "*mnuReportsItems*|#|#|*|OpenReport|" & aMenu(i) & "~*" Then
                sBeforeReports = sBeforeReports & ROWD & "mnuReportsItems|1|1|" & GetReportTitleByName(aMenu(i)) & "|OpenReport|" & aMenu(i)
                bSettings = True
            End If
        Next

        aMenu = Split(MyTrim(sBeforeReports), ROWD)
        Dim cReports As Integer
        cReports = UBound(aMenu, 1)
        For i = 0 To cReports
            If aMenu(i) > "" Then
                aNewMenu = Split(aMenu(i), "|")
                sName = aNewMenu(0)
                bVisible = aNewMenu(1)
                bEnabled = aNewMenu(2)
                sCaption = aNewMenu(3)
                sCommand = aNewMenu(4)
                dbTable = aNewMenu(5)

                If sCommand = "OpenReport" Then
                    ' Spaces around the list make the match whole-name only, so a removed
                    ' "Report1" is not kept alive by "Report12".
                    If Not " " & sListOfReports & " " Like "* " & dbTable & " *" Then
                        sBeforeReports = RemoveLinesByPattern(sBeforeReports, "mnuReportsItems*|#|#|*|OpenReport|" & dbTable, False, ROWD, -1)
                        bSettings = True
                    Else
                        'Обновляем Подпись, если она изменилась, упорядочиваем по новым подписям при запуске
                        Dim sNewCaption As String = GetReportTitleByName(dbTable)
                        If sCaption <> sNewCaption And sNewCaption > "" Then
                            aNewMenu(3) = sNewCaption
                            sBeforeReports = Replace(sBeforeReports, aMenu(i), Join(aNewMenu, "|"))
                            bSettings = True
                        End If
                    End If
                End If
            End If
        Next
        If sAddedItems > "" Then
            sBeforeReports = MyTrim(sBeforeReports) & ROWD & MyTrim(sAddedItems)
        Else
            ' New tail numbering starts at the row count plus 2, as in the tables refresh, and is
            ' renumbered before saving.
            cReports = UBound(Split(sBeforeReports, ROWD)) + 2
            bEnabled = CDb.GetUserRoleByID(sUserIdOrRole) = "Администратор"
            sBeforeReports = MyTrim(sBeforeReports) & ROWD & "mnuReportsItems" & cReports & "|1|1|-||" & ROWD
            cReports = cReports + 1
            sBeforeReports = sBeforeReports & "mnuReportsItems" & cReports & "|1|" & Abs(CInt(bEnabled)) & "|Добавить отчет...|AddReport|" & ROWD
            cReports = cReports + 1
            sBeforeReports = sBeforeReports & "mnuReportsItems" & cReports & "|1|" & Abs(CInt(bEnabled)) & "|Удалить отчет...|DeleteReport|" & ROWD
            cReports = cReports + 1
        End If

        If bSettings Then
            m_sMenuString = MyTrim(BeforeSubstr(m_sMenuString, "mnuReportsItems", False, 1, True, True, False)) & ROWD & _
                            MyTrim(sBeforeReports) & ROWD & _
                            MyTrim(sAfterReports)
            m_sMenuString = ReNumberTablesAndReportsMenu(m_sMenuString)
            UpdateMenu(sUserIdOrRole)
        End If

    End Sub

    ''' <summary>
    ''' Copies one user's menu to others. sUserFrom is a user name, and the menu read for it follows
    ''' GetMenuString's fallbacks, so a user with no stored menu passes on the administrator's or
    ''' the default. Targets are names separated by "|", e.g. "userA|userB". Returns "1" after
    ''' copying, or "" when the source name is unknown (ID 0) or no targets are given.
    ''' </summary>
    Public Shared Function CopyMenuToUsers(ByVal sUserFrom As String, ByVal sTargetUsers As String) As String
        Dim aUserTo() As String
        Dim i As Integer
        Dim iUserId As Integer, iUserTo As Integer
        Dim sMenu As String
        Dim sResult As String = ""

        iUserId = CDb.GetUserIdByName(sUserFrom)
        sMenu = GetMenuString(iUserId)
        If iUserId <> 0 And sTargetUsers > "" Then
            aUserTo = Split(sTargetUsers, "|")
            For i = 0 To UBound(aUserTo, 1)
                iUserTo = CDb.GetUserIdByName(aUserTo(i))
                Debug.Assert(iUserTo > 0)
                ' A non-zero Integer is True in this test, so an unknown target name (ID 0) is
                ' skipped.
                If iUserTo Then
                    UpdateMenu(iUserTo, sMenu)
                End If
            Next

            sResult = "1"
        End If

        Return sResult
    End Function

    ''' <summary>
    ''' Builds the Tables header and, when a database is open, one item per listed table and qdf
    ''' query plus separator, AddTable and DeleteTable rows. Rows are collected in a DataTable so
    ''' they can be sorted by caption and renumbered before being written as text.
    ''' </summary>
    Private Shared Function GetDefaultTablesMenuString(ByVal iUserID As Integer) As String
        Dim aVisible() As String
        Dim bIsAdmin As Boolean
        Dim rowTable As DataRow
        Dim dtTables As New DataTable
        Dim iRow As Integer
        Dim dbTable As String
        Dim sMenuTables As String

        sMenuTables = "mnuTables|1|1|Таблицы||" & ROWD
        If CDb.DatabaseIsOpen() Then
            With dtTables
                .Columns.Add("Ordinal", GetType(Integer))     'order of tables
                .Columns.Add("Caption", GetType(String))
                .Columns.Add("DbTable", GetType(String))      'table name in database
                .Columns.Add("Visible", GetType(Integer))
            End With

            Dim sCaption As String
            Dim sColsOfVisibleTables As String = CDb.GetDbTablesLine(True, False, False, True, " ")

            aVisible = Split(sColsOfVisibleTables, " ")
            For iRow = 0 To UBound(aVisible, 1)
                dbTable = aVisible(iRow)
                ' Temporary tables are dropped from the database while building the menu instead
                ' of being listed; "MSys", "~" and underscore names are left out.
                If StartsWithAny(dbTable, "#Tmp", "_Tmp") Then
                    CDb.DropTableOrView(dbTable, False)
                ElseIf Not LikesAny(dbTable, False, "MSys*", "~*", "*_*") Then
                    sCaption = CDb.GetTableCaption(dbTable, True)
                    rowTable = dtTables.NewRow
                    rowTable("Caption") = sCaption
                    rowTable("DbTable") = dbTable
                    ' tblSettings gets an item, but a hidden one.
                    rowTable("Visible") = IIf(dbTable = "tblSettings", 0, 1)
                    dtTables.Rows.Add(rowTable)
                End If
            Next

            Dim sColsOfQueries As String = CDb.GetDbTablesLine(True, True, False, True, " ")
            Dim aQueries() As String
            aQueries = Split(sColsOfQueries, " ")
            For iRow = 0 To UBound(aQueries, 1)
                dbTable = aQueries(iRow)
                If dbTable Like "qdf*" Then
                    If Not LikesAny(dbTable, False, "MSys*", "~*", "*_*") Then
                        sCaption = CDb.GetTableCaption(dbTable, True)
                        ' A query hides the table row with the same caption, so only the query is
                        ' shown under that caption.
                        FindRecordAndSetValue(dtTables, "Caption", sCaption, "Visible", 0, False)

                        rowTable = dtTables.NewRow
                        rowTable("Caption") = sCaption
                        rowTable("DbTable") = dbTable
                        rowTable("Visible") = IIf(dbTable = "tblMain", 0, 1)
                        dtTables.Rows.Add(rowTable)
                    End If
                End If
            Next

            ' Sorting by caption, then DbTable descending, puts a "tbl" row before a "qdf" row of
            ' equal caption.
            dtTables.DefaultView.Sort = "Caption ASC, DbTable DESC"
            ReNumberDataTable(dtTables, "Ordinal")

            'Переносим settings и базы данных пользователей в конец списка
            FindRecordAndSetValue(dtTables, "DbTable", "tblUsers", "Ordinal", dtTables.Rows.Count + 1, False)
            FindRecordAndSetValue(dtTables, "DbTable", "tblUpdatesHistory", "Ordinal", dtTables.Rows.Count + 2, False)
            FindRecordAndSetValue(dtTables, "DbTable", "tblSettings", "Ordinal", dtTables.Rows.Count + 3, False)

            ' Re-sorting by Ordinal applies the moved values, placing the three system tables
            ' after all others before the final numbering.
            dtTables.DefaultView.Sort = "Ordinal ASC"
            ReNumberDataTable(dtTables, "Ordinal")
            For iRow = 0 To dtTables.DefaultView.Count - 1
                sMenuTables = sMenuTables & "mnuTablesItems" & iRow + 1 & "|" & _
                                            MyAbs(dtTables.DefaultView(iRow).Item("Visible")) & _
                                            "|1|" & dtTables.DefaultView(iRow).Item("Caption") & "|OpenTable|" & dtTables.DefaultView(iRow).Item("DbTable") & ROWD
            Next
            ' After the loop iRow equals the row count, so the separator gets that count plus 1;
            ' with 3 tables the separator, Add and Delete items are numbered 4, 5 and 6.
            iRow = iRow + 1

            bIsAdmin = CDb.GetUserRoleByID(iUserID) = "Администратор"
            sMenuTables = sMenuTables & "mnuTablesItems" & iRow & "|1|1|-||" & ROWD
            iRow = iRow + 1
            sMenuTables = sMenuTables & "mnuTablesItems" & iRow & "|1|" & MyAbs(bIsAdmin) & "|Добавить таблицу...|AddTable|" & ROWD
            iRow = iRow + 1
            sMenuTables = sMenuTables & "mnuTablesItems" & iRow & "|1|" & MyAbs(bIsAdmin) & "|Удалить таблицу...|DeleteTable|" & ROWD
            iRow = iRow + 1
        End If

        Return sMenuTables
    End Function

    ''' <summary>
    ''' Builds the Reports header and, when a database is open, one item per "ReportN" setting plus
    ''' separator, AddReport and DeleteReport rows. The header is visible unless sMenuTable starts
    ''' with "Ad" or equals "FindResults"; Like without wildcards compares the whole text.
    ''' </summary>
    Private Shared Function GetDefaultReportsMenuString(ByVal iUserID As Integer) As String
        Dim sMenuReports As String = ""
        Dim sMenuTable As String = ""
        Dim bIsAdmin As Boolean

        sMenuReports = sMenuReports & "mnuReports|" & _
                       Abs(CInt(Not (sMenuTable Like "Ad*" Or sMenuTable Like "FindResults"))) & _
                       "|1|Отчеты||" & ROWD
        Dim dtReports As DataTable
        Dim sSql As String
        Dim iRow As Integer
        Dim sReportTitle As String

        iRow = 1
        If CDb.DatabaseIsOpen() Then
            Dim sReportName As String
            ' Rows named "Report" plus a digit 1-9 and any further text, sorted numerically by the
            ' text from the seventh character on, so "Report10" follows "Report9".
            sSql = "SELECT * FROM tblSettings WHERE SettingName LIKE 'Report[1-9]%' ORDER BY VAL(MID(SettingName, 7))"

            dtReports = GetDataTableBySql(sSql)
            If DataTableIsOpen(dtReports) Then
                For iRow = 0 To dtReports.Rows.Count - 1
                    sReportTitle = dtReports.Rows(iRow)("SettingValue")

                    Dim dicReportSettings As Dictionary(Of String, String)
                    ' Each setting value is XML whose txtReportTitle element gives the caption;
                    ' the dictionary lookup needs that key to be present.
                    dicReportSettings = GetDictionaryByXml(sReportTitle)

                    sReportTitle = dicReportSettings("txtReportTitle")
                    sReportName = dtReports.Rows(iRow)("SettingName")

                    ' Items are numbered from the loop index, so the first report is
                    ' mnuReportsItems0. After the loop iRow equals the report count, e.g. two
                    ' reports give items 0 and 1 and separator 2; if the query result is not open,
                    ' iRow stays 1.
                    sMenuReports = sMenuReports & "mnuReportsItems" & iRow & "|1|1|" & sReportTitle & _
                                                                                        "|OpenReport|" & sReportName & ROWD
                Next
            End If
            bIsAdmin = CDb.GetUserRoleByID(iUserID) = "Администратор"
            sMenuReports = sMenuReports & "mnuReportsItems" & iRow & "|1|1|-||" & ROWD
            iRow = iRow + 1
            sMenuReports = sMenuReports & "mnuReportsItems" & iRow & "|1|" & Abs(CInt(bIsAdmin)) & "|Добавить отчет...|AddReport|" & ROWD
            iRow = iRow + 1

            sMenuReports = sMenuReports & "mnuReportsItems" & iRow & "|1|" & Abs(CInt(bIsAdmin)) & "|Удалить отчет...|DeleteReport|" & ROWD
            iRow = iRow + 1
        End If

        Return sMenuReports
    End Function

    ''' <summary>
    ''' Parses the menu into rows, has ReNumberDataTable renumber Name values with the Tables and
    ''' then the Reports item prefix, and serialises the table back. This is what gives rows added
    ''' without a number their final names.
    ''' </summary>
    Private Shared Function ReNumberTablesAndReportsMenu(ByVal sMenuString As String) As String
        If sMenuString = "" Then
            Return ""
        End If

        Dim dTable As DataTable
        dTable = IxbeVex.MDatasets.GetDataTableByFullString(sMenuString, ROWD, "|", "Name Visible Enabled Caption Command Parameter", "")

        IxbeVex.MDatasets.ReNumberDataTable(dTable, "Name", "mnuTablesItems")
        IxbeVex.MDatasets.ReNumberDataTable(dTable, "Name", "mnuReportsItems")

        Return GetMenuStringByDataTable(dTable)
    End Function

    Private Shared Function GetReportNamesString() As String
        Dim dTable As DataTable
        Dim iRow As Integer
        Dim sReturn As String = ""

        ' Ordering by the suffix padded to two characters sorts correctly up to two digits:
        ' "Report3" gives "03" and sorts before "Report12" with "12". Column 0 of each row is
        ' taken as the name.
        Dim sSql As String = "SELECT * FROM tblSettings WHERE SettingName LIKE 'Report[1-9]%' ORDER BY RIGHT('0' + MID(SettingName, 7), 2)"
        dTable = GetDataTableBySql(sSql)
        For iRow = 0 To dTable.Rows.Count - 1
            sReturn = IIf(sReturn > "", sReturn & " ", "") & dTable.Rows(iRow).Item(0)
        Next

        Return sReturn
    End Function

    Private Shared Function GetReportTitleByName(ByVal sReportName As String) As String
        Dim sReportTitle As String

        ' Empty when the setting is missing; otherwise the text between the txtReportTitle tags of
        ' the stored XML.
        sReportTitle = CDb.ReadDbSetting(sReportName, "")
        If sReportTitle > "" Then
            sReportTitle = AfterAndBeforeSubstr(sReportTitle, "<txtReportTitle>", "</txtReportTitle>", True, False, False, True, 1, "")
        End If
        Return sReportTitle
    End Function

    ''' <summary>
    ''' Same tail split as in RefreshTablesMenu, packaged: returns the Tables item rows without the
    ''' separator/AddTable tail and hands the tail back in sExtraItems_out. Errors are ignored and
    ''' leave the strings as far as they got.
    ''' </summary>
    Private Shared Function ExtractTablesMenu(ByVal sMenuString As String, Optional ByRef sExtraItems_out As String = "") As String
        On Error Resume Next
        sExtraItems_out = ""

        Dim i As Integer, sExtraItems As String = ""
        Dim sTablesMenu As String
        sTablesMenu = AfterSubstr(sMenuString, "mnuTablesItems", True, 1, False, True, 1)
        Debug.Assert(sTablesMenu > "")

        sTablesMenu = BeforeSubstr(sTablesMenu, "mnuReports|", True, 1, True, True, False)
        Debug.Assert(sTablesMenu > "")

        i = GetPatternInRev(sTablesMenu, "mnuTablesItems*|#|#|-||" & ROWD & _
                                         "mnuTablesItems*|#|#|Добавить таблицу...|AddTable|", True)
        If i = 0 Then 'Это было если сначала идёт разделитель, а последний пункт - Добавить таблицу, а только мешает реальному удалению последнего пункта после разделителя
            Debug.Assert(Day(Now()) = 26)
            i = GetPatternInRev(sTablesMenu, "mnuTablesItems*|#|#|*|AddTable|", False)
            Debug.Assert(i > 0)
        End If
        If i > 0 Then
            sExtraItems = Mid(sTablesMenu, i)
            sTablesMenu = MyTrim(Left(sTablesMenu, i - 1))
        End If

        ExtractTablesMenu = sTablesMenu
        sExtraItems_out = sExtraItems 'Часть меню, где раздел-р - более реальная граница
    End Function

    ''' <summary>
    ''' Runs one or more ";"-separated SQL statements from a command parameter. An empty or "?"
    ''' parameter returns an explanatory message instead. Each statement is tidied and has
    ''' angle-bracket bookmarks and subqueries replaced by values before it runs; a "MsgBox(...)"
    ''' pseudo-statement is parsed rather than executed. The first error is returned as text;
    ''' otherwise the last result is returned.
    ''' </summary>
    Public Shared Function ExecuteSQL(Optional ByVal sParameter As String = "",
                                      Optional ByVal oMyGrid As Object = Nothing,
                                      Optional ByRef iAffected_out As Integer = 0,
                                      Optional ByRef sCalledFrom As String = "") As Object

        On Error Resume Next
        iAffected_out = 0

        Dim sError As String
        Dim iOperation As Integer
        Dim bExecute As Boolean
        Dim enumMsgStyle As MsgBoxStyle
        Dim vResult As Object = Nothing

        Dim sMessage As String
        Dim iAffectedRecords As Integer

        sError = ""
        If sParameter = "" Or sParameter = "?" Then
            Return "Не задана команда SQL для выполнения функции ExecuteSQL."
        End If

        ' Accepts forms like "SQL:=DELETE FROM t": the prefix and a leading "=" are dropped,
        ' leaving "DELETE FROM t".
        If sParameter Like "SQL:*" Then
            sParameter = Trim(Mid(sParameter, 5))
            sParameter = Trim(RemoveStartSubstr(sParameter, "="))
        End If

        sParameter = MyTrim(sParameter)
        sParameter = Trim(RemoveAllStartSubstrs(sParameter, False, "SQL:", "FORMULA:"))

        Dim asSqlCommands() As String
        asSqlCommands = MySplitSqlCommands(sParameter, ";")
        Dim sSql As String

        For iOperation = 0 To UBound(asSqlCommands, 1)
            sSql = ""
            sMessage = ""
            enumMsgStyle = 0
            bExecute = False

            sSql = asSqlCommands(iOperation)
            sSql = ArrangeSql(sSql, False, True, True, "", "")

            sSql = ReplaceSomethingInAngles(sSql, Nothing, 0, "", "1", True, True, True)
            sSql = ReplaceSubqueriesWithValues(sSql, "NULL", "ExecuteSQL")

            ' The message's last character chooses the style: "?" asks Yes/No, "!" warns and
            ' anything else informs; quotes around the text are removed first.
            If StartsWith(sSql, "MsgBox(", False) Then
                sMessage = RemoveStartSubstr(sSql, "MsgBox(")
                sMessage = RemoveEndSubstr(sMessage, ")", False, True)
                If IsInQuotesOrInApostrophes(sMessage, False) Then
                    sMessage = RemoveQuotes(sMessage, False, False)
                End If
                If sMessage > "" Then
                    If EndsWith(sMessage, "?", False) Then
                        enumMsgStyle = MsgBoxStyle.YesNo Or MsgBoxStyle.Question
                    ElseIf EndsWith(sMessage, "!", False) Then
                        enumMsgStyle = MsgBoxStyle.Exclamation
                    Else
                        enumMsgStyle = MsgBoxStyle.Information
                    End If
                End If
            Else
                If Likes(sSql, "INSERT INTO * VALUES *", False) Then
                    bExecute = True
                Else
                    bExecute = True
                End If

                If bExecute Then
                    ' Errors come back in sError rather than being raised; a non-empty one is
                    ' returned at once, so later statements do not run. iAffected_out keeps the
                    ' latest positive affected-row count.
                    vResult = ExecSqlQuery(sSql, Nothing, Nothing, iAffectedRecords, False, "", False, sError)
                    If sError > "" Then
                        Return sError
                    End If
                    If iAffectedRecords > 0 Then
                        iAffected_out = iAffectedRecords
                    End If
                End If
            End If
        Next iOperation

        Return vResult
    End Function

    ''' <summary>
    ''' Runs a stored procedure named in the parameter through CVBScript.ExecuteProcedure. With no
    ''' name it shows a localised warning and returns Nothing. A "Name:=value" form is reduced to
    ''' the part after ":=", e.g. "Procedure:=spClean" runs "spClean".
    ''' </summary>
    Public Shared Function ExecuteProcedure(ByVal oParameter As Object) As Object
        On Error Resume Next

        Dim sParameter As String = oParameter
        Dim sProcedure As String
        Dim sMessage As String

        If sParameter = "" Or sParameter = "?" Then
            sMessage = ReadLocalString("", "Do not specify the name of the stored procedure.", "Не задано имя хранимой процедуры.", Nothing, True, False)
            sProcedure = "ExecuteProcedure " & g_sCommandWord
            MsgBox(sMessage, MsgBoxStyle.Exclamation, sProcedure)
            Return Nothing
        End If

        If Contains(sParameter, ":=", False) Then
            sParameter = Trim(AfterSubstr(sParameter, ":=", False, 1, False, False, 1))
        End If

        Return CVBScript.ExecuteProcedure(sParameter, "")
    End Function

    ''' <summary>
    ''' Creates a document from a template for the given rows. Parameters come as named
    ''' "Key:=value;" pairs, as a comma-separated positional list filled by FillParamsByLine, or as
    ''' a bare template path. The output name comes from a file formula, folders come from the
    ''' session and option flags are resolved. Only the .rtf extension produces a document here, via
    ''' DoExportToRtf, whose text is returned; other cases return "".
    ''' </summary>
    Public Shared Function DocumentByTemplate(Optional ByVal sParams As String = "",
                                              Optional ByVal bPrint As Boolean = False,
                                              Optional ByVal sOperation As String = "",
                                              Optional ByVal sDbTable As String = "",
                                              Optional ByVal sID As String = "",
                                              Optional ByRef dtA As DataTable = Nothing,
                                              Optional ByVal iRow As Integer = 0,
                                              Optional ByVal sCalledFrom As String = "") As String
        On Error Resume Next

        Dim sTemplate As String, sFile As String
        Dim bEachRecord As Boolean
        Dim bAllRecords As Boolean
        Dim bShowMessagesInStatus As Boolean
        Dim bNewPageBefore As Boolean
        Dim bAutoFit As Boolean
        Dim bOpenAfter As Boolean

        Dim sTableFieldHeaders As String
        Dim sTableFieldFooters As String
        Dim sSaveFileNameInField As String

        Dim sNewPageBefore As String
        Dim sAllRecords As String
        Dim sEachRecord As String
        Dim sAutoFit As String

        Dim sPrintEmptyTables As String
        Dim sInformInStatus As String
        Dim sFileFormula As String

        Dim sExt As String
        Dim sTemplateDef As String
        Dim sDocumentsFolder As String
        Dim sTemplatesFolder As String
        Dim sMessage As String
        Dim sUserID As String
        Dim sDbFieldPrefix As String
        Dim sOpenAfter As String
        Dim iNumOfParams As Integer

        sTemplate = ""
        sFileFormula = ""
        sMessage = ""
        sFile = ""
        sSaveFileNameInField = ""
        sTableFieldHeaders = ""
        sTableFieldFooters = ""
        sPrintEmptyTables = ""
        sOpenAfter = ""
        sAllRecords = ""
        sNewPageBefore = ""
        sUserID = ""
        sAutoFit = ""
        sInformInStatus = ""
        DocumentByTemplate = ""
        sEachRecord = ""
        sDbFieldPrefix = "DocumentByTemplate"

        sDocumentsFolder = HttpContext.Current.Session("DocumentsFolder")
        sTemplatesFolder = HttpContext.Current.Session("TemplatesFolder")

        If Trim(sParams) = "" Then
            Return ""
        End If

        If sParams = "?" Then
            Return ""
        End If

        ' Reminders and triggers never open the result; otherwise it opens unless it is printed,
        ' and an OpenAfter parameter can override either.
        If sOperation = "Remind" Then
            bOpenAfter = False
        ElseIf sOperation = "Trigger" Then
            bOpenAfter = False
        Else
            bOpenAfter = Not bPrint
        End If

        ' With no table passed, one is built from the session's "MainTableRow", so the document
        ' uses the current main-table row.
        If dtA Is Nothing Then
            dtA = New DataTable

            AddColumnsByDataRow(dtA, HttpContext.Current.Session("MainTableRow"), True, sUserID) 'Вместо Global
        Else
            Debug.Assert(True Or dtA.Rows.Count > 0)
        End If

        If Not dtA Is Nothing Then
            ' dtA's TableName wins over the sDbTable argument; it is used later in the FileFormula
            ' setting key and passed to the export.
            If sDbTable <> dtA.TableName Then
                Debug.Assert(sDbTable = "" Or Day(Now()) = 8)
                'В таблице есть своё имя, которое нужно задавать при копировании
                sDbTable = dtA.TableName
            End If
            iNumOfParams = SubstringCount(sParams, ",")

            ConsiderIIfSwitch(sParams, dtA)

            ' Named form: the Template value, else the text before the first comma. A bracketed
            ' template ending in "];" is cut there and the trailing ";" removed.
            If Contains(sParams, ":=", False) Then
                sTemplate = ReadParamFromLine(sParams, "Template", ":=", ";", "", False)
                If sTemplate = "" Then
                    sTemplate = BeforeSubstr(sParams, ",", False, 1, True, True, False)
                    If StartsWith(sTemplate, "[", False) And Contains(sTemplate, "];", False) Then
                        sTemplate = RemoveEndSubstr(BeforeSubstr(sTemplate, "];", False, 1, True, True, True), ";", False, True)
                    End If
                End If
            Else

                ' Positional form, recognised by a quote-comma sequence between items.
                ' FillParamsByLine assigns values in the order of its arguments, and each
                ' non-empty flag is converted with CBoolPS.
                If ContainsAny(sParams, True, """, """, """, ") Then
                    iNumOfParams = SubstringCount(sParams, ",")
                    Debug.Assert(iNumOfParams >= 1)

                    FillParamsByLine(sParams, sTemplate, sFileFormula,
                                     sTableFieldHeaders, sTableFieldFooters,
                                     sAllRecords, sNewPageBefore, sEachRecord,
                                     sAutoFit, sInformInStatus, sSaveFileNameInField,
                                     sOpenAfter, "", True)
                    If sAllRecords > "" Then
                        bAllRecords = CBoolPS(sAllRecords)
                    End If
                    If sNewPageBefore > "" Then
                        bNewPageBefore = CBoolPS(sNewPageBefore)
                    End If
                    If sEachRecord > "" Then
                        bEachRecord = CBoolPS(sEachRecord)
                    End If
                    If sAutoFit > "" Then
                        bAutoFit = CBoolPS(sAutoFit)
                    End If
                    If sInformInStatus > "" Then
                        bShowMessagesInStatus = CBoolPS(sInformInStatus)
                    Else
                        Debug.Assert(Day(Now()) = 7)
                    End If
                    If sOpenAfter > "" Then
                        bOpenAfter = CBoolPS(sOpenAfter)
                    End If
                ElseIf Contains(sParams, ", ", False) Then
                    iNumOfParams = SubstringCount(sParams, ", ")
                    Debug.Assert(iNumOfParams >= 1)

                    FillParamsByLine(sParams, sTemplate, sFileFormula,
                                     sTableFieldHeaders, sTableFieldFooters,
                                     sAllRecords, sNewPageBefore, sEachRecord,
                                     sAutoFit, sInformInStatus, sSaveFileNameInField,
                                     sOpenAfter, "", True)

                    If sAllRecords > "" Then
                        bAllRecords = CBoolPS(sAllRecords)
                    End If
                    If sNewPageBefore > "" Then
                        bNewPageBefore = CBoolPS(sNewPageBefore)
                    End If
                    If sEachRecord > "" Then
                        bEachRecord = CBoolPS(sEachRecord)
                    End If
                    If sAutoFit > "" Then
                        bAutoFit = CBoolPS(sAutoFit)
                    End If
                    If sInformInStatus > "" Then
                        bShowMessagesInStatus = CBoolPS(sInformInStatus)
                    End If
                    If sOpenAfter > "" Then
                        bOpenAfter = CBoolPS(sOpenAfter)
                    End If
                ElseIf LikesAny(sParams, True, "*.???", "*.????") Then
                    sTemplate = sParams
                Else
                    sTemplate = sParams
                End If
            End If

            sTemplate = RemoveQuotes(sTemplate, False, False)
            ' A template written as a formula, a SELECT or an angle-bracket expression has its
            ' bookmarks replaced, so the template path itself can be computed.
            If StartsWithAny(sTemplate, "FORMULA:", "SELECT ", "(SELECT ", "<") Then
                sTemplate = Trim(RemoveStartSubstr(sTemplate, "FORMULA:"))
                sTemplate = RemoveParentheses(sTemplate, "(", ")")
                sTemplate = ReplaceSomethingInAngles(sTemplate, Nothing, 0, "", "1", True, True, True)
                IsExpression(sTemplate)
            ElseIf ContainsBookmarksInAngles(sTemplate, "<", ">", False, True) Then
                sTemplate = RemoveParentheses(sTemplate, "(", ")")
                sTemplate = ReplaceSomethingInAngles(sTemplate, Nothing, 0, "", "1", True, True, True)
                IsExpression(sTemplate)
            End If

            ' Lowercased text after the template's last dot, compared below against values such as
            ' ".rtf"; GetDocTypeKey maps it to the key used in the FileFormula setting name.
            sExt = LCase(AfterSubstrRev(sTemplate, ".", False, False, True, -1))
            sTemplateDef = GetDocTypeKey(sExt, "")

            Dim sFirstField As String

            sFirstField = GetFirstField(dtA, True, False, True)

            ' File formula sources in order: the positional list, a FileFormula:= parameter, the
            ' setting "<table>.ExportTo<key>.FileFormula", then a default of "ID", the first
            ' field's value, an underscore, a timestamp and the extension.
            If sFileFormula = "" Then
                sFileFormula = ReadParamFromLine(sParams, "FileFormula", ":=", ";", "", False)
                If sFileFormula = "" Then
                    sFileFormula = CDb.ReadDbSetting(sDbTable & ".ExportTo" & sTemplateDef & ".FileFormula", "", Nothing, Nothing, True, False, False)
                    If sFileFormula = "" Then
                        sFileFormula = "'ID' & [" & sFirstField & "] & '_' & Format(Now, 'yyyy-MM-dd hh_mm_ss') & '" & sExt & "'"
                    End If
                End If

            End If
            sFileFormula = RemoveQuotes(sFileFormula, False, False)
            If sFile = "" Then
                ' A formula needs the record ID, read from row iRow when not given, and an
                ' existing documents folder; without the folder nothing is produced and "" is
                ' returned. Square-bracket field references are converted to angle form and filled
                ' from row iRow before BuildFileNameByFormula composes the final name.
                If IsExpression(sFileFormula) Then
                    If sID = "" Then
                        sID = GetFieldValue(dtA, "ID", -1, "", "", False, Nothing, False, False, "", False, "", False, iRow)
                    End If
                    If MyFolderExists(sDocumentsFolder, True, False, False) Then
                        Debug.Assert(True)
                    Else
                        Return ""
                    End If
                    Debug.Assert(dtA.Rows.Count > 0)

                    sFile = sFileFormula

                    If ContainsBookmarksInBrackets(sFile, False) Then
                        Debug.Assert(sID > "" AndAlso dtA.Rows.Count >= 0)
                        sFile = ReplaceSomethingInAngles(ReplaceBracketsForAngles(sFile), dtA, iRow, "", "1", True, True, True)
                    End If

                    sFile = BuildFileNameByFormula(sFile, sDocumentsFolder, sDbTable, "", sID, sExt)

                Else
                    sFile = sFileFormula
                End If
            End If
            sFile = RemoveQuotation(sFile)

            ' A bare file name is placed in the session's documents folder; a bare template name
            ' below is likewise joined to the templates folder.
            If IsShortFileName(sFile) Then
                sFile = BuildPath(sDocumentsFolder, sFile)
            End If
            Debug.Assert(GetFileExtention(sFile, False) > "")

            If IsShortFileName(sTemplate) Then
                sTemplate = BuildPath(sTemplatesFolder, sTemplate)
            End If

            ' Options the positional list did not set are read as named parameters;
            ' TableFieldHeaders, TableFieldFooters and DoNotPrintEmptyTables default to "1", while
            ' the flags default to false.
            If sSaveFileNameInField = "" Then
                sSaveFileNameInField = BeforeNearestSubstr(AfterAndBeforeSubstr(sParams, "SaveFileNameInField:=", ";", True, False, False, False, 1, ""), True, ";", ",", " ")
            End If
            If sTableFieldHeaders = "" Then
                sTableFieldHeaders = ReadParamFromLine(sParams, "TableFieldHeaders", ":=", ";", "1", False)
            End If
            If sTableFieldFooters = "" Then
                sTableFieldFooters = ReadParamFromLine(sParams, "TableFieldFooters", ":=", ";", "1", False)
            End If
            If sPrintEmptyTables = "" Then
                sPrintEmptyTables = ReadParamFromLine(sParams, "DoNotPrintEmptyTables", ":=", ";", "1", False)
            End If

            If sNewPageBefore = "" Then
                bNewPageBefore = CBoolPS(ReadParamFromLine(sParams, "NewPageBefore", ":=", ";", "", False))
            End If
            If sAllRecords = "" Then
                bAllRecords = CBoolPS(ReadParamFromLine(sParams, "AllRecords", ":=", ";", "", False))
            End If
            If sEachRecord = "" Then
                bEachRecord = CBoolPS(ReadParamFromLine(sParams, "EachRecord", ":=", ";", "", False))
            End If

            If sInformInStatus = "" Then
                bShowMessagesInStatus = CBoolPS(ReadParamFromLine(sParams, "InformInStatus", ":=", ";", "", False))
            End If

            If sOpenAfter = "" Then
                sOpenAfter = ReadParamFromLine(sParams, "OpenAfter", ":=", ";", "", False)
                If sOpenAfter > "" Then
                    ' Quotes, apostrophes and "#" are stripped before conversion, so a quoted
                    ' value still sets the flag.
                    sOpenAfter = CStr(MyAbs(CBoolPS(RemoveSurround(sOpenAfter, """", "'", "#"))))
                    bOpenAfter = CBoolPS(sOpenAfter)
                End If
            End If

            If Trim(sExt) = "" Then
                sExt = GetFileExtention(sFile, True)
            End If

            ' The extension chooses extra options: .xls and .htm only read further flags, while
            ' .rtf exports using the full template path, the ID, and header and footer switches
            ' taken as Val(...) <> 0.
            If sExt = ".doc" Or sExt = ".docx" Then
            ElseIf sExt = ".xls" Or sExt = ".xlsx" Then
                bAutoFit = CBoolPS(ReadParamFromLine(sParams, "AutoFit", ":=", ";", "", False))
                If sInformInStatus = "" Then
                    bShowMessagesInStatus = CBoolPS(ReadParamFromLine(sParams, "InformInStatus", ":=", ";", "", False))
                End If
            ElseIf sExt = ".htm" Or sExt = ".html" Then
                bEachRecord = CBoolPS(ReadParamFromLine(sParams, "EachRecord", ":=", ";", "1", False))
            ElseIf sExt = ".rtf" Then
                sUserID = CDb.UserID
                Debug.Assert(IsFullPath(sTemplate))
                DocumentByTemplate = DoExportToRtf(sUserID, sDbTable, sID, sTemplate, sFile, Val(sTableFieldHeaders) <> 0, Val(sTableFieldFooters) <> 0,
                                        bPrint, sSaveFileNameInField, bEachRecord, sMessage, sCalledFrom & " " & sDbFieldPrefix, "")
            End If

            ' Export failures come back as text starting with the error prefix and are handed to
            ' the caller unchanged.
            If DocumentByTemplate Like "ОШИБКА*" Then
                Return DocumentByTemplate
            End If
        End If
        Return DocumentByTemplate
    End Function

    ''' <summary>
    ''' Redirects the current response to an address passed as a string, after replacing any angle
    ''' or bracket bookmarks in it. Any other argument type, or an empty address, does nothing. The
    ''' second Redirect argument ends the response.
    ''' </summary>
    Public Sub OpenSite(Optional ByVal mnuItem As Object = Nothing)
        On Error Resume Next

        Dim sSiteAddress As String = ""

        Dim sType As String = TypeName(mnuItem)
        If sType = "String" Then
            sSiteAddress = mnuItem
            Debug.Assert(sSiteAddress > "")
            If ContainsBookmarksInAngles(sSiteAddress, "<", ">", False, True) Then
                sSiteAddress = ReplaceBookmarksInUrl(sSiteAddress)

            ElseIf ContainsBookmarksInBrackets(sSiteAddress, False) Then
                sSiteAddress = ReplaceBookmarksInUrl(sSiteAddress)
            End If
        End If

        If sSiteAddress > "" Then
            HttpContext.Current.Response.Redirect(sSiteAddress, True)
        End If
    End Sub

    'HTTP_REQUEST - Метод GET для запроса веб-страницы и получение ответного тела HTML
    Public Function GoToUrl(Optional ByVal vUrl As Object = "",
                            Optional ByVal bSilent As Boolean = False) As String
        On Error Resume Next
        Dim sResult As String, sUrl As String

        Dim objXMLHTTP As Object
        ' Synchronous GET through the COM XMLHTTP object (third Open argument False); bookmarks in
        ' the URL are filled first. Under On Error Resume Next a failure leaves sResult unset, so
        ' the caller gets Nothing instead of an exception.
        objXMLHTTP = CreateObject("Microsoft.XMLHTTP", "")

        sUrl = vUrl
        sUrl = ReplaceBookmarksInUrl(sUrl)

        objXMLHTTP.Open("GET", sUrl, False)
        objXMLHTTP.send()

        sResult = objXMLHTTP.responseText

        Return sResult

    End Function

    Public Function DoHttpGet(Optional ByVal vUrl As Object = "",
                              Optional ByVal bSilent As Boolean = False) As String
        ' Alias of GoToUrl with the same arguments.
        Return GoToUrl(vUrl, bSilent)
    End Function


    ''' <summary>
    ''' Posts Params as the request body through ServerXMLHTTP and returns the response text; an
    ''' empty URL returns "" at once. Extra arguments are header name and value pairs.
    ''' </summary>
    Public Function DoHttpPost(ByVal Url As Object,
                               ByVal Params As Object,
                               ParamArray HeaderAndValuePairs() As Object) As String
        On Error Resume Next
        If CStr(Url) = "" Then
            Return ""
        End If
        Dim n As Integer, sHeader As String, sValue As String, sResult As String
        Dim sUrl As String, sParams As String
        sUrl = Url
        sParams = Params

        Dim objXMLHTTP As Object
        objXMLHTTP = CreateObject("MSXML2.ServerXMLHTTP", "")
        ' Headers are taken in pairs 0/1, 2/3 and so on; with three extra arguments UBound is 2,
        ' so only the first pair is set and the odd one is ignored. No extra arguments give UBound
        ' -1 and no headers.
        objXMLHTTP.Open("POST", sUrl, "false")
        ' Pass the values into the object.
        For n = 0 To UBound(HeaderAndValuePairs, 1) - 1 Step 2
            sHeader = ""
            sValue = ""
            sHeader = HeaderAndValuePairs(n)
            sValue = HeaderAndValuePairs(n + 1)
            objXMLHTTP.setRequestHeader(sHeader, sValue)
        Next n

        objXMLHTTP.send(sParams)

        sResult = objXMLHTTP.responseText
        Return sResult
    End Function


    ''' <summary>
    ''' Fetches a URL by GET. When only the first argument is given, FillParamsByLine splits it into
    ''' URL, mapping file and target table. Bookmarks in "&lt;" or "[" form are replaced, and text
    ''' that is not a URL returns "". Without a mapping the response text is returned as is.
    ''' </summary>
    Public Function GoToUrlAndImportXml(Optional ByVal vUrl As Object = Nothing,
                                        Optional ByVal vMappingFile As Object = "",
                                        Optional ByVal vTargetTable As Object = "",
                                        Optional ByRef sRootElement_out As String = "") As String
        On Error Resume Next
        sRootElement_out = ""

        Dim sResult As String, sUrl As String, sMapping As String
        Dim bRootElement As Boolean
        Dim sRootElement As String
        Dim sTargetTable As String

        sRootElement = ""
        sUrl = vUrl
        sMapping = vMappingFile
        sTargetTable = vTargetTable

        If CStr(vUrl) > "" And sMapping = "" And sTargetTable = "" Then
            FillParamsByLine(CStr(vUrl), sUrl, sMapping, sTargetTable)
        End If

        Dim objXMLHTTP As Object
        objXMLHTTP = CreateObject("Microsoft.XMLHTTP", "")
        If sUrl = "" Then
            sUrl = CStr(vUrl)
        End If

        If ContainsAny(sUrl, True, "<", "[") Then
            sUrl = ReplaceBookmarksInUrl(sUrl)
        End If

        If Not IsUrl(sUrl, False, False) Then
            Return ""
        End If
        objXMLHTTP.Open("GET", sUrl, False)

        objXMLHTTP.send()

        sResult = objXMLHTTP.responseText

        If sMapping = "" Then 'only get is here
            Return sResult
        End If

        If bRootElement Then
            If sRootElement > "" Then
                If sRootElement Like "[tq][bd][lf]*" Then
                    Debug.Assert(sTargetTable = sRootElement Or sTargetTable = "")
                    If sTargetTable = "" Then
                        sTargetTable = sRootElement
                    End If
                End If
            End If
        Else
            Debug.Assert(Day(Now()) = 25)
            Exit Function
        End If

        Return sResult
    End Function

    Public Shared Function GoToRecordInSubTable(Optional ByVal sParameters As String = "",
                                                Optional ByVal sSomeParam2 As String = "",
                                                Optional ByVal sSql_out As String = "") As Boolean
        On Error Resume Next
        sSql_out = ""
    End Function

    ''' <summary>
    ''' Runs a named web request: CDb.GetWebRequestInfo supplies its ID and URL, the response is
    ''' fetched, and the tblWebRequestsResults rows for that ID let DoSearchTextInfo collect tag
    ''' values into dicTags. When form filling applies, each "MyBox" control is filled from dicTags
    ''' by its DataField, or failing that by its caption. The response is returned; an error goes to
    ''' ErrorHandler and the function returns Nothing.
    ''' </summary>
    Public Function DoWebRequest(ByVal sRequestName As String, Optional ByVal vFillForm As Object = Nothing) As String
        On Error GoTo L0

        Dim sUrl As String, sResult As String

        Dim sSql As String
        Dim dtResults As DataTable
        Dim iRequestID As Integer
        Dim iFound As Integer

        Dim dicTags As Dictionary(Of String, String)
        Dim frmName As String
        Dim oForm As Object
        Dim bFillForm As Boolean
        Dim bFillFormByRequest As Boolean
        Dim cFilledFields As Integer

        sUrl = ""

        dtResults = Nothing
        dicTags = Nothing

        If Not vFillForm Is Nothing Then
            bFillForm = CBoolPS(vFillForm)
        End If

        If sRequestName > "" Then
            CDb.GetWebRequestInfo(sRequestName, iRequestID, sUrl, bFillFormByRequest)
        Else
            Return ""
        End If

        sResult = DoHttpRequest(sUrl)
        Debug.Assert(Len(sResult) > 0)

        If sResult > "" Then

            If Not DataTableIsOpen(dtResults) Then
                sSql = "SELECT * FROM tblWebRequestsResults WHERE RequestID = " & iRequestID
                dtResults = MDatasets.MyOpenDataTable(sSql)
            End If
            If DataTableIsOpen(dtResults) Then
                iFound = DoSearchTextInfo(sResult, dtResults, dicTags)
            End If
            Debug.Assert(dicTags.Count >= 0)

            If bFillForm Then
                If frmName = "frmDetails" Then

                    Debug.Assert(dicTags.Count > 0 Or Day(Now()) = 4)

                    Dim ctlVariable As Object

                    Dim sType As String, sFieldName As String, sCaption As String
                    For Each ctlVariable In oForm.Controls
                        sType = ""
                        sFieldName = ""
                        sCaption = ""

                        sType = TypeName(ctlVariable)
                        If sType = "MyBox" Then
                            sFieldName = ctlVariable.DataField
                            sCaption = ctlVariable.Caption
                            If dicTags.ContainsKey(sFieldName) Then
                                ctlVariable.Value = dicTags(sFieldName)
                                cFilledFields = cFilledFields + 1
                            Else
                                If dicTags.ContainsKey(sCaption) Then
                                    ctlVariable.Value = dicTags(sCaption)
                                    cFilledFields = cFilledFields + 1
                                End If
                            End If
                        End If
                    Next ctlVariable

                End If
                Debug.Assert(cFilledFields > 0 Or Day(Now()) = 4)
            End If
        End If

        Return sResult
L0:
        ErrorHandler("DoWebRequest", "", "", 0, "")
    End Function

    ''' <summary>
    ''' Delegates to CDb; only the name is passed on.
    ''' </summary>
    Public Function GetGlobalConstant(Optional ByVal vName As Object = "", Optional ByVal vDefault As Object = Nothing) As Object
        Return CDb.GetGlobalConstant(vName)
    End Function

    ''' <summary>
    ''' Sets a global constant either from (name, value) or from one "name, value" string split at
    ''' the first ", " with quotes removed, e.g. "Rate, 5" sets Rate to 5. Nothing is written when
    ''' there is no value and no ", ", or when a value comes with an empty name. The function
    ''' returns Nothing.
    ''' </summary>
    Public Function SetGlobalConstant(Optional ByVal vName As Object = "", Optional ByVal vValue As Object = Nothing) As Object
        On Error Resume Next
        Dim sName As String
        sName = vName

        Dim bCommaValue As Boolean
        If IsNothing(vValue) Then
            If Contains(sName, ", ", False) Then
                vValue = RemoveQuotation(AfterSubstr(sName, ", ", False, 1, False, False, 1))
                sName = RemoveQuotation(BeforeSubstr(sName, ", ", False, 1, True, True, False))
                bCommaValue = True
            End If
        Else
            bCommaValue = sName > ""
        End If

        If bCommaValue Then
            CDb.SetGlobalConstant(sName, vValue)
        End If
    End Function


    ''' <summary>
    ''' Reads the value of "Param:=" from a parameter line such as "Template:=a.rtf;
    ''' FileFormula:=x". Quoted values end at the closing quote; unquoted ones end at the end
    ''' delimiter or before a following parameter. Returns sDefault when the key is missing or its
    ''' value is empty.
    ''' </summary>
    Private Shared Function ReadParamFromLine(ByVal sLine As String,
                                              ByVal sParam As String,
                                              Optional ByVal sStartDelim As String = ":=",
                                              Optional ByVal sEndDelim As String = ";",
                                              Optional ByVal sDefault As String = "",
                                              Optional ByVal bRemoveOuterQuotes As Boolean = False) As Object
        On Error Resume Next

        Dim i As Integer, j As Integer
        Dim sRemnant As String, sEndingField As String

        sRemnant = ""

        If Contains(sLine, sParam & sStartDelim, False, i) Then
            sRemnant = Mid(sLine, i)

            sRemnant = AfterSubstr(sRemnant, sParam & sStartDelim, False, 1, False, False, 1)
            ' When another ":=" follows, the text is cut before it and the trailing name of that
            ' next parameter plus separators are stripped: "a.rtf, FileFormula:=x" becomes
            ' "a.rtf".
            If Contains(sRemnant, sStartDelim, False, j) Then
                If sStartDelim = ":=" Then
                    'Удаляем для поля параметр ", Length: = 50"
                    sRemnant = Left(sRemnant, j - 1)

                    sEndingField = GetEndingFieldInExp(sRemnant, False)
                    sRemnant = Trim(RemoveAllEndSubstrs(sRemnant, False, sEndingField, ",", ";"))
                End If
            End If

            If StartsWith(sRemnant, """", False) Then
                sRemnant = BeforeSubstr(Mid(sRemnant, 2), """", False, 1, True, True, False)
            ElseIf StartsWith(sRemnant, "'", False) And Not ContainsAny(sRemnant, True, " & ", " + ") Then
                sRemnant = BeforeSubstr(Mid(sRemnant, 2), "'", False, 1, True, True, False)
            Else
                If Contains(sRemnant, ":=", False) Then
                    sRemnant = BeforeSubstr(sRemnant, ":=", False, 1, True, True, False)
                    sRemnant = BeforeSubstrRev(sRemnant, ";", False, False)
                Else

                    ' Plain value: stop at the end delimiter, or failing that before a quote-comma
                    ' sequence.
                    i = InStr(1, sRemnant, sEndDelim)
                    If i > 0 Then
                        sRemnant = Left(sRemnant, i - 1)
                    Else
                        sRemnant = BeforeAnySubstr(sRemnant, True, """, """, """,""")
                    End If
                End If
            End If
        End If

        If IsInQuotes(sRemnant, True, False) And bRemoveOuterQuotes Then
            sRemnant = RemoveQuotes(sRemnant, False, False)
        End If

        ' The default applies only to an empty result, so a value that is present, such as "0", is
        ' kept.
        If sRemnant = "" And sDefault > "" Then
            sRemnant = sDefault
        End If

        Return sRemnant
    End Function


End Class
