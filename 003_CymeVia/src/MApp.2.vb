Partial Public Module MApp

    Public Function GetNews(ByRef Session As Object) As DataSet
        Throw New NotImplementedException("PLACEHOLDER GetNews")
    End Function

    Public Function GetFormOpenDb() As DataSet
        Throw New NotImplementedException("PLACEHOLDER GetFormOpenDb")
    End Function

    Public Function GetFormRegistration(ByVal sUserIdOrRole As String, ByVal sDbTable As String) As DataSet
        Throw New NotImplementedException("PLACEHOLDER GetFormRegistration")
    End Function

    Public Function RegisterUser(ByRef dsA As DataSet, ByVal sUserIdOrRole As String) As String
        Throw New NotImplementedException("PLACEHOLDER RegisterUser")
    End Function

End Module
