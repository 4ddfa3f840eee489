Partial Public Module MApp

    Public Function RemindPassword(ByVal sEmail As String) As String
        Throw New NotImplementedException("PLACEHOLDER RemindPassword")
    End Function

    Public Function GetFormEmailing(ByVal sUserIdOrRole As String, ByVal sDbTable As String, ByVal sEmailField As String) As DataSet
        Throw New NotImplementedException("PLACEHOLDER GetFormEmailing")
    End Function

    Public Function GetFormSmsing(ByVal sUserIdOrRole As String, ByVal sDbTable As String, ByVal sPhoneField As String) As DataSet
        Throw New NotImplementedException("PLACEHOLDER GetFormSmsing")
    End Function

End Module
