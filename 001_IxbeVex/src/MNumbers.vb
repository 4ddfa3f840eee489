' Converts loosely formatted values into typed ones: DBNull, Nothing, numbers written with either
' decimal separator, dates in several text layouts, and English or Russian yes/no words. It also
' compares two such values under a textual operator. CompareTwoValues is the central path: it
' normalises both sides according to the field type, using date keywords, global constants,
' numbers and Boolean words, and then hands them to the private DoCompare, which turns the
' operator name into a late-bound VB comparison or Like match. MyCDbl, MyCDate and CBoolPS are the
' converters that the comparison and most other helpers lean on. Many functions run under On Error
' Resume Next, so a failing statement is skipped and the result is left at its default instead of
' raising. Number parsing depends on the current culture through IsNumeric, CDbl and
' GetDecimalSep.
Imports System.Globalization
Imports System.Threading
Imports System.Web

Public Module MNumbers
	''' <summary>
	''' Returns oIfNullValue for DBNull or Nothing, and otherwise the value's string form. With
	''' bAbsBoolean the strings "False" and "True" become "" and "1", so a Boolean True gives "1".
	''' </summary>
	Public Function GetValid(ByVal oValue As Object, Optional ByVal oIfNullValue As Object = "", Optional bAbsBoolean As Boolean = False) As String
		If IsDBNull(oValue) = True Then
			GetValid = CObj(oIfNullValue)
		ElseIf oValue Is Nothing Then
			GetValid = CObj(oIfNullValue)
		Else
			GetValid = CObj(oValue)
			If bAbsBoolean = True Then
				If GetValid = "False" Then
					GetValid = ""
				ElseIf GetValid = "True" Then
					GetValid = "1"
				End If
			End If
		End If
	End Function
	''' <summary>
	''' Same checks as GetValid, but the value keeps its own type unless the True/False mapping
	''' replaces it.
	''' </summary>
	Public Function GetValid2(ByVal oValue As Object, Optional ByVal oIfNullValue As Object = "", Optional bAbsBoolean As Boolean = False) As Object
		If IsDBNull(oValue) = True Then
			GetValid2 = oIfNullValue
		ElseIf oValue Is Nothing Then
			GetValid2 = oIfNullValue
		Else
			GetValid2 = oValue
			If bAbsBoolean = True Then
				If GetValid2 = CObj("False") Then
					GetValid2 = ""
				ElseIf GetValid2 = CObj("True") Then
					GetValid2 = "1"
				End If
			End If
		End If
	End Function
	''' <summary>
	''' Returns oRetValue when both arguments are Nothing or when their string forms match, and
	''' oValue otherwise. With the defaults, Coalesce(Nothing) gives "", and Coalesce(5, "5", 0)
	''' gives 0 because both sides print as "5".
	''' </summary>
	Public Function Coalesce(ByVal oValue As Object, Optional ByVal oEvalValue As Object = Nothing, Optional ByVal oRetValue As Object = "") As Object
		' A single Nothing never equals the other value, so oValue is returned.
		If oValue Is Nothing And oEvalValue Is Nothing Then
			Return oRetValue
		Else
			If oValue IsNot Nothing AndAlso oEvalValue IsNot Nothing AndAlso oValue.ToString = oEvalValue.ToString Then
				Return oRetValue
			Else
				Return oValue
			End If
		End If
	End Function
	''' <summary>
	''' Both bounds are exclusive. With the defaults 0 and 1 no Integer lies between them, so
	''' MoreAndLess(5) is False, while MoreAndLess(5, 1, 10) is True.
	''' </summary>
	Public Function MoreAndLess(ByVal lValue As Integer, Optional ByVal lMoreThan As Integer = 0, Optional ByVal lLessThan As Double = 1) As Boolean
		MoreAndLess = (lValue > lMoreThan And lValue < lLessThan)
	End Function
	''' <summary>
	''' Scans the arguments with late-bound &gt; and keeps the first of any equal maxima. At least
	''' one argument is required, because a_vVals(0) is read before the loop.
	''' </summary>
	Public Function GetMax(ParamArray a_vVals() As Object) As Object
		Dim lCnt1 As Integer, vRet As Object
		vRet = a_vVals(0)
		For lCnt1 = 0 To UBound(a_vVals)
			If a_vVals(lCnt1) > vRet Then
				vRet = a_vVals(lCnt1)
			End If
		Next
		GetMax = vRet
	End Function
	''' <summary>
	''' Mirror of GetMax using &lt;, again requiring at least one argument.
	''' </summary>
	Public Function GetMin(ParamArray a_vVals() As Object) As Object
		Dim lCnt1 As Integer, vRet As Object
		vRet = a_vVals(0)
		For lCnt1 = 0 To UBound(a_vVals)
			If a_vVals(lCnt1) < vRet Then
				vRet = a_vVals(lCnt1)
			End If
		Next
		GetMin = vRet
	End Function
	''' <summary>
	''' The first loop seeds the result with the first positive argument, and the second loop lowers
	''' it to the smallest positive one, so ("0", "7", "3") gives 3. If no argument is positive the
	''' result is 0. The string arguments are compared with numbers by late conversion, so a
	''' non-numeric argument raises.
	''' </summary>
	Public Function GetMinAndNotZero(ParamArray a_iVals() As String) As Integer
		Dim lCnt1 As Integer, lRet As Integer
		For lCnt1 = 0 To UBound(a_iVals)
			If a_iVals(lCnt1) > 0 Then
				lRet = CInt(a_iVals(lCnt1))
				Exit For
			End If
		Next
		For lCnt1 = 0 To UBound(a_iVals)
			If a_iVals(lCnt1) < lRet And a_iVals(lCnt1) > 0 Then
				lRet = CInt(a_iVals(lCnt1))
			End If
		Next
		GetMinAndNotZero = lRet
	End Function
	''' <summary>
	''' Tries the text as it is, then with "." and "," swapped, and only then rewrites both to the
	''' current culture's separator. Every error is swallowed, so unparsable input returns 0 rather than
	''' throwing.
	''' </summary>
	Public Function MyCDbl(ByVal vNumber As Object, Optional ByRef sDecimalSep_out As String = "") As Double
		On Error Resume Next
		Dim sVal As String
		' The separator is written to the out-parameter before any parsing, so callers get it even
		' when the text fails to parse.
		sDecimalSep_out = ""
		sDecimalSep_out = GetDecimalSep()
		sVal = CStr(vNumber)
		sVal = Trim(sVal)
		If sVal > "" Then
			' Text longer than 21 characters is cut to its first 20 characters before being
			' cleaned.
			If Len(sVal) > 21 Then
				Debug.Assert(Day(Now) = 31) 'Happend 2008.08.31
				sVal = Left(sVal, 20)
				sVal = RemoveNonNumbers(sVal, ".", ",", "", "", "", "")
			End If
			sVal = RemoveStartSubstr(sVal, "'")
			sVal = RemoveAllEndNonNumbers(sVal)
			sVal = BeforePattern(sVal, " [!0-9]?", True)
			If IsNumeric(sVal) Then
				Debug.Assert(True)
			ElseIf IsNumeric(Replace(sVal, ".", ",")) Then
				sVal = Replace(sVal, ".", ",")
			ElseIf IsNumeric(Replace(sVal, ",", ".")) Then
				sVal = Replace(sVal, ",", ".")
			Else
				' Last resort: every comma and dot becomes the culture's separator. If more than
				' one separator is left, the text goes through BeforeSubstrEx with a count of 2
				' before the final numeric check.
				sVal = RemoveSpaces(sVal)
				sVal = Replace(Replace(sVal, ",", sDecimalSep_out), ".", sDecimalSep_out)
				If SubstringCount(sVal, sDecimalSep_out) > 1 Then
					sVal = BeforeSubstrEx(sVal, sDecimalSep_out, True, 2)
				End If
				If IsNumeric(sVal) = False Then
					Debug.Assert(sVal = "" Or Day(Now) = 23) 'Случилось 2008.08.23
					' A time such as "12:30:00" exits here with the default result 0 instead of
					' being read by Val.
					If sVal Like "##:##:##" Then Exit Function 'В этих случаях не нужно
					' Val reads only the leading number, so "12abc" gives 12. Its Double goes back
					' into the String sVal in the current culture's format.
					sVal = Val(sVal)
				End If
			End If
		End If
		' Empty text leaves the result at 0. A CDbl failure is skipped by On Error, which also
		' leaves 0.
		If sVal > "" Then MyCDbl = CDbl(sVal)
	End Function
	''' <summary>
	''' Text containing a comma or dot is first passed through BeforeNearestPattern with both
	''' separators. Numeric text is then cut to 9 characters, which keeps it below the Integer
	''' maximum. Val produces the result, so non-numeric text gives whatever number Val finds at its
	''' start, and 0 if there is none.
	''' </summary>
	Public Function MyCLng(ByVal sNumber As String) As Integer
		Dim sNumbers As String
		sNumbers = MyReplaceSpaces(sNumber)
		If sNumbers > "" Then
			If sNumbers Like "*,*" Or sNumbers Like "*.*" Then sNumbers = BeforeNearestPattern(sNumbers, True, ",", ".")
			If IsNumeric(sNumbers) Then sNumbers = Left(sNumbers, 9)
		End If
		MyCLng = Val(sNumbers)
	End Function
	''' <summary>
	''' Same steps as MyCLng.
	''' </summary>
	Public Function MyCInt(ByVal sNumber As String) As Integer
		Dim sNumbers As String
		sNumbers = MyReplaceSpaces(sNumber)
		If sNumbers > "" Then
			If sNumbers Like "*,*" Or sNumbers Like "*.*" Then sNumbers = BeforeNearestPattern(sNumbers, True, ",", ".")
			If IsNumeric(sNumbers) Then sNumbers = Left(sNumbers, 9)
		End If
		MyCInt = Val(sNumbers)
	End Function
	''' <summary>
	''' With lFieldType 0 the type is guessed from the text. A dotted number that the culture
	''' rejects has its dots swapped for commas. Text with a separator becomes a Double through
	''' MyCDbl, whole numbers become Long, and values too large stay as the original string. A
	''' non-zero lFieldType chooses Double or Long from the field-type helpers instead. Non-numeric
	''' text, or a failing CLng, leaves Nothing.
	''' </summary>
	Public Function MyCNumeric(ByVal sNumber As String, Optional ByVal lFieldType As Integer = 0) As Object
		'Можно вместо Long вызывать MyCLng
		On Error Resume Next
		Dim vRetVal As Object = Nothing
		If lFieldType = 0 Then
			If Not IsNumeric(sNumber) And sNumber Like "*#.#*" Then sNumber = Replace(sNumber, ".", ",")
			If IsNumeric(sNumber) Then
				If ContainsAny(sNumber, True, ",", ".") Then 'Содержит дробную часть
					vRetVal = MyCDbl(sNumber)
				ElseIf Val(sNumber) < 2147467259 Then
					vRetVal = CLng(sNumber)
				Else
					vRetVal = sNumber  'The value is too big for type Long
				End If
			End If
		Else
			Debug.Assert(NumericFieldType(lFieldType))
			If FractionalNumericFieldType(CStr(lFieldType)) Then
				vRetVal = MyCDbl(sNumber)
			Else
				vRetVal = CLng(sNumber)
			End If
		End If
		Return vRetVal
	End Function
	''' <summary>
	''' Tries the text layouts in a fixed order, and the first one that matches wins. The order is:
	''' month-name layouts, day then month name, whatever IsDate accepts, fixed digit forms, and
	''' finally Date.Parse. Any statement that raises is skipped, so an unparsable value comes back
	''' as the default Date.
	''' </summary>
	Public Function MyCDate(ByVal oDate As Object) As Date
		On Error Resume Next
		Dim sTime As String, sMonth As String, lDay As Integer, lMonth As Integer, lYear As Integer, sDate As String
		Dim sYear As String
		' On Nothing, ToString raises and the statement is skipped, so sDate stays empty and the
		' default Date is returned.
		sDate = oDate.ToString
		If sDate > "" Then
			If IsInQuotes(sDate) = True Then sDate = RemoveQuotes(sDate)
			' Commas become spaces, and one pass collapses double spaces, so "Mar 5, 2020" becomes
			' "Mar 5 2020" for the patterns below.
			If ContainsComma(sDate) Then
				sDate = Replace(sDate, ",", " ")
				sDate = Replace(sDate, "  ", " ")
			End If
			' A leading capitalised two-letter word and its space are dropped from longer text, so
			' "Mo 05 Mar 2020" becomes "05 Mar 2020".
			If sDate Like "[A-Z][A-z] *" And Len(sDate) >= 10 Then sDate = Mid(sDate, 4)
			' A three-character month name, a day and a four-digit year, as in "Mar 5 2020". The
			' month comes from GetMonthNumberByName, the day from Val on the part after the first
			' space, and the year from the last four characters.
			If LikesAny(sDate, False, "[!0-9]?? # ####", "[!0-9]?? ## ####") Then
				sMonth = BeforeSpace(sDate)
				lMonth = GetMonthNumberByName(sMonth)
				sTime = AfterAndBeforeSubstr(sDate, " ", " ")
				lDay = Val(sTime)
				lYear = Right(sDate, 4)
				MyCDate = DateSerial(lYear, lMonth, lDay)
			ElseIf LikesAny(sDate, False, "[!0-9]* # ####", "[!0-9]* ## ####") Then
				Dim Pos As Integer : Pos = InStr(sDate, " ")
				sMonth = Left(sDate, Pos - 1)
				sTime = Trim(Mid(sDate, Pos + 1))
				sTime = BeforeSpace(sTime)
				lDay = Val(sTime)
				lMonth = GetMonthNumberByName(sMonth)
				lYear = Right(sDate, 4)
				MyCDate = DateSerial(lYear, lMonth, lDay)
			ElseIf LikesAny(sDate, False, "[!0-9]?? # ##", "[!0-9]?? ## ##") Then
				sMonth = BeforeSpace(sDate)
				lMonth = GetMonthNumberByName(sMonth)
				sTime = AfterAndBeforeSubstr(sDate, " ", " ")
				lDay = Val(BeforeSpace(sTime))
				sYear = Right(sDate, 2)
				lYear = Val(sYear)
				MyCDate = DateSerial(lYear, lMonth, lDay)
			ElseIf sDate Like "# ??? ####" Or sDate Like "## ??? ####" Then
				lDay = CInt(BeforeSpace(sDate))
				sMonth = AfterAndBeforeSubstr(sDate, " ", " ")
				lMonth = GetMonthNumberByName(sMonth)
				lYear = Right(sDate, 4)
				MyCDate = DateSerial(lYear, lMonth, lDay)
			ElseIf sDate Like "# [A-z]*[A-z] ####" Or sDate Like "## [A-z]*[A-z] ####" Then
				lDay = CInt(BeforeSpace(sDate))
				sMonth = AfterAndBeforeSubstr(sDate, " ", " ")
				lMonth = GetMonthNumberByName(sMonth)
				lYear = Right(sDate, 4)
				MyCDate = DateSerial(lYear, lMonth, lDay)
			ElseIf IsDate(sDate) Then
				MyCDate = CDate(sDate)
			ElseIf sDate Like "[#]####-##-##[#]" Then
				MyCDate = DateSerial(CInt(Mid(sDate, 2, 4)), CInt(Mid(sDate, 7, 2)), CInt(Mid(sDate, 10, 2)))
			ElseIf sDate Like "####/##/##" Then
				MyCDate = DateSerial(CInt(Left(sDate, 4)), CInt(Mid(sDate, 6, 2)), CInt(Mid(sDate, 9, 2)))
			ElseIf sDate Like "##:##:##" Then
				MyCDate = TimeSerial(CInt(Left(sDate, 2)), CInt(Mid(sDate, 4, 2)), CInt(Mid(sDate, 7, 2)))
			ElseIf sDate Like "######" Then
				MyCDate = DateSerial("20" & Left(sDate, 2), CInt(Mid(sDate, 3, 2)), CInt(Mid(sDate, 5, 2)))
			ElseIf sDate Like "[0-2]#######" Then
				MyCDate = DateSerial(CInt(Left(sDate, 4)), CInt(Mid(sDate, 5, 2)), CInt(Mid(sDate, 7, 2)))
			Else
				Debug.Assert(True)
				' The final attempt. A parse failure is skipped and the default Date is returned.
				MyCDate = Date.Parse(sDate)
			End If
		End If
	End Function
	''' <summary>
	''' Maps "0", "1", "-1" and English or Russian yes/no and on/off words to Boolean, in any case.
	''' Any other text goes through Val, so "5" is True and "abc" is False. Empty text, DBNull and
	''' Nothing all give False.
	''' </summary>
	Public Function CBoolPS(ByVal vNumberOrExp As Object) As Boolean
		On Error Resume Next
		Dim vExp As String
		vExp = UCase(GetValid(vNumberOrExp))
		If vExp > "" Then
			If vExp = "FALSE" Or vExp = "0" Or vExp = "НЕТ" Or vExp = "NO" Or vExp = "OFF" Then
				CBoolPS = False
			ElseIf vExp = "TRUE" Or vExp = "-1" Or vExp = "1" Or vExp = "ДА" Or vExp = "YES" Or vExp = "ON" Then
				CBoolPS = True
			Else
				CBoolPS = Val(vExp)
			End If
		Else
			CBoolPS = False
		End If
	End Function
	Public Function MyCBool(ByVal vNumberOrExp As Object) As Boolean
		On Error Resume Next
		MyCBool = CBoolPS(vNumberOrExp)
	End Function
	''' <summary>
	''' Nothing gives 0, and "TRUE" or "FALSE" in any case give 1 or 0. Anything else becomes the
	''' absolute value of CInt(Val(...)). For example, "-3.7" gives Val -3.7, which CInt rounds to
	''' -4, so the result is 4.
	''' </summary>
	Public Function MyAbs(ByVal vNumberOrExp As Object) As Integer
		If vNumberOrExp Is Nothing Then
			MyAbs = 0
		ElseIf UCase(vNumberOrExp) = "TRUE" Then
			MyAbs = 1
		ElseIf UCase(vNumberOrExp) = "FALSE" Then
			MyAbs = 0
		Else
			MyAbs = Math.Abs(CInt(Val(vNumberOrExp)))
		End If
	End Function
	Public Function GetDecimalSep() As String
		' This reads the currency separator of the current culture, which IsNumeric and CDbl parse
		' with.
		GetDecimalSep = CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator
	End Function
	Public Function GetCultureName() As String
		GetCultureName = Thread.CurrentThread.CurrentCulture.Name
	End Function
	''' <summary>
	''' Compares only year, month and day, so two times on the same day are equal.
	''' </summary>
	Public Function DatesEqual(ByVal dtDate1 As Date, ByVal dtDate2 As Date) As Boolean
		DatesEqual = False
		If Year(dtDate1) = Year(dtDate2) AndAlso Month(dtDate1) = Month(dtDate2) AndAlso Day(dtDate1) = Day(dtDate2) Then
			DatesEqual = True
		End If
	End Function
	''' <summary>
	''' Splits the text on sDivider, strips parentheses from every part, converts each part with
	''' MyCDbl and adds them, so "(4) 5 1" gives 10. Empty input gives 0, and empty parts from
	''' doubled dividers add 0.
	''' </summary>
	Public Function SumOfNumbersInString(ByVal sString As String, Optional ByVal sDivider As String = " ", Optional ByVal bRemoveBrackets As Boolean = True) As Double
		Dim ssVals() As String, lCnt As Integer, nSum As Double
		If sString = "" Then Exit Function
		ssVals = Split(sString, sDivider)
		For lCnt = 0 To UBound(ssVals)
			ssVals(lCnt) = Replace(Replace(ssVals(lCnt), "(", ""), ")", "")
			' The Double is stored back into the String array, formatted by the current culture,
			' and CDbl reads it again below.
			ssVals(lCnt) = MyCDbl(ssVals(lCnt))
			If Not IsNumeric(ssVals(lCnt)) Then
				Debug.Assert(False)
				ssVals(lCnt) = Val(ssVals(lCnt))
			End If
			nSum += CDbl(ssVals(lCnt))
		Next
		SumOfNumbersInString = nSum
	End Function
	''' <summary>
	''' Gives the percentage distance of lNumber2 from lNumber1, rounded to Integer, so (200, 250)
	''' gives |125 − 100| = 25. When lNumber1 is 0 the division yields infinity, and its conversion
	''' to Integer raises.
	''' </summary>
	Public Function CompareTwoNumbers(ByVal lNumber1 As Integer, ByVal lNumber2 As Integer) As Integer
		CompareTwoNumbers = Math.Abs((lNumber2 * 100 / lNumber1 - 100))
	End Function
	''' <summary>
	''' Evaluates vValue1 sOp vValue2 after normalising both sides. Several rules run first: an
	''' empty operator is True, NULL against empty text is True, and with bConsiderSemicolon a list
	''' in vValue2 is split and compared item by item. After that, dates, relative date words,
	''' global constants, numbers and Boolean words are converted according to sFieldType, and
	''' DoCompare decides. Errors are skipped, so a failure typically leaves the result False.
	''' </summary>
	Public Function CompareTwoValues(ByVal vValue1 As Object, ByVal vValue2 As Object, Optional ByVal sOp As String = "=", Optional ByVal sFieldType As String = "", Optional ByVal bConsiderSemicolon As Boolean = False, Optional ByRef CDB As Object = Nothing) As Boolean
		'Случилось 2017.08.12
		On Error Resume Next
		Dim ssVals() As String, bvVals() As Boolean, lCnt As Integer, bVal1 As Boolean, bVal2 As Boolean, sRetType As String
		Dim lPattern As Integer, vRetVal As Object, sTable As String, sField As String
		Dim dt As Date, lDay As Integer, sBefore As String, sAfter As String
		sRetType = "" : sTable = "" : sField = ""
		' An empty operator matches any pair of values.
		If sOp = "" Then
			Debug.Assert(vValue2 = "" Or Day(Now) = 0)
			CompareTwoValues = True
			Exit Function
		End If
		Dim sTypeName1 As String = TypeName(vValue1)
		Dim sTypeName2 As String = TypeName(vValue2)
		If Not IsDBNull(vValue1) Then
			If Not IsDBNull(vValue2) Then
				' NULL on one side against empty text or two apostrophes on the other gives True,
				' whatever sOp is.
				If CStr(vValue1) = "NULL" And (CStr(vValue2) = "" Or CStr(vValue2) = "''") Then bVal1 = True : GoTo LeaveSub
				If CStr(vValue2) = "NULL" And (CStr(vValue1) = "" Or CStr(vValue1) = "''") Then bVal1 = True : GoTo LeaveSub
			End If
		End If
		' The recursive call leaves out bConsiderSemicolon, so parts are not split again. The
		' listed positive operators OR the part results, and any other operator ANDs them. So "="
		' with "a;b" is True if vValue1 equals either part, and "<>" is True only if it differs
		' from both.
		If bConsiderSemicolon = True Then
			If CStr(vValue2) Like "*;*" Then
				ssVals = Split(CStr(vValue2), ";")
				ReDim bvVals(UBound(ssVals))
				For lCnt = 0 To UBound(ssVals)
					bvVals(lCnt) = CompareTwoValues(vValue1, ssVals(lCnt), sOp, sFieldType)
					If lCnt = 0 Then
						bVal1 = bvVals(lCnt)
					Else
						Select Case Trim(sOp)
							Case "=", "Contains", "Starts with", "Ends with", "Содержит", "Начинается с", "Кончается на", "LIKE"
								bVal1 = bVal1 Or bvVals(lCnt)
							Case Else
								bVal1 = bVal1 And bvVals(lCnt)
						End Select
					End If
				Next
				CompareTwoValues = bVal1
				Exit Function
			End If
		End If
		' From here on, DBNull and Nothing are treated as empty strings.
		If IsDBNull(vValue1) Or vValue1 Is Nothing Then vValue1 = ""
		If IsDBNull(vValue2) Or vValue2 Is Nothing Then vValue2 = ""
		' Boolean fields skip every conversion below and go straight to DoCompare, ending at
		' LeaveSub.
		If sFieldType = "Boolean" Then
			bVal1 = DoCompare(vValue1, vValue2, sOp)
		Else
			' Empty text and a pair of double quotes or apostrophes are made equal by clearing the
			' quoted side.
			If CStr(vValue1) = "" And (CStr(vValue2) = """""" Or CStr(vValue2) = "''") Then
				vValue2 = ""
			ElseIf (CStr(vValue1) = """""" Or CStr(vValue1) = "''") And CStr(vValue2) = "" Then
				vValue1 = ""
			End If
			' For fractional fields, the Russian "МЕЖДУ" operator with a numeric left side and an
			' "a и b" range goes to DoCompare before the MyCDbl conversion further down could turn
			' the range text into a number.
			If FractionalNumericFieldType(sFieldType) Then
				If UCase(Trim(sOp)) = "МЕЖДУ" Then
					If IsNumeric(vValue1) Then
						If Contains(CStr(vValue2), " и ", , lPattern) Then
							bVal1 = DoCompare(vValue1, vValue2, sOp)
							GoTo LeaveSub
						End If
					End If
				End If
			End If
			' NOW or DATE on either side, checked after RemoveEndParenthesis and left side first,
			' is replaced by the current moment or by today. The other side is parsed as a date
			' when IsDate rejects it.
			If UCase(RemoveEndParenthesis(CStr(vValue1))) = "NOW" Then
				vValue1 = Now
				If sFieldType = "" Then sFieldType = "DateTime"
				If IsDate(vValue2) = False Then vValue2 = CDate(ParseDateTime(vValue2))
				bVal1 = DoCompare(vValue1, vValue2, sOp)
			ElseIf UCase(RemoveEndParenthesis(CStr(vValue1))) = "DATE" Then
				vValue1 = Today
				If sFieldType = "" Then sFieldType = "DateTime"
				If IsDate(vValue2) = False Then vValue2 = CDate(ParseDate(vValue2))
				bVal1 = DoCompare(vValue1, vValue2, sOp)
			ElseIf UCase(RemoveEndParenthesis(CStr(vValue2))) = "NOW" Then
				vValue2 = Now
				If sFieldType = "" Then sFieldType = "DateTime"
				If IsDate(vValue1) = False Then vValue1 = CDate(ParseDateTime(vValue1))
				bVal1 = DoCompare(vValue1, vValue2, sOp)
			ElseIf UCase(RemoveEndParenthesis(CStr(vValue2))) = "DATE" Then
				vValue2 = Today
				If sFieldType = "" Then sFieldType = "DateTime"
				If IsDate(vValue1) = False Then vValue1 = MyCDate(ParseDate(CStr(vValue1)))
				bVal1 = DoCompare(vValue1, vValue2, sOp)
			Else
				' For date fields, vValue2 may be a Russian relative-period word. Most such words
				' turn both sides into text of the same granularity (yyyy-MM-dd, yyyy-MM, MM,
				' yyyy, HH:mm or year-quarter), so the later comparison ignores finer parts. For
				' example, "Сегодня" against a timestamp compares only the yyyy-MM-dd parts.
				If DateTimeFieldType(sFieldType) Then
					If vValue2 = "Сейчас" Then
						vValue2 = Format(Now, "yyyy-MM-dd hh:mm")
						vValue1 = Format(vValue1, "yyyy-MM-dd hh:mm")
					ElseIf LikesAny(CStr(vValue2), False, "За *") Then
						TranslateDateTimeValueBEFORE(vValue1, vValue2, sOp)
					ElseIf LikesAny(CStr(vValue1), False, "За *") Then
						TranslateDateTimeValueBEFORE(vValue2, vValue1, sOp)

					ElseIf vValue2 = "Сегодня" Then
						vValue2 = Format(Now, "yyyy-MM-dd")
						vValue1 = Format(vValue1, "yyyy-MM-dd")
					ElseIf vValue2 = "Вчера" Then
						vValue2 = Format(DateAdd("d", -1, Now), "yyyy-MM-dd")
						vValue1 = Format(vValue1, "yyyy-MM-dd")
					ElseIf vValue2 = "Позавчера" Then
						vValue2 = Format(DateAdd("d", -2, Now), "yyyy-MM-dd")
						vValue1 = Format(vValue1, "yyyy-MM-dd")
					ElseIf vValue2 = "Завтра" Then
						vValue2 = Format(DateAdd("d", 1, Now), "yyyy-MM-dd")
						vValue1 = Format(vValue1, "yyyy-MM-dd")
					ElseIf vValue2 = "Послезавтра" Then
						vValue2 = Format(DateAdd("d", 2, Now), "yyyy-MM-dd")
						vValue1 = Format(vValue1, "yyyy-MM-dd")


					ElseIf vValue2 Like "* неделя" Then
						If vValue2 = "Текущая неделя" Then
							dt = Now
						ElseIf vValue2 = "Прошлая неделя" Then
							dt = DateAdd("d", -7, Now)
						ElseIf vValue2 = "Следующая неделя" Then
							dt = DateAdd("d", 7, Now)
						End If
						lDay = Weekday(dt, vbMonday)
						sBefore = Format(DateAdd("d", -lDay + 1, dt), "yyyy-MM-dd")
						sAfter = Format(DateAdd("d", -lDay + 8, dt), "yyyy-MM-dd")
						Debug.Assert(TypeName(vValue1) = "Date" Or vValue1 = 0) 'У меня был тип vbString. Почему? Может у ДБ в таком виде ?
						Select Case Trim(sOp)
							Case "="
								' Both bounds are midnights, so "=" takes values from Monday 00:00
								' up to before the following Monday 00:00.
								bVal1 = (vValue1 >= CDate(sBefore) And vValue1 < CDate(sAfter))
							Case "<>"
								bVal1 = Not (vValue1 >= CDate(sBefore) And vValue1 < CDate(sAfter))
							Case ">"
								' The bound here is the week's Sunday at 00:00; on a Wednesday
								' that is four days ahead.
								sAfter = Format(DateAdd("d", -lDay + 7, dt), "yyyy-MM-dd")
								bVal1 = vValue1 > CDate(sAfter)
							Case "<"
								sBefore = Format(DateAdd("d", -lDay + 1, dt), "yyyy-MM-dd")
								bVal1 = vValue1 < CDate(sBefore)
							Case ">="
								sBefore = Format(DateAdd("d", -lDay + 1, dt), "yyyy-MM-dd")
								bVal1 = vValue1 >= CDate(sBefore)
							Case "<="
								sAfter = Format(DateAdd("d", -lDay + 7, dt), "yyyy-MM-dd")
								bVal1 = vValue1 <= CDate(sAfter)
						End Select
						' Week comparisons return directly and skip the LIKE/= adjustments and the
						' conversions below.
						CompareTwoValues = bVal1
						Exit Function


					ElseIf vValue2 = "Текущий месяц" Then
						vValue2 = Format(Now, "yyyy-MM")
						vValue1 = Format(vValue1, "yyyy-MM")
					ElseIf vValue2 = "Текущий месяц любого года" Then
						vValue2 = Format(Now, "MM")
						vValue1 = Format(vValue1, "MM")
					ElseIf vValue2 = "Текущая дата и месяц любого года" Then
						vValue2 = Format(Now, "MM-dd")
						vValue1 = Format(vValue1, "MM-dd")
					ElseIf vValue2 = "Текущая дата любого месяца и года" Then
						' Day-of-month and "any year" month words compare plain numbers rather
						' than formatted text.
						vValue2 = Day(Now)
						vValue1 = Day(vValue1)
					ElseIf vValue2 = "Прошлый месяц" Then
						vValue2 = Format(DateAdd("m", -1, Now), "yyyy-MM")
						vValue1 = Format(vValue1, "yyyy-MM")
					ElseIf vValue2 = "Прошлый месяц любого года" Then
						vValue2 = Month(DateAdd("m", -1, Now))
						vValue1 = Month(vValue1)
					ElseIf vValue2 = "Позапрошлый месяц" Then
						vValue2 = Format(DateAdd("m", -2, Now), "yyyy-MM")
						vValue1 = Format(vValue1, "yyyy-MM")
					ElseIf vValue2 = "Следующий месяц" Then
						vValue2 = Format(DateAdd("m", 1, Now), "yyyy-MM")
						vValue1 = Format(vValue1, "yyyy-MM")
					ElseIf vValue2 = "Месяц после следующего" Then
						vValue2 = Format(DateAdd("m", 2, Now), "yyyy-MM")
						vValue1 = Format(vValue1, "yyyy-MM")
					ElseIf vValue2 = "Следующий месяц любого года" Then
						vValue2 = Month(DateAdd("m", 1, Now))
						vValue1 = Month(vValue1)

					ElseIf vValue2 = "Текущий год" Then
						vValue2 = Format(Now, "yyyy")
						vValue1 = Format(vValue1, "yyyy")
					ElseIf vValue2 = "Прошлый год" Then
						' Takes the year from characters 7–10 of the date's string form, which
						' relies on the culture's short date having a dd.MM.yyyy-like layout.
						vValue2 = Mid(DateAdd("yyyy", -1, Now), 7, 4)
						vValue1 = Format(vValue1, "yyyy")
					ElseIf vValue2 = "Позапрошлый год" Then
						vValue2 = Mid(DateAdd("yyyy", -2, Now), 7, 4)
						vValue1 = Format(vValue1, "yyyy")
					ElseIf vValue2 = "Следующий год" Then
						vValue2 = Format(DateAdd("yyyy", 1, Now), "yyyy")
						vValue1 = Format(vValue1, "yyyy")

					ElseIf vValue2 = "Текущее время любой даты" Then
						vValue2 = Format(Now, "HH:mm")
						vValue1 = Format(vValue1, "HH:mm")

					ElseIf vValue2 = "Текущий квартал" Then
						' Quarters compare as "yyyy-q" text, so a May date gives its year followed
						' by "-2".
						vValue2 = FormatYearQuarter(Now)
						vValue1 = FormatYearQuarter(vValue1)
					ElseIf vValue2 = "Прошлый квартал" Then
						vValue2 = FormatYearQuarter(DateAdd("q", -1, Now))
						vValue1 = FormatYearQuarter(vValue1)
					ElseIf vValue2 = "Позапрошлый квартал" Then
						vValue2 = FormatYearQuarter(DateAdd("q", -2, Now))
						vValue1 = FormatYearQuarter(vValue1)
					ElseIf vValue2 = "Следующий квартал" Then
						vValue2 = FormatYearQuarter(DateAdd("q", 1, Now))
						vValue1 = FormatYearQuarter(vValue1)
					ElseIf LikesAnySubstring(CStr(vValue2), False, "Понедельник,Вторник,Среда,Четверг,Пятница,Суббота,Воскресенье", ",") Then
						vValue2 = GetWeekDayNumberByName(CStr(vValue2))
						vValue1 = Weekday(vValue1, vbMonday)
					ElseIf LikesAnySubstring(BeforeSubstr(CStr(vValue2), " "), False, "Январь,Февраль,Март,Апрель,Май,Июнь,Июль,Август,Сентябрь,Октябрь,Ноябрь,Декабрь", ",") Or _
						LikesAnySubstring(BeforeSubstr(CStr(vValue2), " "), False, "Января,Февраля,Марта,Апреля,Мая,Июня,Июля,Августа,Сентября,Октября,Ноября,Декабря", ",") Then
						lPattern = CInt(AfterSubstr(CStr(vValue2), " "))
						vValue2 = BeforeSubstr(CStr(vValue2), " ")
						vValue2 = GetMonthNumberByName(CStr(vValue2))
						vValue2 = Right("0" & vValue2, 2) & "." & CStr(lPattern)
						vValue1 = Format(vValue1, "MM.yyyy")
					Else
						Debug.Assert(True)
					End If
					' LIKE with a date on the left and a non-date pattern on the right is decided
					' here by VB Like and returned.
					If sOp = "LIKE" Then
						If IsDate(vValue1) Then
							If Not IsDate(vValue2) Then
								vRetVal = (vValue1 Like vValue2)
								CompareTwoValues = vRetVal
								Exit Function
							End If
						End If
					ElseIf sOp = "=" Then
						If LikesAny(CStr(vValue1), True, "##.##.#### ##:##:##", "##.##.#### #:##*") And CStr(vValue2) Like "##.##.####" Then
							vValue1 = Left(CStr(vValue1), 10)
						ElseIf LikesAny(CStr(vValue2), True, "##.##.#### ##:##:##", "##.##.#### #:##*") And CStr(vValue1) Like "##.##.####" Then
							vValue2 = Left(CStr(vValue2), 10)
						End If
					End If
					' Whatever still reads as a date becomes a Date, so DoCompare compares dates
					' rather than text.
					If IsDate(vValue1) Then vValue1 = CDate(vValue1)
					If IsDate(vValue2) Then vValue2 = CDate(vValue2)
				End If
				' Bracketed values are replaced through the late-bound CDB.GetGlobalConstant and
				' uppercased. If CDB is Nothing the lookup raises and is skipped, and the original
				' text is uppercased instead.
				If StringFieldType(sFieldType) Then
					If IsInAnglesOrInBrackets(CStr(vValue1)) Then
						vValue1 = CDB.GetGlobalConstant(CStr(vValue1))
						vValue1 = UCase(vValue1)
					End If
					If IsInAnglesOrInBrackets(CStr(vValue2)) Then
						vValue2 = CDB.GetGlobalConstant(CStr(vValue2))
						vValue2 = UCase(vValue2)
					End If
				End If
				' Fractional fields convert both sides with MyCDbl. Other numeric fields use Val
				' only when either original argument was a string, so "12abc" becomes 12.
				If FractionalNumericFieldType(sFieldType) Then
					vValue1 = MyCDbl(CStr(vValue1))
					vValue2 = MyCDbl(CStr(vValue2))
				ElseIf NumericFieldType(sFieldType) Then
					If sTypeName1 = "String" Or sTypeName2 = "String" Then vValue1 = Val(vValue1) : vValue2 = Val(vValue2)
				End If
				If sFieldType = "Boolean" Then
					ConsiderBoolValue(vValue1)
					ConsiderBoolValue(vValue2)
				Else
					' Yes/no words become Booleans, and bVal2 records that one was seen so the
					' untyped branch below compares both sides as Booleans.
					If EqualsAny(UCase(vValue1), "FALSE", "НЕТ", "NO", "OFF") Then
						vValue1 = False : bVal2 = True
					ElseIf EqualsAny(UCase(vValue1), "TRUE", "ДА", "YES", "ON") Then
						vValue1 = True : bVal2 = True
					End If
					If EqualsAny(UCase(vValue2), "FALSE", "НЕТ", "NO", "OFF") Then
						vValue2 = False : bVal2 = True
					ElseIf EqualsAny(UCase(vValue2), "TRUE", "ДА", "YES", "ON") Then
						vValue2 = True : bVal2 = True
					End If
				End If
				' With no field type, the values are typed by their content. An expression on the
				' left is evaluated first. Boolean texts, or a yes/no word seen above, compare as
				' Booleans. Otherwise numeric-looking sides become Doubles through MyCDbl.
				If sFieldType = "" Then
					If IsExpression(CStr(vValue1), False, "", "") Then
						' ParseExpression hands back the left side, the right side and the operator. An
						' expression with no compare operator keeps its text.
						ParseExpression(CStr(vValue1), "", sRetType, sTable, sField)
						' The Boolean result of the recursive comparison replaces vValue1, so the
						' expression's truth is what gets compared with vValue2.
						If sField > "" Then vValue1 = CompareTwoValues(sRetType, sTable, sField, "", False)
					End If
					' And binds tighter than Or, so bVal2 alone is enough to switch to a Boolean
					' comparison.
					If IsBoolean(CStr(vValue1)) And IsBoolean(CStr(vValue2)) Or bVal2 = True Then
						vValue1 = CBoolPS(vValue1) : vValue2 = CBoolPS(vValue2)
					Else
						If IsNumeric(vValue1) Then
							Debug.Assert(True)
							vValue1 = MyCDbl(vValue1)
							If IsNumeric(vValue2) Then
								vValue1 = MyCDbl(vValue1)
							ElseIf IsNumeric(ReplaceDotToComma(CStr(vValue2))) Then
								vValue2 = MyCDbl(vValue2)
							Else
								Debug.Assert(sTypeName1 = sTypeName2)
							End If
						ElseIf CStr(vValue1) Like "*#.#*" Then
							If IsNumeric(ReplaceDotToComma(CStr(vValue1))) Then vValue1 = MyCDbl(vValue1)
						End If
						If IsNumeric(vValue2) Then
							vValue2 = MyCDbl(vValue2)
						ElseIf CStr(vValue2) Like "*#.#*" Then
							If IsNumeric(ReplaceDotToComma(CStr(vValue2))) Then vValue2 = MyCDbl(vValue2)
						End If
					End If
				End If
				bVal1 = DoCompare(vValue1, vValue2, sOp)
				CompareTwoValues = bVal1 : Exit Function
			End If
		End If
' The GoTo exits, the NOW/DATE branches and the Boolean-field branch all end here with bVal1.
LeaveSub:
		CompareTwoValues = bVal1
	End Function

	Private Function FormatYearQuarter(ByVal oDate As Object) As String
		Return Format(oDate, "yyyy") & "-" & DatePart("q", oDate)
	End Function

	''' <summary>
	''' Maps the operator, trimmed and uppercased, in English or Russian, to a late-bound
	''' comparison. An operator that is not listed, or a comparison that raises, leaves the result
	''' False.
	''' </summary>
	Private Function DoCompare(ByVal vValue1 As Object, ByVal vValue2 As Object, ByVal sOperator As String) As Boolean
		On Error Resume Next
		Dim lSpacePos As Integer, sVal1 As String, sVal2 As String
		Select Case UCase(Trim(sOperator))
			Case "=", ""
				Debug.Assert(sOperator > "")
				' "=" against the Russian words for even and odd tests vValue1 Mod 2, and an empty
				' left side counts as even.
				If LCase(vValue2) = "четное" Then
					If CStr(vValue1) = "" Then
						DoCompare = True
					Else
						DoCompare = ((vValue1 Mod 2) = 0)
					End If
				ElseIf LCase(vValue2) = "нечетное" Then
					DoCompare = ((vValue1 Mod 2) = 1)
				Else
					DoCompare = (vValue1 = vValue2)
				End If
			Case "<>" : DoCompare = (vValue1 <> vValue2)
			Case ">" : DoCompare = (vValue1 > vValue2)
			Case ">=" : DoCompare = (vValue1 >= vValue2)
			Case "<" : DoCompare = (vValue1 < vValue2)
			Case "<=" : DoCompare = (vValue1 <= vValue2)
			' These operators build a Like pattern from vValue2, so any *, ?, # or [ inside
			' vValue2 keeps its wildcard meaning.
			Case "CONTAINS", "СОДЕРЖИТ" : DoCompare = (vValue1 Like "*" & vValue2 & "*")
			Case "NOT CONTAINS", "НЕ СОДЕРЖИТ" : DoCompare = Not (vValue1 Like "*" & vValue2 & "*")
			Case "STARTS WITH", "НАЧИНАЕТСЯ С" : DoCompare = (vValue1 Like vValue2 & "*")
			Case "NOT STARTS WITH", "НЕ НАЧИНАЕТСЯ С" : DoCompare = Not (vValue1 Like vValue2 & "*")
			Case "ENDS WITH", "КОНЧАЕТСЯ НА" : DoCompare = (vValue1 Like "*" & vValue2)
			Case "NOT ENDS WITH", "НЕ КОНЧАЕТСЯ НА" : DoCompare = Not (vValue1 Like "*" & vValue2)
			Case "LIKE"
				' SQL % wildcards become *, and IsInQuotesOrInApostrophes decides whether quotes
				' are stripped from each side, so "ab%" against "abc" is True.
				If Contains(CStr(vValue2), "%") Then vValue2 = Replace(vValue2, "%", "*")
				If IsInQuotesOrInApostrophes(CStr(vValue1), True) Then vValue1 = RemoveQuotes(CStr(vValue1))
				If IsInQuotesOrInApostrophes(CStr(vValue2), True) Then vValue2 = RemoveQuotes(CStr(vValue2))
				DoCompare = CStr(vValue1) Like CStr(vValue2)
			Case "NOT LIKE"
				DoCompare = Not vValue1 Like vValue2
			Case "IS"
				'IS IS EMPTY', 'IS NOT EMPTY
				If vValue1 = "''" And vValue2 = "NOT NULL" Then DoCompare = True
			' lSpacePos, filled by Contains, is used as the position of " и ". Left takes the
			' lower bound before it, and Mid starts three characters later, after the separator.
			' Both bounds are exclusive, so "10 и 20" admits 15 but not 10 or 20.
			Case "BETWEEN", "МЕЖДУ"
				'Между 10 и 20, между 20 и 10
				If vValue1 = "''" And vValue2 = "NOT NULL" Then
					DoCompare = True
				ElseIf IsNumeric(vValue1) Then
					If Contains(CStr(vValue2), " и ", , lSpacePos) Then
						sVal1 = Left(CStr(vValue2), lSpacePos - 1)
						sVal2 = Mid(CStr(vValue2), lSpacePos + 3)
						If vValue1 > Val(sVal1) Then
							If vValue1 < Val(sVal2) Then DoCompare = True
						End If
					End If
				End If

			' Wraps the space-free list and the value in commas, so 3 IN "1, 3,5" searches for
			' ",3," in ",1,3,5," and is True. An empty left side leaves both IN and NOT IN False.
			Case "IN"
				If CStr(vValue1) > "" Then lSpacePos = InStr(1, "," & RemoveSpaces(CStr(vValue2)) & ",", "," & vValue1 & ",") : If lSpacePos > 0 Then DoCompare = True
			Case "NOT IN"
				If CStr(vValue1) > "" Then lSpacePos = InStr(1, "," & RemoveSpaces(CStr(vValue2)) & ",", "," & vValue1 & ",") : If lSpacePos > 0 Then DoCompare = False Else DoCompare = True
			Case "LIKE" : DoCompare = (CStr(vValue1) Like CStr(vValue2))
		End Select
	End Function
	''' <summary>
	''' True only for the listed values.
	''' </summary>
	Public Function FineNumber(ByVal lNumber As Integer) As Boolean
		Select Case lNumber
			Case 1, 10, 15, 20, 25, 30, 35, 40, 45, 50, 100
				FineNumber = True
			Case Else
				FineNumber = False
		End Select
	End Function
	''' <summary>
	''' Gives the top that centres a control of the given height between sngTopPoint and the lower
	''' point, so height 20 between 0 and 100 gives 40.
	''' </summary>
	Public Function FineTop(ByVal sngMovableControlHeight As Single, ByVal sngTopPoint As Single, ByVal sngLowPointOrScaleHeight As Single) As Single
		FineTop = (sngLowPointOrScaleHeight - sngTopPoint - sngMovableControlHeight) / 2 + sngTopPoint
	End Function
	''' <summary>
	''' Same centring horizontally, so width 30 between 10 and 110 gives (110 − 10 − 30) / 2 + 10 =
	''' 45.
	''' </summary>
	Public Function FineLeft(ByVal sngMovableControlWidth As Single, ByVal sngLeftPoint As Single, ByVal sngRightPointOrScaleWidth As Single) As Single
		FineLeft = (sngRightPointOrScaleWidth - sngLeftPoint - sngMovableControlWidth) / 2 + sngLeftPoint
	End Function
	''' <summary>
	''' Splits a second count into hours, minutes and seconds. For example, 3725 gives "01:02:05".
	''' Hours are padded to at least two digits but can grow beyond that, so 360000 gives
	''' "100:00:00". Empty or non-numeric input gives "".
	''' </summary>
	Public Function MyCTimeHHmmss(ByVal vSeconds As Object) As String
		Dim sText As String = "", lHours As Integer, lMinutes As Integer
		If CStr(vSeconds) > "" Then
			If IsNumeric(vSeconds) Then
				Dim lSeconds As Integer = CLng(vSeconds)
				lHours = Int(lSeconds / 3600)
				lSeconds = lSeconds - lHours * 3600
				lMinutes = Int(lSeconds / 60)
				lSeconds = lSeconds - lMinutes * 60
				sText = IIf(Len(CStr(lHours)) < 2, "0" & lHours, lHours) & ":" & Right("0" & lMinutes, 2) & ":" & Right("0" & lSeconds, 2)
			End If
		End If
		MyCTimeHHmmss = sText
	End Function
	''' <summary>
	''' Gives an empty placeholder for a field type. With no type, or "0", it returns
	''' sReturnWhatIfZero or Nothing. String types get "''", or "" when bReturnNullForString is set.
	''' Boolean, numeric and date types get 0, and unrecognised types return Nothing.
	''' </summary>
	Public Function GetEmptyValue(ByVal sFieldType As String, Optional ByVal bReturnNullForString As Boolean = False, Optional ByVal sReturnWhatIfZero As String = "") As Object
		On Error Resume Next
		If sFieldType = "" Or sFieldType = "0" Then
			If sReturnWhatIfZero > "" Then GetEmptyValue = sReturnWhatIfZero Else GetEmptyValue = Nothing
		ElseIf StringFieldType(sFieldType) Then
			If bReturnNullForString = True Then GetEmptyValue = "" Else GetEmptyValue = "''"
		ElseIf sFieldType = "Boolean" Then
			GetEmptyValue = 0
		ElseIf NumericFieldType(sFieldType) Then
			GetEmptyValue = 0
		ElseIf DateTimeFieldType(sFieldType) Then
			GetEmptyValue = 0
		End If
	End Function

	''' <summary>
	''' Recognises "0", "0.00" or "0,00", and any "0" plus separator whose remainder is cleared by
	''' removing "0", "," and "." with RemoveSubstrs, such as "0.000". Empty text counts as zero
	''' only with bIncludingEmptyString.
	''' </summary>
	Public Function IsZero(ByVal sExp As String, Optional ByVal bIncludingEmptyString As Boolean = False) As Boolean
		On Error Resume Next
		If sExp Like "" Then
			If bIncludingEmptyString = True Then IsZero = True
		Else
			If sExp = "0" Then
				IsZero = True
			ElseIf sExp Like "0[.,]00" Then
				IsZero = True
			ElseIf sExp Like "0[.,]*" Then
				If RemoveSubstrs(sExp, True, "0", ",", ".") = "" Then IsZero = True
			End If
		End If
	End Function
	''' <summary>
	''' DBNull is empty for every field type. Because bConsiderZeroAsEmpty defaults to True, "0" is
	''' also empty for every type, strings included, before any type check. Other values are judged
	''' by field type, and an unrecognised type is otherwise not empty.
	''' </summary>
	Public Function MyIsEmpty(ByVal oValue As Object, ByVal sFieldType As String, Optional ByVal bConsiderZeroAsEmpty As Boolean = True, Optional ByVal bConsiderTwoApostrophesAsEmpty As Boolean = False) As Boolean
		On Error Resume Next
		If IsDBNull(oValue) = True Then
			MyIsEmpty = True
			Exit Function
		End If
		Dim sExp As String : sExp = CStr(oValue)
		If bConsiderZeroAsEmpty = True And sExp = "0" Then
			MyIsEmpty = True
		ElseIf bConsiderTwoApostrophesAsEmpty = True And sExp = "''" Then
			MyIsEmpty = True
		ElseIf StringFieldType(sFieldType) Then
			If sExp = "" Then
				MyIsEmpty = True
			ElseIf sExp = "''" Then
				MyIsEmpty = True
			End If
		ElseIf DateTimeFieldType(sFieldType) Then
			' The 1/1/1899 date and the default date also count as empty.
			MyIsEmpty = (sExp = "" Or MyCDate(oValue) = #1/1/1899# Or MyCDate(oValue) = Date.MinValue)
		ElseIf sFieldType = "Boolean" Then
			MyIsEmpty = (sExp = "" Or oValue = "0" Or oValue = "False" Or oValue Like "0[,.]00")
		ElseIf NumericFieldType(sFieldType) Then
			If sExp = "" Then
				MyIsEmpty = True
			Else
				If IsZero(CStr(oValue)) = True Then MyIsEmpty = True
			End If
		Else
			MyIsEmpty = False
		End If
	End Function
	''' <summary>
	''' Text starting with a digit counts as formatted when it ends in "р.", has a separator
	''' followed later by a 0, or contains a space. So "1 000" and "12,50" count, while "1250" does
	''' not.
	''' </summary>
	Public Function ValueHasNumberFormat(ByVal sValue As String) As Boolean
		On Error Resume Next
		If sValue = "" Then Exit Function
		If sValue Like "#*" Then
			If sValue Like "#*#р." Then
				ValueHasNumberFormat = True
			ElseIf sValue Like "#*[,.]*0" Then
				ValueHasNumberFormat = True
			ElseIf InStr(sValue, " ") > 0 Then
				ValueHasNumberFormat = True
			End If
		End If
	End Function
	''' <summary>
	''' Strips a leading minus and applies the sFormat cleanup. It then drops trailing non-digits
	''' and ordinary or non-breaking spaces between digits, parses with MyCDbl, forces the separator
	''' to "." (or to "," with bDecimalSepToComma), and restores the minus. In a comma culture, "-1
	''' 234,5" becomes "1234,5", then "1234.5", and finally "-1234.5".
	''' </summary>
	Public Function RemoveNumberFormat(ByVal sValue As String, Optional ByVal sFormat As String = "", Optional ByVal bDecimalSepToDot As Boolean = True, Optional ByVal bDecimalSepToComma As Boolean = False) As String
		On Error Resume Next
		If Trim(sValue) = "" Then Return ""
		Dim sDec As String, bNegative As Boolean
		sDec = sValue : If Left(sDec, 1) = "-" Then bNegative = True : sDec = Mid(sDec, 2)
		If sFormat > "" Then
			If sDec > "" Then
				If sFormat = "Percent" Then
					Debug.Assert(True) 'Not After Second Decimal
				ElseIf sFormat = "Currency" Then
					sDec = RemoveAllEndNonNumbers(sDec)
					sDec = MyCDbl(sDec)
				ElseIf sFormat = "Standard" Then
					sDec = MyCDbl(sDec)
				End If
			End If
		End If
		If sDec = "" Then
			sDec = ""
		ElseIf sDec = "0,00" Then
			sDec = 0
		End If
		If sDec Like "#*[!0-9]" Then sDec = RemoveAllEndNonNumbers(sDec) 'Has unit of measure after the number
		If sDec Like "*# #*" Then sDec = Replace(sDec, " ", "")
		If sDec Like "*#" & ChrW(160) & "#*" Then sDec = Replace(sDec, ChrW(160), "")
		' sDec is a String, so MyCDbl's Double is written back in the current culture's format
		' before the separator is forced below.
		If sDec Like "#*" Then sDec = MyCDbl(sDec)
		If bDecimalSepToComma = True Then
			sDec = Replace(sDec, ".", ",")
		ElseIf bDecimalSepToDot = True Then
			sDec = Replace(sDec, ",", ".")
		Else
			sDec = Replace(sDec, ",", ".")
		End If
		If bNegative = True Then sDec = "-" & sDec
		RemoveNumberFormat = sDec
	End Function
	''' <summary>
	''' Only the words TRUE and FALSE count, in any case; "1" and "0" do not.
	''' </summary>
	Public Function IsBoolean(ByVal sText As String) As Boolean
		IsBoolean = EqualsAny(UCase(sText), "FALSE", "TRUE")
	End Function
	''' <summary>
	''' Empty input, or text that MyIsDate rejects, gives the literal NULL. Otherwise the date from
	''' MyCDate is formatted by AbsDateTimeFormat, with bDoSurround passed through.
	''' </summary>
	Public Function MyCDateForSql(ByVal vDateExp As Object, Optional ByVal bDoSurround As Boolean = True) As String
		On Error Resume Next
		Dim sDate As String, vDate As Date, sDateFormat As String
		sDate = GetValid(vDateExp)
		If sDate = "" Then
			MyCDateForSql = "NULL"
		ElseIf MyIsDate(sDate, vDate) Then
			MyCDateForSql = AbsDateTimeFormat(MyCDate(sDate), "", True, bDoSurround, True)
		Else
			MyCDateForSql = "NULL"
		End If
	End Function
	''' <summary>
	''' Judges by runtime type name, so a Double holding 2.0 counts as fractional. A string counts
	''' only when it is numeric and contains a comma or dot, which includes "1,000".
	''' </summary>
	Public Function IsFractionalNumber(ByVal vNumber As Object) As Boolean
		Select Case TypeName(vNumber)
			Case "Double", "Single", "Currency", "Decimal"
				IsFractionalNumber = True
			Case "String"
				If IsNumeric(vNumber) Then If ContainsAny(CStr(vNumber), True, ",", ".") Then IsFractionalNumber = True
		End Select
	End Function
	''' <summary>
	''' Only the listed type names count, plus numeric strings without a comma or dot.
	''' </summary>
	Public Function IsIntegerNumber(ByVal vNumber As Object) As Boolean
		Select Case TypeName(vNumber)
			Case "Integer", "Long"
				IsIntegerNumber = True
			Case "String"
				If IsNumeric(vNumber) Then If Not ContainsAny(CStr(vNumber), True, ",", ".") Then IsIntegerNumber = True
		End Select
	End Function
	''' <summary>
	''' Stricter than IsNumeric. "NULL" returns bIncludingNull, and a leading + is rejected.
	''' RemoveStartSubstr strips a leading minus, the first separator between digits is removed, a
	''' double space rejects the text, and single or non-breaking spaces are dropped. So "1 234,5"
	''' becomes "12345" and passes, while "1  234" fails and bDontStartWithZero rejects "007".
	''' </summary>
	Public Function MyIsNumeric(ByVal sText As String, Optional ByVal bIncludingNull As Boolean = True, Optional ByVal bDontStartWithZero As Boolean = False, Optional ByVal bDontContainSpace As Boolean = False) As Boolean
		On Error Resume Next
		If sText = "NULL" Then
			MyIsNumeric = bIncludingNull
		ElseIf sText Like "+*" Then
			MyIsNumeric = False
		Else
			Dim sDec As String = sText
			sDec = RemoveStartSubstr(sDec, "-", True)
			If sDec Like "*#,#*" Then
				sDec = Replace(sDec, ",", "", 1, 1)
			ElseIf sDec Like "*#.#*" Then
				sDec = Replace(sDec, ".", "", 1, 1)
			End If
			If InStr(sDec, "  ") > 0 Then
				Return False
			Else
				sDec = Replace(sDec, " ", "")
			End If
			sDec = Replace(sDec, Chr(160), "")
			If IsNumeric(sDec) Then
				MyIsNumeric = True
			End If
			If MyIsNumeric = True And bDontStartWithZero = True Then
				If sDec Like "0#*" Then MyIsNumeric = False
			End If
			If MyIsNumeric = True And bDontContainSpace = True Then
				If Contains(sText, " ") Then MyIsNumeric = False
			End If
		End If
	End Function
	''' <summary>
	''' Uses late-bound Mod; a value Mod cannot handle raises, and On Error leaves the result False.
	''' </summary>
	Public Function IsEvenNumber(ByVal vNumber As Object) As Boolean
		On Error Resume Next
		Return (vNumber Mod 2 = 0)
	End Function
	''' <summary>
	''' Tests for a non-zero remainder, so negative odd numbers, whose Mod is −1, count as odd too.
	''' </summary>
	Public Function IsOddNumber(ByVal vNumber As Object) As Boolean
		On Error Resume Next
		Return (vNumber Mod 2 <> 0)
	End Function
	''' <summary>
	''' Replaces only the first dot, so "1.2.3" gives "1,2.3".
	''' </summary>
	Public Function ReplaceDotToComma(ByVal sNumber As String) As String
		On Error Resume Next
		ReplaceDotToComma = sNumber
		ReplaceDotToComma = Replace(ReplaceDotToComma, ".", ",", 1, 1)
	End Function
	''' <summary>
	''' Rewrites the argument in place. DBNull, Nothing and empty text become False, yes/no words
	''' and "0", "1" and "-1" become Booleans, and other non-zero numbers become True. Zero-like
	''' text such as "0.0" and non-numeric text are left unchanged.
	''' </summary>
	Public Sub ConsiderBoolValue(ByRef vPossibleBoolValue As Object)
		On Error Resume Next
		If IsDBNull(vPossibleBoolValue) Or vPossibleBoolValue Is Nothing Then vPossibleBoolValue = ""
		If CStr(vPossibleBoolValue) = "" Then
			vPossibleBoolValue = False
			Exit Sub
		End If
		If EqualsAny(UCase(CStr(vPossibleBoolValue)), "FALSE", "0", "НЕТ", "NO", "OFF") Then
			vPossibleBoolValue = False
		ElseIf EqualsAny(UCase(CStr(vPossibleBoolValue)), "TRUE", "-1", "1", "ДА", "YES", "ON") Then
			vPossibleBoolValue = True
		ElseIf IsNumeric(vPossibleBoolValue) Then
			If vPossibleBoolValue <> 0 Then vPossibleBoolValue = True
		End If
	End Sub
	''' <summary>
	''' Replaces only the first comma, so "1,2,3" gives "1.2,3".
	''' </summary>
	Public Function ReplaceCommaToDot(ByVal sNumber As String) As String
		On Error Resume Next
		ReplaceCommaToDot = sNumber
		ReplaceCommaToDot = Replace(ReplaceCommaToDot, ",", ".", 1, 1)
	End Function
	Public Function IsFractionalTypeName(ByVal sTypeName As String) As Boolean
		Select Case sTypeName
			Case "Double", "Single", "Currency", "Decimal"
				IsFractionalTypeName = True
		End Select
	End Function
	''' <summary>
	''' Replaces each comma that sits between two digits and sets bWas_out when any was replaced.
	''' lPos is used as the position of the digit before the comma: Left keeps everything up to that
	''' digit and Mid resumes after the comma. The next search starts one character later, so
	''' "1,2,3" becomes "1.2.3", while "x, y" is left untouched.
	''' </summary>
	Public Function ReplaceCommaToDotInNumbers(ByVal sLineWithNumbers As String, Optional ByRef bWas_out As Boolean = False) As String
		On Error Resume Next
		bWas_out = False
		Dim lPos As Integer
		Dim sLeft_output As String
		Dim sLineWithNumbers_output As String = sLineWithNumbers
		Do
			lPos = GetPatternIn(sLineWithNumbers_output, "#,#", True, lPos + 1)
			If lPos > 0 Then
				sLeft_output = Left(sLineWithNumbers_output, lPos)
				Dim sRight As String = Mid(sLineWithNumbers_output, lPos + 2)
				sLineWithNumbers_output = sLeft_output & "." & sRight
				bWas_out = True
			Else
				Exit Do
			End If
		Loop
		ReplaceCommaToDotInNumbers = sLineWithNumbers_output
	End Function
	''' <summary>
	''' Mirror of ReplaceCommaToDotInNumbers for dots between digits, so "1.5 and 2.25" becomes "1,5
	''' and 2,25".
	''' </summary>
	Public Function ReplaceDotToCommaInNumbers(ByVal sLineWithNumbers As String, Optional ByRef bWas_out As Boolean = False) As String
		On Error Resume Next
		bWas_out = False
		Dim lPos As Integer
		Dim sLeft_output As String
		Dim sLineWithNumbers_output As String = sLineWithNumbers
		Do
			lPos = GetPatternIn(sLineWithNumbers_output, "#.#", True, lPos + 1)
			If lPos > 0 Then
				sLeft_output = Left(sLineWithNumbers_output, lPos)
				Dim sRight As String = Mid(sLineWithNumbers_output, lPos + 2)
				sLineWithNumbers_output = sLeft_output & "," & sRight
				bWas_out = True
			Else
				Exit Do
			End If
		Loop
		ReplaceDotToCommaInNumbers = sLineWithNumbers_output
	End Function
End Module
