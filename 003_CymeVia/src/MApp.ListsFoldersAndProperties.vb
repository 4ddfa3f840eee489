Partial Public Module MApp

    ''' <summary>Tables and views of the database (name, caption, TABLE/VIEW); sFilter is a Like pattern on the name or the caption.</summary>
    Public Function GetDbTablesDataSet(ByVal sUserIdOrRole As String, ByVal sFilter As String) As DataSet
        ' Returns the table "DbTables" with one row per table or view. Each row holds the name,
        ' the caption, and the type from GetTableType. An empty sFilter keeps every row.
        Dim dsTables As New DataSet
        Dim dtTables As DataTable = dsTables.Tables.Add("DbTables")
        Dim sCaption As String
        dtTables.Columns.Add("DbTable", GetType(String))
        dtTables.Columns.Add("Caption", GetType(String))
        dtTables.Columns.Add("TableType", GetType(String))
        ' Each row's name is checked twice against the filter: once as it stands and once through
        ' its caption, which is read with the second argument True.
        For Each oRow As DataRow In CDb.GetDbTables(True, True, 0, "", "~*", "Tmp_*").Rows
            sCaption = CDb.GetTableCaption(oRow("DbTable"), True)
            ' Both sides are lower-cased, so the Like match ignores case. For example, "*заказ*"
            ' keeps a table named "Orders" whose caption is "Заказы". A row is kept when either
            ' the name or the caption matches.
            If sFilter = "" OrElse LCase(oRow("DbTable")) Like LCase(sFilter) OrElse LCase(sCaption) Like LCase(sFilter) Then
                dtTables.Rows.Add(oRow("DbTable"), sCaption, GetTableType(oRow("DbTable")))
            End If
        Next
        Return dsTables
    End Function

    ''' <summary>
    ''' The list that a menu command shows to choose one item from: "DeleteTable" the tables and
    ''' views, "DeleteReport" the saved reports, "DeleteField" the fields of "DeleteField.Table".
    ''' Table "List": Item (what the command takes), Caption (what the user sees).
    ''' </summary>
    Public Function GetFormList(ByVal sUserIdOrRole As String, ByVal sOperation As String) As DataSet
        Dim dsList As New DataSet
        Dim dtList As DataTable = dsList.Tables.Add("List")
        Dim sDbTable As String, sMessage As String = ""
        dtList.Columns.Add("Item", GetType(String))
        dtList.Columns.Add("Caption", GetType(String))
        ' Each branch only fills dtList. An unknown or failed operation leaves the list empty and
        ' puts the reason into the "Message" property.
        Select Case sOperation
            Case "DeleteTable"
                For Each oRow As DataRow In CDb.GetDbTables(True, True, 0, "tblSettings", "tblUsers", "~*").Rows
                    dtList.Rows.Add(oRow("DbTable"), CDb.GetTableCaption(oRow("DbTable"), True))
                Next
            Case "DeleteReport"
                Dim dtReports As DataTable = CDb.GetColOfReports()
                If Not dtReports Is Nothing Then
                    For Each oRow As DataRow In dtReports.Rows
                        ' A report is identified by its title, so the title serves as both the
                        ' Item and the Caption.
                        dtList.Rows.Add(oRow("ReportTitle"), oRow("ReportTitle"))
                    Next
                End If
            Case Else
                ' In a Like pattern "." is literal and "*" matches the rest. So
                ' "DeleteField.Orders" matches, and "DeleteField." with nothing after it also
                ' matches.
                If sOperation Like "DeleteField.*" Then
                    ' Len("DeleteField.") is 12, so Mid starts at character 13.
                    ' "DeleteField.Orders" gives "Orders".
                    sDbTable = Mid(sOperation, Len("DeleteField.") + 1)
                    If CDb.DbTableExists(sDbTable) Then
                        For Each sField As String In Split(CDb.GetFieldsLine(sDbTable), ";")
                            ' Entries are skipped when they are empty, such as the one left by a
                            ' trailing ";" in the fields line. The field named exactly "ID" is
                            ' also skipped, so it is never offered for deletion.
                            If sField > "" And sField <> "ID" Then dtList.Rows.Add(sField, CDb.GetFieldCaption(sDbTable, sField, True))
                        Next
                    Else
                        sMessage = "ОШИБКА: Таблица " & sDbTable & " не существует."
                    End If
                Else
                    sMessage = "ОШИБКА: Неизвестная операция " & Quotes(sOperation, , False, False) & "."
                End If
        End Select
        ' Both properties are always set, even on error. The caller treats an empty "Message" as
        ' success, whether or not the list has rows.
        dsList.ExtendedProperties.Add("Operation", sOperation)
        dsList.ExtendedProperties.Add("Message", sMessage)
        Return dsList
    End Function

    ''' <summary>
    ''' The list that a command shows to check several items in: "ClearDb" the tables to empty,
    ''' "CopyMenuToUsers" and "CopyToolbarToUsers" the users to copy to (all but the current one).
    ''' Table "List": Item, Caption, Checked; the checked items joined by "|" are what the command takes.
    ''' </summary>
    Public Function GetFormListChecked(ByVal sUserIdOrRole As String, ByVal sOperation As String) As DataSet
        Dim dsList As DataSet
        Dim dtList As DataTable
        Select Case sOperation
            ' The user list is built here rather than in GetFormList. That is why this branch sets
            ' "Operation" and "Message" itself, matching what GetFormList returns.
            Case "CopyMenuToUsers", "CopyToolbarToUsers"
                dsList = New DataSet
                dtList = dsList.Tables.Add("List")
                dtList.Columns.Add("Item", GetType(String))
                dtList.Columns.Add("Caption", GetType(String))
                For Each oRow As DataRow In GetDataTableBySql("SELECT UserName, UserRole FROM tblUsers ORDER BY UserName").Rows
                    ' The current user is looked up by ID and compared by name, so that user is
                    ' left out of the list of users to copy to.
                    If CStr(oRow("UserName")) <> CDb.GetUserNameByID(sUserIdOrRole) Then dtList.Rows.Add(oRow("UserName"), oRow("UserName") & " (" & oRow("UserRole") & ")")
                Next
                dsList.ExtendedProperties.Add("Operation", sOperation)
                dsList.ExtendedProperties.Add("Message", "")
            Case "ClearDb"
                ' ClearDb offers the same tables as DeleteTable. The "Operation" property is then
                ' overwritten, so the client receives "ClearDb" rather than "DeleteTable".
                dsList = GetFormList(sUserIdOrRole, "DeleteTable")
                dsList.ExtendedProperties("Operation") = sOperation
            Case Else
                ' Any other operation goes to GetFormList. GetFormList reports an unknown
                ' operation in "Message" and returns an empty "List" table, which still gets the
                ' Checked column below.
                dsList = GetFormList(sUserIdOrRole, sOperation)
        End Select
        ' DefaultValue is set only after the column has been added. Rows that already exist
        ' therefore hold DBNull in Checked, and the loop below sets them to False explicitly.
        dsList.Tables("List").Columns.Add("Checked", GetType(Boolean)).DefaultValue = False
        For Each oRow As DataRow In dsList.Tables("List").Rows
            oRow("Checked") = False
        Next
        Return dsList
    End Function

    ''' <summary>Folders and files of sFolder (links built on sAbsoluteUri), in table "Files"; a missing folder gives an empty set with the message.</summary>
    Public Function GetFilesInFolder(ByVal sFolder As String, ByVal sAbsoluteUri As String) As DataSet
        Dim dsFiles As New DataSet
        Dim dtFiles As DataTable
        ' The resolved path, not the argument, is what gets listed. It is also returned as the
        ' "Folder" property in both outcomes.
        Dim sPath As String = CorrectPhysicalPath(sFolder)
        dtFiles = IxbeVex.MFiles.GetFilesInFolderDataTable(sPath, sAbsoluteUri, True, "", False)
        ' A Nothing result is taken to mean the folder is missing. The DataSet then has no "Files"
        ' table at all, only the message.
        If dtFiles Is Nothing Then
            dsFiles.ExtendedProperties.Add("Message", "ОШИБКА: Папка " & sFolder & " не существует.")
        Else
            dsFiles.Tables.Add(dtFiles)
            dsFiles.ExtendedProperties.Add("Message", "")
        End If
        dsFiles.ExtendedProperties.Add("Folder", sPath)
        Return dsFiles
    End Function

    ''' <summary>Creates the folder; a bare name goes into the documents folder. "1" or the error.</summary>
    Public Function NewFolder(ByVal sUserIdOrRole As String, ByVal sNewFolder As String) As String
        Dim sPath As String
        On Error GoTo ErrHandler
        If Trim(sNewFolder) = "" Then Return "ОШИБКА: Не задано имя новой папки."
        ' A bare name is placed under the documents folder, for example "Acts" becomes "<documents
        ' folder>\Acts". Anything else goes through CorrectPhysicalPath.
        If IxbeVex.MFiles.IsShortFileName(sNewFolder) Then
            sPath = IxbeVex.MFiles.BuildPath(GetDocumentsFolder(), sNewFolder)
        Else
            sPath = CorrectPhysicalPath(sNewFolder)
        End If
        ' Directory.CreateDirectory succeeds without an error when the folder already exists. This
        ' check is what turns an existing folder into an error message.
        If IO.Directory.Exists(sPath) Then Return "ОШИБКА: Папка " & sPath & " уже существует."
        IO.Directory.CreateDirectory(sPath)
        ' "1" is the success marker; any other return value is an error text.
        Return "1"
ErrHandler:
        Return "ОШИБКА: " & Err.Description
    End Function

    ''' <summary>The folders of the documents tree that files of sFolder can be moved into (all but sFolder itself).</summary>
    Public Function GetFoldersToMoveIn(ByVal sUserIdOrRole As String, ByVal sFolder As String) As DataTable
        Dim dtFolders As DataTable
        Dim sRoot As String = GetDocumentsFolder()
        ' An empty sFolder stands for the documents root. GetFullPath and TrimEnd normalise the
        ' path so that "C:\Docs\" and "C:\Docs" compare equal.
        Dim sFrom As String = IO.Path.GetFullPath(CorrectPhysicalPath(IIf(sFolder = "", sRoot, sFolder))).TrimEnd("\"c, "/"c)
        dtFolders = IxbeVex.MFiles.GetFoldersDataTable(sRoot)
        ' A missing root still yields a "Folders" table, empty and with no columns, so the caller
        ' can always read its "Message".
        If dtFolders Is Nothing Then
            dtFolders = New DataTable("Folders")
            dtFolders.ExtendedProperties.Add("Message", "ОШИБКА: Папка " & sRoot & " не существует.")
            Return dtFolders
        End If
        ' The loop runs from the last row to the first, so RemoveAt does not shift rows that have
        ' not been visited yet.
        For i As Integer = dtFolders.Rows.Count - 1 To 0 Step -1
            If IO.Path.GetFullPath(dtFolders.Rows(i)("FullName")).TrimEnd("\"c, "/"c) = sFrom Then dtFolders.Rows.RemoveAt(i)
        Next
        dtFolders.ExtendedProperties.Add("Message", "")
        Return dtFolders
    End Function

    ''' <summary>One row "TableProps" for the table's properties form: DbTable, TableCaption and the EditProperties flags.</summary>
    Public Function GetFormTableProp(ByVal sUserIdOrRole As String, ByVal sDbTable As String) As DataSet
        Dim dsProps As New DataSet
        Dim dtProps As DataTable = dsProps.Tables.Add("TableProps")
        Dim sEditProperties As String
        ' The columns are defined before the existence check, so an error result still carries an
        ' empty table with the expected schema.
        dtProps.Columns.Add("DbTable", GetType(String))
        dtProps.Columns.Add("TableCaption", GetType(String))
        dtProps.Columns.Add("ShowHiddenFields", GetType(Boolean))
        dtProps.Columns.Add("ShowCalcFields", GetType(Boolean))
        If sDbTable = "" OrElse Not CDb.DbTableExists(sDbTable) Then
            dsProps.ExtendedProperties.Add("Message", "ОШИБКА: Таблица " & sDbTable & " не существует.")
            Return dsProps
        End If
        ' The setting holds "Name=value" pairs separated by ";", the same form that
        ' UpdateTableProperties writes, for example "ShowHiddenFields=1;ShowCalcFields=0".
        sEditProperties = CDb.ReadDbSetting(sDbTable & ".EditProperties", "", Nothing, Nothing, False, False, False)
        dtProps.Rows.Add(sDbTable, CDb.GetTableCaption(sDbTable, True), CBoolPS(GetCustomProperty(sEditProperties, "ShowHiddenFields")), CBoolPS(GetCustomProperty(sEditProperties, "ShowCalcFields")))
        dsProps.ExtendedProperties.Add("Message", "")
        Return dsProps
    End Function

    ''' <summary>Writes back the row of GetFormTableProp: the caption (and its pair table's) and the EditProperties setting.</summary>
    Public Function UpdateTableProperties(ByVal sUserIdOrRole As String, ByVal dtTableProps As DataTable) As String
        Dim oRow As DataRow
        Dim sDbTable As String
        On Error GoTo ErrHandler
        If dtTableProps Is Nothing OrElse dtTableProps.Rows.Count = 0 Then Return "ОШИБКА: Нет свойств таблицы."
        oRow = dtTableProps.Rows(0)
        ' Appending "" turns a DBNull table name into an empty string, which the next check
        ' rejects.
        sDbTable = oRow("DbTable") & ""
        If sDbTable = "" OrElse Not CDb.DbTableExists(sDbTable) Then Return "ОШИБКА: Таблица " & sDbTable & " не существует."
        If Trim(oRow("TableCaption") & "") = "" Then Return "ОШИБКА: Не задана подпись таблицы."
        CDb.UpdateTableCaption(sDbTable, oRow("TableCaption"), True)
        ' Both flags are always written together in the "Name=value;Name=value" form that
        ' GetFormTableProp reads. The third argument has the same form with both flags set to 0.
        CDb.WriteDbSetting(sDbTable & ".EditProperties", "ShowHiddenFields=" & MyAbs(CBoolPS(oRow("ShowHiddenFields") & "")) & ";ShowCalcFields=" & MyAbs(CBoolPS(oRow("ShowCalcFields") & "")), "ShowHiddenFields=0;ShowCalcFields=0")
        ' Cached structure is cleared before the tables menu is rebuilt, so the rebuild runs after
        ' the caption change and not against the values cached before it.
        CDb.ClearStructureVariables()
        CMenu.RefreshTablesMenu(sUserIdOrRole)
        Return "1"
ErrHandler:
        Return "ОШИБКА: " & Err.Description
    End Function

    ''' <summary>
    ''' One row "FieldProps" whose columns are the parameters of AddField/UpdateField, read from
    ''' the field's settings; with bAddNewMode a new field name and caption with the defaults.
    ''' Table "MyFieldTypes" lists the types a field can be made with.
    ''' </summary>
    Public Function GetFormFieldProp(ByVal sUserIdOrRole As String, ByVal sDbTable As String, ByVal sField As String, ByVal bAddNewMode As Boolean) As DataSet
        Dim dsProps As New DataSet
        Dim dtProps As DataTable = dsProps.Tables.Add("FieldProps")
        Dim dtTypes As DataTable = dsProps.Tables.Add("MyFieldTypes")
        Dim oRow As DataRow
        Dim sPrefix As String
        Dim sOtherTable As String = "", sOtherTableField As String = "", sForeignKey As String = "", sOtherTableKey As String = ""
        ' The column names are the parameter names of AddField/UpdateField and must stay spelled
        ' as they are, including "ValidationRool". They also serve as suffixes of the setting keys
        ' read below.
        For Each sColumn As String In Split("DbTable Field FieldCaption Description Format MyFieldType EditMask ValidationRool DefaultValue Lookups LookupsTable LookupsTableField Formula OtherTable OtherTableField ForeignKey OtherTableKey")
            dtProps.Columns.Add(sColumn, GetType(String))
        Next
        For Each sColumn As String In Split("LinkButton Unique")
            dtProps.Columns.Add(sColumn, GetType(Integer))
        Next
        For Each sColumn As String In Split("WrapText Merge ReadOnly FillOnFocus Required Confidential AddIntoList DropDownList SortLookups MultipleCheck CreateForeignKey OtherTableFieldInput")
            dtProps.Columns.Add(sColumn, GetType(Boolean))
        Next
        dtTypes.Columns.Add("MyFieldType", GetType(String))
        For Each sType As String In Split("Текстовый|Большой текст|Числовой|Числовой дробный|Да/Нет|Дата и время|Картинка", "|")
            dtTypes.Rows.Add(sType)
        Next
        ' The check comes after the schema and the type list are built. A failed call still
        ' returns an empty "FieldProps" table and a full "MyFieldTypes" table.
        If sDbTable = "" OrElse Not CDb.DbTableExists(sDbTable) Then
            dsProps.ExtendedProperties.Add("Message", "ОШИБКА: Таблица " & sDbTable & " не существует.")
            Return dsProps
        End If
        ' The row is attached to the table only at the end, after every column has been filled.
        oRow = dtProps.NewRow
        oRow("DbTable") = sDbTable
        If bAddNewMode Then
            oRow("Field") = CDb.GetNewFieldName(sDbTable, "Field")
            oRow("FieldCaption") = CDb.GetNewFieldCaption(sDbTable)
            oRow("MyFieldType") = "Текстовый"
            ' Every column still null gets "" if it is a String column and 0 otherwise. A 0 in a
            ' Boolean column becomes False, so a new field's row contains no DBNull.
            For Each oColumn As DataColumn In dtProps.Columns
                If oRow.IsNull(oColumn) Then oRow(oColumn) = IIf(oColumn.DataType Is GetType(String), "", 0)
            Next
        Else
            If sField = "" OrElse Not CDb.FieldExistsInDbTable(sDbTable, sField) Then
                dsProps.ExtendedProperties.Add("Message", "ОШИБКА: Поле " & sField & " не существует в таблице " & sDbTable & ".")
                Return dsProps
            End If
            ' Setting keys have the form "Table.Field.Property". For example, the Format of field
            ' Price in table Orders is read from "Orders.Price.Format".
            sPrefix = sDbTable & "." & sField & "."
            oRow("Field") = sField
            oRow("FieldCaption") = CDb.GetFieldCaption(sDbTable, sField, True)
            oRow("MyFieldType") = CDb.GetFieldType(sDbTable, sField, False, True)
            For Each sColumn As String In Split("Description Format EditMask ValidationRool DefaultValue Lookups LookupsTable LookupsTableField Formula")
                oRow(sColumn) = CDb.ReadDbSetting(sPrefix & sColumn, "", Nothing, Nothing, False, False, False)
            Next
            For Each sColumn As String In Split("LinkButton Unique")
                ' A missing setting defaults to "0". Val turns text without a leading number into
                ' 0, so "1" gives 1 and "abc" gives 0.
                oRow(sColumn) = CInt(Val(CDb.ReadDbSetting(sPrefix & sColumn, "0", Nothing, Nothing, False, False, False)))
            Next
            ' CreateForeignKey is left out of this list because it is not read from settings; it
            ' is set to False below.
            For Each sColumn As String In Split("WrapText Merge ReadOnly FillOnFocus Required Confidential AddIntoList DropDownList SortLookups MultipleCheck OtherTableFieldInput")
                oRow(sColumn) = CBoolPS(CDb.ReadDbSetting(sPrefix & sColumn, "0", Nothing, Nothing, False, False, False))
            Next
            ' Only tables whose names start with "qdf" get other-table information. For all other
            ' tables the four values stay the empty strings they were initialised with.
            If sDbTable Like "qdf*" Then CDb.FillOtherFieldInfo(sDbTable, sField, sOtherTable, sOtherTableField, sForeignKey, sOtherTableKey)
            oRow("OtherTable") = sOtherTable
            oRow("OtherTableField") = sOtherTableField
            oRow("ForeignKey") = sForeignKey
            oRow("OtherTableKey") = sOtherTableKey
            oRow("CreateForeignKey") = False
        End If
        dtProps.Rows.Add(oRow)
        dsProps.ExtendedProperties.Add("Message", "")
        Return dsProps
    End Function

End Module
