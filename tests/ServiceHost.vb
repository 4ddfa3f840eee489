' Test helper: a copy of the application folder (settings and demo database) in a new temp folder,
' started through the example host as the web service starts CService1.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module ServiceHost

    Friend Function StartNew() As String
        Dim sSource As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "app")
        Dim sAppFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "app" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(sAppFolder)
        For Each sFile As String In IO.Directory.GetFiles(sSource)
            If Not sFile.EndsWith(".mdb") Then IO.File.Copy(sFile, IO.Path.Combine(sAppFolder, IO.Path.GetFileName(sFile)))
        Next
        CymeVia.CService1.CloseDb() ' the shared connection of an earlier start, left open, would be used again
        Example.Host.Start(sAppFolder)
        Return sAppFolder
    End Function

End Module
