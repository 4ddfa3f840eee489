' Evaluates the text to the right of an equals sign in a script line and returns the resulting
' value as an Object. It tries a fixed order of recognisers: literal Nothing, dialog calls,
' recordset fields, Replace/Split/Format, Mid and MOD, variable lookups, concatenation, known
' functions, math expressions, quoted literals, dotted member access and finally generic function
' calls. The first recogniser that matches produces the result. Variable values are read from the
' shared m_dicVarsTable, so earlier statements must already have stored them. Branches that record
' the result's type name in sSeptorType hand it back through sResultTypeName_out at ExitPoint.
#Region "Imports"
Imports IxbeVex
#End Region

Partial Public Class CVBScript

#Region "Methods"

  ''' <summary>
  ''' bStartsWithSet decides how ParseCodeLineAndCall and the generic calls are invoked, oObject
  ''' overrides the target object for member calls, and bKnownVariableBeforeEqual only clears the
  ''' flag forwarded to ReadRecordsetProperty.
  ''' </summary>
  Private Function ParseAfterEqual( _
    ByVal sAfterEqual As String, _
    Optional ByVal bStartsWithSet As Boolean = False, _
    Optional ByVal oObject As Object = Nothing, _
    Optional ByVal bKnownVariableBeforeEqual As Boolean = False, _
    Optional ByRef sResultTypeName_out As String = "") As Object

    ' With errors resumed, a failing step such as a missing key, a bad CallByName or Mod on
    ' non-numeric text is skipped, and the function returns whatever had been assigned before,
    ' often Nothing.
    On Error Resume Next

    ' Cleared first so a caller never sees a type name left over from an earlier call.
    sResultTypeName_out = ""

    Dim sParams As String
    Dim vParams As Object

    Dim sValue As String = ""

    ' sSeptor keeps the value "," throughout this method, so the evaluation block further down
    ' always takes its comma branch.
    Dim sSeptor As String = ","

    Dim bCombinationFound As Boolean
    Dim bIsNumericFieldType As Boolean
    Dim bNextIsEmpty As Boolean

    Dim bIsSql As Boolean
    Dim bIsString As Boolean

    Dim bIsExpression As String

    ' Forwarded to every ReadRecordsetProperty call below; it is True unless the caller says the
    ' variable on the left is already known.
    Dim bOneVariableIsVisitor As Boolean = True

    If bKnownVariableBeforeEqual Then
      bOneVariableIsVisitor = False
    End If

    sAfterEqual = Replace(sAfterEqual, "' & '", "") ' для случаев, когда между кавычек очевидно был пробел или точка, а программа просто сняла кавычки по краям и поставила конкатенацию
    bIsSql = IxbeVex.MSql.IsSqlCommand(sAfterEqual)
    bIsExpression = MNumbers.MyAbs(IxbeVex.MSql.IsExpression(sAfterEqual))

    Dim bOpenCloseParenthesisSafe As Boolean
    Dim nOpenParenthesisCount As Integer
    Dim nCloseParenthesisCount As Integer

    Dim sSeptorType As String
    Dim sFormat As String

    Dim sOperator As String
    Dim sFunctionType As String
    Dim sMathOperator As String
    Dim sExpressionOperator As String

    Dim nCallType As Integer

    Dim nPos As Integer

    Dim c As Integer
    Dim nLastParam As Integer

    Dim sTemp As String

    Dim sLeft As String
    Dim sRight As String

    ' The counts come back by reference; the open-parenthesis count later limits the Mid shortcut
    ' to text with exactly one opening parenthesis.
    bOpenCloseParenthesisSafe = MStrings.OpenCloseParenthesisEqual(sAfterEqual, nOpenParenthesisCount, nCloseParenthesisCount)

    ' UCase makes the check case-insensitive, so "nothing" also yields Nothing.
    If UCase(sAfterEqual) = "NOTHING" Then
      ParseAfterEqual = Nothing
    ElseIf StartsWithAny(sAfterEqual, "MsgBox(", "MsgBox (") Then
      Dim vMsgBoxParams As String

      Dim sPrompt As String
      Dim nButtons As Integer
      Dim sTitle As String

      ' The argument list inside the parentheses is split into prompt, buttons and title, with
      ' variable names resolved from m_dicVarsTable.
      vMsgBoxParams = GetContentInParenthesis(sAfterEqual)

      ParseMsgBoxParameters(vMsgBoxParams, sPrompt, nButtons, sTitle, , m_dicVarsTable)

      ' The dialog is really shown, and the code of the button the user pressed becomes the value.
      ParseAfterEqual = MsgBox(sPrompt, nButtons, sTitle)

    ElseIf StartsWithAny(sAfterEqual, "InputBox(") Then
      Dim vInputBoxParams As String

      Dim sPrompt As String
      Dim sTitle As String
      Dim sDefault As String

      vInputBoxParams = GetContentInParenthesis(sAfterEqual)

      ParseInputBoxParameters(vInputBoxParams, sPrompt, sTitle, sDefault, , m_dicVarsTable)

      ' The text the user typed becomes the value; the VB InputBox returns an empty string on
      ' Cancel.
      ParseAfterEqual = InputBox(sPrompt, sTitle, sDefault)
    ElseIf sAfterEqual Like "rst*(*).[A-Z][A-z]*" And Not ContainsSpaces(sAfterEqual) Then
      ParseAfterEqual = ReadRecordsetProperty(sAfterEqual, m_dicVarsTable, , , , bOneVariableIsVisitor)

      ' The type name is passed back to the caller through sResultTypeName_out.
      sSeptorType = TypeName(ParseAfterEqual)
    ElseIf UCase(sAfterEqual) Like "REPLACE(*)" Then
      Dim sReplaceParams As String

      ' Mid from position 9 skips the 8 characters of "Replace(", and the closing parenthesis is
      ' removed. For example, Replace(s, "a", "b") leaves s, "a", "b".
      sReplaceParams = MStrings.RemoveEndSubstr(Mid(sAfterEqual, 9), ")")

      ' Quoted content is masked with X in a copy of the text, and MySplitEx receives that copy
      ' together with the original, so commas inside literals are kept apart from separator
      ' commas.
      sTemp = IxbeVex.MSql.ReplaceContentInDblQuotesWithChars(sReplaceParams, True, "X")

      vParams = MArraysAndCollections.MySplitEx(sReplaceParams, ",", True, False, """", sTemp)

      nLastParam = UBound(vParams)

      ' An argument that is a variable name is replaced by the variable's value. A quoted literal
      ' loses its quotes, and any other text, such as a number, stays as it is.
      For c = 0 To UBound(vParams)
        sTemp = vParams(c)

        If m_dicVarsTable.ContainsKey(sTemp) Then
          vParams(c) = m_dicVarsTable(sTemp)
        Else
          If MStrings.IsInQuotesOrInApostrophes(sTemp, True) Then
            vParams(c) = MStrings.RemoveQuotes(vParams(c))
          End If
        End If
      Next

      ' nLastParam is the highest index, so 3 to 6 arguments map onto Replace's expression, find,
      ' replacement, start, count and compare. With fewer or more arguments nothing is assigned
      ' and the result stays Nothing.
      If nLastParam = 2 Then
        ParseAfterEqual = Replace(vParams(0), vParams(1), vParams(2))
      ElseIf nLastParam = 3 Then
        ParseAfterEqual = Replace(vParams(0), vParams(1), vParams(2), vParams(3))
      ElseIf nLastParam = 4 Then
        ParseAfterEqual = Replace(vParams(0), vParams(1), vParams(2), vParams(3), vParams(4))
      ElseIf nLastParam = 5 Then
        ParseAfterEqual = Replace(vParams(0), vParams(1), vParams(2), vParams(3), vParams(4), CType(vParams(5), CompareMethod))
      End If

    ElseIf UCase(sAfterEqual) Like "SPLIT(*)" Then
      ' DoSplitCommand returns an array; the assertion accepts -1 so that an empty array also
      ' passes.
      ParseAfterEqual = DoSplitCommand(sAfterEqual)

      Debug.Assert(UBound(ParseAfterEqual) >= -1)

    ElseIf UCase(sAfterEqual) Like "FORMAT(*)" Then
      Dim sExpression As String

      ' Mid from position 8 skips "Format(", and the trailing parenthesis is removed.
      sParams = MStrings.RemoveEndSubstr(Mid(sAfterEqual, 8), ")")

      sValue = IxbeVex.MSql.ReplaceContentInDblQuotesWithChars(sParams, True, "X")

      ' InStrRev on the masked copy finds the last comma outside quotes. Text before it goes to
      ' sFormat and is the value argument, and text after it is the pattern. For example, Format(d
      ' + 1, "dd.mm.yyyy") gives "d + 1" and the quoted pattern.
      nPos = InStrRev(sValue, ",")

      sFormat = Trim(Left(sParams, nPos - 1))
      sExpression = Trim(Mid(sParams, nPos + 1))

      ' When the value part is an expression, its variables are substituted and CDb.ExecExpression
      ' evaluates it with a DateTime hint. The result is then rejoined with the pattern and split
      ' back into two parts.
      If IxbeVex.MSql.IsExpression(sFormat) Then
        sFormat = FindAndReplaceVariablesWithValues(sFormat, m_dicVarsTable, "1", False)

        sParams = CDb.ExecExpression(sFormat, , , , , , , , "0", "DateTime") & ", " & sExpression

        ' Splitting on ", " gives more than two parts if the evaluated value itself contains ", ",
        ' and that case falls to the generic MyCallByName call further down.
        vParams = Split(sParams, ", ")
      Else
        vParams = MArraysAndCollections.MySplitEx(sParams, ", ", True, False, """", sValue)
      End If

      nLastParam = UBound(vParams)

      Debug.Assert(nLastParam = 1)

      ' Each part is resolved in turn: variable names through ReadValue, recordset field text
      ' through ReadRecordsetProperty, and finally any surrounding quotes are removed.
      For c = 0 To UBound(vParams)
        sTemp = vParams(c)

        If m_dicVarsTable.ContainsKey(sTemp) Then
          sTemp = ReadValue(sTemp, m_dicVarsTable)
        ElseIf sTemp Like "rst*(*).[A-Z][A-z]*" Then
          sTemp = ReadRecordsetProperty(sTemp, m_dicVarsTable, , , , bOneVariableIsVisitor)
        End If

        If MStrings.IsInQuotesOrInApostrophes(sTemp, False) Then
          sTemp = MStrings.RemoveQuotes(sTemp)
        End If

        vParams(c) = sTemp
      Next

      ' With exactly two parts, the value is converted with MyCDate and formatted with the
      ' pattern; any other count is handed to MyCallByName as a generic Format call.
      If UBound(vParams) = 1 Then
        ParseAfterEqual = Format(MNumbers.MyCDate(vParams(0)), MStrings.RemoveQuotes(vParams(1)))
      Else
        ParseAfterEqual = MyCallByName("Format", 1, vParams, sAfterEqual)
      End If

    Else
      ' ExecuteSQL(...) only sets the flag here and then continues through the general parsing
      ' below.
      If StartsWith(sAfterEqual, "ExecuteSQL(") And EndsWith(sAfterEqual, ")") Then
        bIsSql = True

      ElseIf StartsWith(sAfterEqual, "Mid(") And EndsWith(sAfterEqual, ")") And nOpenParenthesisCount = 1 Then
        Dim sMidParams As String

        Dim nStart As Integer
        Dim nCount As Integer

        sMidParams = MStrings.GetContentInParenthesis(sAfterEqual)

        ParseMidParameters(sMidParams, sValue, nStart, nCount, , m_dicVarsTable)

        ' When nCount is not positive, the two-argument Mid returns the rest of the string. For
        ' example, with s = "abcdef" and start 3 the result is "cdef".
        If nCount > 0 Then
          ParseAfterEqual = Mid(sValue, nStart, nCount)
        Else
          ParseAfterEqual = Mid(sValue, nStart)
        End If

        GoTo ExitPoint
      End If

      ' A MOD inside parentheses is computed first and written back into the text, and parsing
      ' then continues. For example, "(7 MOD 3) + 1" becomes "(1) + 1".
      If UCase(sAfterEqual) Like "*(* MOD *)*" Then
        Dim sMod As String

        Dim sResult As String

        sMod = MStrings.GetContentInParenthesis(sAfterEqual)

        If UCase(sMod) Like "* MOD *" Then
          sLeft = Trim(BeforeSubstr(sMod, " MOD "))
          sRight = Trim(AfterSubstr(sMod, " MOD "))

          If m_dicVarsTable.ContainsKey(sLeft) Then
            sLeft = ReadValue(sLeft, m_dicVarsTable)
          End If

          If m_dicVarsTable.ContainsKey(sRight) Then
            sRight = ReadValue(sRight, m_dicVarsTable)
          End If

          ' Mod is applied to two strings, which VB converts to numbers implicitly; the operands
          ' are variable values or literal numbers.
          sResult = sLeft Mod sRight

          sAfterEqual = Replace(sAfterEqual, sMod, sResult)
        End If
      ElseIf UCase(sAfterEqual) Like "* MOD *" Then
        sLeft = Trim(BeforeSubstr(sAfterEqual, " MOD "))
        sRight = Trim(AfterSubstr(sAfterEqual, " MOD "))

        If m_dicVarsTable.ContainsKey(sLeft) Then
          sLeft = m_dicVarsTable(sLeft)
        End If

        If m_dicVarsTable.ContainsKey(sRight) Then
          sRight = m_dicVarsTable(sRight)
        End If

        ParseAfterEqual = sLeft Mod sRight

        GoTo ExitPoint
      End If

      ' When the whole text is a variable name, the stored value is returned through ReadValue.
      If m_dicVarsTable.ContainsKey(sAfterEqual) Then
        ParseAfterEqual = ReadValue(sAfterEqual, m_dicVarsTable)
      ElseIf m_dicVarsTable.ContainsKey(BeforeParenthesis(sAfterEqual)) And sAfterEqual Like "*(#*)" Then
        Dim sName As String
        Dim sIndex As String

        sName = BeforeParenthesis(sAfterEqual)
        sIndex = MStrings.GetContentInParenthesis(sAfterEqual)

        ParseAfterEqual = m_dicVarsTable(sName)(sIndex)
      Else
        ' Simple concatenations are collapsed first; only text that still contains & after that
        ' can be treated as a string expression.
        If ContainsPure(sAfterEqual, "&") Then
          sAfterEqual = TryRemoveSimpleConcatenations(sAfterEqual)
        End If

        If ContainsPure(sAfterEqual, "&") Then
          If Contains(sAfterEqual, """") Then
            ' The text counts as a string concatenation only if it still has &, contains a double
            ' quote, has none of ' . , ( ), and starts or ends with a double quote.
            If Not ContainsAny(sAfterEqual, True, "'", ".", ",", "(", ")") Then
              If StartsWith(sAfterEqual, """") Then
                bIsString = True
              ElseIf EndsWith(sAfterEqual, """") Then
                bIsString = True
              Else
                Debug.Assert(Day(Now) = 6)
                bIsString = False
              End If
            End If
          End If
        End If

        If bIsString Then
          ParseAfterEqual = sAfterEqual
          ' ConsiderConcatenationCombinations joins the parts using variable values and sets
          ' bCombinationFound when it has resolved the concatenation.
          ParseAfterEqual = ConsiderConcatenationCombinations(sAfterEqual, m_dicVarsTable, bCombinationFound)

          sSeptorType = TypeName(ParseAfterEqual)

          ' bCombinationFound means the concatenation was fully resolved, so no further parsing is done.
          If bCombinationFound Then
            GoTo ExitPoint
          End If
        End If

        ' ContainsPure returns the position of the plus sign in nPos. Two apostrophe-quoted parts
        ' joined by + are merged, so 'ab' + 'cd' becomes 'abcd': the trimmed left side loses its
        ' closing apostrophe and the right side loses its opening one.
        If ContainsPure(sAfterEqual, "+", , nPos) Then
          sLeft = Left(sAfterEqual, nPos - 1)
          sRight = Mid(sAfterEqual, nPos + 1)

          If StartsWith(sAfterEqual, "'") And EndsWith(sAfterEqual, "'") Then
            If EndsWith(Trim(sLeft), "'") And StartsWith(Trim(sRight), "'") Then
              sAfterEqual = RemoveEndSubstr(Trim(sLeft), "'") & RemoveStartSubstr(Trim(sRight), "'")
            End If
          End If
        End If

        ' sValue is a masked copy in which quoted content is X. The structural tests below use it
        ' so that operators or dots inside literals are ignored.
        sValue = IxbeVex.MSql.ReplaceContentInDblQuotesWithChars(sAfterEqual, False, "X", True)

        bIsNumericFieldType = ContainsMathOperator(sValue, sOperator)

        ' This matches a quoted literal followed by " & " and exactly one more token, as in
        ' "Total: " & nSum. When that last token is a variable, the substituted text is returned.
        If sValue Like "X*X & *" And SubstringCount(sValue, "&") = 1 Then
          If m_dicVarsTable.ContainsKey(AfterSubstrRev(sValue, " ")) Then
            sParams = sAfterEqual

            sParams = FindAndReplaceVariablesWithValues(sParams, m_dicVarsTable, "", True)

            ParseAfterEqual = sParams

            sSeptorType = TypeName(ParseAfterEqual)

            GoTo ExitPoint
          End If
        End If

        ' The name before the first parenthesis is looked up as a known function, and the whole
        ' line goes to ParseCodeLineAndCall. bStartsWithSet decides whether the extra False
        ' argument is passed.
        If IsKnownFunction(BeforeSubstr(sAfterEqual, "("), sFunctionType) Then
          sParams = sAfterEqual

          If bStartsWithSet Then
            ParseAfterEqual = ParseCodeLineAndCall(sParams, True, m_dicVarsTable)
          Else
            Debug.Assert(Not sParams Like "*Mid(s, 7, 4) & * & Mid(s, 4, 2) & * & Left(s, 2)")

            ParseAfterEqual = ParseCodeLineAndCall(sParams, True, m_dicVarsTable, , False)
          End If
        ElseIf IxbeVex.MSql.IsExpression(sValue) And IxbeVex.MSql.ContainsMathOperator(sValue, sMathOperator) Then
          sParams = sAfterEqual

          If MSql.ContainsBookmarksInAngles(sParams) Then
            sParams = MReplace.ReplaceSomethingInAngles(sParams, )
          End If

          sValue = FindAndReplaceVariablesWithValues(sParams, m_dicVarsTable, "", True)

          sParams = sValue

          If Contains(sParams, " & ") Then
            sParams = ConsiderConcatenationCombinations(sParams, m_dicVarsTable)
          End If

          If IxbeVex.MSql.ContainsMathOperator(sParams, sOperator) Then
            ' SQL text, dates and text starting with <tr> are not evaluated here, so vParams stays
            ' unset and the substituted text is returned below.
            If StartsWithSqlKeyword(RemoveQuotes(sParams)) Then
              Debug.Assert(True)
            ElseIf IxbeVex.MDateTime.MyIsDate(sParams) Then
              Debug.Assert(True)
            Else
              If StartsWithAny(sParams, "<tr>") Then
                Debug.Assert(True)
              Else
                If sSeptor = "," Then
                  ' Decimal commas in numbers are turned into dots before EvalVbScriptLine runs.
                  ' When the conversion reports bNextIsEmpty, the result gets the same conversion,
                  ' and sFormat receives what the evaluator reports.
                  vParams = EvalVbScriptLine(MNumbers.ReplaceCommaToDotInNumbers(sParams, bNextIsEmpty), sFormat)

                  If sFormat = "" Then
                    Debug.Assert(True)

                    If bNextIsEmpty Then
                      vParams = MNumbers.ReplaceCommaToDotInNumbers(vParams)
                    End If
                  Else
                    Debug.Assert(Day(Now) = 3)
                  End If
                ElseIf sSeptor = "." Then
                  vParams = EvalVbScriptLine(MNumbers.ReplaceCommaToDotInNumbers(sParams, bNextIsEmpty), sFormat)

                  If sFormat = "" Then
                    Debug.Assert(True)

                    If bNextIsEmpty Then
                      vParams = MNumbers.ReplaceDotToCommaInNumbers(vParams)
                    End If
                  End If
                Else
                  vParams = EvalVbScriptLine(MNumbers.ReplaceCommaToDotInNumbers(sParams), sFormat)

                  If sFormat = "" Then
                    Debug.Assert(True)
                  End If
                End If

                ' When the evaluator reported something in sFormat and returned Nothing, text
                ' containing a digit-comma-digit sequence is evaluated once more after conversion.
                If sFormat > "" And IsNothing(vParams) Then
                  If sParams Like "*#,#*" Then
                    Debug.Assert(Day(Now) = 22)

                    vParams = EvalVbScriptLine(MNumbers.ReplaceCommaToDotInNumbers(sParams), sFormat)
                  End If
                End If
              End If

              ' The type name of the evaluated value is what the caller receives through
              ' sResultTypeName_out.
              sSeptorType = TypeName(vParams)

              bIsNumericFieldType = FractionalNumericFieldTypeByTypeName(sSeptorType)
            End If
          Else
            vParams = sParams
          End If

          ' The evaluated value is returned only when the evaluator left sFormat empty and
          ' GetValid yields a non-empty text; otherwise the substituted text is returned.
          If sFormat = "" And MNumbers.GetValid(vParams) > "" Then
            Debug.Assert(vParams <> "0" Or Day(Now) = 3)

            ParseAfterEqual = vParams
          Else
            ParseAfterEqual = sParams
          End If

          Debug.Assert(Not ParseAfterEqual Like "# - # - #")
        ElseIf IsInDblQuotes(sAfterEqual) Then
          ' For a double-quoted literal, the quotes are removed and any bookmarks in angle
          ' brackets are replaced.
          ParseAfterEqual = RemoveQuotes(sAfterEqual)

          If MSql.ContainsBookmarksInAngles(ParseAfterEqual) Then
            ParseAfterEqual = MReplace.ReplaceSomethingInAngles(ParseAfterEqual)
          End If
        ElseIf IsInApostrophe(sAfterEqual) Then
          Debug.Assert(Day(Now) = 10)

          ParseAfterEqual = RemoveQuotes(sAfterEqual)
        ElseIf IsInQuotes(sAfterEqual) Then
          ParseAfterEqual = RemoveQuotation(sAfterEqual)
        ElseIf Contains(sValue, ".") Then
          Dim sLCmd As String
          Dim sLParent As String
          Dim sProperty As String

          Dim sItem As String

          Dim sContentE As String

          Dim vChilds() As Object

          Dim oParentObject As Object

          ' The number of dots in the masked copy, ignoring dots inside literals, selects
          ' one-level or two-level member access. nPos is reused here as that count.
          nPos = SubstringCount(sValue, ".")

          If nPos = 1 Then
            sLParent = BeforeNearestSubstr(sAfterEqual, True, ".", "(")  ' и здесь учитывается aaa.bbb  and  aaa.bbb(

            sProperty = BeforeNonChar(AfterDot(sAfterEqual))

            sContentE = GetContentInParenthesis(sAfterEqual)

            If m_dicVarsTable.ContainsKey(sLParent) Then
              sSeptorType = TypeName(m_dicVarsTable(sLParent))

              ' For indexed access such as x("k").Value, the stored type decides what happens. A
              ' Recordset goes to ReadRecordsetProperty and a Dictionary is looked up by the
              ' unquoted key. A String() index is resolved from a variable when it is not numeric,
              ' and any other type is read with CallByName using the parenthesis content as the
              ' member name.
              If sAfterEqual Like "*(*?).?*" Then
                If sSeptorType = "Recordset" Then
                  ParseAfterEqual = ReadRecordsetProperty(sAfterEqual, m_dicVarsTable, , , , bOneVariableIsVisitor)
                ElseIf sSeptorType = "Dictionary" Then
                  sItem = RemoveQuotes(GetContentInParenthesis(sAfterEqual), , )

                  ParseAfterEqual = m_dicVarsTable(sLParent)(sItem)

                ElseIf sSeptorType = "String()" Then
                  sItem = GetContentInParenthesis(sAfterEqual)

                  If Not IsNumeric(sItem) Then
                    If m_dicVarsTable.ContainsKey(sItem) Then
                      sItem = m_dicVarsTable(sItem)
                    End If
                  End If

                  ParseAfterEqual = m_dicVarsTable(sLParent)(sItem)
                Else
                  ParseAfterEqual = CallByName(m_dicVarsTable(sLParent), sContentE, CallType.Get)

                  Debug.Assert(Not IsNothing(ParseAfterEqual) Or Day(Now) = 5)
                End If
              Else
                ' Without parentheses, the member after the dot is read as a property through
                ' CallByName Get.
                If sContentE = "" Then
                  ParseAfterEqual = CallByName(m_dicVarsTable(sLParent), sProperty, CallType.Get)
                Else
                  ' A target object supplied by the caller takes precedence over the variable's
                  ' value.
                  If oObject Is Nothing Then
                    oObject = m_dicVarsTable(sLParent)
                  End If

                  If IsInDblQuotes(sContentE) Then
                    sContentE = RemoveQuotes(sContentE)
                  End If

                  vChilds = ParseParamsIntoArray(sContentE, m_dicVarsTable)

                  ' вызываю метод объекта, который лежит в переменной (1-ем уровне вложенности)
                  nCallType = GetCallTypeByPropertyOrMethod(sProperty)

                  ' A single argument is always invoked as a method with its value converted to
                  ' text, and outside Set a string result is trimmed. For more arguments,
                  ' nCallType from GetCallTypeByPropertyOrMethod chooses the call type.
                  If UBound(vChilds) = 0 Then
                    If bStartsWithSet Then
                      ParseAfterEqual = CallByName(oObject, sProperty, CallType.Method, CStr(vChilds(0)))
                    Else
                      ParseAfterEqual = CallByName(oObject, sProperty, CallType.Method, CStr(vChilds(0)))

                      If TypeName(ParseAfterEqual) = "String" Then
                        ParseAfterEqual = Trim(ParseAfterEqual)
                      End If
                    End If
                  ElseIf bStartsWithSet Then
                    If UBound(vChilds) = 0 Then
                      ParseAfterEqual = CallByName(oObject, sProperty, nCallType, vChilds(0))
                    ElseIf UBound(vChilds) = 1 Then
                      ParseAfterEqual = CallByName(oObject, sProperty, nCallType, vChilds(0), vChilds(1))
                    ElseIf UBound(vChilds) = 2 Then
                      ParseAfterEqual = CallByName(oObject, sProperty, nCallType, vChilds(0), vChilds(1), vChilds(2))
                    ElseIf UBound(vChilds) = 3 Then
                      ParseAfterEqual = CallByName(oObject, sProperty, nCallType, vChilds(0), vChilds(1), vChilds(2), vChilds(3))
                    Else
                      ' An Object() array given to CallByName's ParamArray is passed as that
                      ' array, so five or more parsed values still arrive as separate arguments.
                      ParseAfterEqual = CallByName(oObject, sProperty, nCallType, vChilds)
                    End If
                  Else
                    If UBound(vChilds) = 0 Then
                      ParseAfterEqual = CallByName(oObject, sProperty, nCallType, vChilds(0))
                    ElseIf UBound(vChilds) = 1 Then
                      ParseAfterEqual = CallByName(oObject, sProperty, nCallType, vChilds(0), vChilds(1))
                    ElseIf UBound(vChilds) = 2 Then
                      ParseAfterEqual = CallByName(oObject, sProperty, nCallType, vChilds(0), vChilds(1), vChilds(2))
                    ElseIf UBound(vChilds) = 3 Then
                      ParseAfterEqual = CallByName(oObject, sProperty, nCallType, vChilds(0), vChilds(1), vChilds(2), vChilds(3))
                    Else
                      ParseAfterEqual = CallByName(oObject, sProperty, nCallType, vChilds)
                    End If
                  End If
                End If
              End If
            Else
              ' When the name before the dot is not a variable, the text is returned unchanged.
              Debug.Assert(Day(Now) = 16)

              ParseAfterEqual = sAfterEqual
            End If
          ElseIf nPos = 2 Then
            ' Two dots mean a.b.c access. For cmd.Parameters(0).Value, sLCmd is "cmd", sLParent is
            ' "Parameters(0)" and sProperty is "Value", which is cut at the first "(" or space.
            sLCmd = BeforeSubstr(sAfterEqual, ".")

            sLParent = AfterAndBeforeSubstr(sAfterEqual, ".", ".")

            sProperty = BeforeNearestSubstr(AfterSubstr(sAfterEqual, sLParent & "."), True, "(", " ")

            ' When the middle member has an index, the collection is read with CallByName Get and
            ' indexed as an Integer if the index text is numeric, otherwise by the text. The last
            ' member is then read as a property.
            If MStrings.ContainsParenthesis(sLParent) Then
              sItem = GetContentInParenthesis(sLParent)

              sLParent = BeforeSubstr(sLParent, "(")

              oParentObject = CallByName(m_dicVarsTable(sLCmd), sLParent, CallType.Get)

              If oParentObject IsNot Nothing Then
                If IsNumeric(sItem) Then
                  oObject = oParentObject(CInt(sItem))
                Else
                  oObject = oParentObject(sItem)
                End If

                If oObject IsNot Nothing Then
                  ParseAfterEqual = CallByName(oObject, sProperty, CallType.Get)
                End If
              End If
            Else
              Debug.Assert(Day(Now) = 23)

              ' With no index on the middle member, the last member is called on it. The text
              ' inside the last pair of parentheses, with quotes removed, is passed as its single
              ' argument.
              oParentObject = CallByName(m_dicVarsTable(sLCmd), sLParent, CallType.Get)

              If oParentObject IsNot Nothing Then
                sParams = AfterAndBeforeSubstrRev(sAfterEqual, "(", ")")

                nCallType = GetCallTypeByPropertyOrMethod(sProperty)

                If bStartsWithSet Then
                  ParseAfterEqual = CallByName(oParentObject, sProperty, nCallType, RemoveQuotation(sParams))
                Else
                  ParseAfterEqual = CallByName(oParentObject, sProperty, nCallType, RemoveQuotation(sParams))
                End If
              End If
            End If
          Else
            ' Three or more dots are not handled, so nothing is assigned.
            Debug.Assert(Day(Now) = 1)
          End If
        ElseIf IxbeVex.MSql.IsExpression(sValue, , , , sExpressionOperator) Then
          Dim sItem0 As String

          Dim sItem As String

          Dim sContentE As String

          Dim vChilds() As Object

          ' IsExpression fills sExpressionOperator. When an operator was found, variables are
          ' substituted, quotes stripped and CDb.ExecExpression computes the value.
          If sExpressionOperator > "" Then
            Debug.Assert(sAfterEqual <> "b \ 2")

            sValue = FindAndReplaceVariablesWithValues(sAfterEqual, m_dicVarsTable, "1", False)

            sValue = RemoveAllQuotes(sValue, True, True)

            ParseAfterEqual = CDb.ExecExpression(sValue)
          End If

          ' UBound and LBound have empty branches here and reach the generic call path below only
          ' while the value is still Nothing; Split is handled by DoSplitCommand.
          If UCase(sAfterEqual) Like "UBOUND(*)" Then
          ElseIf UCase(sAfterEqual) Like "LBOUND(*)" Then
          ElseIf UCase(sAfterEqual) Like "SPLIT(*)" Then
            ParseAfterEqual = DoSplitCommand(sAfterEqual)
          End If

          ' In the generic call path, the name is the text before the first "(". The arguments are
          ' the text between it and the last ")", substituted with variable values and parsed into
          ' vChilds.
          If IsNothing(ParseAfterEqual) Then
            sItem0 = sAfterEqual

            sItem = BeforeSubstrRev(AfterSubstr(sItem0, "("), ")")

            sItem = FindAndReplaceVariablesWithValues(sItem, m_dicVarsTable, "1", False)

            vChilds = ParseParamsIntoArray(sItem, m_dicVarsTable)

            Debug.Assert(UBound(vChilds) >= 0)

            sItem0 = BeforeSubstr(sItem0, "(")

            Debug.Assert(Not Contains(sItem0, "."))

            If m_dicVarsTable.ContainsKey(sItem0) Then
              sSeptorType = TypeName(m_dicVarsTable(sItem0))

              If sSeptorType = "Recordset" Then
                ParseAfterEqual = ReadRecordsetProperty(sAfterEqual, m_dicVarsTable, , , , bOneVariableIsVisitor)
              ElseIf sSeptorType = "Dictionary" Then
                sContentE = RemoveQuotes(GetContentInParenthesis(sAfterEqual), , )

                ParseAfterEqual = m_dicVarsTable(sItem0)(sContentE)
              ElseIf sSeptorType = "String()" Or sSeptorType = "Variant()" Then
                sValue = GetContentInParenthesis(sAfterEqual)

                If IsNumeric(sValue) Then
                  nPos = Val(sValue)
                Else
                  If m_dicVarsTable.ContainsKey(sValue) Then
                    nPos = m_dicVarsTable(sValue)
                  End If
                End If

                ParseAfterEqual = m_dicVarsTable(sItem0)(nPos)

                If IsNothing(ParseAfterEqual) Then
                  ParseAfterEqual = m_dicVarsTable.Item(Replace(sAfterEqual, sValue, nPos))
                End If
              Else
                ' For other stored types, the argument text is used as a property name read
                ' through CallByName Get.
                ParseAfterEqual = CallByName(m_dicVarsTable(sItem0), sItem, CallType.Get)

                Debug.Assert(Not IsNothing(ParseAfterEqual))
              End If
            Else
              ' For names that are not variables, a Set line with a supplied object calls the
              ' method on that object, and every other case goes through MyCallByName by name.
              If bStartsWithSet Then
                If oObject IsNot Nothing Then
                  ParseAfterEqual = MyCallByNameByObject(oObject, sItem0, 1, vChilds)
                Else
                  ParseAfterEqual = MyCallByName(sItem0, 1, vChilds, sAfterEqual)
                End If
              Else
                If UCase(sItem0) = "LEN" Then
                  ' Len here measures the argument text after variable substitution rather than an
                  ' evaluated value.
                  ParseAfterEqual = Len(sItem)
                Else
                  Debug.Assert(sItem0 <> "b \ 2")

                  ParseAfterEqual = MyCallByName(sItem0, 1, vChilds, sAfterEqual)
                End If
              End If
            End If
          End If
        Else
          ' When nothing matched, the text itself is the value.
          ParseAfterEqual = sAfterEqual
        End If
      End If
    End If

ExitPoint:
    ' Branches that never set sSeptorType leave the out parameter unset.
    sResultTypeName_out = sSeptorType

    If bStartsWithSet Then
      Return ParseAfterEqual
    Else
      Return ParseAfterEqual
    End If
  End Function

#End Region

End Class
