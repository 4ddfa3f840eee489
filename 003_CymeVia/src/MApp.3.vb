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

    Public Function GetFormScanPath(ByVal sUserIdOrRole As String, ByVal sDbTable As String) As DataSet
        Throw New NotImplementedException("PLACEHOLDER GetFormScanPath")
    End Function

    Public Function DoScanPath(ByVal sUserIdOrRole As String, ByVal sFolder As String, ByVal bIncludeSubfolders As Boolean, ByVal sFileMask As String, ByVal sDbTable As String) As String
        Throw New NotImplementedException("PLACEHOLDER DoScanPath")
    End Function

    Public Function ImportScanedFiles(ByVal sUserIdOrRole As String, ByVal sDbTable As String, ByVal sFiles As String, ByVal dtMapping As DataTable) As String
        Throw New NotImplementedException("PLACEHOLDER ImportScanedFiles")
    End Function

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
