''' <summary>
''' Reads and writes key-value settings stored in a control's Tag (or a hidden input's value), and
''' enables, clears, positions and reads the values of late-bound controls. Tags hold pairs such as
''' "a:1~b:2", joined by a column delimiter and a row delimiter. PositionControl uses
''' ParseLeftTopWidthHeight for comma-separated layout strings, with -1 meaning "leave unchanged".
''' GetControlValue reads per-type settings from tags through ReadTag. Most routines use On Error
''' Resume Next, so a member that is missing or fails is skipped rather than raising an error.
''' </summary>
Public Module MControlsAndObjects
#Region "Tag Functions"
    Public Function ReadTag(oControlWithTag As Object, ByVal sKey As String, Optional sDefault As String = "",
                            Optional sColDelim As String = ":", Optional sRowDelim As String = "~",
                            Optional sTag As String = "", Optional bDoTrim As Boolean = True) As String
        ' Errors are ignored, so a failed Tag read leaves sTag empty and the result falls back to
        ' sDefault.
        On Error Resume Next
        If oControlWithTag Is Nothing And sTag = "" Then Return ""

        Dim sType As String
        ReadTag = ""

        sType = TypeName(oControlWithTag)

        ' A String argument is taken as the tag text itself rather than as a control.
        If sType = "String" Then
            sTag = oControlWithTag
        Else

        End If

        ' A non-empty sTag passed by the caller overrides the object's own Tag; a DataTable's Tag
        ' is never read.
        If sTag = "" Then
            If sType = "DataTable" Then
                Debug.Assert(True)
            Else
                sTag = oControlWithTag.Tag
            End If
        End If

        If sTag > "" Then
            ' Prefixing the row delimiter lets the first pair match the same
            ' delimiter-key-delimiter pattern as later pairs.
            ReadTag = AfterSubstr(sRowDelim & sTag, sRowDelim & sKey & sColDelim, True, 1, False, False, 1, 0)
            ReadTag = BeforeSubstr(ReadTag, sRowDelim, True, 1, True, False, False, 0)
        End If

        ' An empty stored value is treated like a missing key, so both return sDefault; trimming
        ' comes afterwards and also applies to the default.
        If ReadTag = "" Then ReadTag = sDefault

        If bDoTrim Then ReadTag = Trim(ReadTag)
    End Function

    Public Sub WriteTag(ByRef oControlWithTag As Object, ByVal sKey As String, ByVal sValue As String,
                        Optional sColDelim As String = ":", Optional sRowDelim As String = "~")
        Dim sTag As String
        Dim sNewValue As String
        Dim sOldValue As String
        Dim sType As String

        On Error Resume Next
        If oControlWithTag Is Nothing Then Exit Sub

        If sKey > "" Then
            sType = TypeName(oControlWithTag)
            ' Hidden HTML inputs keep their pairs in the value property instead of Tag, and are
            ' written back the same way below.
            If sType = "HtmlInputHidden" Then
                sTag = oControlWithTag.value
            Else
                sTag = oControlWithTag.Tag
            End If

            ' Worked case: with tag "a:1" and key "b", "~a:1" does not match "*~b:*", so the pair
            ' is appended and the tag becomes "a:1~b:2". With key "a" it matches and the existing
            ' pair is replaced.
            If sRowDelim & sTag Like "*" & sRowDelim & sKey & sColDelim & "*" Then
                sOldValue = AfterSubstr(sRowDelim & sTag, sRowDelim & sKey & sColDelim, True, 1, False, False, 1, 0)
                sOldValue = sKey & sColDelim & BeforeSubstr(sOldValue, sRowDelim, True, 1, True, False, True, 0)
                If Right(sOldValue, 1) = "~" Then
                    sNewValue = sKey & sColDelim & sValue & "~"
                Else
                    sNewValue = sKey & sColDelim & sValue
                End If
                ' The row delimiter is added before replacing so the first pair can match, then
                ' Mid strips that added delimiter off again. Replace changes every matching
                ' occurrence.
                sTag = Mid(Replace(sRowDelim & sTag, sRowDelim & sOldValue, sRowDelim & sNewValue), Len(sRowDelim) + 1)
            Else
                ' The row delimiter is inserted only between pairs, so an empty tag gets no
                ' leading delimiter.
                sTag = sTag & IIf(sTag > "", sRowDelim, "") & sKey & sColDelim & sValue
            End If
            If sType = "HtmlInputHidden" Then
                oControlWithTag.value = sTag
            Else
                oControlWithTag.Tag = sTag
            End If
        End If
    End Sub
