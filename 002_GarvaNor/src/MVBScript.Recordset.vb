' Reads field values and properties from recordsets kept in a variables dictionary, so that a
' script interpreter can evaluate text expressions such as rst("Cost").Value or rst.Count.
' ReadRecordsetProperty parses the expression and resolves the recordset name through
' dicVarsTable. It checks the entry with RecordsetIsOk and calls FieldExistsInRecordset when a
' field object comes back empty. FieldExistsInRecordset looks a field up by index or by
' case-insensitive name, and hands DataTable objects to FieldExistsInDataTable.
' DoConcatenationInsideParenthesis rewrites " & " concatenations inside the arguments of known
' functions. Every function runs under On Error Resume Next, so a failing statement is skipped
' instead of raising.
#Region "Imports"

Imports System.Data
Imports System.Web.HttpContext
Imports Microsoft.VisualBasic.Compatibility
Imports System.Runtime.InteropServices
Imports System.Web.HttpUtility


#End Region

Partial Public Module MVBScript

    ''' <summary>
    ''' Returns the value or property named by a recordset expression, and reports through the ByRef
    ''' outputs which property was read, the field's type and whether that type is fractional. If
    ''' nothing matches, or the recordset is not usable, the result is left at its default and the
    ''' outputs stay reset.
    ''' </summary>
    Public Function ReadRecordsetProperty(ByVal sRecordsetExp As String, _
                                Optional ByVal dicVarsTable As Object = Nothing, _
                                Optional ByRef sRecordsetProperty_out As String = "", _
                                Optional ByRef lRecordsetFieldType_out As Integer = 0, _
                                Optional ByRef bFractional_out As Boolean = False, _
                                Optional bFractionalCommaToDot As Boolean = True) As Object
        On Error Resume Next

        ' The outputs are cleared first, so an early exit, including the one for an empty
        ' expression, never leaves values from an earlier call.
        sRecordsetProperty_out = ""
        lRecordsetFieldType_out = 0
        bFractional_out = False

        If sRecordsetExp = "" Then GoTo GoTo_Return

        Dim bRecordsetOk As Boolean
        Dim sRstStatus As String
        Dim lRecordsets_cnt As Integer
        Dim oRs_out As Object
        Dim oRs As Object
        Dim sRecordsetName As String
        Dim vIndex As Object
        Dim sFieldName As String
        Dim sMsg As String


        'Evaluate: rstPresupuestoTmp.Fields("Coste Unitario").Value
        'Example: rstPresupuestos.Value
        'Example: rstPresupuestos.Count
        Dim sWsExp As String

        sWsExp = sRecordsetExp

        ' The replacement ignores case, so rst.Fields("X").Value and rst("X").Value are parsed the
        ' same way from here on.
        sWsExp = Replace(sWsExp, ".Fields(", "(", , , CompareMethod.Text)
        ' Only dots outside the parentheses count. For rst("A.B").Value there are 2 dots in all
        ' and 1 inside the quotes, which gives 1.
        lRecordsets_cnt = SubstringCount(sWsExp, ".", False, Nothing)
        If InStr(sWsExp, "(") > 0 Then lRecordsets_cnt = lRecordsets_cnt - SubstringCount(GetContentInParenthesis(sWsExp, "(", ")", False), ".", False, Nothing)

        If ((sWsExp Like "*.Fields(*).*" And lRecordsets_cnt = 2)) Then
            sWsExp = Replace(sWsExp, ".Fields(", "(", , , CompareMethod.Text)
        End If

        sRecordsetName = BeforeNearestSubstr(sWsExp, True, "(", ".")

        ' A bare field reference defaults to its value. For rst("Cost") the count is 0, so the
        ' expression becomes rst("Cost").Value and the count is set to 1.
        If ((sWsExp Like sRecordsetName & "(*)" And lRecordsets_cnt = 0)) Then
            sWsExp = sWsExp & ".Value"
            lRecordsets_cnt = 1
        End If

        ' Field access with exactly one property after the parentheses. The property is the text
        ' after the last dot, cut down to its first word.
        If ((sWsExp Like "*(*).*" And lRecordsets_cnt = 1)) Then
            sRecordsetProperty_out = AfterSubstrRev(sWsExp, ".", False, False, False, -1, 0)
            Debug.Assert(Not ContainsAny(sRecordsetProperty_out, True, ",", " "))
            Debug.Assert(Not Contains(sRecordsetProperty_out, ",", False, 0))
            sRecordsetProperty_out = GetStartingWord(sRecordsetProperty_out, "", "", False)

            ' The index is resolved in order: a number becomes an Integer position, a quoted text
            ' loses its quotes, and a plain word is replaced by its variable's value when
            ' dicVarsTable holds it. Otherwise the word itself is kept as the field name.
            vIndex = GetContentInParenthesis(sWsExp, "(", ")", False)
            If IsNumeric(vIndex) Then
                vIndex = CInt(vIndex)
            Else
                If IsInQuotes(vIndex, True, True) Then
                    vIndex = RemoveQuotation(vIndex)
                Else
                    If dicVarsTable.ContainsKey(vIndex) Then
                        vIndex = dicVarsTable(vIndex)
                    Else
                    End If
                End If
            End If

            '20110713: [] had to be added with recordset fields having dot (.) separators in their names
            If IsInBrackets(vIndex, "[", "]", True) Then
                vIndex = RemoveBrackets(vIndex, "[", "]")
                Debug.Assert(DateAndTime.Day(Now()) = 11)
            End If


            ' RecordsetIsOk shows its own message box when the name is missing or Empty. This
            ' branch then just stops.
            bRecordsetOk = RecordsetIsOk(dicVarsTable, sRecordsetName)
            If bRecordsetOk Then
                oRs_out = dicVarsTable(sRecordsetName).Fields(vIndex)

                '20111201: If you are reading a recordset field value that does not exist you have two posibilities:
                ', they are recordset property that has nothing to do with fields. Ex: .Count
                ' -A recordset field can be said to exist only if it has been declared in the execution of the API (.Script tag), although no value has been assigned to it yet. 
                sFieldName = TypeName(oRs_out)
                ' "Field" means the index matched a real field. Empty or Nothing is handled in the
                ' Else branch below.
                If sFieldName = "Field" Then

                    ' 20110209 added handling for binary property .Value for data base (ADODB.Field) field objects
                    If sRecordsetProperty_out = "Value" Then
                        '20120520: Handles situations where you are reading a value from an EOF recordset
                        'Example: download confirmation SQL SP
                        On Error Resume Next
                        oRs = dicVarsTable(sRecordsetName)
                        ' On BOF or EOF there is no current row, so the value is not read and the
                        ' result stays at its default. The field type is still read after this
                        ' check.
                        If oRs.BOF Or oRs.EOF Then
                            Debug.Assert(DateAndTime.Day(Now()) = 25)
                        Else
                            ReadRecordsetProperty = oRs(vIndex).Value
                        End If
                        lRecordsetFieldType_out = dicVarsTable(sRecordsetName).Fields(vIndex).Type
                    Else
                        ' Any other property, for example Name or Type, is read from the Field
                        ' object with a late-bound property get.
                        ReadRecordsetProperty = CallByName(oRs_out, sRecordsetProperty_out, vbGet)
                        lRecordsetFieldType_out = oRs_out.Type
                    End If
                    bFractional_out = FractionalNumericFieldType(lRecordsetFieldType_out)
                    If bFractional_out Then
                        ' A non-empty fractional value is turned into text and passed through
                        ' ReplaceCommaToDot. After this the result is a String, not a number.
                        If bFractionalCommaToDot Then
                            Debug.Assert(Not Contains(GetValid(ReadRecordsetProperty, "", False), ",", False, 0))
                            sRstStatus = GetValid(ReadRecordsetProperty, "", False)
                            If sRstStatus > "" Then ReadRecordsetProperty = ReplaceCommaToDot(sRstStatus)
                        End If
                    End If

                    sMsg = Err.Description

                Else
                    If sFieldName = "Empty" Or sFieldName = "Nothing" Then
                        Debug.Assert(DateAndTime.Day(Now()) = 20)
                        ' The warning appears only when the field is really absent, and it
                        ' includes the recordset name, the index and the full expression so that
                        ' the script can be corrected.
                        If Not FieldExistsInRecordset(dicVarsTable(sRecordsetName), vIndex) Then
                            sWsExp = "VBScript Interpreter"
                            sMsg = "In the recordset " & sRecordsetName & " " & "missing field" & " " & vIndex & vbCr & _
                                   "Expression" & ": " & sRecordsetExp & vbCr & _
                                                        "Check Your VBScript code."
                            MsgBox(sMsg, MsgBoxStyle.Exclamation, "")
                        End If
                        sRstStatus = "ERROR"
                    Else

                    End If
                End If
            Else
                sRstStatus = "ERROR"
                GoTo GoTo_Return
            End If
        ElseIf ((sWsExp Like "*.*")) Then
            ' Recordset-level property with no field, for example rstPresupuestos.Count, read
            ' directly from the recordset object.
            If lRecordsets_cnt = 1 Then

                sRecordsetProperty_out = AfterSubstrRev(sWsExp, ".", False, False, False, -1, 0)
                oRs_out = dicVarsTable(sRecordsetName)
                ReadRecordsetProperty = CallByName(oRs_out, sRecordsetProperty_out, vbGet)
            ElseIf lRecordsets_cnt > 1 Then

                ' Two or more properties in one expression. The first word after the first dot is
                ' read, and its value is substituted into the expression text.
                sRecordsetProperty_out = GetStartingWord(AfterSubstr(sWsExp, ".", False, 1, False, False, 1, 0), "", "", False)

                oRs = dicVarsTable(sRecordsetName)
                Debug.Assert(TypeName(oRs) = "Recordset")
                ReadRecordsetProperty = CallByName(oRs, sRecordsetProperty_out, vbGet)
                sWsExp = Replace(sWsExp, sRecordsetName & "." & sRecordsetProperty_out, ReadRecordsetProperty)
                ' A second occurrence is substituted once more. For "rst.RecordCount >
                ' rst.PageSize", the text first becomes "10 > rst.PageSize" and then "10 > 25".
                ' Any third reference is left as it is.
                If Contains(sWsExp, sRecordsetName & ".", False, 0) Then
                    sRecordsetProperty_out = GetStartingWord(AfterSubstr(sWsExp, sRecordsetName & ".", False, 1, False, False, 1, 0), "", "", False)
                    ReadRecordsetProperty = CallByName(oRs, sRecordsetProperty_out, vbGet)
                    sWsExp = Replace(sWsExp, sRecordsetName & "." & sRecordsetProperty_out, ReadRecordsetProperty)
                End If
                ' In this case the result is the rewritten expression text, not a single property
                ' value.
                ReadRecordsetProperty = sWsExp

            Else
                GoTo GoTo_Return
            End If
        Else
            GoTo GoTo_Return
        End If

