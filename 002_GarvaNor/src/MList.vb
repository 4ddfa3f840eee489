' Fills, reads and selects items of ASP.NET list controls (DropDownList, ListBox, CheckBoxList)
' from data sources, parameter lists and delimited strings, and turns their items and checked
' states back into strings. Several fillers read the previous text or index before clearing or
' binding and set it again afterwards, so a selection survives the refill. The string formats are
' shared: entries are split by a delimiter, a bar may divide an entry into two parts, and a
' trailing "|1" or "|0" marks its checked state. GetCheckBoxListFullString writes that flag and
' FillComboByFullString reads it back.
Imports System.Web.UI

Public Module MList
    ''' <summary>
    ''' Binds a late-bound list control to a DataSet or DataTable and returns the item count after
    ''' binding, including the optional empty item.
    ''' </summary>
    Public Function FillDropDownOrList(ByRef ddlA As Object, ByRef oDataSourceOrDataTable As Object _
                                       , Optional ByVal sDataMember As String = "" _
                                       , Optional ByVal sDataTextField As String = "" _
                                       , Optional ByVal sDataValueField As String = "" _
                                       , Optional ByVal bKeepCurrentText As Boolean = True _
                                       , Optional ByVal bAddEmptyItem As Boolean = False _
                                       , Optional ByVal sSelectedText As String = "" _
                                       , Optional ByVal sSelectedValue As String = "" _
                                      ) As Integer
        ' Errors are skipped from here on, so a bad member, field or selection leaves the control
        ' as far as it got instead of throwing.
        On Error Resume Next
        Dim i As Integer
        Dim iSelIndex As Integer
        Dim iResultCount As Integer

        Dim sTypeName As String = TypeName(oDataSourceOrDataTable)
        ' Read before DataBind replaces the items, so it can be set again below.
        Dim sTextCurrent As String = ddlA.Text
        ' With no member given, a DataSet uses its first table and a DataTable its own name, and
        ' an empty text field falls back to the first column of that table.
        If sDataMember = "" Then
            If sTypeName = "DataSet" Then
                sDataMember = oDataSourceOrDataTable.Tables(0).TableName
                If sDataTextField = "" Then
                    sDataTextField = oDataSourceOrDataTable.Tables(0).Columns(0).ColumnName
                End If
            ElseIf sTypeName = "DataTable" Then
                sDataMember = oDataSourceOrDataTable.TableName
                If sDataTextField = "" Then
                    sDataTextField = oDataSourceOrDataTable.Columns(0).ColumnName
                End If
            End If
        End If
        ddlA.DataMember = sDataMember

        ddlA.DataTextField = sDataTextField
        ' An empty value field reuses the text field, so each item's value equals its text.
        ddlA.DataValueField = IIf(sDataValueField > "", sDataValueField, sDataTextField)

        ddlA.DataSource = oDataSourceOrDataTable
        ddlA.DataBind()
        If bAddEmptyItem Then
            ddlA.Items.Insert(0, "")
        End If
        i = ddlA.Items.Count
        If i = 0 Then
            Debug.Assert(True)
        End If
        On Error Resume Next
        ' Selection priority is explicit text, then explicit value, then the previous text.
        ' ListControl.Text sets SelectedValue, so both text branches match by item value.
        If sSelectedText > "" Then
            ddlA.Text = sSelectedText
        ElseIf sSelectedValue > "" Then
            ' When no item has the value, FindByValue yields Nothing and IndexOf gives -1.
            iSelIndex = ddlA.Items.IndexOf(ddlA.Items.FindByValue(sSelectedValue))
            ddlA.SelectedIndex = iSelIndex
        ElseIf bKeepCurrentText And (sTextCurrent > "") Then
            ddlA.Text = sTextCurrent
        End If
        iResultCount = ddlA.Items.Count
        FillDropDownOrList = iResultCount
    End Function
    ''' <summary>
    ''' Appends, without clearing, one item per entry of a ListItemCollection; the TypeName check
    ''' sends this overload to the first branch.
    ''' </summary>
    Public Sub FillDropDownOrList(ByRef ddlA As WebControls.DropDownList _
                                  , ByVal oItemsCollection As WebControls.ListItemCollection _
                                  , ByVal sDataTextField As String _
                                  , Optional ByVal sDataValueField As String = "" _
                                  , Optional ByVal bKeepCurrentText As Boolean = True _
                                  , Optional ByVal bAddEmptyItem As Boolean = False _
                                 )
        Dim sTxt As String
        Dim sTextCurrent As String
        Dim oItem As Object

        sTextCurrent = ddlA.Text
        Dim sTypeName As String = TypeName(oItemsCollection)
        If sTypeName = "ListItemCollection" Then
            For Each oItem In oItemsCollection
                sTxt = oItem.Text
                ddlA.Items.Add(sTxt)
            Next
        ElseIf sTypeName = "DataRowCollection" Then
            For Each oItem In oItemsCollection
                sTxt = oItem(sDataTextField)
                ddlA.Items.Add(sTxt)
            Next
        Else
            Debug.Assert(False, "ДОРАБОТАТЬ")
        End If
        If bAddEmptyItem Then
            ddlA.Items.Insert(0, "")
        End If
        ' Restores the earlier selection by value (ListControl.Text maps to SelectedValue), after
        ' any empty item has been inserted.
        If bKeepCurrentText And (sTextCurrent > "") Then
            ddlA.Text = sTextCurrent
        End If
    End Sub
    ''' <summary>
    ''' Same as the overload above, but for a DataRowCollection, taking each row's sDataTextField
    ''' column as the item text.
    ''' </summary>
    Public Sub FillDropDownOrList(ByRef ddlA As WebControls.DropDownList _
                                  , ByVal oItemsCollection As System.Data.DataRowCollection _
                                  , ByVal sDataTextField As String _
                                  , Optional ByVal sDataValueField As String = "" _
                                  , Optional ByVal bKeepCurrentText As Boolean = True _
                                  , Optional ByVal bAddEmptyItem As Boolean = False _
                                 )
        Dim sTxt As String
        Dim sTextCurrent As String
        Dim oItem As Object

        sTextCurrent = ddlA.Text
        Dim sTypeName As String = TypeName(oItemsCollection)
        If sTypeName = "ListItemCollection" Then
            For Each oItem In oItemsCollection
                sTxt = oItem.Text
                ddlA.Items.Add(sTxt)
            Next
        ElseIf sTypeName = "DataRowCollection" Then
            For Each oItem In oItemsCollection
                ' ToString turns a DBNull cell into an empty item.
                sTxt = oItem(sDataTextField).ToString
                ddlA.Items.Add(sTxt)
            Next
        Else
            Debug.Assert(False, "ДОРАБОТАТЬ")
        End If
        If bAddEmptyItem Then
            ddlA.Items.Insert(0, "")
        End If
        If bKeepCurrentText And (sTextCurrent > "") Then
            ddlA.Text = sTextCurrent
        End If
    End Sub
    ''' <summary>
    ''' Replaces all items with the given strings; with no arguments UBound is -1 and the list is
    ''' left empty.
    ''' </summary>
    Public Sub FillItemsInList(ByRef lstA As WebControls.DropDownList, ByVal ParamArray a_sValues() As String)
        lstA.Items.Clear()
        For i = 0 To UBound(a_sValues)
            lstA.Items.Add(a_sValues(i))
        Next
    End Sub
    ''' <summary>
    ''' Fills from a delimited string and returns how many items were added. An entry ending in "|0"
    ''' is skipped, one ending in "|1" is kept with those two characters removed, and an entry with
    ''' no flag is kept.
    ''' </summary>
    Public Function FillListBoxByFullString(ByRef lstA As Object, ByVal sFullString As String, Optional ByVal sDelim As String = "~") As Int32
        Dim bFldPres As Boolean
        Dim iPosFound As Int32
        Dim sTextPart As String
        Dim sStatDataPart As String
        Dim iItemCount As Int32

        lstA.Items.Clear()
        Dim saValue() As String = Split(sFullString, sDelim)
        Dim sValue As String
        For i = 0 To UBound(saValue)
            sValue = ""
            bFldPres = False
            sValue = saValue(i)
            If sValue Like "*|[01]" Then
                If sValue Like "*|1" Then
                    bFldPres = True
                    sValue = Left(sValue, Len(sValue) - 2)
                End If
            Else
                bFldPres = True
            End If
            If bFldPres Then
                ' Mid from iPosFound + 1 keeps what follows the position Contains reports; for
                ' "A|B|1" the flag goes first, then with the bar at position 2 the item added is
                ' "B".
                If Contains(sValue, "|", False, iPosFound) Then
                    sTextPart = Left(sValue, iPosFound - 1)
                    sStatDataPart = Mid(sValue, iPosFound + 1)
                    sValue = sStatDataPart
                End If
                lstA.Items.Add(sValue)
                iItemCount += 1
            End If
        Next
        Return iItemCount
    End Function
    ''' <summary>
    ''' Replaces the items with the delimited parts, empty parts included, and can restore a
    ''' selection kept in the tooltip.
    ''' </summary>
    Public Sub FillDropDownByFullString(ByRef ddlA As System.Web.UI.WebControls.DropDownList, ByVal sFullString As String _
                           , Optional ByVal sDelim As String = "~" _
                           , Optional ByVal bConsiderCurrentValueInTip As Boolean = False _
                           , Optional ByVal bAddEmptyItem As Boolean = False _
                          )
        Dim saParts() As String
        Dim iListIndex As Integer
        Dim iListIndexCur As Integer
        Dim sTextCurrent As String
        Dim oCB As Object

        ddlA.Items.Clear()
        saParts = Split(sFullString, sDelim)
        For iListIndex = 0 To UBound(saParts)
            ddlA.Items.Add(saParts(iListIndex))
        Next
        If bConsiderCurrentValueInTip Then
            ' A tooltip of the form "Text:..." carries the value to select; it is read out and
            ' removed from the tooltip so it is used only once.
            If ddlA.ToolTip Like "Text:*" Then
                sTextCurrent = AfterSubstr(ddlA.ToolTip, "Text:", True, 1, False, False, 1, 0)
                ddlA.ToolTip = BeforeSubstr(ddlA.ToolTip, "Text:", True, 1, True, True, False, 0)
                ' GetListIndexByText takes its list ByRef As Object, so the control passes through
                ' an Object variable and is assigned back.
                oCB = ddlA
                iListIndexCur = GetListIndexByText(oCB, sTextCurrent)
                ddlA = oCB
                If iListIndexCur > -1 Then
                    ddlA.SelectedIndex = iListIndexCur
                End If
            End If
        End If
        ' The empty item goes in after the selection is made, so the chosen item is not the new
        ' first entry.
        If bAddEmptyItem Then
            ddlA.Items.Insert(0, "")
        End If
    End Sub
    ''' <summary>
    ''' Joins KnownColor names with sDelim, filtered by iUsualSystemOrBoth. A value other than 0, 1
    ''' or 2 adds nothing and returns an empty string.
    ''' </summary>
    Public Function GetColors(Optional ByVal sDelim As String = ";" _
                              , Optional ByVal iUsualSystemOrBoth As Integer = 0 _
                             ) As String
        'iUsualSystemOrBoth: 0-Both 1-Usual(not system) 2-System
        Dim saNames() As String
        Dim bAdd As Boolean
        Dim sColor As String
        Dim sResult As String = ""
        saNames = System.Enum.GetNames(GetType(System.Drawing.KnownColor))
        Dim oKnownColor As System.Drawing.KnownColor
        For Each sColor In saNames
            oKnownColor = System.Enum.Parse(GetType(System.Drawing.KnownColor), sColor)
            Dim bUsual As Boolean
            ' The split follows Color.IsSystemColor. Usual colors are added for 0 or 1, and
            ' system colors for 0 or 2. So 0 gives all names, 1 only the usual ones, and 2 only
            ' the system ones.
            bUsual = Not System.Drawing.Color.FromKnownColor(oKnownColor).IsSystemColor
            If bUsual Then
                bAdd = (iUsualSystemOrBoth = 0 Or iUsualSystemOrBoth = 1)
            Else
                bAdd = (iUsualSystemOrBoth = 0 Or iUsualSystemOrBoth = 2)
            End If
            ' The delimiter is added only once the result is non-empty, so there is no leading
            ' delimiter: "A", "B" gives "A;B".
            If bAdd Then sResult = sResult + IIf(sResult > "", sDelim, "") + sColor
        Next
        Return sResult
    End Function
    ''' <summary>
    ''' Replaces the items with one ListItem per argument. An argument without a bar gives text and
    ''' value equal to it.
    ''' </summary>
    Public Sub FillItemsByPairs(ByRef ddlA As WebControls.DropDownList _
                                , ByVal ParamArray a_sPairs() As String _
                               )
        Dim iListIndex As Integer
        Dim iLenSaved As Integer
        iLenSaved = ddlA.Items.Count
        ddlA.Items.Clear()
        Dim oLI As WebControls.ListItem
        Dim sTextPart As String = ""
        Dim sValuePart As String = ""
        Dim iSeparPos As Integer
        For iListIndex = 0 To UBound(a_sPairs)
            sTextPart = ""
            sValuePart = ""
            sValuePart = a_sPairs(iListIndex)
            If Contains(sValuePart, "|", False, iSeparPos) Then
                ' For an argument with a bar, the part AfterSubstr returns becomes the item text
                ' and the part BeforeSubstr returns becomes the value.
                sTextPart = AfterSubstr(sValuePart, "|", False, 1, False, False, 1, 0)
                sValuePart = BeforeSubstr(sValuePart, "|", False, 1, True, True, False, 0)
                oLI = New WebControls.ListItem(sTextPart, sValuePart)
            Else
                oLI = New WebControls.ListItem(sValuePart)
            End If
            ddlA.Items.Add(oLI)
        Next
    End Sub
    ''' <summary>
    ''' Refills a list from a delimited string and returns the number of items added. An empty
    ''' string returns 0 and leaves the list untouched, since this check comes before Clear.
    ''' </summary>
    Public Function FillComboByFullString(ByRef ComboOrListBox As WebControls.ListControl, ByVal sFullString As String _
                                           , Optional ByVal sDelim As String = "" _
                                           , Optional ByVal sDoNotAddPattern1 As String = "" _
                                           , Optional ByVal sDoNotAddPattern2 As String = "" _
                                           , Optional ByVal bSorted As Boolean = False _
                                           , Optional ByVal bCheckAll As Boolean = False _
                                          ) As Integer
        Dim iIndex As Integer
        Dim iSelIndex As Integer
        Dim iInCount As Integer
        Dim iOutCount As Integer
        Dim sListItemTypeName As String
        Dim sTextPart As String
        Dim sValuePart As String
        Dim sSelectedPart As String
        Dim oLI As WebControls.ListItem
        Dim iSeparPos As Integer
        Dim saValue() As String
        Dim iCycleStartWithIndex As Integer = 0

        FillComboByFullString = 0
        If sFullString = "" Then
            Exit Function
        End If

        sListItemTypeName = TypeName(ComboOrListBox)
        ' The old index is read before Clear so it can be restored below.
        iSelIndex = ComboOrListBox.SelectedIndex
        iInCount = ComboOrListBox.Items.Count
        ComboOrListBox.Items.Clear()
        ' With no delimiter given, GetDelim picks one from the string, with "~" passed as its
        ' fallback.
        If sDelim = "" Then sDelim = GetDelim(sFullString, "~")
        saValue = Split(sFullString, sDelim)
        For iIndex = iCycleStartWithIndex To UBound(saValue)
            sValuePart = ""
            sTextPart = ""
            sSelectedPart = ""
            sValuePart = saValue(iIndex)
            ' Entries matching either non-empty Like pattern are skipped and not counted.
            If Not (sDoNotAddPattern1 = "") And sValuePart Like sDoNotAddPattern1 Then
                Debug.Assert(True)
            ElseIf Not (sDoNotAddPattern2 = "") And sValuePart Like sDoNotAddPattern2 Then
                Debug.Assert(True)
            Else
                ' A trailing "|1" or "|0" is a checked flag. For "Apples|A|1" the flag "1" is kept
                ' and "Apples|A" is then split into text and value.
                If sValuePart Like "*|[10]" Then
                    sSelectedPart = Right(sValuePart, 1)
                    sValuePart = Left(sValuePart, Len(sValuePart) - 2)
                End If
                If Contains(sValuePart, "|", False, iSeparPos) Then
                    sTextPart = AfterSubstr(sValuePart, "|", False, 1, False, False, 1, 0)
                    sValuePart = BeforeSubstr(sValuePart, "|", False, 1, True, True, False, 0)
                    oLI = New WebControls.ListItem(sTextPart, sValuePart)
                Else
                    oLI = New WebControls.ListItem(sValuePart)
                End If
                ComboOrListBox.Items.Add(oLI)
                If sSelectedPart > "" Then
                    ' The flag string converts to Boolean, so "1" checks the item and "0" leaves
                    ' it clear.
                    ComboOrListBox.Items(ComboOrListBox.Items.Count - 1).Selected = sSelectedPart
                End If
                ' bCheckAll checks every added item, whatever its own flag says.
                If bCheckAll Then
                    ComboOrListBox.Items(ComboOrListBox.Items.Count - 1).Selected = True
                End If
                iOutCount += 1
            End If
        Next
        ' A CheckBoxList is excluded because setting SelectedIndex would clear all checks but one;
        ' other lists get their old index back.
        If Not (sListItemTypeName = "CheckBoxList") Then
            If Not (ComboOrListBox.SelectedIndex = iSelIndex) Then
                ComboOrListBox.SelectedIndex = iSelIndex
            End If
        End If
        FillComboByFullString = iOutCount
    End Function
    ''' <summary>
    ''' Fills the operator list through FillItemsByPairs. Symbol entries have equal text and value,
    ''' and word entries are bar pairs split as described there.
    ''' </summary>
    Public Sub FillOperators(ByRef ddlA As WebControls.DropDownList, Optional ByVal bAddEmptyItem As Boolean = False)
        FillItemsByPairs(ddlA _
        , "=", "<>" _
        , ">", ">=" _
        , "<", "<=" _
        , "Contains|Содержит", "Not contains|Не содержит" _
        , "Starts with|Начинается с", "Not starts with|Не начинается с" _
        , "Ends with|Кончается на", "Not ends with|Не кончается на" _
        , "LIKE", "NOT LIKE" _
       )
        If bAddEmptyItem Then
            ddlA.Items.Insert(0, "")
        End If
    End Sub
    ''' <summary>
    ''' Each single quote becomes a break in the literal plus a char-code 39 call. For the value
    ''' O'Neil placed inside '...', the script gets 'O'+String.fromCharCode(39)+'Neil', which joins
    ''' back to the original text.
    ''' </summary>
    Public Function ReplaceSingleQuotesJS(ByVal sValue As String) As String
        ReplaceSingleQuotesJS = Replace(sValue, "'", "'+String.fromCharCode(39)+'")
    End Function
    ''' <summary>
    ''' Selects the item found by text or, when no text is given, by value. Returns True only when
    ''' an item was found; otherwise it returns the default False.
    ''' </summary>
    Public Function SetDropDownCurrentItem(ByRef lstA As Web.UI.WebControls.DropDownList _
                                           , Optional ByVal sSoughtText As String = "" _
                                           , Optional ByVal sSoughtValue As String = "" _
                                           , Optional ByVal bIfNotFoundSelectLast As Boolean = False _
                                          ) As Boolean
        Dim oLI As Web.UI.WebControls.ListItem

        oLI = Nothing
        If sSoughtText > "" Then
            oLI = lstA.Items.FindByText(sSoughtText)
        ElseIf sSoughtValue > "" Then
            oLI = lstA.Items.FindByValue(sSoughtValue)
        End If
        If Not (oLI Is Nothing) Then
            ' ClearSelection comes first so only the found item ends up selected.
            lstA.ClearSelection()
            oLI.Selected = True
            SetDropDownCurrentItem = True
        Else
            If bIfNotFoundSelectLast Then
                ' On an empty list this sets -1.
                lstA.SelectedIndex = lstA.Items.Count - 1
            End If
        End If
    End Function
    ''' <summary>
    ''' Joins the texts of checked items with sDelim and puts sAddEnding after each one: checked "A"
    ''' and "B" with ending "*" give "A*;B*".
    ''' </summary>
    Public Function GetChecked(ByRef lstA As WebControls.CheckBoxList _
                               , Optional ByVal sDelim As String = ";" _
                               , Optional ByVal sAddEnding As String = "" _
                              ) As String
        Dim i As Integer
        Dim sText As String
        Dim sResult As String = ""
        For i = 0 To lstA.Items.Count - 1
            If lstA.Items(i).Selected Then
                sText = lstA.Items(i).Text
                Debug.Assert(Not Contains(sText, sDelim, False, 0))
                ' An empty first text adds no delimiter, because the check looks at whether the
                ' result is still empty.
                sResult = sResult + IIf(sResult > "", sDelim, "") + sText + sAddEnding
            End If
        Next
        GetChecked = sResult
    End Function
    Public Sub SetChecked(ByRef lstA As WebControls.CheckBoxList _
                         , ByVal sString As String _
                         , Optional ByVal sDelim As String = "" _
                         , Optional ByVal bExitIfEmptyString As Boolean = False _
                         , Optional ByVal bCompareValue As Boolean = False _
                        )
        Dim i As Integer
        Dim sText As String
        Dim sValue As String
        ' An empty or blank string with bExitIfEmptyString clears the selection and leaves the
        ' rest undone.
        If Trim(sString) = "" And bExitIfEmptyString Then lstA.SelectedIndex = -1 : Exit Sub
        If lstA.Items.Count > 0 Then UncheckAllItems(lstA)
        ' With no delimiter given, GetColDelim chooses one from the string, with ";" passed as its
        ' fallback.
        If sDelim = "" Then sDelim = GetColDelim(sString, ";")
        For i = 0 To (lstA.Items.Count - 1)
            sText = lstA.Items(i).Text
            sValue = lstA.Items(i).Value
            If bCompareValue Then
                ' Both sides are wrapped in delimiters so only whole entries match: ";A;BC;" does
                ' not match "*;B;*", so "B" stays clear. Like wildcards in an item's text or value
                ' act as pattern characters.
                If (sDelim & sString & sDelim) Like ("*" & sDelim & sValue & sDelim & "*") Then
                    lstA.Items(i).Selected = True
                End If
            Else
                If (sDelim & sString & sDelim) Like ("*" & sDelim & sText & sDelim & "*") Then
                    lstA.Items(i).Selected = True
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' A disabled list is left as it is.
    ''' </summary>
    Public Sub CheckAllItems(ByRef lstA As WebControls.CheckBoxList)
        Dim i As Integer
        If Not (lstA.Enabled) Then Exit Sub
        For i = 0 To (lstA.Items.Count - 1)
            lstA.Items(i).Selected = True
        Next
    End Sub
    ''' <summary>
    ''' Clears every check. On a CheckBoxList, SelectedIndex is the first checked item, so with
    ''' bKeepCurrentItem only that one is checked again; otherwise -1 leaves none.
    ''' </summary>
    Public Sub UncheckAllItems(ByRef lstA As WebControls.CheckBoxList, Optional ByVal bKeepCurrentItem As Boolean = False)
        Dim i As Integer
        Dim iSaveSelectedIndex As Integer
        On Error Resume Next
        iSaveSelectedIndex = lstA.SelectedIndex
        For i = 0 To (lstA.Items.Count - 1)
            lstA.Items(i).Selected = False
        Next
        If bKeepCurrentItem Then
            lstA.SelectedIndex = iSaveSelectedIndex
        Else
            lstA.SelectedIndex = -1
        End If
    End Sub
    ''' <summary>
    ''' Returns the index of the first item whose text equals the converted value. If none does, it
    ''' falls back to a match by value, and returns -1 when neither matches.
    ''' </summary>
    Public Function GetListIndexByText(ByRef oComboOrListBox As Object, ByVal oText As Object) As Integer
        Dim sTextConvert As String
        Dim i As Integer
        Dim iListIndex As Integer
        Dim iTempIndex As Integer

        iListIndex = -1
        sTextConvert = GetValid(oText, "", False)
        For i = 0 To (oComboOrListBox.Items.Count - 1)
            If oComboOrListBox.Items(i).Text = sTextConvert Then
                iListIndex = i
                Exit For
            End If
        Next
        If iListIndex = -1 Then
            iTempIndex = oComboOrListBox.Items.IndexOf(oComboOrListBox.Items.FindByValue(sTextConvert))
            If iTempIndex > -1 Then iListIndex = iTempIndex
        End If
        Return iListIndex
    End Function
    ''' <summary>
    ''' Returns the index of the first item whose value equals the converted value, or -1; unlike
    ''' the text lookup, there is no fallback.
    ''' </summary>
    Public Function GetListIndexByValue(ByRef oComboOrListBox As WebControls.DropDownList, ByVal oValue As Object) As Integer
        Dim sValueConvert As String
        Dim i As Integer
        Dim iListIndex As Integer

        iListIndex = -1
        sValueConvert = GetValid(oValue, "", False)
        For i = 0 To oComboOrListBox.Items.Count - 1
            If oComboOrListBox.Items(i).Value = sValueConvert Then
                iListIndex = i
                Exit For
            End If
        Next
        Return iListIndex
    End Function
    ''' <summary>
    ''' Returns the index of the first item whose text matches the Like pattern, or -1. Without
    ''' bMatchCase, both sides are lowercased before matching.
    ''' </summary>
    Public Function GetListIndexByPattern(ByVal oComboOrListBox As Object, ByVal sPattern As String, Optional ByVal bMatchCase As Boolean = False) As Integer
        Dim i As Integer
        Dim iListIndex As Integer

        iListIndex = -1
        For i = 0 To (oComboOrListBox.Items.Count - 1)
            If bMatchCase Then
                If oComboOrListBox.Items(i).Text Like sPattern Then
                    iListIndex = i
                    Exit For
                End If
            Else
                If LCase(oComboOrListBox.Items(i).Text) Like LCase(sPattern) Then
                    iListIndex = i
                    Exit For
                End If
            End If
        Next
        Return iListIndex
    End Function
    ''' <summary>
    ''' Writes one row per item: its value (its text when bTakeTextOrValue is True), then sColDelim
    ''' and 1 or 0 for its checked state. Rows are joined with sRowDelim.
    ''' </summary>
    Public Function GetCheckBoxListFullString(ByVal lstA As WebControls.CheckBoxList _
                                           , Optional ByVal sRowDelim As String = vbCr _
                                           , Optional ByVal sColDelim As String = "|" _
                                           , Optional ByVal bAddSelected As Boolean = True _
                                           , Optional ByVal bTakeTextOrValue As Boolean = False _
                                          ) As String
        Dim i As Integer
        Dim oLI As WebControls.ListItem
        Dim sRes As String
        Dim sPart As String
        Dim sResult As String = ""
        For i = 0 To lstA.Items.Count - 1
            oLI = Nothing
            sRes = ""
            sPart = ""
            oLI = lstA.Items(i)
            If bTakeTextOrValue Then
                sRes = oLI.Text
            Else
                sRes = oLI.Value
            End If
            Debug.Assert(Not (oLI.Text < ""))
            Debug.Assert(Not (oLI.Value < ""))
            If bAddSelected Then
                ' CInt(True) is -1, so Abs turns the checked state into 1 or 0: with the defaults,
                ' checked "x" and unchecked "y" give "x|1", vbCr and "y|0".
                sPart = Math.Abs(CInt(oLI.Selected))
                sRes = sRes + sColDelim + sPart
            End If
            sResult = sResult + IIf(sResult > "", sRowDelim, "") + sRes
        Next
        GetCheckBoxListFullString = sResult
    End Function
    ''' <summary>
    ''' Joins all item texts with sDelim; a leading empty text is dropped without a delimiter, so ""
    ''' and "a" give "a".
    ''' </summary>
    Public Function GetListFullString(ByVal lstA As WebControls.ListBox, Optional ByVal sDelim As String = "|") As String
        Dim i As Integer
        Dim sText As String
        Dim sResult As String = ""
        For i = 0 To (lstA.Items.Count - 1)
            sText = ""
            sText = lstA.Items(i).Text
            sResult = sResult + IIf(sResult > "", sDelim, "") + sText
        Next
        GetListFullString = sResult
    End Function
    ''' <summary>
    ''' Only unchecks matching items and never checks any; a Nothing list is ignored. Without
    ''' bMatchCase, both sides are uppercased.
    ''' </summary>
    Public Sub UncheckByPattern(ByVal lstA As WebControls.CheckBoxList, ByVal sPattern As String, Optional ByVal bMatchCase As Boolean = True)
        Dim bMatch As Boolean
        Dim i As Integer
        If lstA Is Nothing Then Exit Sub
        For i = 0 To lstA.Items.Count - 1
            If bMatchCase Then
                bMatch = lstA.Items(i).Text Like sPattern
                If bMatch Then
                    lstA.Items(i).Selected = False
                End If
            Else
                bMatch = UCase(lstA.Items(i).Text) Like UCase(sPattern)
                If bMatch Then
                    lstA.Items(i).Selected = False
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Refills a late-bound list from one column of a DataTable. A Nothing or row-less table leaves
    ''' the list cleared and empty.
    ''' </summary>
    Public Sub FillComboByDataTable(ByVal oComboOrListBox As Object, ByVal dtA As DataTable _
                                    , Optional ByVal sSelectedText As String = "" _
                                    , Optional ByVal iListIndex As Integer = -1 _
                                    , Optional ByVal bEnforceIfLessItems As Boolean = False _
                                    , Optional ByVal bSorted As Boolean = False _
                                    , Optional ByVal sField As String = "" _
                                    , Optional ByVal sItemDataField As String = "" _
                                    , Optional ByVal bNotEmpty As Boolean = False _
                                    , Optional ByVal bCheckAll As Boolean = False _
                                    , Optional ByVal bAddEmptyItem As Boolean = False _
                                    , Optional ByVal bOnlyNumeric As Boolean = False _
                                   )
        Dim bIsNumericType As Boolean
        Dim iItemCountInit As Integer
        Dim i As Integer
        Dim sItemText As String
        Dim j As Integer
        ' The starting count is kept for the padding step, since Clear resets it.
        iItemCountInit = oComboOrListBox.Items.Count
        If iItemCountInit > 0 Then
            oComboOrListBox.Items.Clear()
        End If
        If Not (dtA Is Nothing) Then
            If dtA.Rows.Count > 0 Then
            Else
                Exit Sub
            End If
        Else
            Exit Sub
        End If
        If bAddEmptyItem Then
            oComboOrListBox.Items.Add("")
        End If
        ' Without sField the first column is used, and bSorted sorts the table's own DefaultView
        ' by it, which the caller's table keeps.
        If sField = "" Then sField = dtA.Columns(0).ColumnName
        If bSorted Then dtA.DefaultView.Sort = sField + " ASC"
        ' Rows are read through DefaultView so the sort order applies.
        For i = 0 To dtA.DefaultView.Count - 1
            sItemText = GetValid(dtA.DefaultView(i)(sField).ToString, "", False)
            If sItemText = "" And bNotEmpty Then GoTo lNext
            If bOnlyNumeric Then
                Dim sFieldType As String = ""
                Dim sTypeDS As String = ""
                ' With a FieldType column, each row's own FieldType decides whether it is numeric;
                ' otherwise the type of the listed column decides for every row.
                If FieldExistsInDataTable(dtA, "FieldType", sFieldType, sTypeDS) Then
                    bIsNumericType = NumericFieldType(dtA.DefaultView(i).Item("FieldType").ToString, False, False, False)
                Else
                    bIsNumericType = NumericFieldType(dtA.Columns(sField).DataType.Name, False, False, False)
                End If
            Else
                bIsNumericType = True
            End If
            If bIsNumericType Then
                oComboOrListBox.Items.Add(sItemText)
                If bCheckAll Then
                    oComboOrListBox.Items(oComboOrListBox.Items.Count - 1).Selected = True
                End If
            End If
lNext:
        Next
        If bEnforceIfLessItems Then
            ' Pads with empty items back to the old count, but only when the new list is shorter
            ' than before and has fewer than 8 items: 5 items before and 2 now gives 3 empty
            ' items.
            If (oComboOrListBox.Items.Count < iItemCountInit) And (oComboOrListBox.Items.Count < 8) Then
                For j = 1 To iItemCountInit - oComboOrListBox.Items.Count
                    oComboOrListBox.Items.Add("")
                Next
            End If
        End If
        ' Text wins over the index; ListControl.Text selects by value.
        If sSelectedText > "" Then
            oComboOrListBox.Text = sSelectedText
        Else
            If iListIndex > -1 Then
                oComboOrListBox.SelectedIndex = iListIndex
            End If
        End If
    End Sub
End Module
