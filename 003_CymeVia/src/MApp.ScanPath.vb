Partial Public Module MApp

    ''' <summary>Свойства найденного файла, которые можно внести в поля таблицы (поля-источники сопоставления).</summary>
    Private ReadOnly m_asScanFields() As String = {"Файл", "Имя файла", "Папка", "Расширение", "Размер", "Дата изменения"}

    ''' <summary>
    ''' Форма сканирования папки: таблицы базы, сопоставление свойств файлов с полями таблицы
    ''' (SourceField - свойство файла, TargetField - подпись поля), поля таблицы и прошлые
    ''' значения формы (Folder, IncludeSubfolders, FileMask) в ExtendedProperties.
    ''' </summary>
    Public Function GetFormScanPath(ByVal sUserIdOrRole As String, ByVal sDbTable As String) As DataSet

        On Error Resume Next

        ' On Error Resume Next skips any failing step, so the form still comes back with whatever
        ' was filled in. The form starts from MImport.GetFormImport's dataset, and the rows added
        ' below fill the first two columns of its "Mapping" table.
        Dim ndsParams As DataSet = MImport.GetFormImport()
        Dim oColOfTargetFields As Collection = GetColOfTableFields(sDbTable, True, True, True, True, False, 1)
        ' This key prefix is the one DoScanPath writes to, so the form shows the last scan of this
        ' user and table. For example, user "5" and table "tblDocs" give
        ' "5.tblDocs.ScanPath.Folder".
        Dim sSetting As String = sUserIdOrRole & "." & sDbTable & ".ScanPath."

        For Each sSourceField As String In m_asScanFields
            ' Each file property is pre-mapped to a target field whose entry in the field
            ' collection equals it exactly. Otherwise the target is left as "" for the user to
            ' choose.
            ndsParams.Tables("Mapping").Rows.Add(sSourceField, IIf(CollectionContains(oColOfTargetFields, sSourceField), sSourceField, ""))
        Next
        ndsParams.Tables.Add(IxbeVex.MDatasets.GetDataTableByCollection(oColOfTargetFields, "TargetFields", "TargetField"))

        ndsParams.ExtendedProperties.Add("DbTable", sDbTable)
        ' These are the defaults before the first scan: the documents folder, subfolders off ("0")
        ' and the mask "*.*".
        ndsParams.ExtendedProperties.Add("Folder", CDb.ReadDbSetting(sSetting & "Folder", GetDocumentsFolder()))
        ndsParams.ExtendedProperties.Add("IncludeSubfolders", CDb.ReadDbSetting(sSetting & "IncludeSubfolders", "0"))
        ndsParams.ExtendedProperties.Add("FileMask", CDb.ReadDbSetting(sSetting & "FileMask", "*.*"))

        Return ndsParams

    End Function

    ''' <summary>
    ''' Linear search by the string form of each item; an empty collection gives False.
    ''' </summary>
    Private Function CollectionContains(ByVal oCol As Collection, ByVal sItem As String) As Boolean
        For Each oItem As Object In oCol
            If CStr(oItem) = sItem Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Ищет в папке (и во вложенных, если задано) файлы по маске (несколько масок через ";")
    ''' и возвращает их полные имена через "|" - список для ImportScanedFiles.
    ''' </summary>
    Public Function DoScanPath(ByVal sUserIdOrRole As String, ByVal sFolder As String, ByVal bIncludeSubfolders As Boolean, ByVal sFileMask As String, ByVal sDbTable As String) As String

        ' Any exception jumps to EH, so every error result starts with "ОШИБКА". The settings are
        ' saved only when the scan succeeds.
        On Error GoTo EH

        Dim sFiles As String = ""
        Dim sSetting As String = sUserIdOrRole & "." & sDbTable & ".ScanPath."

        ' The folder is resolved against the application folder before the existence check, and
        ' the error message shows the resolved path.
        sFolder = CorrectPhysicalPath(Trim(sFolder))
        If Not FolderExists(sFolder) Then Return "ОШИБКА: Папка """ & sFolder & """ не найдена!"
        If Trim(sFileMask) = "" Then sFileMask = "*.*"

        ' Masks are split by ";" and empty parts are skipped, so "*.pdf;;*.doc" runs two searches.
        For Each sMask As String In Split(sFileMask, ";")
            If Trim(sMask) > "" Then
                For Each sFile As String In IO.Directory.GetFiles(sFolder, Trim(sMask), IIf(bIncludeSubfolders, IO.SearchOption.AllDirectories, IO.SearchOption.TopDirectoryOnly))
                    ' A file matched by two masks is listed once. Wrapping both the list and the
                    ' name in "|" makes only whole entries match, so "c:\x\a.pdf" is not found
                    ' inside "c:\x\aa.pdf".
                    If Not ("|" & sFiles & "|").Contains("|" & sFile & "|") Then sFiles = IIf(sFiles > "", sFiles & "|", "") & sFile
                Next
            End If
        Next

        CDb.WriteDbSetting(sSetting & "Folder", sFolder)
        ' CInt(True) is -1 in VB, so Abs stores "1" for True and "0" for False, matching the
        ' form's default "0".
        CDb.WriteDbSetting(sSetting & "IncludeSubfolders", CStr(Abs(CInt(bIncludeSubfolders))))
        CDb.WriteDbSetting(sSetting & "FileMask", sFileMask)

        Return sFiles

EH:
        Return "ОШИБКА сканирования папки: " & Err.Description

    End Function

    ''' <summary>
    ''' Вносит в таблицу по записи на каждый файл списка sFiles (через "|"): в поле с подписью
    ''' TargetField - свойство файла SourceField из сопоставления dtMapping.
    ''' </summary>
    Public Function ImportScanedFiles(ByVal sUserIdOrRole As String, ByVal sDbTable As String, ByVal sFiles As String, ByVal dtMapping As DataTable) As String

        ' On error, EH names the file being inserted. Records inserted before it stay in the
        ' table.
        On Error GoTo EH

        Dim sFieldsList As String = "", sValuesList As String = ""
        Dim asSourceFields As New List(Of String)
        Dim nTotalAdded As Integer, nRows As Integer
        Dim sFile As String = ""
        Dim fiFile As IO.FileInfo
        Dim oCmd As OleDbCommand

        ' Only rows with both fields filled are used. The field list, the placeholders and
        ' asSourceFields grow in step, so the n-th parameter goes to the n-th field.
        For Each drMapping As DataRow In dtMapping.Rows
            If CStr(drMapping("TargetField") & "") > "" And CStr(drMapping("SourceField") & "") > "" Then
                ' TargetField holds a caption, which CDb.GetFieldByCaption turns into the field
                ' name.
                sFieldsList = IIf(sFieldsList > "", sFieldsList & ", ", "") & Brackets(CDb.GetFieldByCaption(sDbTable, drMapping("TargetField"), True))
                sValuesList = IIf(sValuesList > "", sValuesList & ", ", "") & "?"
                asSourceFields.Add(drMapping("SourceField"))
            End If
        Next
        If sFieldsList = "" Then Return "ОШИБКА: Не сопоставлено ни одно поле!"

        For Each sFile In Split(sFiles, "|")
            If Trim(sFile) > "" Then
                fiFile = New IO.FileInfo(sFile)
                ' A new command is built for each file because its parameters are added per file.
                ' OleDb "?" placeholders bind by position, not by name.
                oCmd = New OleDbCommand("INSERT INTO " & Brackets(sDbTable) & " (" & sFieldsList & ") VALUES (" & sValuesList & ")", CDb.Con())
                For Each sSourceField As String In asSourceFields
                    ' The position in m_asScanFields picks the property, so the Case numbers must
                    ' follow that array's order. An unknown source name inserts DBNull.
                    Select Case Array.IndexOf(m_asScanFields, sSourceField)
                        Case 0 : oCmd.Parameters.AddWithValue("?", fiFile.FullName)
                        Case 1 : oCmd.Parameters.AddWithValue("?", fiFile.Name)
                        Case 2 : oCmd.Parameters.AddWithValue("?", fiFile.DirectoryName)
                        Case 3 : oCmd.Parameters.AddWithValue("?", fiFile.Extension)
                        Case 4 : oCmd.Parameters.AddWithValue("?", fiFile.Length)
                        Case 5 : oCmd.Parameters.AddWithValue("?", fiFile.LastWriteTime)
                        Case Else : oCmd.Parameters.AddWithValue("?", DBNull.Value)
                    End Select
                Next
                nRows = oCmd.ExecuteNonQuery()
                nTotalAdded = nTotalAdded + nRows
            End If
        Next

        ' nTotalAdded sums the ExecuteNonQuery counts. Duplicate entries in sFiles are inserted
        ' again.
        Return "Импорт успешно завершен. Всего было добавлено записей: " & CStr(nTotalAdded)

EH:
        ' RemoveSubstr drops "ОШИБКА: " from the inner message, so the prefix is not doubled.
        ' sFile is still "" if the failure comes before the file loop.
        Return "ОШИБКА импорта файла """ & sFile & """: " & RemoveSubstr(Err.Description, "ОШИБКА: ", False)

    End Function

End Module
