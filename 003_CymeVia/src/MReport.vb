Public Module MReport

    Public Function GetFormReport(ByVal sReportName As String, ByVal sUserIdOrRole As String) As DataSet
        Throw New NotImplementedException("PLACEHOLDER GetFormReport")
    End Function

    Public Function GetFieldsDataTableForReport(ByVal sSql As String, ByVal sDbTable As String, Optional ByRef sMsg As String = "") As DataTable
        Throw New NotImplementedException("PLACEHOLDER GetFieldsDataTableForReport")
    End Function

    Public Function ShowReportInHtml(ByVal sReportTitle As String, ByVal sTemplate As String, ByVal sDbTable As String, ByVal sSql As String, ByVal dtFields As DataTable, ByVal sGroupField As String, ByVal bGroupCount As Boolean, ByVal sSubtotalFields As String, ByVal sSortExp As String, ByVal sFilters As String, ByVal sGrandTotals As String, ByVal sChartFields As String, ByVal bChartAtFirst As Boolean, ByVal bChartAtEnd As Boolean, ByVal bChartBySubtotals As Boolean, ByVal bPrintFilters As Boolean, ByVal sStyles As String, ByVal sTemplateHtml As String, ByVal sTargetFile As String) As String
        Throw New NotImplementedException("PLACEHOLDER ShowReportInHtml")
    End Function

    Public Function SaveReport(ByVal sReportName As String, ByVal sFormXml As String, ByVal sUserIdOrRole As String) As String
        Throw New NotImplementedException("PLACEHOLDER SaveReport")
    End Function

    Public Function DeleteReport(ByVal sUserIdOrRole As String, ByVal sReportTitle As String) As String
        Throw New NotImplementedException("PLACEHOLDER DeleteReport")
    End Function

End Module
