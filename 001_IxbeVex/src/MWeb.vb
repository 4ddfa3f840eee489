Imports System.Web.UI.Control
Imports System.Web.UI.Page
Imports System.Web.UI.HTMLControls.HTMLForm
Imports System.Web.UI

Public Module MWeb
  ''' <summary>
  ''' Finds the control that caused the postback. If the request has a non-empty __EVENTTARGET,
  ''' which the postback script sets for links, auto-postback lists and similar controls, that ID is
  ''' looked up directly. Otherwise each posted form key is tried in turn, and the first one that
  ''' resolves to a Button is returned, because a submit button posts its own name. Returns Nothing
  ''' when neither path finds a control.
  ''' </summary>
  Public Function GetPostBackControl(ByRef oPage As Page) As System.Web.UI.Control
    Const c_pageName As String = "MWeb.GetPostBackControl"
    Dim oControl As Control
    Dim p_oRtnControl As Control = Nothing
    Dim a_sControlName As String
    a_sControlName = oPage.Request.Params.Get("__EVENTTARGET")
    If (Not a_sControlName Is Nothing) And a_sControlName <> String.Empty Then
      p_oRtnControl = oPage.FindControl(a_sControlName)
    Else
      For Each a_sControlName In oPage.Request.Form
        oControl = oPage.FindControl(a_sControlName)
        If TypeOf oControl Is System.Web.UI.WebControls.Button Then
          p_oRtnControl = oControl
          Exit For
        End If
      Next
    End If
    Return p_oRtnControl
  End Function
  ''' <summary>
  ''' Sets Enabled in two passes. The first covers the direct children of the control with ID
  ''' "form1" and goes one level into the cells of any HtmlTableRow. The second covers every control
  ''' named by a posted form key, which reaches controls nested deeper in the page.
  ''' </summary>
  Public Sub EnableWebForm(ByRef oPage As Page, ByVal bEnabled As Boolean, Optional ByVal sDoNotTouchControlName As String = "")
    Const c_pageName As String = "MWeb.EnableWebForm"
    ' Resume Next lets late-bound members such as .ID or .Cells fail on controls that lack them
    ' without ending the loops.
    On Error Resume Next
    Dim iControl As Integer
    Dim iCell As Integer
    Dim oControl As Object = Nothing
    Dim oForm As System.Web.UI.HTMLControls.HTMLForm

    oForm = oPage.FindControl("form1")
    Dim sControlName As String
    Dim sControlTypeName As String
    For Each oControl In oForm.Controls
      sControlName = ""
      sControlTypeName = ""
      sControlName = oControl.ID
      sControlTypeName = TypeName(oControl)
      ' Rows are matched by exact runtime type name, not TypeOf, so a subclass of HtmlTableRow is
      ' passed to SetEnabled whole instead of being expanded cell by cell.
      If sControlTypeName = "HtmlTableRow" Then
        For iControl = 0 To oControl.Cells.Count - 1
          With oControl.Cells(iControl)
            For iCell = 0 To .Controls.Count - 1
              SetEnabled(oControl.Cells(iControl).Controls(iCell), bEnabled)
            Next iCell
          End With
        Next iControl
      Else
        SetEnabled(oControl, bEnabled)
      End If
    Next oControl
    For iControl = 0 To CInt(oPage.Request.Form.AllKeys.Count) - 1
      sControlName = ""
      oControl = Nothing
      sControlTypeName = ""
      sControlName = oPage.Request.Form.AllKeys(iControl).ToString
      ' A form key that matches no control yields Nothing, which SetEnabled ignores.
      oControl = oPage.FindControl(sControlName)
      SetEnabled(oControl, bEnabled)
    Next

  End Sub
  Public Sub SetEnabled(ByRef oCtl As Object, ByVal bEnabled As Boolean)
    Const c_pageName As String = "SetEnabled"
    On Error Resume Next
    Dim sControlTypeName As String
    Dim sControlName As String
    If oCtl Is Nothing Then Exit Sub
    ' Types are chosen by exact type name, so a subclass of a listed control keeps its current
    ' state.
    sControlTypeName = TypeName(oCtl)
    sControlName = oCtl.ID
    If sControlTypeName = "Label" Then
      If Not EqualsAny(sControlName, "lblPageName", "lblMessage") Then 'don't disable these
        oCtl.Enabled = bEnabled
      End If
    ElseIf EqualsAny(sControlTypeName, "TextBox", "DropDownList", "CheckBox", "Button", "RadioButton") Then
      If Not oCtl Is Nothing Then
        oCtl.Enabled = bEnabled
      End If
    End If
  End Sub
  ''' <summary>
  ''' Builds a physical folder path that always ends in a backslash. A path containing "wwwroot" (in
  ''' any case) is kept. Any other path becomes the app folder under C:\Inetpub\wwwroot, with the
  ''' last segment of the input appended unless that segment is empty or equals sAppName. Example:
  ''' "D:\Data\Reports\" with app "Shop" gives "C:\Inetpub\wwwroot\Shop\Reports\".
  ''' </summary>
  Public Function TranslateToWebFolder(ByVal sFolder As String, ByVal sAppName As String) As String
    Const c_pageName As String = "MVBScript.TranslateToWebFolder"
    Dim p_sFolder As String
    p_sFolder = sFolder
    Dim p_sFileName As String
    p_sFileName = AfterSubstrRev(RemoveEndSubstr(p_sFolder, "\"), "\")
    If LCase(p_sFolder) Like "*wwwroot*" Then
    Else
      p_sFolder = "C:\Inetpub\wwwroot\" & sAppName & "\"
      If p_sFileName > "" And p_sFileName <> sAppName Then
        p_sFolder = p_sFolder & p_sFileName & "\"
      End If
    End If
    If p_sFolder > "" And Not EndsWith(p_sFolder, "\") Then
      p_sFolder = p_sFolder & "\"
    End If
    TranslateToWebFolder = p_sFolder
  End Function
  ''' <summary>
  ''' Turns a folder under wwwroot plus a file name into a forward-slash URL path. When sAbsoluteUri
  ''' is given, the result is rebased onto that URI.
  ''' </summary>
  Public Function TranslateToWebUrl(ByVal sFolder As String, ByVal sFile As String, Optional ByVal sAbsoluteUri As String = "") As String
    Const c_pageName As String = "MVBScript.TranslateToWebUrl"
    Dim p_sRtnVal As String
    Dim p_sUri As String
    Dim p_sServerFolder As String
    Dim p_sDomain As String
    p_sRtnVal = sFolder
    p_sRtnVal = AfterSubstr(p_sRtnVal, "wwwroot")
    p_sRtnVal = BuildPath(p_sRtnVal, GetShortFileName(sFile))
    p_sRtnVal = Replace(p_sRtnVal, "\", "/")
    p_sServerFolder = AfterSubstr(sFolder, "wwwroot")
    If sAbsoluteUri > "" Then
      p_sUri = BeforeSubstrRev(sAbsoluteUri, "/")
      p_sDomain = AfterSubstrRev(p_sUri, "/")
      p_sRtnVal = BeforeSubstr(sAbsoluteUri, p_sDomain) & p_sDomain & AfterSubstr(p_sRtnVal, p_sDomain)
      ' The Like pattern ":#" matches a colon followed by a digit, meaning an explicit port. In
      ' that case the port text is removed and the URL is rebuilt from the server folder and the
      ' short file name.
      If p_sRtnVal Like "*:#*" Then
        p_sUri = AfterPattern(p_sRtnVal, ":#")
        p_sUri = BeforeSubstr(p_sUri, "/")
        p_sRtnVal = Replace(p_sRtnVal, p_sUri, "")
        p_sRtnVal = BeforeSubstrEx(p_sRtnVal, "/", False, 3, True, False)
        p_sRtnVal = p_sRtnVal & Replace(p_sServerFolder, "\", "/")
        p_sRtnVal = p_sRtnVal & GetShortFileName(sFile)
      End If
    End If
    TranslateToWebUrl = p_sRtnVal
  End Function
  Public Sub ClearAllMenu(ByRef mnuTopOrLeftMenu As System.Web.UI.WebControls.Menu)
    Const c_pageName As String = "MWeb.ClearAllMenu"
    Dim iItem As Integer
    ' Clears each top-level item's children before clearing the top-level collection.
    For iItem = 0 To mnuTopOrLeftMenu.Items.Count - 1
      mnuTopOrLeftMenu.Items(iItem).ChildItems.Clear()
    Next
    mnuTopOrLeftMenu.Items.Clear()
  End Sub
  ''' <summary>
  ''' Saves each upload with content into sServerFolder under its short file name. Returns the last
  ''' path saved, or "" when nothing was saved. Uploads with the same short name overwrite one
  ''' another.
  ''' </summary>
  Public Function SaveUploadedFiles(ByVal sServerFolder As String, ByVal ParamArray a_fupFile() As System.Web.UI.WebControls.FileUpload) As String
    Const c_pageName As String = "MWeb.SaveUploadedFiles"
    On Error GoTo ErrorHandler
    Dim oFupFiles As System.Web.UI.WebControls.FileUpload
    Dim afFile As System.Web.HttpPostedFile
    Dim a_sFile As String
    Dim sServerPathFile As String
    Dim p_sRtnVal As String
    Dim a_sSavedFiles As New System.Collections.Generic.List(Of String)
    p_sRtnVal = ""
    For Each oFupFiles In a_fupFile
      afFile = oFupFiles.PostedFile
      If afFile.ContentLength > 0 Then
        a_sFile = GetShortFileName(afFile.FileName)
        If a_sFile > "" Then
          sServerPathFile = BuildPath(sServerFolder, a_sFile)
          afFile.SaveAs(sServerPathFile)
          a_sSavedFiles.Add(sServerPathFile)
          afFile = Nothing
          p_sRtnVal = sServerPathFile
        End If
      End If
    Next

    SaveUploadedFiles = p_sRtnVal
    Exit Function
' On any failure, the files this call already wrote are deleted, and the original exception is
' rethrown to the caller.
ErrorHandler:
    SaveUploadedFiles = ""
    Dim oSaveErr As Exception = Err.GetException()
    For Each sServerPathFile In a_sSavedFiles
      System.IO.File.Delete(sServerPathFile)
    Next
    Throw oSaveErr
  End Function
  Public Function IsEmptyString(ByVal sValue As String) As Boolean
    ' Also treats the "&nbsp;" entity as blank, the way an empty rendered table cell reads.
    IsEmptyString = (sValue = "") Or (sValue = "&nbsp;")
  End Function
  ''' <summary>
  ''' Searches only the direct children of "form1". The loop does not stop on a match, so the last
  ''' child with that ID wins. Returns Nothing when no child matches.
  ''' </summary>
  Public Function GetControlByID(ByRef oPage As Page, ByVal sID As String) As Object
    Const c_pageName As String = "MWeb.FindControlByID"
    On Error Resume Next
    Dim oControl As Object = Nothing
    Dim oForm As System.Web.UI.HTMLControls.HTMLForm
    Dim output As Object = Nothing
    oForm = oPage.FindControl("form1")
    Dim sControlID As String
    For Each oControl In oForm.Controls
      sControlID = ""
      sControlID = oControl.ID
      If sControlID = sID Then
        output = oControl
      End If
    Next oControl
    GetControlByID = output
  End Function
End Module
