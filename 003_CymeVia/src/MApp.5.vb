Partial Public Module MApp

    Public Function GetDbTablesDataSet(ByVal sUserIdOrRole As String, ByVal sFilter As String) As DataSet
        Throw New NotImplementedException("PLACEHOLDER GetDbTablesDataSet")
    End Function

    Public Function GetFormList(ByVal sUserIdOrRole As String, ByVal sOperation As String) As DataSet
        Throw New NotImplementedException("PLACEHOLDER GetFormList")
    End Function

    Public Function GetFormListChecked(ByVal sUserIdOrRole As String, ByVal sOperation As String) As DataSet
        Throw New NotImplementedException("PLACEHOLDER GetFormListChecked")
    End Function

    Public Function GetFilesInFolder(ByVal sFolder As String, ByVal sAbsoluteUri As String) As DataSet
        Throw New NotImplementedException("PLACEHOLDER GetFilesInFolder")
    End Function

    Public Function NewFolder(ByVal sUserIdOrRole As String, ByVal sNewFolder As String) As String
        Throw New NotImplementedException("PLACEHOLDER NewFolder")
    End Function

    Public Function GetFoldersToMoveIn(ByVal sUserIdOrRole As String, ByVal sFolder As String) As DataTable
        Throw New NotImplementedException("PLACEHOLDER GetFoldersToMoveIn")
    End Function

    Public Function GetFormTableProp(ByVal sUserIdOrRole As String, ByVal sDbTable As String) As DataSet
        Throw New NotImplementedException("PLACEHOLDER GetFormTableProp")
    End Function

    Public Function UpdateTableProperties(ByVal sUserIdOrRole As String, ByVal dtTableProps As DataTable) As String
        Throw New NotImplementedException("PLACEHOLDER UpdateTableProperties")
    End Function

    Public Function GetFormFieldProp(ByVal sUserIdOrRole As String, ByVal sDbTable As String, ByVal sField As String, ByVal bAddNewMode As Boolean) As DataSet
        Throw New NotImplementedException("PLACEHOLDER GetFormFieldProp")
    End Function

End Module