#End Region

#Region "Control Functions"
    Public Sub EnableControls(ByVal bValue As Boolean, ParamArray oCtrs() As Object)
        Dim oCtr As Object
        Dim sType As String

        ' Objects without an Enabled property are skipped silently because errors are ignored.
        On Error Resume Next
        For Each oCtr In oCtrs
            sType = TypeName(oCtr)

            Select Case sType
                Case "TextBox"
                    oCtr.Enabled = bValue

                Case "ComboBox", "ListBox"
                    oCtr.Enabled = bValue

                Case "CheckBox", "OptionButton"
                    oCtr.Enabled = bValue

                ' TDBGrid controls are left as they are; every other type gets Enabled set.
                Case "TDBGrid"

                Case "Button"
                    oCtr.Enabled = bValue

                Case Else
                    oCtr.Enabled = bValue

            End Select
        Next oCtr
    End Sub

    Public Sub EmptyFormControls(ByVal frmForm As Object)
        Dim bEnabled As Boolean
        Dim oCtr As Object
        Dim sType As String

        On Error Resume Next
        bEnabled = False
        ' Text boxes are blanked, combo and list boxes lose all their items (not just the
        ' selection), and check and option buttons are unchecked. Other control types are
        ' untouched.
        For Each oCtr In frmForm.Controls
            sType = TypeName(oCtr)

            Select Case sType
                Case "TextBox"
                    oCtr.text = ""

                Case "ComboBox", "ListBox"
                    oCtr.Items.Clear()

                Case "CheckBox", "OptionButton"
                    oCtr.checked = False

                Case "Button"

                Case Else

            End Select
        Next oCtr
    End Sub
