' Turns a page's input controls into a flat XML string and restores them from such a string. It
' also has helpers to read or replace one element in XML text, to URL-encode, and to evaluate
' VBScript constants. GetFormXml collects controls through GetControlsByTabIndex, so elements
' appear in tab order. FillFormByXml parses the text with GetDictionaryByXml and sends each value
' back to the control with that ID. Both directions use control IDs as element names and the same
' value format for each control type. Every routine uses On Error Resume Next, so a failing
' statement is skipped and the routine goes on with the values it already has.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Public Module MXml
    ''' <summary>
    ''' Builds the document by string concatenation, one element per control, with no nesting below
    ''' the root. Text values are HTML-encoded and check states are written as digits.
    ''' </summary>
    Function GetFormXml(ByVal frmA As Object, Optional ByVal sMainNodeName As String = "")
        On Error Resume Next
        Dim oControlsByTabIndex As Collection = GetControlsByTabIndex(frmA)
        Dim oControl As Object, sTagName, sTagValue, sTagAttributes As String
        Dim sTypeName As String, sXml As String = "<?xml version=""1.0"" encoding=""cp1251""?>" & vbCrLf 'cp1251
        ' The root name is sMainNodeName when given; otherwise it is the form name without its
        ' first three characters, so "frmOrder" gives "<Order>".
        sXml = sXml & "<" & IIf(sMainNodeName > "", sMainNodeName, Mid(frmA.Name, 4)) & ">" & vbCrLf
        For Each oControl In oControlsByTabIndex
            sTagValue = ""
            sTagName = "" : sTagAttributes = "" : sTypeName = ""
            sTagName = oControl.ID
            sTypeName = TypeName(oControl)
            Select Case sTypeName
                ' These types write nothing: the jump leaves sTagValue empty.
                Case "Label", "Frame", "CommandButton", "Image", "Shape", "Toolbar", "ProgressBar", "ImageList", "PictureBox", "StatusBar", "Timer", "MSComm"
                    GoTo Next_oControl
                Case "TextBox"
                    ' Text boxes whose IDs match "txtTip" are left out, in the same way as in
                    ' GetControlsByTabIndex and FillFormByXml.
                    If Not MStrings.LikesAny(sTagName, True, "txtTip") Then sTagValue = "<" & sTagName & ">" & HttpUtility.HtmlEncode(oControl.Text) & "</" & sTagName & ">" & vbCrLf
                Case "DropDownList"
                    sTagValue = "<" & sTagName & ">" & HttpUtility.HtmlEncode(oControl.Text) & "</" & sTagName & ">" & vbCrLf
                Case "CheckBox"
                    ' CInt(True) is -1 in Visual Basic, so Math.Abs writes 1 for checked and 0 for
                    ' unchecked.
                    sTagValue = "<" & sTagName & ">" & Math.Abs(CInt(oControl.Checked)) & "</" & sTagName & ">" & vbCrLf
                Case "CheckBoxList"
                    ' FillFormByXml looks for "|" in this value to decide whether to rebuild the
                    ' list or only set its checks.
                    sTagAttributes = MList.GetCheckBoxListFullString(oControl, ";", "|", True, False)
                    sTagValue = "<" & sTagName & ">" & sTagAttributes & "</" & sTagName & ">" & vbCrLf
                Case "ListBox"
                    sTagAttributes = MList.GetListFullString(oControl, ";")
                    sTagValue = "<" & sTagName & ">" & MList.GetListFullString(oControl, ";") & "</" & sTagName & ">" & vbCrLf
                Case "RadioButton"
                    sTagValue = "<" & sTagName & ">" & Math.Abs(CInt(oControl.Checked)) & "</" & sTagName & ">" & vbCrLf
                Case "DataGrid"
                    ' FillFormByXml has an empty DataGrid branch, so grid text written here is not
                    ' put back into the grid.
                    sTagAttributes = MDatasets.GetFullStringByGrid(oControl, "~", "|")
                    sTagValue = "<" & sTagName & ">" & sTagAttributes & "</" & sTagName & ">" & vbCrLf
                Case Else
                    MEmails.MyDebugAssert("MXml.GetFormXml", "hwezxfhnZDF")
            End Select
