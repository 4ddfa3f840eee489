''' <summary>
''' The file helpers create a temporary folder, put one small file in it and delete it by pattern. A
''' Finally removes the folder tree even when an assert fails. A fresh session is then opened, and
''' one setting is saved, read, deleted and read again under an application name made unique with a
''' Guid.
''' </summary>
Public Class FilesTests

    <Fact>
    Public Sub FilesAndSettings()
        Dim sFolder As String = MFiles.BuildPath(System.IO.Path.GetTempPath(), "ixbevex_" & Guid.NewGuid().ToString("N"))
        Try
            Assert.Equal(sFolder, MFiles.CreateFolder(sFolder))
            Assert.True(MFiles.FolderExists(sFolder))
            Dim sFile As String = MFiles.BuildPath(sFolder, "\data.v2.bin")
            ' The backslash that leads the file part is not doubled when it is joined to the
            ' folder.
            Assert.Equal(sFolder & "\data.v2.bin", sFile)
            MFiles.FromArrayToFile(New Byte() {1, 2, 3}, sFile)
            Assert.True(MFiles.FileExists(sFile))
            Assert.Equal(New Byte() {1, 2, 3}, MFiles.FromFileToArray(sFile))
            Assert.Equal("bin", MFiles.GetFileExtention(sFile))
            Assert.Equal("data.v2", MFiles.GetShortFileName(sFile, False))
            Assert.Equal("data_2.mdb", MFiles.GetNewFileName(sFolder, "mdb", "data"))
            Assert.Equal(1, MFiles.GetFilesInFolderDataTable(sFolder, "", False).Rows.Count)
            ' The spaces at both ends are trimmed, and the inner space and the colon become
            ' underscores.
            Assert.Equal("my_file_1.txt", MFiles.RemoveIllegalChars(" my file:1.txt "))
            ' The upper-case pattern still matches the lower-case file, and the call returns how
            ' many files it deleted.
            Assert.Equal(1, MFiles.DeleteFilesByPattern(sFolder, "*.BIN", False))
            Assert.False(MFiles.FileExists(sFile))
        Finally
            System.IO.Directory.Delete(sFolder, True)
        End Try
        WebContext.NewSession()
        Dim sApp As String = "IxbeVexTests" & Guid.NewGuid().ToString("N")
        Assert.Equal("1", MRegistry.MySaveSetting("Key", "Value", "Settings", sApp))
        Assert.Equal("Value", MRegistry.MyGetSetting("Key", "", "Settings", sApp))
        MRegistry.MyDeleteSetting("Key", "Settings", sApp)
        Assert.False(MRegistry.SettingExists("Key", "Settings", sApp))
        Assert.Equal("none", MRegistry.MyGetSetting("Key", "none", "Settings", sApp))
    End Sub

End Class
