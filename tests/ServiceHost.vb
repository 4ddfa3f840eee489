' Test helper: a copy of the application folder (settings and demo database) in a new temp folder,
' started through the example host as the web service starts CService1.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module ServiceHost

    Friend Function StartNew() As String
        Dim sSource As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "app")
        Dim sAppFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "app" & Guid.NewGuid.ToString("N"))
        For Each sFile As String In IO.Directory.GetFiles(sSource, "*", IO.SearchOption.AllDirectories)
            Dim sTarget As String = IO.Path.Combine(sAppFolder, sFile.Substring(sSource.Length + 1))
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(sTarget))
            If Not sFile.EndsWith(".mdb") Then IO.File.Copy(sFile, sTarget)
        Next
        CymeVia.CService1.CloseDb() ' the shared connection of an earlier start, left open, would be used again
        CymeVia.CService1.ClearStructureVariables() ' and so would its cached outline of the tables
        Example.Host.Start(sAppFolder)
        Return sAppFolder
    End Function

End Module
