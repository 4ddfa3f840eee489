Partial Public Module MSecurity

    Public Function Authenticate(ByVal sLogin As String, ByVal sPassword As String) As DataSet
        Throw New NotImplementedException("PLACEHOLDER Authenticate")
    End Function

End Module
