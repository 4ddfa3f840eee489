Public Class DbTests

    ' A new, empty database file (an SQLite file under the Access name, as the stand-in reads it),
    ' named with backslashes as the code joins paths (runs set MONO_IOMAP=all).
    Friend Shared Function NewDbFile(ByVal sPrefix As String) As String
        Dim sDb As String = IO.Path.Combine(IO.Path.GetTempPath(), sPrefix & Guid.NewGuid.ToString("N") & ".mdb")
        IO.File.Create(sDb).Close()
        Return sDb.Replace("/", "\")
    End Function

    ' An HttpContext with a session whose AccessDb names sDb, as the web service sets it.
    Friend Shared Sub SetSessionDb(ByVal sDb As String)
        WebContext.NewSession()("AccessDb") = sDb
    End Sub

    <Fact>
    Public Sub WritesAndReadsRowsThroughMDb()
        Dim sDb As String = NewDbFile("MDb_"), sError As String = "", vAddedId As Object = 0
        SetSessionDb(sDb)
        MDb.DbExecSqlQuery("CREATE TABLE tblSettings (ID COUNTER PRIMARY KEY, SettingName TEXT(50), SettingValue MEMO, [Memo] MEMO, Changed DATETIME)", , , , sError, sDb)
        Assert.Equal("", sError)
        Assert.Equal(1, MDb.DbExecSqlQuery("INSERT INTO tblSettings (SettingName, SettingValue, Changed) VALUES ('Title', ""Клиенты"", #03/15/2024#)", , , , sError, sDb, vAddedId))
        Assert.Equal(1L, vAddedId)
        MDb.DbExecSqlQuery("INSERT INTO tblSettings (SettingName, SettingValue, [Memo], Changed) VALUES ('Theme', 'Blue', '0.50', Now())", , , , sError, sDb)

        Assert.Equal("Клиенты", MDb.DbGetDbSetting("Title", sDb))
        Assert.Equal("2", MDb.GetIdentity("tblSettings"))
        Assert.Equal("2 Theme=Blue 0.50", MDb.DbGetFullStringBySql("SELECT TOP 1 ID & ' ' & SettingName & '=' & SettingValue & ' ' & [Memo] FROM tblSettings WHERE SettingName LIKE 'T[h]*' AND Len(SettingValue) = 4 ORDER BY ID", , , sDb))
        Dim dt As DataTable = MDb.DbGetDataTableBySql("SELECT * FROM tblSettings WHERE Changed <= Now() ORDER BY ID", sDb)
        Assert.Equal(2, dt.Rows.Count)
        Assert.Equal(New Date(2024, 3, 15), dt.Rows(0)("Changed"))
        Dim oConn As New OleDbConnection
        oConn.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;data source=" & sDb
        oConn.Open()
        Assert.Equal(2, MDb.DbGetDataTableBySql("SELECT * FROM tblSettings", oConn).Rows.Count)
        ' The identity of an insert is read on its own connection, whatever was added since.
        MDb.DbExecSqlQuery("INSERT INTO tblSettings (SettingName) VALUES ('A')", , , , sError, oConn)
        MDb.DbExecSqlQuery("INSERT INTO tblSettings (SettingName) VALUES ('B')", , , , sError, sDb)
        Assert.Equal("3", MDb.GetIdentity("tblSettings", "ID", oConn))
        oConn.Close()
        Assert.Equal("tblSettings", MDb.DbGetDataSetBySql("SELECT * FROM tblSettings", , sDb).Tables(0).TableName)
    End Sub

End Class
