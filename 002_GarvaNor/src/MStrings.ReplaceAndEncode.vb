Imports System.Math
Imports GarvaNor.MNumbers
Imports Microsoft.VisualBasic.CallType
Imports Microsoft.VisualBasic.CompareMethod

Partial Public Module MStrings
	
	''' <summary>
	''' Returns True only when both the first and the last character are "#", so a lone "#" also
	''' counts because Left and Right see the same character; an empty string leaves the default
	''' False.
	''' </summary>
	Public Function IsInSharps(ByVal sString As String) As Boolean
		Dim sLeft As String
		Dim sRight As String
		
		sLeft = Left(sString, 1)
		sRight = Right(sString, 1)
		
		If sLeft = "#" And sRight = "#" Then
			IsInSharps = True
		End If
	End Function
	
	Public Function RemoveSharps(ByVal sString As String) As String
		Dim sLeft As String
		Dim sRight As String
		
		RemoveSharps = sString
		sLeft = Left(RemoveSharps, 1)
		sRight = Right(RemoveSharps, 1)
		' The length guard keeps a single "#" as it is; "#abc#" gives Mid(s, 2, 3) = "abc", and
		' "##" gives an empty string.
		If sLeft = sRight And sLeft = "#" And Len(RemoveSharps) > 1 Then
			RemoveSharps = Mid(RemoveSharps, 2, Len(RemoveSharps) - 2)
		End If
	End Function
	
	''' <summary>
	''' Strips repeated leading copies of sSubstr and trims after each one, so "- - x" with "-"
	''' becomes "- x" and then "x".
	''' </summary>
	Public Function RemoveAllStartSubstr(ByVal sString As String, ByVal sSubstr As String, Optional ByVal bMatchCase As Boolean = False) As String
		Dim lIndex As Integer
		RemoveAllStartSubstr = MyTrim(sString, "")
		If RemoveAllStartSubstr > "" Then
			' The 1000-pass cap bounds the loop; each pass removes one prefix copy or exits.
			For lIndex = 0 To 999
				If StartsWith(RemoveAllStartSubstr, sSubstr, bMatchCase) Then
					RemoveAllStartSubstr = Mid(RemoveAllStartSubstr, Len(sSubstr) + 1)
					RemoveAllStartSubstr = Trim(RemoveAllStartSubstr)
				Else
					Exit For
				End If
			Next 
		End If
		RemoveAllStartSubstr = MyTrim(RemoveAllStartSubstr, "")
	End Function
	
	''' <summary>
	''' When lLeftParenthesisIn is 0, the first sLeft is searched for, and GetClosingParenthesisIn
	''' supplies the matching close. For "f(a(b))", left 2 and right 7 give "a(b)", or "(a(b))" with
	''' bWithParenthesis.
	''' </summary>
	Public Function GetExpInParenthesis(ByVal sString As String, Optional ByVal lLeftParenthesisIn As Integer = 0, Optional ByVal bWithParenthesis As Boolean = False, Optional ByVal sLeft As String = "(", Optional ByVal sRight As String = ")") As String
		Dim lRightParethesisIn As Integer
		
		On Error Resume Next
		
		GetExpInParenthesis = ""
		If lLeftParenthesisIn = 0 Then
			lLeftParenthesisIn = InStr(sString, sLeft)
		End If
		lRightParethesisIn = GetClosingParenthesisIn(sString, lLeftParenthesisIn, sLeft, sRight)
		' If no close position beyond the opening one comes back, the result stays the empty
		' string set above.
		If lRightParethesisIn > lLeftParenthesisIn Then
			If bWithParenthesis Then
				GetExpInParenthesis = Mid(sString, lLeftParenthesisIn, (lRightParethesisIn - lLeftParenthesisIn) + 1)
			Else
				GetExpInParenthesis = Mid(sString, lLeftParenthesisIn + 1, (lRightParethesisIn - lLeftParenthesisIn) - 1)
			End If
		End If
	End Function
	
	''' <summary>
	''' Only text after the first sAfterSubstr is replaced; the marker and everything before it are
	''' kept. "a=a" with marker "=" and "a"→"b" splits into "a=" and "a", giving "a=b". Without the
	''' marker the input is returned as it is.
	''' </summary>
	Public Function ReplaceAfterSubstrs(ByVal sString As String, ByVal sFind As String, ByVal sReplaceWith As String, ByVal sAfterSubstr As String, Optional ByVal bMatchCase As Boolean = False) As String
		Dim lIndex As Integer
		Dim sLeft As String
		Dim sRight As String
		
		ReplaceAfterSubstrs = sString
		lIndex = InStr(1, ReplaceAfterSubstrs, sAfterSubstr, IIf(bMatchCase, vbBinaryCompare, vbTextCompare))
		If lIndex > 0 Then
			sLeft = Left(ReplaceAfterSubstrs, lIndex + Len(sAfterSubstr) - 1)
			sRight = Mid(ReplaceAfterSubstrs, lIndex + Len(sAfterSubstr))
			sRight = Replace(sRight, sFind, sReplaceWith, 1, - 1, IIf(bMatchCase, vbBinaryCompare, vbTextCompare))
			ReplaceAfterSubstrs = sLeft & sRight
		End If
	End Function
	
	''' <summary>
	''' For every sSubstr preceded by a space, the run of spaces before it is collapsed to exactly
	''' iMustBeSpaces. Trim on both halves also strips leading spaces of the whole text and trailing
	''' spaces after the match.
	''' </summary>
	Public Function CutSpacesBeforeSubstr(ByVal sText As String, ByVal sSubstr As String, Optional ByVal iMustBeSpaces As Integer = 1, Optional ByVal bMatchCase As Boolean = False) As String
		Dim lIndex As Integer
		Dim lSubstrPos As Integer
		Dim sLeft As String
		Dim sRight As String
		Dim sLast As String
		
		On Error Resume Next
		
		CutSpacesBeforeSubstr = sText
		For lIndex = 0 To 999
			lSubstrPos = InStr(lSubstrPos + 1, CutSpacesBeforeSubstr, sSubstr, IIf(bMatchCase, vbBinaryCompare, vbTextCompare))
			If lSubstrPos > 0 Then
				sLeft = Left(CutSpacesBeforeSubstr, lSubstrPos - 1)
				sRight = Mid(CutSpacesBeforeSubstr, lSubstrPos)
				sLast = Right(sLeft, 1)
				If sLast = " " Then
					CutSpacesBeforeSubstr = Trim(sLeft) & Space(iMustBeSpaces) & Trim(sRight)
					' The rebuilt string puts the substring at Len(Trim(sLeft)) + iMustBeSpaces +
					' 1, so the next InStr, starting one later, skips it. For "a   =b": position 5
					' becomes "a =b", position 3, and the next search starts at 4.
					lSubstrPos = Len(Trim(sLeft)) + 1 + iMustBeSpaces
				End If
			Else
				Exit For
			End If
		Next 
		
		' The check holds when the loop left through Exit For before its last passes.
		Debug.Assert(lIndex < 999)
		
	End Function
	
	''' <summary>
	''' Mirror of CutSpacesBeforeSubstr: the spaces right after each sSubstr are collapsed to
	''' iMustBeSpaces, and both halves are trimmed the same way.
	''' </summary>
	Public Function CutSpacesAfterSubstr(ByVal sText As String, ByVal sSubstr As String, Optional ByVal iMustBeSpaces As Integer = 1, Optional ByVal bMatchCase As Boolean = False) As String
		Dim lIndex As Integer
		Dim lSubstrPos As Integer
		Dim sLeft As String
		Dim sRight As String
		Dim sNext As String
		
		On Error Resume Next
		
		CutSpacesAfterSubstr = sText
		For lIndex = 0 To 999
			lSubstrPos = InStr(lSubstrPos + 1, CutSpacesAfterSubstr, sSubstr, IIf(bMatchCase, vbBinaryCompare, vbTextCompare))
			If lSubstrPos > 0 Then
				sLeft = Left(CutSpacesAfterSubstr, lSubstrPos + Len(sSubstr) - 1)
				sRight = Mid(CutSpacesAfterSubstr, lSubstrPos + Len(sSubstr))
				sNext = Left(sRight, 1)
				If sNext = " " Then
					CutSpacesAfterSubstr = Trim(sLeft) & Space(iMustBeSpaces) & Trim(sRight)
					' Moves the search position past this occurrence and its new spaces. "a=   b"
					' becomes "a= b", and the position becomes 4, where "b" now stands.
					lSubstrPos = Len(Trim(sLeft)) + 1 + iMustBeSpaces
				End If
			Else
				Exit For
			End If
		Next 
		
		Debug.Assert(lIndex < 999)
		
	End Function
	
	''' <summary>
	''' Returns the smallest start position of any of the given substrings, or 0 if none occurs. iLB
	''' is never assigned, so it is 0, matching the ParamArray lower bound. "a,b;c" with "," and ";"
	''' gives 2. An empty ParamArray has UBound -1, so the loop is skipped.
	''' </summary>
	Public Function GetNearestSubstrIn(ByVal sString As String, ByVal bMatchCase As Boolean, ParamArray a_sSubstrs() As String) As Integer
		Dim iLB As Integer
		Dim iUB As Integer
		Dim lIndex As Integer
		Dim lSubstrPos As Integer
		
		GetNearestSubstrIn = 0
		iUB = UBound(a_sSubstrs)
		For lIndex = iLB To iUB
			lSubstrPos = InStr(1, sString, a_sSubstrs(lIndex), IIf(bMatchCase, vbBinaryCompare, vbTextCompare))
			If lSubstrPos > 0 And (lSubstrPos < GetNearestSubstrIn Or GetNearestSubstrIn = 0) Then
				GetNearestSubstrIn = lSubstrPos
			End If
		Next 
	End Function
	
	''' <summary>
	''' Returns the largest last-occurrence position among the substrings; InStrRev with start -1
	''' searches from the end. "a,b;c" with "," and ";" gives 4.
	''' </summary>
	Public Function GetNearestSubstrInRev(ByVal sString As String, ByVal bMatchCase As Boolean, ParamArray a_sSubstrs() As String) As Integer
		Dim iLB As Integer
		Dim iUB As Integer
		Dim lIndex As Integer
		Dim lSubstrPos As Integer
		
		GetNearestSubstrInRev = 0
		iUB = UBound(a_sSubstrs)
		For lIndex = iLB To iUB
			lSubstrPos = InStrRev(sString, a_sSubstrs(lIndex), - 1, IIf(bMatchCase, vbBinaryCompare, vbTextCompare))
			If lSubstrPos > 0 And (lSubstrPos > GetNearestSubstrInRev Or GetNearestSubstrInRev = 0) Then
				GetNearestSubstrInRev = lSubstrPos
			End If
		Next 
	End Function
	
	''' <summary>
	''' Same as GetNearestSubstrIn but searching from lStart, with 0 treated as 1; positions are
	''' still counted from the start of sString.
	''' </summary>
	Public Function GetNearestSubstrInEx(ByVal sString As String, ByVal bMatchCase As Boolean, ByVal lStart As Integer, ParamArray a_sSubstrs() As String) As Integer
		Dim iLB As Integer
		Dim iUB As Integer
		Dim lIndex As Integer
		Dim lSubstrPos As Integer
		
		If lStart = 0 Then
			lStart = 1
		End If
		GetNearestSubstrInEx = 0
		iUB = UBound(a_sSubstrs)
		For lIndex = iLB To iUB
			lSubstrPos = InStr(lStart, sString, a_sSubstrs(lIndex), IIf(bMatchCase, vbBinaryCompare, vbTextCompare))
			If lSubstrPos > 0 And (lSubstrPos < GetNearestSubstrInEx Or GetNearestSubstrInEx = 0) Then
				GetNearestSubstrInEx = lSubstrPos
			End If
		Next 
	End Function
	
	''' <summary>
	''' Replaces each find string in turn with the same text. Later finds run on the output of
	''' earlier ones, so they can match text that an earlier replacement inserted. "a-b_c" with "-"
	''' and "_" replaced by " " gives "a b c".
	''' </summary>
	Public Function ReplaceAll(ByVal sString As String, ByVal sReplaceWith As String, ByVal bMatchCase As Boolean, ParamArray a_sFind() As String) As String
		Dim lIndex As Integer
		Dim lLB As Integer
		Dim lUB As Integer
		
		ReplaceAll = sString
		lUB = UBound(a_sFind)
		For lIndex = lLB To lUB
			ReplaceAll = Replace(ReplaceAll, a_sFind(lIndex), sReplaceWith, 1, - 1, IIf(bMatchCase, vbBinaryCompare, vbTextCompare))
		Next 
	End Function
	
	''' <summary>
	''' Replaces one occurrence per pass and rescans from the start, so text produced by a
	''' replacement can be matched again. "aaa" with "aa"→"a" goes "aa", then "a", whereas a single
	''' Replace call would give "aa". The default -1 means at most 32766 passes.
	''' </summary>
	Public Function ReplaceAllSubstr(ByVal sString As String, ByVal sSubstr As String, ByVal sReplaceWith As String, Optional ByVal bMatchCase As Boolean = False, Optional ByVal iTimes As Integer = - 1) As String
		Dim lIndex As Integer
		
		On Error Resume Next
		
		If iTimes = - 1 Then
			iTimes = 32766
		End If
		ReplaceAllSubstr = sString
		For lIndex = 1 To iTimes
			If InStr(1, ReplaceAllSubstr, sSubstr, IIf(bMatchCase, vbBinaryCompare, vbTextCompare)) > 0 Then
				ReplaceAllSubstr = Replace(ReplaceAllSubstr, sSubstr, sReplaceWith, 1, 1, IIf(bMatchCase, vbBinaryCompare, vbTextCompare))
			Else
				Exit For
			End If
		Next 
	End Function
	
	''' <summary>
	''' Empties every top-level parenthesised group, or removes it whole with bWithParenthesis. A
	''' depth counter finds the matching ")". "a(b(c))d" gives "a()d", or "ad".
	''' </summary>
	Public Function RemoveContentInParenthesis(ByVal sString As String, Optional ByVal bWithParenthesis As Boolean = False) As String
		Dim lIndex As Integer
		Dim lLeft As Integer
		Dim lRight As Integer
		Dim lIIndex As Integer
		Dim iBalanceParent As Integer
		Dim sLastParenthOn As String
		Dim sExp As String
		
		RemoveContentInParenthesis = sString
		For lIndex = 0 To 999
			lRight = 0
			' The first pass searches from 1. After a whole group is removed, the text that
			' followed it now sits at lLeft, so the search resumes there. When "()" is left in
			' place, it starts at lLeft + 2 to step past that pair.
			lLeft = InStr(If(lLeft = 0, 1, If(bWithParenthesis, lLeft, lLeft + 2)), RemoveContentInParenthesis, "(")
			If lLeft > 0 Then
				' The inner "(" raises the depth and ")" lowers it; only a ")" met at depth 0
				' closes the group.
				For lIIndex = lLeft + 1 To Len(RemoveContentInParenthesis) - 1
					sLastParenthOn = Mid(RemoveContentInParenthesis, lIIndex, 1)
					If sLastParenthOn = ")" And iBalanceParent = 0 Then
						lRight = lIIndex
						Exit For
					ElseIf sLastParenthOn = "(" Then 
						iBalanceParent = iBalanceParent + 1
					ElseIf sLastParenthOn = ")" Then 
						iBalanceParent = iBalanceParent - 1
					End If
				Next 
				' With no closing ")" found, the group is taken to run to the end of the string.
				If lRight = 0 Then
					lRight = Len(RemoveContentInParenthesis)
				End If
				sExp = Mid(RemoveContentInParenthesis, lLeft, lRight - lLeft + 1)
				Debug.Assert(sExp Like "(*)" Or Day(Now) = 20)
				If bWithParenthesis Then
					RemoveContentInParenthesis = Left(RemoveContentInParenthesis, lLeft - 1) & Mid(RemoveContentInParenthesis, lRight + 1)
				Else
					RemoveContentInParenthesis = Left(RemoveContentInParenthesis, lLeft) & Mid(RemoveContentInParenthesis, lRight)
				End If
			Else
				Exit For
			End If
		Next 
	End Function
	
	''' <summary>
	''' Scans the expression for identifier-like tokens and compares each with sField, ignoring
	''' case. Digits are appended only once a token has begun, so "2x" yields the token "x" and a
	''' bare number never forms a token. Empty inputs return False.
	''' </summary>
	Public Function ExpressionContainsField(ByVal sExp As String, ByVal sField As String) As Boolean
		Dim lIndex As Integer
		Dim sCharacter As String
		Dim bCharacterIsValid As Boolean
		Dim sTypedText As String
		Dim sAnswer As String
		
		On Error Resume Next
		
		If sExp = "" Or sField = "" Then
			Exit Function
		End If
		
		sAnswer = ""
		sTypedText = ""
		For lIndex = 1 To Len(sExp)
			sCharacter = ""
			bCharacterIsValid = False
			sCharacter = Mid(sExp, lIndex, 1)
			bCharacterIsValid = sCharacter Like "[A-z0-9_]"
			If bCharacterIsValid Then
				If IsNumeric(sCharacter) Then
					If sTypedText > "" Then
						sTypedText = sTypedText & sCharacter
					End If
				Else
					sTypedText = sTypedText & sCharacter
				End If
			Else
				If UCase(sTypedText) = UCase(sField) Then
					sAnswer = "1"
					Exit For
				End If
				sTypedText = ""
			End If
		Next 
		' The last token has no following separator, so it is compared here. In "a+Field1",
		' "Field1" is only checked at this point.
		If sAnswer = "" Then
			If UCase(sTypedText) = UCase(sField) Then
				sAnswer = "1"
			End If
		End If
		
		' The "1" or empty-string marker is turned into the Boolean result by CBoolPS.
		ExpressionContainsField = CBoolPS(sAnswer)
	End Function
	
	''' <summary>
	''' Splits sFields on sDelim and stops at the first field found in the expression. An empty
	''' entry, as from a trailing ";", is passed as "" and cannot match.
	''' </summary>
	Public Function ExpressionContainsAnyField(ByVal sExp As String, ByVal sFields As String, Optional ByVal sDelim As String = ";") As Boolean
		On Error Resume Next
		Dim a_sFields() As String
		
		a_sFields = Split(sFields, sDelim)
		Dim lIndex As Integer
		Dim sField As String
		For lIndex = 0 To UBound(a_sFields)
			sField = a_sFields(lIndex)
			If ExpressionContainsField(sExp, sField) Then
				ExpressionContainsAnyField = True
				Exit For
			End If
		Next 
	End Function
	
	''' <summary>
	''' Either delimiter alone is enough for True; the match is case-sensitive, and an empty string
	''' returns False.
	''' </summary>
	Public Function ContainsBrackets(ByVal sString As String, Optional ByVal sLeft As String = "[", Optional ByVal sRight As String = "]") As Boolean
		If sString = "" Then
			Exit Function
		End If
		If InStr(sString, sLeft, vbBinaryCompare) > 0 Then
			ContainsBrackets = True
		ElseIf InStr(sString, sRight, vbBinaryCompare) > 0 Then 
			ContainsBrackets = True
		End If
	End Function
	
	Public Function ContainsSpaces(ByVal sString As String) As Boolean
		ContainsSpaces = InStr(1, sString, " ", vbBinaryCompare) > 0
	End Function
	
	Public Function ContainsSharps(ByVal sString As String) As Boolean
		ContainsSharps = InStr(1, sString, "#", vbBinaryCompare) > 0
	End Function
	
	''' <summary>
	''' Same test as ContainsBrackets, with parentheses as the default delimiters.
	''' </summary>
	Public Function ContainsParenthesis(ByVal sString As String, Optional ByVal sLeft As String = "(", Optional ByVal sRight As String = ")") As Boolean
		If sString = "" Then
			Exit Function
		End If
		If InStr(sString, sLeft, vbBinaryCompare) > 0 Then
			ContainsParenthesis = True
		ElseIf InStr(sString, sRight, vbBinaryCompare) > 0 Then 
			ContainsParenthesis = True
		End If
	End Function
	
	Public Function ContainsAngles(ByVal sString As String, Optional ByVal sLeft As String = "<", Optional ByVal sRight As String = ">") As Boolean
		Dim lLeft As Integer
		Dim lRight As Integer
		
		On Error Resume Next
		
		If sString = "" Then
			Exit Function
		End If
		
		lLeft = InStr(sString, sLeft, vbBinaryCompare)
		lRight = InStr(sString, sRight, vbBinaryCompare)
		ContainsAngles = lLeft > 0 And lRight
	End Function
	
	''' <summary>
	''' Reads a value from a line shaped like "A|1~B|2".
	''' </summary>
	Public Function ReadAttribute(ByVal sLine As String, ByVal sAttributeName As String, Optional ByVal sRowDelim As String = "~", Optional ByVal sColDelim As String = "|") As String
		Dim sMain As String
		Dim sSearch As String
		
		On Error Resume Next
		
		' Prefixing the row delimiter lets the first attribute match "~Name|" like the others. It
		' also anchors the key at an attribute start, so "B" does not match inside "AB|". For
		' "A|1~B|2" and "B", the key "~B|" yields "2".
		sMain = sRowDelim & sLine
		sSearch = sRowDelim & sAttributeName & sColDelim
		ReadAttribute = AfterSubstr(sMain, sSearch, False, 1, False, False, 1, 0)
		If ReadAttribute > "" Then
			ReadAttribute = BeforeSubstr(ReadAttribute, sRowDelim, False, 1, True, True, False, 0)
		End If
	End Function
	
	''' <summary>
	''' Shifts each character code up by iOffset; codes over 255 wrap by subtracting 223. With 16,
	''' "A" (65) becomes "Q" (81) and code 240 becomes 256 - 223 = 33. Paired with Decode's wrap,
	''' codes 33 to 255 come back unchanged.
	''' </summary>
	Public Function Encode(ByVal sText As String, Optional ByVal iOffset As Integer = 16, Optional ByVal sAddPrefix As String = "") As String
		Dim lIndex As Integer
		Dim iAsc As Integer
		Dim sPasso As String
		
		On Error Resume Next
		
		Encode = ""
		For lIndex = 1 To Len(sText)
			sPasso = ""
			iAsc = 0
			sPasso = Mid(sText, lIndex, 1)
			iAsc = Asc(sPasso)
			iAsc = iAsc + iOffset
			If iAsc > 255 Then
				iAsc = iAsc - 223
			End If
			Encode = Encode & Chr(iAsc)
		Next 
		
		' The prefix is added once; if the encoded text already begins with it, no second copy is
		' added.
		If sAddPrefix > "" Then
			If Not StartsWith(Encode, sAddPrefix, False) Then
				Encode = sAddPrefix & Encode
			End If
		End If
	End Function
	
	''' <summary>
	''' Inverse of Encode: subtracts iOffset and adds 223 back to results of 32 or less. "Q" (81)
	''' gives 65 "A", and 33 gives 17, which becomes 240.
	''' </summary>
	Public Function Decode(ByVal sCode As String, Optional ByVal iOffset As Integer = 16) As String
		Dim lIndex As Integer
		Dim iAsc As Integer
		Dim sPasso As String
		
		On Error Resume Next
		
		Debug.Assert(sCode <> "MsSqlPassword")
		
		For lIndex = 1 To Len(sCode)
			sPasso = ""
			iAsc = 0
			sPasso = Mid(sCode, lIndex, 1)
			iAsc = Asc(sPasso)
			iAsc = iAsc - iOffset
			If iAsc <= 32 Then
				iAsc = iAsc + 223
			End If
			Decode = Decode & Chr(iAsc)
		Next 
	End Function
	
	''' <summary>
	''' The prefix may sit at the start or at the end; the start is checked first. Text carrying the
	''' prefix at neither end is returned as plain, without decoding.
	''' </summary>
	Public Function DecodeWithPrefix(ByVal sCode As String, ByVal sPrefix As String, Optional ByVal iOffset As Integer = 16) As String
		On Error Resume Next
		
		If StartsWith(sCode, sPrefix, False) Then
			DecodeWithPrefix = RemoveStartSubstr(sCode, sPrefix, False, False)
			DecodeWithPrefix = Decode(DecodeWithPrefix, iOffset)
		ElseIf EndsWith(sCode, sPrefix, False) Then 
			DecodeWithPrefix = RemoveEndSubstr(sCode, sPrefix)
			DecodeWithPrefix = Decode(DecodeWithPrefix, iOffset)
		Else
			DecodeWithPrefix = sCode
		End If
	End Function
	
	''' <summary>
	''' Wraps the text as stub "|$" text "~%" tail, with random stub and tail, then lowers each
	''' character by a position-dependent amount. One of three shift patterns is chosen by a random
	''' digit 0 to 9.
	''' </summary>
	Public Function EncodeEx(ByVal sText As String) As String
		Dim lIndex As Integer
		Dim iAsc As Integer
		Dim iShift As Integer
		Dim lStart As Integer
		Dim lEnd As Integer
		Dim sStub As String
		Dim sBase62 As String
		Dim sCorrectExp As String
		Dim lCorrectExp As Integer
		
		On Error Resume Next
		
		EncodeEx = sText
		lStart = fNoMoreLess(CInt(Len(sText) * 0.2), 6, 12)
		lEnd = fNoMoreLess(CInt(Len(sText) * 0.3), 9, 33)
		sStub = GetRandomString(lStart, lEnd, True, True, False)
		sBase62 = GetRandomString(lStart, lEnd, True, True, False)
		sCorrectExp = Int(10 * Rnd() + 0)
		EncodeEx = sStub & "|" & "$" & sText & "~" & "%" & sBase62
		' Digits 0-2 select pattern 1, 3-5 pattern 2 and 6-9 pattern 3; DecodeEx maps the digit
		' the same way.
		If Val(sCorrectExp) < 3 Then
			lCorrectExp = 1
		ElseIf Val(sCorrectExp) < 6 Then 
			lCorrectExp = 2
		Else
			lCorrectExp = 3
		End If
		iShift = - 5
		For lIndex = 1 To Len(EncodeEx)
			sStub = Mid(EncodeEx, lIndex, 1)
			iAsc = Asc(sStub)
			' Pattern 1 cycles -4, -3, -2, -1, 0 from the first character. So with it, a "K" (75)
			' in position 1 becomes "G" (71).
			If lCorrectExp = 1 Then
				iShift = iShift + 1
				If iShift > 0 Then
					iShift = - 4
				End If
			ElseIf lCorrectExp = 2 Then 
				iShift = iShift + 2
				If iShift > 0 Then
					iShift = - 4
				End If
			Else
				If Val(Right(lIndex, 1)) < 3 Then
					iShift = - 4
				ElseIf Val(Right(lIndex, 1)) < 6 Then 
					iShift = - 1
				ElseIf Val(Right(lIndex, 1)) < 8 Then 
					iShift = - 2
				Else
					iShift = - 3
				End If
			End If
			' The Mid statement overwrites one character in place, so the length and later
			' positions stay fixed for the shift sequence.
			Mid(EncodeEx, lIndex, 1) = Chr(iAsc + iShift)
		Next 
		' The pattern digit is appended after shifting, so DecodeEx can read it unshifted from the
		' last character.
		EncodeEx = EncodeEx & sCorrectExp
		Debug.Assert(EncodeEx > "")
	End Function
	
	Public Function DecodeEx(ByVal sCode As String) As String
		Dim lIndex As Integer
		Dim iAsc As Integer
		Dim iShift As Integer
		Dim lPos1 As Integer
		Dim lPos2 As Integer
		Dim sStub As String
		Dim sCorrectExp As String
		Dim lCorrectExp As Integer
		
		On Error Resume Next
		
		If sCode = "" Then
			DecodeEx = ""
			Exit Function
		End If
		
		' The last character is the unshifted pattern digit. The loop below shifts it too, but it
		' lies after "~%" and is cut off with the tail.
		sCorrectExp = Right(sCode, 1)
		If Val(sCorrectExp) < 3 Then
			lCorrectExp = 1
		ElseIf Val(sCorrectExp) < 6 Then 
			lCorrectExp = 2
		Else
			lCorrectExp = 3
		End If
		iShift = - 5
		For lIndex = 1 To Len(sCode)
			sStub = Mid(sCode, lIndex, 1)
			iAsc = Asc(sStub)
			If lCorrectExp = 1 Then
				iShift = iShift + 1
				If iShift > 0 Then
					iShift = - 4
				End If
			ElseIf lCorrectExp = 2 Then 
				iShift = iShift + 2
				If iShift > 0 Then
					iShift = - 4
				End If
			Else
				If Val(Right(lIndex, 1)) < 3 Then
					iShift = - 4
				ElseIf Val(Right(lIndex, 1)) < 6 Then 
					iShift = - 1
				ElseIf Val(Right(lIndex, 1)) < 8 Then 
					iShift = - 2
				Else
					iShift = - 3
				End If
			End If
			' Adding back the same shift at each position restores the text, because both loops
			' rebuild an identical shift sequence from the digit.
			Mid(sCode, lIndex, 1) = Chr(iAsc - iShift)
		Next 
		
		' The first "|$" and the last "~%" bound the text, so these markers can occur inside the
		' original text as well. A missing marker means the input was not produced this way, and
		' the result is "".
		lPos1 = InStr(sCode, "|" & "$")
		If lPos1 > 0 Then
			sCode = Mid(sCode, lPos1 + 2)
		Else
			DecodeEx = ""
			Exit Function
		End If
		lPos2 = InStrRev(sCode, "~" & "%")
		If lPos2 > 0 Then
			sCode = Left(sCode, lPos2 - 1)
		Else
			DecodeEx = ""
			Exit Function
		End If
		DecodeEx = sCode
		Debug.Assert(sCode > "")
	End Function
	
	''' <summary>
	''' Writes each character as its code plus iOffset in three decimal digits. "A" becomes 81, then
	''' "081". Only one zero is prefixed, so sums below 10 would give two digits; the default offset
	''' keeps them at 16 or more.
	''' </summary>
	Public Function EncodeMirror(ByVal sText As String, Optional ByVal iOffset As Integer = 16, Optional ByVal sAddPrefix As String = "") As String
		Dim lIndex As Integer
		Dim iAsc As Integer
		Dim sPasso As String
		Dim sPrato As String
		
		On Error Resume Next
		
		EncodeMirror = ""
		For lIndex = 1 To Len(sText)
			sPasso = ""
			iAsc = 0
			sPasso = Mid(sText, lIndex, 1)
			iAsc = Asc(sPasso)
			iAsc = iAsc + iOffset
			sPrato = Right("0" & CStr(iAsc), 3)
			EncodeMirror = EncodeMirror & sPrato
		Next 
		
		If sAddPrefix > "" Then
			If Not StartsWith(EncodeMirror, sAddPrefix, False) Then
				EncodeMirror = sAddPrefix & EncodeMirror
			End If
		End If
	End Function
	
	''' <summary>
	''' Reads the code in three-digit groups and subtracts iOffset: "081" gives 81 - 16 = 65, "A". A
	''' prefix added by EncodeMirror must be removed before calling, since every group is read as a
	''' number.
	''' </summary>
	Public Function DecodeMirror(ByVal sCode As String, Optional ByVal iOffset As Integer = 16) As String
		Dim lIndex As Integer
		Dim iAsc As Integer
		Dim sPasso As String
		
		On Error Resume Next
		
		DecodeMirror = ""
		For lIndex = 1 To Len(sCode) Step 3
			sPasso = Mid(sCode, lIndex, 3)
			sPasso = RemoveStartSubstr(sPasso, "0", False, False)
			iAsc = CInt(sPasso)
			iAsc = iAsc - iOffset
			sPasso = Chr(iAsc)
			DecodeMirror = DecodeMirror & sPasso
		Next 
	End Function
	
	''' <summary>
	''' Removes one trailing copy of sEndSubstr, comparing through UCase unless bMatchCase is set,
	''' then trims by default. "Name.txt" with ".TXT" gives "Name". An empty sEndSubstr matches but
	''' cuts nothing.
	''' </summary>
	Public Function RemoveEndSubstr(ByVal sString As String, ByVal sEndSubstr As String, Optional ByVal bMatchCase As Boolean = False, Optional ByVal bDoTrim As Boolean = True) As String
		Dim sRight As String
		Dim sCompare As String
		
		RemoveEndSubstr = sString
		sRight = Right(RemoveEndSubstr, Len(sEndSubstr))
		If Not (bMatchCase) Then
			sRight = UCase(sRight)
			sCompare = UCase(sEndSubstr)
		Else
			sCompare = sEndSubstr
		End If
		If sRight = sCompare Then
			RemoveEndSubstr = Left(RemoveEndSubstr, Len(RemoveEndSubstr) - Len(sCompare))
		End If
		If bDoTrim Then
			RemoveEndSubstr = Trim(RemoveEndSubstr)
		End If
	End Function

End Module
