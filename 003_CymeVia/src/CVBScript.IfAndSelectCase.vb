' Interprets the text of VBScript control-flow statements: it splits For headers, picks and runs
' the body of If/ElseIf/Else and Select Case blocks, gathers Do…Loop bodies line by line, and
' evaluates expressions through the Windows ScriptControl. Block text arrives as lines joined by
' vbCr. Conditions are resolved against a variable table, and the chosen body goes back to
' ExecuteVBScript. Exit and error signals move between nested blocks through the session value
' "g_sGlobalOperation". The Select Case selector is kept in the field m_sSelectCaseSelector, so a
' block's header line must be processed before its later Case lines. Most routines run under On
' Error Resume Next, so a failing statement is skipped and the routine carries on.
Imports System.Web
Imports IxbeVex

Partial Public Class CVBScript
    ''' <summary>
    ''' Set only when a block starting with "Select Case" is processed, and read when later Case
    ''' lines are rewritten. A call on a block that starts with a Case line uses whatever selector
    ''' the last header call left here.
    ''' </summary>
    Private m_sSelectCaseSelector As String

    ''' <summary>
    ''' Emulation of VBScript construction - For <sCounterVariable_out> = <sStartCounterValue_out> To <sMaxCounterValue_out>
    ''' </summary>
    ''' <param name="sForNextFirstLine"></param>
    ''' <param name="sCounterVariable_out"></param>
    ''' <param name="sStartCounterValue_out"></param>
    ''' <param name="sMaxCounterValue_out"></param>
    ''' <param name="dicVarsTable"></param>
    ''' <remarks></remarks>
    Private Sub ParseForNextFirstLine(ByVal sForNextFirstLine As String,
                                      ByRef sCounterVariable_out As String,
                                      ByRef sStartCounterValue_out As String,
                                      ByRef sMaxCounterValue_out As String,
                                      Optional ByRef sStep_out As String = "",
                                      Optional ByRef dicVarsTable As Dictionary(Of String, String) = Nothing)
        ' Any exception here is skipped and the next statement runs. An example is Left with a
        ' negative length when the line has no "=", so some outputs can stay empty.
        On Error Resume Next
        ' The outputs are cleared first, so a failure part-way leaves empty strings rather than
        ' the caller's old values.
        sCounterVariable_out = ""
        sStartCounterValue_out = ""
        sMaxCounterValue_out = ""
        sStep_out = ""
        Dim bIsArray As Boolean
        Dim iPos As Integer, k As Integer, sTmp As String
        Dim sCodeLine As String = sForNextFirstLine
        ' Once "For " is removed, a header such as "For i = 1 To n Step 2" leaves "i = 1 To n Step
        ' 2", which the next steps split at "=", " To " and " Step ".
        sCodeLine = Trim(MStrings.RemoveStartSubstr(sCodeLine, "For ", False, False))
        k = InStr(1, sCodeLine, "=")
        Debug.Assert(k > 0)
        sCounterVariable_out = Trim(Left(sCodeLine, k - 1))
        sCodeLine = Trim(Mid(sCodeLine, k + 1))
        ' Only the token before the first space is taken as the start value, so the start must be
        ' written without spaces.
        sStartCounterValue_out = MStrings.BeforeSpace(sCodeLine)

        sCodeLine = Trim(MStrings.AfterSubstr(sCodeLine, " To ", False, 1, False, False, 1, 0))
        If MStrings.Contains(sCodeLine, " Step ", False, iPos) Then
            sStep_out = Trim(MStrings.AfterSubstr(sCodeLine, " Step ", False, 1, False, False, 1, 0))
            sMaxCounterValue_out = Left(sCodeLine, iPos)
        Else
            sMaxCounterValue_out = sCodeLine
        End If
        ' Outer parentheses are removed, so "(n - 1)" is tested below as "n - 1".
        If MStrings.IsInParenthesis(sMaxCounterValue_out, "(", ")", False, False) Then
            sMaxCounterValue_out = MStrings.RemoveOuterParentheses(sMaxCounterValue_out, "(", ")")
        End If
        If MSql.ContainsBookmarksInAngles(sMaxCounterValue_out, "<", ">", False, True) Then
        End If
        ' A UBound or LBound call on a name that is in the table only sets bIsArray. That skips
        ' the expression evaluation below, and the text is then resolved by the substitution at
        ' the end.
        If UCase(sMaxCounterValue_out) Like "UBOUND(*)" Then
            sTmp = MStrings.GetContentInParenthesis(sMaxCounterValue_out, "(", ")", False)
            If dicVarsTable.ContainsKey(sTmp) Then
                bIsArray = True
            End If
        ElseIf UCase(sMaxCounterValue_out) Like "LBOUND(*)" Then
            sTmp = MStrings.GetContentInParenthesis(sMaxCounterValue_out, "(", ")", False)
            If dicVarsTable.ContainsKey(sTmp) Then
                bIsArray = True
            End If
        End If
        If Not bIsArray Then
            Dim sRetRunSQL As String = ""
            ' An expression or arithmetic bound has its variables replaced from m_dicVarsTable and
            ' is computed by CDb.ExecExpression. For example, "n - 1" with n holding "10" is
            ' evaluated as "10 - 1". A plain bound only gets substitution from the table passed
            ' in.
            If IxbeVex.MSql.IsExpression(sMaxCounterValue_out, False, "", "", sRetRunSQL) Or IxbeVex.MSql.ContainsMathOperator(sMaxCounterValue_out, "", 0, False) Then
                sMaxCounterValue_out = MVBScript.FindAndReplaceVariablesWithValues(sMaxCounterValue_out, m_dicVarsTable, "", False, Nothing)
                sRetRunSQL = ""
                sMaxCounterValue_out = CDb.ExecExpression(sMaxCounterValue_out, Nothing, 0, "", False, "", "", "", "0", "", False, sRetRunSQL, "", -1, False)
            Else
                sMaxCounterValue_out = MVBScript.FindAndReplaceVariablesWithValues(sMaxCounterValue_out, dicVarsTable, "", False, Nothing)
            End If
        End If
        ' The start value gets variable substitution only; no expression is evaluated for it.
        If Not IsNumeric(sStartCounterValue_out) Then
            sStartCounterValue_out = MVBScript.FindAndReplaceVariablesWithValues(sStartCounterValue_out, dicVarsTable, "", False, Nothing)
        End If
        ' A bound that is still not numeric is either a stored variable, replaced by its value, or
        ' text that is substituted and then has its quotation removed.
        If Not IsNumeric(sMaxCounterValue_out) Then
            If dicVarsTable.ContainsKey(sMaxCounterValue_out) Then
                sMaxCounterValue_out = m_dicVarsTable(sMaxCounterValue_out)
            Else
                sMaxCounterValue_out = MStrings.RemoveQuotation(MVBScript.FindAndReplaceVariablesWithValues(sMaxCounterValue_out, dicVarsTable, "", False, Nothing))
            End If
        End If
        ' With no Step clause sStep_out is "", which is not numeric, so substitution also runs on
        ' the empty string.
        If Not IsNumeric(sStep_out) Then
            sStep_out = MVBScript.FindAndReplaceVariablesWithValues(sStep_out, dicVarsTable, "", False, Nothing)
        End If
    End Sub


    ''' <summary>
    ''' Emulate {if <expression> then ...} construcion
    ''' 
    ''' </summary>
    ''' <param name="sIfThenConstruction"></param>
    ''' <param name="sFirstLine_out"></param>
    ''' <param name="bFirstLineCompareResult_out"></param>
    ''' <remarks></remarks>
    Private Function EmulateIfThenConstruction(ByVal sIfThenConstruction As String,
                                               Optional ByRef sFirstLine_out As String = "",
                                               Optional ByRef bFirstLineCompareResult_out As Boolean = False,
                                               Optional ByVal oGridOrForm As Object = Nothing) As Object
        On Error Resume Next
        ' Reset first, so every early exit reports the condition as False.
        bFirstLineCompareResult_out = False
        sIfThenConstruction = MStrings.MyTrim(sIfThenConstruction, "")
        Dim bFound As Boolean

        ' An empty text or a lone "end if" (any case) ends the chain of recursive Else calls. The
        ' result is then Nothing.
        If sIfThenConstruction = "" Or LCase(sIfThenConstruction) = "end if" Then
            Exit Function
        End If
        ' Read before the body runs and read again after it, because the body may set a new
        ' operation.
        Dim g_sGlobalOperation As String = CStr(HttpContext.Current.Session("g_sGlobalOperation"))
        Dim iPos As Integer, iRecursiveDepth As Integer
        Dim sTmp As String
        Dim sIfThenBlock As String
        Dim sError As String
        Dim sIfThenLine As String
        Dim sElseStatemnt As String
        Dim sBlockInIfThen As String
        Dim sEndIfStatement As String
        Dim res As Object

        sIfThenBlock = MStrings.MyTrim(sIfThenConstruction, "")
        ' The header is everything before the first vbCr, so block lines must be separated by
        ' vbCr.
        sIfThenLine = MStrings.MyTrim(MStrings.BeforeSubstr(sIfThenBlock, vbCr, False, 1, True, True, False, 0), "")
        sTmp = MReplace.ReplaceSomethingInAngles(sIfThenLine, Nothing, 0, "", "?", True, True, True)
        sIfThenLine = sTmp
        ' The header is kept so it can be stripped from the block below. ParseIfThenFirstLine
        ' later rewrites it through its ByRef parameter.
        sFirstLine_out = sIfThenLine

        sIfThenLine = Trim(MStrings.RemoveStartAndEndSubstrs(sIfThenLine, "If ", "Then", False))
        ' A condition that is only a variable name becomes "<value> = True". For example, flag
        ' holding "False" gives "False = True".
        If m_dicVarsTable.ContainsKey(sIfThenLine) Then
            sIfThenLine = m_dicVarsTable(sIfThenLine) & " = True"
        Else
            sTmp = MVBScript.FindAndReplaceVariablesWithValues(sIfThenLine, m_dicVarsTable, "", False, Nothing)
            Debug.Assert(MStrings.OpenCloseParenthesisEqual(sTmp, 0, 0, False, "", True) Or _
                         (Now.Day = 4))
            sIfThenLine = sTmp
        End If
        ' The last line is only asserted to be an End If form; nothing rejects a block without
        ' one.
        sEndIfStatement = MStrings.MyTrim(MStrings.AfterSubstrRev(sIfThenBlock, vbCr, False, False, False, -1, 0), "")
        Debug.Assert(MStrings.EndsWithAny(sEndIfStatement, New String() {"End If", "EndIf"}) Or _
                     (Now.Day = 4))
        ' The call replaces sFirstLine_out with the bare condition, for example "x = 1" from "If x
        ' = 1 Then". If(...) supplies an empty table when m_dicVarsTable is Nothing.
        bFirstLineCompareResult_out = ParseIfThenFirstLine(sIfThenLine, sFirstLine_out, If(m_dicVarsTable, New Dictionary(Of String, String)))
        ' The rewritten header usually no longer prefixes the block. In that case bFound stays
        ' False, and the fallback drops everything up to the first vbCr instead.
        sIfThenBlock = MStrings.MyTrim(MStrings.RemoveStartSubstr(sIfThenBlock, sFirstLine_out, False, bFound), "")
        If Not bFound Then
            sIfThenBlock = MStrings.MyTrim(MStrings.AfterSubstr(sIfThenBlock, vbCr, False, 1, False, False, 1, 0), "")
        End If

        ' iPos is used below as the start of the remaining Else/ElseIf text inside sIfThenBlock; 0
        ' means there is none.
        sBlockInIfThen = GetTrulyBlock(sIfThenBlock, iPos)

        If bFirstLineCompareResult_out Then
            If sBlockInIfThen > "" Then
                res = ExecuteVBScript(sBlockInIfThen, True, False, oGridOrForm, "", sError, False)
                ' The body may have asked to return, quit or exit, or may have failed, so the flag
                ' is read again before it is mapped.
                g_sGlobalOperation = CStr(HttpContext.Current.Session("g_sGlobalOperation"))
            End If
            ' Errors and return or quit requests all collapse to "EXIT". The session keeps an error
            ' as "ERROR", which the loops test.
            If g_sGlobalOperation Like "ERROR*" Or sError Like "ERROR*" Then
                g_sGlobalOperation = "EXIT"
                HttpContext.Current.Session("g_sGlobalOperation") = "ERROR"
            ElseIf MStrings.EqualsAny(g_sGlobalOperation, New String() {"RETURN", "WScript.Quit", "EXIT SUB", "EXIT FUNCTION"}) Then
                Debug.Assert(True)
                g_sGlobalOperation = "EXIT"
                HttpContext.Current.Session("g_sGlobalOperation") = g_sGlobalOperation
            ElseIf MStrings.EqualsAny(g_sGlobalOperation, New String() {"EXIT"}) Then
                Debug.Assert(True)
            End If
        ElseIf iPos > 0 Then
            'Execute block after else statement
            sElseStatemnt = MStrings.MyTrim(Mid(sIfThenBlock, iPos), "")
            iRecursiveDepth = iRecursiveDepth + 1
            If iRecursiveDepth > 99 Then
                Exit Function
            End If
            ' The Else/ElseIf remainder is processed as a fresh If construction. A bare "Else"
            ' header reaches ParseIfThenFirstLine as "Else", which always yields True, so that
            ' body runs.
            res = EmulateIfThenConstruction(sElseStatemnt, "", False, oGridOrForm)
            Debug.Assert(True)
        Else
            Debug.Assert(Now.Day = 5)
            ' The condition was false and no else position was found. A leading "Else" is cut off
            ' by taking text from position 5, and "ElseIf" is excluded by the "If" test.
            If MStrings.StartsWith(sIfThenBlock, "Else", False) Then
                sElseStatemnt = MStrings.MyTrim(Mid(sIfThenBlock, 5), "")
                If Not MStrings.StartsWith(sElseStatemnt, "If", False) Then
                    ' A trailing "End If" or "Else" is removed before running, so "Else" + vbCr +
                    ' "x = 1" + vbCr + "End If" executes just "x = 1".
                    If MStrings.EndsWith(sElseStatemnt, "End If", False) Then
                        sElseStatemnt = MStrings.MyTrim(MStrings.RemoveEndSubstr(sElseStatemnt, "End If", False, True), "")
                    ElseIf MStrings.EndsWith(sElseStatemnt, "Else", False) Then
                        sElseStatemnt = MStrings.MyTrim(MStrings.RemoveEndSubstr(sElseStatemnt, "Else", False, True), "")
                    End If
                    res = ExecuteVBScript(sElseStatemnt, True, False, oGridOrForm, "", sError, False)
                End If
            End If
        End If
        Return res
    End Function


    ''' <summary>
    ''' parses {If (a condition) Then} construction - for parseing IF THEN {<sExpressionOut>} END IF 
    ''' </summary>
    ''' <returns>Boolean - result of parseing <sIfThenFirstLine> construction</returns>
    ''' <param name="sIfThenFirstLine">If <objTarget> = <objSource> Then</param>
    ''' <param name="sFirstLineInit">result of parseing <sIfThenFirstLine> construction - Boolean true/false</param>
    ''' <remarks></remarks>
    Private Function ParseIfThenFirstLine(ByVal sIfThenFirstLine As String, _
                                          Optional ByRef sFirstLineInit As String = "", _
                                          Optional ByRef dicVarsTable As Dictionary(Of String, String) = Nothing) As Boolean
        On Error Resume Next
        Dim bRes As Boolean, sValue As String, sCompResult As String = ""
        Dim iPos As Integer
        Dim sVariable As String, sOperator As String
        Dim sSideFirstLine As String

        sOperator = ""

        ' An "Else" header always counts as true, and sFirstLineInit is left unchanged on this
        ' path.
        If UCase(Trim(sIfThenFirstLine)) = "ELSE" Then
            bRes = True
            ParseIfThenFirstLine = bRes
            Exit Function
        End If

        sSideFirstLine = sIfThenFirstLine
        ' Both copies are stripped of If/ElseIf and Then. sFirstLineInit is ByRef, so the caller
        ' receives the stripped header.
        sSideFirstLine = DoPureIfThenLine(sSideFirstLine)
        sFirstLineInit = DoPureIfThenLine(sFirstLineInit)

        ' Lines with logical operators skip the empty-value shortcuts below and go straight to the
        ' general comparison.
        If IxbeVex.MSql.ContainsLogicalOperators(sSideFirstLine, "", vbBinaryCompare) Then
            bRes = MVBScript.CompareLogicalLine(sSideFirstLine, dicVarsTable)
        Else
            ' The operator is looked for in the header as written, not in the substituted line, so
            ' the shortcuts below see variable names rather than values.
            If IxbeVex.MSql.ContainsOperator(sFirstLineInit, True, True, True, sOperator, iPos, sVariable, sValue) Then

                ' Both sides are recomputed from iPos and the operator length, replacing what
                ' ContainsOperator returned.
                sVariable = Trim(Left(sFirstLineInit, iPos - 1))
                sValue = Trim(Mid(sFirstLineInit, iPos + Len(sOperator)))
                Debug.Assert(sOperator > "")
                ' Comparison with "" or '' tests emptiness directly. For example, with name
                ' holding "Bob", `name = ""` sets "0" (False); with name holding "" or "NULL" it
                ' sets "1" (True).
                If dicVarsTable.ContainsKey(sVariable) And sOperator = "=" And MStrings.EqualsAny(sValue, New String() {"""""", "''"}) Then
                    If dicVarsTable(sVariable) > "" And Not UCase(dicVarsTable(sVariable)) = "NULL" Then
                        sCompResult = "0"
                    Else
                        sCompResult = "1"
                    End If
                ElseIf dicVarsTable.ContainsKey(sVariable) And MStrings.EqualsAny(sOperator, New String() {"<>", ">"}) And MStrings.EqualsAny(sValue, New String() {"""""", "''"}) Then
                    If dicVarsTable(sVariable) > "" And Not UCase(dicVarsTable(sVariable)) = "NULL" Then
                        sCompResult = "1"
                    Else
                        sCompResult = "0"
                    End If
                ElseIf MStrings.EqualsAny(sVariable, New String() {"""""", "''"}) And sOperator = "=" And dicVarsTable.ContainsKey(sValue) Then
                    If dicVarsTable(sValue) > "" And Not UCase(dicVarsTable(sValue)) = "NULL" Then
                        sCompResult = "0"
                    Else
                        sCompResult = "1"
                    End If
                ElseIf MStrings.EqualsAny(sVariable, New String() {"""""", "''"}) And MStrings.EqualsAny(sOperator, New String() {"<>", "<"}) And dicVarsTable.ContainsKey(sValue) Then
                    If dicVarsTable(sValue) > "" And Not UCase(dicVarsTable(sValue)) = "NULL" Then
                        sCompResult = "1"
                    Else
                        sCompResult = "0"
                    End If
                End If
            End If
            ' A shortcut result "0"/"1" is converted directly. Otherwise the substituted line goes
            ' to CompareLogicalLine with the given table.
            If sCompResult > "" Then
                bRes = MNumbers.CBoolPS(sCompResult)
            Else
                bRes = MVBScript.CompareLogicalLine(sSideFirstLine, dicVarsTable)
            End If
        End If
        ParseIfThenFirstLine = bRes
    End Function

    ''' <summary>
    ''' Strips a leading "ElseIf " or "If " and a trailing " Then", so "ElseIf a &gt; 1 Then"
    ''' becomes "a &gt; 1". Unlike its callers, it has no error trap.
    ''' </summary>
    Private Function DoPureIfThenLine(ByVal sIfThenLine As String) As String
        Dim sTmp As String
        sTmp = Trim(sIfThenLine)
        sTmp = MStrings.RemoveAllStartSubstrs(sTmp, False, New String() {"ElseIf ", "If "})
        sTmp = MStrings.RemoveEndSubstr(sTmp, " Then", False, True)
        Return sTmp
    End Function

    ''' <summary>
    ''' Handles one Case per call and recurses on the rest of the block. The recursion relies on
    ''' m_sSelectCaseSelector keeping the selector from the header call.
    ''' </summary>
    Private Function EmulateSelectCaseConstruction(ByVal sSelectCaseConstruction As String) As Object
        On Error Resume Next
        Dim bCompareRes As Boolean

        ' An empty text or "end select" stops the recursion. No path assigns a result, so the
        ' function returns Nothing.
        If Trim(sSelectCaseConstruction) = "" Or LCase(sSelectCaseConstruction) = "end select" Then
            Exit Function
        End If
        Dim iRecursiveDepth As Integer, iPos As Integer
        Dim sTmp As String
        Dim sFirstLine As String
        Dim sSelectBlock As String
        Dim sError As String
        Dim sBlockInSelect As String
        Dim sSelect_FirstLine As String
        Dim sElseStatemnt As String
        Dim sEndIfStatement As String
        Dim sSelectVarValue As String
        Dim sCaseVarValue As String
        Dim sFirstCaseLine As String

        sSelectBlock = MStrings.MyTrim(sSelectCaseConstruction, "")
        sTmp = MReplace.ReplaceSomethingInAngles(sSelectBlock, Nothing, 0, "", "?", True, True, False)
        sSelectBlock = sTmp
        sSelect_FirstLine = MStrings.MyTrim(MStrings.BeforeSubstr(sSelectBlock, vbCr, False, 1, True, True, False, 0), "")
        Debug.Assert(MStrings.StartsWithAny(sSelect_FirstLine, New String() {"Select Case ", "Case Else", "Case "}))
        ' Under a header, the first Case is the second line, found between the first and second
        ' vbCr.
        sFirstCaseLine = MStrings.MyTrim(MStrings.AfterAndBeforeSubstr(sSelectBlock, vbCr, vbCr, True, False, False, True, 1, ""), "")
        sEndIfStatement = MStrings.MyTrim(MStrings.AfterSubstrRev(sSelectBlock, vbCr, False, False, False, -1, 0), "")
        Debug.Assert(sEndIfStatement = "End Select")

        ' A header call consumes both the header and its first Case line. After the removals
        ' below, the block starts at that Case's body.
        If MStrings.StartsWith(sSelect_FirstLine, "SELECT CASE", False) Then
            Me.m_sSelectCaseSelector = Trim(MStrings.RemoveStartSubstr(sSelect_FirstLine, "Select Case ", False, False))
            ' Example: header "Select Case x" with first line "Case 5" gives m_sSelectCaseSelector = "x" and
            ' sFirstLine = "x Is 5".
            sFirstLine = Trim(m_sSelectCaseSelector & " Is " & MStrings.RemoveAllStartSubstrs(sFirstCaseLine, False, New String() {"Case ", "Is "}))
            ' The selector side and the case side are each resolved against m_dicVarsTable and
            ' compared with "=".
            ParseSelectCaseFirstLine(sFirstLine, sSelectVarValue, sCaseVarValue)
            sSelectVarValue = MVBScript.PrepareCodeSideForCompare(sSelectVarValue, m_dicVarsTable)
            sCaseVarValue = MVBScript.PrepareCodeSideForCompare(sCaseVarValue, m_dicVarsTable)
            bCompareRes = MNumbers.CompareTwoValues(sSelectVarValue, sCaseVarValue, "=", "", False, Nothing)
            sSelectBlock = MStrings.MyTrim(MStrings.RemoveStartSubstr(sSelectBlock, sSelect_FirstLine, False, False), "")
            sSelectBlock = MStrings.MyTrim(MStrings.RemoveStartSubstr(sSelectBlock, sFirstCaseLine, False, False), "")
        ElseIf MStrings.StartsWith(sSelect_FirstLine, "CASE ELSE", False) Then
            bCompareRes = True
            sSelectBlock = MStrings.MyTrim(MStrings.RemoveStartSubstr(sSelectBlock, sSelect_FirstLine, False, False), "")
        ElseIf MStrings.StartsWith(sSelect_FirstLine, "CASE ", False) Then
            sFirstLine = Trim(m_sSelectCaseSelector & " Is " & MStrings.RemoveAllStartSubstrs(sSelect_FirstLine, False, New String() {"Case ", "Is "}))
            ParseSelectCaseFirstLine(sFirstLine, sSelectVarValue, sCaseVarValue)
            sSelectVarValue = MVBScript.PrepareCodeSideForCompare(sSelectVarValue, m_dicVarsTable)
            sCaseVarValue = MVBScript.PrepareCodeSideForCompare(sCaseVarValue, m_dicVarsTable)
            bCompareRes = MNumbers.CompareTwoValues(sSelectVarValue, sCaseVarValue, "=", "", False, Nothing)
            sSelectBlock = MStrings.MyTrim(MStrings.RemoveStartSubstr(sSelectBlock, sSelect_FirstLine, False, False), "")
        End If

        ' The current Case body ends at the nearest "Case " or "End Select". From that point the
        ' rest of the block is either skipped (after a match) or passed on.
        iPos = MStrings.GetNearestSubstrIn(sSelectBlock, False, New String() {"Case ", "End Select"})
        Debug.Assert(iPos > 0)
        If bCompareRes Then
            If iPos > 0 Then
                sBlockInSelect = MStrings.MyTrim(Left(sSelectBlock, iPos - 1), "")
                Call ExecuteVBScript(sBlockInSelect, True, False, Nothing, "", sError, False)
                ' An error raised by a Case body clears the session flag instead of setting
                ' "ERROR", so it does not reach the enclosing loops the way If errors do.
                If HttpContext.Current.Session("g_sGlobalOperation") Like "ERROR*" Or sError Like "ERROR*" Then
                    HttpContext.Current.Session("g_sGlobalOperation") = ""
                End If
            End If
        Else
            'Move to another piece in {select case} construction
            If iPos > 0 Then
                ' On a miss, the text from the next Case onward is handled by a recursive call,
                ' which reuses the selector kept in m_sSelectCaseSelector.
                sElseStatemnt = Mid(sSelectBlock, iPos)
                iRecursiveDepth = iRecursiveDepth + 1
                If iRecursiveDepth > 99 Then
                    Exit Function
                End If
                EmulateSelectCaseConstruction(sElseStatemnt)
            End If
        End If
    End Function

    ''' <summary>
    ''' Eval VBScript code by ScriptControl object
    ''' </summary>
    ''' <param name="sCodeLine"></param>
    ''' <param name="sError_out"></param>
    ''' <returns>result</returns>
    ''' <remarks></remarks>
    Public Function EvalCodeByScriptControl(ByVal sCodeLine As String, Optional ByRef sError_out As String = "") As Object
        On Error Resume Next
        sError_out = ""
        Dim objSC As Object
        ' A new late-bound ScriptControl is created for each call, so no script state carries over
        ' between evaluations. UseSafeSubset limits the script to objects marked safe for
        ' scripting.
        objSC = CreateObject("ScriptControl")
        objSC.UseSafeSubset = True
        objSC.Language = "VBScript"
        Dim res = objSC.Eval(sCodeLine)
        EvalCodeByScriptControl = res
        ' A non-zero Err.Number is reported as number and description together, for example "13
        ' Type mismatch". If the control cannot be created, the failing calls are skipped and
        ' their error is reported here.
        If Err.Number Then 'Err was raised
            Dim iErrNum As Integer = Err.Number
            sError_out = Err.Description
            sError_out = iErrNum & " " & sError_out
        End If
    End Function

    Public Function EvalVbScriptLine(ByVal sLine As String, Optional ByRef sError_out As String = "") As Object
        On Error Resume Next
        sError_out = ""
        Dim objSC
        objSC = CreateObject("ScriptControl")
        objSC.UseSafeSubset = True
        objSC.Language = "VBScript"
        Dim res = objSC.Eval(sLine)
        EvalVbScriptLine = res
        ' Unlike EvalCodeByScriptControl, only the error description is returned, without the
        ' number.
        sError_out = Err.Description
        If sError_out > "" Then
            Debug.Assert(True)
        End If
    End Function

    ''' <summary>
    ''' Get Do Loop Construction block - all code after "Do" keyword and all code before "Loop" keyword
    ''' construction Do [... code lines ...] Loop 
    ''' </summary>
    ''' <param name="a_sLines"></param>
    ''' <param name="iStartLineI_out"></param>
    ''' <returns>Do ... code lines ... Loop  block</returns>
    ''' <remarks></remarks>
    Private Function GetDoLoopConstructionBody(ByVal a_sLines As String(), ByRef iStartLineI_out As Integer) As String
        On Error Resume Next
        Dim iLinesOpenCloseNumDelta As Integer
        Dim bIsLineEnclosureStatementEnd As Boolean
        Dim i As Integer, sCodeLine As String
        Dim sDoLoopConstructionBody As String = ""
        ' Collection starts at the "Do" line index given in iStartLineI_out. The Do and Loop lines
        ' are included in the text, joined by vbCr.
        For i = iStartLineI_out To UBound(a_sLines)
            sCodeLine = ""
            sCodeLine = a_sLines(i)
            ' Each line is normalised by PrepareCodeLine before the keyword tests, and the
            ' normalised form is what is stored.
            sCodeLine = Me.PrepareCodeLine(sCodeLine)
            sDoLoopConstructionBody = IIf(sDoLoopConstructionBody > "", sDoLoopConstructionBody & vbCr, "") & sCodeLine
            ' Skipping i = iStartLineI_out keeps the opening Do from counting as a nested one. For
            ' lines "Do", "Do While a", "Loop", "Loop" from index 0, the depth goes 1 then 0, and
            ' index 3 ends the body.
            If (MStrings.StartsWith(sCodeLine, "Do ", False) Or MStrings.Likes(sCodeLine, "Do", False)) And i > iStartLineI_out Then
                iLinesOpenCloseNumDelta += 1
            ElseIf MStrings.Likes(sCodeLine, "Loop", False) Then
                If iLinesOpenCloseNumDelta > 0 Then
                    iLinesOpenCloseNumDelta -= 1
                Else
                    bIsLineEnclosureStatementEnd = True
                End If
            End If
            If bIsLineEnclosureStatementEnd Then
                ' On return, iStartLineI_out holds the index of the closing Loop. If no matching
                ' Loop exists, it is left unchanged and the text runs to the last line.
                iStartLineI_out = i
                Exit For
            End If
        Next
        Return sDoLoopConstructionBody
    End Function

End Class
