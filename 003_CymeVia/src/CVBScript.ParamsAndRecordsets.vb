Option Strict Off
Option Explicit On

Imports IxbeVex.IxbeVex
Imports IxbeVex.mdlVBScript
Imports IxbeVex.IxbeVexConst

Imports System.Data.OleDb
Imports System.Diagnostics
Imports IxbeVex.MSql
Imports IxbeVex

Partial Public Class CVBScript

	Public Sub ParseMidParameters(sCode As String, ByRef sString_out As String, ByRef lStart_out As Integer, _
						   ByRef lLength_out As Integer, _
						   Optional oGridOrForm As Object = Nothing, _
						   Optional dicVarsTable As Object = Nothing)

		' Errors are suppressed, so the outputs keep whatever was last assigned before a failure.
		On Error Resume Next

		If sCode = "" Then Exit Sub

		'initialize
		sString_out = ""
		lStart_out = 0
		lLength_out = 0

		Dim sCodeLineNoQuotes As String
		' Positions are found in this masked copy and then applied to sCode, so the masking must
		' keep the length unchanged. Commas inside double-quoted literals are hidden and never
		' taken as argument separators.
		sCodeLineNoQuotes = ReplaceContentInDblQuotesWithChars(sCode, False, "X", True)

		Dim lCommasCount As Integer
		lCommasCount = SubstringCount(sCodeLineNoQuotes, ",", False, Nothing)

		Debug.Assert(lCommasCount >= 1)

		Dim lFirstCommaStart As Integer
		Dim lSecondCommaStart As Integer

		lFirstCommaStart = InStr(sCodeLineNoQuotes, ",")
		lSecondCommaStart = InStr(lFirstCommaStart + 1, sCodeLineNoQuotes, ",")

		Dim sLen As String
		Dim sStart As String
		Dim sString As String

		' Two commas give string, start and length. One comma gives only string and start, so no
		' length text is parsed.
		If lCommasCount = 2 Then
			sStart = Trim(MyMid(sCode, lFirstCommaStart + 1, lSecondCommaStart - 1, False))
			sLen = Trim(Mid(sCode, lSecondCommaStart + 1))
			sString = Left(sCode, lFirstCommaStart - 1)

		ElseIf lCommasCount = 1 Then

			sString = Left(sCode, lFirstCommaStart - 1)
			sStart = Trim(Mid(sCode, lFirstCommaStart + 1))

		End If

		' A value taken from the table may carry outer double quotes, which are dropped here.
		If DicItemExists(dicVarsTable, sString) Then
			sString = dicVarsTable(sString)

			sString = RemoveOuterDblQuotes(sString)
		End If

		If ContainsBookmarksInAngles(sString, "<", ">", False, True) Then
			sString = ReplaceSomethingInAngles(sString, oGridOrForm, 0, "VBScript", "no", True, True, True)
		End If

		sString = FindAndReplaceVariablesWithValues(sString, dicVarsTable, "", False, Nothing)

		'08 Apr 2008: if the string is completely in quotes or in apostrophes, then the string is not a variable but the actual value
		If IsInQuotesOrInApostrophes(sString, True) Then
			sString = RemoveQuotes(sString, False, False)
		End If

		If DicItemExists(dicVarsTable, sStart) Then
			sStart = dicVarsTable(sStart)
		End If

		Dim bStrContainsJustLetters1 As Boolean = False
		Dim sVariableStartingLetters1 As String = ""
		Dim sRemainder1 As String = ""
		Dim sComputedResult1 As String = ""
		' Start and length are substituted and evaluated only when they are expressions. A plain
		' number goes straight to Val.
		If IsExpression(sStart, bStrContainsJustLetters1, sVariableStartingLetters1, sRemainder1, sComputedResult1) Then

			sStart = FindAndReplaceVariablesWithValues(sStart, dicVarsTable, "", False, Nothing)

			sStart = ParseCodeLineAndCall(sStart, False, dicVarsTable, Nothing, False, Nothing)
		End If

		If DicItemExists(dicVarsTable, sLen) Then
			sLen = dicVarsTable(sLen)
		End If

		Dim bStrContainsJustLetters2 As Boolean = False
		Dim sVariableStartingLetters2 As String = ""
		Dim sRemainder2 As String = ""
		Dim sComputedResult2 As String = ""
		If IsExpression(sLen, bStrContainsJustLetters2, sVariableStartingLetters2, sRemainder2, sComputedResult2) Then

			sLen = FindAndReplaceVariablesWithValues(sLen, dicVarsTable, "", False, Nothing)

			sLen = ParseCodeLineAndCall(sLen, False, dicVarsTable, Nothing, False, Nothing)
		End If

		sString_out = sString
		' Val reads only the leading number, so "3abc" gives 3 and non-numeric text gives 0.
		lStart_out = Val(sStart)
		lLength_out = Val(sLen)

	End Sub

	''' ------------------------------------------------------------------------------------------
	''' <summary>
	''' in code line, IF concatenation char & is found, verify that every variable has been defined
	''' </summary>
	''' <remarks>14 nov 09: new function</remarks>
	''' ------------------------------------------------------------------------------------------
    Private Function VerifyIfConcatenationVariableDefined(ByVal sCodeLine As String, _
                                          Optional ByRef sUnknownVariable_out As String = "") As Boolean
        Dim asVariables() As String
        Dim i As Integer
        Dim sVariable As String
        Dim iDot As Integer

        On Error Resume Next

        ' m_dicVarsTable must be filled before this is called.
        Debug.Assert(m_dicVarsTable IsNot Nothing)

        sUnknownVariable_out = "" 'initialize

        ' The split only happens on " & " with spaces, so "a&b" stays one piece.
        asVariables = Split(sCodeLine, " & ")

        For i = 0 To UBound(asVariables)

            sVariable = Trim(asVariables(i))

            Debug.Assert(Trim(sVariable) > "")

            ' Select Case True takes the first case that matches, so the order matters. Quoted
            ' text, XXX names, angle bookmarks, anything with brackets and Get/Set are all
            ' accepted without a lookup.
            Select Case True
                Case StartsWithQuote(sVariable, "")
                    'fine
                    Debug.Assert(True) 'to control flow
                Case StartsWith(sVariable, "XXX", True)
                    'ex: " & XXXprev_record.ProfitmanDocumentUniqueId & XXXnext_record.ProfitmanDocumentUniqueId...
                    Debug.Assert(True) 'to control flow
                Case StartsWith(sVariable, "<", False)
                    'ex: " & <CP.RequestedBy = CP!originateursoa>"
                    Debug.Assert(True) 'to control flow
                Case ContainsAny(sVariable, True, "(", ")", "[", "]")
                    'ex: " & WriteActivityNumEnteredByHand & ", expression or function: " & WriteActivityNumEnteredByHand(WS_Current, RC_WO, rstREP!activitynumenteredbyhand) & XXXtable_name_REP...
                    Debug.Assert(True) 'to control flow
                Case StartsWithAny(sVariable, "Get", "Set")
                    'ex: " & Get CCGF_EXPORT_BUDGET_RECORD"
                    Debug.Assert(True) 'to control flow
                ' Only names shaped lowercase-then-uppercase are looked up. Every other piece
                ' passes unchecked.
                Case sVariable Like "[a-z][A-Z]*"
                    'variable starts with lowercase and continues with uppercase. Only this case to verify

                    If Contains(sVariable, ".", False, iDot) Then
                        ' The lookup uses only the text before the dot, so a field reference is
                        ' checked through its object name.
                        sVariable = BeforeDot(sVariable)
                    End If

                    If m_dicVarsTable.ContainsKey(sVariable) Then
                        'fine
                        Debug.Assert(True) 'to control flow
                    Else
                        sUnknownVariable_out = sVariable
                        ' The first unknown name stops the check. The function returns False with
                        ' that name in sUnknownVariable_out.
                        Exit Function
                    End If

            End Select

        Next

        ' True only when every piece passed its case.
        VerifyIfConcatenationVariableDefined = True

    End Function

	''' <summary>
	''' ex: input=ExecVBAFunction("ParseTime", functionparams="") -> output=ExecVBAFunction and functionparams=ParseTime
	''' </summary>
	''' <param name="sCodeLine">mid(xxx,2) -> sString = "mid" and sIndices = "2"</param>
	''' <param name="sProcedure_out">procedure out</param>
	''' <param name="sParameters_out">parameters out</param>
	''' <param name="dicVarsTable">variables dictionary</param>
	''' <param name="dicParams_out">parameters dictionary</param>
    ''' <remarks>24 July 06. 10 apr 07: add oGridOrForm</remarks>
    Public Shared Sub DivideProcedureAndParams(ByVal sCodeLine As String,
                                       ByRef sProcedure_out As String,
                                       ByRef sParameters_out As String,
                                       Optional ByRef dicVarsTable As Object = Nothing,
                                       Optional ByRef dicParams_out As Object = Nothing,
                                       Optional ByRef oGridOrForm As Object = Nothing)

        On Error Resume Next

        sProcedure_out = "" 'initialize
        sParameters_out = "" 'initialize

        If MyTrim(sCodeLine, "") = "" Then Exit Sub

        Dim sCodeLine2 As String
        sCodeLine2 = sCodeLine


        Dim iPos As Integer
        ' Whichever comes first, a space or "(", separates the procedure from its parameters.
        ' "Mid(x,2)" gives "Mid" and "x,2", and "Get rec" gives "Get" and "rec".
        iPos = GetNearestSubstrIn(sCodeLine2, True, " ", "(")

        'ex: UCase() -> sString=UCase; or ExecVBAFunction() -> sString=ExecVBAFunction
        If iPos = 0 Then

            sProcedure_out = sCodeLine2

        Else

            Dim sEnding As String

            Debug.Assert(True)

            sProcedure_out = Left(sCodeLine2, iPos - 1)

            sEnding = Mid(sCodeLine2, iPos, 1) 'ex: ExecVBAFunction()

            If sEnding = " " Then

                sParameters_out = Mid(sCodeLine2, iPos + 1)

            ElseIf sEnding = "(" Then

                sParameters_out = Mid(sCodeLine2, iPos + 1)

                '03 Oct 2011 aggiunto questo in ultimo
                sParameters_out = RemoveEndSubstr(sParameters_out, ")", False, True)

            End If

            sParameters_out = Trim(sParameters_out)

            If IsInParenthesis(sParameters_out, "(", ")", False, False) Then
                sParameters_out = RemoveOuterParentheses(sParameters_out, "(", ")")
            End If

            If sParameters_out > "" Then

                Dim a As Integer
                Dim lParamsNum As Integer
                Dim avParams() As String '05 Apr 2011
                Dim sParam As String
                Dim sValue As String 'value of variable
                Dim bReplaced As Boolean 'bool, True = 1 parameter or more was replaced

                Dim sContent As String
                Dim sLine As String 'used in SSIS

				' A passed dictionary is emptied and reused. CompareMode can only be set on an
				' empty Scripting.Dictionary, so it is set before any item is added.
				If dicParams_out IsNot Nothing Then
					Debug.Assert(dicParams_out.Count >= 0)
					dicParams_out.RemoveAll()
				Else
					dicParams_out = CreateObject("Scripting.Dictionary")
					dicParams_out.CompareMode = CompareMethod.Text
				End If

                ' Commas are counted on the masked line, and the same masked line is passed to
                ' MySplitEx. This keeps the split and the count in step, as the assertion below
                ' checks.
                sLine = ReplaceContentInDblQuotesWithChars(sParameters_out, False, "X", False)

				'Names and name are used in expressions such as
                '1) ExecVBAFunction("max_current", range("Name"))
                '2) LibXfer(SERVER_TN, SERVER_UN, SERVER_PW, ACTIV_TSK(i, Names(1), True), ACTIV_TSK(i, Names(2), True))

                'initial limitation of DivideProcedureAndParams: parameters separated by comma only, without spaces in between
                'so:
                'LibXfer(Tn,Un,Pw,Z_Task(X, Names(1),1),Z_Task(X, Names(2),0))

                lParamsNum = SubstringCount(sLine, ",", False, Nothing)
                avParams = MySplitEx(sParameters_out, ",", True, False, "'", sLine)

                Debug.Assert(UBound(avParams) = lParamsNum)

                ' There is one parameter more than there are commas.
                For a = 0 To lParamsNum

                    sParam = avParams(a)

                    If dicVarsTable IsNot Nothing Then
                        If dicVarsTable.Exists(sParam) Then
                            sParam = dicVarsTable(sParam)
                            bReplaced = True
                        Else
                            If ContainsParenthesis(sParam, "(", ")") Then
                                'ex: a parameter of the type "ExecVBAFunction('parsetime',range("l1").offset(0,column("a")))"
                                'e.g. vbscript 8
                                'or "Dlookup(sumof(avviamento) AS Expr1 FROM tipoavvi WHERE id_tipo = '" & sh.Cells(riga,colonna) & "')"
                                sContent = GetContentInParenthesis(sParam, "(", ")", False)

                                If Contains(sContent, ",", False, 0) Then
                                    'recursive
                                    Dim dicNested As Object = CreateObject("Scripting.Dictionary")
                                    ReplaceParamsWithValues(dicNested, dicVarsTable, sContent, Nothing)
                                    sParam = Replace(sParam, sContent, EnumAllDicItems(dicNested, ", ", False))
                                    bReplaced = True
                                Else
                                    If dicVarsTable.Exists(sContent) Then
                                        sValue = dicVarsTable(sContent)
                                        sParam = Replace(sParam, sContent, sValue)
                                        bReplaced = True
                                    End If
                                End If

                            ElseIf Contains(sParam, " & ", False, 0) Then
                                'ex: IIf(SCRIPT_VAR(z_act_w_check) = 0, message_1_1_Ante & " " & sProduct & message_2_1_Ante, message_1_2_Ante & " " & sProduct & message_2_2_Ante);
                                'and parses it
                                sParam = ParseCodeLineAndCall(sParam, False, dicVarsTable, Nothing, False, Nothing)
                            End If
                        End If
                    End If


                    If ContainsBookmarksInAngles(sParam, "<", ">", False, False) Then
                        sParam = ReplaceSomethingInAngles(sParam, oGridOrForm, 0, "VBScript", "", True, True, True)
                    End If

                    ' Keys are 1-based: key1 holds the first parameter.
                    SetDicItem(dicParams_out, "key" & CStr(a + 1), sParam)

                Next

                'replace params line now that params has been modified
                If bReplaced Then
                    ' After a replacement the line is rebuilt from the dictionary values joined
                    ' with ", ". "a,b" with a=1 becomes "1, b".
                    sParameters_out = EnumAllDicItems(dicParams_out, ", ", False)
                End If

            End If

        End If


    End Sub ' DivideProcedureAndParams

    '''<summary>
        ''' ex: update ac table
        ''' </summary>
        ''' <remarks>05 Apr 2011; integrated with ExecuteTSQLInSqlConnectionConsiderBusinessRules, ftnMain.test, ftnActivityBeforeUnload, ftnSQLser3, modUtil.ExecuteBusinessRule (used for TEMPLATE), frmObjectDetails.funz</remarks>
        Private Shared Sub ReplaceParamsWithValues(ByRef dicParams As Object,
                                                   ByRef dicVarsTable As Object, ByVal sParamsLine As String,
                                                   Optional ByRef oGridOrForm As Object = Nothing)

		On Error Resume Next

		' Empty input or a missing dictionary leaves dicParams untouched.
		If sParamsLine = "" Then Exit Sub
		If dicParams Is Nothing Then Exit Sub
		If dicVarsTable Is Nothing Then Exit Sub

		'ex: "get param 'beforeafter',param2"
		Dim sLine As String
		sLine = ReplaceContentInDblQuotesWithChars(sParamsLine, False, "X", False)

		Dim lParamsNum As Integer
		Dim avParams() As String
		Dim i As Integer
		Dim sParam As String
		Dim bReplaced As Boolean 'bool, True = 1 parameter or more was replaced

		lParamsNum = SubstringCount(sLine, ",", False, Nothing)
		avParams = MySplitEx(sParamsLine, ",", True, False, "'", sLine)

		Debug.Assert(UBound(avParams) = lParamsNum)

		For i = 0 To lParamsNum

			sParam = "" 'initialize
			bReplaced = False 'bool, True = 1 parameter or more was replaced

			sParam = avParams(i)

			If dicVarsTable IsNot Nothing Then
				If dicVarsTable.Exists(sParam) Then
					sParam = dicVarsTable(sParam)
				End If
			End If

			If ContainsBookmarksInAngles(sParam, "<", ">", False, True) Then
				sParam = ReplaceSomethingInAngles(sParam, oGridOrForm, 0, "VBScript", "", True, True, True)
				bReplaced = True
			End If

			SetDicItem(dicParams, "key" & CStr(i + 1), sParam)

		Next

		' This holds only if dicParams had no keys beyond keyN beforehand.
		Debug.Assert(dicParams.Count = lParamsNum + 1)

	End Sub

    ''' <summary>
    ''' ex: (1=2) & "'2010" & t.fldName -> (1=2) & "'2010" & REP!VlnName
    ''' </summary>
    ''' <param name="dicVarsTable">dictionary</param>
    ''' <returns>formatted expression</returns>
    ''' <remarks>14 nov 08; modified 21 nov 08</remarks>
    Private Function DoConcatenationInsideParenthesis(ByVal sExpression As String, ByRef dicVarsTable As Object) As String

		Dim iStart As Integer
		Dim iEnd As Integer
		Dim sPartInParenthesis As String

		Dim iConcat As Integer
		Dim sBefore As String
		Dim sAfter As String
		Dim sParamsJoined As String

		Dim sEndingWord As String
		Dim sFuncType As String 'out param
		Dim bIsFunction As Boolean

		On Error Resume Next

		Dim sExpression2 As String
		sExpression2 = sExpression

		iStart = 0

		'in order to do parenthesis nested as in (1+(2+3)+4) the start of the search for each parenthesis starts from 1 position beyond the last starting parenthesis position
		While True

			' The search resumes one position after the previous "(", so an outer parenthesis is
			' handled before the ones nested in it. sBefore keeps the "(" at iStart, so a rewrite
			' does not move it.
			iStart = InStr(iStart + 1, sExpression2, "(")

			If iStart > 0 Then

				iEnd = 0
				sBefore = "" 'initialize
				sPartInParenthesis = "" 'initialize
				sAfter = "" 'initialize
				sEndingWord = "" 'initialize
				sFuncType = "" 'initialize
				bIsFunction = False 'initialize

				'sPartInParenthesis: part of sExpression in parenthesis
				iEnd = GetClosingParenthesisIn(sExpression2, iStart, "(", ")")

				' An unmatched "(" ends the scan and leaves the rest of the expression as it was.
				If iEnd > 0 Then

					' sBefore ends with the opening "(" and sAfter starts at the closing ")". For
					' "Mid(a & b, 2)": iStart=4, iEnd=13, sBefore="Mid(", part="a & b, 2",
					' sAfter=")".
					sBefore = Left(sExpression2, iStart)
					sPartInParenthesis = Mid(sExpression2, iStart + 1, iEnd - iStart - 1)
					sAfter = Mid(sExpression2, iEnd)

					' Parts that still contain parentheses are left alone here. The loop reaches
					' their inner "(" on a later pass.
					If ContainsAny(sPartInParenthesis, True, "(", ")") Then
						'ex: if 0<=(1-Len(Trim(tbl.[Activity_Name]))) - InStr(Trim(tbl.[Activity_Name]), "]") then
						Debug.Assert(True)
					ElseIf Contains(sPartInParenthesis, " & ", False, iConcat) Then

						'ex: "#" & Mid("1-2-3", InStr("1-2-3", "-") + 1) & "#"
						'estraggo ending word by reverse engineering from sBefore: ex sBefore=#&MID(
						sEndingWord = GetEndingWord(RemoveEndSubstr(sBefore, "(", False, True), "", "", "")

						If sEndingWord > "" Then

							If IsKnownFunction(sEndingWord, sFuncType) Then

								' Only names classed as VbaFunction have their arguments rejoined.
								' Reserved words and unknown words keep their text.
								If sFuncType = "VbaFunction" Then
									bIsFunction = True
								ElseIf sFuncType = "ReservedWord" Then
									bIsFunction = False
								End If

								If bIsFunction Then
									'ex: MID( `1-2-3`, InStr( `1-2-3`, `-`) + 1), END: bIsFunction=True; sPartInParenthesis=`1-2-3`, InStr( `1-2-3`, `-`) + 1
									'change, ex: InStr(`1`, `-`) + 1
									If Contains(sPartInParenthesis, "' & '", False, 0) Then
										' This joins adjacent apostrophe literals, e.g. 'ab' &
										' 'cd' becomes 'abcd'.
										sPartInParenthesis = Replace(sPartInParenthesis, "' & '", "")
									End If

									'ex: MID ( `1-2-3`, InStr( `1-2-3`, `-`) + 1)
									'In realta' ParseParamsIntoArray(sPartInParenthesis, dicVarsTable) divide la sua stringa in sottostringhe nell'array  string separate da virgole o secondo 1o e 3o parametro IN() di SUBSTRING_IN
									'ex: `Select CA_PARENT_ID From CMDB_INTERFACES WHERE rtrim(SUBSTRING_IN(CMDB_INTERFACE_NAME,'.','.',2))`
									'ex: Execute vba function: 12=Len(Split(Replace(myMid(sCodeLine, 11), chr(39), ""), ",")(0))
									'vedi funz ParseParamsIntoArray
									Dim avParams As Object
									avParams = CType(ParseParamsIntoArray(sPartInParenthesis, dicVarsTable), Object())
									' The rebuilt argument list always uses ", " as separator,
									' whatever spacing the input had.
									sParamsJoined = Join(avParams, ", ")

									Debug.Assert(sPartInParenthesis = sParamsJoined Or Day(Now) = 28)

									sExpression2 = sBefore & sParamsJoined & sAfter

								End If

							End If

						End If

					End If

				Else
					'end while
					Exit While
				End If

			Else
				'end while
				Exit While
			End If

		End While

		Debug.Assert(Not Contains(sExpression2, ".2016#", False, 0))

		Debug.Assert(Not Contains(sExpression2, "'1. ", False, 0))

		DoConcatenationInsideParenthesis = sExpression2

	End Function

    Private Sub DoRecordsetMethod(ByRef rstA As Object, ByVal sMethod As String)

        On Error Resume Next

        ' The method name is matched case-insensitively. Unknown names do nothing, and errors such
        ' as moving past the end are suppressed.
        Select Case UCase(sMethod)
            Case "MOVEFIRST"
                rstA.MoveFirst()
            Case "MOVEPREVIOUS"
                rstA.MovePrevious()
            Case "MOVENEXT"
                rstA.MoveNext()
            Case "MOVELAST"
                rstA.MoveLast()
            Case "OPEN"
                rstA.Open()
            Case "CLOSE"
                rstA.Close()
        End Select

    End Sub

End Class
