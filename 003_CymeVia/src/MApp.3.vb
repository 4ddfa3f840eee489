Partial Public Module MApp

    Public Function GetFormDeDuplicate(ByVal sUserIdOrRole As String) As DataSet
        Throw New NotImplementedException("PLACEHOLDER GetFormDeDuplicate")
    End Function

    Public Function DoDeDuplicate(ByVal sUserIdOrRole As String, ByVal sDbTable As String, ByVal sFieldCaption As String, ByVal sField2Caption As String, ByVal sOperation As String, ByVal bShowPairedly As Boolean, ByVal iRowIndex As Integer) As DataSet
        Throw New NotImplementedException("PLACEHOLDER DoDeDuplicate")
    End Function

    Public Function GetFormBulkUpdate(ByVal sUserIdOrRole As String, ByVal sDbTable As String) As DataSet
        Throw New NotImplementedException("PLACEHOLDER GetFormBulkUpdate")
    End Function

    Public Function DoBulkUpdate(ByVal sUserIdOrRole As String, ByVal sDbTable As String, ByVal sOperation As String, ByVal iAddRecords As Integer, ByVal dtUpdate As DataTable, ByVal dtWhere As DataTable, ByVal sSql As String) As String
        Throw New NotImplementedException("PLACEHOLDER DoBulkUpdate")
    End Function

    Public Function GetFormNewDb(ByVal sUserIdOrRole As String, ByVal sAppFolder As String) As DataSet
        Throw New NotImplementedException("PLACEHOLDER GetFormNewDb")
    End Function

End Module
