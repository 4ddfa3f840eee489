' Applies conditional styling rules to data rows. The rule text is a '~'-separated list, and
' ParseColorizeRoolLine splits each rule on '|' into field, operator, value, property, colour and
' colour field. For a row, each rule whose test passes sets a colour or bold font. DoColorize
' styles a DataGrid item or one of its cells directly, while DoColorizeForTD turns the rules into
' a CSS style string for a DataRow. Both look the rule's field up in the '~'-separated list
' sFieldsLine to get the name and index passed to GridRecordMeetParams.
Imports System.Web.UI.WebControls


Public Module MColorize


    ''' <summary>
    ''' Rules run in list order, so when several match, a later rule overwrites the colour an
    ''' earlier one set on the same item or cell. Bold is only ever switched on, never off.
    ''' </summary>
    Public Sub DoColorize(ByVal sColorize As String, ByVal sFieldsLine As String, ByVal e As DataGridItemEventArgs)

        Dim sRools() As String
        Dim lIDX As Integer
        Dim lColor As System.Drawing.Color
        Dim sField_r As String, sOp_r As String, sValue_r As String, sProperty_r As String, sColor_r As String, sColorField_r As String

        Dim sField As String, sFieldFoe As String

        Dim lFieldIDX As Integer, lFieldForIDX As Integer
        Dim bMEET As Boolean


        ' A null or empty rule string compares as not greater than "", so the item is left
        ' untouched.
        If sColorize > "" Then

            sRools = Split(sColorize, "~")

            For lIDX = 0 To UBound(sRools)

                sField_r = ""
                sOp_r = ""
                sValue_r = ""
                sProperty_r = ""
                sColor_r = ""
                sColorField_r = ""
                lColor = Nothing

                If sRools(lIDX) > "" Then

                    ParseColorizeRoolLine(sRools(lIDX), sField_r, sOp_r, sValue_r, sProperty_r, sColor_r, sColorField_r)

                    If sField_r > "" Then

                        If sFieldsLine > "" Then

                            ' The list is wrapped in '~' so the first and last entries match the
                            ' same '~name|' pattern as the middle ones. A field absent from the
                            ' list gives an empty result, and the check below then skips the rule.
                            sField = AfterAndBeforeSubstr("~" & sFieldsLine & "~", "~" & sField_r & "|", "~", True, False, False, False, 1, "")

                            ' Val yields 0 for missing or non-numeric text, so such an entry gives
                            ' index 0 instead of raising an error.
                            lFieldIDX = CInt(Val(AfterAndBeforeSubstr(sField, "|", "|", True, False, False, True, 1, "")))

                            sField = (BeforeSubstr(sField, "|", False, 1, True, True, False, 0))

                            If sField > "" Then


                                ' Only when GridRecordMeetParams reports a match, using the rule's
                                ' operator and value on this field, does any styling happen.
                                bMEET = GridRecordMeetParams(e.Item, CInt(lFieldIDX), sField_r, sField, sOp_r, sValue_r, True)

                                If bMEET Then

                                    ' FromWin32 reads the number as a Windows COLORREF with red in
                                    ' the low byte. For example, 255 gives red, 65280 green and
                                    ' 16711680 blue, while an empty colour part gives Val 0,
                                    ' black.
                                    lColor = System.Drawing.ColorTranslator.FromWin32(CInt(Val(sColor_r)))

                                    If sProperty_r = "BackColor" Then

                                        e.Item.BackColor = lColor

                                    ElseIf sProperty_r = "ForeColor" Then

                                        e.Item.ForeColor = lColor

                                    ElseIf sProperty_r = "FontBold" Then

                                        e.Item.Font.Bold = True

                                    ElseIf sProperty_r Like ("Field*") Then

                                        ' The target cell comes from sColorField_r, which
                                        ' ParseColorizeRoolLine defaults to the tested field, so a
                                        ' rule without a colour-field part styles the very cell it
                                        ' checks.
                                        sFieldFoe = AfterAndBeforeSubstr("~" & sFieldsLine & "~", "~" & sColorField_r & "|", "~", True, False, False, False, 1, "")

                                        lFieldForIDX = CInt(Val(AfterAndBeforeSubstr(sFieldFoe, "|", "|", True, False, False, True, 1, "")))

                                        If sProperty_r = "FieldBackColor" Then

                                            e.Item.Cells(lFieldForIDX).BackColor = lColor

                                        ElseIf sProperty_r = "FieldForeColor" Then

                                            e.Item.Cells(lFieldForIDX).ForeColor = lColor

                                        ElseIf sProperty_r = "FieldFontBold" Then

                                            e.Item.Cells(lFieldForIDX).Font.Bold = True

                                        End If

                                    Else

                                        Debug.Assert(True)

                                    End If

                                End If


                            End If

                        End If

                    End If

                End If

            Next

        End If

    End Sub

    ''' <summary>
    ''' Only one style is returned because each matching rule replaces sFldColor, so the last
    ''' matching rule wins. An empty string means no rule matched.
    ''' </summary>
    Public Function DoColorizeForTD(ByVal sColorize As String, ByVal sFieldsLine As String, ByVal drRow As DataRow) As String

        Dim sRools() As String
        Dim lIDX As Integer
        Dim lColor As System.Drawing.Color
        Dim sField_r As String, sOp_r As String, sValue_r As String, sProperty_r As String, sColor_r As String, sColorField_r As String

        Dim sField As String

        Dim lFieldIDX As Integer
        Dim bMEET As Boolean

        Dim sFldColor As String = ""

        If sColorize > "" Then

            sRools = Split(sColorize, "~")

            For lIDX = 0 To UBound(sRools)

                sField_r = ""
                sOp_r = ""
                sValue_r = ""
                sProperty_r = ""
                sColor_r = ""
                sColorField_r = ""
                lColor = Nothing

                If sRools(lIDX) > "" Then

                    ParseColorizeRoolLine(sRools(lIDX), sField_r, sOp_r, sValue_r, sProperty_r, sColor_r, sColorField_r)

                    If sField_r > "" Then

                        If sFieldsLine > "" Then

                            sField = AfterAndBeforeSubstr("~" & sFieldsLine & "~", "~" & sField_r & "|", "~", True, False, False, False, 1, "")

                            lFieldIDX = CInt(Val(AfterAndBeforeSubstr(sField, "|", "|", True, False, False, True, 1, "")))

                            sField = (BeforeSubstr(sField, "|", False, 1, True, True, False, 0))

                            If sField > "" Then


                                bMEET = GridRecordMeetParams(drRow, CInt(lFieldIDX), sField_r, sField, sOp_r, sValue_r, True)

                                If bMEET Then
                                    lColor = System.Drawing.ColorTranslator.FromWin32(CInt(Val(sColor_r)))

                                    If sProperty_r = "BackColor" Then

                                        ' With colour 255 this yields "background-color:
                                        ' rgb(255,0,0)", with no trailing semicolon, ready to be
                                        ' placed in a style attribute.
                                        sFldColor = "background-color: rgb(" & lColor.R & "," & lColor.G & "," & lColor.B & ")"

                                    ElseIf sProperty_r = "ForeColor" Then

                                        sFldColor = "color: rgb(" & lColor.R & "," & lColor.G & "," & lColor.B & ")"

                                    ElseIf sProperty_r = "FontBold" Then

                                        sFldColor = "font-weight: bold"

                                    ElseIf sProperty_r Like ("Field*") Then

                                        ' Per-cell properties have no single-style equivalent
                                        ' here, so these rules leave sFldColor as it was.
                                        Debug.Assert(True)

                                    Else


                                    End If

                                End If


                            End If

                        End If

                    End If

                End If

            Next

        End If

        Return sFldColor

    End Function

    ''' <summary>
    ''' The outputs are cleared first, so under On Error Resume Next any part whose index lies
    ''' beyond the split array stays empty instead of keeping the caller's value.
    ''' </summary>
    Private Sub ParseColorizeRoolLine(ByVal sLine As String, ByRef sField_out As String, ByRef sOp_out As String, ByRef sValue_out As String, ByRef sProperty_out As String, ByRef sColor_out As String, ByRef sColorField_out As String)

        On Error Resume Next

        sField_out = ""
        sOp_out = ""
        sValue_out = ""
        sProperty_out = ""
        sColor_out = ""
        sColorField_out = ""

        If Trim(sLine) = "" Then Exit Sub

        Dim ss() As String

        ss = Split(sLine, "|")

        sField_out = ss(enColorizeRoolPartsSRV.enField)
        sOp_out = ss(enColorizeRoolPartsSRV.enOperator)
        sValue_out = ss(enColorizeRoolPartsSRV.enValue)
        ' IIf evaluates both branches. When the property part is missing, the whole statement is
        ' skipped and the property stays empty, which the check below turns into BackColor. A part
        ' that is present but empty becomes ForeColor instead.
        sProperty_out = IIf(ss(enColorizeRoolPartsSRV.enObj_Property) = "", "ForeColor", ss(enColorizeRoolPartsSRV.enObj_Property))

        ' Any property outside this list, such as a misspelling, is coerced to BackColor. Picture
        ' passes through, but neither caller styles it.
        If Not EqualsAny(sProperty_out,
                         "BackColor",
                         "ForeColor",
                         "FontBold",
                         "FieldBackColor",
                         "FieldForeColor",
                         "FieldFontBold",
                         "Picture") Then

            sProperty_out = "BackColor"

        End If

        ' The colour and colour-field parts are optional, so their indexes are checked against the
        ' array bound before they are read.
        If UBound(ss) >= enColorizeRoolPartsSRV.enColor Then

            sColor_out = ss(enColorizeRoolPartsSRV.enColor)

        End If

        If UBound(ss) >= enColorizeRoolPartsSRV.enColorField Then

            sColorField_out = ss(enColorizeRoolPartsSRV.enColorField)

        End If

        If sColorField_out = "" Then sColorField_out = sField_out


    End Sub

End Module
