Partial Public Module MApp

    Public Function GetFormScanPath(ByVal sUserIdOrRole As String, ByVal sDbTable As String) As DataSet
        Throw New NotImplementedException("PLACEHOLDER GetFormScanPath")
    End Function

    Public Function DoScanPath(ByVal sUserIdOrRole As String, ByVal sFolder As String, ByVal bIncludeSubfolders As Boolean, ByVal sFileMask As String, ByVal sDbTable As String) As String
        Throw New NotImplementedException("PLACEHOLDER DoScanPath")
    End Function

    Public Function ImportScanedFiles(ByVal sUserIdOrRole As String, ByVal sDbTable As String, ByVal sFiles As String, ByVal dtMapping As DataTable) As String
        Throw New NotImplementedException("PLACEHOLDER ImportScanedFiles")
    End Function

End Module
