' Service jobs through CService1 on the demo database (admin has ID 1).
Public Class DataJobsATests

    ' A second user, "operator" with ID 2, registered by the admin.
    Private Shared Sub RegisterOperator()
        ' The row that the registration form returns is filled in by column name, so the form must
        ' carry UserName, UserPassword and UserRole columns; the admin's ID "1" is passed as the
        ' acting user.
        Dim ds As DataSet = CymeVia.CService1.GetFormRegistration("1", "tblUsers")
        ds.Tables(0).Rows(0)("UserName") = "operator"
        ds.Tables(0).Rows(0)("UserPassword") = "operator"
        ds.Tables(0).Rows(0)("UserRole") = "Пользователь"
        ' RegisterUser answers "1" when the user is saved. The tests then find this user as ID 2
        ' and by the name operator.
        Assert.Equal("1", CymeVia.CService1.RegisterUser(ds, "1"))
    End Sub

    ''' <summary>
    ''' DataRowCollection is not generic, so Cast makes the rows a sequence that Assert.Contains and
    ''' LINQ Select and Single can take.
    ''' </summary>
    Private Shared Function Rows(ByVal dt As DataTable) As IEnumerable(Of DataRow)
        Return dt.Rows.Cast(Of DataRow)()
    End Function

    <Fact>
    Public Sub MenuIsSavedCopiedToAUserAndTheTopMenuKept()
        ' Each test starts on its own temp copy of the app folder, after the shared connection and
        ' the cached table outline of the last start are dropped, so edits made by other tests
        ' don't carry over.
        ServiceHost.StartNew()
        RegisterOperator()
        Dim dtMenu As DataTable = CymeVia.CService1.GetFormMenu("1").Tables("Menu")
        Assert.Contains(Rows(dtMenu), Function(r) r("Command") = "BulkUpdate")
        ' Row 1 is hidden in the admin's saved menu. The default menu read below is built apart
        ' from it, so it still shows "1".
        dtMenu.Rows(1)("Visible") = "0"
        Assert.Equal("1", CymeVia.CService1.UpdateMenu("1", dtMenu))
        ' The saved string holds the NewDb item with 0 in the field after its name, where the
        ' default menu has 1.
        Assert.Contains("mnuFileItems1|0|1|Создать базу данных...|NewDb|", CymeVia.CService1.GetMenuString("1"))
        Assert.Equal("1", CymeVia.CService1.GetDefaultMenuDataSet("1").Tables("Menu").Rows(1)("Visible"))
        ' Built for the administrator's role name, the admin items are enabled.
        Assert.Equal("1", CymeVia.CService1.GetDefaultMenuDataSet("Администратор").Tables("Menu").Select("Command = 'AddTable'")(0)("Enabled"))

        ' Users are named here, but the copy is stored as setting "2.Menu", keyed by the target's
        ' ID, and it equals the admin's menu string.
        Assert.Equal("1", CymeVia.CService1.CopyMenuToUsers("admin", "operator"))
        Assert.Equal(CymeVia.CService1.GetMenuString("1"), CymeVia.CService1.ReadDbSetting("2.Menu", ""))
        ' An unknown source user gives an empty string, not an error.
        Assert.Equal("", CymeVia.CService1.CopyMenuToUsers("nobody", "operator"))

        ' False reads the saved top menu and True reads the default, so the default keeps its
        ' first caption after the update.
        Dim dtTop As DataTable = CymeVia.CService1.GetTopMenu(False).Tables("TopMenu")
        dtTop.Rows(0)("Text") = "Программа"
        Assert.Equal("1", CymeVia.CService1.UpdateTopMenu(dtTop))
        Assert.Equal("Программа", CymeVia.CService1.GetTopMenu(False).Tables("TopMenu").Rows(0)("Text"))
        Assert.Equal("О программе", CymeVia.CService1.GetTopMenu(True).Tables("TopMenu").Rows(0)("Text"))
    End Sub

    <Fact>
    Public Sub ToolbarIsSavedAndCopiedToAUser()
        ServiceHost.StartNew()
        RegisterOperator()
        Dim ds As DataSet = CymeVia.CService1.GetFormToolbar("1", "tblClients")
        ' Contains rather than equality, so an entry may carry more text around the table name.
        Assert.Contains(Rows(ds.Tables("DbTables")), Function(r) CStr(r("DbTable")).Contains("tblClients"))
        Dim dtToolbar As DataTable = ds.Tables("Toolbar")
        dtToolbar.Rows(0)("Caption") = "НОВАЯ"
        ' The toolbar is saved per user and per table, so user 1's tblClients toolbar changes
        ' while the default still starts with "ДОБАВИТЬ".
        Assert.Equal("1", CymeVia.CService1.UpdateToolbar("1", "tblClients", dtToolbar))
        Assert.Equal("НОВАЯ", CymeVia.CService1.GetFormToolbar("1", "tblClients").Tables("Toolbar").Rows(0)("Caption"))
        Assert.Equal("ДОБАВИТЬ", CymeVia.CService1.GetDefaultToolbar("1", "tblClients").Tables("Toolbar").Rows(0)("Caption"))

        ' The copy is made by user names and then read back by the target's ID, 2.
        Assert.Equal("1", CymeVia.CService1.CopyToolbarToUsers("admin", "tblClients", "operator"))
        Assert.Equal("НОВАЯ", CymeVia.CService1.GetFormToolbar("2", "tblClients").Tables("Toolbar").Rows(0)("Caption"))
        Assert.Equal("", CymeVia.CService1.CopyToolbarToUsers("nobody", "tblClients", "operator"))
    End Sub

    <Fact>
    Public Sub NewDatabaseCopiesTheStructureAndClearsTheChosenTables()
        ' The app folder is kept because the new database files are made inside it.
        Dim sApp As String = ServiceHost.StartNew()
        Dim ds As DataSet = CymeVia.CService1.GetFormNewDb("1", sApp)
        ' The proposed name is the next free one: NewDb1.mdb here, and NewDb2.mdb once NewDb1.mdb
        ' exists.
        Assert.Equal("NewDb1.mdb", ds.ExtendedProperties("NewDbFile"))
        Assert.Contains(Rows(ds.Tables("DbTables")), Function(r) r("DbTable") = "tblClients")

        Assert.Equal("Новая база данных ""NewDb1.mdb"" успешно создана.", CymeVia.CService1.CreateAccessDb("1", "NewDb1.mdb", "tblClients", False))
        ' Backslashes, as MDb expects in file paths.
        Dim sNewDb As String = IO.Path.Combine(sApp, "NewDb1.mdb").Replace("/", "\"), sError As String = ""
        ' tblClients was chosen, so it is emptied. tblUsers was not chosen, so it keeps its single
        ' admin row.
        Assert.Equal(0, CInt(MDb.DbExecSqlQuery("SELECT COUNT(*) FROM tblClients", , , , sError, sNewDb)))
        Assert.Equal(1, CInt(MDb.DbExecSqlQuery("SELECT COUNT(*) FROM tblUsers", , , , sError, sNewDb)))
        Assert.Equal("NewDb2.mdb", CymeVia.CService1.GetFormNewDb("1", sApp).ExtendedProperties("NewDbFile"))
        ' Made anew: each table with its rows (the chosen ones emptied), then each view.
        CymeVia.CService1.ExecSqlQuery("CREATE VIEW qdfBigOrders AS SELECT ID, OrderName FROM tblOrders WHERE Amount > 90")
        Assert.Equal("Новая база данных ""NewDb2.mdb"" успешно создана.", CymeVia.CService1.CreateAccessDb("1", "NewDb2.mdb", "tblOrderItems", True))
        sNewDb = sNewDb.Replace("NewDb1", "NewDb2")
        Assert.Equal(0, CInt(MDb.DbExecSqlQuery("SELECT COUNT(*) FROM tblOrderItems", , , , sError, sNewDb)))
        ' This time only tblOrderItems was chosen, so tblClients keeps all 7 rows, and the view,
        ' created after the tables, finds 2 orders over 90 in the copied tblOrders.
        Assert.Equal(7, CInt(MDb.DbExecSqlQuery("SELECT COUNT(*) FROM tblClients", , , , sError, sNewDb)))
        Assert.Equal(2, CInt(MDb.DbExecSqlQuery("SELECT COUNT(*) FROM qdfBigOrders", , , , sError, sNewDb)))

        ' An empty file name is answered with a message, not an exception.
        Assert.Equal("Имя файла для целевой БД не задан.", CymeVia.CService1.CreateAccessDb("1", "", "", False))
    End Sub

    <Fact>
    Public Sub DuplicatesAreFoundByOneOrTwoFieldsAndDeleted()
        ServiceHost.StartNew()
        Dim ds As DataSet = CymeVia.CService1.GetFormDeDuplicate("1")
        ' Fields are offered and chosen by caption (Клиент, Город), not by column name, with
        ' captions joined by semicolons.
        Assert.Contains(Rows(ds.Tables("DbTables")), Function(r) r("DbTable") = "tblClients" AndAlso CStr(r("FieldCaptions")).Contains("Клиент;Город"))

        ' "Вектор" three times: listed whole, or only the two later records.
        ds = CymeVia.CService1.DoDeDuplicate("1", "tblClients", "Клиент", "", "Find", True, 0)
        ' True lists the whole group of three. False lists only the records after the first, so
        ' the first phone, ending 0001, is left out.
        Assert.Equal(3, ds.Tables("Duplicates").Rows.Count)
        ds = CymeVia.CService1.DoDeDuplicate("1", "tblClients", "Клиент", "", "Find", False, 0)
        Assert.Equal({"+7 487 1110002", "+7 495 1110003"}, Rows(ds.Tables("Duplicates")).Select(Function(r) CStr(r("Phone"))).ToArray())
        Assert.Equal("Найдено дублей: 2", ds.ExtendedProperties("Message"))

        ' With the city: one pair in Москва; its later record deleted by its row.
        ds = CymeVia.CService1.DoDeDuplicate("1", "tblClients", "Клиент", "Город", "Delete", False, 0)
        ' With both fields only the Москва pair matches. Its later record is deleted, and the
        ' recount finds none left.
        Assert.Equal("Удалено записей: 1. Найдено дублей: 0", ds.ExtendedProperties("Message"))
        ' With the client field alone, one "Вектор" duplicate remains after the Москва delete.
        ' DeleteAll removes it, leaving only the first record, checked next.
        ds = CymeVia.CService1.DoDeDuplicate("1", "tblClients", "Клиент", "", "DeleteAll", True, 0)
        Assert.Equal("Удалено записей: 1. Найдено дублей: 0", ds.ExtendedProperties("Message"))
        Assert.Equal("+7 495 1110001", CymeVia.CService1.GetDataTableBySql("SELECT Phone FROM tblClients WHERE ClientName = 'ООО ""Вектор""'", "1").Rows.Cast(Of DataRow).Single()("Phone"))

        ' An unknown table is reported in the Message property, not thrown.
        ds = CymeVia.CService1.DoDeDuplicate("1", "tblNone", "Клиент", "", "Find", True, 0)
        Assert.Equal("ОШИБКА: Таблица 'tblNone' не найдена.", ds.ExtendedProperties("Message"))
    End Sub

    <Fact>
    Public Sub BulkUpdateSetsAppendsAndAddsRecords()
        ServiceHost.StartNew()
        ' Fields gives the captions. Update and Where come back as tables to fill with caption,
        ' operation and value rows.
        Dim ds As DataSet = CymeVia.CService1.GetFormBulkUpdate("1", "tblClients")
        Assert.Contains(Rows(ds.Tables("Fields")), Function(r) r("FieldCaption") = "Город")
        Dim dtUpdate As DataTable = ds.Tables("Update"), dtWhere As DataTable = ds.Tables("Where")

        dtUpdate.Rows.Add("Город", "Присвоить", "Рязань")
        dtWhere.Rows.Add("Клиент", "=", "ООО ""Вектор""")
        ' The Where row and the SQL both narrow the set: of the three "Вектор" records, the two in
        ' Москва are set to Рязань.
        Assert.Equal("Обновлено записей: 2", CymeVia.CService1.DoBulkUpdate("1", "tblClients", "Update", 0, dtUpdate, dtWhere, "SELECT * FROM tblClients WHERE City = 'Москва'"))
        ' "Добавить" appends the value to the text, so the same two records become "Рязань-2".
        dtUpdate.Rows(0)("Op") = "Добавить"
        dtUpdate.Rows(0)("Value") = "-2"
        Assert.Equal("Обновлено записей: 2", CymeVia.CService1.DoBulkUpdate("1", "tblClients", "Update", 0, dtUpdate, dtWhere, "SELECT * FROM tblClients WHERE City = 'Рязань'"))
        dtUpdate.Rows(0)("Value") = "Рязань"
        ' Add mode needs no Where or SQL and inserts 3 new records with City Рязань. These are the
        ' only Рязань rows, since the earlier two are now "Рязань-2".
        Assert.Equal("Добавлено записей: 3", CymeVia.CService1.DoBulkUpdate("1", "tblClients", "Add", 3, dtUpdate, Nothing, ""))
        Assert.Equal(3, CymeVia.CService1.GetDataTableBySql("SELECT * FROM tblClients WHERE City = 'Рязань'", "1").Rows.Count)
        Assert.Equal(2, CymeVia.CService1.GetDataTableBySql("SELECT * FROM tblClients WHERE City = 'Рязань-2'", "1").Rows.Count)

        ' An unknown table is reported as a returned message.
        Assert.Equal("ОШИБКА: Таблица 'tblNone' не найдена.", CymeVia.CService1.DoBulkUpdate("1", "tblNone", "Update", 0, dtUpdate, dtWhere, ""))
    End Sub

    <Fact>
    Public Sub SettingsAreWrittenReadAndAppliedToTheSession()
        ServiceHost.StartNew()
        Dim dtSettings As DataTable = CymeVia.CService1.GetFormSettings("1").Tables("Settings")
        ' Single fails if WebPageSize is missing or listed twice.
        Dim drPageSize As DataRow = Rows(dtSettings).Single(Function(r) r("SettingName") = "WebPageSize")
        Assert.Equal("20", drPageSize("SettingValue"))
        drPageSize("SettingValue") = "50"
        Assert.Equal("Настройки успешно сохранены", CymeVia.CService1.UpdateSettings("1", "admin", dtSettings))
        Assert.Equal("50", CymeVia.CService1.ReadDbSetting("WebPageSize", "20"))
        ' Saving also puts the page size into the session as a number, not as text.
        Assert.Equal(50, System.Web.HttpContext.Current.Session("WebPageSize"))

        CymeVia.CService1.WriteDbSetting("Theme", "Blue", "")
        ' Pairs are "name|value", separated by "~". Theme is overwritten and Font is added.
        CymeVia.CService1.WriteDbSettings("Theme|Green~Font|Arial", "1")
        Assert.Equal("Green", CymeVia.CService1.ReadDbSetting("Theme", ""))
        Assert.Equal("Arial", CymeVia.CService1.ReadDbSetting("Font", ""))
        Assert.Equal("нет", CymeVia.CService1.ReadDbSetting("Missing", "нет"))
        ' An empty value deletes the setting row, as the count below shows.
        CymeVia.CService1.WriteDbSetting("Font", "", "")
        Assert.Equal(0, CymeVia.CService1.GetDataTableBySql("SELECT * FROM tblSettings WHERE SettingName = 'Font'", "1").Rows.Count)

        Assert.Equal("ОШИБКА: Пользователь 'nobody' не найден.", CymeVia.CService1.UpdateSettings("1", "nobody", dtSettings))
    End Sub

    <Fact>
    Public Sub PermissionsOfAUserAreSavedAndShown()
        ServiceHost.StartNew()
        RegisterOperator()
        ' Field rules are "table|field|permission" joined by "~". Record rules add an operator and
        ' a value before the permission.
        Assert.Equal("Настройки успешно сохранены", CymeVia.CService1.UpdatePermissions("1", "operator", "tblClients|Phone|NO~tblClients|Amount|RO", "tblClients|City|=|Тула|RO"))
        Dim ds As DataSet = CymeVia.CService1.GetFormPermissions("2")
        Assert.Equal("operator", ds.ExtendedProperties("SettingsUser"))
        ' The fields come back in the order they were saved.
        Assert.Equal({"Phone|NO", "Amount|RO"}, Rows(ds.Tables("FieldsPermissions")).Select(Function(r) r("Field") & "|" & r("Permission")).ToArray())
        Assert.Equal("Тула", ds.Tables("RecordsPermissions").Rows(0)("Value"))
        Assert.Equal(0, CymeVia.CService1.GetFormPermissions("1").Tables("FieldsPermissions").Rows.Count)
        ' With permissions by roles, a role's own settings are shown.
        CymeVia.CService1.ExecSqlQuery("INSERT INTO tblSettings (SettingName, SettingValue) VALUES ('Оператор.FieldsPermissions', 'tblClients|City|RO')")
        ' With this flag set, GetFormPermissions takes its argument as a role name and reads
        ' "<role>.FieldsPermissions". The flag is cleared afterwards because the session stays in
        ' use by later calls.
        System.Web.HttpContext.Current.Session("PermissionsByRoles") = True
        Assert.Equal("City", CymeVia.CService1.GetFormPermissions("Оператор").Tables("FieldsPermissions").Rows(0)("Field"))
        System.Web.HttpContext.Current.Session("PermissionsByRoles") = False

        Assert.Equal("ОШИБКА: Пользователь 'nobody' не найден.", CymeVia.CService1.UpdatePermissions("1", "nobody", "", ""))
    End Sub

    <Fact>
    Public Sub GlobalConstantsAreSavedAndTheDefaultsComeBackWhenEmpty()
        ServiceHost.StartNew()
        ' GetGrobalConstants is spelled as it stands in the service.
        Dim dtConstants As DataTable = CymeVia.CService1.GetGrobalConstants("1").Tables("Constants")
        dtConstants.Rows(0)("ConstantValue") = "ООО ""Тест"""
        dtConstants.Rows.Add("НАШ_САЙТ", "test.example")
        ' The result is reported through the Message property of the returned DataSet.
        Assert.Equal("Глобальные константы сохранены", CymeVia.CService1.UpdateGlobalConstants("1", dtConstants).ExtendedProperties("Message"))
        Dim dtSaved As DataTable = CymeVia.CService1.GetGrobalConstants("1").Tables("Constants")
        Assert.Equal("ООО ""Тест""", dtSaved.Rows(0)("ConstantValue"))
        Assert.Contains(Rows(dtSaved), Function(r) r("ConstantName") = "НАШ_САЙТ" AndAlso r("ConstantValue") = "test.example")
        ' A value starting with "FORMULA:" is evaluated when read, so 2*3 comes back as "6".
        dtConstants.Rows.Add("ИТОГО", "FORMULA: 2*3")
        CymeVia.CService1.UpdateGlobalConstants("1", dtConstants)
        Assert.Equal("6", CymeVia.CDb.GetGlobalConstant("ИТОГО"))

        ' Saving an empty table brings back the default constants, the first of them ООО "Пример".
        dtConstants.Rows.Clear()
        CymeVia.CService1.UpdateGlobalConstants("1", dtConstants)
        Assert.Equal("ООО ""Пример""", CymeVia.CService1.GetGrobalConstants("1").Tables("Constants").Rows(0)("ConstantValue"))
    End Sub

End Class
