''' <summary>
''' Exports a new two-client database to RTF through an OleDb connection, trying three templates in
''' turn: a repeated block with a whole-table bookmark, row numbering, and a sub-repeat block. Each
''' run overwrites the same template and target files.
''' </summary>
Public Class RtfTests

    <Fact>
    Public Sub ExportToRtfFillsBookmarksAndRepeatsRowsReadThroughConnection()
        Dim sDb As String = DbTests.NewDbFile("Rtf_"), sError As String = ""
        ' sError collects failure text from both statements and is checked once after them.
        MDb.DbExecSqlQuery("CREATE TABLE tblClients (ID INTEGER PRIMARY KEY, Name TEXT(50), City TEXT(50))", , , , sError, sDb)
        MDb.DbExecSqlQuery("INSERT INTO tblClients (Name, City) VALUES ('Иванов', 'Москва'), ('Петров', 'Тверь')", , , , sError, sDb)
        Assert.Equal("", sError)
        Dim oCon As New OleDbConnection
        oCon.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;data source=" & sDb
        oCon.Open()
        Dim dsData As DataSet = MDb.DbGetDataSetBySql("SELECT * FROM tblClients ORDER BY ID", , oCon)

        Dim sTemplate As String = sDb & ".template.rtf", sTarget As String = sDb & ".out.rtf"
        IO.File.WriteAllText(sTemplate, "{\rtf1\ansi{\fonttbl{\f0 Arial;}}" & vbCrLf &
            "Клиенты:\par [REPEAT] [Name] ([City])\par [/REPEAT] Всего: [tblClients]}", Text.Encoding.GetEncoding(1251))

        ' Returns the target path on success; the rows already read and the open connection are
        ' passed in.
        Assert.Equal(sTarget, MRtf.ExportToRtf("admin", "tblClients", "1", sTemplate, sTarget, True, False, , , , , dsData, oCon))
        oCon.Close()
        Dim sRtf As String = IO.File.ReadAllText(sTarget, Text.Encoding.GetEncoding(1251))
        ' The code page 1251 marker is added to the header.
        Assert.StartsWith("{\rtf1\ansi\ansicpg1251", sRtf)
        Assert.Contains("Иванов (Москва)\par" & vbCrLf & "Петров (Тверь)\par", sRtf)
        ' [tblClients] becomes an RTF table, with row definitions, cell padding and top-aligned
        ' cells, one row per client.
        Assert.Contains("\trowd\trgaph50", sRtf)
        Assert.Contains(vbCrLf & "\clvertalt" & vbCrLf, sRtf)
        Assert.Contains(vbCrLf & "\ql Петров\cell ", sRtf)
        ' No bracketed tag survives.
        Assert.DoesNotContain("[", sRtf)

        ' "#" in a repeated block numbers the rows.
        IO.File.WriteAllText(sTemplate, "{\rtf1\ansi{\fonttbl{\f0 Arial;}}" & vbCrLf & "[REPEAT] [#]. [Name]\par [/REPEAT]}", Text.Encoding.GetEncoding(1251))
        ' The connection is already closed here, and the export still succeeds from the DataSet.
        Assert.Equal(sTarget, MRtf.ExportToRtf("admin", "tblClients", "1", sTemplate, sTarget, True, False, , , , , dsData, oCon))
        Assert.Contains("2. Петров", IO.File.ReadAllText(sTarget, Text.Encoding.GetEncoding(1251)))

        ' The record's bookmarks around a sub-repeat block are filled; the block stays as written.
        IO.File.WriteAllText(sTemplate, "{\rtf1\ansi{\fonttbl{\f0 Arial;}}" & vbCrLf & "[Name]\par [REPEATSUB] [Item]\par [/REPEATSUB] [City]}", Text.Encoding.GetEncoding(1251))
        MRtf.ExportToRtf("admin", "tblClients", "1", sTemplate, sTarget, True, False, , , , , dsData, oCon)
        ' Only the record's own fields are replaced, from the first row.
        Assert.Contains("Иванов\par [REPEATSUB] [Item]\par [/REPEATSUB]" & vbCrLf & "Москва}", IO.File.ReadAllText(sTarget, Text.Encoding.GetEncoding(1251)))
    End Sub

End Class
