' One code line through CService1.ParseCodeLineAndCall on the demo database, with the
' variables table as the script engine keeps it (names and values as text).
Public Class VBScriptLineTests

    <Fact>
    Public Sub CodeLine()
        ServiceHost.StartNew()
        Dim dicVars As New Dictionary(Of String, String)
        dicVars("n") = "2"
        dicVars("s") = "abc"
        Dim oCollection As Object = Nothing
        Assert.Equal(#2/1/2024#, CymeVia.CService1.ParseCodeLineAndCall("DateAdd('d', 1, '2024-01-31')", False, dicVars, Nothing, oCollection))
        Assert.Equal(#3/31/2024#, CymeVia.CService1.ParseCodeLineAndCall("DateAdd('m', n, #2024-01-31#)", False, dicVars, Nothing, oCollection))
        Assert.Equal(3, CymeVia.CService1.ParseCodeLineAndCall("LEN(s)", False, dicVars, Nothing, oCollection))
        Assert.Equal(True, CymeVia.CService1.ParseCodeLineAndCall("TRUE", False, dicVars, Nothing, oCollection))
        Assert.Equal(False, CymeVia.CService1.ParseCodeLineAndCall("False", False, dicVars, Nothing, oCollection))
        Assert.Equal("NoSuchThing(1)", CymeVia.CService1.ParseCodeLineAndCall("NoSuchThing(1)", False, dicVars, Nothing, oCollection))

        ' A stored procedure of tblProcedures called by its name.
        CymeVia.CService1.ParseCodeLineAndCall("ArchiveSmallOrders", False, dicVars, Nothing, oCollection)
        Assert.Equal(1L, CymeVia.CService1.GetDataTableBySql("SELECT COUNT(*) FROM tblOrders WHERE Customer = 'Архив'", "1").Rows(0)(0))

        ' A procedure saved without its SQL, as the next session lists it.
        CymeVia.CService1.ExecSqlQuery("INSERT INTO tblProcedures (ProcedureName, ProcedureType, ProcedureCode) VALUES ('RecountOrders', 'SQL', '')")
        CymeVia.CService1.SessionStart()
        Assert.Equal("Не задана команда SQL для выполнения функции ExecuteSQL.", CymeVia.CService1.ParseCodeLineAndCall("RecountOrders", False, dicVars, Nothing, oCollection))

        ' Script blocks as ExecuteProcedure runs a VBScript procedure: an If that compares, a
        ' Return inside it, and the lines after a Select Case or Do block.
        Dim oVBS As New CymeVia.CVBScript
        Assert.Equal("5", oVBS.ExecuteVBScript(Join({"If 1 = 1 Then", "Return 5", "End If", "Return 7"}, vbCr)))
        Assert.Equal("7", oVBS.ExecuteVBScript(Join({"If 1 = 1 Then", "Dim y", "End If", "Return 7"}, vbCr)))
        Assert.Equal("7", oVBS.ExecuteVBScript(Join({"Select Case 1", "Case 1", "Dim q", "Case 2", "Return 9", "End Select", "Return 7"}, vbCr)))
        Assert.Equal("7", oVBS.ExecuteVBScript(Join({"Do Until True", "Return 9", "Loop", "Return 7"}, vbCr)))
    End Sub

End Class
