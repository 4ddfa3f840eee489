Partial Public Module MVBScript


	''' <summary>
	''' Looks up a VBA-style built-in function by its name and calls the matching Visual Basic
	''' runtime or Math routine with up to fourteen loosely typed arguments, returning its result as
	''' Object. An argument counts as supplied only when it is not Nothing. Each case with several
	''' call forms tests the highest-numbered argument first and forwards all lower ones unchanged,
	''' so a caller cannot pass Nothing for an inner argument while supplying a later one.
	''' </summary>
	Public Function MyCallByNameStandardVbaFunction(ByVal sProcedure As String, Optional ByVal vParam1 As Object = Nothing, Optional ByVal vParam2 As Object = Nothing, Optional ByVal vParam3 As Object = Nothing, Optional ByVal vParam4 As Object = Nothing, Optional ByVal vParam5 As Object = Nothing, Optional ByVal vParam6 As Object = Nothing, Optional ByVal vParam7 As Object = Nothing, Optional ByVal vParam8 As Object = Nothing, Optional ByVal vParam9 As Object = Nothing, Optional ByVal vParam10 As Object = Nothing, Optional ByVal vParam11 As Object = Nothing, Optional ByVal vParam12 As Object = Nothing, Optional ByVal vParam13 As Object = Nothing, Optional ByVal vParam14 As Object = Nothing) As Object
		' A runtime error in any case, such as a failed conversion, an overflow in CInt, an
		' invalid date or a missing COM object, skips only that statement. vResult then keeps its
		' earlier value, normally Nothing, and the caller gets that value instead of an exception.
		On Error Resume Next
		Dim bResult As Boolean

		' An empty name yields Nothing before any lookup, and the literal names TRUE and FALSE are
		' answered here before the Select is reached.
		If sProcedure = "" Then
			Return Nothing
		End If

		If UCase(sProcedure) = "TRUE" Then
			Return True
		End If
		If UCase(sProcedure) = "FALSE" Then
			Return False
		End If

		Dim vResult As Object = Nothing

		' UCase makes the lookup case-insensitive, so "Trim", "trim" and "TRIM" reach the same
		' branch. A name not listed falls through with vResult still Nothing.
		Select Case UCase(sProcedure)
			Case "TRIM" : vResult = Trim(CStr(vParam1))
			Case "LTRIM" : vResult = LTrim(CStr(vParam1))
			Case "RTRIM" : vResult = RTrim(CStr(vParam1))
			' Val reads only the leading numeric part of text and gives 0 when there is none, so
			' CHR with "65abc" passes 65 to Chr.
			Case "VAL" : vResult = Val(vParam1)
			Case "ABS" : vResult = Math.Abs(MyCDbl(vParam1))
			Case "ASC" : vResult = Asc(vParam1)
			Case "ATN" : vResult = Math.Atan(MyCDbl(vParam1))
			Case "BEEP" : Beep()
			Case "CHR" : vResult = Chr(Val(vParam1))
			Case "COS" : vResult = Math.Cos(MyCDbl(vParam1))
			' DATE and TIME return formatted text built from the current clock, not Date values.
			Case "DATE" : vResult = Format(Now, "dd.MM.yyyy")
			Case "DATEADD" : vResult = DateAdd(vParam1, MyCDbl(vParam2), MyCDate(vParam3))
			Case "DATEDIFF"
				' The optional day-of-week and week-of-year arguments are forwarded only when
				' present. Because vParam5 is tested first, supplying it forwards vParam4 too,
				' whatever vParam4 holds.
				If (Not IsNothing(vParam5)) Then
					vResult = DateDiff(vParam1, MyCDate(vParam2), MyCDate(vParam3), vParam4, vParam5)
				ElseIf (Not IsNothing(vParam4)) Then
					vResult = DateDiff(vParam1, MyCDate(vParam2), MyCDate(vParam3), vParam4)
				Else
					vResult = DateDiff(vParam1, MyCDate(vParam2), MyCDate(vParam3))
				End If
			Case "DATEPART"
				If (Not IsNothing(vParam4)) Then
					vResult = DatePart(vParam1, MyCDate(vParam2), vParam3, vParam4)
				ElseIf (Not IsNothing(vParam3)) Then
					vResult = DatePart(vParam1, MyCDate(vParam2), vParam3)
				Else
					vResult = DatePart(vParam1, MyCDate(vParam2))
				End If
			Case "DATESERIAL" : vResult = DateSerial(CInt(Val(vParam1)), CInt(Val(vParam2)), CInt(Val(vParam3)))
			Case "EXP" : vResult = Math.Exp(MyCDbl(vParam1))
            Case "FIX" : vResult = Fix(MyCDbl(vParam1))
			Case "FORMAT"
				' When MDateTime.IsDateTimeFormat accepts vParam2 as a date/time pattern,
				' non-empty text in vParam1 that is not already a date is converted through
				' MyCDate.
				bResult = MDateTime.IsDateTimeFormat(vParam2)
				If bResult Then
					If CStr(vParam1) > "" Then ' Format("","dd.MM.yyyy") gives 01.01.1970 at a 32 Bit-System!
						If Not IsDate(vParam1) Then vParam1 = MyCDate(vParam1)
					End If
				End If
            Case "FORMATNUMBER"
                ' The four trailing arguments are converted with CInt, and any tristate slot left
                ' empty gets TriState.UseDefault. With only vParam2 given, the remaining options
                ' keep the FormatNumber defaults.
                If (Not IsNothing(vParam5)) Then
                    vResult = FormatNumber(vParam1, CInt(vParam2), CInt(vParam3), CInt(vParam4), CInt(vParam5))
                ElseIf (Not IsNothing(vParam4)) Then
                    vResult = FormatNumber(vParam1, CInt(vParam2), CInt(vParam3), CInt(vParam4), TriState.UseDefault)
                ElseIf (Not IsNothing(vParam3)) Then
                    vResult = FormatNumber(vParam1, CInt(vParam2), CInt(vParam3), TriState.UseDefault, TriState.UseDefault)
                ElseIf (Not IsNothing(vParam2)) Then
                    vResult = FormatNumber(vParam1, CInt(vParam2))
                Else
                    vResult = FormatNumber(vParam1)
                End If
			Case "GETOBJECT"
				If (Not IsNothing(vParam2)) Then
					vResult = GetObject(vParam1, vParam2)
				Else
					vResult = GetObject(vParam1)
				End If
			Case "HEX" : vResult = Hex(MyCDbl(vParam1))
			Case "HOUR" : vResult = Hour(vParam1)
			Case "DAY" : vResult = Day(MyCDate(vParam1))
			' The character count goes through Val and then CInt, so both 3 and "3" work, while
			' non-numeric text gives a count of 0 and therefore an empty string.
			Case "LEFT" : vResult = Left(vParam1, CInt(Val(vParam2)))
			Case "RIGHT" : vResult = Right(vParam1, CInt(Val(vParam2)))
			Case "MID"
				' The start position is 1-based. Mid("Hello", 2, 3) gives "ell", and without a
				' length the rest of the string is returned, so Mid("Hello", 2) gives "ello".
				If (Not IsNothing(vParam3)) Then
					vResult = Mid(CStr(vParam1), CInt(Val(vParam2)), CInt(Val(vParam3)))
				Else
					vResult = Mid(CStr(vParam1), CInt(Val(vParam2)))
				End If
			Case "INSTR"
				' A numeric first argument is read as the start position, as in VBA's optional
				' leading start. ("3", "abcabc", "b") searches from position 3 and yields 5. A
				' haystack that is itself numeric text, such as "123", is likewise taken as a
				' start position. Otherwise the search starts at 1, and vParam3 is read as the
				' compare mode.
				If IsNumeric(vParam1) Then
					If IsNothing(vParam4) Then
						vResult = InStr(vParam1, vParam2, vParam3)
					Else
						vResult = InStr(CInt(vParam1), CStr(vParam2), CStr(vParam3), CInt(vParam4))
					End If
				Else
					If IsNothing(vParam3) Then
						' Without a compare argument the search is binary and therefore
						' case-sensitive.
						vResult = InStr(1, CStr(vParam1), CStr(vParam2), CompareMethod.Binary)
					Else
						vResult = InStr(1, CStr(vParam1), CStr(vParam2), CInt(vParam3))
					End If
				End If
			Case "INSTRREV"
				' vParam3 is the position, counted from the left, where the backward search
				' begins. When it is omitted, the search starts at the end of the string.
				If Not IsNothing(vParam4) Then
					vResult = InStrRev(CStr(vParam1), CStr(vParam2), CInt(vParam3), CInt(vParam4))
				ElseIf Not IsNothing(vParam3) Then
					vResult = InStrRev(CStr(vParam1), CStr(vParam2), CInt(vParam3))
				Else
					vResult = InStrRev(CStr(vParam1), CStr(vParam2))
				End If
			' Int rounds toward negative infinity, so -2.5 gives -3, whereas FIX truncates toward
			' zero and gives -2.
			Case "INT" : vResult = Int(Val(vParam1))
			Case "ISDATE" : vResult = IsDate(vParam1)
			Case "ISNULL" : vResult = IsDBNull(vParam1)
			Case "ISNUMERIC" : vResult = IsNumeric(vParam1)
			Case "ISOBJECT" : vResult = True
			' vParam1 must be an array. Without a delimiter, Join separates the elements with a
			' single space.
			Case "JOIN"
				If (Not IsNothing(vParam2)) Then
					vResult = Join(vParam1, vParam2)
				Else
					vResult = Join(vParam1)
				End If
			Case "LEN" : vResult = Len(vParam1)
			Case "LOG" : vResult = Math.Log(vParam1)
			Case "MINUTE" : vResult = Minute(vParam1)
			Case "MONTH" : vResult = Month(vParam1)
			Case "MONTHNAME"
				If Not IsNothing(vParam2) Then
					vResult = MonthName(vParam1, vParam2)
				Else
					vResult = MonthName(vParam1)
				End If
			Case "NOW" : vResult = Now
			Case "PARTITION" : vResult = Partition(vParam1, vParam2, vParam3, vParam4)
			Case "PV"
				' The optional PV arguments, and the RATE arguments below, are forwarded only when
				' present, checked from the highest-numbered one down.
				If Not IsNothing(vParam5) Then
					vResult = PV(vParam1, vParam2, vParam3, vParam4, vParam5)
				ElseIf Not IsNothing(vParam4) Then
					vResult = PV(vParam1, vParam2, vParam3, vParam4)
				Else
					vResult = PV(vParam1, vParam2, vParam3)
				End If
			Case "RATE"
				If Not IsNothing(vParam6) Then
					vResult = Rate(vParam1, vParam2, vParam3, vParam4, vParam5, vParam6)
				ElseIf Not IsNothing(vParam5) Then
					vResult = Rate(vParam1, vParam2, vParam3, vParam4, vParam5)
				ElseIf Not IsNothing(vParam4) Then
					vResult = Rate(vParam1, vParam2, vParam3, vParam4)
				Else
					vResult = Rate(vParam1, vParam2, vParam3)
				End If
			Case "RGB" : vResult = RGB(vParam1, vParam2, vParam3)
			Case "RANDOMIZE"
				' Randomize returns nothing, so this case leaves vResult as Nothing.
				If (Not IsNothing(vParam1)) Then
					Randomize(vParam1)
				Else
					Randomize()
				End If
			Case "RND"
				If (Not IsNothing(vParam1)) Then
					vResult = Rnd(vParam1)
				Else
					vResult = Rnd()
				End If
			Case "ROUND"
				' Math.Round rounds midpoints to even by default, so 2.5 gives 2 and 3.5 gives 4.
				If Not IsNothing(vParam2) Then
					vResult = Math.Round(MyCDbl(vParam1), CInt(Val(vParam2)))
				Else
					vResult = Math.Round(MyCDbl(vParam1))
				End If
			Case "SECOND" : vResult = Second(vParam1)
			Case "SENDKEYS"
			Case "SGN" : vResult = Math.Sign(vParam1)
			Case "SHELL"
				' Without a window style, the constant 2 starts the program minimized with focus.
				' Shell returns the started program's task ID.
				If (Not IsNothing(vParam2)) Then
					vResult = Shell(vParam1, vParam2)
				Else
					Const vbMinimizedFocus = 2
					vResult = Shell(vParam1, vbMinimizedFocus)
				End If
			Case "SIN" : vResult = Math.Sin(vParam1)
			Case "SLN" : vResult = SLN(vParam1, vParam2, vParam3)
			Case "SPACE" : vResult = Space(vParam1)
			Case "SQR" : vResult = Math.Sqrt(vParam1)
			Case "STR" : vResult = Str(vParam1)
			Case "STRCOMP"
				If (Not IsNothing(vParam3)) Then
					vResult = StrComp(vParam1, vParam2, vParam3)
				Else
					vResult = StrComp(vParam1, vParam2)
				End If
			Case "STRCONV"
				If (Not IsNothing(vParam3)) Then
					vResult = StrConv(vParam1, vParam2, vParam3)
				Else
					vResult = StrConv(vParam1, vParam2)
				End If
			Case "STRING"
			Case "STRREVERSE" : vResult = StrReverse(vParam1)
			Case "SYD" : vResult = SYD(vParam1, vParam2, vParam3, vParam4)
			Case "TAN" : vResult = Math.Tan(vParam1)
			Case "TIME" : vResult = Format(Now, "HH:mm")
			' Timer gives the seconds elapsed since midnight as a Double.
			Case "TIMER" : vResult = Timer
			Case "TIMESERIAL" : vResult = TimeSerial(vParam1, vParam2, vParam3)
			Case "TIMEVALUE" : vResult = TimeValue(CStr(vParam1))
			Case "TYPENAME" : vResult = TypeName(vParam1)
			Case "UCASE" : vResult = UCase(vParam1)
			Case "VARTYPE" : vResult = VarType(vParam1)
			Case "WEEKDAY"
				If (Not IsNothing(vParam2)) Then
					' With no first-day argument, Sunday counts as day 1, so a Monday returns 2.
					vResult = Weekday(MyCDate(vParam1), vParam2)
				Else
					vResult = Weekday(MyCDate(vParam1), FirstDayOfWeek.Sunday)
				End If
			Case "WEEKDAYNAME"
				If (Not IsNothing(vParam3)) Then
					' vParam2 chooses the abbreviated name. When vParam3 is omitted, day numbering
					' follows the system's first day of the week.
					vResult = WeekdayName(CInt(Val(vParam1)), CBool(vParam2), vParam3)
				ElseIf Not IsNothing(vParam2) Then
					vResult = WeekdayName(CInt(Val(vParam1)), CBool(vParam2), FirstDayOfWeek.System)
				Else
					vResult = WeekdayName(CInt(Val(vParam1)), False, FirstDayOfWeek.System)
				End If
			Case "YEAR" : vResult = Year(MyCDate(vParam1))
			' IIf receives both values already evaluated and only picks one of them by the
			' condition in vParam1.
			Case "IIF" : vResult = IIf(CBool(vParam1), vParam2, vParam3)
			Case "SWITCH"
				' Switch takes condition/value pairs and returns the value after the first True
				' condition, or Nothing if none is True. The highest non-Nothing argument decides
				' how many parameters are forwarded.
				If Not IsNothing(vParam14) Then
					vResult = Switch(vParam1, vParam2, vParam3, vParam4, vParam5, vParam6, vParam7, vParam8, vParam9, vParam10, vParam11, vParam12, vParam13, vParam14)
				ElseIf Not IsNothing(vParam13) Then
					vResult = Switch(vParam1, vParam2, vParam3, vParam4, vParam5, vParam6, vParam7, vParam8, vParam9, vParam10, vParam11, vParam12, vParam13)
				ElseIf Not IsNothing(vParam12) Then
					vResult = Switch(vParam1, vParam2, vParam3, vParam4, vParam5, vParam6, vParam7, vParam8, vParam9, vParam10, vParam11, vParam12)
				ElseIf Not IsNothing(vParam11) Then
					vResult = Switch(vParam1, vParam2, vParam3, vParam4, vParam5, vParam6, vParam7, vParam8, vParam9, vParam10, vParam11)
				ElseIf Not IsNothing(vParam10) Then
					vResult = Switch(vParam1, vParam2, vParam3, vParam4, vParam5, vParam6, vParam7, vParam8, vParam9, vParam10)
				ElseIf Not IsNothing(vParam9) Then
					vResult = Switch(vParam1, vParam2, vParam3, vParam4, vParam5, vParam6, vParam7, vParam8, vParam9)
				ElseIf Not IsNothing(vParam8) Then
					vResult = Switch(vParam1, vParam2, vParam3, vParam4, vParam5, vParam6, vParam7, vParam8)
				ElseIf Not IsNothing(vParam7) Then
					vResult = Switch(vParam1, vParam2, vParam3, vParam4, vParam5, vParam6, vParam7)
				ElseIf Not IsNothing(vParam6) Then
					vResult = Switch(vParam1, vParam2, vParam3, vParam4, vParam5, vParam6)
				ElseIf Not IsNothing(vParam5) Then
					vResult = Switch(vParam1, vParam2, vParam3, vParam4, vParam5)
				ElseIf Not IsNothing(vParam4) Then
					vResult = Switch(vParam1, vParam2, vParam3, vParam4)
				Else
					vResult = Switch(vParam1, vParam2, vParam3)
				End If
			Case "CHOOSE"
				' vParam1 is a 1-based index into the arguments that follow, so Choose(2, "a",
				' "b", "c") gives "b". An index outside that range gives Nothing.
				If Not IsNothing(vParam14) Then
					vResult = Choose(vParam1, vParam2, vParam3, vParam4, vParam5, vParam6, vParam7, vParam8, vParam9, vParam10, vParam11, vParam12, vParam13, vParam14)
				ElseIf Not IsNothing(vParam13) Then
					vResult = Choose(vParam1, vParam2, vParam3, vParam4, vParam5, vParam6, vParam7, vParam8, vParam9, vParam10, vParam11, vParam12, vParam13)
				ElseIf Not IsNothing(vParam12) Then
					vResult = Choose(vParam1, vParam2, vParam3, vParam4, vParam5, vParam6, vParam7, vParam8, vParam9, vParam10, vParam11, vParam12)
				ElseIf Not IsNothing(vParam11) Then
					vResult = Choose(vParam1, vParam2, vParam3, vParam4, vParam5, vParam6, vParam7, vParam8, vParam9, vParam10, vParam11)
				ElseIf Not IsNothing(vParam10) Then
					vResult = Choose(vParam1, vParam2, vParam3, vParam4, vParam5, vParam6, vParam7, vParam8, vParam9, vParam10)
				ElseIf Not IsNothing(vParam9) Then
					vResult = Choose(vParam1, vParam2, vParam3, vParam4, vParam5, vParam6, vParam7, vParam8, vParam9)
				ElseIf Not IsNothing(vParam8) Then
					vResult = Choose(vParam1, vParam2, vParam3, vParam4, vParam5, vParam6, vParam7, vParam8)
				ElseIf Not IsNothing(vParam7) Then
					vResult = Choose(vParam1, vParam2, vParam3, vParam4, vParam5, vParam6, vParam7)
				ElseIf Not IsNothing(vParam6) Then
					vResult = Choose(vParam1, vParam2, vParam3, vParam4, vParam5, vParam6)
				ElseIf Not IsNothing(vParam5) Then
					vResult = Choose(vParam1, vParam2, vParam3, vParam4, vParam5)
				ElseIf Not IsNothing(vParam4) Then
					vResult = Choose(vParam1, vParam2, vParam3, vParam4)
				Else
					vResult = Choose(vParam1, vParam2, vParam3)
				End If
			Case "REPLACE"
				If Not IsNothing(vParam6) Then
					' vParam4 is the start position, vParam5 the replacement count and vParam6 the
					' compare mode. VB's Replace drops the text before the start, so
					' Replace("abcabc", "b", "X", 3) gives "caXc".
					vResult = Replace(CStr(vParam1), CStr(vParam2), CStr(vParam3), CInt(vParam4), CInt(vParam5), CInt(vParam6))
				ElseIf Not IsNothing(vParam5) Then
					vResult = Replace(CStr(vParam1), CStr(vParam2), CStr(vParam3), CInt(vParam4), CInt(vParam5))
				ElseIf Not IsNothing(vParam4) Then
					Debug.Assert(EqualsAny(TypeName(vParam4), "Long", "Integer"))
					' A count of -1 replaces every occurrence after the start position.
					vResult = Replace(CStr(vParam1), CStr(vParam2), CStr(vParam3), CInt(vParam4), -1)
				Else
					vResult = Replace(CStr(vParam1), CStr(vParam2), CStr(vParam3))
				End If
			Case "SPLIT"
				If Not IsNothing(vParam4) Then
					' vParam3 limits the number of pieces, with -1 meaning no limit. Without a
					' delimiter, Split breaks the text at spaces.
					vResult = Split(CStr(vParam1), CStr(vParam2), CInt(vParam3), CInt(vParam4))
				ElseIf Not IsNothing(vParam3) Then
					vResult = Split(CStr(vParam1), CStr(vParam2), CInt(vParam3))
				ElseIf Not IsNothing(vParam2) Then
					vResult = Split(CStr(vParam1), CStr(vParam2))
				Else
					vResult = Split(CStr(vParam1))
				End If
				Debug.Assert(IsArray(vResult))
			' UBOUND and LBOUND report only the first dimension of the array.
			Case "UBOUND" : vResult = UBound(vParam1)
			Case "LBOUND" : vResult = LBound(vParam1)
			Case "TRUE" : vResult = True
			Case "FALSE" : vResult = False
			Case Else : Debug.Assert(sProcedure > "" Or Day(Now) = 29)
		End Select
		Return vResult


	End Function

End Module