GoTo_Return:

    End Function
    ''' <summary>
    ''' True when the name is a key of dicVarsTable and its value is anything other than Empty.
    ''' Every other type counts as usable, not only Recordset. A missing or Empty entry returns
    ''' False and, by default, shows a message box.
    ''' </summary>
    Public Function RecordsetIsOk(ByVal dicVarsTable As Object, ByVal sRecordsetName As String, Optional ByVal bShowErrorMessage As Boolean = True) As Boolean
        On Error Resume Next

        Dim sMsg As String
        Dim sVariableType As String

        If dicVarsTable.ContainsKey(sRecordsetName) Then
            sVariableType = TypeName(dicVarsTable(sRecordsetName))
            Select Case sVariableType
                Case "Empty"
                Case "Recordset"
                    RecordsetIsOk = True
                Case Else
                    RecordsetIsOk = True
            End Select
        Else
        End If

        If Not RecordsetIsOk Then
            If bShowErrorMessage Then
                sMsg = "Variable" & " " & sRecordsetName & " " & "has not been created."
                MsgBox(sMsg, MsgBoxStyle.Exclamation, "ERROR")
            End If
        End If

    End Function
    ''' <summary>
    ''' Reports whether a field exists, and returns its type in lFieldType_out.
    ''' </summary>
    Public Function FieldExistsInRecordset( _
                                                    ByVal rstA As Object, ByVal sField As String, _
                                                    Optional ByRef lFieldType_out As Integer = 0, _
                                                        Optional ByRef sFieldsLine_out As String = "", _
                                        Optional ByVal bFieldCanBeIndex As Boolean = True) As Boolean
        On Error Resume Next
        Dim i As Integer
        Dim sField_LCase As String
        Dim sType As String

        lFieldType_out = 0
        sFieldsLine_out = ""
        ' An empty field name or a Nothing object returns False with the outputs cleared.
        If ((sField = "") Or (rstA Is Nothing)) Then GoTo GoTo_Return

        sType = TypeName(rstA)
        Select Case sType
            Case "Recordset"
                ' State 1 is ADO's open state. A closed recordset reports False.
                If rstA.State = 1 Then
                    sField_LCase = LCase(sField)
                    ' A numeric name is treated as a zero-based position when bFieldCanBeIndex
                    ' allows it. With 3 fields, "2" exists and "3" does not.
                    If IsNumeric(sField_LCase) And bFieldCanBeIndex Then
                        If CLng(sField_LCase) < rstA.Fields.Count Then
                            FieldExistsInRecordset = True
                            lFieldType_out = rstA(CInt(sField_LCase)).Type
                        End If
                    Else
                        ' The match ignores case. The names checked before a match are collected,
                        ' separated by ";". Looking for "cost" among Id, Name, Cost returns True
                        ' with "Id;Name". When nothing matches, the list holds every field name.
                        For i = 0 To rstA.Fields.Count - 1
                            If LCase(rstA(i).Name) = sField_LCase Then
                                FieldExistsInRecordset = True
                                lFieldType_out = rstA(i).Type
                                Exit For
                            Else
                                sFieldsLine_out = IIf(sFieldsLine_out > "", sFieldsLine_out & ";", "") & rstA(i).Name
                            End If
                        Next i
                    End If

                End If
            ' A DataTable is checked by FieldExistsInDataTable. Any other type falls through and
            ' returns False.
            Case "DataTable"
                FieldExistsInRecordset = FieldExistsInDataTable(rstA, sField, lFieldType_out, "")

            Case Else

        End Select

