Partial Public Module MSecurity

    Public Function GetFormSettings(ByVal sUserIdOrRole As String) As DataSet
        Throw New NotImplementedException("PLACEHOLDER GetFormSettings")
    End Function

    Public Function UpdateSettings(ByVal sUserIdOrRole As String, ByVal sUserName As String, ByVal dtSettings As DataTable) As String
        Throw New NotImplementedException("PLACEHOLDER UpdateSettings")
    End Function

End Module
