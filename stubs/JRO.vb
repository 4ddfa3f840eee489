' Stand-in for JRO (Jet and Replication Objects, CreateObject("JRO.JetEngine")), a COM component
' that can't be had here: CompactDatabase writes a compacted copy of the source SQLite file (as the
' OLE DB stand-in reads its connection string) to the destination's Data Source, through SQLite's
' VACUUM INTO. As Jet, it fails when the destination file exists. Only the member the code calls.
Namespace JRO

    <System.Runtime.InteropServices.ProgId("JRO.JetEngine")>
    Public Class JetEngine

        Public Sub CompactDatabase(ByVal sSourceConnection As String, ByVal sDestConnection As String)
            Dim oBuilder As New System.Data.Common.DbConnectionStringBuilder With {.ConnectionString = sDestConnection}
            Dim sDest As String = CStr(oBuilder("Data Source")).Replace("\"c, System.IO.Path.DirectorySeparatorChar)
            If System.IO.File.Exists(sDest) Then Throw New System.IO.IOException("Database already exists.")
            Using oCon As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & OleDbConnection.DbFile(sSourceConnection) & ";FailIfMissing=True")
                oCon.Open()
                Using oCmd As New Mono.Data.Sqlite.SqliteCommand("VACUUM INTO '" & Replace(sDest, "'", "''") & "'", oCon)
                    oCmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

    End Class

End Namespace
