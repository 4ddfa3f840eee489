''' <summary>
''' Starts the service from a fresh app folder in each test and drives CService1 as the web client
''' would: the demo database, a switch to a SQL Server catalog and back, users and sessions, and the
''' trial and licence state. Several tests change a setting with WriteDbSetting, then make a new
''' request and call SessionStart before reading its effect.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub OpensTheDemoDatabaseSwitchesToSqlServerAndBack()
        Dim sAppFolder As String = ServiceHost.StartNew()
        Assert.Equal("1", CymeVia.CService1.OpenDb())
        Assert.Equal("Demo.mdb", CymeVia.CService1.GetFormOpenDb().Tables("Databases").Rows(0)("Database"))
        Assert.Equal("Demo.mdb", CymeVia.CService1.GetDatabases("1", "").Rows(0)("Database"))

        ' The test expects the catalog Sales to connect once a Sales.db file sits in the folder
        ' named by MSSQL_DB_FOLDER; the next test sets the same variable with no file for Nowhere
        ' and expects an error.
        IO.File.Copy(IO.Path.Combine(sAppFolder, "Demo.mdb"), IO.Path.Combine(sAppFolder, "Sales.db"))
        Environment.SetEnvironmentVariable("MSSQL_DB_FOLDER", sAppFolder)
        Assert.StartsWith("1|", CymeVia.CService1.TestMsSqlConnection("localhost", "Sales", "sa", "", "False", ""))
        ' Closing first keeps the switch from reusing the open demo connection, and clearing the
        ' structure cache afterwards drops the demo tables' outline before Sales is used.
        CymeVia.CService1.CloseDb()
        Assert.Equal("1", CymeVia.CService1.SetCurrentDb(True, "", False, "localhost", "sa", "", "Sales", False, ""))
        CymeVia.CService1.ClearStructureVariables()
        CymeVia.CService1.WriteDbSetting("Marker", "Sales", "")
        Assert.Equal("Sales", CymeVia.CService1.ReadDbSetting("Marker", ""))

        ' With False and a file name the switch returns to Demo.mdb; Marker then reads as the
        ' default -, since it was written in Sales.
        Assert.Equal("1", CymeVia.CService1.SetCurrentDb(False, "Demo.mdb", False, "", "", "", "", False, ""))
        Assert.Equal("-", CymeVia.CService1.ReadDbSetting("Marker", "-"))
        Assert.False(CymeVia.CService1.GetFormOpenDb().Tables("OpenDb").Rows(0)("MsSqlCurrent"))
    End Sub

    <Fact>
    Public Sub ACatalogOrFileThatIsNotThereGivesTheCodesError()
        Dim sAppFolder As String = ServiceHost.StartNew()
        Environment.SetEnvironmentVariable("MSSQL_DB_FOLDER", sAppFolder)
        Assert.StartsWith("ОШИБКА: Не удалось подобрать строку соединения", CymeVia.CService1.TestMsSqlConnection("localhost", "Nowhere", "sa", "", "False", ""))
        Assert.StartsWith("ОШИБКА: ", CymeVia.CService1.SetCurrentDb(True, "", True, "localhost", "sa", "", "Nowhere", False, ""))
        ' The failed switch leaves the configuration on the database that was open.
        Assert.Equal("1", CymeVia.CService1.OpenDb())
        Assert.StartsWith("ОШИБКА: ", CymeVia.CService1.SetCurrentDb(False, "Nowhere.mdb", True, "", "", "", "", False, ""))
        ' Neither failed switch writes its target into Web.config: MsSqlDb stays empty.
        Assert.Contains("<add key=""MsSqlDb"" value="""" />", IO.File.ReadAllText(IO.Path.Combine(sAppFolder, "Web.config")))
    End Sub

    <Fact>
    Public Sub NewsAndAboutShowTheTrialAndTheApplicationFolder()
        Dim sAppFolder As String = ServiceHost.StartNew()
        ' A fresh install reports 30 trial days left in its first news row.
        Assert.Equal("Пробный период: осталось дней - 30.", CymeVia.CService1.GetNews(Nothing).Tables("News").Rows(0)("NewsText"))
        Assert.Equal("0", CymeVia.CService1.GetFormAbout().Tables("About").Select("Name = 'Registered'")(0)("Value"))
        Assert.Equal(sAppFolder, CymeVia.CService1.GetFormAboutConfig().Tables("Config").Select("Name = 'AppFolder'")(0)("Value"))
    End Sub

    <Fact>
    Public Sub SignsInRegistersAUserAndNotesTheLogout()
        ServiceHost.StartNew()
        Dim dsUser As DataSet = CymeVia.CService1.Authenticate("admin", "admin")
        Assert.Equal("Администратор", dsUser.Tables("User").Rows(0)("UserRole"))
        ' Under the default permissions the session keeps the user ID, 1 for admin; under ByRoles
        ' it keeps the role name instead.
        Assert.Equal("1", System.Web.HttpContext.Current.Session("UserIdOrRole"))

        Dim dsForm As DataSet = CymeVia.CService1.GetFormRegistration("1", "tblUsers")
        dsForm.Tables(0).Rows(0)("UserName") = "petrov"
        dsForm.Tables(0).Rows(0)("UserPassword") = "секрет"
        dsForm.Tables(0).Rows(0)("UserRole") = "Пользователь"
        Assert.Equal("1", CymeVia.CService1.RegisterUser(dsForm, "1"))
        ' RegisterUser writes the new key back into the form row: 2, after admin's 1.
        Assert.Equal(2, dsForm.Tables(0).Rows(0)("ID"))
        Assert.Equal("2", CymeVia.CService1.Authenticate("petrov", "секрет").Tables("User").Rows(0)("UserIdOrRole"))
        ' Row 1 is the new user, who has no logout time until SetUserLastLogoutTime records one
        ' dated today.
        Assert.True(IsDBNull(CymeVia.CService1.GetUsersDataSet("1").Tables("Users").Rows(1)("LastLogoutTime")))
        CymeVia.CService1.SetUserLastLogoutTime("2")
        Assert.Equal("1", CymeVia.CService1.OpenDb()) ' the logout closes the connection
        Dim drPetrov As DataRow = CymeVia.CService1.GetUsersDataSet("1").Tables("Users").Rows(1)
        Assert.Equal("Пользователь", drPetrov("UserRole"))
        Assert.Equal(Today, CDate(drPetrov("LastLogoutTime")).Date)
    End Sub

    <Fact>
    Public Sub WrongPasswordIsRefusedAndRolesGiveTheSessionItsUserIdOrRole()
        ServiceHost.StartNew()
        Dim ds As DataSet = CymeVia.CService1.Authenticate("admin", "Admin")
        ' A refused sign-in returns an empty User table with the reason in the Message extended
        ' property, and the session's UserID stays 0.
        Assert.Equal(0, ds.Tables("User").Rows.Count)
        Assert.Equal("ОШИБКА: Неверное имя пользователя или пароль.", ds.ExtendedProperties("Message"))
        Assert.Equal(0, System.Web.HttpContext.Current.Session("UserID"))

        ' The new PermissionsBy value is followed by a new request and SessionStart before signing
        ' in, the same order the trial test uses after changing WebFirstStart.
        CymeVia.CService1.WriteDbSetting("PermissionsBy", "ByRoles", "")
        Example.Host.NewRequest()
        CymeVia.CService1.SessionStart()
        CymeVia.CService1.Authenticate("admin", "admin")
        Assert.Equal("Администратор", System.Web.HttpContext.Current.Session("UserIdOrRole"))
    End Sub

    <Fact>
    Public Sub RegistrationRefusesATakenNameAndARoleGivenByNonAdmin()
        ServiceHost.StartNew()
        Dim dsForm As DataSet = CymeVia.CService1.GetFormRegistration("", "")
        dsForm.Tables(0).Rows(0)("UserName") = "admin"
        ' A name already in tblUsers is refused with a message naming it.
        Assert.Equal("ОШИБКА: Пользователь admin уже существует.", CymeVia.CService1.RegisterUser(dsForm, ""))
        dsForm.Tables(0).Rows(0)("UserName") = "sidorov"
        dsForm.Tables(0).Rows(0)("UserRole") = "Администратор"
        ' An empty caller ID is no administrator, so the registration succeeds but the role it
        ' asked for is not saved: the stored UserRole is DBNull.
        Assert.Equal("1", CymeVia.CService1.RegisterUser(dsForm, ""))
        Assert.True(IsDBNull(CymeVia.CService1.GetUsersDataSet("1").Tables("Users").Rows(1)("UserRole")))
    End Sub

    <Fact>
    Public Sub AFreshInstallIsInTrialAndWrongCodesAreRefused()
        Dim sAppFolder As String = ServiceHost.StartNew()
        ' The Trial value starts with 1 and a bar while the trial runs and with 0 once it has
        ' ended.
        Assert.StartsWith("1|", CymeVia.CService1.GetFormAbout().Tables("About").Select("Name = 'Trial'")(0)("Value"))
        Assert.Equal("", CymeVia.CService1.InputCode(""))
        ' A wrong code is not answered with the error prefix, yet nothing changes: Registered
        ' stays 0, the trial stays on and AppLicense in Web.config stays empty.
        Assert.False(CymeVia.CService1.InputCode("12345-ABCDE-67890").StartsWith("ОШИБКА"))
        Assert.Equal("0", CymeVia.CService1.GetFormAbout().Tables("About").Select("Name = 'Registered'")(0)("Value"))
        Assert.StartsWith("1|", CymeVia.CService1.GetFormAbout().Tables("About").Select("Name = 'Trial'")(0)("Value"))
        Assert.Contains("<add key=""AppLicense"" value="""" />", IO.File.ReadAllText(IO.Path.Combine(sAppFolder, "Web.config")))
    End Sub

    <Fact>
    Public Sub TheTrialEndsAfterItsDays()
        ServiceHost.StartNew()
        ' The first start is dated exactly TRIAL_DAYS days ago, in yyyy-MM-dd form, and that
        ' already counts as the end of the trial.
        CymeVia.CService1.WriteDbSetting("WebFirstStart", Format(Today.AddDays(-CymeVia.MApp.TRIAL_DAYS), "yyyy-MM-dd"), "")
        Example.Host.NewRequest()
        CymeVia.CService1.SessionStart()
        Assert.StartsWith("0|", CymeVia.CService1.GetFormAbout().Tables("About").Select("Name = 'Trial'")(0)("Value"))
        Assert.Equal("Пробный период закончился. Введите регистрационный код.", CymeVia.CService1.GetNews(Nothing).Tables("News").Rows(0)("NewsText"))
    End Sub

End Class
