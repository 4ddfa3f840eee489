Public Class StartTests

    <Fact>
    Public Sub S1_StartOpensTheDemoDatabase()
        ServiceHost.StartNew()
        Assert.Equal("1", CymeVia.CService1.OpenDb())
    End Sub

End Class
