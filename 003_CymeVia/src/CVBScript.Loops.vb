' Emulates VBScript Do...Loop, For Each...Next and For...Next blocks that arrive as vbCr-separated
' text. Each emulator splits off the header line, finds the closing line and hands the body text
' to ExecuteVBScript on every pass. CheckConditionLine evaluates loop conditions against variables
' in m_dicVarsTable, and the For emulators write the current loop value into that same table
' before each pass. The session value g_sGlobalOperation is shared with the executed body: after
' each pass the emulators read it to stop on an error or exit request, and they clear it when they
' act on it.
Imports System.Web
Imports IxbeVex
Imports IxbeVex.MVBScript


Partial Public Class CVBScript

    ''' <summary>
    ''' Runs a Do block whose header may be "Do", "Do While cond" or "Do Until cond" and whose
    ''' matching Loop line may carry its own While or Until condition. The header condition is
    ''' tested before each pass and the Loop-line condition after it. lLoopIn_out returns the offset
    ''' of the matching Loop line, lIterationsWas_out the passes counted, and bConditionInTheEnd_out
    ''' turns True when the Loop line uses Until.
    ''' </summary>
    Private Sub EmulateDoLoopConstruction(ByVal sDoLoopConstruction As String,
            Optional ByRef lLoopIn_out As Integer = 0,
            Optional ByRef lIterationsWas_out As Integer = 0,
            Optional ByRef bConditionInTheEnd_out As Boolean = False,
            Optional oGridOrForm As Object = Nothing)

        On Error Resume Next

        ' Blank input returns at once and leaves every ByRef output unchanged.
        If Trim(sDoLoopConstruction) = "" Then Exit Sub


        Dim sResult As String, bCycle As Boolean
        Dim i As Integer, LoopTotal As Integer, sExpression As String, sChildLine As String, sEntire As String,
            sDoLoopFirstLine As String, sCondition As String
        Dim lPosition As Integer, sSecondKeyword As String, sMessage As String,
            sConditionAfterLoop As String, sExecutionResult As String

        Dim sHeader = "Cycle Do Loop"

        sEntire = sDoLoopConstruction

        Dim sDoLoopConstructionHead = sDoLoopConstruction.BeforeSubstr(vbCr).MyTrim
        ' For "Do While x < 5" the second keyword becomes WHILE and sCondition becomes "x < 5",
        ' the text after the second space. A bare "Do" has no space, so both stay empty and no
        ' pre-check runs.
        If sDoLoopConstructionHead Like "* *" Then
            sSecondKeyword = UCase(sDoLoopConstructionHead.AfterSubstr(" ").BeforeSubstr(" "))
            sCondition = sDoLoopConstructionHead.AfterSubstr(" ", , , , , 2)
        End If


        sEntire = sEntire.AfterSubstr(vbCr).MyTrim

        ' The offset is 0-based, so 0 means either that no Loop matched or that Loop is the very
        ' first line; the Likes test below tells those two cases apart.
        lLoopIn_out = GetRightLoopIn(sEntire, sConditionAfterLoop)

        If lLoopIn_out > 0 Or Likes(Trim(Split(sEntire, vbCr)(0)), "Loop*") Then
            ' Trace: with sEntire = "x = x + 1" & vbCr & "Loop Until x > 3" the offset is 10. Left
            ' takes 9 characters, the body without its trailing vbCr, and Mid from 15 skips the
            ' four letters of "Loop", leaving "Until x > 3".
            sChildLine = Left(sEntire, Math.Max(lLoopIn_out - 1, 0)).MyTrim
            sDoLoopFirstLine = Trim(Mid(sEntire, lLoopIn_out + 5))

            If Len(sDoLoopFirstLine) > 1 Then
                ' Keeps only the rest of the Loop line and drops any code that follows it.
                sDoLoopFirstLine = sDoLoopFirstLine.BeforeSubstr(vbCr).MyTrim
            End If

            Debug.Assert(Len(sDoLoopFirstLine) <= 1)
        Else

            Debug.Assert(0 Or Date.Now.Day = 0)

            ' The warning appears only when the word is missing entirely; a Loop that exists but
            ' never matches at depth zero still runs the whole remainder as the body.
            If InStr(1, sEntire, "Loop", vbTextCompare) = 0 Then

                sMessage = "У цикла Do Loop отсутствует обязательное ключевое слово Loop." & vbCr & vbCr &
                           "Строка: " & vbCr & vbCr & sDoLoopConstructionHead
                MsgBox(sMessage, vbExclamation, sHeader)
            End If

            sChildLine = sEntire.MyTrim
        End If

        If Likes(sCondition, "*.[EB]OF*") Then

            i = GetPatternIn(sCondition, ".[EB]OF")

            If i > 0 Then

                sResult = GetEndingWord(Left(sCondition, i - 1))
                If sResult > "" Then
                End If
            End If

        End If

        Do

            sExpression = ""
            bCycle = False


            If sCondition > "" Then

                ' CheckConditionLine traps its own errors and then returns False. A broken
                ' condition therefore ends a While loop at once but can never satisfy an Until.
                bCycle = CheckConditionLine(sCondition)


                ' Until exits when the condition holds and While exits when it fails. Any other
                ' second word evaluates the condition without ever exiting here.
                If sSecondKeyword = "UNTIL" And (bCycle = True) Then
                    Exit Do
                End If

                If sSecondKeyword = "WHILE" And (bCycle = False) Then
                    Exit Do
                End If
            End If


            sExpression = sChildLine

            ExecuteVBScript(sExpression, True, False, oGridOrForm, "", sExecutionResult, False)

            If Len(sDoLoopFirstLine) > 1 Then

                ' A prefix on the Loop line overrides the header keyword, so the Loop line alone
                ' decides how the after-pass result is read.
                If StartsWith(sDoLoopFirstLine, "Until") Then

                    sSecondKeyword = "UNTIL"

                    bConditionInTheEnd_out = True
                ElseIf StartsWith(sDoLoopFirstLine, "While") Then

                    sSecondKeyword = "WHILE"
                End If

                ' The Until or While prefix is stripped so that only the bare condition is
                ' evaluated.
                bCycle = CheckConditionLine(sDoLoopFirstLine.RemoveAllStartSubstrs(False, {"Until", "While"}))

                If sSecondKeyword = "UNTIL" And (bCycle = True) Then
                    Exit Do
                End If

                If sSecondKeyword = "WHILE" And (bCycle = False) Then
                    Exit Do
                End If
            End If


            ' The body can ask to stop through the session value. Clearing it keeps the same
            ' signal from also stopping code that reads it later.
            If LikesAny(CStr(HttpContext.Current.Session("g_sGlobalOperation")), True, {"ERROR*", "EXIT"}) Then

                Debug.Assert(Date.Now.Day = 25)

                HttpContext.Current.Session("g_sGlobalOperation") = ""

                Exit Do
            End If

            ' A pass is counted only after it survives every exit check, so the pass that ends the
            ' loop is excluded: three passes of a Do ... Loop Until report 2.
            LoopTotal += 1

            ' Hard cap: once 10,000,000 passes have been counted the loop stops, even if no
            ' condition ever ends it.
            If LoopTotal > 9999999 Then
                Exit Do
            End If

        Loop

        lIterationsWas_out = LoopTotal


    End Sub


    ''' <summary>
    ''' Finds the Loop line that closes the outer Do by scanning with a nesting counter. A "Do" line
    ''' goes one level deeper, a "Loop..." line comes back out, and the first Loop at depth zero is
    ''' the match. Returns the 0-based offset of that line, summed from the untrimmed lengths of the
    ''' earlier lines plus one vbCr each, or 0 when nothing matches.
    ''' </summary>
    Private Function GetRightLoopIn(ByVal sEntire As String,
            Optional ByRef sConditionAfterLoop_out As String = "") As Integer

        On Error Resume Next

        Dim arrLines As String(), j As Integer, i As Integer,
            sLine As String, sConditionAfterLoop As String
        Dim bLoopFound As Boolean, lWordInLoopCode As Integer

        arrLines = Split(sEntire, vbCr)

        For j = 0 To UBound(arrLines)

            sLine = Trim(arrLines(j))

            ' Do must be followed by a space or end the line, so a line such as "Done = 1" does
            ' not deepen the nesting.
            If StartsWith(sLine, "Do ") Or StrComp(sLine, "Do", vbTextCompare) = 0 Then

                i += 1

            ElseIf Likes(sLine, "Loop*") Then

                If i > 0 Then
                    i -= 1
                Else
                    bLoopFound = True
                    ' Takes the text after the four letters of "Loop", for example "Until x > 3".
                    ' It reaches the caller only when non-empty, so a bare Loop leaves the
                    ' argument unchanged.
                    sConditionAfterLoop = Trim(Mid(sLine, 5))

                    If sConditionAfterLoop = "" Then
                        Debug.Assert(True)
                    Else
                        sConditionAfterLoop_out = sConditionAfterLoop
                    End If
                    Exit For
                End If
            End If
        Next

        GetRightLoopIn = 0

        If bLoopFound Then

            For i = j - 1 To 0 Step -1

                lWordInLoopCode = Len(arrLines(i)) + 1
                GetRightLoopIn += lWordInLoopCode

            Next
        End If

    End Function

    ''' <summary>
    ''' Reduces one condition such as "x &gt; 3", "rs.EOF" or a function call to a Boolean. An
    ''' operator found by MSql.ContainsOperator splits the line into a left and right side; with no
    ''' operator the whole line is compared to True with "=". Variable names are replaced by their
    ''' values from m_dicVarsTable, and a left side written as object.property is read from the
    ''' object, before MNumbers.CompareTwoValues gives the result.
    ''' </summary>
    Private Function CheckConditionLine(ByVal sConditionLine As String,
            Optional ByRef vValue1_out As String = "",
            Optional vValue2_out As String = "",
            Optional ByRef sOperator_out As String = "=",
            Optional ByRef dicVarsTable As Dictionary(Of String, String) = Nothing) As Boolean

        On Error Resume Next

        Dim sUCaseValue1 As String, sUCaseValue2 As String,
            bResult As Boolean, lPos As Integer, dRecordset As DataTable
        Dim vValue1 As Object, vValue2 As Object, vReceivedValue As Object


        If IxbeVex.MSql.ContainsOperator(sConditionLine, , , , sOperator_out) Then

            Debug.Assert(True)
            vValue1 = Trim(sConditionLine.BeforeSubstr(sOperator_out))
            vValue2 = Trim(sConditionLine.AfterSubstr(sOperator_out))
        Else

            sOperator_out = "="

            Debug.Assert(LikesAny(sConditionLine, False, {"rs*.[BE]OF"}) Or Date.Now.Day = 22)

            vValue1 = Trim(sConditionLine)
            vValue2 = True

            ' The appended text is used only by the undeclared-variable message, which then shows
            ' the condition in the "x = True" form.
            sConditionLine &= " = True"

        End If

        ' The literal words become real Booleans so they compare correctly with Boolean values
        ' read from variables.
        If UCase(vValue2) = "TRUE" Then
            vValue2 = True
        ElseIf UCase(vValue2) = "FALSE" Then
            vValue2 = False
        End If


        If IxbeVex.MSql.IsExpression(vValue1) Then
            vValue1 = ParseCodeLineAndCall(vValue1, False, m_dicVarsTable, Nothing, False, Nothing)
        End If

        ' Lookups read m_dicVarsTable; the dicVarsTable argument is not consulted anywhere in this
        ' function.
        If m_dicVarsTable.ContainsKey(vValue1) Then

            vValue1 = IxbeVex.MVBScript.ReadValue(vValue1, m_dicVarsTable)
        End If

        If m_dicVarsTable.ContainsKey(vValue2) Then
            vValue2 = IxbeVex.MVBScript.ReadValue(vValue2, m_dicVarsTable)
        End If

        ' The left side must have exactly one dot and no digits around it: "rs.EOF" or
        ' "oFile.Name" qualify, while "1.5" and "a.b.c" do not.
        If IxbeVex.MStrings.Contains(vValue1, ".") And IxbeVex.MStrings.SubstringCount(vValue1, ".") = 1 And Not CStr(vValue1) Like "*#.#*" Then
            Dim sFirstPart = CStr(vValue1).BeforeSubstr(".")
            Dim sSecondPart = CStr(vValue1).AfterSubstr(".")
            Dim sTypeName As String

            If m_dicVarsTable.ContainsKey(sFirstPart) Then


                sTypeName = TypeName(m_dicVarsTable(sFirstPart))


                ' The type name picks the access path. A Recordset is read through
                ' MVBScript.ReadRecordsetProperty with the full "rs.EOF" text; any other object
                ' uses a late-bound CallByName property get.
                If sTypeName = "Recordset" Then

                    vReceivedValue = IxbeVex.MVBScript.ReadRecordsetProperty(CType(vValue1, String),
                        DirectCast(m_dicVarsTable, Object), sSecondPart)
                Else

                    vReceivedValue = CallByName(m_dicVarsTable(sFirstPart), sSecondPart, CallType.Get)
                End If

                vValue1 = vReceivedValue
            Else
                Dim sMessage As String

                ' The user is warned, but vValue1 keeps its raw dotted text and the comparison
                ' still runs.
                sMessage = GetUndeclaredVariableMessage(sConditionLine, sFirstPart)

                MsgBox(sMessage, vbExclamation, "ERROR")
            End If
        End If

        CheckConditionLine = IxbeVex.MNumbers.CompareTwoValues(vValue1, vValue2, sOperator_out)


    End Function


    ''' <summary>
    ''' Runs a "For Each item In collection" block up to its matching Next. The item variable must
    ''' already be declared. The collection is taken from m_dicVarsTable or built by evaluating a
    ''' known function call such as Split(...), and each element is stored in the item variable
    ''' before the body text executes.
    ''' </summary>
    Private Sub EmulateForEachConstruction(ByVal sForEachConstruction As String,
            Optional ByRef dicVarsTable As Dictionary(Of String, String) = Nothing)

        On Error Resume Next


        If Trim(sForEachConstruction) = "" Then Exit Sub

        Dim sChildLine As String, sHeader = "Конструкция For Each",
            sEntire As String, sForEachFirstLine As String,
            sMessage As String, bNotSingleString As Boolean, sReceivedValue As String,
            sStartVar As String, vPreviousItem As Object, vCollection As Object,
            sCollectionName As String, sEachItemVariable As String, sExecutionResult As String

        sEntire = sForEachConstruction

        sForEachFirstLine = sEntire.BeforeSubstr(vbCr).MyTrim

        ParseForEachFirstLine(sForEachFirstLine, sEachItemVariable, sCollectionName)

        ' The declaration is checked against the dicVarsTable argument. On failure the session is
        ' set to ERROR so that enclosing emulators stop as well.
        If dicVarsTable.ContainsKey(sEachItemVariable) Then

            Debug.Assert(True)
        Else

            sMessage = GetUndeclaredVariableMessage(sForEachFirstLine, sEachItemVariable)

            MsgBox(sMessage, vbExclamation, "VBScript ERROR")

            HttpContext.Current.Session("g_sGlobalOperation") = "ERROR"

            Exit Sub

        End If

        sEntire = sEntire.AfterSubstr(vbCr).MyTrim

        ' The For Each body ends at the "Next" that matches the header.
        Dim lPos As Integer = GetRightNextIn(sEntire)


        Debug.Assert(lPos > 0)

        If lPos > 0 Then
            ' GetRightNextIn returns a 1-based position, so lPos - 1 characters are exactly the
            ' text before the Next line. Without a match the whole remainder becomes the body.
            sChildLine = Left(sEntire, lPos - 1).MyTrim

        Else
            sChildLine = sEntire.MyTrim
        End If


        If m_dicVarsTable.ContainsKey(sCollectionName) Then

            If IsArray(m_dicVarsTable(sCollectionName)) Then
                vCollection = m_dicVarsTable(sCollectionName)
            Else
                vCollection = m_dicVarsTable(sCollectionName)
            End If

        Else

            Dim sBeforeDot As String

            If m_dicVarsTable.ContainsKey(sCollectionName.BeforeDot) Then

                sBeforeDot = sCollectionName.BeforeDot

                sCollectionName = sCollectionName.AfterDot

                If IsArray(m_dicVarsTable(sBeforeDot)) Then
                End If

                If LCase(sCollectionName) = "files" Then
                End If
            ElseIf sCollectionName.StartsWithKnownFunction(sReceivedValue) Then

                ' The header text is evaluated as a call, and its return value becomes the
                ' collection to iterate.
                vCollection = ParseCodeLineAndCall(sCollectionName, True, m_dicVarsTable, Nothing, False, Nothing)

                Debug.Assert(sCollectionName.StartsWithAny({"Split("}))
            End If

        End If

        For Each vCollectionItem In vCollection

            Dim sCollectionItemType As String

            Dim sExpression = ""
            sStartVar = ""

            sCollectionItemType = TypeName(vCollectionItem)

            Debug.Assert(IxbeVex.MStrings.EqualsAny(sCollectionItemType, {"File"}) Or Date.Now.Day = 8)

            sExpression = sChildLine

            ' The current element is written into m_dicVarsTable under the item name, so the body
            ' reads it like any other variable.
            IxbeVex.MVBScript.AssignValue(sEachItemVariable, vCollectionItem, m_dicVarsTable, bNotSingleString)

            ExecuteVBScript(sExpression, True, False, Nothing, "", sExecutionResult, False)

            ' "EXIT FOR" ends only this loop and is then cleared. An ERROR status in the session
            ' or in sExecutionResult also ends the loop and clears the session value.
            If HttpContext.Current.Session("g_sGlobalOperation") = "EXIT FOR" Then
                HttpContext.Current.Session("g_sGlobalOperation") = ""
                Exit For
            End If

            If HttpContext.Current.Session("g_sGlobalOperation") Like "ERROR*" Or
               sExecutionResult Like "ERROR*" Then

                HttpContext.Current.Session("g_sGlobalOperation") = ""
                Exit For


            End If


        Next

    End Sub

    ''' <summary>
    ''' Splits the header: "For Each f In oFolder.Files" gives "f" and "oFolder.Files". Both outputs
    ''' are emptied first, so a failed parse leaves them empty.
    ''' </summary>
    Private Sub ParseForEachFirstLine(ByVal sForEachLine As String, ByRef sEach_out As String,
            ByRef sCollection_out As String)


        On Error Resume Next
        sEach_out = ""
        sCollection_out = ""

        Dim sResult As String

        sResult = sForEachLine
        sResult = Trim(sResult.RemoveStartSubstr("For "))
        sResult = Trim(sResult.RemoveStartSubstr("Each "))

        sEach_out = sResult.BeforeSpace
        sCollection_out = sResult.AfterSubstr(" In ")

    End Sub

    ''' <summary>
    ''' Counterpart of GetRightLoopIn for Next lines, with one difference: it returns a 1-based
    ''' position, the offset plus one, or 0 when there is no match. Any line starting with "For "
    ''' deepens the nesting, which covers both For Each and For ... To; the lines "a = 1" and "Next"
    ''' give 7.
    ''' </summary>
    Private Function GetRightNextIn(ByVal sEntire As String) As Integer
        Dim arrLines As String() = Split(sEntire, vbCr)
        Dim lDepth As Integer, lOffset As Integer
        For j As Integer = 0 To UBound(arrLines)
            Dim sLine As String = Trim(arrLines(j))
            If StartsWith(sLine, "For ") Then
                lDepth += 1
            ElseIf Likes(sLine, "Next*") Then
                If lDepth = 0 Then Return lOffset + 1
                lDepth -= 1
            End If
            lOffset += Len(arrLines(j)) + 1
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Runs a counted "For v = start To end [Step s]" block whose last line is Next.
    ''' ParseForNextFirstLine supplies the variable name and the start, end and step texts, which
    ''' Val converts to numbers.
    ''' </summary>
    Private Sub EmulateForNextConstruction(ByVal sForNextConstruction As String,
            Optional ByRef dicVarsTable As Dictionary(Of String, String) = Nothing)

        On Error Resume Next

        Debug.Assert(MyTrim(sForNextConstruction).AfterSubstrRev(vbCr).LikesAny(False, {"*Next*"}) Or Date.Now.Day = 0)

        Dim sChildLine As String, sEntire As String,
            sForNextFirstLine As String, sMessage As String, sVariable As String,
            sExpression As String, bNotSingleString As Boolean, sReceivedValue As String,
            sStartVar As String, sTo As String, sNextLine As String, sStep As String, vValue As Object,
            lPos As Integer, lForLoopVariable As Integer, lTo As Integer, lStep As Integer,
            sExecutionResult As String


        If Trim(sForNextConstruction) = "" Then Exit Sub

        sEntire = sForNextConstruction

        sForNextFirstLine = sEntire.BeforeSubstr(vbCr).MyTrim

        ParseForNextFirstLine(sForNextFirstLine, sVariable, sStartVar, sTo, sStep, dicVarsTable)

        If dicVarsTable.ContainsKey(sVariable) Then

            Debug.Assert(True)
        Else
            sMessage = GetUndeclaredVariableMessage(sForNextFirstLine, sVariable)

            MsgBox(sMessage, vbExclamation, "VBScript ERROR")

            HttpContext.Current.Session("g_sGlobalOperation") = "ERROR"

            Exit Sub

        End If

        ' Val reads the leading number of its text, so "5" gives 5 and non-numeric text gives 0.
        ' The results are held in Integers.
        lForLoopVariable = Val(sStartVar)
        lTo = Val(sTo)

        ' Without a Step the increment is 1: "For i = 1 To 3" runs i = 1, 2, 3, and "For i = 3 To
        ' 1" runs no pass.
        If sStep = "" Then
            lStep = 1
        Else
            lStep = Val(sStep)
        End If

        sEntire = sEntire.AfterSubstr(vbCr).MyTrim

        sNextLine = MyTrim(sForNextConstruction).AfterSubstrRev(vbCr)

        Debug.Assert(Likes(sNextLine, "*Next*"))

        ' The body is everything up to the last line, found without a depth count, so the closing
        ' Next must be the final line.
        sChildLine = MyTrim(sEntire).BeforeSubstrRev(vbCr)

        For i As Integer = lForLoopVariable To lTo Step lStep

            sExpression = ""

            sExpression = sChildLine

            ' The counter value is stored in the variable table and is also substituted into the
            ' body text below.
            IxbeVex.MDictionary.SetDicItem(m_dicVarsTable, sVariable, i)

            ' With i at 3, the text "Row " & i & " done" becomes "Row 3 done" by merging the
            ' string pieces. ReplaceWholeWord then swaps the remaining whole-word uses, so "x = i
            ' * 2" becomes "x = 3 * 2".
            sExpression = Replace(sExpression, """ & " & sVariable & " & """, i)
            sExpression = sExpression.ReplaceWholeWord(sVariable, i)

            ExecuteVBScript(sExpression, True, False, Nothing, "", sExecutionResult, False)

            ' Session handling matches For Each: "EXIT FOR" or an ERROR status ends the loop and
            ' clears the session value.
            If HttpContext.Current.Session("g_sGlobalOperation") = "EXIT FOR" Then
                HttpContext.Current.Session("g_sGlobalOperation") = ""
                Exit For
            End If

            If HttpContext.Current.Session("g_sGlobalOperation") Like "ERROR*" Or
                    sExecutionResult Like "ERROR*" Then

                HttpContext.Current.Session("g_sGlobalOperation") = ""
                Exit For


            End If

        Next

    End Sub


End Class
