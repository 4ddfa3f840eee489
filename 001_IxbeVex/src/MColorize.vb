''' <summary>
''' Applies conditional formatting rules to grid rows, either by setting the properties of a
''' DataGrid item or by building a CSS style string for a DataRow. A rule string holds rules
''' separated by "~", and each rule holds "field|op|value|property|color|colorfield", which
''' ParseColorizeRoolLine splits. Each field is looked up in a "~"-separated field list to get its
''' data and column index, and GridRecordMeetParams decides whether the rule matches. Rules run in
''' order, so a later matching rule overwrites any property an earlier one set.
''' </summary>
Public Module MColorize
  Public Sub DoColorize(ByVal sColorize As String, ByVal sFieldsLine As String, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs)
    If sColorize > "" Then
      Dim sRool_arr() As String = Split(sColorize, "~")
      For i = 0 To UBound(sRool_arr)
        Dim sField As String = ""
        Dim sOp As String = ""
        Dim sValue As String = ""
        Dim sProperty As String = ""
        Dim sColor As String = ""
        Dim sColorField As String = ""

        Dim Color As Drawing.Color
        Dim sRoolLine As String = sRool_arr(i)
        ' Empty entries, such as those from a doubled or trailing "~", are skipped.
        If sRoolLine > "" Then
          ParseColorizeRoolLine(sRoolLine, sField, sOp, sValue, sProperty, sColor, sColorField)
          If sField > "" And sFieldsLine > "" Then
            ' Wrapping the list in "~" lets the first and last entries match the same "~name|"
            ' marker as the middle ones.
            Dim sFieldData As String = AfterAndBeforeSubstr("~" & sFieldsLine & "~", "~" & sField & "|", "~")
            ' Val returns 0 for text that is not a number, so an entry without an index targets
            ' column 0.
            Dim iField As Integer = Val(AfterAndBeforeSubstr(sFieldData, "|", "|"))
            sFieldData = BeforeSubstr(sFieldData, "|")
            ' A rule whose field yields no data is ignored.
            If sFieldData > "" Then

              Dim bRes As Boolean = GridRecordMeetParams(e.Item, iField, sField, sFieldData, sOp, sValue, True)
              If bRes = True Then
                ' FromWin32 reads the number as 0x00BBGGRR, so "255" gives red (R=255, G=0, B=0),
                ' and a missing color gives Val("") = 0, which is black.
                Color = Drawing.ColorTranslator.FromWin32(Val(sColor))
                If sProperty = "BackColor" Then
                  e.Item.BackColor = Color
                ElseIf sProperty = "ForeColor" Then
                  e.Item.ForeColor = Color
                ElseIf sProperty = "FontBold" Then
                  e.Item.Font.Bold = True
                ElseIf sProperty Like "Field*" Then
                  ' The target column is looked up the same way as the tested field, and the
                  ' parser defaults it to that field.
                  Dim sColorFieldData As String = AfterAndBeforeSubstr("~" & sFieldsLine & "~", "~" & sColorField & "|", "~") 'Get column data
                  Dim iColorField As Integer = Val(AfterAndBeforeSubstr(sColorFieldData, "|", "|"))
                  If sProperty = "FieldBackColor" Then
                    e.Item.Cells(iColorField).BackColor = Color
                  ElseIf sProperty = "FieldForeColor" Then
                    e.Item.Cells(iColorField).ForeColor = Color
                  ElseIf sProperty = "FieldFontBold" Then
                    e.Item.Cells(iColorField).Font.Bold = True
                  End If
                Else
                  Debug.Assert(True)
                End If
              End If 'Rool meets params
            End If
          End If 'Rool parsed ok

        End If
      Next
    End If
  End Sub
  Public Function DoColorizeForTD(ByVal sColorize As String, ByVal sFieldsLine As String, ByVal drRow As System.Data.DataRow) As String
    Dim sAns As String = ""
    If sColorize > "" Then
      Dim sRool_arr() As String = Split(sColorize, "~")
      For i = 0 To UBound(sRool_arr)
        Dim sField As String = ""
        Dim sOp As String = ""
        Dim sValue As String = ""
        Dim sProperty As String = ""
        Dim sColor As String = ""
        Dim sColorField As String = ""

        Dim Color As Drawing.Color
        Dim sRoolLine As String = sRool_arr(i)
        If sRoolLine > "" Then
          ParseColorizeRoolLine(sRoolLine, sField, sOp, sValue, sProperty, sColor, sColorField)
          If sField > "" And sFieldsLine > "" Then

            Dim sFieldData As String = AfterAndBeforeSubstr("~" & sFieldsLine & "~", "~" & sField & "|", "~")
            Dim iField As Integer = Val(AfterAndBeforeSubstr(sFieldData, "|", "|"))
            sFieldData = BeforeSubstr(sFieldData, "|")
            If sFieldData > "" Then
              Dim bRes As Boolean = GridRecordMeetParams(drRow, iField, sField, sFieldData, sOp, sValue, True)
              If bRes = True Then
                Color = Drawing.ColorTranslator.FromWin32(Val(sColor))
                ' sAns is replaced rather than appended, so only the last matching rule's style is
                ' returned.
                If sProperty = "BackColor" Then
                  sAns = "background-color: rgb(" & Color.R & "," & Color.G & "," & Color.B & ")"
                ElseIf sProperty = "ForeColor" Then
                  sAns = "color: rgb(" & Color.R & "," & Color.G & "," & Color.B & ")"
                ElseIf sProperty = "FontBold" Then
                  sAns = "font-weight: bold"
                ElseIf sProperty Like "Field*" Then
                  ' Per-cell properties produce no style here.
                  Debug.Assert(True)
                End If
              End If 'Rool meets params
            End If
          End If 'Rool parsed ok

        End If
      Next
    End If
    Return sAns
  End Function

  Private Sub ParseColorizeRoolLine(ByVal sLine As String, ByRef sField_out As String, ByRef sOp_out As String, _
                                    ByRef sValue_out As String, ByRef sProperty_out As String, ByRef sColor_out As String, ByRef sColorField_out As String)
    ' Rules with fewer parts raise index errors that are skipped, so the outputs those parts would
    ' fill stay empty.
    On Error Resume Next
    sField_out = ""
    sOp_out = ""
    sValue_out = ""
    sProperty_out = ""
    sColor_out = ""
    sColorField_out = ""

    If Trim(sLine) = "" Then Exit Sub
    Dim sRool_arr() As String = Split(sLine, "|")
    sField_out = sRool_arr(0)
    sOp_out = sRool_arr(1)
    sValue_out = sRool_arr(2)
    ' An empty fourth part means ForeColor, but a missing fourth part leaves "" and becomes
    ' BackColor below, as does any unknown name.
    sProperty_out = IIf(sRool_arr(3) = "", "ForeColor", sRool_arr(3))
    If Not EqualsAny(sProperty_out, "BackColor", "ForeColor", "FontBold", "FieldBackColor", "FieldForeColor", "FieldFontBold", "Picture") Then
      sProperty_out = "BackColor"
    End If
    If UBound(sRool_arr) >= 4 Then sColor_out = sRool_arr(4)
    If UBound(sRool_arr) >= 5 Then sColorField_out = sRool_arr(5)
    If sColorField_out = "" Then sColorField_out = sField_out
  End Sub

End Module
