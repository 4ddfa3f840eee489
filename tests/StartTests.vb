Public Class StartTests

    <Fact>
    Public Sub S1_StartOpensTheDemoDatabase()
        ServiceHost.StartNew()
        Assert.Equal("1", CymeVia.CService1.OpenDb())
        Assert.True(CymeVia.CService1.GetDatabases() IsNot Nothing)
    End Sub

End Class
