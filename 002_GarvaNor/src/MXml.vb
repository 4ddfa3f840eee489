''' <summary>
''' Turns the input controls of a web form into a flat XML string, and reads such a string back onto
''' a page. GetFormXml gets the controls in tab order from GetControlsByTabIndex and writes one
''' element per control, named by its ID. GetDictionaryByXml parses the string by plain text search
''' into ID/value pairs, and FillFormByXml sets each matching control by its type. Every routine
''' runs under On Error Resume Next, so a failing step is skipped and the result built so far is
''' returned. Helpers for single elements, URL coding and VBScript constants complete the module.
''' </summary>
Public Module MXml
   ''' <summary>
   ''' The root element is sMainNodeName when it is non-empty; otherwise it is the form name without
   ''' its first three characters.
   ''' </summary>
   Function GetFormXml(ByVal frmA As Object, Optional ByVal sMainNodeName As String = "")
      On Error Resume Next

      Dim oControlsByTabIndex_Coll As Collection
      Dim oControl
      Dim sControlXml, sControlID, sTempValue, sControlType As String
      Dim sXml As String

      '1. find controls (with tabindexes)
      oControlsByTabIndex_Coll = GetControlsByTabIndex(frmA)
      '2. zmienia sie sXml - zbiera ControlID + ControlValue
      '---------------------------------
      sXml = "<?xml version=""1.0"" encoding=""cp1251""?>" & vbNewLine
      ' Example: a form named "frmOrder" with no sMainNodeName gives the root tag "<Order>".
      sXml = sXml & "<" & IIf(sMainNodeName > "", sMainNodeName, Mid(frmA.Name, 4)) & ">" & vbNewLine
      For Each oControl In oControlsByTabIndex_Coll
         sControlXml = ""
         sControlID = ""
         sTempValue = ""
         sControlType = ""
         ' The control ID becomes the tag name, so GetDictionaryByXml can map each value back to
         ' its control only if the ID is usable as a tag.
         sControlID = oControl.ID
         sControlType = TypeName(oControl)
         Select Case sControlType
            Case "Label", "Frame", "CommandButton", _
                "Image", "Shape", "Toolbar", "ProgressBar", "ImageList", _
                "PictureBox", "StatusBar", "Timer", "MSComm"
               'these controls are not saved to database, functions just skips them
            Case "TextBox"
               ' TextBoxes whose ID LikesAny matches to "txtTip" are left out here, in
               ' GetControlsByTabIndex and in FillFormByXml.
               If Not LikesAny(sControlID, True, "txtTip") Then
                  sControlXml = "<" & sControlID & ">" & EscapeLtGt(oControl.Text) & "</" & sControlID & ">" & vbNewLine
               End If
            Case "DropDownList"
               sControlXml = "<" & sControlID & ">" & EscapeLtGt(oControl.Text) & "</" & sControlID & ">" & vbNewLine
            Case "CheckBox"
               ' CInt(True) is -1 in VB, so Abs stores a checked box as 1 and an unchecked one as
               ' 0.
               sControlXml = "<" & sControlID & ">" & Math.Abs(CInt(oControl.Checked)) & "</" & sControlID & ">" & vbNewLine
            Case "CheckBoxList"
               ' This string holds both ";" and "|" separators, and FillFormByXml uses the "|" to
               ' choose how to restore the list.
               sTempValue = GetCheckBoxListFullString(oControl, ";", "|", True, False)
               sControlXml = "<" & sControlID & ">" & EscapeLtGt(sTempValue) & "</" & sControlID & ">" & vbNewLine
            Case "ListBox"
               sTempValue = GetListFullString(oControl, ";")
               sControlXml = "<" & sControlID & ">" & EscapeLtGt(GetListFullString(oControl, ";")) & "</" & sControlID & ">" & vbNewLine
            Case "RadioButton"
               sControlXml = "<" & sControlID & ">" & Math.Abs(CInt(oControl.Checked)) & "</" & sControlID & ">" & vbNewLine
            Case "DataGrid"
               sTempValue = GetFullStringByGrid(oControl, "~", "|")
                    sControlXml = "<" & sControlID & ">" & EscapeLtGt(sTempValue) & "</" & sControlID & ">" & vbNewLine
                Case Else
                    ' Unexpected control types are reported through MyDebugAssert and add no
                    ' element.
                    MyDebugAssert("MXml.GetFormXml", "hwezxfhnZDF")
         End Select
         ' An empty TextBox still produces a non-empty "<id></id>" element here, so it is written
         ' and later cleared on restore.
         If sControlXml > "" Then sXml = sXml & sControlXml
      Next
      sXml = sXml & "</" & IIf(sMainNodeName > "", sMainNodeName, Mid(frmA.Name, 4)) & ">"

      Return sXml
   End Function


   ''' <summary>
   ''' Each "&lt;" not followed by "/" or "?" starts a key that runs up to the next "&gt;", and the
   ''' value is all text up to the first later "&lt;/key&gt;". The root element is found too, so
   ''' "&lt;a&gt;&lt;txtX&gt;5&lt;/txtX&gt;&lt;/a&gt;" gives a = "&lt;txtX&gt;5&lt;/txtX&gt;" and
   ''' txtX = "5".
   ''' </summary>
   Function GetDictionaryByXml(ByVal sXml As String) As Generic.Dictionary(Of String, String)
      On Error Resume Next

      Dim oDictionary As Generic.Dictionary(Of String, String) = New Generic.Dictionary(Of String, String)
      Dim nClosePos, nEndPos, nStartPos As Integer
      Dim sKey, sValue, sFirst As String
      nStartPos = 0
      Do
         ' InStr is 1-based, and each search starts one character past the last "<", so nested
         ' tags inside a value are still visited.
         nStartPos = InStr(nStartPos + 1, sXml, "<", CompareMethod.Binary)
         If nStartPos > 0 Then
            sFirst = Mid(sXml, nStartPos + 1, 1)
            If sFirst <> "/" And sFirst <> "?" Then
               nEndPos = InStr(nStartPos + 1, sXml, ">", CompareMethod.Binary)
               sKey = Mid(sXml, nStartPos + 1, nEndPos - nStartPos - 1)
               nClosePos = InStr(nEndPos + 1, sXml, "</" & sKey & ">", CompareMethod.Binary)
               ' Tags with no matching closing tag, such as self-closing ones, add no entry.
               If nClosePos > 0 Then
                  sValue = ReplaceLtGt(Mid(sXml, nEndPos + 1, nClosePos - nEndPos - 1))
                  If Not oDictionary.ContainsKey(sKey) Then
                     oDictionary.Add(sKey, sValue)
                  Else
                     oDictionary(sKey) = sValue 'some values are saved more than once - saving last
                  End If
               End If
            End If
         Else
            Exit Do
         End If
      Loop
      Return oDictionary
   End Function


   ''' <summary>
   ''' The root entry returned by GetDictionaryByXml starts with a capital letter, so the ID pattern
   ''' below keeps it from being looked up.
   ''' </summary>
   Sub FillFormByXml(ByRef oPage As System.Web.UI.Page, ByVal sXml As String)
      On Error Resume Next

      Dim oDictionary As Generic.Dictionary(Of String, String)
      Dim nControlMainIndex, nItemsCount, nListIndex As Integer
      Dim oControl As Object
      Dim sKey, sControlType, sValue As String

      oDictionary = GetDictionaryByXml(sXml)
      For nControlMainIndex = 0 To oDictionary.Count - 1
         oControl = Nothing
         sKey = ""
         sValue = ""
         sKey = oDictionary.Keys(nControlMainIndex)
         If sKey = "lstFields" Then Debug.Assert(True)
         sValue = oDictionary(sKey)
         If sKey Like "[a-z][a-z][a-z][A-Z]*" Then   'IDs have to start with 3 lowercase letters followed by a capital letter
            oControl = oPage.FindControl(sKey)
         End If
         If Not oControl Is Nothing Then
            sControlType = TypeName(oControl)
            Select Case sControlType
               Case "Label", "Frame", "CommandButton", _
                   "Image", "Shape", "Toolbar", "ProgressBar", "ImageList", _
                   "PictureBox", "StatusBar", "Timer", "MSComm"
                  'these controls are not saved to database
                  Debug.Assert(True)
               Case "TextBox"
                  If Not LikesAny(sKey, True, "txtTip") Then
                     oControl.Text = sValue
                  End If
               Case "DropDownList"
                  ' Items are matched by their text; when no item matches, the value is written to
                  ' Text, but only if Text differs from it.
                  nListIndex = GetListIndexByText(oControl, sValue)
                  If nListIndex >= 0 Then
                     CType(oControl, System.Web.UI.WebControls.DropDownList).SelectedIndex = nListIndex
                  Else 'one of the items is not listed on the list
                     If oControl.Text <> sValue Then 'text is different, so we replace it
                        oControl.Text = sValue
                     End If
                  End If
               Case "CheckBox"
                  ' CBoolPS turns the "1" or "0" written by GetFormXml back into a Boolean.
                  oControl.Checked = CBoolPS(sValue)
               Case "CheckBoxList"
                  ' A "|" marks the full item string from GetCheckBoxListFullString, so the list
                  ' is refilled; otherwise the ";"-separated value goes to SetChecked.
                  If Contains(sValue, "|", False, 0) Then
                     nItemsCount = FillComboByFullString(oControl, sValue, ";", "", "", False, False)
                  Else 'normalna metoda
                     SetChecked(oControl, sValue, ";", False, False)
                  End If
               Case "RadioButton"
                  oControl.Checked = CBoolPS(sValue)
               Case "DataGrid"
                  'not implemented yet
            End Select
         End If
      Next
   End Sub


   ''' <summary>
   ''' Each ExtendedProperties key K is shown as text in the control with ID "lbl" &amp; K, so key
   ''' "Total" fills lblTotal; keys with no such control are ignored.
   ''' </summary>
   Sub FillFormByDataSet(ByRef oPage As System.Web.UI.Page, ByRef dsA As DataSet)
      On Error Resume Next

      Dim nControlMainIndex As Integer
      Dim oControl As Object
      Dim sKey, sValue As String

      For nControlMainIndex = 0 To dsA.ExtendedProperties.Count - 1
         sKey = dsA.ExtendedProperties.Keys(nControlMainIndex)
         sValue = dsA.ExtendedProperties(sKey)
         oControl = oPage.FindControl("lbl" + sKey)
         If Not oControl Is Nothing Then
            oControl.Text = sValue
         End If
      Next

   End Sub


   ''' <summary>
   ''' Only &amp;lt; and &amp;gt; are turned back; other entities such as &amp;amp; stay as written.
   ''' </summary>
   Function ReplaceLtGt(ByVal sData As String) As String
      On Error Resume Next
      Dim sResult As String
      sResult = sData
      sResult = Replace(sResult, "&lt;", "<")
      sResult = Replace(sResult, "&gt;", ">")
      Return sResult
   End Function

   ''' <summary>
   ''' Only the direct children of frmA.Controls are checked. The kept IDs are sorted by TabIndex
   ''' through a DataTable view, and then each control is looked up again by ID, so GetFormXml
   ''' writes elements in tab order.
   ''' </summary>
   Private Function GetControlsByTabIndex(ByVal frmA) As Collection
      On Error Resume Next

      Dim oCollection As Collection = New Collection
      Dim dtDataTable As New DataTable
      Dim oControl As Object
      Dim nItemIndex As Integer
      Dim sControlID, sControlType As String

      'create datatable
      dtDataTable.Columns.Add("TabIndex", GetType(Integer))
      dtDataTable.Columns.Add("ControlName", GetType(String))

      For Each oControl In frmA.Controls
         sControlID = ""
         sControlType = TypeName(oControl)
         ' Labels, buttons, literal, HTML, resource and ascx controls are filtered out by type
         ' name before the Select.
         If Not LikesAny(sControlType, False, "Resource*", "*ascx", "HTML*", "LiteralControl", "Label", "Button") Then
            Select Case sControlType
               Case "TextBox"
                  If Not LikesAny(oControl.ID, True, "txtTip") Then
                     sControlID = oControl.ID
                  End If
               Case "DropDownList", "CheckBox", "CheckBoxList", "RadioButton", "ListBox"
                  sControlID = oControl.ID
               Case "DataGrid"
                  sControlID = oControl.ID
               Case Else
                  Debug.Assert(True)
            End Select
            'if proper control then add it to collection
            If sControlID > "" Then
               Dim workrow As DataRow = dtDataTable.NewRow
               workrow("TabIndex") = oControl.TabIndex
               workrow("ControlName") = sControlID
               dtDataTable.Rows.Add(workrow)
            End If
         End If
      Next

      'sort by tabIndex
      dtDataTable.DefaultView.Sort = "TabIndex ASC"    ' Set the sort column and sort order.
      'take controlname from dtDataTable and add it to oControlsCollection
      For nItemIndex = 0 To dtDataTable.DefaultView.Count - 1
         sControlID = dtDataTable.DefaultView.Item(nItemIndex)("ControlName").ToString
         oControl = frmA.FindControl(sControlID)
         ' The ID is also the collection key; a duplicate key raises an error, which On Error
         ' Resume Next skips, so only the first control with that ID is kept.
         oCollection.Add(oControl, sControlID)
      Next
      Return oCollection

   End Function


    ''' <summary>
    ''' The element name is wrapped in angle brackets unless it already has them. The value is the
    ''' text after the first opening tag and before its closing tag, so "b" in
    ''' "&lt;a&gt;&lt;b&gt;7&lt;/b&gt;&lt;/a&gt;" gives "7". An empty result is replaced by sDefault
    ''' when one is given.
    ''' </summary>
    Function GetElementValue(ByVal sXml As String, ByVal sElement As String, Optional ByVal sDefault As String = "") As String
        On Error Resume Next

        Dim sSearchElement As String
        Dim sStart, sEnd, sResult As String
        sSearchElement = sElement
        If Not IsInAngles(sElement, "<", ">", False) Then sSearchElement = "<" & sElement & ">"
        sEnd = RemoveAngles(sSearchElement, "<", ">")
        sStart = AfterSubstr(sXml, sSearchElement, False, 1, False, False, 1, 0)
        sResult = BeforeSubstr(sStart, "</" & sEnd & ">", False, 1, True, True, False, 0)
        If sResult = "" And sDefault > "" Then sResult = sDefault
        Return sResult
    End Function

   ''' <summary>
   ''' When the opening tag is present, everything before it is kept and the tag is followed by
   ''' sValue and the text AfterSubstr finds from the closing tag. When it is absent, the element is
   ''' added at the very end, so "&lt;r&gt;&lt;/r&gt;" with b=1 becomes
   ''' "&lt;r&gt;&lt;/r&gt;&lt;b&gt;1&lt;/b&gt;", outside the root.
   ''' </summary>
   Function SetElementValue(ByVal sXml As String, ByVal sElement As String, ByVal sValue As String) As String
      On Error Resume Next

      Dim nPos As Integer
      Dim sSearchElement, sFinishElement As String
      Dim sLeft, sFinish As String
      sSearchElement = sElement
      If Not IsInAngles(sElement, "<", ">", False) Then sSearchElement = "<" & sElement & ">"
      sFinishElement = RemoveAngles(sSearchElement, "<", ">")
      nPos = InStr(1, sXml, sSearchElement)
      If nPos > 0 Then
         sLeft = Left(sXml, nPos - 1)
         sFinish = AfterSubstr(sXml, "</" & sFinishElement & ">", False, 1, False, True, 1, 0)
         sXml = sLeft & sSearchElement & sValue & sFinish
      Else
         sXml = sXml & sSearchElement & sValue & "</" & sFinishElement & ">"
      End If
      Return sXml

   End Function

   ''' <summary>
   ''' With no current request, HttpContext.Current is Nothing; the error is skipped and the
   ''' function returns Nothing, and the same holds for URLDecode.
   ''' </summary>
   Function URLEncode(ByVal sData As String) As String
      On Error Resume Next
      Return System.Web.HttpContext.Current.Server.UrlEncode(sData)
   End Function

   Function URLDecode(ByVal sData As String) As String
      On Error Resume Next
      Return System.Web.HttpContext.Current.Server.UrlDecode(sData)
   End Function

   ''' <summary>
   ''' The late-bound ScriptControl evaluates sData as any VBScript expression; if it cannot be
   ''' created or evaluated, an empty result is returned.
   ''' </summary>
   Function EvalVbConstant(Optional ByVal sData As String = "vbYes") As String
      On Error Resume Next

      Dim oScrCtrl
      Dim sResult As String

      oScrCtrl = CreateObject("ScriptControl")    '<---- NOT COM Interop, but Script Control
      oScrCtrl.Language = "VBScript"
      sResult = oScrCtrl.Eval(sData)
      Debug.Assert(sResult > "")    'vbYes=6, vbNo=7

      Return sResult

   End Function

   ''' <summary>
   ''' "vbYes" passes, "vbyes" fails because its third character must be a capital letter, and
   ''' "vbYes No" fails because of the space; any failing input reaches End Function and returns
   ''' False.
   ''' </summary>
   Function IsVbConstant(Optional ByVal sData As String = "vbYes") As Boolean
      On Error Resume Next
      If sData Like "vb[A-Z][A-Za-z]*" Then
         If Not sData Like "*[!A-z0-9]*" Then
            Return True
         End If
      End If
   End Function

   ''' <summary>
   ''' Works like EvalVbConstant but returns the raw evaluated object, and sets bFound_out only when
   ''' that object is not Nothing.
   ''' </summary>
   Function EvalVbConstantByVbScript(Optional ByVal sData As String = "vbYes", Optional ByRef bFound_out As Boolean = False)
      On Error Resume Next

      ' The flag is reset first, so a failure anywhere below leaves it False for the caller.
      bFound_out = False
      Dim oScrCtrl, oValue

      oScrCtrl = CreateObject("ScriptControl")    '<---- NOT COM Interop, but Script Control
      oScrCtrl.Language = "VBScript"
      oValue = oScrCtrl.Eval(sData)
      If Not oValue Is Nothing Then
         bFound_out = True
      End If

      Return oValue
   End Function
End Module
