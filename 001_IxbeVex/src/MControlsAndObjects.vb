Public Module MControlsAndObjects

    Public Function ReadTag(ByVal oControlWithTag As Object, ByVal sKey As String, Optional ByVal sDefault As String = "", Optional ByVal sColDelim As String = ":", Optional ByVal sRowDelim As String = "~", Optional ByVal sTag As String = "", Optional ByVal bDoTrim As Boolean = True) As String

        On Error Resume Next

        If oControlWithTag Is Nothing And sTag = "" Then Return ""

        Dim sValue As String = ""
        Dim sType As String

        sType = TypeName(oControlWithTag)

        ' A string argument is treated as the tag text itself, so ReadTag can parse text that is
        ' not held on a control.
        If sType = "String" Then
            sTag = oControlWithTag
        End If

        If sTag = "" Then
            ' A DataTable has no Tag, so sTag stays empty and the default is returned.
            If sType = "DataTable" Then
                Debug.Assert(True)
            Else
                sTag = oControlWithTag.Tag
            End If
        End If

        If sTag > "" Then

            Dim sNeedle As String
            Dim sHaystack As String

            ' Prefixing the row delimiter lets the first entry match like the others and stops key
            ' "b" matching inside "ab:". For example, tag "a:1~b:2" and key "b" give "~a:1~b:2",
            ' searched for "~b:", which yields "2".
            sNeedle = sRowDelim & sTag
            sHaystack = sRowDelim & sKey & sColDelim
            sValue = AfterSubstr(sNeedle, sHaystack, True, 1, False, False, 1, 0)
            sValue = BeforeSubstr(sValue, sRowDelim, True, 1, True, False, False, 0)

        End If

        ' The default is applied before trimming, so a padded default is trimmed too.
        If sValue = "" Then sValue = sDefault

        If bDoTrim Then sValue = Trim(sValue)

        Return sValue

    End Function
    Public Sub WriteTag(ByRef oControlWithTag As Object, ByVal sKey As String, ByVal sValue As String, Optional ByVal sColDelim As String = ":", Optional ByVal sRowDelim As String = "~")
        On Error Resume Next

        If oControlWithTag Is Nothing Then Exit Sub

        If sKey > "" Then

            Dim sSolitaryValue As String
            Dim sCombinedValue As String
            Dim sCleanValue As String
            Dim sType As String
            Dim iPos As Integer

            sType = TypeName(oControlWithTag)

            ' Hidden inputs keep the settings in their value; every other control keeps them in
            ' Tag.
            If sType = "HtmlInputHidden" Then

                sCleanValue = oControlWithTag.value

            Else

                sCleanValue = oControlWithTag.Tag

            End If

            ' The row delimiter is prefixed here too, so a key at the very start of the text is
            ' found the same way as later keys.
            If (sRowDelim & sCleanValue) Like ("*" + sRowDelim + sKey + sColDelim + "*") Then

                iPos = InStr(sRowDelim & sCleanValue, sRowDelim & sKey & sColDelim)
                sSolitaryValue = AfterSubstr(Mid(sCleanValue, iPos), sKey & sColDelim, True, 1, False, True, 1, 0)
                sSolitaryValue = BeforeSubstr(sSolitaryValue, sRowDelim, True, 1, True, False, True, 0)
                If Right(sSolitaryValue, 1) = "~" Then
                    'assume it goes at the end.
                    sCombinedValue = sKey & sColDelim & sValue & "~"
                Else
                    sCombinedValue = sKey & sColDelim & sValue
                End If
                sCleanValue = Left(sCleanValue, iPos - 1) & Replace(Mid(sCleanValue, iPos), sSolitaryValue, sCombinedValue, 1, 1)

            Else

                ' A new key is appended, with a row delimiter only when text already exists. For
                ' example, "" becomes "a:1", and "a:1" with key "b" and value "2" becomes
                ' "a:1~b:2".
                sCleanValue = sCleanValue & IIf(sCleanValue > "", sRowDelim, "") & sKey & sColDelim & sValue

            End If

            If sType = "HtmlInputHidden" Then

                oControlWithTag.value = sCleanValue

            Else

                oControlWithTag.Tag = sCleanValue

            End If

        End If

    End Sub
    Public Sub EnableControls(ByVal bValue As Boolean, ByVal ParamArray oCtrs() As Object)

        'enables all specified controls based on the class

        On Error Resume Next

        Dim oControl As Object
        Dim sClass As String

        For Each oControl In oCtrs
            sClass = TypeName(oControl)
            Select Case sClass
                Case "TextBox"
                    oControl.Enabled = bValue
                Case "ComboBox", "ListBox"
                    oControl.Enabled = bValue
                Case "CheckBox", "OptionButton"
                    oControl.Enabled = bValue
                ' TDBGrid is left unchanged; every other class, including unknown ones, gets
                ' Enabled set.
                Case "TDBGrid"
                Case "Button"
                    oControl.Enabled = bValue
                Case Else
                    oControl.Enabled = bValue
            End Select
        Next

    End Sub
    Public Sub EmptyFormControls(ByVal frmForm)

        'sets form elements to default values
        On Error Resume Next

        Dim oCtrThis
        Dim sControlClass As String

        ' Only the form's direct Controls collection is visited, so controls nested inside
        ' containers are not cleared.
        For Each oCtrThis In frmForm.Controls

            sControlClass = TypeName(oCtrThis)
            Select Case sControlClass
                Case "TextBox"
                    oCtrThis.text = ""
                Case "ComboBox", "ListBox"
                    ' This removes the items themselves, not just the selection.
                    oCtrThis.Items.Clear() ' do note that this is not used at present
                Case "CheckBox", "OptionButton"
                    oCtrThis.checked = False
                Case "Button"
                Case Else

            End Select

        Next

    End Sub
    Public Sub SplitIntoVariables(ByVal sLine As String, ByVal sDelim As String, ByRef oVariable1 As Object, Optional ByRef oVariable2 As Object = Nothing, Optional ByRef oVariable3 As Object = Nothing, Optional ByRef oVariable4 As Object = Nothing, Optional ByRef oVariable5 As Object = Nothing)
        'splits apart a line into up to five constituent
        'variables.  Must be at least one variable

        Dim iCounter As Integer
        Dim asElements() As String

        ' An empty line splits into one empty element, so oVariable1 becomes "".
        asElements = Split(sLine, sDelim)

        For iCounter = 0 To UBound(asElements)
            If iCounter = 0 Then
                oVariable1 = asElements(iCounter)
            ElseIf iCounter = 1 Then
                ' Elements after the fifth are ignored.
                oVariable2 = asElements(iCounter)
            ElseIf iCounter = 2 Then
                oVariable3 = asElements(iCounter)
            ElseIf iCounter = 3 Then
                oVariable4 = asElements(iCounter)
            ElseIf iCounter = 4 Then
                oVariable5 = asElements(iCounter)
            End If
        Next
    End Sub
    Public Sub ParseLeftTopWidthHeight(ByVal sLine As String, ByRef iLeft_out As Integer, ByRef iTop_out As Integer, ByRef iWidth_out As Integer, ByRef iHeight_out As Integer)
        'this reads from a line presuming four elements Left, Top, Width and Height
        On Error Resume Next

        ' Outputs are reset first to -1, which PositionControl leaves unchanged, so missing fields,
        ' and values that CInt cannot convert, read as -1. For example, "*10,20" gives 10, 20, -1, -1.
        iLeft_out = -1 : iTop_out = -1 : iWidth_out = -1 : iHeight_out = -1
        If Trim(sLine) = "" Then Return

        If Not IsNumeric(Left(sLine, 1)) Then
            'remove  non-numerics ( -, *  etc) from left
            sLine = RemoveStartNonNumbers(sLine)
        End If

        Dim asElements() As String

        asElements = Split(sLine, ",")
        If UBound(asElements) >= 0 Then
            iLeft_out = CInt(asElements(0))
        End If
        If UBound(asElements) >= 1 Then
            iTop_out = CInt(asElements(1))
        End If

        If UBound(asElements) >= 2 Then
            iWidth_out = CInt(asElements(2))
        End If
        If UBound(asElements) >= 3 Then
            iHeight_out = CInt(asElements(3))
        End If


    End Sub
    Public Sub PositionControl(ByRef oControl As Object, Optional ByVal iLeft As Integer = -1, Optional ByVal iTop As Integer = -1, Optional ByRef iWidth As Integer = -1, Optional ByVal iHeight As Integer = -1, Optional ByVal sByLine As String = "", Optional ByVal iDefaultLeft As Integer = -1, Optional ByVal iDefaultTop As Integer = -1, Optional ByVal bUseControlProperty As Boolean = False, Optional ByVal bDoConvertTwipsToPixels As Boolean = False)

        'can supply sByLine and dimensions contained within that string if cannot supply each dimension ( from file for example); this now acceptes asterisks ahead of the dimension specification, in which case it ignores these characters ( so now this replaces PositionControlFromSourceData as well)
        'for some reason this procedure really needs to be called with the Control and the Y coordinate

        If sByLine > "" Then ParseLeftTopWidthHeight(sByLine, iLeft, iTop, iWidth, iHeight)

        Dim bWasDefault As Boolean

        ' This is decided before any twips conversion, because the conversion would change the -1
        ' markers.
        If iLeft = -1 And iTop = -1 Then bWasDefault = True ' we will use this to leave it at the defaults

        If bDoConvertTwipsToPixels Then

            If iLeft <> -1 Then iLeft = ConvertTwipsToPixels(iLeft)
            If iTop <> -1 Then iTop = ConvertTwipsToPixels(iTop)
            If iWidth <> -1 Then iWidth = ConvertTwipsToPixels(iWidth)
            If iHeight <> -1 Then iHeight = ConvertTwipsToPixels(iHeight)

        End If

        If bUseControlProperty Then

            If iLeft <> -1 Then oControl.ControlLeft = iLeft
            If iTop <> -1 Then oControl.ControlTop = iTop
            If iWidth <> -1 Then oControl.ControlWidth = iWidth
            If iHeight <> -1 Then oControl.ControlHeight = iHeight

        Else

            If iLeft <> -1 Then oControl.Left = iLeft
            If iTop <> -1 Then oControl.Top = iTop
            If iWidth <> -1 Then oControl.Width = iWidth
            If iHeight <> -1 Then oControl.Height = iHeight

        End If


        ' When both left and top were -1, the default coordinates are written unless they are
        ' themselves -1.
        If bWasDefault Then

            If bUseControlProperty Then
                If iDefaultLeft <> -1 Then oControl.ControlLeft = iDefaultLeft
                If iDefaultTop <> -1 Then oControl.ControlTop = iDefaultTop
            Else
                If iDefaultLeft <> -1 Then oControl.Left = iDefaultLeft
                If iDefaultTop <> -1 Then oControl.Top = iDefaultTop
            End If


        End If

    End Sub
    Public Sub SetText(ByVal oControl As Object, ByVal sText As String)
        On Error Resume Next

        If oControl Is Nothing Then Exit Sub
        If oControl.text <> sText Then oControl.text = sText

    End Sub
    Public Function GetControlValue(ByRef oControl As Object, Optional ByRef sTypeName_out As String = "") As Object

        ' since this is called by generic loops etc, it is imperative we enclode everything in its response.  otherwise we are having exceptions
        On Error Resume Next

        If oControl Is Nothing Then Return Nothing
        Dim sTypeName As String
        Dim vOut As Object = Nothing
        Dim sDelim As String

        sTypeName = TypeName(oControl)
        Select Case sTypeName

            Case "TextBox", "ComboBox", "TDBGrid", "Column", "DropDownList"
                vOut = oControl.text
            Case "CheckBox"
                vOut = CStr(oControl.Checked)

            Case "DTPicker"
                'this control can be storing a boolean: empty or not
                If ReadTag(oControl, "WhiteCoverVisible") = "1" Then
                    vOut = Nothing
                Else
                    vOut = oControl.Value
                End If
                'this is a date/blank control
            Case "ListBox"
                ' Trimming is off so a delimiter such as ", " keeps its spaces; an empty delimiter
                ' falls back to ", ".
                sDelim = ReadTag(oControl, "MultipleCheckDelim", "", ":", "~", "", False)
                Debug.Assert(sDelim > "")
                If TypeOf oControl Is System.Web.UI.WebControls.CheckBoxList Then
                    Dim mls As System.Web.UI.WebControls.CheckBoxList = oControl
                    vOut = MList.GetChecked(mls, IIf(sDelim > "", sDelim, ", "), "")
                    oControl = mls
                Else
                    vOut = oControl.SelectedValue
                End If
            Case "MyBox"   'this demands the ones with the value property are put here
                vOut = oControl.Value
            Case "MyGrid"
                vOut = oControl.MainGrid.text
                'treat these differently
            Case "Nothing"
                'do nothing
            Case Else
                vOut = oControl.Value

        End Select

        ' DBNull is returned as "" so callers can compare the result as text.
        If IsDBNull(vOut) Then vOut = ""
        sTypeName_out = sTypeName

        Return vOut

    End Function

End Module