GoTo_Return:
        Exit Function

    End Function


    'AVOID Public if possible.
    Private Function DoConcatenationInsideParenthesis(ByVal sExpression As String, ByRef dicVarsTable As Object) As String

        On Error Resume Next
        Dim sWsExp As String
        Dim iPosIn As Integer, iPosOut As Integer, iEndFunction As Integer
        Dim sLeft As String, sFunction As String, sParameters As String, sRight As String
        Dim sActual As String, sKey As String
        Dim sParams As Object
        Dim bIsKnown As Boolean

        sWsExp = sExpression
        iPosIn = 0
        Do
            ' Each "(" is visited from left to right. sLeft stays unchanged when the text is
            ' rebuilt, so iPosIn still points at the same "(" and the next search starts after it.
            iPosIn = InStr(iPosIn + 1, sWsExp, "(")

            If ((iPosIn > 0)) Then
                iPosOut = 0
                sLeft = ""
                sParameters = ""
                sRight = ""
                sFunction = ""
                sActual = ""
                bIsKnown = False
                ' If a "(" has no matching ")", the loop ends and the text is returned as
                ' rewritten so far.
                iPosOut = GetClosingParenthesisIn(sWsExp, iPosIn, "(", ")")
                If iPosOut > 0 Then
                    ' sLeft ends with the "(" and sRight starts with the ")", so joining them with
                    ' new parameters keeps the parentheses.
                    sLeft = Left(sWsExp, iPosIn)
                    sParameters = Mid(sWsExp, iPosIn + 1, iPosOut - iPosIn - 1)
                    sRight = Mid(sWsExp, iPosOut)

                    ' Arguments that hold nested parentheses are skipped for now. The next search
                    ' finds the inner "(", so the innermost calls are rewritten first.
                    If ContainsAny(sParameters, True, "(", ")") Then
                        Debug.Assert(True)
                        Continue Do
                    End If
                    If Contains(sParameters, " & ", False, iEndFunction) Then

                        ' The function name is the word just before the "(". Only the kind
                        ' "VbaFunction" from IsKnownFunction allows a rewrite; a reserved word or
                        ' an unknown name is left unchanged.
                        sFunction = GetEndingWord(RemoveEndSubstr(sLeft, "(", False, True), "", "", "")

                        If sFunction > "" Then
                            If IsKnownFunction(sFunction, sKey) Then

                                Select Case sKey
                                    Case "VbaFunction"
                                        bIsKnown = True
                                    Case "ReservedWord"
                                        bIsKnown = False
                                    Case Else

                                End Select

                                If bIsKnown Then
                                    ' Adjacent quoted literals are merged: Left('ab' & 'cd', 2)
                                    ' becomes Left('abcd', 2) before the arguments are parsed.
                                    If Contains(sParameters, "' & '", False, 0) Then
                                        sParameters = Replace(sParameters, "' & '", "")
                                    End If

                                    ' The arguments are parsed with access to dicVarsTable and
                                    ' rejoined with ", ", and this replaces the original text
                                    ' between the parentheses.
                                    sParams = ParseParamsIntoArray(sParameters, dicVarsTable)
                                    sActual = Join(sParams, ", ")

                                    Debug.Assert(sParameters = sActual Or DateAndTime.Day(Now()) = 28)

                                    sWsExp = sLeft & sActual & sRight

                                End If
                            Else
                                'missed functions: Replace, DateDiff, DatePart, TypeName
                            End If
                        End If
                    End If

                Else
                    Exit Do
                End If
            Else
                Exit Do
            End If

        Loop

        Return sWsExp

    End Function

End Module
