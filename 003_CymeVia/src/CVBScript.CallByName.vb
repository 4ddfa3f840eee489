Imports System.Web
Imports System.Data.SqlClient
Imports IxbeVex.MDatasets
Imports IxbeVex.MStrings
Imports IxbeVex.MVBScript
Imports IxbeVex.MDebug
Imports IxbeVex.MFile
Imports IxbeVex.MPrint
Imports IxbeVex.MAdoNetXML
Imports IxbeVex.MDataTable
Imports IxbeVex.MSql
Imports System.Web.Mail
Imports System.Web.HttpContext
Imports System.Web.HttpServerUtility
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.CallType

Imports MsgBoxStyle = Microsoft.VisualBasic.MsgBoxStyle


Partial Public Class CVBScript

    ''' <summary>
    ''' Dispatches a script call by name. Arguments come from dicParams when it is given, or else
    ''' from vArgsArray, and are unpacked into up to fourteen positional values. A Select Case on
    ''' the upper-cased name handles built-ins directly. Any other name falls through, in order, to
    ''' user procedures, program commands, standard VBA functions, known functions and finally
    ''' evaluation of the whole line by the script control. The function returns the result, or
    ''' Nothing when no branch produced one.
    ''' </summary>
    Public Function MyCallByName(ByVal sProcedure As String, ByVal lCallType As Integer, _
                            Optional ByVal vArgsArray As Object = Nothing, _
                            Optional ByVal sInitCodeLine As String = "", _
                            Optional ByVal bStartWithSet As Boolean = False, _
                            Optional ByRef dicParams As Object = Nothing, _
                            Optional ByRef dicVarsTable As Object = Nothing) As Object

        Dim lVal As Integer
        Dim sText As String
        Dim vArg0 As Object
        Dim vArg1 As Object
        Dim vArg2 As Object
        Dim vArg3 As Object
        Dim vArg4 As Object
        Dim vArg5 As Object
        Dim vArg6 As Object
        Dim vArg7 As Object
        Dim vArg8 As Object
        Dim vArg9 As Object
        Dim vArg10 As Object
        Dim vArg11 As Object
        Dim vArg12 As Object
        Dim vArg13 As Object

        ' With Resume Next, a failing step does not raise; execution goes on with ret unchanged,
        ' so a failed call usually yields Nothing.
        On Error Resume Next

        ' An empty name returns Nothing before any argument is read.
        If sProcedure = "" Then Return Nothing


        Dim lArgUB As Integer
        Dim i As Integer
        Dim ret As Object
        Dim sModule As String = ""
        Dim sMess As String = ""
        Dim sPrompt As String = ""
        Dim sDefault As String
        Dim sTitle As String = ""
        Dim sProcedureU As String
        Dim sCodeLine As String
        sDefault = ""

        ret = Nothing


        sProcedureU = UCase(sProcedure)


        ' vArgsArray is resized to dicParams.Count elements and filled from keys "key1", "key2"
        ' and so on, so three entries land at indices 0 to 2. With an empty dictionary the loop
        ' does not run and vArgsArray stays as passed.
        If Not dicParams Is Nothing Then
            lArgUB = CInt(dicParams.Count - 1)
            For i = 0 To CInt(dicParams.Count - 1)
                ReDim Preserve vArgsArray(i)
                vArgsArray(i) = dicParams("key" & CStr(i + 1))
            Next i
        End If


        ' Anything that is not an array, Nothing included, counts as no arguments: lArgUB is -1
        ' and every vArg stays Nothing.
        If IsArray(vArgsArray) Then
            lArgUB = UBound(vArgsArray)
        Else
            lArgUB = -1
        End If

        'Read the arguments
        If lArgUB >= 0 Then vArg0 = GetParamOutOfArray(vArgsArray(0))
        If lArgUB >= 1 Then vArg1 = GetParamOutOfArray(vArgsArray(1))
        If lArgUB >= 2 Then vArg2 = GetParamOutOfArray(vArgsArray(2))
        If lArgUB >= 3 Then vArg3 = GetParamOutOfArray(vArgsArray(3))
        If lArgUB >= 4 Then vArg4 = GetParamOutOfArray(vArgsArray(4))
        If lArgUB >= 5 Then vArg5 = GetParamOutOfArray(vArgsArray(5))
        If lArgUB >= 6 Then vArg6 = GetParamOutOfArray(vArgsArray(6))
        If lArgUB >= 7 Then vArg7 = GetParamOutOfArray(vArgsArray(7))
        If lArgUB >= 8 Then vArg8 = GetParamOutOfArray(vArgsArray(8))
        If lArgUB >= 9 Then vArg9 = GetParamOutOfArray(vArgsArray(9))
        If lArgUB >= 10 Then vArg10 = GetParamOutOfArray(vArgsArray(10))
        If lArgUB >= 11 Then vArg11 = GetParamOutOfArray(vArgsArray(11))
        If lArgUB >= 12 Then vArg12 = GetParamOutOfArray(vArgsArray(12))
        ' Index 13 is the last slot read, so a 16-element array has its last two elements ignored.
        If lArgUB >= 13 Then vArg13 = GetParamOutOfArray(vArgsArray(13))

        ' Matching uses the upper-cased name, so "msgbox" and "MsgBox" reach the same case.
        ' sProcedure keeps its original case for the lookups in Case Else.
        Select Case sProcedureU
            Case "MSGBOX"
                ' MsgBox and InputBox ignore the argument array; their prompt, style, title and
                ' default are parsed from the sInitCodeLine text.
                ParseMsgBoxParameters(sInitCodeLine, sPrompt, lVal, sTitle, Nothing, Nothing)
                ret = MsgBox(sPrompt, lVal, sTitle)

            Case "INPUTBOX"
                ParseInputBoxParameters(sInitCodeLine, sPrompt, sTitle, sDefault, Nothing, dicVarsTable)
                ret = InputBox(sPrompt, sTitle, sDefault)

                'Выполнение заданного кода VBS
            Case "SETSTATUSTEXT"
                ' The leading procedure name is stripped, then one level of parentheses and
                ' quotes. Only when what remains is an expression are variables replaced from
                ' dicVarsTable and the line evaluated. The result goes into sCodeLine, so ret
                ' stays Nothing for this case.
                sCodeLine = Trim(RemoveStartSubstr(sInitCodeLine, sProcedure, False, False))
                If IsInParenthesis(sCodeLine, "(", ")", False, False) Then sCodeLine = RemoveOuterParentheses(sCodeLine, "(", ")")
                If IsInQuotes(sCodeLine, False, False) Then sCodeLine = RemoveQuotes(sCodeLine, False, False)
                If IsExpression(sCodeLine, False, "", "", "") Then

                    sCodeLine = FindAndReplaceVariablesWithValues(sCodeLine, dicVarsTable, "", False, Nothing)

                    sCodeLine = ParseCodeLineAndCall(sCodeLine, False, dicVarsTable, Nothing, False, Nothing)

                End If

            Case "ISNULL"
                ' A literal ISNULL(NULL) line is true without looking at the arguments. If either
                ' of the first two arguments is set, vArg0 is null when it is DBNull, the text
                ' "NULL" in any case, or converts to an empty string; a Nothing vArg0 with a set
                ' vArg1 therefore gives True.
                If UCase(sInitCodeLine) = "ISNULL(NULL)" Then
                    ret = True
                ElseIf Not (IsNothing(vArg0) And IsNothing(vArg1)) Then
                    If IsDBNull(vArg0) Then
                        ret = True
                    ElseIf UCase(CStr(vArg0)) = "NULL" Then
                        ret = True
                    ElseIf CStr(vArg0) = "" Then
                        ret = True
                    Else
                        ret = False
                    End If
                Else
                    Debug.Assert(Now.Day = 8)
                    ' When both of the first two arguments are Nothing, the result is False.
                    ret = False
                End If

            Case "LEN"
                ret = Len(RemoveQuotation(vArg0))

            Case "LEFT"
                ' The count comes from Val(vArg1), which reads leading digits: "2x" gives 2, and
                ' non-numeric text gives 0 and so an empty result.
                ret = Left(RemoveQuotation(vArg0), Val(vArg1))

            Case "PRINTDOCUMENTBYTEMPLATE"
                ' Печатает документ по шаблону

                Debug.Assert(True)

                sCodeLine = Trim(RemoveStartSubstr(sInitCodeLine, sProcedure, False, False))
                Debug.Assert(Not StartsWith(sCodeLine, "(", False))

                ' The template document is taken from vArg0; this case leaves ret as Nothing.
                CMenu.DocumentByTemplate(vArg0, True, "", "", "", Nothing, 0, "")

            Case Else

                ' The branch order decides which implementation runs. A procedure wins over a
                ' program command of the same name, which wins over a standard VBA function.
                If ProcedureExists(sProcedure) Then
                    ' The procedure is called with none of the unpacked vArg values.
                    ret = ExecuteProcedure(sProcedure, "", 0, Nothing)

                ElseIf ProgramCommandExists(sProcedure, "") Then

                    Select Case sProcedureU
                        Case "IMPORT"
                            ' IMPORT and GETOBJECT return at once. The empty cases below fall
                            ' through with ret still Nothing.
                            Return Nothing

                        Case "GETOBJECT"
                            Return Nothing

                        Case UCase("GetGlobalConstant")
                            ' The name in vArg0 is passed to CDb.GetGlobalConstant and its return
                            ' becomes the result. SetGlobalConstant receives vArg0 and vArg1 and
                            ' leaves ret Nothing.
                            ret = CDb.GetGlobalConstant(vArg0, "", False, "", "", Nothing, Nothing)

                        Case UCase("SetGlobalConstant")
                            CDb.SetGlobalConstant(vArg0, vArg1)

                        Case "GOTORECORDINSUBTABLE"
                            CMenu.GoToRecordInSubTable(vArg0, vArg1, "")

                        Case "INPUTFROMLIST"

                        Case "INPUTDATE"

                        Case "RECORDSTOSTRING"

                            Debug.Assert(TypeName(vArg0) = "String")

                        Case UCase("EXECUTESQL")
                            ' vArg0 is passed as the first argument of ExecSqlQuery, and whatever
                            ' that returns becomes the result.
                            ret = MDatasets.ExecSqlQuery(vArg0, Nothing, Nothing, 0, False, "", False, "", False, False, False, "", "", False)

                        Case UCase("SENDSMS")

                        Case UCase("EnableToolBarButtons")

                        Case UCase("DisableToolBarButtons")

                        Case UCase("INPUTDATERANGE")

                        Case Else
                            Debug.Assert(lArgUB <= 0 Or Now.Day = 22)

                    End Select

                ElseIf IsStandardVbaFunction(sProcedure) Then
                    ' All fourteen slots are passed by position. Unfilled slots are Nothing, so
                    ' the callee tells missing arguments apart by Nothing.
                    ret = MyCallByNameStandardVbaFunction(sProcedure, vArg0, vArg1, vArg2, vArg3, vArg4,
                                                          vArg5, vArg6, vArg7, vArg8, vArg9, vArg10, vArg11, vArg12, vArg13)

                    Debug.Assert(True)

                Else

                    If IsKnownFunction(sProcedure, sModule) Then
                        ' Only the bare name is parsed, so arguments written in sInitCodeLine do
                        ' not reach this call.
                        ret = ParseCodeLineAndCall(sProcedure, False, dicVarsTable, Nothing, False, Nothing)
                    Else

                        Debug.Assert(Now.Day = 8)

                        ' With no code line there is nothing to evaluate, and ret stays Nothing.
                        If sInitCodeLine > "" Then
                            ret = EvalCodeByScriptControl(sInitCodeLine, sText)

                            ' A non-empty sText is treated as error text. The VBA-function path is
                            ' then retried, and a non-Nothing result jumps to exit_function,
                            ' skipping the error report.
                            If sText > "" Then
                                ret = MyCallByNameStandardVbaFunction(sProcedure, vArg0, vArg1, vArg2, vArg3, vArg4, vArg5, vArg6, vArg7,
                                                                      vArg8, vArg9, vArg10, vArg11, vArg12, vArg13)
                                If IsNothing(ret) Then
                                    Debug.Assert(Now.Day = 8)
                                    ' On failure the session key g_sGlobalOperation gets "ERROR: "
                                    ' plus the error text.
                                    HttpContext.Current.Session("g_sGlobalOperation") = "ERROR: " & sText
                                Else
                                    GoTo exit_function
                                End If
                            Else
                                ' An empty sText also leads to the error report, with plain
                                ' "ERROR" in the session, though the evaluation result already in
                                ' ret is still returned.
                                HttpContext.Current.Session("g_sGlobalOperation") = "ERROR"
                            End If

                            sTitle = MLocalization.ReadLocalString("", "Script execution", "Выполнение скрипта", Nothing, True, False, False, False, False)

                            sMess = MLocalization.ReadLocalString("", "An error occurred while executing the code line", "Произошла ошибка при выполнении строки кода", Nothing, True, False, False, False, False) & ":" & vbCr & vbCr
                            sMess = sMess & sInitCodeLine & vbCr & vbCr

                            ' The message quotes the failing line, then the error text, or
                            ' "Command not recognized." when sText is empty.
                            sMess &= IIf(sText > "", sText, MLocalization.ReadLocalString("", "Command not recognized.", "Команда не распознана.", Nothing, True, False, False, False, False)) _
                                                            & vbCr & vbCr & MLocalization.ReadLocalString("", "Further script execution terminated.", "Дальнейшее выполнение скрипта прекращено.", Nothing, True, False, False, False, False)
                            MsgBox(sMess, vbExclamation, sTitle)
                        Else
                            Debug.Assert(True)
                        End If
                    End If
                End If


        End Select
exit_function:

        ' Both the normal end of the Select and the GoTo from the retry arrive here.
        MyCallByName = ret

        Debug.Assert(Not (CStr(ret) Like "*''##.##.####''*"))
    End Function


End Class
