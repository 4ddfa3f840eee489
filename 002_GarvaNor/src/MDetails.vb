Imports System.IO
Imports System.Web
Imports System.Web.UI.WebControls


''' <summary>
''' Shared helpers that move values between ASP.NET controls and DataTable or DataSet objects. A
''' control is paired with a field by its ID with the first three characters removed.
''' </summary>
Module MDetails

#Region "Attributes"


#End Region

#Region "Operations"

    ''' <summary>
    ''' Clears each recognised control and refills it from a two-column name/value table, the shape
    ''' that BuildDataTableByControls produces. The result counts controls that received a non-null
    ''' value; a DropDownList counts only when the value matched an item.
    ''' </summary>
    Public Function FillControlsByDataTable(ByRef oCollection As Object, ByRef dtA As DataTable) As Integer
        Dim iCtrlCount As Integer
        Dim r As DataRow
        Dim j As Integer
        Dim ctl As Object

        Dim sControlId As String
        Dim sName As String
        Dim sErrMessage As String
        Dim sElementType As String

        ' Column 0 holds the field name to match and column 1 holds the value written into the
        ' control.
        Debug.Assert(dtA.Columns.Count = 2)

        '*--------------------- For All Controls by Tag Names ------------------------*
        For Each ctl In oCollection
            ' Every per-control variable is reset so a value from the previous control cannot leak
            ' into one that is skipped or unmatched.
            sElementType = ""
            sControlId = ""
            sName = ""
            r = Nothing
            sElementType = TypeName(ctl)

            Select Case sElementType
                Case "TextBox", "DropDownList", "CheckBox", "CheckBoxList", "HyperLink", "Label", "ListBox"
                    sControlId = ctl.ID
                    ' Mid is 1-based, so starting at 4 drops a three-letter prefix: "txtName"
                    ' gives "Name". IDs of three characters or fewer give "".
                    sName = Mid(sControlId, 4)
                    If sElementType = "TextBox" Then
                        ' A TextBox is filled only when its ID starts with "txt"; other TextBoxes
                        ' are left untouched, not even cleared.
                        If sControlId Like "txt*" Then
                            ' Clearing first means a missing row or a DBNull value leaves the box
                            ' empty rather than holding a stale value.
                            ctl.Text = ""
                            ' The lookup compares the first column against the stripped ID; only
                            ' the returned row is used, and its second item is the value.
                            r = MyFind(dtA, dtA.Columns(0).ColumnName, sName, "", Nothing, -1, False)
                            If Not r Is Nothing AndAlso Not IsDBNull(r.Item(1)) Then
                                ctl.Text = r.Item(1)
                                iCtrlCount += 1
                            End If
                        End If
                    ElseIf sElementType = "DropDownList" Then
                        If sControlId Like "ddl*" Or sControlId Like "cbo*" Then
                            ' An index of -1 removes any selection, so an unmatched value leaves
                            ' nothing selected.
                            CType(ctl, DropDownList).SelectedIndex = -1
                            r = MyFind(dtA, dtA.Columns(0).ColumnName, sName, "", Nothing, -1, False)
                            If Not r Is Nothing AndAlso Not IsDBNull(r.Item(1)) Then
                                ' GetListIndexByText gives -1 when no item matches, and that case
                                ' is handled separately below.
                                j = GetListIndexByText(ctl, r.Item(1))
                                If j > -1 Then
                                    CType(ctl, DropDownList).SelectedIndex = j
                                    iCtrlCount += 1
                                ElseIf r.Item(1) > "" Then
                                    sErrMessage = CType(ctl, DropDownList).ToolTip
                                    If sErrMessage Like "*Text:*" Then
                                        sErrMessage = BeforeSubstr(sErrMessage, "Text:", True, 1, True, True, False, 0)
                                    End If
                                    CType(ctl, DropDownList).ToolTip = sErrMessage & "Text:" & r.Item(1)
                                End If
                            End If
                        End If
                    ElseIf sElementType = "CheckBox" Then
                        If sControlId Like "chk*" Then
                            ctl.Checked = False
                            r = MyFind(dtA, dtA.Columns(0).ColumnName, sName, "", Nothing, -1, False)
                            If Not r Is Nothing AndAlso Not IsDBNull(r.Item(1)) Then
                                ' CBoolPS turns the stored value into a Boolean;
                                ' BuildDataTableByControls stores check boxes as "1" or "0".
                                ctl.Checked = CBoolPS(r.Item(1))
                                iCtrlCount += 1
                            End If
                        End If

                    ElseIf sElementType = "CheckBoxList" Then
                        ' CheckedListBox
                    ElseIf sElementType = "HyperLink" Then
                        ' HyperLink
                    ElseIf sElementType = "Label" Then
                        ' Labels
                    ElseIf sElementType = "ListBox" Then
                        If sControlId Like "lst*" Then
                            ' The list is emptied before the lookup, so a missing or null value
                            ' leaves it empty. The stored string is split on "~", the same
                            ' separator GetListFullString uses when saving.
                            CType(ctl, ListBox).Items.Clear()
                            r = MyFind(dtA, dtA.Columns(0).ColumnName, sName, "", Nothing, -1, False)
                            If Not r Is Nothing AndAlso Not IsDBNull(r.Item(1)) Then
                                FillListBoxByFullString(ctl, r.Item(1), "~")
                                iCtrlCount += 1
                            Else
                                iCtrlCount += 0
                            End If
                        End If
                    End If
            End Select
        Next

        Return iCtrlCount

    End Function

#Region "Collection to Dataset"

    '*============================================================================
    Public Function BuildDatasetByControls( _
        ByRef oCollection As Object, _
        Optional ByVal sKeyField As String = "", _
        Optional ByVal sKeyFieldValue As String = "", _
        Optional ByVal sKeyFieldType As String = "", _
        Optional ByVal sTableName As String = "", _
        Optional ByVal sExceptField1 As String = "", _
        Optional ByRef iAdded_out As Integer = Nothing) As DataSet
        '*---------------------- Начало -----------------------*

        Dim iCell As Integer
        ' Builds a DataSet with one table whose schema and single row come from controls. The
        ' first pass chooses the control container, the second adds columns, and the third writes
        ' values. The optional key column always comes first, at index 0.
        Dim dsA As DataSet
        Dim tblA As DataTable
        Dim col As DataColumn
        Dim r As DataRow
        Dim iRowsCount, iCellsCount, iCtrlsCount, EI As Integer
        Dim ctl As Object
        Dim tbl As Table
        Dim sControlId As String
        Dim sValue As Object
        Dim sFieldName As String
        Dim sCaption As String
        Dim sDefaultValueDef As String
        Dim sLookups As String
        Dim sLookupsTable As String
        Dim sLookupsTableField As String
        Dim sFolderPath As String
        Dim fileUpload As System.Web.HttpPostedFile
        Dim ctlContainer As Object
        Dim sFilePath As String
        Dim sFieldType As String
        Dim sSaveFileName As String
        Dim bFieldFound As Boolean
        Dim br As BinaryReader
        Dim bRowFilled As Boolean
        Dim sCollectionType As String
        Dim sCtrlType As String
        Dim sFormat As String
        Dim httpctl As Object
        Dim pagx As Object = Nothing
        Dim sValidValue As String

        ' The table is created empty, and each column is added below before any row exists.
        dsA = New DataSet
        tblA = dsA.Tables.Add

        If sTableName > "" Then tblA.TableName = sTableName

        ' The key column is added before any control column so that Item(0) refers to it when the
        ' key value is written. Only "Integer" gives an Integer column; any other type name gives
        ' String.
        If sKeyField > "" Then
            If sKeyFieldType = "Integer" Then
                tblA.Columns.Add(sKeyField, GetType(Integer))
            Else
                tblA.Columns.Add(sKeyField, GetType(String))
            End If
        End If

        '*------------------------------------------*
        '*------------------------------------------*
        sCollectionType = TypeName(oCollection)

        ' A page object, whose type name ends in "aspx", is searched for its "Form1" control, and
        ' that control's children are scanned. The page is kept so the upload branch can read
        ' Session from it.
        If sCollectionType Like "*aspx" Then
            httpctl = oCollection.FindControl("Form1")
            Debug.Assert(Not httpctl Is Nothing)
            ctlContainer = httpctl.Controls
            pagx = oCollection
        ElseIf sCollectionType Like "Table" Then
            tbl = CType(oCollection, Table)
            pagx = tbl.Page

            ctlContainer = New Collection()
            iRowsCount = CInt(oCollection.Rows.Count)
            iCellsCount = CInt(oCollection.Rows(0).Cells.Count)
            iCtrlsCount = CInt(oCollection.Rows(0).Cells(iCell).Controls.Count)
            If iCtrlsCount <= 1 Then
                Debug.Assert(True)
            End If

            Debug.Print(CStr(oCollection.ID))

            For iCell = 0 To oCollection.Rows(0).Cells.Count - 1
                For EI = 0 To oCollection.Rows(0).Cells(iCell).Controls.Count - 1
                    ctl = oCollection.Rows(0).Cells(iCell).Controls(EI)

                    sControlId = ctl.ID
                    If sControlId Like "mbx*" Then
                        sFieldName = Mid(sControlId, 4)

                        If sFieldName = "" Then
                            Debug.Assert(True)
                        End If
                        sFieldType = ctl.FieldType
                        sValue = ctl.value
                        ctlContainer.Add(ctl)

                        ' iAdded_out is added to, not reset, so the caller should pass in zero to
                        ' get the count of gathered controls.
                        iAdded_out += 1
                    End If
                Next
            Next
        Else
            ' Any other object is treated as a control whose own child Controls are scanned; pagx
            ' stays Nothing here.
            httpctl = oCollection
            ctlContainer = httpctl.Controls
        End If

        '*------------------------------------------*

        For Each ctl In ctlContainer
            ' These resets matter because later steps test the values, and a control that matches
            ' no branch must not reuse the previous control's name or type.
            sControlId = ""
            sFieldName = ""
            sFieldType = ""
            sDefaultValueDef = ""
            sLookups = ""
            sLookupsTable = ""
            sFormat = ""
            bFieldFound = False
            sControlId = ctl.ID

            ' An "mbx" control carries its own field type and metadata. A "txt", "ddl" or "chk"
            ' control gets a plain String column at once, and bFieldFound stays False so it skips
            ' the metadata block.
            If sControlId Like "mbx*" Then
                bFieldFound = True
                sFieldType = ctl.FieldType
            ElseIf LikesAny(sControlId, True, New String() {"txt*", "ddl*", "chk*"}) Then
                bFieldFound = False
                sFieldName = Mid(sControlId, 4)
                ' Columns.Add throws on a duplicate name, so two such controls with the same
                ' suffix cannot both be used.
                col = tblA.Columns.Add(sFieldName, GetType(String))
            End If

            If bFieldFound Then

                ' Now Must Be Mbx* Controls
                sFieldName = Mid(sControlId, 4)

                ' The excepted field and the key field get no column from this pass; the key
                ' column already exists, and adding it again would throw.
                If Not sExceptField1 = "" AndAlso sFieldName = sExceptField1 Then Continue For

                If sFieldName = sKeyField Then
                    Debug.Assert(True)
                    Continue For
                End If

                ' The column type comes from the control's FieldType string through
                ' GetTypeByFieldType, for example "Int64" gives an Integer column.
                col = tblA.Columns.Add(sFieldName, GetTypeByFieldType(sFieldType))

                sCaption = ctl.Caption
                col.Caption = sCaption

                sDefaultValueDef = ctl.DefaultValueDef
                ' Each piece of metadata is stored as a column extended property only when it is
                ' non-empty; SetControlsValues later reads the "Format" one back.
                If sDefaultValueDef > "" Then WriteExtendedProperty(col, "DefaultValueDef", sDefaultValueDef, False)

                sLookups = ctl.Lookups
                If sLookups > "" Then WriteExtendedProperty(col, "Lookups", sLookups, False)

                sLookupsTable = ctl.LookupsTable
                If sLookupsTable > "" Then WriteExtendedProperty(col, "LookupsTable", sLookupsTable, False)

                sLookupsTableField = ctl.LookupsTableField
                If sLookupsTableField > "" Then WriteExtendedProperty(col, "LookupsTableField", sLookupsTableField, False)

                sFormat = ctl.NumberFormat
                If sFormat > "" Then
                    ' A format that starts with "### " is still written, but as an empty string,
                    ' so SetControlsValues sees no format and does not call MyFormat.
                    If StartsWith(sFormat, "### ", False) Then
                        Debug.Assert(True)
                        sFormat = ""
                    End If
                    WriteExtendedProperty(col, "Format", sFormat, False)
                End If

            End If
        Next

        ' The key details are always written at table level, even when they are empty.
        tblA.ExtendedProperties.Add("KeyField", sKeyField)
        tblA.ExtendedProperties.Add("KeyFieldValue", sKeyFieldValue)
        tblA.ExtendedProperties.Add("KeyFieldType", sKeyFieldType)

        ' The row stays detached while it is filled and is added to the table only at the end.
        r = tblA.NewRow

        If sKeyFieldValue > "" Then
            r.Item(0) = sKeyFieldValue
        End If

        '*----------------------------------------------------*
        '*----------------------------------------------------*

        For Each ctl In ctlContainer

            ' This second pass walks the same controls again and fills the row; controls without
            ' an ID and Labels are skipped.
            sFieldName = ""
            sCtrlType = ""
            sFieldType = ""
            sValue = Nothing
            sFormat = ""
            bRowFilled = False
            sCtrlType = TypeName(ctl)

            sControlId = ctl.ID
            If sControlId Is Nothing Then
                bRowFilled = False
            ElseIf EqualsAny(sCtrlType, New String() {"Label"}) Then
                bRowFilled = False
            Else
                ' Any other control is used when a column with its suffix exists. This includes
                ' the key column, so a control for the key field can overwrite the key value set
                ' before this loop.
                sFieldName = Mid(sControlId, 4)

                '   ddl*, chk*, txt*
                If tblA.Columns.Contains(sFieldName) Then bRowFilled = True
            End If

            If bRowFilled Then
                ' A MyBox supplies its own type, value and number format, and the conversion by
                ' type below applies only to it. Other controls have their value read through
                ' GetControlValue and written only when it is non-empty, so an empty or Nothing
                ' value leaves DBNull.
                If sCtrlType = "MyBox" Then
                    sFieldType = ctl.FieldType()
                    sValue = ctl.Value
                    sFormat = ctl.NumberFormat
                Else
                    sFieldType = tblA.Columns(sFieldName).DataType.Name
                    sValue = GetControlValue(ctl, "")

                    If sValue > "" Then r(sFieldName) = sValue
                End If

                If sCtrlType = "MyBox" Then
                    If sFieldName = "BirthDate" Then Debug.Assert(True)
                    Select Case sFieldType
                        Case "String"
                            ' LinkButton = 1 marks a string field whose value may be a posted file
                            ' or a plain string.
                            If ctl.LinkButton = 1 Then
                                sCtrlType = TypeName(sValue)
                                If sCtrlType = "HttpPostedFile" Then
                                    ' Document
                                    fileUpload = sValue
                                    ' A posted file is saved only when it has a name and at least
                                    ' one byte; the column then holds just the saved file name,
                                    ' not the folder.
                                    If sValue.FileName > "" And sValue.ContentLength > 0 Then
                                        ' The target folder comes from the "DocumentsFolder"
                                        ' Session entry of the page or table's page found above.
                                        sFolderPath = pagx.Session("DocumentsFolder")
                                        ' Path.GetFileName keeps only the last path segment of
                                        ' what GetShortFileName returns, so no client directory
                                        ' goes into the saved name.
                                        sSaveFileName = System.IO.Path.GetFileName(GetShortFileName(fileUpload.FileName, True))

                                        sFilePath = BuildPath(sFolderPath, sSaveFileName)

                                        fileUpload.SaveAs(sFilePath)
                                        r(sFieldName) = sSaveFileName
                                    End If
                                ElseIf sCtrlType = "String" Then
                                    ' A plain string is written even when it is empty, so the
                                    ' column gets "" instead of DBNull, unlike the non-link branch
                                    ' below.
                                    r(sFieldName) = sValue
                                End If
                            Else
                                If sValue > "" Then r(sFieldName) = sValue
                            End If

                        ' Integer-like types are converted with MyCInt only when a value is
                        ' present; an empty value leaves DBNull.
                        Case "Int16", "Int32", "Int64", "Integer", "Long", "BigInt", "SmallInt", "TinyInt"
                            If sValue > "" Then
                                sValue = MyCInt(sValue)
                                r(sFieldName) = sValue
                            End If

                        Case "Double", "Single", "Currency", "Decimal", "Numeric"
                            If CStr(sValue) > "" Then
                                ' When MyCDbl gives something non-numeric, Val takes the leading
                                ' number instead: "12abc" gives 12 and "abc" gives 0.
                                sValue = MyCDbl(sValue, "")
                                If IsNumeric(sValue) Then
                                    r(sFieldName) = sValue
                                Else
                                    r(sFieldName) = Val(sValue)
                                End If
                            End If

                        Case "Boolean"
                            ' A Boolean is always written, even for an empty value, so CBoolPS
                            ' decides what an empty input becomes.
                            r(sFieldName) = CBoolPS(sValue)

                        Case "DateTime"
                            sValidValue = GetValid(sValue, "", False)

                            ' A date is written only when GetValid returns non-empty text;
                            ' otherwise the column stays DBNull.
                            If GetValid(sValue, "", False) > "" Then
                                If IsDate(sValue) Then
                                    ' With a format, the value is replaced only when MyFormat
                                    ' returns non-empty text; otherwise the original value is
                                    ' kept.
                                    If sFormat > "" Then
                                        If MyFormat(sValue, sFormat, sFieldType) > "" Then
                                            sValue = MyFormat(sValue, sFormat, sFieldType)
                                        Else
                                            Debug.Assert(True)
                                        End If
                                    End If
                                    r(sFieldName) = sValue
                                Else
                                    Debug.Assert(False)
                                    ' A value that IsDate rejects is converted with MyCDate and
                                    ' written as text in year-month-day order.
                                    sValue = MyCDate(sValue)
                                    ' Bug
                                    sValue = Format(sValue, "yyyy-MM-dd")
                                    r(sFieldName) = sValue
                                End If
                            Else
                                Debug.Assert(True)
                            End If

                        Case "Byte[]", "Byte()"
                            sCtrlType = TypeName(sValue)
                            ' A posted image is read fully into memory as bytes and not saved to
                            ' disk, using the stream Length as the byte count.
                            If sCtrlType = "HttpPostedFile" Then
                                ' UploadPhoto
                                fileUpload = sValue
                                If sValue.FileName > "" And sValue.ContentLength > 0 Then
                                    br = New BinaryReader(fileUpload.InputStream)
                                    ' using BinaryReader & not putting sorce into file
                                    r(sFieldName) = br.ReadBytes(Convert.ToInt32(fileUpload.InputStream.Length))
                                End If


                            ElseIf sCtrlType = "String" AndAlso sValue = "" Then
                                ' An empty string sets the column's "Action" property to
                                ' "DoClear". SetControlsValues reads it to push DBNull into the
                                ' control; with Nothing there is no marker and the picture is left
                                ' as it is.
                                tblA.Columns(sFieldName).ExtendedProperties.Add("Action", "DoClear")
                            ElseIf sCtrlType = "Nothing" Then
                                ' Nothing
                            End If


                        Case Else
                            Debug.Assert(True)
                            ' Writing is skipped only when a Date column would receive an empty
                            ' value, because an empty string cannot be converted to a date.
                            If tblA.Columns(sFieldName).DataType IsNot GetType(Date) OrElse CStr(sValue) > "" Then r(sFieldName) = sValue
                    End Select
                    ' if "MyBox"

                End If

            End If

        Next

        ' The table is still empty, so the filled row becomes its only row.
        tblA.Rows.InsertAt(r, 0)
        Return dsA
    End Function

#End Region

#Region "Controls to Table"

    ''' <summary>
    ''' Builds a "Field"/"Value" table with one string row per recognised control; the field is the
    ''' ID without its prefix. FillControlsByDataTable reads this shape back. Any failing statement
    ''' is skipped and the loop goes on.
    ''' </summary>
    Public Function BuildDataTableByControls( _
            ByRef oCollection As Object, _
            Optional ByVal sTableName As String = "Table1") As DataTable

        On Error Resume Next
        Dim ctlObj As Object
        Dim tb As DataTable

        tb = New DataTable()
        tb.TableName = sTableName

        tb.Columns.Add("Field", GetType(String))
        tb.Columns.Add("Value", GetType(String))


        Dim sElementName As String
        Dim sElementId As String
        Dim sFld As String
        Dim sVal As String

        '*--------------------- For All Controls by Tag Names ------------------------*
        For Each ctlObj In oCollection
            ' The resets matter because On Error Resume Next leaves a variable unchanged when its
            ' assignment fails. A control without an ID therefore gets "" rather than the previous
            ' control's ID.
            sElementName = ""
            sElementId = ""
            sFld = ""
            sVal = ""
            sElementName = TypeName(ctlObj)
            sElementId = ctlObj.ID

            If sElementId = "lstTabs" Then
                Debug.Assert(True)
            End If
            sFld = Mid(sElementId, 4)

            If sElementName = "TextBox" Then
                If sElementId Like "txt*" Then
                    sVal = ctlObj.Text

                    tb.Rows.Add(New Object() {sFld, sVal})
                End If


            ElseIf sElementName = "DropDownList" Then
                If sElementId Like "ddl*" Or sElementId Like "cbo*" Then
                    ' For a DropDownList, Text returns the selected item's value.
                    sVal = ctlObj.Text

                    tb.Rows.Add(New Object() {sFld, sVal})
                End If


            ElseIf sElementName = "ListBox" Then
                If sElementId Like "lst*" Then
                    sVal = GetListFullString(ctlObj, "~")

                    tb.Rows.Add(New Object() {sFld, sVal})
                End If
                '========================================================

            ElseIf sElementName = "CheckBox" Then
                If sElementId Like "chk*" Then
                    ' CInt(True) is -1 in VB, so Abs stores "1" for checked and "0" for unchecked.
                    sVal = Math.Abs(CInt(ctlObj.Checked))

                    tb.Rows.Add(New Object() {sFld, sVal})
                End If


            ElseIf sElementName = "CheckBoxList" Then
                If sElementId Like "lst*" Then
                    ' A CheckBoxList also uses the "lst" prefix. FillControlsByDataTable has no
                    ' code for this type, so the value saved here is not restored by it.
                    sVal = GetCheckBoxListFullString(ctlObj, "~", "|", True, False)

                    tb.Rows.Add(New Object() {sFld, sVal})
                End If

            ElseIf sElementName = "DataGrid" Then
                If sElementId Like "grd*" Then
                    ' A grid is flattened into one string, with "~" and "|" as the two separators
                    ' passed to GetFullStringByGrid.
                    sVal = GetFullStringByGrid(ctlObj, "~", "|")
                    tb.Rows.Add(New Object() {sFld, sVal})
                End If

            ElseIf sElementName = "HyperLink" Then
                Debug.Assert(True)

            ElseIf sElementName = "Label" Then
                Debug.Assert(True)

            Else
                Debug.Assert(True)

            End If

        Next


        Return tb

    End Function

