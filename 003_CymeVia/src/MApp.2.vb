Partial Public Module MApp

    Public Function GetNews(ByRef Session As Object) As DataSet
        Throw New NotImplementedException("PLACEHOLDER GetNews")
    End Function

    Public Function GetFormOpenDb() As DataSet
        Throw New NotImplementedException("PLACEHOLDER GetFormOpenDb")
    End Function

    Public Function RemindPassword(ByVal sEmail As String) As String
        Throw New NotImplementedException("PLACEHOLDER RemindPassword")
    End Function

    Public Function GetFormRegistration(ByVal sUserIdOrRole As String, ByVal sDbTable As String) As DataSet
        Throw New NotImplementedException("PLACEHOLDER GetFormRegistration")
    End Function

    Public Function RegisterUser(ByRef dsA As DataSet, ByVal sUserIdOrRole As String) As String
        Throw New NotImplementedException("PLACEHOLDER RegisterUser")
    End Function

    Public Function GetFormEmailing(ByVal sUserIdOrRole As String, ByVal sDbTable As String, ByVal sEmailField As String) As DataSet
        Throw New NotImplementedException("PLACEHOLDER GetFormEmailing")
    End Function

    Public Function GetFormSmsing(ByVal sUserIdOrRole As String, ByVal sDbTable As String, ByVal sPhoneField As String) As DataSet
        Throw New NotImplementedException("PLACEHOLDER GetFormSmsing")
    End Function

    Public Function GetFormNewDb(ByVal sUserIdOrRole As String, ByVal sAppFolder As String) As DataSet
        Throw New NotImplementedException("PLACEHOLDER GetFormNewDb")
    End Function

End Module
