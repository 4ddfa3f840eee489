' Splits the argument text of VBScript-style MsgBox and InputBox calls into prompt, buttons, title
' and default parts. Both methods take the same path. They substitute angle bookmarks, strip the
' call name and parentheses, and run a leading known function or wrap an SQL command in quotes.
' They then mask quoted text so only commas outside literals are counted and split at the first
' two commas. Each part is then resolved through the dicVarsTable lookup, bookmark replacement
' against oGridOrForm and variable substitution before its quotes are stripped. The MsgBox parser
' has extra shortcut branches for numeric or vb-constant buttons, while the InputBox parser also
' evaluates parts that are expressions. No state is kept between calls, and both run under On
' Error Resume Next, so failing helper calls are skipped rather than raised.
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports IxbeVex.MDb
Imports IxbeVex.MDictionary
Imports IxbeVex.MDomains
Imports IxbeVex.MFSO
Imports IxbeVex.MGlobals
Imports IxbeVex.MHtml
Imports IxbeVex.MReg
Imports IxbeVex.MReplace
Imports IxbeVex.MRnd
Imports IxbeVex.MShell
Imports IxbeVex.MSql
Imports IxbeVex.MStrings
Imports IxbeVex.MVBScript
Imports IxbeVex.MWForm
Imports IxbeVex.MXml
Imports SSSQL.MMSSQL
Imports IxbeVex.CPSTable
Imports IxbeVex
Imports IxbeVex.MConversions

Partial Public Class CVBScript


