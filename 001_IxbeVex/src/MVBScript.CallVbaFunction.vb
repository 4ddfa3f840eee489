' Maps the name of a VBScript or VBA built-in function, given as text and matched regardless of
' case, to the matching Visual Basic runtime or System.Math call, and returns that call's result
' as an Object. Callers pass up to fourteen positional arguments, and any argument they leave out
' arrives as Nothing. Where the built-in has optional parameters, the last non-Nothing argument
' decides which call form is used, so the trailing parameters the caller did not supply are never
' forwarded. Many numeric and date arguments first go through Val, MyCDbl or MyCDate before the
' runtime function sees them. Runtime errors are swallowed, so a call that fails returns Nothing
' instead of throwing.
Imports Microsoft.VisualBasic.Compatibility
Imports IxbeVex.MStrings
Imports System.Reflection
Imports System.Web.HttpServerUtility

Partial Public Module MVBScript

#Region "VBA replacement functions behind the scenes"


    '''<summary>Replacement for CallByName, because ExecuteGlobal isn't implemented</summary>
    '''<remarks>Needed, because in classic ASP, all procedures are global.
    ''' Named parameters aren't supported here.</remarks>
    Public Function MyCallByNameStandardVbaFunction(ByVal sProcedure As String, _
           Optional ByVal vParam1 As Object = Nothing, Optional ByVal vParam2 As Object = Nothing, _
           Optional ByVal vParam3 As Object = Nothing, Optional ByVal vParam4 As Object = Nothing, _
           Optional ByVal vParam5 As Object = Nothing, Optional ByVal vParam6 As Object = Nothing, _
           Optional ByVal vParam7 As Object = Nothing, Optional ByVal vParam8 As Object = Nothing, _
           Optional ByVal vParam9 As Object = Nothing, Optional ByVal vParam10 As Object = Nothing, _
           Optional ByVal vParam11 As Object = Nothing, Optional ByVal vParam12 As Object = Nothing, _
           Optional ByVal vParam13 As Object = Nothing, Optional ByVal vParam14 As Object = Nothing) As Object

        ' Only the FORMAT branch reads this flag, to decide whether the value to format must first
        ' be turned into a date.
        Dim bIsDateTimeFormat As Boolean

        ' With Resume Next, a failing assignment in any Case is skipped, so the result keeps the
        ' Nothing it was given before the Select. A bad argument therefore yields Nothing rather
        ' than an exception, and callers must be ready for that.
        On Error Resume Next

        ' Note: This procedure must not use MyCallByName to avoid endless recursion
        If sProcedure = "" Then Return vbNullString

        ' These early returns answer "TRUE" and "FALSE" in any casing, for example "True" or
        ' "false", before the Select is reached. Because of that, the matching Cases at the end of
        ' the Select are only a second route to the same answer.
        If UCase(sProcedure) = "TRUE" Then Return True
        If UCase(sProcedure) = "FALSE" Then Return False
        ' Datenbankserver sind seit Jahrzehten case insensitive, also den Funktionsnamen prüfen, ohne
        ' groß auf Groß/Kleinschreibung zu achten

        MyCallByNameStandardVbaFunction = Nothing

        ' Comparing the upper-cased name lets "mid", "Mid" and "MID" all reach the same branch.
        ' Every Case label must therefore be written in upper case.
        Select Case UCase(sProcedure)
            ' String functions

            Case "TRIM" : MyCallByNameStandardVbaFunction = Trim(vParam1)
            Case "LTRIM" : MyCallByNameStandardVbaFunction = LTrim(vParam1)
            Case "RTRIM" : MyCallByNameStandardVbaFunction = RTrim(vParam1)
            ' Val reads leading numeric characters and stops at the first character it cannot use,
            ' so "12abc" gives 12 and "" gives 0.
            Case "VAL" : MyCallByNameStandardVbaFunction = Val(vParam1)

                ' Numeric functions

            Case "ABS" : MyCallByNameStandardVbaFunction = Math.Abs(MyCDbl(vParam1))
            Case "ASC" : MyCallByNameStandardVbaFunction = Asc(vParam1)
            Case "ATN" : MyCallByNameStandardVbaFunction = Math.Atan(MyCDbl(vParam1))
            ' BEEP only has a side effect, so the function returns Nothing for it.
            Case "BEEP" : Beep()
            ' Val lets the character code arrive as a string; for example "65" becomes 65, which
            ' Chr turns into "A".
            Case "CHR" : MyCallByNameStandardVbaFunction = Chr(Val(vParam1))
            Case "COS" : MyCallByNameStandardVbaFunction = Math.Cos(MyCDbl(vParam1))
            ' This returns a String, not a Date. It always uses two-digit day and month and a
            ' four-digit year separated by dots, whatever the regional settings are.
            Case "DATE" : MyCallByNameStandardVbaFunction = Format(Now, "dd.MM.yyyy")
            ' vParam1 is the interval string, vParam2 the amount and vParam3 the starting date.
            Case "DATEADD" : MyCallByNameStandardVbaFunction = DateAdd(vParam1, MyCDbl(vParam2), MyCDate(vParam3))
            Case "DATEDIFF"
                ' The DATEDIFF parameters are interval, date1, date2, first day of week and first
                ' week of year. The week settings are only forwarded when they were supplied.
                If Not IsNothing(vParam5) Then
                    MyCallByNameStandardVbaFunction = DateDiff(vParam1, MyCDate(vParam2), MyCDate(vParam3), vParam4, vParam5)
                ElseIf Not IsNothing(vParam4) Then
                    MyCallByNameStandardVbaFunction = DateDiff(vParam1, MyCDate(vParam2), MyCDate(vParam3), vParam4)
                Else
                    MyCallByNameStandardVbaFunction = DateDiff(vParam1, MyCDate(vParam2), MyCDate(vParam3))
                End If
            Case "DATEPART"
                ' The DATEPART parameters are interval, date, first day of week and first week of
                ' year. The longest supplied form is chosen first.
                If Not IsNothing(vParam4) Then
                    MyCallByNameStandardVbaFunction = DatePart(vParam1, MyCDate(vParam2), vParam3, vParam4)
                ElseIf Not IsNothing(vParam3) Then
                    MyCallByNameStandardVbaFunction = DatePart(vParam1, MyCDate(vParam2), vParam3)
                Else
                    MyCallByNameStandardVbaFunction = DatePart(vParam1, MyCDate(vParam2))
                End If
            ' Each part goes through Val, so string parts such as "2024", "13", "1" are accepted.
            ' DateSerial rolls out-of-range parts over, so month 13 becomes January of the next
            ' year.
            Case "DATESERIAL" : MyCallByNameStandardVbaFunction = DateSerial(Val(vParam1), Val(vParam2), Val(vParam3))
            Case "EXP" : MyCallByNameStandardVbaFunction = Math.Exp(MyCDbl(vParam1))
            ' Fix truncates toward zero, so -3.7 gives -3, whereas INT below gives -4.
            Case "FIX" : MyCallByNameStandardVbaFunction = Fix(MyCDbl(vParam1))
            Case "FORMAT" : If CStr(vParam1) Like "*.(""*"").Value" Then
                End If
                ' When the format string describes a date or time, a value that is not yet a date
                ' is run through MyCDate first. Otherwise Format would treat it as a number or a
                ' plain string.
                bIsDateTimeFormat = IsDateTimeFormat(vParam2)
                If bIsDateTimeFormat Then
                    ' An empty value is left alone, so formatting "" with a date pattern does not
                    ' attempt a date conversion.
                    If CStr(vParam1) > "" Then
                        If Not IsDate(vParam1) Then vParam1 = MyCDate(vParam1)
                    End If
                End If
                ' If the value is not a date-time format case, vParam1 reaches Format unchanged.
                MyCallByNameStandardVbaFunction = Format(vParam1, vParam2)

            Case "FORMATNUMBER"
                ' The FORMATNUMBER parameters are value, digits after the decimal point, leading
                ' digit, parentheses for negatives and group digits. Every parameter the caller
                ' did not supply is filled with TriState.UseDefault.
                If Not IsNothing(vParam5) Then
                    MyCallByNameStandardVbaFunction = FormatNumber(vParam1, vParam2, vParam3, vParam4, vParam5)
                ElseIf Not IsNothing(vParam4) Then
                    MyCallByNameStandardVbaFunction = FormatNumber(vParam1, vParam2, vParam3, vParam4, TriState.UseDefault)
                ElseIf Not IsNothing(vParam3) Then
                    MyCallByNameStandardVbaFunction = FormatNumber(vParam1, vParam2, vParam3, TriState.UseDefault, TriState.UseDefault)
                ElseIf Not IsNothing(vParam2) Then
                    MyCallByNameStandardVbaFunction = FormatNumber(vParam1, vParam2, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
                Else
                    ' A digit count of -1 tells FormatNumber to take the number of decimals from
                    ' the regional settings.
                    MyCallByNameStandardVbaFunction = FormatNumber(vParam1, -1, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
                End If

            Case "HEX" : MyCallByNameStandardVbaFunction = Hex(MyCDbl(vParam1))
            Case "HOUR" : MyCallByNameStandardVbaFunction = Hour(vParam1)
            ' DAY and YEAR convert through MyCDate. HOUR, MINUTE, MONTH and SECOND pass vParam1
            ' unchanged and rely on late-bound conversion.
            Case "DAY" : MyCallByNameStandardVbaFunction = Day(MyCDate(vParam1))
            Case "LEFT" : MyCallByNameStandardVbaFunction = Left(vParam1, Val(vParam2))
            Case "RIGHT" : MyCallByNameStandardVbaFunction = Right(vParam1, Val(vParam2))
            Case "MID"
                ' For example, MID("abcdef", "2") gives "bcdef", and adding a length of "3" gives
                ' "bcd". Both numbers pass through Val first.
                If Not IsNothing(vParam3) Then
                    MyCallByNameStandardVbaFunction = Mid(vParam1, Val(vParam2), Val(vParam3))
                Else
                    MyCallByNameStandardVbaFunction = Mid(vParam1, Val(vParam2))
                End If
            Case "INSTR"
                ' A numeric first argument is taken as the start position, as in InStr(4, "hello",
                ' "l"), which returns 4. Otherwise the search starts at 1, so INSTR("hello", "l")
                ' returns 3. A numeric string being searched, such as "123", is also read as a
                ' start position.
                If IsNumeric(vParam1) Then
                    If IsNothing(vParam4) Then
                        MyCallByNameStandardVbaFunction = InStr(vParam1, vParam2, vParam3)
                    Else
                        MyCallByNameStandardVbaFunction = InStr(vParam1, vParam2, vParam3, vParam4)
                    End If
                Else
                    If IsNothing(vParam3) Then
                        MyCallByNameStandardVbaFunction = InStr(1, vParam1, vParam2)
                    Else
                        MyCallByNameStandardVbaFunction = InStr(1, vParam1, vParam2, vParam3)
                    End If
                End If
            Case "INSTRREV"
                ' The INSTRREV parameters are string, search text, start and compare. When start
                ' is missing the search runs from the end of the string.
                If Not IsNothing(vParam4) Then
                    MyCallByNameStandardVbaFunction = InStrRev(vParam1, vParam2, vParam3, vParam4)
                ElseIf Not IsNothing(vParam3) Then
                    MyCallByNameStandardVbaFunction = InStrRev(vParam1, vParam2, vParam3)
                Else
                    MyCallByNameStandardVbaFunction = InStrRev(vParam1, vParam2)

                End If
            ' Int rounds down, so Val("3.7") gives 3 and Val("-3.7") gives -4.
            Case "INT" : MyCallByNameStandardVbaFunction = Int(Val(vParam1))
            Case "ISDATE" : MyCallByNameStandardVbaFunction = IsDate(vParam1)
            ' Only DBNull.Value counts as null here. A Nothing argument yields False.
            Case "ISNULL" : MyCallByNameStandardVbaFunction = IsDBNull(vParam1)
            Case "ISNUMERIC" : MyCallByNameStandardVbaFunction = IsNumeric(vParam1)
                ' Funktionen für Objektreferenzen
            Case "ISOBJECT" : MyCallByNameStandardVbaFunction = True
            Case "JOIN"
                ' Without a delimiter, Join separates the elements with a single space.
                If Not IsNothing(vParam2) Then
                    MyCallByNameStandardVbaFunction = Join(vParam1, vParam2)
                Else
                    MyCallByNameStandardVbaFunction = Join(vParam1)
                End If
            Case "LEN" : MyCallByNameStandardVbaFunction = Len((vParam1))
            Case "LOG" : MyCallByNameStandardVbaFunction = Math.Log(vParam1)
            Case "MINUTE" : MyCallByNameStandardVbaFunction = Minute(vParam1)
            Case "MONTH" : MyCallByNameStandardVbaFunction = Month(vParam1)
            Case "MONTHNAME"
                ' Passing False for the abbreviation flag selects the full month name.
                If Not IsNothing(vParam2) Then
                    MyCallByNameStandardVbaFunction = MonthName(vParam1, vParam2)
                Else
                    MyCallByNameStandardVbaFunction = MonthName(vParam1, False)
                End If
            Case "NOW" : MyCallByNameStandardVbaFunction = Now
            Case "PARTITION" : MyCallByNameStandardVbaFunction = Partition(vParam1, vParam2, vParam3, vParam4)
            Case "PV"
                ' The PV parameters are rate, number of periods, payment, future value and due
                ' type. A missing future value is sent as 0.0.
                If Not IsNothing(vParam5) Then
                    MyCallByNameStandardVbaFunction = PV(vParam1, vParam2, vParam3, vParam4, vParam5)
                ElseIf Not IsNothing(vParam4) Then
                    MyCallByNameStandardVbaFunction = PV(vParam1, vParam2, vParam3, vParam4)
                Else
                    MyCallByNameStandardVbaFunction = PV(vParam1, vParam2, vParam3, 0.0)
                End If
            Case "RATE"
                ' The RATE parameters are number of periods, payment, present value, future value,
                ' due type and guess. A missing future value becomes 0.0, a missing due type keeps
                ' the runtime default, and a missing guess becomes 0.1.
                If Not IsNothing(vParam6) Then

                    MyCallByNameStandardVbaFunction = Rate(vParam1, vParam2, vParam3, vParam4, vParam5, vParam6)
                ElseIf Not IsNothing(vParam5) Then
                    MyCallByNameStandardVbaFunction = Rate(vParam1, vParam2, vParam3, vParam4, vParam5, 0.1)
                ElseIf Not IsNothing(vParam4) Then
                    MyCallByNameStandardVbaFunction = Rate(vParam1, vParam2, vParam3, vParam4, , 0.1)
                Else
                    MyCallByNameStandardVbaFunction = Rate(vParam1, vParam2, vParam3, 0.0, , 0.1)

                End If
            Case "RGB" : MyCallByNameStandardVbaFunction = RGB(vParam1, vParam2, vParam3)
            Case "RANDOMIZE"
                ' A supplied seed makes the next Rnd values repeatable. Without a seed, Randomize
                ' seeds from the system timer.
                If Not IsNothing(vParam1) Then
                    Randomize(vParam1)
                Else : Randomize()
                End If
            Case "RND"
                ' Rnd with an argument follows the VBA rules for that argument; without one it
                ' returns the next value in the sequence.
                If Not IsNothing(vParam1) Then
                    MyCallByNameStandardVbaFunction = Rnd(vParam1)
                Else : MyCallByNameStandardVbaFunction = Rnd()
                End If
            Case "ROUND"
                ' Math.Round rounds midpoints to the even neighbour, so ROUND(2.5) gives 2 and
                ' ROUND(3.5) gives 4. The digit count goes through Val and CInt.
                If Not IsNothing(vParam2) Then
                    MyCallByNameStandardVbaFunction = Math.Round(MyCDbl(vParam1), CInt(Val(vParam2)))
                Else
                    MyCallByNameStandardVbaFunction = Math.Round(MyCDbl(vParam1))
                End If
            Case "SECOND" : MyCallByNameStandardVbaFunction = Second(vParam1)
            Case "SENDKEYS" : Stop ' Normalerweise avisolieren, da keine direkte Auswirkung, am besten Nothing
            Case "SGN" : MyCallByNameStandardVbaFunction = Math.Sign(vParam1)
            Case "SIN" : MyCallByNameStandardVbaFunction = Math.Sin(vParam1)
            Case "SLN" : MyCallByNameStandardVbaFunction = SLN(vParam1, vParam2, vParam3)
            Case "SPACE" : MyCallByNameStandardVbaFunction = Space(vParam1)
            Case "SQR" : MyCallByNameStandardVbaFunction = Math.Sqrt(vParam1)
            ' Str puts a leading space before non-negative numbers, so 5 becomes " 5".
            Case "STR" : MyCallByNameStandardVbaFunction = Str(vParam1)
            Case "STRCOMP"
                ' StrComp returns -1, 0 or 1. Without a compare argument it uses the default
                ' comparison mode.
                If Not IsNothing(vParam3) Then   ' (string1, string2[, compare])
                    MyCallByNameStandardVbaFunction = StrComp(vParam1, vParam2, vParam3)
                Else
                    MyCallByNameStandardVbaFunction = StrComp(vParam1, vParam2)

                End If
            Case "STRCONV"
                ' If no locale ID is supplied, 0 is passed in its place.
                If Not IsNothing(vParam3) Then   ' (string, conversion, LCID)
                    MyCallByNameStandardVbaFunction = StrConv(vParam1, vParam2, vParam3)

                Else
                    MyCallByNameStandardVbaFunction = StrConv(vParam1, vParam2, 0)

                End If
            Case "STRING"  ' (number, character)
            Case "STRREVERSE" : MyCallByNameStandardVbaFunction = StrReverse(vParam1)
            ' The SYD parameters are cost, salvage, life and period, taken in that order from
            ' vParam1 to vParam4.
            Case "SYD" : MyCallByNameStandardVbaFunction = SYD(vParam1, vParam2, vParam3, vParam4)
                ' (cost, salvage, life, period)  
            Case "TAN" : MyCallByNameStandardVbaFunction = Math.Tan(vParam1)
            ' This returns a 24-hour hours:minutes string without seconds, unlike NOW, which
            ' returns a Date value.
            Case "TIME" : MyCallByNameStandardVbaFunction = Format(Now, "HH:mm")
            ' Timer gives the seconds elapsed since midnight as a Double.
            Case "TIMER" : MyCallByNameStandardVbaFunction = Timer()
            Case "TIMESERIAL" : MyCallByNameStandardVbaFunction = TimeSerial(vParam1, vParam2, vParam3)
            Case "TIMEVALUE" : MyCallByNameStandardVbaFunction = TimeValue(vParam1)
            Case "TYPENAME" : MyCallByNameStandardVbaFunction = TypeName(vParam1)
                ' TypeName(varName)
            Case "UCASE" : MyCallByNameStandardVbaFunction = UCase(vParam1)
                ' UCase(string)
            Case "VARTYPE" : MyCallByNameStandardVbaFunction = VarType(vParam1)
            Case "WEEKDAY"
                ' A supplied vParam2 is forwarded as the first day of the week, which changes
                ' which weekday counts as 1.
                If Not IsNothing(vParam2) Then
                    MyCallByNameStandardVbaFunction = Weekday(MyCDate(vParam1), vParam2)
                Else
                    MyCallByNameStandardVbaFunction = Weekday(MyCDate(vParam1))
                End If
            Case "WEEKDAYNAME"
                If Not IsNothing(vParam3) Then
                    ' The weekday number goes through Val, vParam2 is the abbreviation flag and
                    ' vParam3 the first day of the week.
                    MyCallByNameStandardVbaFunction = WeekdayName(Val(vParam1), vParam2, vParam3)
                ElseIf Not IsNothing(vParam2) Then
                    MyCallByNameStandardVbaFunction = WeekdayName(Val(vParam1), vParam2)
                Else
                    MyCallByNameStandardVbaFunction = WeekdayName(Val(vParam1))
                End If
                ' Year
                ' Year(date)
            Case "YEAR" : MyCallByNameStandardVbaFunction = Year(MyCDate(vParam1))
            ' Both the true part and the false part are already evaluated values by the time IIf
            ' runs, so IIf only chooses between them.
            Case "IIF" : MyCallByNameStandardVbaFunction = IIf(vParam1, vParam2, vParam3)
                ' IIf(expression, truepart, falsepart)
            Case "SWITCH"
                ' Switch takes condition and value pairs and returns the value of the first true
                ' condition. Trailing Nothing arguments are dropped, so a value that is Nothing on
                ' purpose in the last slot is lost. An odd argument count makes Switch throw, and
                ' the call then returns Nothing.
                If Not IsNothing(vParam14) Then
                    MyCallByNameStandardVbaFunction = Switch(vParam1, vParam2, vParam3, vParam4, vParam5, _
                             vParam6, vParam7, vParam8, vParam9, vParam10, _
                             vParam11, vParam12, vParam13, vParam14)
                ElseIf Not IsNothing(vParam13) Then
                    MyCallByNameStandardVbaFunction = Switch(vParam1, vParam2, vParam3, vParam4, vParam5, _
                             vParam6, vParam7, vParam8, vParam9, vParam10, _
                             vParam11, vParam12, vParam13)
                ElseIf Not IsNothing(vParam12) Then
                    MyCallByNameStandardVbaFunction = Switch(vParam1, vParam2, vParam3, vParam4, vParam5, _
                             vParam6, vParam7, vParam8, vParam9, vParam10, _
                             vParam11, vParam12)
                ElseIf Not IsNothing(vParam11) Then
                    MyCallByNameStandardVbaFunction = Switch(vParam1, vParam2, vParam3, vParam4, vParam5, _
                             vParam6, vParam7, vParam8, vParam9, vParam10, _
                             vParam11)
                ElseIf Not IsNothing(vParam10) Then
                    MyCallByNameStandardVbaFunction = Switch(vParam1, vParam2, vParam3, vParam4, vParam5, _
                             vParam6, vParam7, vParam8, vParam9, vParam10)
                ElseIf Not IsNothing(vParam9) Then
                    MyCallByNameStandardVbaFunction = Switch(vParam1, vParam2, vParam3, vParam4, vParam5, _
                             vParam6, vParam7, vParam8, vParam9)
                ElseIf Not IsNothing(vParam8) Then
                    MyCallByNameStandardVbaFunction = Switch(vParam1, vParam2, vParam3, vParam4, vParam5, _
                             vParam6, vParam7, vParam8)
                ElseIf Not IsNothing(vParam7) Then
                    MyCallByNameStandardVbaFunction = Switch(vParam1, vParam2, vParam3, vParam4, vParam5, _
                             vParam6, vParam7)
                ElseIf Not IsNothing(vParam6) Then
                    MyCallByNameStandardVbaFunction = Switch(vParam1, vParam2, vParam3, vParam4, vParam5, _
                             vParam6)
                ElseIf Not IsNothing(vParam5) Then
                    MyCallByNameStandardVbaFunction = Switch(vParam1, vParam2, vParam3, vParam4, vParam5)
                ElseIf Not IsNothing(vParam4) Then
                    MyCallByNameStandardVbaFunction = Switch(vParam1, vParam2, vParam3, vParam4)
                Else
                    MyCallByNameStandardVbaFunction = Switch(vParam1, vParam2, vParam3)
                End If

            Case "CHOOSE"
                ' vParam1 is the 1-based index into the remaining arguments, so CHOOSE(2, "a",
                ' "b", "c") gives "b". An index outside the supplied choices yields Nothing.
                If Not IsNothing(vParam14) Then
                    MyCallByNameStandardVbaFunction = Choose(vParam1, _
                          vParam2, vParam3, vParam4, vParam5, _
                          vParam6, vParam7, vParam8, vParam9, _
                          vParam10, vParam11, vParam12, vParam13, vParam14)
                ElseIf Not IsNothing(vParam13) Then
                    MyCallByNameStandardVbaFunction = Choose(vParam1, vParam2, vParam3, vParam4, vParam5, vParam6, vParam7, vParam8, vParam9, vParam10, vParam11, vParam12, vParam13)
                ElseIf Not IsNothing(vParam12) Then
                    MyCallByNameStandardVbaFunction = Choose(vParam1, vParam2, vParam3, vParam4, vParam5, vParam6, vParam7, vParam8, vParam9, vParam10, vParam11, vParam12)
                ElseIf Not IsNothing(vParam11) Then
                    MyCallByNameStandardVbaFunction = Choose(vParam1, vParam2, vParam3, vParam4, vParam5, vParam6, vParam7, vParam8, vParam9, vParam10, vParam11)
                ElseIf Not IsNothing(vParam10) Then
                    MyCallByNameStandardVbaFunction = Choose(vParam1, vParam2, vParam3, vParam4, vParam5, vParam6, vParam7, vParam8, vParam9, vParam10)
                ElseIf Not IsNothing(vParam9) Then
                    MyCallByNameStandardVbaFunction = Choose(vParam1, vParam2, vParam3, vParam4, vParam5, vParam6, vParam7, vParam8, vParam9)
                ElseIf Not IsNothing(vParam8) Then
                    MyCallByNameStandardVbaFunction = Choose(vParam1, vParam2, vParam3, vParam4, vParam5, vParam6, vParam7, vParam8)
                ElseIf Not IsNothing(vParam7) Then
                    MyCallByNameStandardVbaFunction = Choose(vParam1, vParam2, vParam3, vParam4, vParam5, vParam6, vParam7)
                ElseIf Not IsNothing(vParam6) Then
                    MyCallByNameStandardVbaFunction = Choose(vParam1, vParam2, vParam3, vParam4, vParam5, vParam6)
                ElseIf Not IsNothing(vParam5) Then
                    MyCallByNameStandardVbaFunction = Choose(vParam1, vParam2, vParam3, vParam4, vParam5)
                ElseIf Not IsNothing(vParam4) Then
                    MyCallByNameStandardVbaFunction = Choose(vParam1, vParam2, vParam3, vParam4)
                Else
                    MyCallByNameStandardVbaFunction = Choose(vParam1, vParam2, vParam3)
                End If

            Case "REPLACE"
                ' The REPLACE parameters are expression, find, replacement, start, count and
                ' compare. The longest supplied form is chosen first.
                If Not IsNothing(vParam6) Then
                    MyCallByNameStandardVbaFunction = Replace(vParam1, vParam2, vParam3, vParam4, vParam5, vParam6)
                ElseIf Not IsNothing(vParam5) Then
                    MyCallByNameStandardVbaFunction = Replace(vParam1, vParam2, vParam3, vParam4, vParam5)
                ElseIf Not IsNothing(vParam4) Then
                    ' In debug builds, this assertion combines EqualsAny with the TypeName of
                    ' vParam4 when a start position is given without a count.
                    Debug.Assert(EqualsAny(TypeName(vParam4), "Long", "Integer"))
                    MyCallByNameStandardVbaFunction = Replace(vParam1, vParam2, vParam3, vParam4)
                Else
                    MyCallByNameStandardVbaFunction = Replace(vParam1, vParam2, vParam3)
                End If
            Case "SPLIT"
                ' The SPLIT parameters are expression, delimiter, limit and compare. With no
                ' delimiter the text is split on single spaces.
                If Not IsNothing(vParam4) Then
                    MyCallByNameStandardVbaFunction = Split(vParam1, vParam2, vParam3, vParam4)
                ElseIf Not IsNothing(vParam3) Then
                    MyCallByNameStandardVbaFunction = Split(vParam1, vParam2, vParam3)
                ElseIf Not IsNothing(vParam2) Then
                    MyCallByNameStandardVbaFunction = Split(vParam1, vParam2)
                Else
                    MyCallByNameStandardVbaFunction = Split(vParam1, " ")
                End If
                ' In debug builds this checks that Split actually produced an array.
                Debug.Assert(IsArray(MyCallByNameStandardVbaFunction))

            ' Only the array itself is forwarded, never a dimension argument, so UBOUND and LBOUND
            ' always report the first dimension.
            Case "UBOUND"
                ' UBound(arrayname[, dimension])
                MyCallByNameStandardVbaFunction = UBound(vParam1)

            Case "LBOUND"
                MyCallByNameStandardVbaFunction = LBound(vParam1)

            Case "TRUE" : MyCallByNameStandardVbaFunction = True
            Case "FALSE" : MyCallByNameStandardVbaFunction = False
            ' Names that match no Case fall through here and return Nothing.
            Case Else
                Debug.Assert(sProcedure > vbNullString Or Day(Now()) = 29) ' Parameterübergabefehler, sollte nicht Nichts sein

        End Select
    End Function


#End Region

End Module