#End Region
    Public Sub SplitIntoVariables(ByVal sLine As String, ByVal sDelim As String,
                                  ByRef oVariable1 As Object, Optional ByRef oVariable2 As Object = Nothing,
                                  Optional ByRef oVariable3 As Object = Nothing, Optional ByRef oVariable4 As Object = Nothing,
                                  Optional ByRef oVariable5 As Object = Nothing)
        Dim iLoop As Integer
        Dim asPieces() As String

        asPieces = Split(sLine, sDelim)
        ' Variables with no matching piece are not assigned, so they keep whatever value the
        ' caller passed in.
        For iLoop = 0 To UBound(asPieces)
            If iLoop = 0 Then
                oVariable1 = asPieces(iLoop)

            ElseIf iLoop = 1 Then
                ' Pieces past the fifth are dropped.
                oVariable2 = asPieces(iLoop)

            ElseIf iLoop = 2 Then
                oVariable3 = asPieces(iLoop)

            ElseIf iLoop = 3 Then
                oVariable4 = asPieces(iLoop)

            ElseIf iLoop = 4 Then
                oVariable5 = asPieces(iLoop)

            End If
        Next iLoop
    End Sub

    Public Sub ParseLeftTopWidthHeight(ByVal sLine As String,
                                       ByRef iLeft_out As Integer, ByRef iTop_out As Integer,
                                       ByRef iWidth_out As Integer, ByRef iHeight_out As Integer)
        Dim asValues() As String

        On Error Resume Next
        ' Outputs start at -1, which PositionControl leaves unchanged, so parts that are missing
        ' or fail conversion stay -1. For example, "10,20,300" gives 10, 20, 300, -1.
        iLeft_out = -1
        iTop_out = -1
        iWidth_out = -1
        iHeight_out = -1

        If Trim(sLine) = "" Then Exit Sub
        If IsNumeric(Left(sLine, 1)) = False Then
            sLine = RemoveStartNonNumbers(sLine)
        End If
        asValues = Split(sLine, ",")
        ' Each assignment converts text to Integer implicitly; a failed conversion is skipped by
        ' On Error Resume Next.
        If UBound(asValues) >= 0 Then iLeft_out = asValues(0)
        If UBound(asValues) >= 1 Then iTop_out = asValues(1)
        If UBound(asValues) >= 2 Then iWidth_out = asValues(2)
        If UBound(asValues) >= 3 Then iHeight_out = asValues(3)
    End Sub

    Public Sub PositionControl(ByRef oControl As Object, Optional ByVal iLeft As Integer = -1, Optional ByVal iTop As Integer = -1,
                               Optional ByRef iWidth As Integer = -1, Optional ByVal iHeight As Integer = -1,
                               Optional ByVal sByLine As String = "",
                               Optional ByVal iDefaultLeft As Integer = -1, Optional ByVal iDefaultTop As Integer = -1,
                               Optional bUseControlProperty As Boolean = False, Optional bDoConvertTwipsToPixels As Boolean = False)
        Dim bSetToDefault As Boolean

        ' Parts missing from sByLine come back as -1, so they are skipped.
        If sByLine > "" Then ParseLeftTopWidthHeight(sByLine, iLeft, iTop, iWidth, iHeight)

        ' sByLine takes precedence, then iLeft&iTop, then def

        If iLeft = -1 And iTop = -1 Then bSetToDefault = True

        ' Only values that were set are converted. The default positions applied below are written
        ' as given, without conversion.
        If bDoConvertTwipsToPixels Then
            If iLeft <> -1 Then iLeft = MConvert.ConvertTwipsToPixels(iLeft)
            If iTop <> -1 Then iTop = MConvert.ConvertTwipsToPixels(iTop)
            If iWidth <> -1 Then iWidth = MConvert.ConvertTwipsToPixels(iWidth)
            If iHeight <> -1 Then iHeight = MConvert.ConvertTwipsToPixels(iHeight)
        End If

        ' Some wrappers expose their geometry as ControlLeft/ControlTop/etc. instead of
        ' Left/Top/etc., and the flag chooses between them.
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
        ' Defaults are used only when both left and top ended up -1. For example, no sByLine,
        ' iLeft and iTop omitted, and iDefaultLeft 100 gives Left = 100, while width and height
        ' are still applied if given.
        If bSetToDefault Then
            If bUseControlProperty Then
                If iDefaultLeft <> -1 Then oControl.ControlLeft = iDefaultLeft
                If iDefaultTop <> -1 Then oControl.ControlTop = iDefaultTop
            Else
                If iDefaultLeft <> -1 Then oControl.Left = iDefaultLeft
                If iDefaultTop <> -1 Then oControl.Top = iDefaultTop
            End If
        End If
    End Sub

    Public Sub SetText(oControl As Object, sText As String)
        On Error Resume Next
        If oControl Is Nothing Then Return

        ' The text is assigned only when it differs, so an unchanged value is not reassigned.
        If oControl.text <> sText Then
            oControl.text = sText
        End If
    End Sub

    Public Function GetControlValue(ByRef oControl As Object, Optional ByRef sTypeName_out As String = "") As Object
        Dim sType As String
        Dim sChecked As String
        Dim sDelim As String

        On Error Resume Next
        ' Returning early here leaves sTypeName_out as the caller passed it.
        If oControl Is Nothing Then Return Nothing

        sType = TypeName(oControl)

        Select Case sType
            Case "TextBox", "ComboBox", "TDBGrid", "Column", "DropDownList"
                GetControlValue = oControl.text
            Case "CheckBox"
                GetControlValue = CStr(oControl.Checked)
            Case "DTPicker"
                ' A DTPicker whose tag has WhiteCoverVisible set to "1" is reported as having no
                ' value.
                If ReadTag(oControl, "WhiteCoverVisible") = "1" Then
                    GetControlValue = Nothing
                Else
                    GetControlValue = oControl.Value
                End If
            Case "ListBox"
                ' bDoTrim is False so a delimiter such as ", " keeps its spaces.
                sDelim = ReadTag(oControl, "MultipleCheckDelim", , , , , False)
                Debug.Assert(sDelim > "")
                ' When no delimiter is found in the tag, checked items are joined with ", ".
                If TypeOf oControl Is System.Web.UI.WebControls.CheckBoxList Then sChecked = GetChecked(oControl, IIf(sDelim > "", sDelim, ", "), "") Else sChecked = oControl.SelectedValue
                GetControlValue = sChecked
            Case "MyBox"
                GetControlValue = oControl.Value
            Case "MyGrid"
                GetControlValue = oControl.MainGrid.text
            ' The type name "Nothing" falls through, so the function returns Nothing.
            Case "Nothing" 'use as placeholder
            Case Else
                GetControlValue = oControl.Value
        End Select

        ' Database nulls are turned into an empty string so callers get text rather than DBNull.
        If IsDBNull(GetControlValue) Then GetControlValue = ""

        sTypeName_out = sType
    End Function

End Module