#Region "ParseMsgBoxParameters"

    ''' <summary>
    ''' 'key: ParseMsgBoxParameters
    '''  Syntax:
    '''  MsgBox(prompt[, flightButtons][, title][, helpfile, context])
    '''  General Syntax:
    '''  MsgBox(prompt[, buttons[, title]])
    ''' </summary>
    Public Sub ParseMsgBoxParameters(sCode As String, ByRef sPrompt_out As String, ByRef lButtons_out As Integer, ByRef sTitle_out As String, Optional oGridOrForm As Object = Nothing, Optional dicVarsTable As Object = Nothing)
        ' A failing helper call is skipped and its target keeps the previous value, so malformed
        ' input yields partial or empty outputs instead of an exception.
        On Error Resume Next

        ' Returns before the outputs are reset, so on empty input the caller's ByRef values stay
        ' as they were; the InputBox parser clears its outputs before this check instead.
        If sCode = "" Then Exit Sub

        sPrompt_out = ""
        sTitle_out = ""
        lButtons_out = 0

        Dim lCommaPos As Integer
        Dim lDelimiterCount As Integer
        Dim lSecondCommaPos As Integer
        Dim sQuote As String
        Dim sParam1 As String
        Dim sPrompt As String
        Dim sTitle As String = ""
        Dim sValue As String

        Dim sBtns As String = ""
        sValue = Trim(sCode)

        Dim sStr As String

        ' Bookmarks are replaced in the raw code before any splitting, so text they insert takes
        ' part in the comma split below unless it ends up inside quotes.
        If ContainsBookmarksInAngles(sCode, "<", ">", False, True) Then
            sValue = Trim(ReplaceSomethingInAngles(sCode, oGridOrForm, 0, "VBScript", "?", True, True, True))
        End If

        ' Mid from 8 skips the seven characters of MsgBox( and the trailing parenthesis is
        ' removed, e.g. MsgBox("Hi", 64) becomes "Hi", 64.
        If StartsWith(sValue, "MsgBox(", False) Then
            sValue = Trim(RemoveEndSubstr(Mid(sValue, 8), ")", False, True))
        End If

        ' Handles the statement form without parentheses, e.g. MsgBox "Hi", 64.
        If StartsWith(sValue, "MsgBox", False) Then
            sValue = Trim(RemoveStartSubstr(sValue, "MsgBox", False, False))
        End If
        'back compatibility with VBScript: MsgBox "test" & MsgBox("aaaa", 64)
        If StartsWith(sValue, "(", False) Then
            sValue = RemoveOuterParentheses(sValue, "(", ")")
        End If
        'in case of "MsgBox" is running a function (string): MsgBox(UserName & "abc", 64, "my tilte")
        If StartsWithKnownFunction(sValue, "", "", "") Then
            ' The whole argument list is replaced by whatever ParseCodeLineAndCall returns for the
            ' leading function.
            sValue = ParseCodeLineAndCall(sValue, False, Nothing, Nothing, False, Nothing)
        End If

        'in case of "MsgBox" is running an SQL command: NOT HERE BUT IS CHECKED IN ParseExpressionWithMsgBoxFunction
        ' it is probably not checked here because "," is in SELECT is not checked because script 
        'doesn't end when ")"
        If IsSqlCommand(sValue, True, "") Then
            ' Wrapping the SQL command in double quotes puts its commas inside a literal, so the
            ' masked comma count below does not treat them as separators.
            sValue = DblQuotes(sValue, """", False, False)
        End If

        '        ' Find out if we use simple quotes " or apostrophe '
        If MStrings.StartsWith(sValue, "'", False) Then
            sQuote = "'"
        ElseIf MStrings.StartsWith(sValue, """", False) Then
            sQuote = """"
            ' sTemp is the text after a comma found by a reverse search with occurrence 2, and
            ' lCommaPos receives that comma's position, which every branch below uses to cut the
            ' prompt from sValue.
            Dim sTemp = Trim(AfterSubstrRev(sValue, ",", False, False, False, 2, lCommaPos))
            ' Numeric buttons then a title: when sTemp is 64, "Info", buttons become 64 and the
            ' title Info. There is no Exit Sub in this branch or the next, so execution goes on
            ' into the general split below, which assigns all three outputs again.
            If LikesAny(sTemp, True, "#, *", "##, *", "###, *", "####, *") Then
                lButtons_out = MStrings.GetStartingIntegerNumber(sTemp)
                sTitle_out = Trim(AfterSubstr(sTemp, ",", False, 1, False, False, 1, 0))
                If IsInQuotesOrInApostrophes(sTitle_out, False) Then sTitle_out = RemoveQuotation(sTitle_out)
                sPrompt_out = Trim(Left(sValue, lCommaPos - 1))
                If MStrings.StartsWith(sPrompt_out, sQuote, False) And MStrings.EndsWith(sPrompt_out, sQuote, False) Then
                    lDelimiterCount = MStrings.SubstringCount(sPrompt_out, sQuote, False, Nothing)
                    If lDelimiterCount = 2 Then
                        sPrompt_out = RemoveQuotes(Trim(Left(sValue, lCommaPos - 1)), False, False)
                    End If
                End If
                ' An odd number of quote characters left in the prompt means its quoting is
                ' unbalanced, so every one of them is removed.
                lDelimiterCount = MStrings.SubstringCount(sPrompt_out, sQuote, False, Nothing)
                If lDelimiterCount > 0 Then
                    If lDelimiterCount Mod 2 <> 0 Then
                        sPrompt_out = Replace(sPrompt_out, sQuote, "")
                    Else
                        Debug.Assert(True)
                    End If
                End If
            ElseIf LikesAny(sTemp, True, "vb[A-Z][A-Za-z]*, *") Then
                sParam1 = Trim(BeforeSubstr(sTemp, ",", False, 1, True, True, False, 0))
                If Contains(sParam1, "+", False, 0) Then
                    lButtons_out = GetVbConstantValue(sParam1, False)
                Else
                    lButtons_out = MXml.EvalVbConstant(sParam1)
                End If
                sTitle_out = Trim(AfterSubstr(sTemp, ",", False, 1, False, False, 1, 0))
                If IsInQuotesOrInApostrophes(sTitle_out, False) Then sTitle_out = RemoveQuotation(sTitle_out)
                sPrompt_out = RemoveQuotes(Trim(Left(sValue, lCommaPos - 1)), False, False)
                lDelimiterCount = MStrings.SubstringCount(sPrompt_out, sQuote, False, Nothing)
                If lDelimiterCount > 0 Then
                    If lDelimiterCount Mod 2 <> 0 Then
                        sPrompt_out = Replace(sPrompt_out, sQuote, "")
                    End If
                End If
                'sPrompt_out may be "abc "" def" with "", because sTemp was "...", vb...
                If IsInQuotesOrInApostrophes(sPrompt_out, False) Then
                    sPrompt_out = Mid(sPrompt_out, 2)
                    sPrompt_out = Left(sPrompt_out, Len(sPrompt_out) - 1)
                    sPrompt_out = Replace(sPrompt_out, " """"", " """)
                    sPrompt_out = Replace(sPrompt_out, """"" ", """ ")
                End If
            ElseIf LikesAny(sTemp, True, "*"", vb[A-Z][A-Za-z]*") Then
                sParam1 = Trim(AfterSubstr(sTemp, ",", False, 1, False, False, 1, 0))
                If Contains(sParam1, "+", False, 0) Then
                    lButtons_out = GetVbConstantValue(sParam1, False)
                Else
                    lButtons_out = MXml.EvalVbConstant(sParam1)
                End If
                sTitle_out = Trim(BeforeSubstr(sTemp, ",", False, 1, True, True, False, 0))
                If IsInQuotesOrInApostrophes(sTitle_out, False) Then sTitle_out = RemoveQuotation(sTitle_out)
                sPrompt_out = RemoveQuotes(Trim(Left(sValue, lCommaPos - 1)), False, False)
                lDelimiterCount = MStrings.SubstringCount(sPrompt_out, sQuote, False, Nothing)
                If lDelimiterCount > 0 Then
                    If lDelimiterCount Mod 2 <> 0 Then sPrompt_out = Replace(sPrompt_out, sQuote, "")
                End If
                Exit Sub
            End If
            '        ' Parse parameters for simple quotes are unhandled.
        Else
            ' Unquoted prompt such as a variable name. For sMsg, vbYesNo, sTitle the text ", vb"
            ' is found at 5, giving prompt sMsg, buttons from vbYesNo and title sTitle, and both
            ' names are then replaced by their dicVarsTable values. Without a vb constant,
            ' lCommaPos stays 0 and the general split is used.
            If sValue Like "*, vb[A-Z][A-Za-z]*" Then
                lCommaPos = InStr(sValue, ", vb")
            ElseIf sValue Like "*,vb[A-Z][A-Za-z]*" Then
                lCommaPos = InStr(sValue, ",vb")
            End If
            If lCommaPos > 0 Then
                sPrompt_out = Left(sValue, lCommaPos - 1)
                sStr = Trim(Mid(sValue, lCommaPos + 1))
                If Contains(sStr, ",", False, lSecondCommaPos) Then
                    lButtons_out = MXml.EvalVbConstant(Trim(Left(sStr, lSecondCommaPos - 1)))
                    sTitle_out = RemoveQuotes(Trim(Mid(sStr, lSecondCommaPos + 1)), False, False)
                Else
                    lButtons_out = MXml.EvalVbConstant(sStr)
                End If
                If MDictionary.DicItemExists(dicVarsTable, sPrompt_out) Then
                    sPrompt_out = RemoveOuterDblQuotes(dicVarsTable(sPrompt_out))
                End If
                If MDictionary.DicItemExists(dicVarsTable, sTitle_out) Then
                    sTitle_out = RemoveOuterDblQuotes(dicVarsTable(sTitle_out))
                End If
                '            ' If sPrompt_out or sTitle_out are in double quotes, they don't need to be 
                '            ' evaluated. If they have table or field names, the will handled in the DblRoundBrackets
                Exit Sub
            End If
        End If

        ' --------------------------------------------
        ' If tables and fields are in DblCurlyBrackets 
        ' --------------------------------------------
        '        ' The program continues by default, assuming that we use simple quotes " or apostrophe '
        '        ' and remove them.

        '        ' Line can be 
        '        ' Save = MsgBox(<P1> & rst_Temp!txt_Result_Message & <P2> & [IP], vbOKCancel, "Compare_Volume2")
        '        ' --> Save = Msgbox( `abc` & rs_data!sm & `dde`, 3, `Save?`)
        If sQuote > "" Then
            If sBtns = "" Then sBtns = ReplaceContentInQuotesWithChars(sValue, True, sQuote, "X", False)
            lDelimiterCount = MStrings.SubstringCount(sBtns, ",", False, Nothing)
        Else
            lDelimiterCount = MStrings.SubstringCount(sValue, ",", False, Nothing)
        End If


        ' Content inside both quote styles is masked with X so commas in string literals are not
        ' counted; the positions found in sBtns are then applied to sValue.
        sBtns = ReplaceContentInQuotesWithChars(sValue, True, """", "X", False)
        sBtns = ReplaceContentInQuotesWithChars(sBtns, True, "'", "X", False)
        lDelimiterCount = MStrings.SubstringCount(sBtns, ",", False, Nothing)

        Debug.Assert(lDelimiterCount <= 2)

        lCommaPos = InStr(sBtns, ",")
        ' With no comma lCommaPos is 0, so this search starts at 1 and lSecondCommaPos is 0 as
        ' well.
        lSecondCommaPos = InStr(lCommaPos + 1, sBtns, ",")

        ' No comma, or more than two, and no double quote in the masked text: the whole value
        ' becomes the prompt.
        If lDelimiterCount = 0 Or lDelimiterCount > 2 Then
            If MStrings.SubstringCount(sBtns, """", False, Nothing) = 0 Then sPrompt = sValue
        End If

        ' Otherwise split at the first two commas into prompt, buttons text in sStr, and title;
        ' with more than two commas the title receives everything after the second. E.g. 'Save?',
        ' 1, 'Ask' gives prompt 'Save?', sStr 1 and title 'Ask', so the buttons end as 1.
        If sPrompt = "" Then
            If lCommaPos = 0 Then
                sPrompt = sValue
            ElseIf lCommaPos > 0 Then
                sPrompt = Trim(Left(sValue, lCommaPos - 1))
                sStr = Trim(Mid(sValue, lCommaPos + 1))
                If lSecondCommaPos > 0 Then
                    sTitle = Trim(Mid(sValue, lSecondCommaPos + 1))
                    sStr = Trim(Mid(sValue, lCommaPos + 1, lSecondCommaPos - lCommaPos - 1))
                End If
            End If
        End If

        ' The buttons text ends as a number string; anything that is neither numeric, a vb
        ' constant nor a variable becomes 0 through Val.
        If IsNumeric(sStr) Then
            sStr = Val(sStr)
        Else
            sStr = RemoveQuotes(sStr, False, False)
            If sStr Like "vb[A-Z][A-Za-z]*" Then
                sStr = MXml.EvalVbConstant(sStr)
            End If
            If Not DicItemExists(dicVarsTable, sStr) Then sStr = Val(sStr)
        End If

        ' Each part is resolved in the same order: whole-name lookup in dicVarsTable, bookmark
        ' replacement, variable substitution inside the text, then quote stripping.
        If DicItemExists(dicVarsTable, sPrompt) Then
            sPrompt = RemoveOuterDblQuotes(dicVarsTable(sPrompt))
        End If

        If ContainsBookmarksInAngles(sPrompt, "<", ">", False, True) Then
            sPrompt = ReplaceSomethingInAngles(sPrompt, oGridOrForm, 0, "VBScript", "no", True, True, True)
        End If
        sPrompt = IxbeVex.MVBScript.FindAndReplaceVariablesWithValues(sPrompt, dicVarsTable, "", False, Nothing)
        If MStrings.IsInQuotesOrInApostrophes(sPrompt, True) Then sPrompt = RemoveQuotes(sPrompt, False, False)

        ' A buttons text that names a variable skipped Val above and now takes that variable's
        ' value.
        If DicItemExists(dicVarsTable, sStr) Then
            sStr = dicVarsTable(sStr)
            sStr = RemoveOuterDblQuotes(sStr)
        End If

        sStr = IxbeVex.MVBScript.FindAndReplaceVariablesWithValues(sStr, dicVarsTable, "", False, Nothing)

        If DicItemExists(dicVarsTable, sTitle) Then
            sTitle = dicVarsTable(sTitle)
            sTitle = RemoveOuterDblQuotes(sTitle)
        End If

        If ContainsBookmarksInAngles(sTitle, "<", ">", False, True) Then
            sTitle = ReplaceSomethingInAngles(sTitle, oGridOrForm, 0, "VBScript", "no", True, True, True)
        End If
        sTitle = IxbeVex.MVBScript.FindAndReplaceVariablesWithValues(sTitle, dicVarsTable, "", False, Nothing)
        If MStrings.IsInQuotesOrInApostrophes(sTitle, True) Then sTitle = RemoveQuotes(sTitle, False, False)

        ' These assignments overwrite whatever the double-quote shortcut branches set for prompt
        ' and title.
        sPrompt_out = RemoveQuotes(sPrompt, False, True)
        sTitle_out = RemoveQuotes(sTitle, False, True)

        ' sStr has been through Val or the variables table, so the buttons value is 0 when nothing
        ' numeric was found.
        lButtons_out = Val(sStr)
    End Sub


#End Region


#Region "ParseInputBoxParameters"

    ''' <summary>
    ''' Splits InputBox arguments in VBScript order of prompt, title and default, e.g. "Name?",
    ''' "Login", "guest", resolves each like the MsgBox parser does, and additionally evaluates any
    ''' part that IsExpression accepts.
    ''' </summary>
    Public Sub ParseInputBoxParameters(sCode As String, ByRef sPrompt_out As String, ByRef sTitle_out As String, ByRef sDefault_out As String, Optional oGridOrForm As Object = Nothing, Optional dicVarsTable As Object = Nothing)
        On Error Resume Next


        ' For VBScript the function will be starteded with MsgBox("string"
        sPrompt_out = ""
        ' Outputs are cleared before the empty check, so an empty sCode returns three empty
        ' strings.
        sTitle_out = ""
        sDefault_out = ""

        If sCode = "" Then Exit Sub

        Dim lCommaPos As Integer
        Dim lDelimiterCount As Integer
        Dim lSecondCommaPos As Integer
        Dim sQuote As String
        Dim sValue As String
        Dim sBtns As String = ""
        Dim sValuePrompt As String = ""
        Dim sValueTitle As String = ""
        Dim sValueDefault As String = ""

        sValue = Trim(sCode)
        ' Limitation, You can't place a text within InputBox button definitions.

        If ContainsBookmarksInAngles(sCode, "<", ">", False, True) Then
            sValue = Trim(ReplaceSomethingInAngles(sCode, oGridOrForm, 0, "VBScript", "?", True, True, True))
        End If

        If StartsWith(sValue, "InputBox(", False) Then
            ' Mid from 10 skips the nine characters of InputBox( and the closing parenthesis is
            ' removed; there is no branch for the name without parentheses.
            sValue = Trim(RemoveEndSubstr(Mid(sValue, 10), ")", False, True))
        End If

        '        ' Finds InputBox("caption", , , "title") or X = InputBox("caption")
        'back compatibility with VBScript: MsgBox "test" & MsgBox("aaaa", 64)
        If StartsWith(sValue, "(", False) Then
            sValue = RemoveOuterParentheses(sValue, "(", ")")
        End If
        'in case of "MsgBox" is running a function (string): MsgBox(UserName & "abc", 64, "my tilte")
        If StartsWithKnownFunction(sValue, "", "", "") Then
            sValue = ParseCodeLineAndCall(sValue, False, Nothing, Nothing, False, Nothing)
        End If
        'in case of "MsgBox" is running an SQL command: NOT HERE BUT IS CHECKED IN ParseExpressionWithMsgBoxFunction
        ' it is probably not checked here because "," is in SELECT is not checked because script 
        'doesn't end when ")"
        If IsSqlCommand(sValue, True, "") Then
            sValue = DblQuotes(sValue, """", False, False)
        End If

        '        ' Find out if we use simple quotes " or apostrophe '
        If MStrings.StartsWith(sValue, "'", False) Then
            sQuote = "'"
        ElseIf MStrings.StartsWith(sValue, """", False) Then
            sQuote = """"
        End If

        ' --------------------------------------------
        ' If tables and fields are in DblCurlyBrackets 
        ' --------------------------------------------
        '        ' The program continues by default, assuming that we use simple quotes " or apostrophe '
        '        ' and remove them.

        '        ' Line can be 
        '        ' Save = MsgBox(<P1> & rst_Temp!txt_Result_Message & <P2> & [IP], vbOKCancel, "Compare_Volume2")
        '        ' --> Save = Msgbox( `abc` & rs_data!sm & `dde`, 3, `Save?`)
        If sQuote > "" Then
            If sBtns = "" Then sBtns = ReplaceContentInQuotesWithChars(sValue, True, sQuote, "X", False)
            lDelimiterCount = MStrings.SubstringCount(sBtns, ",", False, Nothing)
        Else
            lDelimiterCount = MStrings.SubstringCount(sValue, ",", False, Nothing)
        End If


        ' Both quote styles are masked so only commas outside literals separate the arguments, and
        ' the positions found here are used to cut sValue.
        sBtns = ReplaceContentInQuotesWithChars(sValue, True, """", "X", False)
        sBtns = ReplaceContentInQuotesWithChars(sBtns, True, "'", "X", False)
        lDelimiterCount = MStrings.SubstringCount(sBtns, ",", False, Nothing)

        Debug.Assert(lDelimiterCount <= 2)

        lCommaPos = InStr(sBtns, ",")
        lSecondCommaPos = InStr(lCommaPos + 1, sBtns, ",")

        If lDelimiterCount = 0 Or lDelimiterCount > 2 Then
            If MStrings.SubstringCount(sBtns, """", False, Nothing) = 0 Then sValuePrompt = sValue
        End If

        If lDelimiterCount = 0 Or lDelimiterCount > 2 Then
            If MStrings.SubstringCount(sBtns, """", False, Nothing) = 0 Then sValuePrompt = sValue
        End If

        ' With two commas all three fields are filled, and with one comma only prompt and title
        ' are. With more than two commas while quotes are present, neither branch applies and all
        ' three fields stay empty.
        If sValuePrompt = "" Then
            If lCommaPos = 0 Then
                sValuePrompt = sValue
            ElseIf lCommaPos > 0 Then
                If lDelimiterCount = 2 Then
                    sValuePrompt = Trim(Left(sValue, lCommaPos - 1))
                    sValueTitle = Trim(MyMid(sValue, lCommaPos + 1, lSecondCommaPos - 1, False))
                    sValueDefault = Trim(Mid(sValue, lSecondCommaPos + 1))
                ElseIf lDelimiterCount = 1 Then
                    sValuePrompt = Trim(Left(sValue, lCommaPos - 1))
                    sValueTitle = Trim(Mid(sValue, lCommaPos + 1))
                End If
            End If
        End If

        ' A field that is exactly a variable name is replaced by its value from dicVarsTable
        ' before bookmark and variable substitution.
        If MDictionary.DicItemExists(dicVarsTable, sValuePrompt) Then
            sValuePrompt = dicVarsTable(sValuePrompt)
            sValuePrompt = RemoveOuterDblQuotes(sValuePrompt)
        End If

        If ContainsBookmarksInAngles(sValuePrompt, "<", ">", False, True) Then
            sValuePrompt = ReplaceSomethingInAngles(sValuePrompt, oGridOrForm, 0, "VBScript", "no", True, True, True)
        End If
        sValuePrompt = IxbeVex.MVBScript.FindAndReplaceVariablesWithValues(sValuePrompt, dicVarsTable, "", False, Nothing)
        If MStrings.IsInQuotesOrInApostrophes(sValuePrompt, True) Then sValuePrompt = RemoveQuotes(sValuePrompt, False, False)


        ' A prompt that IsExpression accepts is passed to CDb.ExecExpression and replaced by its
        ' result, a step the MsgBox parser does not have.
        If IsExpression(sValuePrompt, False, "", "", "") Then
            sValuePrompt = CDb.ExecExpression(sValuePrompt, Nothing, 0, "", False, "", "", "", "0", "", False, "", "", -1, False)
        End If

        If DicItemExists(dicVarsTable, sValueTitle) Then
            sValueTitle = dicVarsTable(sValueTitle)
            sValueTitle = RemoveOuterDblQuotes(sValueTitle)
        End If
        If ContainsBookmarksInAngles(sValueTitle, "<", ">", False, True) Then
            sValueTitle = ReplaceSomethingInAngles(sValueTitle, oGridOrForm, 0, "VBScript", "no", True, True, True)
        End If
        sValueTitle = IxbeVex.MVBScript.FindAndReplaceVariablesWithValues(sValueTitle, dicVarsTable, "", False, Nothing)
        If MStrings.IsInQuotesOrInApostrophes(sValueTitle, True) Then sValueTitle = RemoveQuotes(sValueTitle, False, False)

        ' The title gets the same expression evaluation after its lookup, bookmark and variable
        ' steps.
        If IsExpression(sValueTitle, False, "", "", "") Then
            sValueTitle = CDb.ExecExpression(sValueTitle, Nothing, 0, "", False, "", "", "", "0", "", False, "", "", -1, False)
        End If

        If DicItemExists(dicVarsTable, sValueDefault) Then
            sValueDefault = dicVarsTable(sValueDefault)
            sValueDefault = RemoveOuterDblQuotes(sValueDefault)
        End If

        If ContainsBookmarksInAngles(sValueDefault, "<", ">", False, True) Then
            sValueDefault = ReplaceSomethingInAngles(sValueDefault, oGridOrForm, 0, "VBScript", "no", True, True, True)
        End If
        sValueDefault = IxbeVex.MVBScript.FindAndReplaceVariablesWithValues(sValueDefault, dicVarsTable, "", False, Nothing)
        If MStrings.IsInQuotesOrInApostrophes(sValueDefault, True) Then sValueDefault = RemoveQuotes(sValueDefault, False, False)

        ' The default value is evaluated the same way, so an expression given as default reaches
        ' the caller as its result.
        If IsExpression(sValueDefault, False, "", "", "") Then
            sValueDefault = CDb.ExecExpression(sValueDefault, Nothing, 0, "", False, "", "", "", "0", "", False, "", "", -1, False)
        End If

        ' RemoveQuotes is applied once more to each field, with its third argument True, after the
        ' earlier conditional quote stripping.
        sPrompt_out = RemoveQuotes(sValuePrompt, False, True)
        sTitle_out = RemoveQuotes(sValueTitle, False, True)
        sDefault_out = RemoveQuotes(sValueDefault, False, True)
    End Sub


#End Region


End Class
