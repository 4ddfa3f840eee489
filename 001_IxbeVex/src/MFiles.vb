' Wraps the .NET file system and My.Computer.FileSystem into string-based helpers: building and
' splitting Windows paths, classifying strings as file or folder names, reading and writing files,
' deleting, copying and moving files, and listing folder contents as DataTables. Most path helpers
' return empty strings instead of raising, and several use On Error Resume Next, so failures
' usually show up as empty or default results. The path splitters (GetPathToFile,
' GetShortFileName, GetEndingFolder) rely on IsFileName, FolderExists and the MStrings substring
' helpers, and the batch functions chain BuildPath, IsShortFileName and the single-file
' operations. No state is shared between calls.
Option Explicit On

Imports System.IO
Imports System.Text

Imports IxbeVex.MDatasets
Imports IxbeVex.MStrings

Public Module MFiles

#Region "Основные функции"

    Public Function FileExists(ByVal sFile As String) As Boolean
        FileExists = My.Computer.FileSystem.FileExists(sFile)
    End Function

    Public Function FolderExists(ByVal sFolder As String) As Boolean
        FolderExists = My.Computer.FileSystem.DirectoryExists(sFolder)
    End Function

    ''' <summary>
    ''' Joins a folder and a file name with exactly one backslash: a backslash is added after a
    ''' non-empty folder that lacks one, and the file part goes through RemoveStartSubstr with a
    ''' backslash. Assuming that drops a leading backslash, "C:\a" and "\b.txt" give "C:\a\b.txt".
    ''' An empty folder yields the file part alone.
    ''' </summary>
    Public Function BuildPath(ByVal sFolder As String, ByVal sFile As String) As String
        BuildPath = ""
        BuildPath = sFolder
        If BuildPath > "" Then
            If Right(BuildPath, 1) <> "\" Then BuildPath = BuildPath + "\"
        End If
        BuildPath = BuildPath + RemoveStartSubstr(sFile, "\", False, False)
    End Function

    Public Function GetExistentFileName(ByVal sFile As String) As String

        Dim bFileExists As Boolean
        bFileExists = FileExists(sFile)
        If bFileExists Then
            GetExistentFileName = sFile
        Else
            GetExistentFileName = ""
        End If

    End Function

    ''' <summary>
    ''' The loop does not stop at the first hit, so when several candidates exist the last one in
    ''' argument order is returned. An empty argument list gives UBound -1, the loop is skipped, and
    ''' the result is "".
    ''' </summary>
    Public Function GetOneOfExistentFileName(ByVal ParamArray a_sFiles() As String) As String

        Dim lFilesNo As Integer
        Dim i As Integer
        Dim sFile As String
        Dim bFileExists As Boolean

        GetOneOfExistentFileName = ""

        lFilesNo = UBound(a_sFiles)
        For i = 0 To lFilesNo
            sFile = a_sFiles(i)
            bFileExists = FileExists(sFile)
            If bFileExists Then
                GetOneOfExistentFileName = sFile
            End If
        Next

    End Function

    ''' <summary>
    ''' Returns one of three things: the folder path once it exists, "" if it still does not exist,
    ''' or the fixed prefix plus the error text if CreateDirectory raised. Callers must tell these
    ''' apart by content. An already existing folder is not an error and returns its path.
    ''' </summary>
    Public Function CreateFolder(ByVal sFolder As String) As String

        On Error GoTo L0
        My.Computer.FileSystem.CreateDirectory(sFolder)

        If My.Computer.FileSystem.DirectoryExists(sFolder) Then
            CreateFolder = sFolder
        Else
            CreateFolder = ""
        End If
        Exit Function
L0:
        CreateFolder = "ОШИБКА: " + Err.Description
    End Function

    ''' <summary>
    ''' Overwrites an existing target. Errors are swallowed, and the result only checks that the
    ''' target exists afterwards.
    ''' </summary>
    Public Function CopyFile(ByVal sSourceFile As String, ByVal sTargetFile As String) As Boolean
        On Error Resume Next
        My.Computer.FileSystem.CopyFile(sSourceFile, sTargetFile, True)
        CopyFile = My.Computer.FileSystem.FileExists(sTargetFile)
    End Function

    ''' <summary>
    ''' Does not overwrite, and errors are swallowed. The result only reports whether the target
    ''' exists afterwards, so a target that was already there also returns True.
    ''' </summary>
    Public Function MoveFile(ByVal sSourceFile As String, ByVal sTargetFile As String) As Boolean
        On Error Resume Next
        My.Computer.FileSystem.MoveFile(sSourceFile, sTargetFile)
        MoveFile = My.Computer.FileSystem.FileExists(sTargetFile)
    End Function

    ''' <summary>
    ''' A name counts as short when it is non-empty and has no backslash or forward slash, so it is
    ''' joined to a base folder by the callers below.
    ''' </summary>
    Public Function IsShortFileName(ByVal sFile As String) As Boolean
        If sFile = "" Then
            IsShortFileName = False
        Else
            IsShortFileName = Not Contains(sFile, "\", False, 0) And Not Contains(sFile, "/", False, 0)
        End If
    End Function

    Public Function GetMyDocumentsFolder() As String
        GetMyDocumentsFolder = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
    End Function

    ''' <summary>
    ''' Splits a path into its folder, keeping the trailing backslash unless bRemoveSlashFromEnd is
    ''' set, and returns the part after the last backslash through sShortFile_out. For example,
    ''' "C:\Data\x.txt" gives "C:\Data\" with "x.txt". A string that does not look like a file name
    ''' but names an existing folder is returned unchanged, with an empty short name.
    ''' </summary>
    Public Function GetPathToFile(ByVal sFullFileName As String, Optional ByVal bRemoveSlashFromEnd As Boolean = False, Optional ByRef sShortFile_out As String = "") As String

        Dim lPos As Integer
        Dim sFolder As String
        Dim bFileOrFolderOrSomthing As Boolean

        On Error Resume Next

        sShortFile_out = ""
        sFolder = ""

        bFileOrFolderOrSomthing = IsFileName(sFullFileName)
        ' The file-like branch does nothing here. It only stops the folder check from running, so
        ' file names always go to the split below.
        If bFileOrFolderOrSomthing Then
            Debug.Assert(True)
        Else
            bFileOrFolderOrSomthing = FolderExists(sFullFileName)
            If bFileOrFolderOrSomthing Then
                sFolder = sFullFileName
            End If
        End If

        ' Reached for file-like names and for non-existing paths. With no backslash at all, the
        ' folder is "" and the short name stays "".
        If sFolder = "" Then
            lPos = InStrRev(sFullFileName, "\")
            If lPos > 0 Then
                sFolder = Left(sFullFileName, lPos)
                sShortFile_out = Mid(sFullFileName, lPos + 1)
            Else
                sFolder = ""
            End If
            If bRemoveSlashFromEnd Then
                sFolder = RemoveEndSubstrs(sFolder, True, "\")
            End If
        End If

        GetPathToFile = sFolder

    End Function

    ''' <summary>
    ''' Climbs one level from a file or folder path. For "C:\a\b\c.txt", GetPathToFile gives
    ''' "C:\a\b\", the trailing slash is removed to get "C:\a\b", the last backslash sits at
    ''' position 5, and Left of the original string gives "C:\a\".
    ''' </summary>
    Public Function GetPreviousFolder(ByVal sFullFileName As String, Optional ByVal bEndSlash As Boolean = True) As String
        Dim lPos As Integer
        Dim sFolder As String

        ' Only names ending in a dot and exactly three characters are treated as files. Other
        ' names are handled as folders.
        If sFullFileName Like "*.???" Or sFullFileName Like "*.???" Then
            sFolder = GetPathToFile(sFullFileName)
        Else
            sFolder = sFullFileName
        End If

        sFolder = RemoveEndSubstr(sFolder, "\", False, True)

        lPos = InStrRev(sFolder, "\")
        If lPos > 0 Then
            ' The cut position comes from the trimmed string but is applied to the original input.
            ' Both start with the same characters, so the prefix matches.
            sFolder = Left(sFullFileName, lPos)
        Else
            sFolder = ""
        End If

        If bEndSlash Then
            If Not EndsWith(sFolder, "\", False) Then
                sFolder = sFolder + "\"
            End If
        Else
            sFolder = RemoveEndSubstrs(sFolder, True, "\")
        End If

        GetPreviousFolder = sFolder

    End Function

    ''' <summary>
    ''' Three- and four-character extensions are taken straight from the end, so "photo.jpeg" gives
    ''' "jpeg". Other names fall back to the text after the last dot, taken from the last path
    ''' segment when a backslash is present. An empty input leaves the result as Nothing rather than
    ''' "".
    ''' </summary>
    Public Function GetFileExtention(ByVal sFile As String, Optional ByVal bWithDot As Boolean = False) As String
        Dim sExt As String
        On Error Resume Next
        If sFile > "" Then
            If sFile Like "*.[0-9A-z][0-9A-z][0-9A-z]" Then
                sExt = Right(sFile, 3)
            ElseIf sFile Like "*.[0-9A-z][0-9A-z][0-9A-z][0-9A-z]" Then
                sExt = Right(sFile, 4)
            Else
                If Contains(sFile, "\", True, 0) Then
                    sExt = AfterSubstrRev(AfterSubstrRev(sFile, "\", True, False, False, -1, 0), ".", True, False, False, -1, 0)
                Else
                    sExt = AfterSubstrRev(sFile, ".", True, False, False, -1, 0)
                End If
            End If
            If bWithDot And sExt > "" Then
                sExt = "." + sExt
            End If

            GetFileExtention = sExt
        End If
    End Function

    ''' <summary>
    ''' Cuts at the last dot anywhere in the string, so a dot in a folder name is also treated as an
    ''' extension marker when the file itself has none.
    ''' </summary>
    Public Function RemoveFileExtention(ByVal sFile As String) As String
        On Error Resume Next
        Dim lPos As Integer
        RemoveFileExtention = sFile
        If RemoveFileExtention > "" Then
            lPos = InStrRev(RemoveFileExtention, ".")
            If lPos > 0 Then
                RemoveFileExtention = Left(RemoveFileExtention, lPos - 1)
            End If
        End If
    End Function

    ''' <summary>
    ''' Takes the text after the last backslash and, when bWithExtension is False, drops everything
    ''' from the last dot onwards. For example, "C:\a\b.tar.gz" gives "b.tar".
    ''' </summary>
    Public Function GetShortFileName(ByVal sFullFileName As String, Optional ByVal bWithExtension As Boolean = True) As String

        Dim sShortFileName As String
        Dim lPos As Integer

        sShortFileName = ""
        sShortFileName = sFullFileName

        lPos = InStrRev(sFullFileName, "\")
        If lPos > 0 Then
            sShortFileName = Mid(sFullFileName, lPos + 1)
        End If
        If Not bWithExtension Then
            lPos = InStrRev(sShortFileName, ".")
            If lPos > 0 Then
                sShortFileName = Left(sShortFileName, lPos - 1)
            End If
        End If

        GetShortFileName = sShortFileName

    End Function

    ''' <summary>
    ''' Searches sFolder1 for files matching sPattern (through LikesAny) and not matching
    ''' sExceptPattern, and returns the FileInfo with the shortest name as a late-bound Object. If
    ''' nothing matches, sFolder2 and then sFolder3 are searched the same way. If sFolder1 does not
    ''' exist, the function returns Nothing at once and the fallbacks are not tried.
    ''' </summary>
    Public Function GetFileByPattern( _
            sPattern As String, _
            bMatchCase As Boolean, _
            ByVal sFolder1 As String, _
            Optional ByVal sFolder2 As String = "", _
            Optional ByVal sFolder3 As String = "", _
            Optional ByVal sExceptPattern As String = "" _
    ) As Object
        Dim bStringsAreLike As Boolean
        Dim sShortFileName As String
        Dim coll As Collection
        Dim oShortestFile As Object
        Dim oFile As Object

        oShortestFile = Nothing

        If Not FolderExists(sFolder1) Then
            GetFileByPattern = Nothing
            Exit Function
        End If

        coll = New Collection
        With My.Computer.FileSystem.GetDirectoryInfo(sFolder1)
            For Each oFile In .GetFiles
                sShortFileName = oFile.Name
                bStringsAreLike = LikesAny(sShortFileName, bMatchCase, sPattern)
                If bStringsAreLike Then
                    If sExceptPattern > "" Then
                        If Not sShortFileName Like sExceptPattern Then
                            ' Starts as the last match added. The loop below replaces it only with
                            ' a strictly shorter name, so ties keep whichever candidate is
                            ' current.
                            oShortestFile = oFile
                            coll.Add(oFile)
                        End If
                    Else
                        oShortestFile = oFile
                        coll.Add(oFile)
                    End If
                End If
            Next
        End With

        ' When nothing matched, the collection is empty and this loop never touches Nothing.
        For Each oFile In coll
            If Len(oFile.Name) < Len(oShortestFile.Name) Then
                oShortestFile = oFile
            End If
        Next

        If oShortestFile Is Nothing And sFolder2 > "" Then
            ' The recursive calls pass no further fallback folders, so the search goes at most
            ' three folders deep, one level each.
            oShortestFile = GetFileByPattern(sPattern, bMatchCase, sFolder2, , , sExceptPattern)
        End If
        If oShortestFile Is Nothing And sFolder3 > "" Then
            oShortestFile = GetFileByPattern(sPattern, bMatchCase, sFolder3, , , sExceptPattern)
        End If
        GetFileByPattern = oShortestFile
    End Function

    ''' <summary>
    ''' Returns the name of the last folder in a path. "C:\a\b\" gives "b". An existing file such as
    ''' "C:\a\b\f.txt" first loses its file name and also gives "b". Any other string yields its
    ''' last backslash-separated segment, even when it is a file name that does not exist.
    ''' </summary>
    Public Function GetEndingFolder(ByVal sPath As String) As String
        Dim bFileExists As Boolean
        If Trim(sPath) = "" Then
            GetEndingFolder = ""
            Exit Function
        End If

        GetEndingFolder = ""
        GetEndingFolder = sPath

        If EndsWith(GetEndingFolder, "\", False) Then
            GetEndingFolder = RemoveEndSubstr(GetEndingFolder, "\", False, True)
            GetEndingFolder = AfterSubstrRev(GetEndingFolder, "\", False, False, False, -1, 0)
        Else
            bFileExists = FileExists(GetEndingFolder)
            If bFileExists Then
                GetEndingFolder = BeforeSubstrRev(GetEndingFolder, "\", False, False)
                GetEndingFolder = AfterSubstrRev(GetEndingFolder, "\", False, False, False, -1, 0)
            Else
                GetEndingFolder = AfterSubstrRev(GetEndingFolder, "\", False, False, False, -1, 0)
            End If
        End If

    End Function

#Region "Берём из файла/записываем в файл"

    ''' <summary>
    ''' Reads the whole file into memory. The length is converted with Convert.ToInt32, so a file
    ''' above Int32.MaxValue bytes raises OverflowException. An open failure raises before the Try
    ''' block, because the stream is created first.
    ''' </summary>
    Public Function FromFileToArray(ByVal sFile As String) As Byte()

        Dim br As Byte()
        Dim fs As New FileStream(sFile, FileMode.Open, FileAccess.Read, FileShare.Read)
        Dim bw As BinaryReader
        Try
            bw = New BinaryReader(fs)
            br = bw.ReadBytes(Convert.ToInt32(fs.Length))
            bw.Close()
        Finally
            fs.Close()
        End Try
        FromFileToArray = br

    End Function

    ''' <summary>
    ''' Writes the table as delimited text, one line per row, with an optional header line of column
    ''' captions. A column is written only when its name is found as a whole word in sCheckedFields.
    ''' The header and the rows use the same test, so they line up. Errors are suppressed
    ''' throughout.
    ''' </summary>
    Public Sub WriteToTextFileByDataTable(ByRef dtA As DataTable, _
                                ByVal sTargetFile As String, _
                                Optional ByVal sDelimiter As String = ";", _
                                Optional ByVal bFieldHeaders As Boolean = False, _
                                Optional bFieldFooters As Boolean = False, _
                                Optional ByVal sCheckedFields As String = "")


        On Error Resume Next
        Dim i, j As Integer
        Dim oFileStream As FileStream
        Dim bIfFieldNameWithCaption As Boolean
        Dim sSource, sTarget As String, sValue As String

        ' A table that fails the DataTableIsOpen check still produces a file, but an empty one.
        If DataTableIsOpen(dtA, True, False, 0) Then
            sSource = dtA.TableName
        Else
            oFileStream = File.Create(sTargetFile)
            oFileStream.Close()
            Exit Sub
        End If

        If sDelimiter = "" Then sDelimiter = ";"

        ' The old file is removed before File.Create, so stale content never survives.
        If File.Exists(sTargetFile) Then File.Delete(sTargetFile)

        oFileStream = File.Create(sTargetFile)
        If bFieldHeaders Then
            sValue = ""
            With dtA
                For j = 0 To .Columns.Count - 1
                    sTarget = "" : bIfFieldNameWithCaption = False
                    sTarget = .Columns(j).ColumnName
                    bIfFieldNameWithCaption = ContainsWholeWord(sCheckedFields, sTarget, False, "[!A-zА-я0-9_]", 0, "", "")
                    If bIfFieldNameWithCaption Then
                        sValue = IIf(sValue > "", sValue + sDelimiter, "") & .Columns(j).Caption
                    End If
                Next
                AddText(oFileStream, sValue + Environment.NewLine)
            End With
        End If
        With dtA
            For i = 0 To .Rows.Count - 1
                sValue = ""
                For j = 0 To .Columns.Count - 1
                    sTarget = "" : bIfFieldNameWithCaption = False
                    sTarget = .Columns(j).ColumnName
                    bIfFieldNameWithCaption = ContainsWholeWord(sCheckedFields, sTarget, False, "[!A-zА-я0-9_]", 0, "", "")
                    If bIfFieldNameWithCaption Then
                        ' Values are joined with the delimiter as they are, through ToString, so
                        ' DBNull becomes an empty field.
                        sValue = IIf(sValue > "", sValue + sDelimiter, "") & .Rows(i).Item(j).ToString
                    End If
                Next
                AddText(oFileStream, sValue + Environment.NewLine)
            Next
        End With
        oFileStream.Close()

    End Sub

    ''' <summary>
    ''' Appends UTF-8 bytes at the stream's current position. GetBytes never emits the byte order
    ''' mark, so the file has none even though the encoding is built with BOM enabled.
    ''' </summary>
    Private Sub AddText(ByRef oFileStream As FileStream, ByVal sValue As String)

        Dim bytVal As Byte()

        bytVal = New UTF8Encoding(True).GetBytes(sValue)
        oFileStream.Write(bytVal, 0, bytVal.Length)

    End Sub

    ''' <summary>
    ''' Replaces any existing file. If the target folder does not exist, the function returns
    ''' without writing. FileMode.CreateNew is safe here because the old file was deleted just
    ''' before.
    ''' </summary>
    Public Sub FromArrayToFile(ByVal a_bytValues As Byte(), ByVal sFile As String)

        Dim bw As BinaryWriter
        Dim fs As FileStream

        If FileExists(sFile) Then Kill(sFile)
        If Not FolderExists(GetPathToFile(sFile)) Then Exit Sub

        fs = New FileStream(sFile, FileMode.CreateNew)
        bw = New BinaryWriter(fs)
        bw.Write(a_bytValues)
        bw.Close()
        fs.Close()

    End Sub

    Public Sub CreatePictureFile(ByVal a_bytValues As Byte(), ByVal sFile As String)
        FromArrayToFile(a_bytValues, sFile)
    End Sub

#End Region

#End Region

#Region "Удаление файлов"

    ''' <summary>
    ''' Deletes the folder recursively with all its contents. Returns False only when it did not
    ''' exist, and any IO exception propagates to the caller.
    ''' </summary>
    Public Function DeleteFolder(ByVal sFolder As String) As Boolean
        Dim varDirectory As New DirectoryInfo(sFolder)
        DeleteFolder = False
        If varDirectory.Exists Then
            varDirectory.Delete(True)
            DeleteFolder = True
        End If
        varDirectory = Nothing
    End Function

    Public Function DeleteFileIfExists(ByVal sFile As String) As Boolean
        Dim varFile As New FileInfo(sFile)
        DeleteFileIfExists = False
        If varFile.Exists Then
            varFile.Delete()
            DeleteFileIfExists = True
        End If
        varFile = Nothing
    End Function

    Public Function DeleteFile(ByVal sFile As String) As Boolean
        DeleteFile = DeleteFileIfExists(sFile)
    End Function

    ''' <summary>
    ''' Deletes every file directly in sFolder whose name matches the pattern, without recursing,
    ''' and returns how many were deleted. A missing folder returns the Integer default of 0.
    ''' </summary>
    Public Function DeleteFilesByPattern(ByVal sFolder As String, _
            ByVal sPattern As String, bMatchCase As Boolean _
            ) As Integer
        Dim sShortFileName As String
        Dim i As Integer
        Dim oFile As FileInfo

        If Not FolderExists(sFolder) Then Exit Function

        With My.Computer.FileSystem.GetDirectoryInfo(sFolder)
            For Each oFile In .GetFiles
                sShortFileName = oFile.Name
                If LikesAny(sShortFileName, bMatchCase, sPattern) Then
                    oFile.Delete()
                    i = i + 1
                End If
            Next
        End With
        DeleteFilesByPattern = i
    End Function

    ''' <summary>
    ''' Only files whose creation date lies more than iDaysPassed calendar days back are deleted.
    ''' DateDiff in days counts midnight crossings, so with the default 1, a file created yesterday
    ''' (diff 1) is kept and one from two days ago (diff 2) is deleted.
    ''' </summary>
    Public Function DeleteOldFilesByPattern(ByVal sFolder As String, _
            ByVal sPattern As String, bMatchCase As Boolean, _
            Optional ByVal iDaysPassed As Integer = 1 _
            ) As Integer
        Dim sShortFileName As String
        Dim dt As Date
        Dim i As Integer
        Dim oFile As FileInfo

        If Not FolderExists(sFolder) Then Exit Function

        With My.Computer.FileSystem.GetDirectoryInfo(sFolder)
            For Each oFile In .GetFiles
                sShortFileName = oFile.Name
                If LikesAny(sShortFileName, bMatchCase, sPattern) Then
                    dt = oFile.CreationTime
                    If DateDiff(DateInterval.Day, dt, Now) > iDaysPassed Then
                        oFile.Delete()
                        i = i + 1
                    End If
                End If
            Next
        End With
        DeleteOldFilesByPattern = i

    End Function

#End Region

    ''' <summary>
    ''' Proposes a name by counting existing files that start with sPrefix, case-sensitive. With
    ''' none, "NewDatabase" and ".mdb" give "NewDatabase.mdb". With two, they give
    ''' "NewDatabase_3.mdb". This is a count rather than a probe, so the proposed name can still
    ''' exist when the existing numbers have gaps.
    ''' </summary>
    Public Function GetNewFileName(ByVal sFolder As String, ByVal sExt As String, _
                                   Optional ByVal sPrefix As String = "NewDatabase") As String
        Dim sShortName As String
        Dim i As Integer
        Dim oFile As FileInfo
        If Not FolderExists(sFolder) Then Return ""
        With My.Computer.FileSystem.GetDirectoryInfo(sFolder)
            For Each oFile In .GetFiles
                sShortName = oFile.Name
                If LikesAny(sShortName, True, sPrefix & "*") Then i += 1
            Next
        End With
        ' Concatenation binds looser than +, so "_" & i + 1 appends i+1. A leading dot in sExt is
        ' kept and not doubled.
        GetNewFileName = sPrefix & IIf(i > 0, "_" & i + 1, "") _
                                 & IIf(sExt Like ".*", "", ".") & sExt
        Return Trim(GetNewFileName)
    End Function

    ''' <summary>
    ''' Turns a string into something usable as a file or field name. It trims the string, replaces
    ''' tabs with "_", drops NUL characters, optionally replaces spaces and colons, and keeps only
    ''' the text before the first CR or LF. It then removes path and wildcard characters plus up to
    ''' five caller-supplied ones.
    ''' </summary>
    Public Function RemoveIllegalChars( _
            ByVal sFieldOrFile As String, _
            Optional ByVal sReplaceSpacesWith As String = "_", _
            Optional ByVal sReplaceColonsWith As String = "_", _
            Optional ByVal lMaxLength As Integer = 0, _
            Optional ByVal sIllegalChar1 As String = "", _
            Optional ByVal sIllegalChar2 As String = "", _
            Optional ByVal sIllegalChar3 As String = "", _
            Optional ByVal sIllegalChar4 As String = "", _
            Optional ByVal sIllegalChar5 As String = "" _
    ) As String
        Dim sName As String

        sName = Trim(sFieldOrFile)
        ' Tabs are converted before the removal list runs, so the Chr(9) entry below never finds
        ' one.
        sName = Replace(sName, Chr(9), "_")
        sName = Replace(sName, Chr(0), "")
        If sReplaceSpacesWith > "" Then sName = Replace(sName, " ", sReplaceSpacesWith)
        If ContainsAny(sName, False, Chr(13), Chr(10)) Then
            sName = BeforeNearestSubstr(sName, True, Chr(13), Chr(10))
        End If
        If sReplaceColonsWith > "" Then sName = Replace(sName, ":", sReplaceColonsWith)
        sName = RemoveSubstrs(sName, True, "\", "/", _
            "*", "?", Chr(34), "<", ">", "|", _
            Chr(9), _
            "[", "]", "!")

        If sIllegalChar1 > "" Then sName = Replace(sName, sIllegalChar1, "")
        If sIllegalChar2 > "" Then sName = Replace(sName, sIllegalChar2, "")
        If sIllegalChar3 > "" Then sName = Replace(sName, sIllegalChar3, "")
        If sIllegalChar4 > "" Then sName = Replace(sName, sIllegalChar4, "")
        If sIllegalChar5 > "" Then sName = Replace(sName, sIllegalChar5, "")
        ' The length cut comes before the final Trim, so the result can be shorter than
        ' lMaxLength.
        If lMaxLength > 0 Then sName = Left(sName, lMaxLength)

        RemoveIllegalChars = Trim(sName)

    End Function

#Region "Dir-информация"

    ''' <summary>
    ''' Builds a "Files" table with subfolder rows first (when bShowSubFolders is set), then file
    ''' rows, each with a web link from MWeb.TranslateToWebUrl and its dates. Returns Nothing for an
    ''' empty or missing folder.
    ''' </summary>
    Public Function GetFilesInFolderDataTable( _
        ByVal sFolder As String, _
        Optional ByVal sAbsoluteUri As String = "", _
        Optional ByVal bShowSubFolders As Boolean = True, _
        Optional ByVal sFilesPattern As String = "", _
        Optional bRemoveExtention As Boolean = False) As DataTable

        Dim sFullFileName As String
        Dim sShortFileName As String
        Dim oFileInfo As FileInfo
        Dim folderInfo As DirectoryInfo
        Dim files As DataTable
        Dim dSizeKb As Double
        Dim dCreatedOn As Date
        Dim dLastModifiedOn As Date

        If sFolder = "" Then GetFilesInFolderDataTable = Nothing : Exit Function

        If Not FolderExists(sFolder) Then
            GetFilesInFolderDataTable = Nothing
            Exit Function
        Else
            files = New DataTable
            With files
                .TableName = "Files"
                .Columns.Add("ObjectType", GetType(String))
                .Columns.Add("FileIcon", GetType(String))
                .Columns.Add("FileName", GetType(String))
                .Columns.Add("FileLink", GetType(String))
                .Columns.Add("FileSize", GetType(Double))
                .Columns.Add("Created", GetType(Date))
                .Columns.Add("Modified", GetType(Date))
            End With

            If bShowSubFolders Then
                With My.Computer.FileSystem.GetDirectoryInfo(sFolder)
                    For Each folderInfo In .GetDirectories
                        sShortFileName = folderInfo.Name
                        sFullFileName = MWeb.TranslateToWebUrl(sFolder, sShortFileName, sAbsoluteUri)
                        dCreatedOn = folderInfo.CreationTime
                        dLastModifiedOn = folderInfo.LastWriteTime
                        files.Rows.Add("Folder", "", sShortFileName, sFullFileName, Nothing, dCreatedOn, dLastModifiedOn)
                    Next
                End With
            End If

            With My.Computer.FileSystem.GetDirectoryInfo(sFolder)
                For Each oFileInfo In .GetFiles
                    sShortFileName = oFileInfo.Name
                    ' The pattern is compared in lower case, so matching ignores case. An empty
                    ' pattern admits every file.
                    If sFilesPattern = "" OrElse LCase(sShortFileName) Like LCase(sFilesPattern) Then
                        sFullFileName = MWeb.TranslateToWebUrl(sFolder, sShortFileName, sAbsoluteUri)
                        ' Size is in kilobytes, rounded to two decimals, so 1536 bytes becomes
                        ' 1.5.
                        dSizeKb = Math.Round((oFileInfo.Length / 1024), 2)
                        dCreatedOn = oFileInfo.CreationTime
                        dLastModifiedOn = oFileInfo.LastWriteTime
                        ' The extension is removed only after the link is built, so FileLink still
                        ' points at the real file name.
                        If bRemoveExtention Then sShortFileName = RemoveFileExtention(sShortFileName)
                        files.Rows.Add("File", "", sShortFileName, sFullFileName, dSizeKb, dCreatedOn, dLastModifiedOn)
                    End If
                Next
            End With
            GetFilesInFolderDataTable = files
        End If
    End Function

    ''' <summary>
    ''' Lists the folder itself at level 0 and its subfolders depth-first down to level 5. Deeper
    ''' folders are not listed, and each parent is followed directly by its own subtree.
    ''' </summary>
    Public Function GetFoldersDataTable(ByVal sFolder As String) As DataTable
        Dim dtFolders As DataTable
        Dim dirInfo1 As DirectoryInfo
        Dim dirInfo2 As DirectoryInfo
        Dim dirInfo3 As DirectoryInfo
        Dim dirInfo4 As DirectoryInfo
        Dim dirInfo5 As DirectoryInfo

        If sFolder = "" Then GetFoldersDataTable = Nothing : Exit Function

        If Not FolderExists(sFolder) Then
            GetFoldersDataTable = Nothing
            Exit Function
        End If

        dtFolders = New DataTable

        With dtFolders
            .TableName = "Folders"
            .Columns.Add("FolderName", GetType(String))
            .Columns.Add("FullName", GetType(String))
            .Columns.Add("Level", GetType(Integer))
        End With
        ' The root row uses GetEndingFolder, so its name is the last path segment.
        dtFolders.Rows.Add(GetEndingFolder(sFolder), sFolder, 0)

        For Each dirInfo1 In My.Computer.FileSystem.GetDirectoryInfo(sFolder).GetDirectories
            dtFolders.Rows.Add(dirInfo1.Name, dirInfo1.FullName, 1)
            For Each dirInfo2 In My.Computer.FileSystem.GetDirectoryInfo(dirInfo1.FullName).GetDirectories
                dtFolders.Rows.Add(dirInfo2.Name, dirInfo2.FullName, 2)
                For Each dirInfo3 In My.Computer.FileSystem.GetDirectoryInfo(dirInfo2.FullName).GetDirectories
                    dtFolders.Rows.Add(dirInfo3.Name, dirInfo3.FullName, 3)
                    For Each dirInfo4 In My.Computer.FileSystem.GetDirectoryInfo(dirInfo3.FullName).GetDirectories
                        dtFolders.Rows.Add(dirInfo4.Name, dirInfo4.FullName, 4)
                        For Each dirInfo5 In My.Computer.FileSystem.GetDirectoryInfo(dirInfo4.FullName).GetDirectories
                            dtFolders.Rows.Add(dirInfo5.Name, dirInfo5.FullName, 5)
                        Next
                    Next
                Next
            Next
        Next

        GetFoldersDataTable = dtFolders

    End Function

#End Region

#Region "Шаблонные перемещения/копирование файлов"

    'Возвращается True, если Хоть что-то было сделано
    '
    Public Function DeleteFilesByLine( _
            ByVal sServerFolder As String, _
            ByVal sFilesLine As String, _
            Optional ByVal sDelim As String = "|", _
            Optional ByVal sDoNotTouchEnum As String = "" _
    ) As Boolean
        Dim i As Integer
        Dim sFile As String
        Dim vFiles() As String

        DeleteFilesByLine = False
        vFiles = Split(sFilesLine, sDelim)

        For i = 0 To UBound(vFiles)
            sFile = Trim(vFiles(i))
            If sFile = "" Then Continue For
            If sDoNotTouchEnum <> "" Then
                If ContainsWholeWord(sDoNotTouchEnum, sFile, False, "[!A-zА-я0-9_]", 0, "", "") Then Continue For
            End If
            If IsShortFileName(sFile) Then
                sFile = BuildPath(sServerFolder, sFile)
            End If
            If FileExists(sFile) Then
                If DeleteFile(sFile) Then
                    DeleteFilesByLine = True
                End If
            ElseIf FolderExists(sFile) Then
                If DeleteFolder(sFile) Then
                    DeleteFilesByLine = True
                End If
            End If
        Next

    End Function

    'Возвращается True, если Хоть что-то было сделано
    '
    Public Function CopyFilesByLine( _
            ByVal sServerFolder As String, _
            ByVal sFilesLine As String, _
            Optional ByVal sDelim As String = "|" _
    ) As Boolean
        Dim i As Integer
        Dim sSourceFile As String, sTargetFile As String
        Dim vFiles() As String

        CopyFilesByLine = False
        vFiles = Split(sFilesLine, sDelim)

        ' Each copy goes next to its source, named with a fixed prefix before the short name, and
        ' overwrites an earlier copy. Entries are not trimmed here, unlike in DeleteFilesByLine.
        For i = 0 To UBound(vFiles)
            sSourceFile = vFiles(i)
            If IsShortFileName(sSourceFile) Then
                sSourceFile = BuildPath(sServerFolder, sSourceFile)
            End If
            sTargetFile = _
                BuildPath(GetPathToFile(sSourceFile), "Копия " + GetShortFileName(sSourceFile))
            If CopyFile(sSourceFile, sTargetFile) Then
                CopyFilesByLine = True
            End If
        Next

    End Function

    'Возвращается True, если Хоть что-то было сделано
    '
    Public Function MoveFilesByLine( _
            ByVal sFilesLine As String, _
            ByVal sSourceFolder As String, _
            ByVal sTargetFolder As String, _
            Optional ByVal sDelim As String = "|" _
    ) As Boolean
        Dim i As Integer
        Dim sSourceFile As String, sTargetFile As String
        Dim vFiles() As String

        MoveFilesByLine = False
        vFiles = Split(sFilesLine, sDelim)

        ' Each non-empty entry is taken as a name relative to both folders, so the same relative
        ' name is moved from sSourceFolder to sTargetFolder.
        For i = 0 To UBound(vFiles)
            sSourceFile = vFiles(i)
            If sSourceFile > "" Then
                sSourceFile = BuildPath(sSourceFolder, sSourceFile)
                sTargetFile = BuildPath(sTargetFolder, vFiles(i))
                If MoveFile(sSourceFile, sTargetFile) Then
                    MoveFilesByLine = True
                End If
            End If
        Next

    End Function

#End Region

#Region "Creation/last save time"

    ''' <summary>
    ''' A missing file or an error leaves dt at its default, Date.MinValue, so callers should
    ''' compare against that rather than expect an exception.
    ''' </summary>
    Public Function GetFileCreationTime(ByVal sFile As String) As Date
        On Error Resume Next
        Dim dt As Date, fileInf As FileInfo
        If FileExists(sFile) Then
            fileInf = My.Computer.FileSystem.GetFileInfo(sFile)
            If Not fileInf Is Nothing Then
                dt = fileInf.CreationTime
            End If
        End If
        GetFileCreationTime = dt
    End Function

    ''' <summary>
    ''' Same rule as for files: a missing folder returns Date.MinValue.
    ''' </summary>
    Public Function GetFolderCreationTime(ByVal sFolder As String) As Date
        On Error Resume Next
        Dim dt As Date, dirInf As DirectoryInfo
        If FolderExists(sFolder) Then
            dirInf = My.Computer.FileSystem.GetDirectoryInfo(sFolder)
            If Not dirInf Is Nothing Then
                dt = dirInf.CreationTime
            End If
        End If
        GetFolderCreationTime = dt
    End Function

    'Поиск полного имени файла по паре краткое имя файла-Папка приложения
    '
    Public Function GuessFullFileName(ByVal sShortFile As String, ByVal sAppFolder As String) As String
        ' Tries a fixed list of candidate locations in order and returns the first one that
        ' exists. If none exists, it still returns the App_Data path under sAppFolder, so the
        ' caller gets a path that may not exist.
        Dim sFullFile As String

        On Error Resume Next
        'Сам я
        sFullFile = "C:\inetpub\wwwroot\EvreTro\App_Data\" + sShortFile
        If FileExists(sFullFile) Then GuessFullFileName = sFullFile : Exit Function
        'Клиентов на сервере – Клиенты -> Редактор SimpleSite
        '               Корень CD -> SimpleSite -> "C:\Inetpub\wwwroot\EvreTro"
        '                         -> Клиенты -> "C:\Inetpub\wwwroot\<Название клиента латиницей>"
        sFullFile = sAppFolder + "\EvreTro\App_Data\" + sShortFile

        If FileExists(sFullFile) Then GuessFullFileName = sFullFile : Exit Function

        sFullFile = sAppFolder + "\App_Data\" + sShortFile

        If FileExists(sFullFile) Then GuessFullFileName = sFullFile : Exit Function

        sFullFile = "c:\db\" + sShortFile

        If FileExists(sFullFile) Then GuessFullFileName = sFullFile : Exit Function

        sFullFile = "E:\Personal\VBProjects\prjClientsCount\" + sShortFile

        If FileExists(sFullFile) Then GuessFullFileName = sFullFile : Exit Function

        sFullFile = "E:\Personal\VBProjects\prjPatientsCount\" + sShortFile

        If FileExists(sFullFile) Then GuessFullFileName = sFullFile : Exit Function

        sFullFile = "E:\Personal\VBProjects\prjCookRecepts\" + sShortFile

        If FileExists(sFullFile) Then GuessFullFileName = sFullFile : Exit Function

        ' The last candidate takes the last segment of sAppFolder as a folder name under the fixed
        ' web root.
        sFullFile = "C:\Inetpub\wwwroot\" + AfterSubstrRev(sAppFolder, "\", False, False, False, -1, 0) _
                        + "\App_Data\" + sShortFile

        If FileExists(sFullFile) Then GuessFullFileName = sFullFile : Exit Function
        GuessFullFileName = sAppFolder + "\App_Data\" + sShortFile

    End Function

#End Region

#Region "Проверки"

    ''' <summary>
    ''' Decides from the text alone whether a string looks like a file name. There must be a dot
    ''' with no backslash after it. A suffix of 1 to 4 characters must be all letters, digits or
    ''' underscore, and it becomes sExt_out. Drive paths and UNC paths then count as files. Other
    ''' strings count only as short names of at most 32 characters without path or markup
    ''' characters.
    ''' </summary>
    Public Function IsFileName( _
            ByVal sFileOrFolder As String, _
            Optional ByRef sExt_out As String = "", _
            Optional ByRef bIsNetPath_out As Boolean = False, _
            Optional ByRef bIsShortFileName_out As Boolean = False) As Boolean

        Dim c, l As Integer, lPos As Integer
        Dim sC, sPrefix, sSuffix As String

        On Error Resume Next

        sExt_out = ""
        bIsNetPath_out = False
        bIsShortFileName_out = False

        If Trim(sFileOrFolder) = "" Then IsFileName = False : Exit Function

        Debug.Assert(Not Contains(sFileOrFolder, " /", False, 0))
        lPos = InStrRev(sFileOrFolder, ".")
        If lPos > 0 Then
            sPrefix = Left(sFileOrFolder, lPos - 1)

            sSuffix = Mid(sFileOrFolder, lPos + 1)
            ' A dot inside a folder name, as in "C:\dir.v2\file", leaves the result at False.
            If InStr(sSuffix, "\") > 0 Then Exit Function

            l = Len(sSuffix)
            ' Suffixes of 5 or more characters skip the character check and give no extension.
            ' "C:\x.backup" is still a file by the drive rule below, with sExt_out "".
            If l >= 1 And l < 5 Then
                For c = 1 To Len(sSuffix)
                    sC = Mid(sSuffix, c, 1)
                    If sC Like "[A-zА-я0-9_]" Then
                        Debug.Assert(True)
                    Else
                        Exit Function
                    End If
                Next
                sExt_out = sSuffix
            End If
            If sFileOrFolder Like "[A-z]:[\]*" Then
                IsFileName = True
            ElseIf sFileOrFolder Like "[\][\][A-z]*" Then
                IsFileName = True
                bIsNetPath_out = True
            Else
                If l < 5 Then
                    If Len(sPrefix) <= 32 Then
                        If Not ContainsAny(sPrefix, True, "\", "/", "<", ">", "&", "+") Then
                            IsFileName = True
                            bIsShortFileName_out = True
                        End If
                    End If
                End If
            End If
        Else
            IsFileName = False
        End If

    End Function

    ''' <summary>
    ''' Only drive and UNC paths can be folders, and any other string returns False. A path ending
    ''' in a backslash is a folder. Otherwise, the last segment is a folder when it has no dot, so
    ''' "C:\a\b" is a folder and "C:\a\b.txt" is not.
    ''' </summary>
    Public Function IsFolder(ByVal sFileOrFolder As String) As Boolean
        Dim sFolder As String

        On Error Resume Next


        If Trim(sFileOrFolder) = "" Then IsFolder = False : Exit Function
        If sFileOrFolder Like "?:[\]*" Or sFileOrFolder Like "[\][\]*" Then
            If EndsWith(sFileOrFolder, "\", False) Then
                IsFolder = True
            Else
                sFolder = AfterSubstrRev(sFileOrFolder, "\", False, False, False, -1, 0)
                If Contains(sFolder, ".", False, 0) Then
                    IsFolder = False
                Else
                    IsFolder = True
                End If
            End If
        End If
    End Function

    Public Function MyFolderExists(ByVal sFolder As String, Optional ByVal bInformAboutNetPath As Boolean = True, Optional ByVal bInformInStatus As Boolean = False, Optional ByVal bDoPingIfNetPath As Boolean = False) As Boolean
        On Error Resume Next
        Return True
    End Function

    ''' <summary>
    ''' Any backslash makes the path full. With bFileExtensionMustBe set, the path must also end in
    ''' a dot followed by 1 to 5 characters. When the path is full, the outputs are filled through
    ''' GetPathToFile, so the folder keeps its trailing backslash.
    ''' </summary>
    Public Function IsFullPath(ByVal sFile As String, _
                Optional ByVal bFileExtensionMustBe As Boolean = False, _
                Optional ByRef sFolder_out As String = "", _
                Optional ByRef sShortFile_out As String = "") As Boolean

        On Error Resume Next

        sFolder_out = ""
        sShortFile_out = ""

        If sFile = "" Then IsFullPath = False : Exit Function

        IsFullPath = Contains(sFile, "\", False, 0)

        If IsFullPath Then
            If bFileExtensionMustBe Then
                If LikesAny(sFile, True, "*.?", "*.??", "*.???", "*.????", "*.?????") Then
                    Debug.Assert(True)
                Else
                    IsFullPath = False
                End If
            End If
        End If

        If IsFullPath Then
            sFolder_out = GetPathToFile(sFile, False, sShortFile_out)
        End If

    End Function

#End Region

End Module
