Public Module MWeb
    ''' <summary>
    ''' Try to locate the Control that thrown OnClick Event on a Button on the ASP.NET Form
    ''' </summary>
    ''' <param name="oPage">An ASP.NET Page object: this parameter must be "by reference" in any execution 
    ''' <example>(Me.Page)</example> 
    ''' </param>
    ''' <returns>Either a System.Web.UI.Control object, or nothing (ie: Null) </returns>
    ''' <remarks>Used detailed techniques found here:
    ''' http://forums.asp.net/t/1192241.aspx
    ''' </remarks>
    Public Function GetPostBackControl(ByRef oPage As Web.UI.Page) As Web.UI.Control
        ' Initialize returning variable
        Dim ret As Web.UI.Control = Nothing
        Dim ctrl As Web.UI.Control
        Dim ctrlName As String

        ' Get the event target name
        ctrlName = oPage.Request.Params.Get("__EVENTTARGET")

        If Not ctrlName Is Nothing And ctrlName <> String.Empty Then
            ret = oPage.FindControl(ctrlName)
        Else
            For Each ctrlName In oPage.Request.Form
                ctrl = oPage.FindControl(ctrlName)
                If TypeOf ctrl Is Web.UI.WebControls.Button Then
                    ret = ctrl
                    Exit For
                End If
            Next
        End If

        Return ret
    End Function

    ''' <summary>
    '''  To enable or disable all controls an a Web Form 
    ''' </summary>
    ''' <param name="oPage">An ASP.NET Page object: this parameter must be "by reference" in any execution 
    ''' <example>(Me.Page)</example> 
    ''' </param>
    ''' <param name="bEnabled">If it's true, means the function have to enable all controls on the page instead of disable 'em</param>
    ''' <param name="sDoNotTouchControlName">The control name of exception: this will be not enabled or disabled</param>
    Public Sub EnableWebForm(ByRef oPage As Web.UI.Page, ByVal bEnabled As Boolean, Optional ByVal sDoNotTouchControlName As String = "")
        On Error Resume Next

        Dim oMyCtrl As Object = Nothing
        Dim oHtmlCtrlForm As Web.UI.HtmlControls.HtmlForm = oPage.FindControl("form1")

        Dim sCtlName As String
        Dim sCtlType As String
        Dim n As Integer, x As Integer

        For Each oMyCtrl In oHtmlCtrlForm.Controls
            sCtlName = ""
            sCtlType = ""

            sCtlName = oMyCtrl.ID
            sCtlType = TypeName(oMyCtrl)

            If sCtlType = "HtmlTableRow" Then
                For n = 0 To oMyCtrl.Cells.Count - 1
                    For x = 0 To oMyCtrl.Cells(n).Controls.Count - 1
                        If sDoNotTouchControlName = "" OrElse oMyCtrl.Cells(n).Controls(x).ID <> sDoNotTouchControlName Then SetEnabled(oMyCtrl.Cells(n).Controls(x), bEnabled)
                    Next
                Next
            Else
                If sDoNotTouchControlName = "" OrElse sCtlName <> sDoNotTouchControlName Then SetEnabled(oMyCtrl, bEnabled)
            End If
        Next

        For n = 0 To oPage.Request.Form.AllKeys.Count - 1
            sCtlName = ""
            oMyCtrl = Nothing
            sCtlType = ""

            sCtlName = oPage.Request.Form.AllKeys(n).ToString()
            oMyCtrl = oPage.FindControl(sCtlName)
            If Not oMyCtrl Is Nothing AndAlso (sDoNotTouchControlName = "" OrElse oMyCtrl.ID <> sDoNotTouchControlName) Then SetEnabled(oMyCtrl, bEnabled)
        Next

    End Sub

    ''' <summary>
    '''  To enable or disable a Web Control Control 
    ''' </summary>
    ''' <param name="oCtl">An ASP.NET Control object: this parameter must be "by reference" in any execution 
    ''' <example>(sender)</example> 
    ''' </param>
    ''' <param name="bEnabled">If it's true, means the function have to enable the control instead of disedit it</param>
    Public Sub SetEnabled(ByRef oCtl As Object, ByVal bEnabled As Boolean)
        On Error Resume Next

        If oCtl Is Nothing Then Exit Sub

        Dim sCtlName As String
        Dim sCtlType As String

        sCtlType = TypeName(oCtl)
        sCtlName = oCtl.ID
        If sCtlType = "Label" Then
            If Not EqualsAny(sCtlName, New String() {"lblPageName", "lblMessage"}) Then
                oCtl.Enabled = bEnabled
            End If

        ElseIf EqualsAny(sCtlType, New String() {"TextBox", "DropDownList", "CheckBox", "Button", "RadioButton"}) Then
            If Not oCtl Is Nothing Then oCtl.Enabled = bEnabled
        End If
    End Sub

    ''' <summary>
    '''  Convert a standard filesystem path in a web hierarchy folder strucutred path
    ''' </summary>
    ''' <param name="sFolder">The standard filesystem path (eg: c:\windows\temp)</param>
    ''' <param name="sAppName">The Application name folder to insert into the left part of the string</param>
    Public Function TranslateToWebFolder(ByVal sFolder As String, ByVal sAppName As String) As String
        Dim sMyFolder As String
        Dim sLastFolder As String

        ' Find last folder's name
        sMyFolder = sFolder
        sLastFolder = AfterSubstrRev(RemoveEndSubstr(sMyFolder, "\", False, True), "\", False, False, False, -1, 0)

        'MAPPA DENTRO LA RADICE DEL SERVER
        'Altrimenti la tratto come se fosse specifica di una macchina
        If Not LCase(sMyFolder) Like "*wwwroot*" Then
            sMyFolder = "C:\Inetpub\wwwroot\" & sAppName & "\"
            If sLastFolder > "" And sLastFolder <> sAppName Then
                sMyFolder &= sLastFolder & "\"
            End If
        End If
        If sMyFolder > "" And Not EndsWith(sMyFolder, "\", False) Then
            sMyFolder &= "\"
        End If

        Return sMyFolder
    End Function

    ''' <summary>
    '''  Convert a standard filesystem path in a web URL with localhost insertion
    ''' </summary>
    ''' <param name="sFolder">The standard filesystem path (eg: c:\windows\temp)</param>
    ''' <param name="sFile">The standard filesystem file (eg: myfile.txt)</param>
    ''' <param name="sAbsoluteUri">The absolute URI of the current request</param>
    ''' <returns>A complete local or remote URI address to call the standard filesystem file on a web server</returns>
    ''' <remarks>http://www.w3schools.com/Asp/met_mappath.asp</remarks>
    Public Function TranslateToWebUrl(ByVal sFolder As String, ByVal sFile As String, _
                                      Optional ByVal sAbsoluteUri As String = "") As String
        Dim sMyURL As String
        Dim sPath As String
        Dim sAppFolder As String
        Dim sIP As String

        ' Calculate URL
        sMyURL = AfterSubstr(sFolder, "wwwroot", False, 1, False, False, 1, 0)
        sMyURL = BuildPath(sMyURL, GetShortFileName(sFile, True))

        sMyURL = Replace(sMyURL, "\", "/")

        ' Get Phisical path like ..\wwwroot\folder..
        sPath = AfterSubstr(sFolder, "wwwroot", False, 1, False, False, 1, 0)

        If sAbsoluteUri > "" Then
            ' Take the last folder of the requested address
            sAppFolder = AfterSubstrRev(BeforeSubstrRev(sAbsoluteUri, "/", False, False), "/", False, False, False, -1, 0)
            sMyURL = BeforeSubstr(sAbsoluteUri, sAppFolder, False, 1, True, True, False, 0) & sAppFolder & AfterSubstr(sMyURL, sAppFolder, False, 1, False, False, 1, 0)

            If sMyURL Like "*:#*" Then
                sIP = AfterPattern(sMyURL, ":#", False, 0, 1, False, True)
                sIP = BeforeSubstr(sIP, "/", False, 1, True, True, False, 0)

                sMyURL = Replace(sMyURL, sIP, "")
                sMyURL = BeforeSubstrEx(sMyURL, "/", False, 3, True, False)

                ' Al posto dei backslash quelli normali
                sMyURL &= Replace(sPath, "\", "/")
                If Not EndsWith(sMyURL, "/", False) Then sMyURL &= "/"
                sMyURL &= GetShortFileName(sFile, True)
            End If
        End If

        Return sMyURL
    End Function

    ''' <summary>
    '''  Clear the entire MenuItem collection of a Web Control like a Label menu
    ''' </summary>
    ''' <remarks>http://www.asp.net/Forums/ShowPost.aspx?tabid=63&amp;PostID=12317</remarks>
    Public Sub ClearAllMenu(ByRef mnuTopOrLeftMenu As Web.UI.WebControls.Menu)
        Dim nMenu As Integer
        For nMenu = 0 To mnuTopOrLeftMenu.Items.Count - 1
            mnuTopOrLeftMenu.Items(nMenu).ChildItems.Clear()
        Next
        mnuTopOrLeftMenu.Items.Clear()
    End Sub

    ''' <summary>
    ''' Saves uploaded files to disk and returns the 
    ''' name of the (last) file saved.
    ''' </summary>
    ''' <param name="sServerFolder">The folder to save
    ''' the uploaded file to</param>
    ''' <param name="a_fupFile">The FileUpload control
    ''' containing the FileUpload to save</param>
    ''' <returns>The name of the (last) file saved</returns>
    Public Function SaveUploadedFiles(ByVal sServerFolder As String, _
                                      ByVal ParamArray a_fupFile() As Web.UI.WebControls.FileUpload) As String
        On Error GoTo Errorhandler

        Dim fupFile As Web.UI.WebControls.FileUpload
        Dim pfFile As Web.HttpPostedFile
        Dim sSourceFile As String
        Dim sDestinationFile As String

        Dim sReturnValue As String = ""

        For Each fupFile In a_fupFile
            pfFile = fupFile.PostedFile

            ' Don't process zero-length files
            If Not pfFile Is Nothing AndAlso pfFile.ContentLength > 0 Then
                sSourceFile = GetShortFileName(pfFile.FileName, True)
                If sSourceFile > "" Then
                    sDestinationFile = BuildPath(sServerFolder, sSourceFile)
                    Call pfFile.SaveAs(sDestinationFile)
                    pfFile = Nothing
                    sReturnValue = sDestinationFile
                End If
            End If
        Next
        Return sReturnValue
Errorhandler:
        Err.Raise(Err.Number, Err.Source, Err.Description)
        Return ""
    End Function


    ''' <summary>
    ''' Check whether the value of a variable is an empty string
    ''' or a single non-breaking space entity
    ''' </summary>
    ''' <remarks>Use instead of check only against
    ''' empty string</remarks>
    Public Function IsEmptyString(ByVal sValue As String) As Boolean
        IsEmptyString = (sValue = "" Or sValue = "&nbsp;")
    End Function

    ''' <summary>
    '''  Get a control on the Form by the ID value
    ''' </summary>
    ''' <param name="oPage">An ASP.NET Page object: this parameter must be "by reference" in any execution 
    ''' <example>(Me.Page)</example> 
    ''' </param>
    ''' <param name="sID">The ID value to find</param>
    ''' <returns>The control on the page with the same ID value as specified in the input parameters</returns>
    Public Function GetControlByID(ByRef oPage As Web.UI.Page, ByVal sID As String) As Object
        On Error Resume Next

        Dim oMyCtrl As Object = Nothing
        Dim oHtmlCtrlForm As Web.UI.HtmlControls.HtmlForm

        Dim sCtlName As String
        Dim oRetVal As Object = Nothing

        oHtmlCtrlForm = oPage.FindControl("form1")

        For Each oMyCtrl In oHtmlCtrlForm.Controls
            sCtlName = ""

            sCtlName = oMyCtrl.ID
            If sCtlName = sID Then oRetVal = oMyCtrl
        Next

        Return oRetVal
    End Function
End Module