Next_oControl:
            If sTagValue > "" Then sXml = sXml & sTagValue
        Next
        sXml = sXml & "</" & IIf(sMainNodeName > "", sMainNodeName, Mid(frmA.Name, 4)) & ">"
        Return sXml
    End Function
    ''' <summary>
    ''' Maps element names to their inner text. For "&lt;r&gt;&lt;txtA&gt;x&lt;/txtA&gt;&lt;/r&gt;",
    ''' r maps to "&lt;txtA&gt;x&lt;/txtA&gt;" and txtA maps to "x". The scan moves one character
    ''' past each "&lt;", so tags inside an element already read are still found.
    ''' </summary>
    Function GetDictionaryByXml(ByVal sXml As String) As Dictionary(Of String, String)
        On Error Resume Next
        Dim dict As New Dictionary(Of String, String)
        Dim x, y, z As Integer
        Dim sTagName, sTagValue As String
        Do
            ' x starts at 0, so the first search begins at position 1.
            x = InStr(x + 1, sXml, "<")
            If x > 0 Then
                Select Case Mid(sXml, x + 1, 1)
                    ' Closing tags and the "<?xml" declaration are passed over.
                    Case "/", "?"
                    Case Else
                        y = InStr(x + 1, sXml, ">")
                        ' Everything up to ">" becomes the name, so a tag with attributes gets a
                        ' name that no closing tag matches.
                        sTagName = Mid(sXml, x + 1, y - x - 1)
                        z = InStr(y + 1, sXml, "</" & sTagName & ">")
                        ' An element without a matching closing tag is dropped. A repeated name
                        ' keeps the last value read.
                        If z > 0 Then
                            sTagValue = Mid(sXml, y + 1, z - y - 1)
                            If Not dict.ContainsKey(sTagName) Then
                                dict.Add(sTagName, sTagValue)
                            Else
                                dict(sTagName) = sTagValue
                            End If
                        End If
                End Select
            Else
                Exit Do
            End If
        Loop
        Return dict
    End Function
    ''' <summary>
    ''' Reverses GetFormXml. Values are matched to controls by ID and written according to the
    ''' control's type name.
    ''' </summary>
    Public Sub FillFormByXml(ByRef oPage As Page, ByVal sXml As String)
        On Error Resume Next
        Dim dict As Dictionary(Of String, String) = GetDictionaryByXml(sXml)
        Dim oControl As Object, sTagName, sTagValue As String
        Dim sTypeName As String, nn As Integer
        For i As Integer = 0 To dict.Count - 1
            oControl = Nothing
            sTagName = "" : sTagValue = ""
            sTagName = dict.Keys(i)
            If sTagName = "lstFields" Then
                Debug.Assert(True)
            End If
            sTagValue = dict(sTagName)
            ' Only names shaped like "txtName" or "chkActive" (three lowercase letters, then an
            ' uppercase letter) are looked up. The root name, such as "Order", is skipped.
            If sTagName Like "[a-z][a-z][a-z][A-Z]*" Then
                oControl = oPage.FindControl(sTagName)
            End If
            If Not oControl Is Nothing Then
                sTypeName = TypeName(oControl)
                Select Case sTypeName
                    Case "Label", "Frame", "CommandButton", "Image", "Shape", "Toolbar", "ProgressBar", "ImageList", "PictureBox", "StatusBar", "Timer", "MSComm"
                        Debug.Assert(True) : GoTo Next_oControl
                    Case "TextBox"
                        If Not MStrings.LikesAny(sTagName, True, "txtTip") Then oControl.Text = HttpUtility.HtmlDecode(sTagValue)
                    Case "DropDownList"
                        sTagValue = HttpUtility.HtmlDecode(sTagValue)
                        ' Selects the item whose text equals the decoded value. If no item
                        ' matches, the value is written to Text instead.
                        nn = MList.GetListIndexByText(oControl, sTagValue)
                        If nn >= 0 Then
                            CType(oControl, DropDownList).SelectedIndex = nn
                        Else
                            If oControl.Text <> sTagValue Then oControl.Text = sTagValue
                        End If
                    Case "CheckBox"
                        ' Converts the 0 or 1 written by GetFormXml back to a check state.
                        oControl.Checked = MNumbers.CBoolPS(sTagValue)
                    Case "CheckBoxList"
                        ' A "|" means the value holds the full item string from
                        ' GetCheckBoxListFullString, so the list is refilled. Otherwise the value
                        ' is read as ";"-separated entries to check.
                        If MStrings.Contains(sTagValue, "|", False, 0) Then
                            nn = MList.FillComboByFullString(oControl, sTagValue, ";", "", "", False, False)
                        Else
                            MList.SetChecked(oControl, sTagValue, ";", False, False)
                        End If
                    Case "RadioButton"
                        oControl.Checked = MNumbers.CBoolPS(sTagValue)
                    Case "DataGrid"
                End Select
            End If
Next_oControl:
        Next
    End Sub

    ''' <summary>
    ''' For each extended property K, sets the text of the control "lblK" to its value. Keys without
    ''' such a control are ignored.
    ''' </summary>
    Public Sub FillFormByDataSet(ByRef oPage As Page, ByRef dsA As DataSet)
        On Error Resume Next
        Dim oControl As Object, sColumnName, sColumnValue As String
        For i As Integer = 0 To dsA.ExtendedProperties.Count - 1
            sColumnName = dsA.ExtendedProperties.Keys(i)
            sColumnValue = dsA.ExtendedProperties(sColumnName)
            oControl = oPage.FindControl("lbl" & sColumnName)
            If Not oControl Is Nothing Then
                oControl.Text = sColumnValue
            End If
        Next
    End Sub
    ''' <summary>
    ''' Only "&amp;lt;" and "&amp;gt;" are turned back into characters. Other entities such as
    ''' "&amp;amp;" stay as they are.
    ''' </summary>
    Function ReplaceLtGt(ByVal sData As String) As String
        On Error Resume Next
        Dim sA As String = sData
        sA = Replace(sA, "&lt;", "<")
        sA = Replace(sA, "&gt;", ">")
        Return sA
    End Function
    ''' <summary>
    ''' Lists only the direct children of frmA, in ascending TabIndex, keyed by control ID. If an ID
    ''' is added twice, Collection.Add fails for the second one and that control is left out.
    ''' </summary>
    Private Function GetControlsByTabIndex(ByVal frmA) As Collection
        On Error Resume Next
        Dim coA As New Collection
        Dim oControl As Object
        Dim nn As Integer, sControlName, sTypeName As String
        Dim dtControls As DataTable : dtControls = New DataTable()
        dtControls.Columns.Add("TabIndex", GetType(System.Int32))
        dtControls.Columns.Add("ControlName", GetType(System.String))
        Dim dR As DataRow
        For Each oControl In frmA.Controls
            sControlName = ""
            sTypeName = TypeName(oControl)
            ' Controls whose type names match these patterns never get a row.
            If Not MStrings.LikesAny(sTypeName, False, "Resource*", "*ascx", "HTML*", "LiteralControl", "Label", "Button") Then
                Select Case sTypeName
                    Case "TextBox"
                        If Not MStrings.LikesAny(oControl.ID, True, "txtTip") Then sControlName = oControl.ID
                    Case "DropDownList", "CheckBox", "CheckBoxList", "RadioButton", "ListBox"
                        sControlName = oControl.ID
                    Case "DataGrid"
                        sControlName = oControl.ID
                    Case Else
                        Debug.Assert(True)
                End Select
                If sControlName > "" Then
                    dR = dtControls.NewRow
                    dR("TabIndex") = oControl.TabIndex
                    dR("ControlName") = sControlName
                    dtControls.Rows.Add(dR)
                End If
            End If
        Next
        ' The sort is applied through the DefaultView. Rows are read back through that view, not
        ' from the table.
        dtControls.DefaultView.Sort = "TabIndex ASC"
        For nn = 0 To dtControls.DefaultView.Count - 1
            sControlName = dtControls.DefaultView(nn).Item("ControlName").ToString()
            oControl = frmA.FindControl(sControlName)
            coA.Add(oControl, sControlName, Nothing, Nothing)
        Next
        Return coA
    End Function

    ''' <summary>
    ''' Accepts either "name" or "&lt;name&gt;". It returns the text after the first opening tag, up
    ''' to that element's closing tag. An empty result is replaced by sDefault only when sDefault is
    ''' not empty.
    ''' </summary>
    Function GetElementValue(ByVal sXml As String, ByVal sElement As String, Optional ByVal sDefault As String = "") As String
        On Error Resume Next
        Dim sOpeningTag As String = sElement
        If Not MStrings.IsInAngles(sElement, "<", ">", False) Then sOpeningTag = "<" & sElement & ">"
        Dim sElementName As String = MStrings.RemoveAngles(sOpeningTag, "<", ">")
        Dim sValue As String
        sValue = MStrings.AfterSubstr(sXml, sOpeningTag, False, 1, False, False, 1, 0)
        sValue = MStrings.BeforeSubstr(sValue, "</" & sElementName & ">", False, 1, True, True, False, 0)
        If sValue = "" And sDefault > "" Then sValue = sDefault
        Return sValue
    End Function
    Function SetElementValue(ByVal sXml As String, ByVal sElement As String, ByVal sValue As String) As String
        On Error Resume Next
        Dim sOpeningTag As String = sElement
        If Not MStrings.IsInAngles(sElement, "<", ">", False) Then sOpeningTag = "<" & sElement & ">"
        Dim sElementName As String = MStrings.RemoveAngles(sOpeningTag, "<", ">")
        Dim sHead As String, sTail As String
        ' If the opening tag is present, the text from it through the first closing tag after it
        ' is replaced with the new element. If not, the element is appended to the end of the
        ' string, so SetElementValue("<r></r>", "x", "1") gives "<r></r><x>1</x>".
        Dim nn As Integer = InStr(1, sXml, sOpeningTag)
        If nn > 0 Then
            sHead = Left(sXml, nn - 1)
            sTail = MStrings.AfterSubstr(sXml, "</" & sElementName & ">", False, 1, False, True, 1, 0)
            sXml = sHead & sOpeningTag & sValue & sTail
        Else
            sXml = sXml & sOpeningTag & sValue & "</" & sElementName & ">"
        End If
        Return sXml
    End Function
    ''' <summary>
    ''' Needs HttpContext.Current. Outside a request the error is skipped and the function returns
    ''' Nothing.
    ''' </summary>
    Public Function URLEncode(ByVal sData As String) As String
        On Error Resume Next
        Return HttpContext.Current.Server.UrlEncode(sData)
    End Function

    ''' <summary>
    ''' Needs a current request, like URLEncode.
    ''' </summary>
    Public Function URLDecode(ByVal sData As String) As String
        On Error Resume Next
        Return HttpContext.Current.Server.UrlDecode(sData)
    End Function
    ''' <summary>
    ''' Evaluates sData as a VBScript expression through a late-bound ScriptControl COM object and
    ''' returns the result as a string, so "vbYes" gives "6".
    ''' </summary>
    Public Function EvalVbConstant(Optional ByVal sData As String = "vbYes") As String
        On Error Resume Next
        Dim evaluator = CreateObject("ScriptControl", "")
        evaluator.Language = "VBScript"
        Dim sVal As String = evaluator.Eval(sData)
        Debug.Assert(sVal > "")
        Return sVal
    End Function
    ''' <summary>
    ''' The result stays False unless both pattern tests below pass.
    ''' </summary>
    Public Function IsVbConstant(Optional ByVal sData As String = "vbYes") As Boolean
        On Error Resume Next
        ' The value must start with "vb" and then an uppercase letter followed by letters, as in
        ' "vbYes" or "vbOKCancel". The next test rejects any other character, such as in "vbYes+1".
        If sData Like "vb[A-Z][A-Za-z]*" Then
            If Not sData Like "*[!A-z0-9]*" Then
                IsVbConstant = True
            End If
        End If
    End Function

    ''' <summary>
    ''' Like EvalVbConstant, but returns the raw Object. bFound_out is set to True whenever Eval
    ''' returns something other than Nothing.
    ''' </summary>
    Public Function EvalVbConstantByVbScript(Optional ByVal sData As String = "vbYes", Optional ByRef bFound_out As Boolean = False)
        On Error Resume Next
        bFound_out = False
        Dim evaluator = CreateObject("ScriptControl", "")
        evaluator.Language = "VBScript"
        Dim oValue = evaluator.Eval(sData)
        If Not oValue Is Nothing Then bFound_out = True
        Return oValue
    End Function



   ''' <summary>
   ''' Does the reverse of ReplaceLtGt for the two characters only. "&amp;" is not escaped, so the
   ''' order of the two replacements does not matter.
   ''' </summary>
   Private Function EscapeLtGt(ByVal sData As String) As String
      Dim sResult As String = sData
      sResult = Replace(sResult, "<", "&lt;")
      sResult = Replace(sResult, ">", "&gt;")
      Return sResult
   End Function
End Module
