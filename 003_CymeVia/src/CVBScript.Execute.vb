Imports System.Web
Imports IxbeVex

Partial Public Class CVBScript

    ''' <summary>
    ''' Interprets a script text one line at a time and keeps its variables as name/value pairs in
    ''' the dictionary DicArr. Each line goes through a fixed order of tests, and the first test
    ''' that matches handles the line. The function returns a value only from a Return line or from
    ''' an If/Select Case block that produced a result; otherwise it returns Nothing. sError_out
    ''' receives an "ERROR..." flag or a SQL error text. bSqlCommandsWas_out tells the caller that
    ''' SQL-like commands were seen or run.
    ''' </summary>
    Public Function ExecuteVBScript(ByVal sCode As String, Optional ByVal bLocalCall As Boolean = False, Optional ByRef bSqlCommandsWas_out As Boolean = False,
Optional ByVal oGridOrForm As Object = Nothing, Optional ByVal sCallLine As String = "", Optional ByRef sError_out As String = "", Optional ByVal bErrorHandler As Boolean = False) As Object
        Dim bParamsWereTraded As Boolean, bException As Boolean, bProcedureExit As Boolean
        ' sExitFor is the control flag that ends interpretation early: "EXIT" and "ERROR..." stop
        ' the run, "RETURN" marks a returned value, and "EXIT FOR" leaves a loop body.
        Dim oParam As Object, sExitFor As String
        Dim lOpeningCount As Integer, lStartPos As Integer, lLoop As Integer, lClosingCount As Integer, lErrorPos As Integer
        Dim iButtons As Integer, lFoundPos As Integer, lLoopEndExpr As Integer, lLoopEndExprPos As Integer, lDeclaredParamsCount As Integer
        Dim oObject As Object
        Dim sBefore As String, sConstantValue As String, sDefault As String, sLastErrorDescription As String, sIfFirstLine As String
        Dim sCodeLine As String, sExpression As String, sFoundSubstr As String, sOperator As String, sProcedureDeclaration As String
        Dim sProcedureName As String, sValue As String, sDataTypeName As String, sDelimiter As String, sSuccess As String
        Dim sTitle As String, sUndeclaredVariable As String, sAssigned As String
        Dim a_vValues() As Object, a_vParams() As Object
        Dim a_sLines() As String, a_sParamNames() As String, a_sParamValues() As String
        Dim bIsCode As Boolean, bExecuteSql As Boolean, bCallByName As Boolean, bIsFractional As Boolean, bExists As Boolean
        Dim bFound As Boolean, bNonexistent As Boolean, bPreserve As Boolean, bIsSet As Boolean, bIsTrim As Boolean
        Dim sOpenRecordsetCommandWord As String
        Dim lPos As Integer, iParam As Integer, lIndex As Integer, lParamsCount As Integer, lLastErrorNumber As Integer, lUBound As Integer
        ' The variable store. It is seeded from the call line's parameters and from Dim lines.
        ' Later lines look names up here before treating them as literals, functions or commands.
        Dim DicArr As Dictionary(Of String, String)
        Dim oMyGrid As Object
        Dim sObjectProperty As String, sResult As String, sResult1 As String, sResult2 As String, s As String
        Dim sAnalysis As String, sObject As String, sName As String, sArrayName As String, sFirstWord As String
        Dim sAppId As String, sIndex As String, sDoLoopBody As String, sMessage As String, sConnString As String
        Dim sFileName As String, sForNextBody As String, sFunctionType As String, sConditionEditedText As String, sParams As String
        Dim sIsSqlCommand As String, sMethodName As String, sObjectName As String, sParamsString As String, sParamsDeclaration As String
        Dim sCalledProcedure As String, sCallParams As String, sPropertyName As String, sObjName As String, sSelectCaseBody As String
        Dim sSql As String, sClassName As String, sExecuteResult As String, sMaskedCode As String
        Dim vResult As Object, vFieldIndex As Object, vReplaced As Object

        ' With bErrorHandler, any runtime error jumps to the ErrorHandler label at the end.
        ' Without it, a failing statement is skipped and the next one runs. The Err.Number checks
        ' after the Open calls below depend on that resume behaviour.
        If bErrorHandler Then
            On Error GoTo ErrorHandler
        Else
            On Error Resume Next
            ' These asserts only fire in debug builds. They stop on particular script fragments
            ' and do not change the result.
            Debug.Assert(Not MStrings.Contains(sCode, "=  WHERE", False, 0))
            Debug.Assert(Not MStrings.Contains(sCode, "Power2 = 2x16", False, 0))
        End If

        ' Both outputs are reset before the blank-code exit, so a caller always sees False and ""
        ' for empty or whitespace-only code.
        bSqlCommandsWas_out = False
        sError_out = ""
        ' Blank code returns Nothing, the function's default value, without touching any shared
        ' state.
        If Trim(sCode) = "" Then Exit Function
        sConnString = ""
        DicArr = New Dictionary(Of String, String)
        sOpenRecordsetCommandWord = CStr(HttpContext.Current.Application("g_sOpenRecordsetCommandWord"))
        ' sClassName starts as the type name of the grid or form passed in ("Nothing" when none is
        ' passed). Several branches below overwrite it, so the grid choice near the end of the
        ' command branch sees the most recent value.
        sClassName = TypeName(oGridOrForm)

        ' A call line has two accepted forms. "Calc(1, 'x')" ends with ")", so the procedure is
        ' "Calc" and the parameters are "1, 'x'". In "Calc 1, 2" everything after the first space
        ' becomes the parameter text.
        If sCallLine > "" Then
            If MStrings.EndsWith(sCallLine, ")", False) Then
                sCalledProcedure = Trim(MStrings.BeforeSubstr(sCallLine, "(", False, 1, True, True, False, 0))
                sCallParams = Trim(MStrings.GetContentInParenthesis(sCallLine, "(", ")", False))
            Else
                sCalledProcedure = Trim(MStrings.BeforeSubstr(sCallLine, " ", False, 1, True, True, False, lFoundPos))
                ' With no space in the call line, lFoundPos stays 0 and sCallParams stays empty,
                ' so the procedure is treated as called without arguments.
                If lFoundPos > 0 Then
                    sCallParams = Trim(Mid(sCallLine, lFoundPos + 1))
                End If
            End If
            ' GetProcedureInfo fills the declared parameter count and the declaration text by
            ' reference. The names inside the declaration's parentheses become the dictionary
            ' keys.
            CDb.GetProcedureInfo(sCalledProcedure, lDeclaredParamsCount, "ProcedureName", sProcedureDeclaration)
            sParamsDeclaration = MStrings.GetContentInParenthesis(sProcedureDeclaration, "(", ")", False)
            If sParamsDeclaration > "" Then
                a_sParamNames = Split(sParamsDeclaration, ",")
                Debug.Assert(UBound(a_sParamNames) + 1 = lDeclaredParamsCount)
                ' Quoted contents are masked with X, first inside double quotes and then inside
                ' apostrophes, so commas inside literals do not split arguments. For example,
                ' "'a,b', 2" is masked as "'XXX', 2" and splits into two values.
                sMaskedCode = MStrings.ReplaceContentInQuotesWithChars(sCallParams, False, """", "X", False)
                sMaskedCode = MStrings.ReplaceContentInQuotesWithChars(sMaskedCode, False, "'", "X", False)
                a_sParamValues = MArraysAndCollections.MySplitEx(sCallParams, ",", True, False, "'", sMaskedCode)
                ' When the number of values differs from the number of declared parameters, a
                ' single declared parameter that received two pieces takes the whole parameter
                ' text. In every other mismatch, only the pairs up to the shorter list are stored;
                ' extra values are dropped and missing parameters are not created.
                If lDeclaredParamsCount <> UBound(a_sParamValues) + 1 Then
                    If lDeclaredParamsCount = 1 And UBound(a_sParamValues) = 1 Then
                        MDictionary.SetDicItem(DicArr, Trim(a_sParamNames(0)), sCallParams)
                    Else
                        For lPos = 0 To Math.Min(UBound(a_sParamValues), UBound(a_sParamNames))
                            ' RemoveSurround strips one pair of double quotes, apostrophes or #
                            ' signs, so the value 'abc' is stored as abc.
                            MDictionary.SetDicItem(DicArr, Trim(a_sParamNames(lPos)), MStrings.RemoveSurround(Trim(a_sParamValues(lPos)), """", "'", "#"))
                        Next
                    End If
                Else
                    For lPos = 0 To UBound(a_sParamValues)
                        MDictionary.SetDicItem(DicArr, Trim(a_sParamNames(lPos)), MStrings.RemoveSurround(Trim(a_sParamValues(lPos)), """", "'", "#"))
                    Next
                End If
            End If
        End If

        ' The script is split on carriage returns only. Each piece is cleaned later by
        ' PrepareCodeLine and MyTrim before it is examined.
        a_sLines = Split(MStrings.MyTrim(sCode, ""), vbCr)
        Debug.Assert(UBound(a_sLines) >= 0)
        ' A local call is a nested run over part of a script. It leaves m_sAllText and
        ' m_a_sAllLines holding the outer script, and it skips Class_Finalize on exit, so the
        ' outer run's state survives.
        If bLocalCall Then
            Debug.Assert(True)
        Else
            m_sAllText = sCode
            m_a_sAllLines = Split(sCode, vbCr)
            Debug.Assert(UBound(m_a_sAllLines) >= -1)
            ' The SQL flag is raised from a whole-word search for Execute or Open anywhere in the
            ' text, before any line has run.
            If IxbeVex.MWords.ContainsAnyWholeWord(sCode, False, "Execute", "Open") Then
                bSqlCommandsWas_out = True
            End If
        End If

        ' Main interpretation loop. The block collectors further down receive the line array and
        ' lPos so they can gather an If, Select, For or Do body starting at the current line.
        For lPos = 0 To UBound(a_sLines)
            ' Per-line state is cleared so that one line's results cannot steer the tests for the
            ' next line; for example, a leftover sAssigned = "0" would skip all dispatch. oObject
            ' is not cleared, so an object found on one line is still available on later lines.
            sCodeLine = ""
            sName = ""
            sResult = ""
            sResult2 = ""
            sResult1 = ""
            sAppId = ""
            sObjectName = ""
            sMethodName = ""
            sPropertyName = ""
            sProcedureName = ""
            sParamsString = ""
            sMaskedCode = ""
            vResult = Nothing
            sExecuteResult = ""
            bIsCode = False
            bIsSet = False
            sFirstWord = ""
            sConditionEditedText = ""
            sForNextBody = ""
            sDoLoopBody = ""
            bCallByName = False
            sFunctionType = ""
            bIsTrim = False
            sSql = ""
            sAssigned = ""
            bNonexistent = False
            bFound = False
            bPreserve = False
            lIndex = 0

            sCodeLine = a_sLines(lPos)
            sCodeLine = PrepareCodeLine(sCodeLine)
            sCodeLine = MStrings.MyTrim(sCodeLine, "")
            If sCodeLine > "" Then
                ' A pending "EXIT" stops the run before any further line is interpreted.
                If sExitFor = "EXIT" Then
                    sExitFor = ""
                    GoTo ExitFunction
                End If

                ' Mid from position 8 drops the seven characters of "Return ". Variables are
                ' replaced by their values and concatenations are combined, and the resulting text
                ' becomes the function's value.
                If MStrings.StartsWith(sCodeLine, "Return ", False) Then
                    sExpression = Trim(Mid(sCodeLine, 8))
                    sExpression = MVBScript.FindAndReplaceVariablesWithValues(sExpression, DicArr, "", False, Nothing)
                    sExpression = ConsiderConcatenationCombinations(sExpression, DicArr, bParamsWereTraded)
                    ExecuteVBScript = sExpression
                    If Not bLocalCall Then
                        sExitFor = "RETURN"
                    End If
                    ' Moving lPos to the last index means that even if control returned to the
                    ' loop, no further line would run.
                    lPos = UBound(a_sLines)
                    GoTo ExitFunction
                End If
                ' The session copy of "EXIT FOR" lets code outside this call see that a loop body
                ' asked to stop, because sExitFor is local to this run.
                If UCase(sCodeLine) = "EXIT FOR" Then
                    sExitFor = "EXIT FOR"
                    HttpContext.Current.Session("g_sGlobalOperation") = "EXIT FOR"
                    GoTo ExitFunction
                End If

                ' The masked copy replaces double-quoted contents with X. The tests for equals
                ' signs, colons, commas and dots use this copy, so characters inside string
                ' literals never count. For example, MsgBox "a, b" shows no comma.
                sMaskedCode = IxbeVex.MSql.ReplaceContentInDblQuotesWithChars(sCodeLine, False, "X", True)
                ' The raw line is checked only when the masked line is unbalanced. A line such as
                ' x = "(" therefore passes, because its masked form is balanced.
                If Not MStrings.OpenCloseParenthesisEqual(sMaskedCode, lOpeningCount, lClosingCount, False, "", True) Then
                    If Not MStrings.OpenCloseParenthesisEqual(sCodeLine, lOpeningCount, lClosingCount, False, "", True) Then
                        ' The message is chosen in English or Russian by the localization helper
                        ' and shows the offending line. The run then stops with "EXIT".
                        sMessage = MLocalization.ReadLocalString("", "Opening and closing brackets should be the same.", "Открывающих и закрывающих скобок должно быть одинаково.", Nothing, True, False, False, False, False)
                        sMessage = sMessage & vbCr & vbCr & MLocalization.ReadLocalString("", "INVALID STRING:", "НЕКОРРЕКТНАЯ СТРОКА:", Nothing, True, False, False, False, False) & " " & vbCr & sCodeLine
                        MsgBox(sMessage, MsgBoxStyle.Critical, "VBScript")
                        Debug.Assert(Day(Now) <> 0)
                        sExitFor = "EXIT"
                        GoTo ExitFunction
                    End If
                End If

                ' "Set " is removed from sCodeLine but remains in sMaskedCode, so later tests on
                ' the masked copy still see the prefix, while names taken from sCodeLine do not.
                bIsSet = MStrings.StartsWith(sCodeLine, "Set ", False)
                If bIsSet Then
                    sCodeLine = Trim(MStrings.RemoveStartSubstr(sCodeLine, "Set ", False, False))
                End If

                ' An equals sign outside quotes makes the line an assignment. The name is taken
                ' from before the "=" and the value from after the first "=". For example, x =
                ' "a=b" gives the name x and the value "a=b".
                bIsCode = MVBScript.ContainscEqualSign(sMaskedCode, lFoundPos)
                If bIsCode Then
                    sName = Trim(MStrings.BeforeEqual(sCodeLine, False))
                    sResult = Trim(MStrings.AfterSubstr(sCodeLine, "=", False, 1, False, False, 1, 0))
                    ' The fast path applies only to variables that are already declared. It
                    ' handles a value that is an angle bookmark or a quoted literal, and it sets
                    ' sAssigned to "0" so that the dispatch chain below is skipped.
                    If DicArr.ContainsKey(sName) Then
                        If MStrings.IsInAngles(sResult, "<", ">", True) Then
                            If MStrings.LikesAny(sResult, True, "<*>.<*>", "<*>") Then
                                vReplaced = MReplace.ReplaceSomethingInAngles(sResult, oGridOrForm, 0, "VBScript", "0", True, True, True)
                                If sExecuteResult > "" Then
                                    If TypeName(vReplaced) = "String" Then
                                        MVBScript.AssignValue(sName, vReplaced, DicArr, bIsSet, sExecuteResult)
                                        sAssigned = "0"
                                    End If
                                End If
                            End If
                            ' If the value was not assigned above, the angle bookmark is replaced
                            ' with a value read through the grid or form, and that text is stored
                            ' under the variable.
                            If sAssigned <> "0" Then
                                s = MReplace.ReplaceSomethingInAngles(sResult, oGridOrForm, 0, "VBScript", "0", True, True, True)
                                sResult = s
                                MVBScript.AssignValue(sName, sResult, DicArr, bIsSet, "")
                                sAssigned = "0"
                            End If
                        Else
                            ' For a quoted literal, the quotes are removed. Bookmarks in angles
                            ' are then filled in, so x = "Total <Sum>" stores the text with <Sum>
                            ' replaced.
                            If MStrings.IsInQuotesOrInApostrophes(sResult, True) Then
                                If MSql.ContainsBookmarksInAngles(sResult, "<", ">", False, True) Then
                                    sResult = MStrings.RemoveQuotes(sResult, False, False)
                                    s = MReplace.ReplaceSomethingInAngles(sResult, oGridOrForm, 0, "VBScript", "0", True, True, True)
                                    sResult = s
                                    MVBScript.AssignValue(sName, sResult, DicArr, bIsSet, "")
                                    sAssigned = "0"
                                Else
                                    sResult = MStrings.RemoveQuotes(sResult, False, False)
                                    MVBScript.AssignValue(sName, sResult, DicArr, bIsSet, "")
                                    sAssigned = "0"
                                End If
                            End If
                        End If
                    End If
                End If

                ' Both ExecuteSQL spellings are normalised to ExecuteSQL(sql). Mid from position
                ' 12 skips the eleven characters of "ExecuteSQL(" or "ExecuteSQL ", and a closing
                ' ")" is removed from the parenthesised form.
                If MStrings.StartsWith(sCodeLine, "ExecuteSQL(", False) And MStrings.EndsWith(sCodeLine, ")", False) Then
                    sSql = MStrings.RemoveEndSubstr(Trim(Mid(sCodeLine, 12)), ")", False, True)
                    s = MReplace.ReplaceSomethingInAngles(sSql, oGridOrForm, 0, "VBScript", "?", True, True, True)
                    sSql = s
                    bNonexistent = IxbeVex.MSql.SeeNonexistent(sSql)
                    Debug.Assert(Not bNonexistent)
                    sCodeLine = "ExecuteSQL(" & sSql & ")"
                ElseIf MStrings.StartsWith(sCodeLine, "ExecuteSQL ", False) Then
                    sSql = Trim(Mid(sCodeLine, 12))
                    s = MReplace.ReplaceSomethingInAngles(sSql, oGridOrForm, 0, "VBScript", "?", True, True, True)
                    sSql = s
                    bNonexistent = IxbeVex.MSql.SeeNonexistent(sSql)
                    s = MVBScript.FindAndReplaceVariablesWithValues(sSql, DicArr, "0", False, Nothing)
                    sSql = s

                    ' An INSERT ... VALUES statement that carries the nonexistent marker runs only
                    ' if the record is not already there. Otherwise the line and its mask are
                    ' emptied, so no command text remains to be run by the dispatch below.
                    If bNonexistent And MStrings.Likes(sSql, "INSERT INTO * VALUES *", False) Then
                        bExists = InsertedRecordAlreadyExists(sSql, "")
                        bExecuteSql = Not bExists
                    Else
                        bExecuteSql = True
                    End If

                    ' A statement ending in "ID=" or "ID =" gets "0" appended, so "... WHERE ID="
                    ' becomes "... WHERE ID=0".
                    If MStrings.LikesAny(sSql, False, "*ID=", "*ID =") Then
                        sSql = sSql & "0"
                        Debug.Assert(Day(Now) = 22)
                    End If

                    If bExecuteSql Then
                        sCodeLine = "ExecuteSQL(" & sSql & ")"
                    Else
                        sCodeLine = ""
                        sMaskedCode = ""
                        sBefore = ""
                    End If
                ElseIf MStrings.StartsWith(sCodeLine, "PRESSKEYBOARDKEY", False) Then
                    sBefore = MStrings.BeforeSpace(sCodeLine)
                    sParamsString = MStrings.AfterSpace(sCodeLine)
                    sCodeLine = sBefore & " " & sParamsString
                ElseIf bIsCode Then
                    If MStrings.ContainsSqlKeywords(sCodeLine, "") Then
                        Debug.Assert(True)
                    ElseIf MStrings.ContainsWholeWord(sCodeLine, "MsgBox", False, "[!A-zА-я0-9_]", 0, "", "") Then
                        Debug.Assert(True)
                    ElseIf MSql.ContainsBookmarksInAngles(sCodeLine, "<", ">", False, True) Then
                        s = MReplace.ReplaceSomethingInAngles(sCodeLine, oGridOrForm, 0, "VBScript", "?", True, True, True)
                        sCodeLine = s
                    End If
                Else
                    s = MReplace.ReplaceSomethingInAngles(sCodeLine, oGridOrForm, 0, "VBScript", "?", True, True, True)
                    sCodeLine = s
                End If

                ' sFirstWord is the text before the first space or "(". The command lookup below
                ' uses it.
                sFirstWord = MStrings.BeforeSpaceOrParenthesis(sCodeLine, sDelimiter)

                ' From here on, the first matching branch handles the line, so the order of these
                ' tests decides how a line is read. A direct assignment made above skips every
                ' branch.
                If sAssigned = "0" Then
                    Debug.Assert(True)
                ElseIf MStrings.Likes(sMaskedCode, "*: *", False) Then
                    If MVBScript.ConsiderCodePartsWithColon(sCodeLine, DicArr, lLoop, sMaskedCode) Then
                        Debug.Assert(True)
                    End If
                ElseIf MStrings.StartsWith(sCodeLine, "DIM ", False) Then
                    sCodeLine = Trim(Mid(sCodeLine, 5))
                    a_sParamNames = Split(sCodeLine, ",")
                    Debug.Assert(UBound(a_sParamNames) >= 0)
                    FillDictionaryByArray(DicArr, a_sParamNames, Nothing, False, True)
                ElseIf MStrings.StartsWith(sCodeLine, "REDIM ", False) Then
                    sCodeLine = Trim(Mid(sCodeLine, 7))
                    If MStrings.StartsWith(sCodeLine, "Preserve ", False) Then
                        bPreserve = True
                        sCodeLine = Trim(Mid(sCodeLine, 10))
                    End If
                    sArrayName = MStrings.BeforeParenthesis(sCodeLine, "(", "")
                    If DicArr.ContainsKey(sArrayName) Then
                        If IsArray(DicArr(sArrayName)) Then
                            sIndex = MStrings.GetContentInParenthesis(sCodeLine, "(", ")", False)
                            If IsNumeric(sIndex) Then
                                lUBound = CInt(sIndex)
                            ElseIf DicArr.ContainsKey(sIndex) Then
                                lUBound = CInt(DicArr(sIndex))
                            End If
                        End If
                    End If
                ElseIf MStrings.Likes(sCodeLine, "If * Then", False) Then
                    sConditionEditedText = GetIfThenConstructionBody(a_sLines, lPos)
                    If sConditionEditedText > "" Then
                        vResult = EmulateIfThenConstruction(sConditionEditedText, sIfFirstLine, bProcedureExit, oGridOrForm)
                        If Not IsNothing(vResult) Or MStrings.EqualsAny(sExitFor, "RETURN", "EXIT") Then
                            ExecuteVBScript = vResult
                            sExitFor = ""
                            GoTo ExitFunction
                        End If
                    End If
                ElseIf MStrings.StartsWith(sCodeLine, "Select Case ", False) Then
                    sSelectCaseBody = GetSelectCaseConstructionBody(a_sLines, lPos)
                    If sSelectCaseBody > "" Then
                        vResult = EmulateSelectCaseConstruction(sSelectCaseBody)
                        If sExitFor = "RETURN" Then
                            ExecuteVBScript = vResult
                            sExitFor = ""
                            GoTo ExitFunction
                        End If
                    End If
                ElseIf MStrings.StartsWith(sCodeLine, "For ", False) Then
                    If MStrings.Contains(sCodeLine, " To ", False, 0) Then
                        Debug.Assert(Not MStrings.Contains(sCodeLine, "= DATEADD(", False, 0))
                        sForNextBody = GetForNextConstructionBody(a_sLines, lPos, sCodeLine)
                        If sForNextBody > "" Then
                            EmulateForNextConstruction(sForNextBody, Nothing)
                        End If
                    ElseIf MStrings.StartsWith(sCodeLine, "For Each ", False) Then
                        sForNextBody = GetForNextConstructionBody(a_sLines, lPos, sCodeLine)
                        If sForNextBody > "" Then
                            EmulateForEachConstruction(sForNextBody, Nothing)
                        End If
                    End If
                ElseIf MStrings.StartsWith(sCodeLine, "Do ", False) Or sCodeLine = "Do" Then
                    sDoLoopBody = GetDoLoopConstructionBody(a_sLines, lPos)
                    If sDoLoopBody > "" Then
                        EmulateDoLoopConstruction(sDoLoopBody, lLoopEndExprPos, lLoopEndExpr, bException, oGridOrForm)
                        If bException Then
                        End If
                    End If
                ElseIf MStrings.Contains(sCodeLine, "CreateObject", False, 0) And bIsSet Then
                    sAppId = MStrings.AfterSubstr(sCodeLine, "CreateObject", False, 1, False, True, 1, 0)
                    sAppId = MStrings.AfterAndBeforeSubstr(sAppId, """", """", True, False, False, True, 1, "")
                    If sAppId > "" Then
                        oObject = CreateObject(sAppId, "")
                        If IsNothing(oObject) Then
                        Else
                            sName = Trim(MStrings.BeforeSubstr(sCodeLine, "=", False, 1, True, True, False, 0))
                            ' An undeclared target triggers a warning. The object is still stored
                            ' when the name is valid as a field name.
                            If DicArr.ContainsKey(sName) Then
                                DicArr(sName) = oObject
                                Debug.Assert(True)
                            Else
                                Debug.Assert(Day(Now) = 9)
                                If Not IxbeVex.MSql.IsExpression(sName, False, "", "", "") Then
                                    sMessage = GetUndeclaredVariableMessage(sCodeLine, sName)
                                    MsgBox(sMessage, MsgBoxStyle.Exclamation, "ERROR")
                                    If IxbeVex.MWords.IsCorrectFieldName(sName) Then
                                        DicArr(sName) = oObject
                                    End If
                                End If
                            End If
                        End If
                    End If
                ElseIf MStrings.StartsWith(sCodeLine, "GetObject", False) And Not bIsSet And bIsCode Then
                    sAppId = MStrings.GetContentInParenthesis(sCodeLine, "(", ")", False)
                    If MStrings.IsInQuotesOrInApostrophes(sAppId, False) Then
                        sAppId = MStrings.RemoveQuotes(sAppId, False, False)
                    ElseIf DicArr.ContainsKey(sAppId) Then
                        sAppId = DicArr(sAppId)
                    End If
                    oObject = Nothing
                    oObject = GetObject(sAppId)
                    sClassName = TypeName(oObject)
                    If Not IsNothing(oObject) Then
                        sPropertyName = MStrings.BeforeNonCharOrNumber(MStrings.AfterDot(sCodeLine), "", "", "", "", 0)
                        If DicArr.ContainsKey(sResult) Then
                            sResult = DicArr(sResult)
                        End If
                        CallByName(oObject, sPropertyName, CallType.Let, sResult)
                    End If
                ElseIf MStrings.Contains(sCodeLine, "OpenRecordset", False, lFoundPos) Then
                ElseIf MStrings.Contains(MStrings.RemoveSpaces(sCodeLine), "=GetRecordset", False, lFoundPos) And bIsSet Then
                    ' For a GetRecordset assignment, the SQL text comes from one of four sources,
                    ' tried in order: an evaluated expression, a quoted literal, a variable's
                    ' value, or a joined concatenation.
                    If DicArr.ContainsKey(Trim(MStrings.RemoveStartSubstr(sName, "Set ", False, False))) Then
                        sObjName = Trim(MStrings.RemoveStartSubstr(sName, "Set ", False, False))
                        sSql = sResult
                        sSql = Trim(MStrings.RemoveStartSubstr(sSql, "GetRecordset", False, False))
                        sSql = Trim(MStrings.RemoveOuterParentheses(sSql, "(", ")"))
                        If IxbeVex.MSql.IsExpression(sSql, False, "", "", "") Then
                            sSql = ParseAfterEqual(sSql, False, Nothing, False, "")
                        ElseIf MStrings.IsInQuotesOrInApostrophes(sSql, False) Then
                            sSql = MStrings.RemoveQuotation(sSql)
                        ElseIf DicArr.ContainsKey(sSql) Then
                            sSql = DicArr(sSql)
                        Else
                            sSql = MVBScript.ConsiderConcatenations(sSql, "&", DicArr)
                        End If
                        If IsNothing(DicArr(sObjName)) Then
                        End If
                    End If
                ElseIf MStrings.StartsWith(sCodeLine, "OpenFile", False) Then
                    ' The file name is read from the raw line rather than the prepared one. It is
                    ' the text after the first space or "(", with a trailing ")" dropped, and
                    ' "/NULL" is collapsed to "/" after variables are replaced.
                    sFileName = MStrings.MyTrim(a_sLines(lPos), "")
                    sFileName = MStrings.AfterNearestSubstr(sFileName, " ", "(", "", False, sFoundSubstr)
                    If sFoundSubstr = "(" Then
                        sFileName = MStrings.RemoveEndSubstr(sFileName, ")", False, True)
                    End If
                    sFileName = MVBScript.FindAndReplaceVariablesWithValues(sFileName, DicArr, "0", False, Nothing)
                    sFileName = Replace(sFileName, "/NULL", "/")
                    Debug.Assert(True)
                ElseIf MVBScript.ProgramCommandExists(MStrings.BeforeSpaceOrParenthesis(sFirstWord, ""), sBefore) And Not DicArr.ContainsKey(MStrings.BeforeSpaceOrParenthesis(sFirstWord, "")) Then
                    ' The character at position 7 must be a space or "(", so names that merely
                    ' begin with MsgBox are not treated as MsgBox. Mid from position 7 then drops
                    ' "MsgBox", and " & vb" joins become " + vb".
                    If MStrings.StartsWith(sCodeLine, "MsgBox", False) And MStrings.EqualsAny(Mid(sCodeLine, 7, 1), " ", "(") Then
                        sValue = ""
                        iButtons = 0
                        sTitle = ""
                        sExpression = sCodeLine
                        sExpression = Trim(Mid(sExpression, 7))
                        sExpression = Trim(MStrings.RemoveOuterParentheses(sExpression, "(", ")"))
                        sExpression = Replace(sExpression, " & vb", " + vb")

                        ' Commas are counted on the masked line, so MsgBox "a, b" counts 0 and
                        ' takes the single-argument path, where iButtons stays 0 and sTitle stays
                        ' empty.
                        lParamsCount = MStrings.SubstringCount(sMaskedCode, ",", False, Nothing)
                        If lParamsCount = 0 Then
                            sValue = sExpression
                            If MStrings.IsInQuotes(sValue, True, False) Then
                                sValue = MStrings.RemoveQuotes(sValue, False, False)
                            End If
                            s = MReplace.ReplaceSomethingInAngles(sValue, oGridOrForm, 0, "VBScript", "?", True, True, True)
                            sValue = s
                            ' The single argument is resolved as a variable's value, as an
                            ' evaluated expression after substitution, or as plain substituted
                            ' text.
                            If DicArr.ContainsKey(sValue) Then
                                sValue = MVBScript.ReadValue(sValue, DicArr, "", "")
                            Else
                                If IxbeVex.MSql.IsExpression(sValue, False, "", "", "") Then
                                    sValue = MVBScript.FindAndReplaceVariablesWithValues(sValue, DicArr, "0", False, Nothing)
                                    sValue = ParseCodeLineAndCall(sValue, False, DicArr, Nothing, False, Nothing)
                                Else
                                    sValue = MVBScript.FindAndReplaceVariablesWithValues(sValue, DicArr, "0", False, Nothing)
                                End If
                            End If
                            If MStrings.IsInQuotes(sValue, True, False) Then
                                sValue = MStrings.RemoveQuotes(sValue, False, False)
                            End If
                            ' Any pair of double quotes still surrounding the value is cut off by
                            ' hand, one character from each end.
                            If MStrings.LeftChar(sValue) = """" And MStrings.RightChar(sValue) = """" Then
                                sValue = Mid(sValue, 2)
                                sValue = Left(sValue, Len(sValue) - 1)
                            End If
                            ' A value that starts with a known function and contains no operator
                            ' is evaluated as a call, so MsgBox can show the call's result instead
                            ' of its text.
                            If MVBScript1.StartsWithKnownFunction(sValue, sFunctionType, "", "") Then
                                Debug.Assert(sFunctionType = "ProgramCommand")
                                If IxbeVex.MSql.ContainsOperator(sValue, False, False, False, sOperator, 0, "", "") Then
                                    Debug.Assert(True)
                                Else
                                    sValue = ParseCodeLineAndCall(sValue, False, Nothing, Nothing, False, Nothing)
                                End If
                            End If
                            ' A leading "0 + " left over from evaluation is dropped, so "0 + 15"
                            ' is shown as "15".
                            If MStrings.StartsWith(sValue, "0 + ", False) Then
                                sValue = Trim(Mid(sValue, 5))
                            End If
                            Debug.Assert(Not IxbeVex.MSql.IsExpression(sValue, False, "", "", "") Or IxbeVex.MSql.IsSqlCommand(sValue, True, "") Or Day(Now) = 20)
                        Else
                            Debug.Assert(Day(Now) = 28)
                            ' With two or more arguments, the message, the buttons value and the
                            ' title are parsed out of the argument list.
                            ParseMsgBoxParameters(sExpression, sValue, iButtons, sTitle, Nothing, DicArr)
                        End If
                        If MStrings.StartsWithAndEndsWith(sValue, """", """", False) Then
                            sValue = MStrings.RemoveStartAndEndSubstr(sValue, """", False, True)
                        End If
                        MsgBox(sValue, iButtons, sTitle)
                        Debug.Assert(True)
                    ElseIf UCase(sBefore) = "EXECUTESQL" Then
                        Debug.Assert(Not MStrings.ContainsAll(sCodeLine, "'#", "#'"))
                        DoExecuteSQL(sCodeLine, DicArr, lErrorPos, sLastErrorDescription, "", "", bNonexistent)
                        bSqlCommandsWas_out = True
                    ElseIf UCase(sBefore) = "SENDEMAIL" Then
                        DivideProcedureAndParams(sCodeLine, sProcedureName, sParamsString, Nothing, Nothing, Nothing)
                        MEmails.ParseEmailInfoAndSend(sParamsString, Nothing, "", "", Nothing, "", 0, 0)
                    ElseIf UCase(sBefore) = "SENDSMS" Then
                        DivideProcedureAndParams(sCodeLine, sProcedureName, sParamsString, Nothing, Nothing, Nothing)
                        MSms.ParseSmsInfoAndSend(sParamsString, Nothing, "", Nothing)
                    ElseIf UCase(sBefore) = "ENABLETOOLBARBUTTONS" Then
                        DivideProcedureAndParams(sCodeLine, sProcedureName, sParamsString, Nothing, Nothing, Nothing)
                    ElseIf UCase(sBefore) = "DISABLETOOLBARBUTTONS" Then
                        DivideProcedureAndParams(sCodeLine, sProcedureName, sParamsString, Nothing, Nothing, Nothing)
                    Else
                        Debug.Assert(Not MStrings.StartsWith(sCodeLine, "GoToTableAndRecord ", False) Or Day(Now) = 9)
                        DivideProcedureAndParams(sCodeLine, sProcedureName, sParamsString, DicArr, oParam, oGridOrForm)
                        If sClassName = "TDBGrid" Then
                            oMyGrid = MGrid.GetMyGrid(Nothing, -1, "", "", Nothing, False, oGridOrForm, "", "")
                        ElseIf sClassName = "frmDetails" Then
                            oMyGrid = oGridOrForm.MyGrid
                        Else
                            Debug.Assert(Not (sClassName = "Nothing") Or Day(Now) = 8)
                        End If
                        MFiles.ExecuteCustomCommand(sProcedureName, sParamsString, "", False, "VBScript", Nothing, DicArr, oParam)
                    End If
                ElseIf sMaskedCode Like "*(*).Value = *" Then
                    sObjectName = MStrings.BeforeNearestSubstr(sCodeLine, True, "(", ".")
                    If DicArr.ContainsKey(sObjectName) Then
                        oObject = DicArr(sObjectName)
                        Debug.Assert(TypeName(oObject) = "Recordset")
                    End If
                    vFieldIndex = MStrings.AfterAndBeforeSubstr(sMaskedCode, "(", ")", True, False, False, True, 1, "")
                    If DicArr.ContainsKey(CStr(vFieldIndex)) Then
                        vFieldIndex = DicArr(CStr(vFieldIndex))
                    End If
                    If IsNumeric(vFieldIndex) Then
                        vFieldIndex = Val(vFieldIndex)
                    Else
                        vFieldIndex = MStrings.RemoveQuotes(CStr(vFieldIndex), False, False)
                    End If
                    ' The value is taken from a variable when its name is declared, and otherwise
                    ' from a double-quoted literal with its quotes removed.
                    If DicArr.ContainsKey(sResult) Then
                        sResult = MVBScript.ReadValue(sResult, DicArr, Nothing, "")
                    End If
                    If MStrings.IsInDblQuotes(sResult, True) Then
                        sResult = MStrings.RemoveQuotes(sResult, False, False)
                    End If
                    oObject.Fields(vFieldIndex).Value = sResult
                    Debug.Assert(Err.Number = 0)
                ElseIf MStrings.EqualsAnyEx(sMaskedCode, False, "Exit Sub", "Exit Function", "WScript.Quit") Then
                    Class_Finalize()
                    sExitFor = "EXIT"
                    GoTo ExitFunction
                ElseIf MStrings.Contains(sMaskedCode, ".", False, 0) And Not bIsCode And Not bIsSet Then
                    If IsNothing(oObject) Then
                        If sCodeLine Like "*(*).*" Then
                            sObjectName = MStrings.BeforeNearestSubstr(sCodeLine, True, "(", ".")
                        Else
                            sObjectName = MStrings.BeforeSubstr(sCodeLine, ".", False, 1, True, True, False, 0)
                        End If
                        If DicArr.ContainsKey(sObjectName) Then
                            oObject = DicArr(sObjectName)
                        End If
                    End If
                    sObjectName = MStrings.BeforeSubstr(sCodeLine, ".", False, 1, True, True, False, 0)
                    sMethodName = MStrings.BeforeNearestSubstr(MStrings.AfterSubstr(sCodeLine, ".", False, 1, False, False, 1, 0), True, " ", "(")
                    If UCase(sObjectName) = "WSCRIPT" Then
                        If UCase(sMethodName) = "QUIT" Then
                            Class_Finalize()
                            sExitFor = "EXIT"
                            GoTo ExitFunction
                        End If
                    End If
                    If oObject IsNot Nothing Then
                        ' The parameters are parsed from the line. Any parameter that names a
                        ' declared variable is replaced by that variable's value before the call.
                        a_vParams = MVBScript.RecognizeParameters(sCodeLine, DicArr, "", sParamsString, lStartPos)
                        If DicArr.ContainsKey(sObjectName) Then
                            sClassName = TypeName(DicArr(sObjectName))
                            If sClassName = "Empty" Or sClassName = "Nothing" Then
                                Debug.Assert(True)
                            Else
                                oObject = DicArr(sObjectName)
                            End If
                            For iParam = 0 To UBound(a_vParams)
                                If DicArr.ContainsKey(CStr(a_vParams(iParam))) Then
                                    a_vParams(iParam) = MVBScript.ReadValue(CStr(a_vParams(iParam)), DicArr, Nothing, "")
                                End If
                            Next
                            ' Opening a connection switches errors to ErrorHandler for the rest of
                            ' this run, so a failed Open jumps there instead of resuming.
                            If sClassName = "Connection" And UCase(sMethodName) = "OPEN" Then
                                On Error GoTo ErrorHandler
                                sMethodName = UCase(sMethodName)
                                If MStrings.IsInQuotes(CStr(a_vParams(0)), True, True) Then
                                    a_vParams(0) = MStrings.RemoveQuotation(CStr(a_vParams(0)))
                                End If
                                ' Only zero, one or two arguments are forwarded to Open, chosen by
                                ' the count of parsed parameters.
                                If sParamsString = "" Then
                                    oObject.Open()
                                ElseIf UBound(a_vParams) = 0 Then
                                    oObject.Open(a_vParams(0))
                                ElseIf UBound(a_vParams) = 1 Then
                                    oObject.Open(a_vParams(0), a_vParams(1))
                                End If
                                lLastErrorNumber = Err.Number
                                sLastErrorDescription = Err.Description
                                If lLastErrorNumber <> 0 Then
                                End If
                            ElseIf sClassName = "Recordset" Then
                                sMethodName = UCase(sMethodName)
                                If sMethodName = "OPEN" Then
                                    ' A recordset Open with three or more arguments falls back to
                                    ' a call by name. Any Open error stops the run with "ERROR: "
                                    ' plus the driver message and an analysis of the SQL.
                                    If MStrings.IsInQuotes(CStr(a_vParams(0)), True, True) Then
                                        a_vParams(0) = MStrings.RemoveQuotation(CStr(a_vParams(0)))
                                    End If
                                    If sParamsString = "" Then
                                        oObject.Open()
                                    ElseIf UBound(a_vParams) = 0 Then
                                        oObject.Open(a_vParams(0))
                                    ElseIf UBound(a_vParams) = 1 Then
                                        oObject.Open(a_vParams(0), a_vParams(1))
                                        Debug.Assert(oObject.State = 1)
                                    Else
                                        bCallByName = True
                                    End If
                                    lLastErrorNumber = Err.Number
                                    sLastErrorDescription = Err.Description
                                    If lLastErrorNumber <> 0 Then
                                        sAnalysis = MSql.AnalyseSql(CStr(a_vParams(0)), True, "")
                                        sError_out = "ERROR: " & sLastErrorDescription & vbCr & sAnalysis
                                        sExitFor = "EXIT"
                                        GoTo ExitFunction
                                    End If
                                ElseIf sMethodName = "CLOSE" Then
                                    ' State 1 is the ADO open state, so closing an already closed
                                    ' recordset is skipped.
                                    If oObject.State = 1 Then
                                        oObject.Close()
                                    End If
                                ElseIf sMethodName = "MOVEFIRST" Then
                                    ' BOF and EOF are both true only on an empty recordset. Moving
                                    ' in that case would raise an error, so the move is skipped.
                                    If oObject.BOF And oObject.EOF Then
                                        Debug.Assert(True)
                                    Else
                                        oObject.MoveFirst()
                                    End If
                                ElseIf sMethodName = "MOVELAST" Then
                                    If oObject.BOF And oObject.EOF Then
                                        Debug.Assert(True)
                                    Else
                                        oObject.MoveLast()
                                    End If
                                ElseIf sMethodName = "MOVEPREVIOUS" Then
                                    If oObject.BOF And oObject.EOF Then
                                        Debug.Assert(True)
                                    Else
                                        oObject.MovePrevious()
                                    End If
                                ElseIf sMethodName = "MOVENEXT" Then
                                    If oObject.BOF And oObject.EOF Then
                                        Debug.Assert(True)
                                    Else
                                        oObject.MoveNext()
                                    End If
                                ElseIf sMethodName = "UPDATE" Then
                                    oObject.Update()
                                ElseIf sMethodName = "DELETE" Then
                                    oObject.Delete()
                                Else
                                    Debug.Assert(MStrings.LikesAny(sMethodName, True, "FINDFIRST"))
                                    bCallByName = True
                                End If
                            ElseIf sClassName = "Empty" Then
                                Debug.Assert(True)
                            Else
                                bCallByName = True
                            End If
                            If bCallByName Then
                                If sParamsString = "" Then
                                    CallByName(DicArr(sObjectName), sMethodName, CallType.Method)
                                    Debug.Assert(Err.Number = 0)
                                Else
                                    MyCallByNameByObject(DicArr(sObjectName), sMethodName, 1, a_vParams)
                                    Debug.Assert(UBound(a_vParams) >= 0)
                                End If
                            End If
                        Else
                            ' The object name is not a declared variable, so the user is warned
                            ' and the line is skipped.
                            sMessage = GetUndeclaredVariableMessage(sCodeLine, sObjectName)
                            MsgBox(sMessage, MsgBoxStyle.Exclamation, "ERROR")
                        End If
                    Else
                        ' With no object in hand, a declared recordset uses the recordset helper
                        ' and other declared objects get a plain method call. WScript.Echo shows
                        ' its argument without quotes.
                        sObjectName = MStrings.BeforeSubstr(sCodeLine, ".", False, 1, True, True, False, 0)
                        sMethodName = MStrings.BeforeNearestSubstr(MStrings.AfterSubstr(sCodeLine, ".", False, 1, False, False, 1, 0), True, " ", "(")
                        If DicArr.ContainsKey(sObjectName) Then sClassName = TypeName(DicArr(sObjectName))
                        Debug.Assert(MStrings.SubstringCount(sCodeLine, " ", False, Nothing) <= 1 Or Day(Now) = 25)
                        If DicArr.ContainsKey(sObjectName) Then
                            If sClassName = "Recordset" Then
                                DoRecordsetMethod(DicArr(sObjectName), sMethodName)
                            Else
                                CallByName(DicArr(sObjectName), sMethodName, CallType.Method)
                            End If
                        ElseIf sObjectName = "WScript" Then
                            If sMethodName = "Sleep" Then
                                sParamsString = MStrings.RemoveOuterParentheses(MStrings.AfterSubstr(sCodeLine, " ", False, 1, False, False, 1, 0), "(", ")")
                                If IsNumeric(sParamsString) Then
                                End If
                            ElseIf sMethodName = "Echo" Then
                                sParamsString = MStrings.RemoveOuterParentheses(MStrings.AfterSubstr(sCodeLine, " ", False, 1, False, False, 1, 0), "(", ")")
                                If sParamsString > "" Then
                                    MsgBox(MStrings.RemoveQuotation(sParamsString), MsgBoxStyle.OkOnly, Nothing)
                                End If
                            End If
                        Else
                            Debug.Assert(Day(Now) = 26)
                        End If
                    End If
                ElseIf bIsCode Then
                    If sName = "" Then
                        sName = Trim(MStrings.BeforeSubstr(sCodeLine, "=", False, 1, True, True, False, 0))
                    End If
                    If sResult = "" Then
                        sResult = Trim(MStrings.AfterSubstr(sCodeLine, "=", False, 1, False, False, 1, 0))
                    End If
                    s = MReplace.ReplaceSomethingInAngles(sResult, oGridOrForm, 0, "VBScript", "", True, True, True)
                    sResult = s

                    ' The pattern needs an index that starts with a digit. For example, "a(2) = 5"
                    ' evaluates 5 and stores it at index 2 of a local array that is grown with
                    ' Preserve.
                    If MStrings.LikesAny(sName, True, "*(#*)") Then
                        sArrayName = MStrings.BeforeSubstr(sName, "(", False, 1, True, True, False, 0)
                        sIndex = MStrings.GetContentInParenthesis(sName, "(", ")", False)
                        If IsNumeric(sIndex) Then
                            lIndex = CInt(sIndex)
                        ElseIf DicArr.ContainsKey(sIndex) Then
                            lIndex = CInt(DicArr(sIndex))
                        End If
                        If DicArr.ContainsKey(sArrayName) Then
                            ReDim Preserve a_vValues(lIndex)
                            sResult = ParseAfterEqual(sResult, False, Nothing, False, "")
                            a_vValues(lIndex) = sResult
                        End If
                    ElseIf MStrings.Contains(sName, ".", False, 0) And Not MStrings.ContainsSpaces(sName) Then
                        sObjectName = MStrings.BeforeSubstr(sName, ".", False, 1, True, True, False, 0)
                        sPropertyName = MStrings.AfterSubstr(sName, ".", False, 1, False, False, 1, 0)
                        If Not IsNothing(oObject) Then
                            If DicArr.ContainsKey(sObjectName) Then
                                If DicArr.ContainsKey(sResult) Then
                                    sResult = MVBScript.ReadValue(sResult, DicArr, Nothing, "")
                                End If
                                If bIsSet Then
                                    If MStrings.LikesAny(sResult, False, "CDB.CON", "'CDB.CON'") Then
                                        CallByName(oObject, sPropertyName, CallType.Set, CDb.Con())
                                    Else
                                        CallByName(oObject, sPropertyName, CallType.Set, sResult)
                                    End If
                                Else
                                    CallByName(oObject, sPropertyName, CallType.Let, sResult)
                                End If
                            Else
                                sMessage = GetUndeclaredVariableMessage(sCodeLine, sObjectName)
                                MsgBox(sMessage, MsgBoxStyle.Exclamation, "ERROR")
                            End If
                        Else
                            If DicArr.ContainsKey(sResult) Then
                                sResult = MVBScript.ReadValue(sResult, DicArr, Nothing, "")
                            End If
                            Debug.Assert(Day(Now) = 12)
                            If Not IsNothing(DicArr(sObjectName)) Then
                                CallByName(DicArr(sObjectName), sPropertyName, CallType.Let, sResult)
                            End If
                        End If
                    Else
                        ' The target must be a declared variable, or an element of a declared
                        ' array whose type name is "Variant()". Otherwise the line is reported as
                        ' using an undeclared variable.
                        If DicArr.ContainsKey(sName) Then
                            bFound = True
                        ElseIf DicArr.ContainsKey(MStrings.BeforeParenthesis(sName, "(", "")) Then
                            sClassName = TypeName(DicArr(MStrings.BeforeParenthesis(sName, "(", "")))
                            If sClassName = "Variant()" Then
                                bFound = True
                            End If
                        End If
                        If bFound Then
                            ' sResult1 is the working copy with a trailing "()" removed, so
                            ' "Now()" becomes "Now". sResult2 comes from the masked line, for
                            ' tests that must ignore quoted text.
                            sResult1 = sResult
                            sResult1 = MStrings.RemoveEndSubstr(sResult1, "()", False, True)
                            sResult2 = MStrings.AfterEqual(sMaskedCode, True)
                            ' The Trim wrapper is unwrapped before evaluation and reapplied after
                            ' it. For "Trim(x)", the closing ")" is found at position 7 and
                            ' removed, and Mid from position 6 leaves "x".
                            If MStrings.StartsWith(sResult1, "Trim(", False) Then
                                bIsTrim = True
                                lFoundPos = MStrings.GetClosingParenthesisIn(sResult1, 5, "(", ")")
                                sResult1 = Left(sResult1, lFoundPos - 1) & Mid(sResult1, lFoundPos + 1)
                                sResult1 = Trim(Mid(sResult1, 6))
                            End If
                            ' The value's kind is tried in a fixed order: bookmark, [global
                            ' constant], MsgBox, InputBox, ExecuteSQL, quoted text, True or False,
                            ' # date literal, number, expression, variable, array element, known
                            ' function, object member, and finally a call by name.
                            If MStrings.IsInAngles(Trim(MStrings.AfterSubstr(sCodeLine, "=", False, 1, False, False, 1, 0)), "<", ">", True) Then
                                vResult = sResult
                            ElseIf MStrings.IsInBrackets(Trim(MStrings.AfterSubstr(sCodeLine, "=", False, 1, False, False, 1, 0)), "[", "]", True) And CDb.GlobalConstantExists(MStrings.RemoveBrackets(sResult1, "[", "]"), sConstantValue) Then
                                vResult = sConstantValue
                            ElseIf MStrings.StartsWithAny(sResult1, "MsgBox(", "MsgBox (") Then
                                sParams = MStrings.GetContentInParenthesis(sResult1, "(", ")", False)
                                ParseMsgBoxParameters(sParams, sValue, iButtons, sTitle, Nothing, DicArr)
                                vResult = MsgBox(sValue, iButtons, sTitle)
                            ElseIf MStrings.StartsWithAny(sResult1, "InputBox") Then
                                sParams = MStrings.GetContentInParenthesis(sResult1, "(", ")", False)
                                ParseInputBoxParameters(sParams, sValue, sTitle, sDefault, Nothing, DicArr)
                                sValue = MStrings.RemoveOuterQuotes(sValue)
                                sTitle = MStrings.RemoveOuterQuotes(sTitle)
                                sDefault = MStrings.RemoveOuterQuotes(sDefault)
                                vResult = InputBox(sValue, sTitle, sDefault)
                            ElseIf MStrings.StartsWith(sResult1, "ExecuteSQL", False) Then
                                Debug.Assert(Not MStrings.Contains(sResult1, "bNonexistent", False, 0))
                                vResult = DoExecuteSQL(sResult1, DicArr, 0, sLastErrorDescription, sConnString, sDataTypeName, False)
                                Debug.Assert(Not IsNothing(sResult1))
                                ' An SQL failure that returns Nothing is reported with its 1-based
                                ' line number. When the ExecuteSql argument is a variable, the SQL
                                ' text it holds is added. The run then stops with "ERROR".
                                If sLastErrorDescription > "" And IsNothing(vResult) Then
                                    sMessage = sLastErrorDescription & vbCr & vbCr & "Строка " & CStr(lPos + 1) & ":" & vbCr & sCodeLine
                                    If MStrings.Contains(sCodeLine, "ExecuteSql(", False, lFoundPos) Then
                                        sIndex = MStrings.GetContentInParenthesis(Mid(sCodeLine, lFoundPos), "(", ")", False)
                                        If DicArr.ContainsKey(sIndex) Then
                                            sSql = DicArr(sIndex)
                                            sMessage = sMessage & vbCr & vbCr & "SQL: " & sSql
                                        End If
                                    End If
                                    MsgBox(sMessage, MsgBoxStyle.Exclamation, "ERROR")
                                    Debug.Assert(Day(Now) = 22)
                                    sExitFor = "ERROR"
                                    GoTo ExitFunction
                                End If
                            ElseIf MStrings.IsInDblQuotes(sResult1, True) Then
                                vResult = ParseAfterEqual(sResult1, bIsSet, oObject, False, "")
                                Debug.Assert(True)
                            ElseIf MStrings.IsInDblQuotes(sResult1, False) Then
                                vResult = ParseAfterEqual(sResult1, bIsSet, oObject, bFound, "")
                                Debug.Assert(True)
                            ElseIf MStrings.IsInQuotes(sResult1, False, True) Then
                                vResult = MStrings.RemoveQuotes(sResult1, False, False)
                                Debug.Assert(Not MSql.ContainsBookmarksInAngles(CStr(vResult), "<", ">", False, True) Or Day(Now) = 24)
                                Debug.Assert(True)
                            ElseIf UCase(sResult1) = "TRUE" Then
                                vResult = True
                            ElseIf UCase(sResult1) = "FALSE" Then
                                vResult = False
                            ElseIf sResult1 Like "?####-##-##?" And MStrings.LeftAndRightCharEqualTo(sResult1, "#") Then
                                vResult = IxbeVex.MSql.ParseDate(sResult1)
                            ElseIf IsNumeric(sResult1) Then
                                ' Integer text becomes Long and other numeric text becomes Double,
                                ' so "12" is stored as 12 and "1.5" as 1.5. Text that is not
                                ' numeric as written is retried with its dot replaced by a comma.
                                If MNumbers.IsIntegerNumber(sResult1) Then
                                    vResult = CLng(sResult1)
                                Else
                                    vResult = CDbl(sResult1)
                                End If
                            ElseIf IsNumeric(MNumbers.ReplaceDotToComma(sResult1)) Then
                                vResult = MNumbers.MyCDbl(MNumbers.ReplaceDotToComma(sResult1), "")
                                Debug.Assert(TypeName(vResult) = "Double")
                            ElseIf IxbeVex.MSql.IsExpression(sResult2, False, "", "", "") Then
                                ' For SQL text or & concatenations, every variable used must be
                                ' declared; otherwise the run stops with "ERROR" after a warning.
                                If IxbeVex.MSql.IsSqlCommand(sResult2, True, "") Or MStrings.Contains(sResult2, " & ", False, 0) Then
                                    If VerifyIfConcatenationVariableDefined(sResult2, sUndeclaredVariable) Then
                                        Debug.Assert(True)
                                    Else
                                        sMessage = GetUndeclaredVariableMessage(sResult1, sUndeclaredVariable)
                                        MsgBox(sMessage, MsgBoxStyle.Exclamation, "ERROR")
                                        sExitFor = "ERROR"
                                        GoTo ExitFunction
                                    End If
                                Else
                                    Debug.Assert(True)
                                End If
                                s = MReplace.ReplaceSomethingInAngles(sResult1, Nothing, 0, "", "?", True, True, True)
                                sResult1 = s
                                If bIsSet Then
                                    vResult = ParseAfterEqual(sResult1, bIsSet, oObject, False, "")
                                    Debug.Assert(TypeName(vResult) > "")
                                Else
                                    Debug.Assert(Not MStrings.StartsWith(sResult1, "Replace(sFeature, vbCr, ", False) Or Day(Now) = 26)
                                    Debug.Assert(Not MStrings.Contains(sResult1, "INSERT INTO tblMain(", False, 0))
                                    Debug.Assert(Not MStrings.StartsWith(sResult1, "RecordsToString(SELECT COUNT", False))
                                    Debug.Assert(Not MStrings.Contains(sCodeLine, "VPs = (Ds - TPs) / Qp", False, 0))
                                    Debug.Assert(Not sResult1 = "Len(sResult)")
                                    vResult = ParseAfterEqual(sResult1, bIsSet, oObject, bFound, sDataTypeName)
                                    If sDataTypeName = "" Then
                                        sDataTypeName = TypeName(vResult)
                                    End If
                                    bIsFractional = IxbeVex.MDatasets.FractionalNumericFieldTypeByTypeName(sDataTypeName)
                                    If bIsFractional Then
                                        ' IsSqlCommand returns a Boolean, and the absolute value
                                        ' turns True (-1) into "1". A fractional result then has
                                        ' its comma changed to a dot for SQL, so 1,5 becomes 1.5.
                                        sIsSqlCommand = CStr(MNumbers.MyAbs(IxbeVex.MSql.IsSqlCommand(MStrings.MyTrim(MStrings.RemoveAllStartSubstrs(sCodeLine, False, "(", "ExecuteSQL", """"), ""), True, "")))
                                        If sIsSqlCommand = "1" Then
                                            vResult = MNumbers.ReplaceCommaToDot(CStr(vResult))
                                        End If
                                    End If
                                    ' A database null becomes the text "NULL", so it can be placed
                                    ' into later SQL.
                                    If IsDBNull(vResult) Then
                                        vResult = "NULL"
                                    End If
                                    If IsArray(vResult) Then
                                        Debug.Assert(True)
                                    Else
                                        ' A result that is itself a known function call without
                                        ' operators is evaluated once more, so a function that
                                        ' returns another call is resolved.
                                        If MVBScript1.StartsWithKnownFunction(CStr(vResult), sFunctionType, "", "") Then
                                            If IxbeVex.MSql.ContainsOperator(CStr(vResult), False, False, False, sOperator, 0, "", "") Then
                                                Debug.Assert(True)
                                            Else
                                                vResult = ParseCodeLineAndCall(CStr(vResult), False, DicArr, Nothing, bIsSet, Nothing)
                                                Debug.Assert(TypeName(vResult) > "")
                                                Debug.Assert(CStr(vResult) > "")
                                            End If
                                        End If
                                    End If
                                End If
                            ElseIf DicArr.ContainsKey(sResult1) Then
                                vResult = MVBScript.ReadValue(sResult1, DicArr, Nothing, "")
                            ElseIf sResult1 Like "?*(#*)" And DicArr.ContainsKey(MStrings.BeforeParenthesis(sResult1, "(", "")) Then
                                vResult = MVBScript.ReadValue(sResult1, DicArr, Nothing, "")
                            ElseIf MVBScript.IsKnownFunction(MStrings.BeforeSubstr(sResult1, "(", False, 1, True, True, False, 0), sFunctionType) Then
                                vResult = ParseCodeLineAndCall(sResult1, False, DicArr, Nothing, bIsSet, Nothing)
                                Debug.Assert(TypeName(vResult) > "")
                            ElseIf MStrings.Contains(sResult1, ".", False, 0) And DicArr.ContainsKey(MStrings.BeforeNearestSubstr(sResult1, True, ".", "(")) Then
                                If DicArr.ContainsKey(MStrings.BeforeDot(sResult1)) Then
                                    sObject = MStrings.BeforeDot(sResult1)
                                    sObjectProperty = MStrings.AfterDot(sResult1)
                                    s = MVBScript.ReadObjectPropertyOrDoMethod(sObject, sObjectProperty, DicArr, Nothing, sSuccess)
                                    If sSuccess = "1" Then
                                        vResult = s
                                    Else
                                        Debug.Assert(Day(Now) = 29)
                                        sResult1 = sResult1
                                    End If
                                Else
                                    If MSql.ContainsBookmarksInAngles(sResult1, "<", ">", False, True) Then
                                        s = MReplace.ReplaceSomethingInAngles(sResult1, Nothing, 0, "", "?", True, True, True)
                                        sResult1 = s
                                    End If
                                End If
                                If IsNothing(vResult) Then
                                    If bIsSet Then
                                        vResult = ParseAfterEqual(sResult1, bIsSet, oObject, False, "")
                                        Debug.Assert(TypeName(vResult) > "")
                                    Else
                                        vResult = ParseAfterEqual(sResult1, bIsSet, oObject, bFound, "")
                                        Debug.Assert(TypeName(vResult) > "")
                                    End If
                                End If
                            Else
                                Debug.Assert(Day(Now) = 23)
                                Debug.Assert(Not MStrings.Contains(sResult1, "SELECT StrahVznos", False, 0))
                                ' In the last resort, a result of Nothing or False from the call
                                ' by name leaves the expression's own text as the value.
                                vResult = MyCallByName(sResult1, 1, a_vParams, sCodeLine, bIsSet, Nothing, Nothing)
                                Debug.Assert(Not MStrings.Contains(CStr(vResult), "0 - vbEmptyString", False, 0))
                                If Not IsNothing(vResult) Then
                                    If vResult = False Then
                                        vResult = sResult1
                                    Else
                                        vResult = vResult
                                    End If
                                Else
                                    vResult = sResult1
                                End If
                            End If
                            If bIsTrim Then
                                vResult = Trim(CStr(vResult))
                            End If
                            ' Values built from CHR( are written straight into the dictionary; all
                            ' other values go through AssignValue.
                            If MStrings.StartsWith(sResult, "CHR(", False) Then
                                If bIsSet Then
                                    DicArr(sName) = vResult
                                Else
                                    DicArr(sName) = vResult
                                End If
                            Else
                                MVBScript.AssignValue(sName, vResult, DicArr, bIsSet, sExecuteResult)
                            End If
                        Else
                            ' Lines beginning with LOOP are tolerated here. Any other undeclared
                            ' target shows a warning and ends the run with "ERROR".
                            If MStrings.LikesAny(sCodeLine, False, "LOOP*") Then
                                Debug.Assert(True)
                            Else
                                sMessage = GetUndeclaredVariableMessage(sCodeLine, sName)
                                MsgBox(sMessage, MsgBoxStyle.Exclamation, "ERROR")
                                sExitFor = "ERROR"
                            End If
                        End If
                    End If
                ElseIf MStrings.LikesAny(sCodeLine, False, "LOOP*") Then
                    Debug.Assert(True)
                ElseIf MVBScript.ProcedureExists(MStrings.BeforeNearestSubstr(sCodeLine, True, " ", "(")) Then
                    sExpression = sCodeLine
                    sExpression = MVBScript.FindAndReplaceVariablesWithValues(sExpression, DicArr, "", False, Nothing)
                    vResult = ExecuteProcedure(sExpression, "", 0, Nothing)
                ElseIf UCase(sCodeLine) Like "EXECUTESQL*" Then
                    DoExecuteSQL(sCodeLine, DicArr, 0, "", "", "", False)
                    bSqlCommandsWas_out = True
                ElseIf MVBScript.IsKnownFunction(MStrings.BeforeSpaceOrParenthesis(sCodeLine, ""), sFunctionType) Then
                    vResult = ParseCodeLineAndCall(sCodeLine, False, DicArr, Nothing, False, Nothing)
                    Debug.Assert(TypeName(vResult) > "")
                ElseIf sCodeLine = "" Then
                    Debug.Assert(True)
                ElseIf sCodeLine Like "[А-я]*" Then
                    Debug.Assert(True)
                Else
                    ' Anything left is read as a procedure name followed by parameters, which are
                    ' resolved against the variable store and called by name.
                    DivideProcedureAndParams(sCodeLine, sProcedureName, sParamsString, Nothing, Nothing, Nothing)
                    a_vParams = MVBScript.ParseParamsIntoArray(sParamsString, DicArr)
                    vResult = MyCallByName(sProcedureName, 1, a_vParams, sCodeLine, False, Nothing, DicArr)
                End If
            End If

            ' The error check runs after every line, blank ones included. It copies the flag into
            ' sError_out and leaves the loop.
            If sExitFor Like "ERROR*" Then
                Debug.Assert(Day(Now) = 6)
                Class_Finalize()
                sError_out = sExitFor
                sExitFor = ""
                Exit For
            End If
        Next
        Debug.Assert(sCodeLine >= "")
        Debug.Assert(Not MStrings.ContainsAny(sExpression, True, "vbEmptyString", "vbCr"))
        ' At the normal end of the loop, only a top-level run finalises the class state.
        If Not bLocalCall Then
            Class_Finalize()
        End If
        Exit Function

' Early exits arrive here with the return value already set by Return, If or Select Case, or still
' Nothing. Local runs leave the shared state untouched.
ExitFunction:
        If bLocalCall Then
            Debug.Assert(True)
        Else
            Class_Finalize()
        End If
        Exit Function

' This label is reached only while On Error GoTo is active, either because bErrorHandler was set
' or after a connection Open. The current line text is passed to the handler.
ErrorHandler:
        MMisc.ErrorHandler("ExecuteScript", sCodeLine, "", 0, "")
    End Function

End Class