#End Region

#Region "Mbx's in Table"

    ''' <summary>
    ''' Returns the first MyBox in the first row's cells whose ID without its prefix equals sField.
    ''' It returns Nothing for a missing table, an empty field or no match.
    ''' </summary>
    Public Function GetMyBoxControlByField( _
            ByRef tblContainer As Table, _
            ByVal sField As String) As Object
        On Error Resume Next

        If tblContainer Is Nothing Or sField = "" Then Return Nothing
        Dim i As Integer
        Dim ctl As Object = Nothing


        For i = 0 To tblContainer.Rows(0).Cells.Count - 1
            For Each ctl In tblContainer.Rows(0).Cells(i).Controls
                If TypeName(ctl) = "MyBox" Then
                    If Mid(ctl.ID, 4) = sField Then Return ctl
                End If
            Next
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Same search as GetMyBoxControlByField, but it matches the control's Caption exactly; the
    ''' first match wins when captions repeat.
    ''' </summary>
    Public Function GetMyBoxControlByCaption( _
            ByRef tblContainer As Table, _
            ByVal sCaption As String) As Object
        On Error Resume Next

        If tblContainer Is Nothing Or sCaption = "" Then Return Nothing
        Dim i As Integer
        Dim ctl As Object = Nothing


        For i = 0 To tblContainer.Rows(0).Cells.Count - 1
            For Each ctl In tblContainer.Rows(0).Cells(i).Controls
                If TypeName(ctl) = "MyBox" Then
                    If ctl.Caption = sCaption Then Return ctl
                End If
            Next
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Pushes the first row of dtA into every MyBox in the first row of the table and counts the
    ''' controls set. It is the reverse of BuildDatasetByControls for Table input and uses that
    ''' method's "Format" and "Action" column properties.
    ''' </summary>
    Public Sub SetControlsValues(ByRef tblContainer As Table, ByRef dtA As DataTable, Optional ByRef iSetCount_out As Integer = Nothing)
        On Error Resume Next
        ' The counter is reset before any early exit, so the caller always sees 0 when nothing is
        ' set.
        iSetCount_out = 0

        If tblContainer Is Nothing Or dtA Is Nothing Then Exit Sub
        Dim i As Integer
        Dim ctl As Object
        Dim sFieldName As String
        Dim sFieldType As String
        Dim oValue As Object
        Dim sAction As String
        Dim sFormat As String
        Dim iRowCount As Integer

        iRowCount = dtA.Rows.Count


        For i = 0 To tblContainer.Rows(0).Cells.Count - 1
            For Each ctl In tblContainer.Rows(0).Cells(i).Controls
                ' The per-control resets matter under On Error Resume Next: a failed read, such as
                ' a missing column, leaves oValue as Nothing and not the previous control's value.
                sFieldName = ""
                sFieldType = ""
                oValue = Nothing
                sFormat = ""
                If TypeName(ctl) = "MyBox" Then
                    sFieldName = Mid(ctl.ID, 4)
                    sFieldType = ctl.FieldType

                    ' With no rows, oValue stays Nothing and each control is still assigned and
                    ' counted.
                    If iRowCount > 0 Then
                        oValue = dtA.Rows(0).Item(sFieldName)
                    End If

                    If sFieldType = "Byte[]" Then
                        ' A null image reaches the control only when the column is marked
                        ' "DoClear", so a picture that was not uploaded again keeps its current
                        ' content.
                        If IsDBNull(oValue) Then
                            sAction = ReadExtendedProperty(dtA.Columns(sFieldName), "Action", False)
                            If sAction = "DoClear" Then
                                ctl.Value = oValue
                                iSetCount_out += 1
                            End If
                        Else
                            ctl.Value = oValue
                            iSetCount_out += 1
                        End If
                    Else
                        sFormat = ReadExtendedProperty(dtA.Columns(sFieldName), "Format", False)

                        ' A stored format is applied through MyFormat before assignment; both
                        ' paths count the control.
                        If sFormat > "" Then
                            oValue = MyFormat(oValue, sFormat, sFieldType)
                            ctl.Value = oValue
                            iSetCount_out += 1
                        Else
                            ctl.Value = oValue

                            iSetCount_out += 1
                        End If
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Works out how many layout columns ("buildings") a form needs and how many slots each holds,
    ''' from the table's columns and their extended properties.
    ''' </summary>
    Public Sub CalculateBuildingsAndFields( _
            ByRef dtA As DataTable, _
            ByRef iBuildingCount_out As Integer, _
            ByRef iFieldsInBuilding_out As Integer)
        On Error Resume Next

        Dim i, iSize, iFieldsCount, iIsControl As Integer
        Dim sFieldType As String
        Dim bWrapText As Boolean

        iFieldsCount = 0

        iSize = dtA.Columns.Count

        ' A leading "ID" column is left out of both the size and the slots loop.
        If dtA.Columns(0).ColumnName = "ID" Then iSize -= 1

        ' Up to 6 fields use 1 building, 7 to 20 use 2, and more use 3.
        If iSize <= 6 Then
            iBuildingCount_out = 1
        ElseIf iSize <= 20 Then
            iBuildingCount_out = 2
        Else
            iBuildingCount_out = 3
        End If

        iFieldsInBuilding_out = (iSize + 1) / iBuildingCount_out

        ' The start index skips column 0 only when it is "ID", since iSize is then one less than
        ' the column count.
        For i = dtA.Columns.Count - iSize To dtA.Columns.Count - 1
            sFieldType = dtA.Columns(i).DataType.Name
            iIsControl = Val(ReadExtendedProperty(dtA.Columns(i), "LinkButton", False))

            ' Binary fields and link fields with a value in the first row take two slots; text
            ' fields take two when WrapText reads as true; everything else takes one.
            If sFieldType = "Byte[]" Then
                iFieldsCount += 2    ' Field & File

            ElseIf iIsControl = 1 Then
                If dtA.Rows.Count > 0 AndAlso dtA.Rows(0).Item(i).ToString() > "" Then
                    iFieldsCount += 2    ' Field & File
                Else
                    iFieldsCount += 1    ' Info
                End If

            ElseIf sFieldType = "String" Then
                bWrapText = ReadExtendedProperty(dtA.Columns(i), "WrapText", True)
                iFieldsCount += IIf(bWrapText, 2, 1)
            Else
                iFieldsCount += 1

            End If
        Next

        ' This is a rounded-up division. For example, 9 slots over 2 buildings gives 9 Mod 2 = 1,
        ' so Int(4.5) + 1 = 5 per building.
        If iFieldsCount Mod iBuildingCount_out > 0 Then
            iFieldsInBuilding_out = Int(iFieldsCount / iBuildingCount_out) + 1
        Else
            iFieldsInBuilding_out = iFieldsCount / iBuildingCount_out
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Returns default edit settings as "Name|Value" pairs joined by "~". Some values contain
    ''' spaces, commas or colons, so a reader must split on "~" first and then on the first "|".
    ''' </summary>
    Public Function GetDefaultEditProperties() As String
        On Error Resume Next
        Dim sDefaultLine As String

        sDefaultLine = "Left|120"
        sDefaultLine &= "~Top|120"
        sDefaultLine &= "~ColumnWidth|4500"
        sDefaultLine &= "~ColumnMaxHeight|0"
        sDefaultLine &= "~LabelHeight|195"
        sDefaultLine &= "~ControlHeight|315"
        sDefaultLine &= "~CheckboxControlHeight|265"
        sDefaultLine &= "~CheckedListControlHeight|960"
        sDefaultLine &= "~PictureControlHeight|1560"
        sDefaultLine &= "~MemoControlHeight|960"
        sDefaultLine &= "~MemoControlFontName|MS Sans Serif"
        sDefaultLine &= "~MemoControlFontSize|8"
        sDefaultLine &= "~MultiselectDelimiter|, "
        sDefaultLine &= "~BelowLabel|45"
        sDefaultLine &= "~BelowControl|75"
        ' RGB returns red + green × 256 + blue × 65536, so RGB(33, 33, 33) puts 2171169 into the
        ' string.
        sDefaultLine &= "~LabelsForeColor|" & RGB(33, 33, 33)
        sDefaultLine &= "~LabelsBackColor|-2147483633"
        sDefaultLine &= "~LabelsWrapText|0"
        sDefaultLine &= "~ControlBackColor|-2147483633"
        sDefaultLine &= "~RequiredForeColor|3937500"
        sDefaultLine &= "~RequiredFontBold|1"
        sDefaultLine &= "~AddNewCaption|Добавление"
        sDefaultLine &= "~EditCaption|Изменение"
        sDefaultLine &= "~NumericInline|0"
        sDefaultLine &= "~ShowHiddenFields|0"
        sDefaultLine &= "~ShowCalcFields|1"
        sDefaultLine &= "~ShowPictureFields|1"
        sDefaultLine &= "~ShowApplyButton|0"
        sDefaultLine &= "~ShowDescriptions|0"
        sDefaultLine &= "~DescriptionsForeColor|128"
        sDefaultLine &= "~OkByEnter|0"
        sDefaultLine &= "~CancelByEscape|0"
        sDefaultLine &= "~FieldsPositions|Field1:30,30 Field2:30,650"

        sDefaultLine &= "~Group1Caption|"
        sDefaultLine &= "~Group1Fields|*"
        sDefaultLine &= "~Group2Caption|"
        sDefaultLine &= "~Group2Fields|"

        Return sDefaultLine
    End Function

#Region "Design"

#Region "Form"

#Region "Works"

    ''' <summary>
    ''' Sets up a custom absolute layout on the container's page from a tagged definition line. It
    ''' does nothing when the line is empty. The container's Page must expose CustomLayout,
    ''' CreateCustomLabels and CreateCustomButtons; failures of these late-bound calls are skipped.
    ''' </summary>
    Public Sub MakeCustomFormByLine( _
            ByRef tblContainer As Object, _
            ByVal sFormFullLine As String)
        On Error Resume Next
        Dim sButtons As String
        Dim sFrames As String
        Dim sLabels As String
        Dim sPictures As String
        Dim sPageTitle As String
        Dim oPage As Object

        If sFormFullLine = "" Then Exit Sub

        oPage = tblContainer.Page

        oPage.CustomLayout = True
        ' Relative positioning on the container makes children with absolute positioning, such as
        ' those from CreateCustomLabel, place themselves against it.
        tblContainer.Style.Add("position", "relative")

        If StartsWith(sFormFullLine, "<", False) Then
            sPageTitle = Trim(BeforeSubstr(Mid(sFormFullLine, 6), ">", False, 1, True, True, False, 0))
        End If

        ' Each section is pulled out by its tag; only the Labels and Buttons sections are passed
        ' on, and each only when it is non-empty.
        sLabels = GetElementValue(sFormFullLine, "<Labels>", "")
        sFrames = GetElementValue(sFormFullLine, "<Frames>", "")
        sButtons = GetElementValue(sFormFullLine, "<Buttons>", "")
        sPictures = GetElementValue(sFormFullLine, "<Pictures>", "")

        If sLabels > "" Then
            oPage.CreateCustomLabels(sLabels)
        End If

        If sButtons > "" Then
            oPage.CreateCustomButtons(sButtons)
        End If

    End Sub

    ''' <summary>
    ''' Creates a HyperLink when the URL, or the caption if no URL is given, passes IsUrl, and a
    ''' Label otherwise. It adds the control to the container's first cell and positions it
    ''' absolutely.
    ''' </summary>
    Public Function CreateCustomLabel( _
            ByRef tblContainer As Object, _
            Optional ByVal sCaption As String = "", _
            Optional ByVal sUrl As String = "", _
            Optional ByVal iLeft As Integer = -1, _
            Optional ByVal iTop As Integer = -1, _
            Optional ByVal iWidth As Integer = -1, _
            Optional ByVal iHeight As Integer = -1, _
            Optional ByVal sFontName As String = "", _
            Optional ByVal sFontSize As String = "", _
            Optional ByVal bFontBold As Boolean = False, _
            Optional ByVal bFontItalic As Boolean = False, _
            Optional ByVal bFontUnderline As Boolean = False, _
            Optional ByVal bFontStrikethru As Boolean = False, _
            Optional ByVal lForeColor As Integer = 0, _
            Optional ByVal lBackColor As Integer = 0, _
            Optional ByVal sByLine As String = "") As Object
        On Error Resume Next

        Dim ctlNewLabel As Object
        Dim bHlink As Boolean

        If sUrl > "" Then
            bHlink = IsUrl(sUrl, False, False)
        Else
            bHlink = IsUrl(sCaption, False, False)
            sUrl = sCaption
        End If

        If bHlink Then
            ctlNewLabel = New HyperLink
            ctlNewLabel.NavigateUrl = sUrl
            ctlNewLabel.Text = sCaption

        Else
            ctlNewLabel = New Label

        End If

        ' The control is added to the first cell of the first row before any styling, so the
        ' container must already have that cell.
        tblContainer.Rows(0).Cells(0).Controls.Add(ctlNewLabel)

        '*---------------------------------------------------------*

        ctlNewLabel.Text = sCaption

        ctlNewLabel.Style.Add("position", "absolute")

        ' Left, top and width are given in twips and converted to pixels; -1 means the setting is
        ' left unset.
        If iLeft > -1 Then ctlNewLabel.Style.Add("left", MConvert.ConvertTwipsToPixels(iLeft) & "px")
        If iTop > -1 Then ctlNewLabel.Style.Add("top", MConvert.ConvertTwipsToPixels(iTop) & "px")

        If iWidth > -1 Then ctlNewLabel.Width = MConvert.ConvertTwipsToPixels(iWidth)

        If sFontName > "" Then ctlNewLabel.Font.Name = sFontName
        ' Val reads the leading number, so "10pt" gives 10 and a non-numeric size gives 0.
        If sFontSize > "" Then ctlNewLabel.Font.Size = Val(sFontSize)
        ctlNewLabel.Font.Bold = bFontBold
        ctlNewLabel.Font.Italic = bFontItalic
        ctlNewLabel.Font.Underline = bFontUnderline
        ctlNewLabel.Font.Strikeout = bFontStrikethru

        ' A color of 0 means "leave the default", so black cannot be requested through these
        ' arguments.
        If lForeColor <> 0 Then ctlNewLabel.ForeColor = MConvert.ConvertColorToHtml(lForeColor)

        If lBackColor <> 0 Then ctlNewLabel.BackColor = MConvert.ConvertColorToHtml(lBackColor)

        ctlNewLabel.Visible = True

        Return ctlNewLabel
    End Function

#End Region

#End Region

#End Region

    ''' <summary>
    ''' Maps a field type name to a DataColumn type. Every integer size becomes Integer and every
    ''' fractional type becomes Double. "Date" and "DBTimeStamp" become Date here, but
    ''' BuildDatasetByControls handles only "DateTime" by name and sends the others to its general
    ''' case.
    ''' </summary>
    Public Function GetTypeByFieldType(ByVal sFieldType As String) As System.Type
        Dim tpField As System.Type

        Select Case sFieldType
            Case "String"
                tpField = GetType(String)

            Case "Int16", "Int32", "Int64", "Integer", "Long", "BigInt", "SmallInt", "TinyInt"
                tpField = GetType(Integer)

            Case "Double", "Single", "Currency", "Decimal", "Numeric"
                tpField = GetType(Double)

            Case "Boolean"
                tpField = GetType(Boolean)

            Case "DateTime", "Date", "DBTimeStamp"
                tpField = GetType(Date)

            Case "Byte[]", "Byte()"
                tpField = GetType(Byte())

            Case Else
                ' An unknown type name falls back to String after the debug check, so a column is
                ' still created.
                Debug.Assert(False, "ЧТО ЗА ТИП ПОЛЯ?")
                tpField = GetType(String)
        End Select

        Return tpField
    End Function

#End Region

End Module
