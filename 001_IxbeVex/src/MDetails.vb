Imports System
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Data

''' <summary>
''' Helpers that move values between ASP.NET controls and DataTable or DataSet objects in both
''' directions, plus layout helpers for detail forms; a field name is always taken from a control ID
''' by cutting off its first three characters.
''' </summary>
Public Module MDetails

    ''' <summary>
    ''' Заполняет контролы на форме - по таблице с двумя полями
    ''' </summary>
    Public Function FillControlsByDataTable(ByRef oCollection As Object, ByRef dtA As DataTable) As Integer
        ' Walks every object in oCollection, chooses by runtime type name and ID prefix, and sets
        ' each matching control from dtA; the result counts only controls that actually received a
        ' value, and assigning Nothing to the Integer result starts it at 0.
        FillControlsByDataTable = Nothing

        ' dtA must have exactly two columns: column 0 holds field names, which are matched against
        ' control IDs, and column 1 holds the values; this is the shape BuildDataTableByControls
        ' returns.
        Debug.Assert(dtA.Columns.Count = 2)

        Dim o As Object
        For Each o In oCollection
            Dim sC As String = ""
            Dim sCtrlName, sFld, sVal As String
            sFld = "" : sVal = ""

            Dim dr As DataRow = Nothing

            Dim lI As Integer

            ' TypeName returns the runtime class name, so a subclass of one of these controls
            ' reports its own name and is passed over untouched.
            sC = TypeName(o)

            Select Case sC

                Case "TextBox", "DropDownList", "CheckBox", "CheckBoxList", "HyperLink", "Label", "ListBox"

                    sFld = o.ID
                    ' Mid from position 4 drops the three-character prefix, e.g. "txtPhone"
                    ' becomes "Phone", and that is the key passed to MyFind.
                    sVal = Mid(sFld, 4)

                    Select Case sC
                        Case "TextBox"
                            If sFld Like "txt*" Then
                                ' Clearing first means a control with no matching row, or with a
                                ' DBNull value, ends empty instead of keeping its old text.
                                o.Text = ""
                                ' MyFind receives the first column's name and the stripped field
                                ' name; only a returned row whose second column is not DBNull sets
                                ' the control and counts.
                                dr = MyFind(dtA, dtA.Columns(0).ColumnName, sVal, "", Nothing, -1, False) : If dr IsNot Nothing AndAlso Not IsDBNull(dr.Item(1)) Then
                                    o.Text = dr.Item(1) : FillControlsByDataTable = FillControlsByDataTable + 1
                                End If
                            End If

                        Case "DropDownList"
                            If sFld Like "ddl*" Or sFld Like "cbo*" Then
                                ' Selection is reset before the lookup, so a missing or null value
                                ' leaves nothing selected.
                                CType(o, DropDownList).SelectedIndex = -1
                                dr = MyFind(dtA, dtA.Columns(0).ColumnName, sVal, "", Nothing, -1, False) : If dr IsNot Nothing AndAlso Not IsDBNull(dr.Item(1)) Then
                                    ' The stored value is matched through GetListIndexByText; a
                                    ' result of -1 means no matching item was found.
                                    lI = GetListIndexByText(o, dr.Item(1))
                                    If lI > -1 Then
                                        CType(o, DropDownList).SelectedIndex = lI : FillControlsByDataTable = FillControlsByDataTable + 1
                                    Else
                                        ' A non-empty value that matches no list item is kept in
                                        ' the ToolTip after a "Text:" marker instead of being
                                        ' dropped, e.g. a tooltip "Region" and a value "North"
                                        ' give "RegionText:North"; this case is not counted.
                                        If dr.Item(1) > "" Then
                                            sCtrlName = CType(o, DropDownList).ToolTip
                                            If sCtrlName Like "*Text:*" Then
                                                ' On a control filled earlier, the tooltip already
                                                ' contains the marker, so it is first passed through
                                                ' BeforeSubstr and then the new marker and value are
                                                ' appended.
                                                sCtrlName = BeforeSubstr(sCtrlName, "Text:", True, 1, True, True, False, 0)
                                            End If
                                            CType(o, DropDownList).ToolTip = sCtrlName & "Text:" & dr.Item(1)
                                        End If
                                    End If
                                End If
                            End If

                        Case "CheckBox"
                            If sFld Like "chk*" Then
                                o.Checked = False
                                dr = MyFind(dtA, dtA.Columns(0).ColumnName, sVal, "", Nothing, -1, False) : If dr IsNot Nothing AndAlso Not IsDBNull(dr.Item(1)) Then
                                    ' CBoolPS converts the stored value; BuildDataTableByControls
                                    ' writes checkboxes as "1" or "0".
                                    o.Checked = CBoolPS(dr.Item(1)) : FillControlsByDataTable = FillControlsByDataTable + 1
                                End If
                            End If

                        ' These types pass the outer filter but are deliberately left unchanged.
                        Case "CheckBoxList", "HyperLink", "Label"

                        Case "ListBox"
                            If sFld Like "lst*" Then
                                ' Items are cleared and rebuilt from a "~"-joined string, the same
                                ' delimiter BuildDataTableByControls uses with GetListFullString,
                                ' so the two methods round-trip list contents.
                                CType(o, ListBox).Items.Clear()
                                dr = MyFind(dtA, dtA.Columns(0).ColumnName, sVal, "", Nothing, -1, False) : If dr IsNot Nothing AndAlso Not IsDBNull(dr.Item(1)) Then
                                    FillListBoxByFullString(o, CStr(dr.Item(1)), "~") : FillControlsByDataTable = FillControlsByDataTable + 1
                                End If
                            End If

                    End Select

            End Select

        Next o

    End Function

    ''' <summary>
    ''' Строит и возвращает Dataset по контролам
    ''' </summary>
    Public Function BuildDatasetByControls(ByRef oCollection As Object, _
                    Optional ByVal sKeyField As String = "", _
                    Optional ByVal sKeyFieldValue As String = "", _
                    Optional ByVal sKeyFieldType As String = "", _
                    Optional sTableName As String = "", _
                    Optional ByVal sExceptField1 As String = "", _
                    Optional ByRef iAdded_out As Integer = Nothing) _
                                    As System.Data.DataSet

        Dim dtA As DataTable, ds As DataSet
        Dim iControlCount, iControlsInRow, iRowsInTbl, iCellNumber, iColumnNumber As Integer
        Dim bAdd As Boolean
        Dim dc As DataColumn
        Dim sCtrlNames As String = ""
        Dim sTypeName As String
        Dim oControls, oCellC As Object
        Dim oForm As Object
        Dim oCtrl As Object
        Dim dr As DataRow
        Dim sID, sCaption As String
        Dim sFld, sValue As String
        Dim sDefValueDef, sNumFormat, sFieldType, sLookups, sLookupsTable, sLookupsTableField As String
        Dim sPath, sShortFileName, sFile As String
        Dim oPage As Object = Nothing
        Dim oType As System.Type

        ' Builds a DataSet holding one table with a single row: an optional key column first, then
        ' one column per recognised control, then the row of values; the key column is Integer
        ' only when sKeyFieldType is exactly "Integer", otherwise String.
        ds = New DataSet
        dtA = ds.Tables.Add()
        If sTableName > "" Then dtA.TableName = sTableName
        If sKeyField > "" Then
            If sKeyFieldType = "Integer" Then
                oType = GetType(Integer)
            Else
                oType = GetType(String)
            End If
            dtA.Columns.Add(sKeyField, oType)
        End If

        ' Three kinds of input are accepted: a page, recognised by a type name ending in "aspx",
        ' whose "Form1" control supplies the children; a Table, whose MyBox controls are gathered
        ' below; and any other object, whose own Controls are used.
        sTypeName = TypeName(oCollection)
        If sTypeName Like "*aspx" Then
            oForm = oCollection.FindControl("Form1")
            Debug.Assert(Not oForm Is Nothing)
            oControls = oForm.Controls
            oPage = oCollection
        ElseIf sTypeName Like "Table" Then
            Dim oTable As Table = oCollection
            oPage = oTable.Page
            ' For a Table, only controls in the first row whose ID starts with "mbx" are gathered
            ' into a VB Collection; iAdded_out is incremented only in this branch, on top of
            ' whatever value the caller passed in.
            oControls = New Microsoft.VisualBasic.Collection
            iRowsInTbl = oCollection.Rows.Count
            iControlCount = oCollection.Rows(0).Cells.Count
            iControlsInRow = oCollection.Rows(0).Cells(iCellNumber).Controls.Count
            If iControlsInRow <= 1 Then Debug.Assert(True)
            Debug.Print(oCollection.ID)

            For iCellNumber = 0 To oCollection.Rows(0).Cells.Count - 1
                For iColumnNumber = 0 To oCollection.Rows(0).Cells(iCellNumber).Controls.Count - 1
                    oCellC = oCollection.Rows(0).Cells(iCellNumber).Controls(iColumnNumber)
                    sCtrlNames = oCellC.ID
                    If sCtrlNames Like "mbx*" Then

                        sFld = Mid(sCtrlNames, 4)
                        If sFld = "" Then Debug.Assert(True)

                        sFieldType = oCellC.FieldType
                        oCtrl = oCellC.value

                        oControls.Add(oCellC) : iAdded_out = iAdded_out + 1

                    End If
                Next iColumnNumber
            Next iCellNumber

        Else
            oForm = oCollection
            oControls = oForm.Controls
        End If

        ' First pass builds the schema only; no values are read here.
        For Each oC As Object In oControls

            sID = "" : sFld = "" : sFieldType = "" : sDefValueDef = "" : sLookups = "" : sLookupsTable = "" : sNumFormat = ""
            bAdd = False

            sID = oC.ID
            ' "mbx" controls get typed columns with metadata; "txt", "ddl" and "chk" controls get
            ' a plain String column at once, with bAdd left False so the metadata block below is
            ' skipped. Two controls yielding the same field name make Columns.Add throw a
            ' DuplicateNameException.
            If sID Like "mbx*" Then
                bAdd = True
                sFieldType = oC.FieldType
            Else
                If LikesAny(sID, True, "txt*", "ddl*", "chk*") Then
                    bAdd = False
                    sFld = Mid(sID, 4)

                    dc = dtA.Columns.Add(sFld, GetType(String))
                End If
            End If

            If bAdd Then
                sFld = Mid(sID, 4)
                ' The excluded field and the key field get no column here; the key column already
                ' exists at index 0 with its own type.
                If sExceptField1 = "" OrElse sFld <> sExceptField1 Then
                    If sFld = sKeyField Then
                        Debug.Assert(True)
                    Else
                        ' GetTypeByFieldType maps the control's FieldType name to a .NET type;
                        ' unknown names become String.
                        oType = GetTypeByFieldType(sFieldType)
                        dc = dtA.Columns.Add(sFld, oType)

                        sCaption = oC.Caption
                        dc.Caption = sCaption
                        ' Each extended property is written only when non-empty, so readers must
                        ' treat a missing property as empty.
                        sDefValueDef = oC.DefaultValueDef : If sDefValueDef > "" Then WriteExtendedProperty(dc, "DefaultValueDef", sDefValueDef, False)
                        sLookups = oC.Lookups : If sLookups > "" Then WriteExtendedProperty(dc, "Lookups", sLookups, False)
                        sLookupsTable = oC.LookupsTable : If sLookupsTable > "" Then WriteExtendedProperty(dc, "LookupsTable", sLookupsTable, False)
                        sLookupsTableField = oC.LookupsTableField : If sLookupsTableField > "" Then WriteExtendedProperty(dc, "LookupsTableField", sLookupsTableField, False)
                        sNumFormat = oC.NumberFormat
                        If sNumFormat > "" Then
                            ' A format starting with "### " is blanked but still written as an
                            ' empty "Format" property, which SetControlsValues treats as no
                            ' formatting.
                            If StartsWith(sNumFormat, "### ", False) Then
                                Debug.Assert(True)
                                sNumFormat = ""
                            End If
                            WriteExtendedProperty(dc, _
                            "Format", sNumFormat, False)
                        End If
                    End If
                End If

            End If
        Next oC

        ' Key information is always stored on the table, even when empty, so consumers can recover
        ' the key without the original parameters.
        dtA.ExtendedProperties.Add("KeyField", sKeyField)
        dtA.ExtendedProperties.Add("KeyFieldValue", sKeyFieldValue)
        dtA.ExtendedProperties.Add("KeyFieldType", sKeyFieldType)

        dr = dtA.NewRow()
        ' dr(0) is the key column only when sKeyField was given; otherwise the key value lands in
        ' the first control column.
        If sKeyFieldValue > "" Then dr(0) = sKeyFieldValue

        ' Second pass fills the single row from the same controls.
        For Each oC As Object In oControls

            sFld = "" : sTypeName = "" : sFieldType = "" : oCtrl = Nothing : sNumFormat = ""
            bAdd = False

            sTypeName = TypeName(oC)

            sID = oC.ID
            ' Controls without an ID, Labels, and controls whose stripped ID has no column are
            ' skipped, which also skips sExceptField1; a control whose field equals sKeyField does
            ' match the key column and overwrites the value set from sKeyFieldValue.
            If sID Is Nothing Then
                bAdd = False
            ElseIf EqualsAny(sTypeName, "Label") Then
                bAdd = False
            Else
                sFld = Mid(sID, 4)
                If dtA.Columns.Contains(sFld) Then bAdd = True
            End If

            If bAdd Then

                ' MyBox controls are recognised by type name here, whereas the first pass used the
                ' "mbx" ID prefix; other controls are read through GetControlValue and stored
                ' as-is when non-empty, with no conversion, since the type switch below runs only
                ' for MyBox.
                If sTypeName = "MyBox" Then
                    sFieldType = oC.FieldType
                    oCtrl = oC.Value
                    sNumFormat = oC.NumberFormat
                Else
                    sFieldType = dtA.Columns(sFld).DataType.Name
                    oCtrl = GetControlValue(oC, "")
                    If oCtrl > "" Then dr.Item(sFld) = oCtrl
                End If

                If sTypeName = "MyBox" Then
                    If sFld = "BirthDate" Then Debug.Assert(True)

                    Select Case sFieldType

                        Case "String"

                            ' A String field with LinkButton = 1 may carry an uploaded file, which
                            ' is saved in the folder held in Session("DocumentsFolder"); only its
                            ' short name is stored in the row. An empty or zero-length posting
                            ' leaves the field DBNull, while a plain string is stored even when
                            ' empty.
                            If oC.LinkButton = 1 Then
                                sTypeName = TypeName(oCtrl)
                                If sTypeName = "HttpPostedFile" Then
                                    Dim oFile As HttpPostedFile = oCtrl
                                    If oCtrl.FileName > "" And oCtrl.ContentLength > 0 Then
                                        sPath = oPage.Session("DocumentsFolder")
                                        sShortFileName = System.IO.Path.GetFileName(GetShortFileName(oFile.FileName, True))
                                        sFile = BuildPath(sPath, sShortFileName)
                                        oFile.SaveAs(sFile)
                                        dr.Item(sFld) = sShortFileName
                                    End If

                                ElseIf sTypeName = "String" Then
                                    dr.Item(sFld) = oCtrl
                                End If
                            Else
                                ' Without LinkButton an empty string leaves the field DBNull.
                                If oCtrl > "" Then
                                    dr.Item(sFld) = oCtrl
                                End If

                            End If

                        ' Every integer type name is converted with MyCInt into a column that
                        ' GetTypeByFieldType makes Int32.
                        Case "Int16", "Int32", "Int64", "Integer", "Long", "BigInt", "SmallInt", "TinyInt"
                            If oCtrl > "" Then
                                oCtrl = MyCInt(oCtrl)
                                dr.Item(sFld) = oCtrl
                            End If

                        ' If MyCDbl's result is numeric it is stored; otherwise Val reads leading
                        ' digits, e.g. Val("12abc") = 12, and a value with no leading number gives
                        ' 0.
                        Case "Double", "Single", "Currency", "Decimal", "Numeric"
                            If CStr(oCtrl) > "" Then
                                oCtrl = MyCDbl(oCtrl, "")
                                If IsNumeric(oCtrl) Then
                                    dr.Item(sFld) = oCtrl
                                Else
                                    dr.Item(sFld) = Val(oCtrl)
                                End If
                            End If

                        Case "Boolean"
                            ' Booleans are always assigned, so an empty control still produces
                            ' whatever CBoolPS returns for it.
                            dr.Item(sFld) = CBoolPS(oCtrl)

                        Case "DateTime"
                            sValue = GetValid(oCtrl, "", False)
                            ' An empty value leaves DBNull; a value IsDate accepts is reformatted
                            ' with the control's NumberFormat only when MyFormat returns non-empty
                            ' text, otherwise it is stored raw.
                            If GetValid(oCtrl, "", False) > "" Then
                                If IsDate(oCtrl) Then
                                    If sNumFormat > "" Then
                                        If MyFormat(oCtrl, sNumFormat, sFieldType) > "" Then
                                            oCtrl = MyFormat(oCtrl, sNumFormat, sFieldType)
                                        Else
                                            Debug.Assert(True)
                                        End If
                                    End If
                                    dr.Item(sFld) = oCtrl
                                Else
                                    ' A value IsDate rejects is converted by MyCDate and stored as
                                    ' "yyyy-MM-dd" text, which the DateTime column then parses.
                                    Debug.Assert(False) : oCtrl = MyCDate(oCtrl) : oCtrl = Format(oCtrl, "yyyy-MM-dd") : dr.Item(sFld) = oCtrl
                                End If
                            Else
                                Debug.Assert(True)
                            End If

                        ' An uploaded file is read in full into a byte array whose length comes
                        ' from the input stream's length.
                        Case "Byte[]", "Byte()"
                            sTypeName = TypeName(oCtrl)
                            If sTypeName = "HttpPostedFile" Then
                                Dim oFile As HttpPostedFile = oCtrl
                                If oCtrl.FileName > "" And oCtrl.ContentLength > 0 Then
                                    Dim imRead As New System.IO.BinaryReader(oFile.InputStream)
                                    dr.Item(sFld) = imRead.ReadBytes(Convert.ToInt32(oFile.InputStream.Length))
                                End If

                            ElseIf sTypeName = "String" Then
                                ' An empty string marks the column with "Action" = "DoClear" and
                                ' leaves the cell DBNull; SetControlsValues uses this marker to
                                ' tell "clear the picture" apart from "leave it unchanged".
                                If oCtrl = "" Then
                                    dtA.Columns(sFld).ExtendedProperties.Add("Action", "DoClear")
                                End If
                            End If

                        Case Else
                            ' Other type names, including "Date" and "DBTimeStamp" which
                            ' GetTypeByFieldType maps to DateTime, are assigned raw, except that
                            ' an empty value is not put into a Date column.
                            Debug.Assert(True) : If dtA.Columns(sFld).DataType IsNot GetType(Date) OrElse CStr(oCtrl) > "" Then dr.Item(sFld) = oCtrl
                    End Select
                End If
            End If 'bAdd


        Next oC

        ' The row is inserted at index 0 and is the table's only row, which SetControlsValues
        ' reads as Rows(0).
        dtA.Rows.InsertAt(dr, 0)

        BuildDatasetByControls = ds

    End Function

    ''' <summary>
    ''' Строит и возвращает Datatable по контролам
    ''' </summary>
    ''' <param name="oCollection">
    ''' коллекция контролов - обычно: form.controls
    ''' </param>
    Public Function BuildDataTableByControls(ByRef oCollection As Object, _
                                             Optional ByVal sTableName As String = "Table1") As DataTable

        ' With On Error Resume Next a failing statement is skipped and the loop continues, so, for
        ' example, an object without an ID property does not stop the export.
        On Error Resume Next

        Dim dtA As New DataTable()
        dtA.TableName = sTableName
        ' Field/Value string pairs, the two-column shape FillControlsByDataTable reads back.
        dtA.Columns.Add("Field", GetType(String))
        dtA.Columns.Add("Value", GetType(String))

        Dim oC As Object
        Dim sID As String
        Dim sC, sFld, sVal As String

        For Each oC In oCollection

            sC = "" : sID = "" : sFld = "" : sVal = ""

            sC = TypeName(oC)
            sID = oC.ID

            If sID = "lstTabs" Then Debug.Assert(True)
            sFld = Mid(sID, 4)

            Select Case sC

                Case "TextBox"
                    If sID Like "txt*" Then
                        sVal = oC.Text
                        dtA.Rows.Add(sFld, sVal)
                    End If

                Case "DropDownList"
                    If sID Like "ddl*" Or sID Like "cbo*" Then
                        ' For a DropDownList, Text returns the selected item's value.
                        sVal = oC.Text
                        dtA.Rows.Add(sFld, sVal)
                    End If

                Case "ListBox"
                    If sID Like "lst*" Then
                        sVal = GetListFullString(oC, "~")
                        dtA.Rows.Add(sFld, sVal)
                    End If

                Case "CheckBox"
                    If sID Like "chk*" Then
                        ' CInt(True) is -1 in VB, so Math.Abs turns it into 1; the stored strings
                        ' are "1" or "0".
                        sVal = Math.Abs(CInt(oC.Checked))
                        dtA.Rows.Add(sFld, sVal)
                    End If

                Case "CheckBoxList"
                    If sID Like "lst*" Then
                        ' A CheckBoxList shares the "lst" prefix with ListBox; its value is joined
                        ' with "~" and "|".
                        sVal = GetCheckBoxListFullString(oC, "~", "|", True, False)
                        dtA.Rows.Add(sFld, sVal)
                    End If

                Case "DataGrid"
                    If sID Like "grd*" Then
                        ' Grid contents are serialized with "~" and "|" as delimiters.
                        sVal = GetFullStringByGrid(oC, "~", "|")
                        dtA.Rows.Add(sFld, sVal)
                    End If

                Case "HyperLink"
                    'работать не будем
                    Debug.Assert(True)
                Case "Label"
                    Debug.Assert(True)
                Case Else
                    Debug.Assert(True)

            End Select

        Next oC

        BuildDataTableByControls = dtA

    End Function

    ''' <summary>
    ''' Возвращает объект MyBox со Ство-вом Field = sField
    ''' </summary>
    Public Function GetMyBoxControlByField(ByRef tblContainer As System.Web.UI.WebControls.Table, _
                                           ByVal sField As String) As Object

        On Error Resume Next

        ' Or evaluates both operands; a missing table or an empty field name returns Nothing.
        If tblContainer Is Nothing Or sField = "" Then GetMyBoxControlByField = Nothing : Exit Function

        Dim iCell As Integer
        Dim oC As Object = Nothing

        ' Only cells of the table's first row are searched, and the first MyBox whose ID, after
        ' its three-character prefix, equals sField is returned.
        For iCell = 0 To tblContainer.Rows(0).Cells.Count - 1
            For Each oC In tblContainer.Rows(0).Cells(iCell).Controls
                If TypeName(oC) = "MyBox" Then
                    If Mid(oC.ID, 4) = sField Then Return oC
                End If
            Next
        Next

        GetMyBoxControlByField = Nothing

    End Function

    ''' <summary>
    ''' Возвращает контрол MyBox со ствойством Caption = sCaption
    ''' </summary>
    Public Function GetMyBoxControlByCaption(ByRef tblContainer As System.Web.UI.WebControls.Table, _
                                             ByVal sCaption As String) As Object

        On Error Resume Next

        If tblContainer Is Nothing Or sCaption = "" Then GetMyBoxControlByCaption = Nothing : Exit Function

        Dim iCell As Integer
        Dim oC As Object = Nothing

        For iCell = 0 To tblContainer.Rows(0).Cells.Count - 1
            For Each oC In tblContainer.Rows(0).Cells(iCell).Controls
                If TypeName(oC) = "MyBox" Then
                    ' The first MyBox in cell order whose Caption equals sCaption is returned;
                    ' Nothing if none matches.
                    If oC.Caption = sCaption Then Return oC
                End If
            Next
        Next

        GetMyBoxControlByCaption = Nothing

    End Function

    ''' <summary>
    ''' Устанавливает значения контролов в таблице из датстета
    ''' dtA = 1 row
    ''' </summary>
    Public Sub SetControlsValues(ByRef tblContainer As System.Web.UI.WebControls.Table, _
                                 ByRef dtA As DataTable, Optional ByRef iSetCount_out As Integer = Nothing)

        On Error Resume Next

        Dim iCell As Integer

        ' The count is reset before the guard, so an early exit reports 0.
        iSetCount_out = 0

        If tblContainer Is Nothing Or dtA Is Nothing Then Exit Sub

        ' The variable holds the row count; with zero rows oValue stays Nothing and every MyBox is
        ' set to Nothing.
        Dim lDTCols As Integer = dtA.Rows.Count

        Dim oC As Object

        Dim sFld, sAction, sFormat, sType As String

        Dim oValue As Object


        ' Does the reverse of BuildDatasetByControls: each MyBox in the first row gets the value
        ' of the column named by its stripped ID, and On Error Resume Next keeps the loop going
        ' past a failing step.
        For iCell = 0 To tblContainer.Rows(0).Cells.Count - 1
            For Each oC In tblContainer.Rows(0).Cells(iCell).Controls

                sFld = "" : sType = "" : oValue = Nothing : sFormat = ""

                If TypeName(oC) = "MyBox" Then
                    sFld = Mid(oC.ID, 4)
                    sType = oC.FieldType
                    If lDTCols > 0 Then oValue = dtA.Rows(0).Item(sFld)

                    If sType = "Byte[]" Then
                        ' A DBNull image keeps the control's current value unless
                        ' BuildDatasetByControls marked the column "DoClear"; a non-null value is
                        ' always written.
                        If IsDBNull(oValue) Then
                            sAction = ReadExtendedProperty(dtA.Columns.Item(sFld), "Action", False)
                            If sAction = "DoClear" Then oC.Value = oValue : iSetCount_out = iSetCount_out + 1
                        Else
                            oC.Value = oValue : iSetCount_out = iSetCount_out + 1
                        End If
                    Else
                        ' A non-empty "Format" property is applied through MyFormat with the
                        ' control's field type before assignment.
                        sFormat = ReadExtendedProperty(dtA.Columns.Item(sFld), "Format", False)
                        If sFormat > "" Then
                            oValue = MyFormat(oValue, sFormat, sType)
                            oC.Value = oValue : iSetCount_out = iSetCount_out + 1
                        Else
                            oC.Value = oValue : iSetCount_out = iSetCount_out + 1
                        End If

                    End If

                End If

            Next
        Next

    End Sub

    ''' <summary>
    ''' Вычисляет - сколько зданий на форме, сколько полей в здании
    ''' </summary>
    Public Sub CalculateBuildingsAndFields(ByRef dtA As DataTable, ByRef iBuildingCount_out As Integer, ByRef iFieldsInBuilding_out As Integer)

        On Error Resume Next

        Dim iFormLines As Integer = 0
        Dim bIsLongFld As Boolean
        Dim iCols, iCol As Integer
        Dim sType As String
        Dim iCtrlType As Integer
        iCols = dtA.Columns.Count
        ' A leading "ID" column is excluded from the count, and the loop below starts at Count -
        ' iCols, which skips it.
        If dtA.Columns(0).ColumnName = "ID" Then iCols = iCols - 1
        ' Buildings by field count: up to 6 gives 1, up to 20 gives 2, more gives 3.
        If iCols <= 6 Then
            iBuildingCount_out = 1
        ElseIf iCols <= 20 Then
            iBuildingCount_out = 2
        Else
            iBuildingCount_out = 3
        End If

        For iCol = dtA.Columns.Count - iCols To dtA.Columns.Count - 1

            sType = dtA.Columns(iCol).DataType.Name
            ' Val of a missing property gives 0, so a column without "LinkButton" takes the
            ' ordinary path.
            iCtrlType = Val(ReadExtendedProperty(dtA.Columns(iCol), "LinkButton", False))

            If sType = "Byte[]" Then
                ' A Byte[] column takes two lines, one for the label and one for the file.
                iFormLines = iFormLines + 2 'one line for label and one line for file
            ElseIf iCtrlType = 1 Then
                ' A LinkButton field takes two lines only when the first row holds a non-empty
                ' value for it.
                If dtA.Rows.Count > 0 AndAlso dtA.Rows(0).Item(iCol).ToString > "" Then
                    iFormLines = iFormLines + 2
                Else
                    iFormLines = iFormLines + 1
                End If
            ElseIf sType = "String" Then
                ' A String column marked "WrapText" takes two lines instead of one.
                bIsLongFld = ReadExtendedProperty(dtA.Columns(iCol), "WrapText", True)
                iFormLines = iFormLines + IIf(bIsLongFld, 2, 1)
            Else
                iFormLines = iFormLines + 1
            End If

        Next

        ' Ceiling division of lines by buildings, e.g. 9 lines in 2 buildings: 9 Mod 2 = 1, so
        ' Int(4.5) + 1 = 5; 8 lines give exactly 4.
        If iFormLines Mod iBuildingCount_out > 0 Then
            iFieldsInBuilding_out = Int(iFormLines / iBuildingCount_out) + 1
        Else
            iFieldsInBuilding_out = iFormLines / iBuildingCount_out
        End If

    End Sub

    ''' <summary>
    ''' Возвращает опции по умолчанию для формы создания/ редактирования деталей
    ''' </summary>
    Public Function GetDefaultEditProperties() As String

        On Error Resume Next

        Dim sPV As String

        ' Builds a settings string of "Name|Value" pairs joined by "~"; numbers are concatenated
        ' as their decimal text, so consumers split first on "~" and then on "|".
        sPV = "Left|" & 120
        sPV = sPV & "~" & "Top|" & 120
        sPV = sPV & "~" & "ColumnWidth|" & 4500 'ширина одной выводимой колонки в формах детылй, п.е. контактов, партнеров и т.д.
        sPV = sPV & "~" & "ColumnMaxHeight|" & 0   '0-не ограничивать
        sPV = sPV & "~" & "LabelHeight|" & 195
        sPV = sPV & "~" & "ControlHeight|" & 315
        sPV = sPV & "~" & "CheckboxControlHeight|" & 265
        sPV = sPV & "~" & "CheckedListControlHeight|" & 960
        sPV = sPV & "~" & "PictureControlHeight|" & 1560
        sPV = sPV & "~" & "MemoControlHeight|" & 960
        sPV = sPV & "~" & "MemoControlFontName|" & "MS Sans Serif"
        sPV = sPV & "~" & "MemoControlFontSize|" & 8

        sPV = sPV & "~" & "MultiselectDelimiter|" & ", "

        sPV = sPV & "~" & "BelowLabel|" & 45
        sPV = sPV & "~" & "BelowControl|" & 75

        ' RGB returns an Integer color, which is stored as decimal text.
        sPV = sPV & "~" & "LabelsForeColor|" & RGB(33, 33, 33)
        sPV = sPV & "~" & "LabelsBackColor|" & -2147483633
        sPV = sPV & "~" & "LabelsWrapText|" & 0 '0 - LabelsWrapText - не ыводить в несколько строк, а тупо обрезать
        sPV = sPV & "~" & "ControlBackColor|" & -2147483633

        sPV = sPV & "~" & "RequiredForeColor|" & 3937500 'зеленый
        sPV = sPV & "~" & "RequiredFontBold|" & 1

        sPV = sPV & "~" & "AddNewCaption|" & "Добавление"
        sPV = sPV & "~" & "EditCaption|" & "Изменение"


        'Numeric
        sPV = sPV & "~" & "NumericInline|" & 0

        sPV = sPV & "~" & "ShowHiddenFields|" & "0" 'скрытые не показывать

        sPV = sPV & "~" & "ShowCalcFields|" & "1" 'показывать!!!
        sPV = sPV & "~" & "ShowPictureFields|" & "1" 'показывать!!!
        sPV = sPV & "~" & "ShowApplyButton|" & "0" 'ShowApplyButton - не показывать
        sPV = sPV & "~" & "ShowDescriptions|" & "0" 'ShowDescriptions - не показывать
        sPV = sPV & "~" & "DescriptionsForeColor|" & 128 'ShowDescriptions - красный
        sPV = sPV & "~" & "OkByEnter|" & 0
        sPV = sPV & "~" & "CancelByEscape|" & 0

        ' Positions are space-separated "Field:x,y" entries inside a single value.
        sPV = sPV & "~" & "FieldsPositions|" & "Field1:30,30 Field2:30,650"

        sPV = sPV & "~" & "Group1Caption|" & ""
        ' "*" in Group1Fields, with Group2Fields empty, puts all fields in the first group.
        sPV = sPV & "~" & "Group1Fields|" & "*"
        sPV = sPV & "~" & "Group2Caption|" & ""
        sPV = sPV & "~" & "Group2Fields|" & ""

        GetDefaultEditProperties = sPV

    End Function

    ''' <summary>
    ''' Reads style sections from a form-definition line and asks the late-bound page object to
    ''' create custom labels and buttons.
    ''' </summary>
    Public Sub MakeCustomFormByLine(ByRef tblContainer As Object, ByVal sFormFullLine As String)
        ' Тип стиля
        Dim sLabelsStyle As String
        Dim sButtonsStyle As String
        Dim sFramesStyle As String
        Dim sPicturesStyle As String
        Dim oPage As Object

        On Error Resume Next

        ' An empty definition exits before the page is touched.
        If sFormFullLine = "" Then Exit Sub

        ' Page members are called late-bound, and On Error Resume Next lets the method continue
        ' when the page lacks them.
        oPage = tblContainer.Page

        oPage.CustomLayout = True

        ' Relative positioning on the container makes the absolutely positioned labels from
        ' CreateCustomLabel place themselves relative to it.
        tblContainer.Style.Add("position", "relative")

        ' Each style section is extracted by its tag through GetElementValue.
        sLabelsStyle = GetElementValue(sFormFullLine, "<Labels>", "")
        sFramesStyle = GetElementValue(sFormFullLine, "<Frames>", "")
        sButtonsStyle = GetElementValue(sFormFullLine, "<Buttons>", "")
        sPicturesStyle = GetElementValue(sFormFullLine, "<Pictures>", "")

        'Создаём лэйблы    
        If sLabelsStyle > "" Then oPage.CreateCustomLabels(sLabelsStyle)

        'Создаём кнопки
        If sButtonsStyle > "" Then oPage.CreateCustomButtons(sButtonsStyle)
    End Sub

    ''' <summary>
    ''' Creates a Label, or a HyperLink when the text is a URL, inside the first cell of the
    ''' container and styles it from the given twip positions, font flags and colors.
    ''' </summary>
    Public Function CreateCustomLabel(ByRef tblContainer As Object, Optional ByVal sCaption As String = "", Optional ByVal sUrl As String = "", Optional ByVal iLeft As Integer = -1, Optional ByVal iTop As Integer = -1, Optional ByVal iWidth As Integer = -1, Optional ByVal iHeight As Integer = -1, Optional ByVal sFontName As String = "", Optional ByVal sFontSize As String = "", Optional ByVal bFontBold As Boolean = False, Optional ByVal bFontItalic As Boolean = False, Optional ByVal bFontUnderline As Boolean = False, Optional ByVal bFontStrikethru As Boolean = False, Optional ByVal lForeColor As Integer = 0, Optional ByVal lBackColor As Integer = 0, Optional ByVal sByLine As String = "") As Object
        Dim bIsHyperLink As Boolean
        Dim oNewControl As Object
        On Error Resume Next

        'Это гипер ссылка?
        If sUrl > "" Then
            ' An explicit sUrl is tested; otherwise the caption is tested and also reused as the
            ' link target.
            bIsHyperLink = IsUrl(sUrl, False, False)
        Else
            bIsHyperLink = IsUrl(sCaption, False, False)
            sUrl = sCaption
        End If

        If bIsHyperLink Then
            ' Пересоздаём лэйбл в виде гиперссылки
            oNewControl = New HyperLink
            oNewControl.NavigateUrl = sUrl
            oNewControl.Text = sCaption
        Else
            oNewControl = New Label
        End If

        ' The control goes into Rows(0).Cells(0), the same cell that MakeCustomFormByLine's
        ' container positions relatively.
        tblContainer.Rows(0).Cells(0).Controls.Add(oNewControl)
        oNewControl.Text = sCaption
        ' Left, top and width of -1 leave the style unset; other values are converted from twips
        ' to pixels with ConvertTwipsToPixels.
        oNewControl.Style.Add("position", "absolute")

        'параметры положения и размеров на форме
        If iLeft > -1 Then oNewControl.Style.Add("left", ConvertTwipsToPixels(iLeft) & "px")
        If iTop > -1 Then oNewControl.Style.Add("top", ConvertTwipsToPixels(iTop) & "px")
        If iWidth > -1 Then oNewControl.Width = ConvertTwipsToPixels(iWidth)

        If sFontName > "" Then oNewControl.Font.Name = sFontName
        ' Val reads the leading number, so "10pt" gives 10.
        If sFontSize > "" Then oNewControl.Font.Size = Val(sFontSize)

        'Font. свойство
        oNewControl.Font.Bold = bFontBold
        ' Font flags are always written, so defaults of False clear any inherited styling.
        oNewControl.Font.Italic = bFontItalic
        oNewControl.Font.Underline = bFontUnderline
        oNewControl.Font.Strikeout = bFontStrikethru

        'Цвета шрифта(текста)
        If lForeColor <> 0 Then oNewControl.ForeColor = ConvertColorToHtml(lForeColor)

        'Цвета контрола
        If lBackColor <> 0 Then oNewControl.BackColor = ConvertColorToHtml(lBackColor)

        ' A color of 0 leaves the default color unchanged, so 0 cannot be set explicitly.
        oNewControl.Visible = True

        Return oNewControl

    End Function

    ''' <summary>
    ''' Возвращает тип данных Дот-нет по наименованию типа данных поля таблицы
    ''' </summary>
    Public Function GetTypeByFieldType(ByVal sFieldType As String) As Type

        ' Used by BuildDatasetByControls to type MyBox columns: all integer names collapse to
        ' Int32, all fractional and currency names to Double, and any unknown name trips the
        ' assert and becomes String.
        Select Case sFieldType

            Case "String"
                GetTypeByFieldType = GetType(System.String)

            Case "Int16", "Int32", "Int64", "Integer", "Long", "BigInt", "SmallInt", "TinyInt"
                GetTypeByFieldType = GetType(System.Int32)

            Case "Double", "Single", "Currency", "Decimal", "Numeric"
                GetTypeByFieldType = GetType(System.Double)

            Case "Boolean"
                GetTypeByFieldType = GetType(System.Boolean)

            Case "DateTime", "Date", "DBTimeStamp"
                GetTypeByFieldType = GetType(System.DateTime)

            Case "Byte[]", "Byte()"
                GetTypeByFieldType = GetType(System.Byte())

            Case Else
                Debug.Assert(False, "ЧТО ЗА ТИП ПОЛЯ?")
                GetTypeByFieldType = GetType(System.String)

        End Select

    End Function

End Module
