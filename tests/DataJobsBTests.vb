' The data jobs through CService1 on the demo database (tblOrders with its
' sub table tblOrderItems, tblCustomers), each with more than one item and once with a harmless
' mistake that the code checks for.
Public Class DataJobsBTests

    ' The session as a sign-in leaves it for the demo administrator (ID 1).
    Private Shared Function StartAsAdmin() As String
        ' Each test calls this first and then expects the sample rows unchanged (tblOrders IDs
        ' 1;2;3), so the order matters: the old connection is closed, the structure variables are
        ' cleared, and only then is the host started again.
        CymeVia.CService1.CloseDb() ' the connection of an earlier start would stay open on its database
        CymeVia.CService1.ClearStructureVariables()
        ' The returned folder is the application root, and FilesAndFolders writes files under its
        ' Documents folder. The session below is filled only after StartNew, because
        ' HttpContext.Current and its session are the ones that exist at that point.
        Dim sAppFolder As String = ServiceHost.StartNew()
        With System.Web.HttpContext.Current.Session
            .Item("UserID") = 1
            .Item("UserName") = "admin"
            .Item("UserRole") = "Администратор"
            .Item("UserIdOrRole") = "1"
        End With
        Return sAppFolder
    End Function

    ''' <summary>
    ''' Gives the first column of the first row. An empty result makes Rows(0) throw, so use it only
    ''' where a row is certain.
    ''' </summary>
    Private Shared Function Scalar(ByVal sSql As String) As Object
        Return CymeVia.CService1.GetDataTableBySql(sSql, "1").Rows(0)(0)
    End Function

    ''' <summary>
    ''' Joins one column over all rows with ";", so IDs 1 and 2 give "1;2". CStr throws on a DBNull
    ''' value.
    ''' </summary>
    Private Shared Function Names(ByVal dt As DataTable, ByVal sColumn As String) As String
        Return String.Join(";", dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(sColumn))))
    End Function

    <Fact>
    Public Sub TablesAndViews()
        StartAsAdmin()
        ' A new caption on the first menu change: each table stays once in the menu.
        Dim dtClients As DataTable = CymeVia.CService1.GetFormTableProp("1", "tblClients").Tables("TableProps")
        dtClients.Rows(0)("TableCaption") = "Наши клиенты"
        Assert.Equal("1", CymeVia.CService1.UpdateTableProperties("1", dtClients))
        ' Splitting the menu string on this entry gives two parts only when the entry occurs
        ' exactly once, so a duplicate menu line would make the length 3.
        Assert.Equal(2, Split(CymeVia.CService1.GetMenuString("1"), "|OpenTable|tblEmailAccounts").Length)
        ' The form proposes the next free generic table name, checked here before any table is
        ' created.
        Assert.Equal("tblNewTable1", CymeVia.CService1.GetFormAddTable("1").ExtendedProperties("NewDbTable"))
        ' The field list is a "~"-separated set of Name|Caption|Type entries, three fields here,
        ' and success comes back as a message, not "1".
        Assert.Equal("Таблица успешно создана и добавлена в меню 'Таблицы'", CymeVia.CService1.CreateTableOrView("1", "tblGoods", "Товары", "ID|ID|Числовой~GoodName|Товар|Текстовый~Price|Цена|Числовой дробный", ""))
        CymeVia.CService1.ExecSqlQuery("INSERT INTO tblGoods (GoodName, Price) VALUES ('Стол', 10.5)")
        CymeVia.CService1.ExecSqlQuery("INSERT INTO tblGoods (GoodName, Price) VALUES ('Стул', 3)")
        ' ID was given no value in either insert but reads 1;2, so it is filled automatically from
        ' 1.
        Assert.Equal("1;2", Names(CymeVia.CService1.GetDataTableBySql("SELECT ID FROM tblGoods ORDER BY ID", "1"), "ID"))
        ' With an empty field list and SQL as the last argument, a view is made. Price > 5 keeps
        ' the 10.5 row and drops the 3 row, so only one name comes back.
        CymeVia.CService1.CreateTableOrView("1", "qdfGoods", "Дорогие товары", "", "SELECT ID, GoodName FROM tblGoods WHERE Price > 5")
        Assert.Equal("Стол", Names(CymeVia.CService1.GetDataTableBySql("SELECT GoodName FROM qdfGoods", "1"), "GoodName"))
        ' An empty table name is reported in the returned text instead of raising an exception.
        Assert.Equal("ОШИБКА: Не задана таблица.", CymeVia.CService1.CreateTableOrView("1", "", "Без имени", "A|A|Текстовый", ""))

        ' The grid hands the set-fields form its fields; the form's rows are written back.
        CymeVia.CService1.GetTableDataset("tblGoods", "", "", "", 0, 10, "", "", "", False)
        Dim dtFields As DataTable = CymeVia.CService1.GetFormSetFields("1", "tblGoods", "").Tables("Fields")
        ' Fields come back in table order, so Rows(2) below is Price.
        Assert.Equal("ID;GoodName;Price", Names(dtFields, "Field"))
        dtFields.Rows(2)("Caption") = "Цена, руб."
        dtFields.Rows(2)("Visible") = "0"
        Assert.Equal("1", CymeVia.CService1.UpdateSetFields("1", "tblGoods", dtFields, ""))
        ' The caption is kept per table and field under "table.field.Caption".
        Assert.Equal("Цена, руб.", CymeVia.CService1.ReadDbSetting("tblGoods.Price.Caption", ""))
        ' Visibility is kept per user, with the "1." prefix, as Field=flag pairs joined by ";";
        ' only Price was hidden, so it alone is 0.
        Assert.Equal("ID=1;GoodName=1;Price=0", CymeVia.CService1.ReadDbSetting("1.tblGoods.GridColVisible", ""))

        Dim dtProps As DataTable = CymeVia.CService1.GetFormTableProp("1", "tblGoods").Tables("TableProps")
        ' The caption passed to CreateTableOrView is what the properties form shows.
        Assert.Equal("Товары", dtProps.Rows(0)("TableCaption"))
        dtProps.Rows(0)("TableCaption") = "Товары склада"
        dtProps.Rows(0)("ShowHiddenFields") = True
        Assert.Equal("1", CymeVia.CService1.UpdateTableProperties("1", dtProps))
        Assert.Equal("Товары склада", CymeVia.CService1.GetFormTableProp("1", "tblGoods").Tables(0).Rows(0)("TableCaption"))
        ' Menu entries have the form "|caption|OpenTable|table", so the new caption shows up in
        ' the menu at once.
        Assert.Contains("|Товары склада|OpenTable|tblGoods", CymeVia.CService1.GetMenuString("1"))
        ' The True value set above is stored as 1, and the flag that was not touched is written as
        ' 0.
        Assert.Equal("ShowHiddenFields=1;ShowCalcFields=0", CymeVia.CService1.ReadDbSetting("tblGoods.EditProperties", ""))
        ' An unknown table gives a dataset with the error in ExtendedProperties("Message") instead
        ' of an exception.
        Assert.Equal("ОШИБКА: Таблица tblNone не существует.", CymeVia.CService1.GetFormTableProp("1", "tblNone").ExtendedProperties("Message"))

        ' The view made above is known, so its table stays until the view is gone.
        Assert.Equal("Нельзя удалить эту таблицу, поскольку на ее основе созданы представления: qdfGoods. Сначала нужно удалить их.", CymeVia.CService1.DeleteTable("1", "tblGoods"))
        ' The view has to go first; after that, the same DeleteTable call on tblGoods succeeds.
        Assert.Equal("Таблица qdfGoods была успешно удалена из базы данных.", CymeVia.CService1.DeleteTable("1", "qdfGoods"))
        Assert.Equal("Таблица tblGoods была успешно удалена из базы данных.", CymeVia.CService1.DeleteTable("1", "tblGoods"))
        Assert.Equal("Таблица ""tblNone"" в базе данных не найдена.", CymeVia.CService1.DeleteTable("1", "tblNone"))
    End Sub

    <Fact>
    Public Sub Fields()
        StartAsAdmin()
        ' AddField returns "table.field" on success. The 11th argument is the field type.
        Assert.Equal("tblOrders.Phone", CymeVia.CService1.AddField("1", "tblOrders", "Phone", "Телефон", "Телефон заказчика", "", 0, False, False, False, "Текстовый", "", "", 0, "", False, False, False, "", "", "", False, False, False, False, "", "", "", "", "", False, False))
        Assert.Equal("tblOrders.Qty", CymeVia.CService1.AddField("1", "tblOrders", "Qty", "Количество", "", "0", 0, False, False, False, "Числовой", "", "", 0, "1", False, True, False, "", "", "", False, False, False, False, "", "", "", "", "", False, False))
        Dim oProps As DataRow = CymeVia.CService1.GetFormFieldProp("1", "tblOrders", "Qty", False).Tables("FieldProps").Rows(0)
        Assert.Equal("Количество|Числовой|0|1|True", String.Join("|", oProps("FieldCaption"), oProps("MyFieldType"), oProps("Format"), oProps("DefaultValue"), oProps("Required")))
        ' An empty field name with True gives a blank form with a proposed name and a default
        ' caption.
        oProps = CymeVia.CService1.GetFormFieldProp("1", "tblOrders", "", True).Tables("FieldProps").Rows(0)
        Assert.Equal("Field1 Новое поле", oProps("Field") & " " & oProps("FieldCaption"))
        ' An unknown field is reported through ExtendedProperties("Message").
        Assert.Equal("ОШИБКА: Поле Nope не существует в таблице tblOrders.", CymeVia.CService1.GetFormFieldProp("1", "tblOrders", "Nope", False).ExtendedProperties("Message"))

        Assert.Equal("1", CymeVia.CService1.UpdateField("1", "tblOrders", "Qty", "Кол-во", "", "0.00", 0, False, False, False, "Числовой", "", "", 0, "2", False, False, False, "", "", "", False, False, False, False, "", "", "", "", "", False, False))
        ' UpdateField writes caption, format and default value to the settings under
        ' "tblOrders.Qty.*".
        Assert.Equal("Кол-во 0.00 2", CymeVia.CService1.ReadDbSetting("tblOrders.Qty.Caption", "") & " " & CymeVia.CService1.ReadDbSetting("tblOrders.Qty.Format", "") & " " & CymeVia.CService1.ReadDbSetting("tblOrders.Qty.DefaultValue", ""))
        ' An empty field name returns "0" instead of "1".
        Assert.Equal("0", CymeVia.CService1.UpdateField("1", "tblOrders", "", "Кол-во", "", "", 0, False, False, False, "Числовой", "", "", 0, "", False, False, False, "", "", "", False, False, False, False, "", "", "", "", "", False, False))

        Assert.True(CymeVia.CService1.RenameField("1", "tblOrders", "Phone", "PhoneNumber", "Номер телефона"))
        ' RenameField reports failure as False when the old name is empty.
        Assert.False(CymeVia.CService1.RenameField("1", "tblOrders", "", "Nope", "Нет"))
        ' The renamed field keeps its place after the original columns, and Qty follows it.
        Assert.Equal("ID;OrderName;Customer;Amount;OrderDate;Ordinal;PhoneNumber;Qty", CymeVia.CService1.GetDbTableFields("tblOrders"))
        ' DeleteField finds the field by its name (4th argument) when the caption is empty.
        Assert.Equal("Поле успешно удалено.", CymeVia.CService1.DeleteField("1", "tblOrders", "", "PhoneNumber"))
        ' It also finds the field by caption alone; "Кол-во" is the caption UpdateField gave Qty,
        ' so Qty is removed.
        Assert.Equal("Поле успешно удалено.", CymeVia.CService1.DeleteField("1", "tblOrders", "Кол-во", ""))
        Assert.Equal("ID;OrderName;Customer;Amount;OrderDate;Ordinal", CymeVia.CService1.GetDbTableFields("tblOrders"))
    End Sub

    <Fact>
    Public Sub Records()
        StartAsAdmin()
        ' The dataset carries the sub table tblOrderItems next to tblOrders, with two item rows
        ' here. GetSubTablesDataSet for key "2" gives that record's single item.
        Dim ds As DataSet = CymeVia.CService1.GetTableDataset("tblOrders", "", "ID", "", 0, 10, "", "", "", False)
        Assert.Equal("1;2;3", Names(ds.Tables("tblOrders"), "ID"))
        Assert.Equal("Бумага;Ручки", Names(ds.Tables("tblOrderItems"), "ItemName"))
        Assert.Equal("Папки", Names(CymeVia.CService1.GetSubTablesDataSet("1", "tblOrders", "2", "").Tables("tblOrderItems"), "ItemName"))
        ds = CymeVia.CService1.GetTableDataset("tblNone", "", "", "", 0, 10, "", "", "", False)
        ' For an unknown table, either a missing table or an empty one is accepted.
        Assert.True(Not ds.Tables.Contains("tblNone") OrElse ds.Tables("tblNone").Rows.Count = 0)

        ' A record is read, changed and saved, copied, deleted.
        ds = CymeVia.CService1.GetDetailedRecord("tblOrders", "ID", "2", "", True)
        ds.Tables("tblOrders").Rows(0)("Amount") = 300
        ds.Tables("tblOrders").Rows(0)("OrderDate") = #6/7/2025#
        ' UpdateByDataset writes the changed row back through the dataset the record was read
        ' into.
        CymeVia.CService1.UpdateByDataset(ds)
        ' Amount reads back as a Double, so the expected value is 300.0.
        Assert.Equal(300.0, Scalar("SELECT Amount FROM tblOrders WHERE ID = 2"))
        Assert.Equal(#6/7/2025#, Scalar("SELECT OrderDate FROM tblOrders WHERE ID = 2"))
        ' After the save, the record's Ordinal is still 2.
        Assert.Equal(2, CymeVia.CService1.GetDetailedRecord("tblOrders", "ID", "2", "", True).Tables("tblOrders").Rows(0)("Ordinal"))
        ' The copy gets the next ID, 4, and the same OrderName as record 2.
        CymeVia.CService1.Duplicate("tblOrders", "ID", "2", "1")
        Assert.Equal("Заказ 2", Scalar("SELECT OrderName FROM tblOrders WHERE ID = 4"))
        CymeVia.CService1.DeleteRecord("tblOrders", "ID", "3")
        ' After record 3 is deleted, Amount > 200 matches record 2 (300) and its copy 4 (300),
        ' leaving only ID 1.
        CymeVia.CService1.DeleteRecords("tblOrders", "Amount > 200")
        Assert.Equal("1", Names(CymeVia.CService1.GetDataTableBySql("SELECT ID FROM tblOrders", "1"), "ID"))

        ' Qty is aliased as Ordinal so the move functions can work on a column of that name; the
        ' loop then numbers the rows 1..n in ID order.
        Dim dt As DataTable = CymeVia.CService1.GetDataTableBySql("SELECT ID, ItemName, Qty AS Ordinal FROM tblOrderItems ORDER BY ID", "1")
        For i As Integer = 0 To dt.Rows.Count - 1 : dt.Rows(i)("Ordinal") = i + 1 : Next
        ' Moving row 0 down exchanges it with row 1, so the first two items trade places.
        dt = CymeVia.CService1.MoveRecordDown("1", dt, 0, "Ordinal")
        Assert.Equal("Ручки;Бумага;Папки", Names(dt, "ItemName"))
        dt = CymeVia.CService1.MoveRecordUp("1", dt, 2, "Ordinal")
        Assert.Equal("Ручки;Папки;Бумага", Names(dt, "ItemName"))
        ' After both moves, the Ordinal column reads 1;2;3 in row order.
        Assert.Equal("1;2;3", Names(dt, "Ordinal"))
        dt.Rows(2)("Ordinal") = 5
        ' With Ordinal values 2 and 5 on rows 1 and 2, moving row 2 up leaves the column as 1;5;2,
        ' so the values are not renumbered.
        dt = CymeVia.CService1.MoveRecordUp("1", dt, 2, "Ordinal")
        Assert.Equal("1;5;2", Names(dt, "Ordinal"))

        Dim dtTables As DataTable = CymeVia.CService1.GetFormList("1", "DeleteTable").Tables("List")
        Assert.Equal("Заказы", dtTables.Select("Item = 'tblOrders'")(0)("Caption"))
        ' The DeleteTable list leaves out tblSettings and tblUsers.
        Assert.Equal(0, dtTables.Select("Item IN ('tblSettings', 'tblUsers')").Length)
        ' An operation name can carry its table after a dot. The field list shown leaves out ID.
        Assert.Equal("OrderName;Customer;Amount;OrderDate;Ordinal", Names(CymeVia.CService1.GetFormList("1", "DeleteField.tblOrders").Tables("List"), "Item"))
        ' An unknown operation name is reported through ExtendedProperties("Message").
        Assert.Equal("ОШИБКА: Неизвестная операция 'Nothing'.", CymeVia.CService1.GetFormList("1", "Nothing").ExtendedProperties("Message"))
        CymeVia.CService1.ExecSqlQuery("INSERT INTO tblUsers (UserName, UserPassword, UserRole) VALUES ('ivan', '1', 'Пользователь')")
        Dim dtList As DataTable = CymeVia.CService1.GetFormListChecked("1", "CopyMenuToUsers").Tables("List")
        Assert.Equal("ivan False", dtList.Rows(0)("Item") & " " & dtList.Rows(0)("Checked"))
        ' The list holds only the user added above, unchecked, and the signed-in administrator is
        ' not in it.
        Assert.Equal(1, dtList.Rows.Count)
    End Sub

    <Fact>
    Public Sub FormValues()
        StartAsAdmin()
        Dim ds As DataSet = CymeVia.CService1.GetDetailedRecord("tblOrders", "ID", "1", "", True)
        Dim n As Integer
        ds.Tables(0).Rows(0)("Customer") = ""
        ds = CymeVia.CService1.FillAllDefaultValuesInForm(ds, n)
        ' n returns how many fields were filled; the emptied Customer got its default value, so n
        ' is 1.
        Assert.Equal("1 Новый клиент", n & " " & ds.Tables(0).Rows(0)("Customer"))
        ds = CymeVia.CService1.FillAllDefaultValuesInForm(ds, n)
        ' Nothing is empty on the second pass, so n comes back 0; it does not add to the earlier
        ' count.
        Assert.Equal(0, n)
        ds = CymeVia.CService1.FillNamesakeFieldsInForm(ds, "Customer", "Петров", n)
        Assert.Equal("1 Петров", n & " " & ds.Tables(0).Rows(0)("Customer"))
        ' An empty field name matches nothing, so n is 0.
        ds = CymeVia.CService1.FillNamesakeFieldsInForm(ds, "", "Петров", n)
        Assert.Equal(0, n)
        ' A calculated field taken from tblCustomers by the order's Customer, in the view qdfOrders.
        CymeVia.CService1.AddField("1", "tblOrders", "CityCalc", "Город", "", "", 0, False, False, False, "", "", "", 0, "", False, False, False, "", "", "", False, False, False, False, "", "tblCustomers", "City", "Customer", "CustomerName", False, False)
        ds = CymeVia.CService1.GetDatasetBySql("SELECT * FROM qdfOrders WHERE ID = 1", "1")
        ds.Tables(0).Rows(0)("Customer") = "Петров"
        ' The calculated value is worked out from the changed Customer in memory, before anything
        ' is saved, and n counts the one field filled.
        ds = CymeVia.CService1.FillCalcFieldsFutureValues(ds, n)
        Assert.Equal("1 Тверь", n & " " & ds.Tables(0).Rows(0)("CityCalc"))
    End Sub

    <Fact>
    Public Sub Triggers()
        StartAsAdmin()
        Dim dt As DataTable = CymeVia.CService1.GetTriggers("1", "tblOrders").Tables("Triggers")
        Assert.Equal(0, dt.Rows.Count)
        dt = New DataTable("Triggers")
        ' Split with no delimiter breaks on spaces, so the columns are made in the same order as
        ' the values in Rows.Add below.
        For Each sColumn As String In Split("TurnOn When Field CommandType Condition Message Sql")
            dt.Columns.Add(sColumn)
        Next
        dt.Rows.Add("1", "WhenRefresh", "", "SQL", "", "", "UPDATE tblOrders SET Customer = 'Проверен' WHERE Amount > 90")
        dt.Rows.Add("0", "WhenRefresh", "", "SQL", "", "", "DELETE FROM tblOrders")
        Assert.Equal("Изменения сохранены", CymeVia.CService1.UpdateTriggers("1", "tblOrders", dt))
        Assert.Equal(2, CymeVia.CService1.GetTriggers("1", "tblOrders").Tables("Triggers").Rows.Count)
        CymeVia.CService1.ProcessTriggers("1", "tblOrders", "refresh")
        ' Only the enabled WhenRefresh trigger ran: the two orders with Amount > 90 changed and
        ' the third kept its customer.
        Assert.Equal("Проверен;Проверен;Иванов", Names(CymeVia.CService1.GetDataTableBySql("SELECT Customer FROM tblOrders ORDER BY ID", "1"), "Customer"))
        ' Triggers changed again in the same session are the ones processed.
        dt.Rows(0)("Sql") = "UPDATE tblOrders SET Customer = 'Снова' WHERE Amount > 90"
        CymeVia.CService1.UpdateTriggers("1", "tblOrders", dt)
        CymeVia.CService1.ProcessTriggers("1", "tblOrders", "refresh")
        ' The re-saved SQL is the one run, so triggers are not kept from the earlier save.
        Assert.Equal("Снова;Снова;Иванов", Names(CymeVia.CService1.GetDataTableBySql("SELECT Customer FROM tblOrders ORDER BY ID", "1"), "Customer"))
        ' An unknown table gives an empty string.
        Assert.Equal("", CymeVia.CService1.ProcessTriggers("1", "tblNone", "refresh"))
    End Sub

    <Fact>
    Public Sub SqlAndSchema()
        StartAsAdmin()
        Assert.Equal("Заказ 1;Заказ 3", Names(CymeVia.CService1.GetDatasetBySql("SELECT * FROM tblOrders WHERE Customer = 'Иванов' ORDER BY ID", "1").Tables(0), "OrderName"))
        ' Invalid SQL gives a dataset with no tables instead of an exception.
        Assert.Equal(0, CymeVia.CService1.GetDatasetBySql("SELECT * FROM tblNone", "1").Tables.Count)
        CymeVia.CService1.ExecSqlQuery("UPDATE tblOrders SET Amount = Amount * 2 WHERE Customer = 'Петров'")
        ' Record 2 now reads 500.0, so its Amount was 250 before the doubling.
        Assert.Equal(500.0, Scalar("SELECT Amount FROM tblOrders WHERE ID = 2"))
        ' Rows(1)(1) is the sum for the second city in alphabetical order.
        Assert.Equal(16500.5, CymeVia.CService1.GetDataTableBySql("SELECT City, SUM(Amount) FROM tblClients GROUP BY City ORDER BY City", "1").Rows(1)(1))
        ' An empty command is reported in the returned text.
        Assert.Equal("Не задана команда SQL для выполнения функции ExecuteSQL.", CymeVia.CService1.ExecSqlQuery(""))
        CymeVia.CService1.ExecuteProcedure("ArchiveSmallOrders")
        CymeVia.CService1.ExecSqlQuery("INSERT INTO tblProcedures (ProcedureName, ProcedureType, ProcedureCode) VALUES ('CountOrders', 'SQL', 'SELECT COUNT(*) FROM tblOrders')")
        ' An SQL-type procedure returns its single value; CStr makes the count comparable as text.
        Assert.Equal("3", CStr(CymeVia.CService1.ExecuteProcedure("CountOrders")))
        ' The archive procedure run above changed only the third order's customer.
        Assert.Equal("Иванов;Петров;Архив", Names(CymeVia.CService1.GetDataTableBySql("SELECT Customer FROM tblOrders ORDER BY ID", "1"), "Customer"))
        ' An unknown procedure name gives Nothing.
        Assert.Null(CymeVia.CService1.ExecuteProcedure("NoSuchProcedure"))
        ' The doubled quotes become a VB quote inside the VB string and an SQL quote inside the
        ' SQL, so the stored code calls ExecuteSQL on one UPDATE.
        CymeVia.CService1.ExecSqlQuery("INSERT INTO tblProcedures (ProcedureName, ProcedureType, ProcedureCode) VALUES ('RenameFirst', 'VBScript', 'ExecuteSQL(""UPDATE tblOrders SET OrderName = ''Первый'' WHERE ID = 1"")')")
        CymeVia.CService1.ExecuteProcedure("RenameFirst")
        Assert.Equal("Первый", Scalar("SELECT OrderName FROM tblOrders WHERE ID = 1"))

        Dim dtTables As DataTable = CymeVia.CService1.GetDbTablesDataSet("1").Tables("DbTables")
        Assert.Equal("Заказы TABLE", dtTables.Select("DbTable = 'tblOrders'")(0)("Caption") & " " & dtTables.Select("DbTable = 'tblOrders'")(0)("TableType"))
        Assert.Equal("ID;CustomerName;City", CymeVia.CService1.GetDbTableFields("tblCustomers"))
        ' With True, the result carries the captions; Skip(1) drops the first one, which belongs
        ' to ID. ToString is applied to the result before it is split.
        Assert.Equal("Заказчик;Город", String.Join(";", CymeVia.CService1.GetDbTableFields("tblCustomers", ";", True).ToString.Split(";"c).Skip(1)))
        Assert.Null(CymeVia.CService1.GetDbTableFields(""))
        Assert.Equal("ID;CustomerName;City", Names(CymeVia.CService1.GetDbTableFieldsDataTable("1", "tblCustomers"), "Field"))
        Assert.Null(CymeVia.CService1.GetDbTableFieldsDataTable("1", ""))
    End Sub

    <Fact>
    Public Sub FilesAndFolders()
        Dim sAppFolder As String = StartAsAdmin()
        ' A new folder returns "1", and a name that already exists returns an error starting with
        ' "ОШИБКА: Папка ".
        Assert.Equal("1", CymeVia.CService1.NewFolder("1", "Акты"))
        Assert.Equal("1", CymeVia.CService1.NewFolder("1", "Счета"))
        Assert.StartsWith("ОШИБКА: Папка ", CymeVia.CService1.NewFolder("1", "Акты"))
        Assert.Equal("ОШИБКА: Не задано имя новой папки.", CymeVia.CService1.NewFolder("1", ""))
        ' The file is written straight to disk under the application folder's Documents, which is
        ' where NewFolder put the folder.
        IO.File.WriteAllText(IO.Path.Combine(sAppFolder, "Documents", "Акты", "акт1.txt"), "акт")
        ' "~/" resolves against the application folder, and the second argument is the URL base
        ' for the listed files.
        Dim dtFiles As DataTable = CymeVia.CService1.GetFilesInFolder("~/Documents/Акты", "http://localhost/Documents/Акты/").Tables("Files")
        Assert.Equal("акт1.txt", Names(dtFiles, "FileName"))
        ' Subfolders are listed in the same FileName column as files.
        Assert.Equal("Акты;Счета", Names(CymeVia.CService1.GetFilesInFolder("~/Documents", "").Tables("Files"), "FileName"))
        Assert.Equal("ОШИБКА: Папка ~/Нет не существует.", CymeVia.CService1.GetFilesInFolder("~/Нет", "").ExtendedProperties("Message"))
        ' The targets are the Documents root and the sibling folder, never the folder itself.
        Assert.Equal("Documents;Счета", Names(CymeVia.CService1.GetFoldersToMoveIn("1", "~/Documents/Акты"), "FolderName"))
    End Sub

End Class
