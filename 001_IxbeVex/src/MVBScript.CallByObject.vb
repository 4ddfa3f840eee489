' Runs procedure calls named in script text against a live object, and rewrites code lines by
' putting recordset values in place of a variable's mentions. MyCallByNameByObject normalises up
' to six arguments by unquoting, converting numbers and looking up vb constants. It handles
' MsgBox, InputBox, IsNull and Len itself and sends any other name to CallByName as a method. If
' that call raises an error, it tries MyCallByNameStandardVbaFunction.
' ReplaceAllMentionsOfRecordsetVariableInCodeLine reads each mention's value through
' ReadRecordsetProperty with the caller's dicVarsTable and splices it back as DoSurroundOrNot
' formats it. Both run under On Error Resume Next, so errors from the helpers they call do not
' propagate out of them.
Partial Public Module MVBScript

  Public Function MyCallByNameByObject(oObject As Object, sProcedure As String, lCallType As Integer, vArgs As Object) _
    As Object
'''' Purpose : MyCallByName with oObject
    Dim sErrDescription As String
    Dim lArgsUBound As Integer
    Dim vArg0 As Object

    On Error Resume Next
    ' A missing object or empty procedure name returns Nothing without calling anything.
    If oObject Is Nothing Or sProcedure = "" Then Exit Function

    If IsArray(vArgs) Then
      lArgsUBound = UBound(vArgs)
    Else
      ' A scalar vArgs is kept in vArg0 for the built-ins handled below, but with the upper bound
      ' at -1 the generic CallByName branch passes it no arguments.
      lArgsUBound = -1
      vArg0 = vArgs
    End If

    Dim vArg1, vArg2, vArg3, vArg4, vArg5 As Object
    If lArgsUBound >= 0 Then
      vArg0 = vArgs(0)
      ' Each argument goes through the same steps: quoted text is unquoted, numeric text becomes a
      ' number, and anything else becomes a string.
      If IsInQuotes(vArg0, False, False) Then
        vArg0 = RemoveQuotes(vArg0, False, False)
      Else
        If IsNumeric(vArg0) Then
          vArg0 = MyCNumeric(vArg0, 0)
        Else
          vArg0 = CStr(vArg0)
        End If
      End If

      ' Names such as "vbYesNo" or "vbCrLf" match this pattern and are replaced by
      ' EvalVbConstant's result; numbers never match.
      If vArg0 Like "vb[A-Z][A-Za-z]*" Then
        vArg0 = EvalVbConstant(vArg0)
      End If
    End If


    If lArgsUBound >= 1 Then
      vArg1 = vArgs(1)
      If IsInQuotes(vArg1, False, False) Then
        vArg1 = RemoveQuotes(vArg1, False, False)
      Else
        If IsNumeric(vArg1) Then
          vArg1 = MyCNumeric(vArg1, 0)
        Else
          vArg1 = CStr(vArg1)
        End If
      End If

      If vArg1 Like "vb[A-Z][A-Za-z]*" Then
        vArg1 = EvalVbConstant(vArg1)
      End If
    End If


    If lArgsUBound >= 2 Then
      vArg2 = vArgs(2)
      If IsInQuotes(vArg2, False, False) Then
        vArg2 = RemoveQuotes(vArg2, False, False)
      Else
        If IsNumeric(vArg2) Then
          vArg2 = MyCNumeric(vArg2, 0)
        Else
          vArg2 = CStr(vArg2)
        End If
      End If

      If vArg2 Like "vb[A-Z][A-Za-z]*" Then
        vArg2 = EvalVbConstant(vArg2)
      ElseIf IsReservedWord(vArg2, False) Then
        vArg2 = MyCallByNameStandardVbaFunction(vArg2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
      End If
    End If


    If lArgsUBound >= 3 Then
      vArg3 = vArgs(3)
      If IsInQuotes(vArg3, False, False) Then
        vArg3 = RemoveQuotes(vArg3, False, False)
      Else
        If IsNumeric(vArg3) Then
          vArg3 = MyCNumeric(vArg3, 0)
        Else
          vArg3 = CStr(vArg3)
        End If
      End If

      If vArg3 Like "vb[A-Z][A-Za-z]*" Then
        vArg3 = EvalVbConstant(vArg3)
      End If
    End If


    If lArgsUBound >= 4 Then
      vArg4 = vArgs(4)
      If IsInQuotes(vArg4, False, False) Then
        vArg4 = RemoveQuotes(vArg4, False, False)
      Else
        If IsNumeric(vArg4) Then
          vArg4 = MyCNumeric(vArg4, 0)
        Else
          vArg4 = CStr(vArg4)
        End If
      End If

      If vArg4 Like "vb[A-Z][A-Za-z]*" Then
        vArg4 = EvalVbConstant(vArg4)
      End If
    End If


    If lArgsUBound >= 5 Then
      vArg5 = vArgs(5)
      If IsInQuotes(vArg5, False, False) Then
        vArg5 = RemoveQuotes(vArg5, False, False)
      Else
        If IsNumeric(vArg5) Then
          vArg5 = MyCNumeric(vArg5, 0)
        Else
          vArg5 = CStr(vArg5)
        End If
      End If

      If vArg5 Like "vb[A-Z][A-Za-z]*" Then
        vArg5 = EvalVbConstant(vArg5)
      End If
    End If


    Dim vResult As Object

    If UCase(sProcedure) = "MSGBOX" Then

      ' MsgBox takes prompt, buttons, title, so ("Hi", "Title", 4) is swapped to ("Hi", 4,
      ' "Title").
      If Not IsNumeric(vArg1) And IsNumeric(vArg2) Then
        Call ExchangeValues(vArg1, vArg2) ' if 2nd arg is numeric, probably arguments are the other way round
      End If

      vResult = MsgBox(vArg0, vArg1, vArg2)

    ElseIf UCase(sProcedure) = "INPUTBOX" Then
      vResult = InputBox(vArg0, vArg1, vArg2)


    ElseIf UCase(sProcedure) = "ISNULL" Then

      ' The result is False when both of the first two arguments are Nothing; otherwise DBNull,
      ' the text "NULL" in any case, or an empty string count as null.
      If Not (IsNothing(vArg0) And IsNothing(vArg1)) Then
        If IsDBNull(vArg0) Then
          vResult = True
        Else
          If UCase(vArg0) = "NULL" Then
            vResult = True
          ElseIf CStr(vArg0) = "" Then
            vResult = True
          Else
            vResult = False
          End If
        End If
      Else
        vResult = False
      End If

    ElseIf UCase(sProcedure) = "LEN" Then

      ' The length is measured after RemoveQuotation, so the quote marks are not counted.
      vResult = Len(RemoveQuotation(vArg0))


    Else

      Err.Clear()
      ' The upper bound picks how many normalised arguments are passed; more than six arguments
      ' falls to the last branch, which passes only the first.
      If lArgsUBound = -1 Then
        vResult = CallByName(oObject, sProcedure, CallType.Method)
      ElseIf lArgsUBound = 0 Then
        vResult = CallByName(oObject, sProcedure, CallType.Method, vArg0)
      ElseIf lArgsUBound = 1 Then
        vResult = CallByName(oObject, sProcedure, CallType.Method, vArg0, vArg1)
      ElseIf lArgsUBound = 2 Then
        vResult = CallByName(oObject, sProcedure, CallType.Method, vArg0, vArg1, vArg2)
      ElseIf lArgsUBound = 3 Then
        vResult = CallByName(oObject, sProcedure, CallType.Method, vArg0, vArg1, vArg2, vArg3)
      ElseIf lArgsUBound = 4 Then
        vResult = CallByName(oObject, sProcedure, CallType.Method, vArg0, vArg1, vArg2, vArg3, vArg4)
      ElseIf lArgsUBound = 5 Then
        vResult = CallByName(oObject, sProcedure, CallType.Method, vArg0, vArg1, vArg2, vArg3, vArg4, vArg5)

      Else
        vResult = CallByName(oObject, sProcedure, CallType.Method, vArg0)
      End If

      ' Err is cleared just before the call, so only an error from the call leads to the fallback
      ' below.
      sErrDescription = Err.Description

      ' The original error text is kept; it is shown only if the standard-function fallback also
      ' sets Err.
      If sErrDescription > "" Then ' try with VBA standard functions
        Debug.Assert(Now.Day = 30)
        vResult = MyCallByNameStandardVbaFunction(sProcedure, vArg0, vArg1, vArg2, vArg3, vArg4, vArg5, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        If Err.Number = 0 Then
          Debug.Assert(True)
        Else
          MsgBox(sErrDescription, MsgBoxStyle.Exclamation, "Procedure call " & sProcedure)
        End If
      End If
    End If

    ' On any failure that is not recovered, vResult is still Nothing and that is what the caller
    ' receives.
    MyCallByNameByObject = vResult

    Debug.Assert(TypeName(vResult) > "")
  End Function

  Public Function ReplaceAllMentionsOfRecordsetVariableInCodeLine( _
        sCodeLine As String, _
        sSpacedLine As String, _
        sVariableName As String, _
        lVariableIn As Integer, _
        ByRef dicVarsTable As Object) _
        As String
    On Error Resume Next
    Dim bDoReplace As Boolean
    Dim lPos As Integer
    Dim lIndex As Integer
    Dim sBefore As String
    Dim sAfter As String
    Dim sPropertyName As String
    Dim vNewValue As Object
    Dim sPartToReplace As String
    Dim sWord As String
    Dim sError As String
    Dim sNewCodeLine As String

    sNewCodeLine = sCodeLine
    lPos = 0

    ' A whole line such as rst(1).Name or rst.Fields("Name") with no spaces is read in one step
    ' and returned without scanning.
    If sCodeLine Like "rst*(*).[A-Z][A-z]*" And Not ContainsSpaces(sCodeLine) Then
      If sVariableName = "" Then sVariableName = GetStartingWord(sCodeLine, "", "", False)

      sNewCodeLine = ReadRecordsetProperty(sCodeLine, dicVarsTable, "", 0, False, True)
      ReplaceAllMentionsOfRecordsetVariableInCodeLine = sNewCodeLine
      Exit Function
    ElseIf sCodeLine Like "rst*.Fields(""[A-Z][A-z]*"")" And Not ContainsSpaces(sCodeLine) Then
      If sVariableName = "" Then sVariableName = GetStartingWord(sCodeLine, "", "", False)

      sNewCodeLine = ReadRecordsetProperty(sCodeLine, dicVarsTable, "", 0, False, True)
      ReplaceAllMentionsOfRecordsetVariableInCodeLine = sNewCodeLine
      Exit Function
    End If

    Do
      ' The search is case-insensitive, and lPos stays at the last match even after the line is
      ' rebuilt, so the next search resumes just after that point.
      lPos = InStr(lPos + 1, sNewCodeLine, sVariableName, vbTextCompare) ' start from next pos, good for speed and avoid infinite loops
      If lPos > 0 Then
        sBefore = "" : sAfter = "" : vNewValue = Nothing : sPropertyName = "" : sPartToReplace = ""
        bDoReplace = False
        ' sAfter begins at the match, so both branches below test what follows the variable name
        ' itself.
        sBefore = Left(sNewCodeLine, lPos - 1)
        sAfter = Mid(sNewCodeLine, lPos)
        ' The text before Value is kept in sWord, so later searches still look for the variable
        ' name.
        If StartsWith(sAfter, sVariableName, False) And sAfter Like sVariableName & "(*).Value*" Then
          sWord = BeforeSubstr(sAfter, "Value", False, 1, True, True, True, 0)
          sAfter = RemoveStartSubstr(sAfter, sWord, False, False)
          vNewValue = ReadRecordsetProperty(sWord, dicVarsTable, "", lIndex, False, True)

          If IsDBNull(vNewValue) Then
            sPropertyName = ""
          Else
            sPropertyName = vNewValue
          End If

          ' Only a lone apostrophe is swapped, e.g. O'Neil becomes O‘Neil; two or more are left as
          ' they are.
          If SubstringCount(sPropertyName, "'", False, Nothing) = 1 Then
            sError = "Single apostrophe in value: " & sPropertyName
            MsgBox(sError, MsgBoxStyle.Exclamation, "ERROR")
            sPropertyName = Replace(sPropertyName, "'", "‘") ' try change it
          End If

          sPropertyName = DoSurroundOrNot(sWord, sPropertyName, sNewCodeLine, sBefore, sAfter, "", "", lIndex, "?", "VBScript")
          bDoReplace = True

        ElseIf sBefore Like "*[!A-zА-я0-9_""']" Or
                          sBefore = "" Then


          Debug.Assert(Not (sAfter Like "*(*).Value*"))
          ' The mention extends to the nearest space or comma, so rst.Name, 5 yields sWord
          ' rst.Name.
          sWord = BeforeNearestSubstr(sAfter, True, {" ", ","})
          sAfter = RemoveStartSubstr(sAfter, sWord, False, False)


          ' The mention must also end at a word boundary, which keeps a longer identifier that
          ' merely contains the name from being read.
          If sAfter Like "[!A-zА-я0-9_""']*" Or
            sAfter = "" Then

            ' A line with no dot anywhere cannot hold a property access, so nothing is read or
            ' replaced.
            If Not Contains(sNewCodeLine, ".", False, 0) Then
              Debug.Assert(True)
            Else
              vNewValue = ReadRecordsetProperty(sWord, dicVarsTable, "", lIndex, False, True)

              If IsDBNull(vNewValue) Then
                sPropertyName = ""
              Else
                sPropertyName = vNewValue
              End If

              bDoReplace = True

              If sPropertyName = "" Or UCase(sPropertyName) = "NULL" Then

                ' An empty value inside a concatenation drops the joins: "a=" & rst.X & " b"
                ' becomes "a= b", and the line is already rebuilt, so no splice follows.
                If EndsWith(sBefore, """ & ", False) And StartsWith(sAfter, " & """, False) Then 'check if param is empty...
                  sNewCodeLine = RemoveEndSubstr(sBefore, """ & ", False, True) &
                                RemoveStartSubstr(sAfter, " & """, False, False)

                  bDoReplace = False

                ElseIf EndsWithMathOperator(Trim(sBefore), "+|-|*|/|^|&", "") Or
                                StartsWithMathOperator(Trim(sAfter), "+|-|*|/|^|&", "") Then
                  bDoReplace = True 'anyway, no need to surround with single quotes
                  sPropertyName = GetEmptyValueByLeftAndRight(sBefore, sAfter, 0)

                ElseIf UCase(sPropertyName) = "NULL" Then
                  bDoReplace = True
                Else
                  bDoReplace = True
                End If
              Else
                bDoReplace = True  ' do replace target parameter value
              End If

              If SubstringCount(sPropertyName, "'", False, Nothing) = 1 Then
                sPropertyName = Replace(sPropertyName, "'", "‘") ' try change all single quotes characters order to get valid SQL
              End If

              ' DoSurroundOrNot decides whether the value gets quotes, based on the word and the
              ' text around it.
              sPropertyName = DoSurroundOrNot(sWord, sPropertyName, sNewCodeLine, sBefore, sAfter, "", "", lIndex, "?", "VBScript")
            End If
          End If
        End If
        If bDoReplace Then
          Dim sFuncType As String
          ' When sBefore is recognised by IsKnownFunction, the line is changed only through
          ' sPartToReplace, never by the splice below.
          If IsKnownFunction(sBefore, sFuncType) Then
            If sPartToReplace > "" Then

              sNewCodeLine = Replace(sNewCodeLine, sPartToReplace, sPropertyName)
            End If
            Select Case sFuncType
              Case "ProgramCommand"
              Case "UdfProcedure"
              Case "VbaFunction"
              Case Else
                Debug.Assert(True)
            End Select
          Else
            ' The value takes the place of the mention, since sAfter has already had sWord removed
            ' from its start.
            sNewCodeLine = sBefore & sPropertyName & sAfter
          End If

        End If
      Else
        Exit Do
      End If
    Loop

    ' If no mention matched or none could be read, the line is returned unchanged.
    ReplaceAllMentionsOfRecordsetVariableInCodeLine = sNewCodeLine
  End Function

End Module
