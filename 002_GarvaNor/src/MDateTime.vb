' Recognises and converts date and date-time text: dates written with dots, dashes or slashes,
' compact eight-digit dates, dates wrapped in '#', and Russian relative periods such as "за 7
' дней". MyIsDate passes the text through a fixed series of pattern stages that share one state
' string, where "" means undecided, "0" rejected and "1" accepted. Most stages run only while that
' state is still "", so an earlier stage's verdict wins. The other functions stand alone: they
' rewrite #-delimited dates inside text, map Russian and English weekday and month names to
' numbers, detect date format strings and function names such as DATEADD, and turn relative
' periods into values counted back from Now.
Option Strict Off
Option Explicit On

Public Module MDateTime

    ''' <summary>
    ''' Returns whether sText reads as a date, and passes the parsed value and a has-time flag back
    ''' through the ByRef outputs; callers that only need the Boolean can omit both.
    ''' </summary>
    Public Function MyIsDate(ByVal sText As String, _
                             Optional ByRef dtCorrectDate_out As Date = #12:00:00 AM#, _
                             Optional ByRef bDateHasTime_out As Boolean = False _
                             ) As Boolean
        ' With Resume Next, a CDate that throws on text that matched a pattern but is not a real
        ' date skips only that assignment. The state has already been set to "1", so the function
        ' still returns True and the output keeps its earlier value.
        On Error Resume Next

        Dim iCommaPos As Integer
        Dim iDotsCount As Integer
        Dim sDateFormat1 As String
        Dim sDateFormat2 As String
        Dim sDateFormats1 As String
        Dim sDateFormats2 As String
        Dim sDateFormats3 As String
        Dim sDateFormats4 As String
        Dim sDateFormats5 As String
        Dim sDateFormats6 As String
        Dim sDateFormats7 As String
        Dim sDateFormats1Month As String
        Dim sDateFormats2Month As String
        Dim sDayPart As String
        Dim sYearPart As String
        Dim iSpacePos As Integer
        Dim sTimePart As String

        ' The outputs are reset first, so a rejected text always leaves the default Date and False
        ' in the caller's variables.
        dtCorrectDate_out = CDate(Nothing)
        bDateHasTime_out = False

        ' This is the shared verdict string described in the overview; the function's result is
        ' CBoolPS of its final value.
        Dim sProbablyFound As String
        sProbablyFound = ""

        If LikesAny(sText, True, "######", "-*") Then
            sProbablyFound = "0"
            'Minimum is like "-2" or "231101". Such values have to be treated as numbers.
        End If

        ' A quoted compact date-time, an apostrophe then eight digits, a space, hh:mm:ss and a
        ' closing apostrophe, goes through MyCDate after the surrounding quote characters are
        ' removed.
        If sText Like "'######## ##:##:##'" Then
            sProbablyFound = "1"
            dtCorrectDate_out = MyCDate(RemoveSurround(sText, """", "'", "#"))
        End If

        ' Separator-based patterns are tried in the order written, and the first match wins. Only
        ' the plain hh:mm form goes through MyCDate; every other form is stripped of quotes and
        ' '#' and then passed to CDate.
        If sProbablyFound = "" Then
            '--First search for date-time pattern
            '--Next search for date pattern
            sDateFormat1 = "##[./-]##[./-]##"
            sDateFormat2 = "##[./-]##[./-]####"
            sDateFormats1 = "##[./-]##[./-]#### ##:##"
            sDateFormats2 = "##[./-]##[./-]#### ##:##:##"
            sDateFormats3 = "####[./-]##[./-]## ##:##:##"
            sDateFormats4 = "##[./-]##[./-]#### #:##"
            sDateFormats5 = "##[./-]##[./-]#### #:##:##"
            sDateFormats6 = "####[./-]##[./-]## #:##:##"
            sDateFormats7 = "####-##-##"
            ' This matches four digits beginning "20", "21" or "22", a separator, and two digits
            ' beginning 0 or 1.
            sDateFormats1Month = "2[012]##[./-][01]#"
            ' Two digits, a separator and four digits, i.e. a month and year with no day.
            sDateFormats2Month = "##[./-]####"

            If sText Like sDateFormat1 Then
                sProbablyFound = "1"
                dtCorrectDate_out = CDate(RemoveSurround(sText, """", "'", "#"))
            ElseIf sText Like sDateFormat2 Then
                sProbablyFound = "1"
                dtCorrectDate_out = CDate(RemoveSurround(sText, """", "'", "#"))
            ElseIf sText Like sDateFormats1 Then
                sProbablyFound = "1"
                dtCorrectDate_out = MyCDate(sText)
            ElseIf sText Like sDateFormats2 Then
                sProbablyFound = "1"
                dtCorrectDate_out = CDate(RemoveSurround(sText, """", "'", "#"))
            ElseIf sText Like sDateFormats3 Then
                sProbablyFound = "1"
                dtCorrectDate_out = CDate(RemoveSurround(sText, """", "'", "#"))
            ElseIf sText Like sDateFormats4 Then
                sProbablyFound = "1"
                dtCorrectDate_out = CDate(RemoveSurround(sText, """", "'", "#"))
            ElseIf sText Like sDateFormats5 Then
                sProbablyFound = "1"
                dtCorrectDate_out = CDate(RemoveSurround(sText, """", "'", "#"))
            ElseIf sText Like sDateFormats6 Then
                sProbablyFound = "1"
                dtCorrectDate_out = CDate(RemoveSurround(sText, """", "'", "#"))
            ElseIf sText Like sDateFormats7 Then
                sProbablyFound = "1"
                dtCorrectDate_out = CDate(RemoveSurround(sText, """", "'", "#"))
            ElseIf sText Like sDateFormats1Month Then
                sProbablyFound = "1"
                dtCorrectDate_out = CDate(RemoveSurround(sText, """", "'", "#"))
            ElseIf sText Like sDateFormats2Month Then
                sProbablyFound = "1"
                dtCorrectDate_out = CDate(RemoveSurround(sText, """", "'", "#"))
            End If

            If sProbablyFound = "1" Then
                If IsNothing(dtCorrectDate_out) Then
                    dtCorrectDate_out = CDate(RemoveSurround(sText, """", "'", "#"))
                    If IsNothing(dtCorrectDate_out) Then
                        If sText Like "####-##-##" Then
                            sProbablyFound = "0"
                        Else
                            Debug.Assert(Day(Now) = 13)
                        End If
                    End If
                End If
            End If
        End If


        ' Handles VB-literal style text with exactly two '#', one at each end. The inner part is
        ' checked against the patterns assigned in the block above; that block always ran, because
        ' this block needs the state still to be "".
        If sProbablyFound = "" Then
            If StartsWith(sText, "#", False) And EndsWith(sText, "#", False) And SubstringCount(sText, "#", False, Nothing) = 2 Then
                Debug.Assert(True)
                Dim PotentialDate As String = RemoveStartAndEndSubstrs(sText, "#", "#", False)
                If LikesAny(PotentialDate, True, _
                    sDateFormat1, sDateFormat2, sDateFormats1, sDateFormats2, sDateFormats3, _
                    sDateFormats4, sDateFormats5, sDateFormats6, sDateFormats7, sDateFormats1Month, sDateFormats2Month) Then
                    sProbablyFound = "1"
                    Dim PotentialDateWithoutTimepart As String = RemoveStartAndEndSubstrs(sText, "#", "#", False)
                    ' A trailing " 00:00:00" is dropped so that a midnight literal converts as a
                    ' plain date.
                    PotentialDateWithoutTimepart = RemoveEndSubstr(PotentialDateWithoutTimepart, " 00:00:00", False, True)
                    dtCorrectDate_out = CDate(PotentialDateWithoutTimepart)
                    Debug.Assert(Year(dtCorrectDate_out) > 2000 Or Day(Now) = 8)
                End If
            End If
        End If

        ' Compact forms without separators. The pattern variables are reassigned to eight-digit
        ' shapes, so the names no longer mean what they did in the first block.
        If sProbablyFound = "" Then
            sDateFormat2 = "########"
            sDateFormats1 = "######## ##:##"
            sDateFormats2 = "######## ##:##:##"
            sDateFormats3 = "######## ##:##:##"
            sDateFormats4 = "######## #:##"
            sDateFormats5 = "######## #:##:##"
            sDateFormats6 = "######## #:##:##"

            ' A five-digit number is rejected at once, and the function returns before the time
            ' check, so bDateHasTime_out stays False.
            If sText Like "#####" Then
                sProbablyFound = "0"
                MyIsDate = CBoolPS(sProbablyFound)
                Exit Function
            ElseIf sText Like sDateFormat2 Then
                sProbablyFound = "1"
                ' Eight digits are read first as year-month-day and then as day-month-year. For
                ' example, "12345678" becomes "1234-56-78" and then "12.34.5678"; both fail
                ' IsDate, so it falls through to the checks below.
                If IsDate(Left(sText, 4) & "-" & Mid(sText, 5, 2) & "-" & Right(sText, 2)) Then
                    dtCorrectDate_out = CDate(Left(sText, 4) & "-" & Mid(sText, 5, 2) & "-" & Right(sText, 2))
                ElseIf IsDate(Left(sText, 2) & "." & Mid(sText, 3, 2) & "." & Right(sText, 4)) Then
                    dtCorrectDate_out = CDate(Left(sText, 2) & "." & Mid(sText, 3, 2) & "." & Right(sText, 4))
                Else
                    ' Eight digits beginning with 9 are rejected outright, as in the quoted
                    ' example, rather than being handed to IsDate.
                    If sText Like "9*" Then
                        'Ignore "900.120909.000.00"
                        Debug.Assert(True)
                        sProbablyFound = "0"
                    ElseIf IsDate(sText) Then
                        On Error Resume Next
                        dtCorrectDate_out = CDate(sText)
                    End If
                End If

                If IsNothing(dtCorrectDate_out) Then
                    sProbablyFound = "0"
                End If

            ElseIf sText Like sDateFormats1 Then
                sProbablyFound = "1"
                dtCorrectDate_out = MyCDate(sText)

            ElseIf sText Like sDateFormats2 Then
                sProbablyFound = "1"
                ' Dashes are inserted after the year and month, and the rest is kept, so "12345678
                ' 10:20:30" is converted as "1234-56-78 10:20:30".
                dtCorrectDate_out = CDate(Left(sText, 4) & "-" & Mid(sText, 5, 2) & "-" & Mid(sText, 7))

            ElseIf sText Like sDateFormats3 Then
                sProbablyFound = "1"
                dtCorrectDate_out = CDate(sText)

            ElseIf sText Like sDateFormats4 Then
                sProbablyFound = "1"
                dtCorrectDate_out = CDate(sText)

            ElseIf sText Like sDateFormats5 Then
                sProbablyFound = "1"
                dtCorrectDate_out = CDate(sText)

            ElseIf sText Like sDateFormats6 Then
                sProbablyFound = "1"
                dtCorrectDate_out = CDate(sText)

            End If

            If sProbablyFound = "1" Then
            End If
        End If

        ' The dot count is taken here but is only read by the IsDate fallback further down.
        iDotsCount = SubstringCount(sText, ".", False, Nothing)

        If sProbablyFound = "" Then
            ' Only the first ten characters must look like dd.mm.yyyy. IsDate still checks the
            ' whole text, but only those ten characters are converted, so any time part is dropped
            ' from the value.
            If Left(sText, 10) Like "##[./]##[./]####" Then
                If IsDate(sText) Then
                    sProbablyFound = "1"
                    dtCorrectDate_out = CDate(Left(sText, 10))
                    Debug.Assert(Year(dtCorrectDate_out) > 2000)
                End If
            ElseIf sText Like "####.##.##" Then
                If IsDate(sText) Then
                    sProbablyFound = "1"
                    dtCorrectDate_out = CDate(sText)
                End If
            ElseIf SubstringCount(sText, " / ", False, Nothing) = 1 Then
                sProbablyFound = "0" '--проверить, что это не дата на английском
            ElseIf Contains(sText, ",", False, iCommaPos) = True Then
                sYearPart = Left(sText, iCommaPos - 1)
                sDayPart = Trim(Mid(sText, iCommaPos + 1))
                If sDayPart Like "[A-ЯА-я][a-zа-я]*" Then
                    If SubstringCount(sDayPart, ".", False, Nothing) = 2 Or SubstringCount(sDayPart, "/", False, Nothing) = 2 Then
                        If IsDate(sYearPart) Then
                            Dim sRangePart1 As String = sText
                            Dim sRangePart2 As String = " - "
                            If Contains(sRangePart1, sRangePart2, False, 0) Then
                                sProbablyFound = "0"
                            Else
                                sProbablyFound = "1"
                                dtCorrectDate_out = CDate(BeforeSubstrRev(sText, ",", False, False))
                            End If
                        End If
                    End If
                End If
            End If
        End If

        ' Last-resort IsDate stage. Because IsDate accepts many numeric shapes, the steps below
        ' first reject texts with one dot or more than two dots, and texts that become numeric
        ' once commas are removed.
        If sProbablyFound = "" Then
            If IsDate(sText) Then
                If iDotsCount = 1 Then
                    sProbablyFound = "0" 'Potential solution version
                End If
                If iDotsCount > 2 Then
                    sProbablyFound = "0" 'Potential solution version
                End If
                If sProbablyFound = "" Then
                    If IsNumeric(Replace(sText, ",", "")) Then
                        sProbablyFound = "0" 'Potential solution version
                    End If
                End If
                If sProbablyFound = "" Then
                    ' When a colon is present, only the listed time or date-time shapes are
                    ' accepted; any other text with a colon stays undecided and ends as False.
                    If Contains(sText, ":", False, 0) Then
                        If LikesAny(sText, True, "##:##:##", "#:##:##", "##:##", "#:##", "####-##-## ##:##") Then
                            sProbablyFound = "1"
                            dtCorrectDate_out = CDate(sText)
                        Else
                        End If
                    Else
                        If LikesAny(sText, True, "#[.,]#", "#[.,]##", "#[.,]###", "##[.,]#") Then
                            sProbablyFound = "0" 'Potential solution version
                        ElseIf sText Like "##[.,]##" Then
                            '"87.12"
                            sProbablyFound = "0"
                        ElseIf sText Like "# - #" Then
                            sProbablyFound = "0"
                        ElseIf Trim(sText) Like "#?###" Then
                            sProbablyFound = "0"
                        ElseIf Trim(sText) Like "#?###" Then
                            sProbablyFound = "0"
                        ElseIf IsMonthName(BeforeSpace(sText)) And AfterSpace(sText) Like "[12]###" Then
                            sProbablyFound = "1"
                        Else
                            Debug.Assert(Day(Now) = 26)
                        End If
                    End If
                End If
            End If

        End If

        ' Non-digit characters are trimmed from both ends, and the remainder is tried as a date
        ' only if something was actually removed and text remains.
        If sProbablyFound = "" Then
            Dim sTextLeftPart As String
            sTextLeftPart = sText
            sTextLeftPart = Trim(RemoveStartNonNumbers(sTextLeftPart))
            sTextLeftPart = Trim(RemoveEndNonNumbers(sTextLeftPart, "", "", "", "", "", "")) 'Removes "25 мар 07" (where "мар" is recognized as month)
            If sTextLeftPart <> sText And Len(sTextLeftPart) > 0 Then
                If IsDate(sTextLeftPart) Then
                    sProbablyFound = "1"
                    dtCorrectDate_out = CDate(sTextLeftPart)
                End If
            End If
        End If

        If sProbablyFound = "" Then
            Dim sTextOnlyNumericPartWithSeparators As String
            sTextOnlyNumericPartWithSeparators = Trim(RemoveNonNumbers(sText, " ", ".", "/", ":", "", ""))
            If sTextOnlyNumericPartWithSeparators <> sText And Len(sTextOnlyNumericPartWithSeparators) > 0 Then
            End If
        End If

        If sProbablyFound = "" Then
        End If

        MyIsDate = CBoolPS(sProbablyFound)

        ' The time flag is set only for accepted texts: the text after the first space must start
        ' and end with a digit and contain a colon. For example, "... 10:20" yields "10:20" and
        ' sets the flag.
        If CBoolPS(sProbablyFound) = True Then
            If Contains(Trim(sText), " ", False, iSpacePos) Then
                sTimePart = Trim(Mid(Trim(sText), iSpacePos + 1))
                If sTimePart Like "#*#" Then
                    If Contains(sTimePart, ":", False, 0) Then
                        bDateHasTime_out = True
                    End If
                End If
            End If

            If Len(sText) = 8 Then
            End If
        End If

    End Function

    ''' <summary>
    ''' Replaces every date literal of the form '#' + ten characters + '#' with the date in sFormat
    ''' (dd.MM.yyyy by default). Candidates that fail IsDate are left unchanged.
    ''' </summary>
    Function ChangeDateFormatsInText(ByVal sText As String, Optional ByVal sFormat As String = "dd.MM.yyyy") As String
        On Error Resume Next

        Dim iPrevDateStart As Integer
        ChangeDateFormatsInText = sText
        ' The loop is capped at 1000 matches, and each search resumes one character past the
        ' previous hit. A replaced date is shorter than 12 characters, so the next search cannot
        ' restart inside the replacement.
        For i As Integer = 0 To 999
            iPrevDateStart = GetPatternIn(ChangeDateFormatsInText, "[#]????-??-??[#]", True, iPrevDateStart + 1)
            If iPrevDateStart > 0 Then
                Dim sDate As String
                ' Twelve characters is the exact length of the pattern, both '#' included, so this
                ' Mid and the later Mid(..., start + 12) cut around the whole literal.
                sDate = Mid(ChangeDateFormatsInText, iPrevDateStart, 12)
                sDate = RemoveSharps(sDate)
                If IsDate(sDate) Then
                    Dim sRes As String = Format(CDate(sDate), sFormat)
                    ChangeDateFormatsInText = Left(ChangeDateFormatsInText, iPrevDateStart - 1) & sRes & Mid(ChangeDateFormatsInText, iPrevDateStart + 12)
                End If
            Else
                Exit For
            End If
        Next

    End Function

    ''' <summary>
    ''' Maps a full Russian weekday name to 1 for Monday through 7 for Sunday, by its zero-based
    ''' position in the split list plus one.
    ''' </summary>
    Public Function GetWeekDayNumberByName( _
        ByVal sWeekday As String _
        ) As Integer

        On Error Resume Next

        Dim sWeekdayList As String
        sWeekdayList = "Понедельник,Вторник,Среда,Четверг,Пятница,Суббота,Воскресенье"
        Dim arrWeekdayNames() As String
        arrWeekdayNames = Split(sWeekdayList, ",")
        GetWeekDayNumberByName = GetArrayElementIndex(arrWeekdayNames, sWeekday, False, False)
        ' A negative index from GetArrayElementIndex is returned unchanged, so callers must test
        ' for a value below 1.
        If (GetWeekDayNumberByName > -1) Then
            GetWeekDayNumberByName = GetWeekDayNumberByName + 1
        Else
        End If
    End Function

    ''' <summary>
    ''' Tries a full Russian month name first, giving its position plus one (1 to 12), then falls
    ''' back to a three-letter prefix.
    ''' </summary>
    Public Function GetMonthNumberByName( _
        ByVal sMonthName As String _
        ) As Integer

        On Error Resume Next

        Dim sMonthNameList As String
        sMonthNameList = "Январь,Февраль,Март,Апрель,Май,Июнь,Июль,Август,Сентябрь,Октябрь,Ноябрь,Декабрь"
        Dim arrMonthNames() As String
        arrMonthNames = Split(sMonthNameList, ",")
        GetMonthNumberByName = GetArrayElementIndex(arrMonthNames, sMonthName, False, False)
        If (GetMonthNumberByName > -1) Then
            GetMonthNumberByName = GetMonthNumberByName + 1
        Else

            Dim sMm As String
            ' Left(..., 3) only yields two characters when the trimmed name is two characters
            ' long, so the two-letter English cases match only such inputs. For example, "de"
            ' gives 12, while "ma" and "ju" are ambiguous and are not listed.
            sMm = LCase(Left(Trim(sMonthName), 3))

            Select Case sMm
                Case "янв", "jan", "ja" : GetMonthNumberByName = 1
                Case "фев", "feb", "fe" : GetMonthNumberByName = 2
                Case "мар", "mar" : GetMonthNumberByName = 3
                Case "апр", "apr", "ap" : GetMonthNumberByName = 4
                Case "май", "may" : GetMonthNumberByName = 5
                Case "июн", "jun" : GetMonthNumberByName = 6
                Case "июл", "jul" : GetMonthNumberByName = 7
                Case "авг", "aug", "au" : GetMonthNumberByName = 8
                Case "сен", "sep", "se" : GetMonthNumberByName = 9
                Case "окт", "oct", "oc" : GetMonthNumberByName = 10
                Case "ноя", "nov", "no" : GetMonthNumberByName = 11
                Case "дек", "dec", "de" : GetMonthNumberByName = 12
                ' An unknown prefix leaves the negative index from the full-name lookup in place.
                Case Else
            End Select

        End If
    End Function

    ''' <summary>
    ''' Checks the expression for any of the four pipe-separated names DATEADD, DATEDIFF, DATEPART
    ''' and WEEKDAY.
    ''' </summary>
    Function ContainsAnyDateTimeFunction(ByVal sExp As String) As Boolean
        ContainsAnyDateTimeFunction = ContainsAnySubstrOfLine(sExp, False, "DATEADD|DATEDIFF|DATEPART|WEEKDAY", "|", False, 0, "")
    End Function

    ''' <summary>
    ''' Returns True whenever the format contains "dd", "mm" or "yy", whether or not it has a date
    ''' separator; otherwise it stays at the default False.
    ''' </summary>
    Function IsDateTimeFormat(ByVal sFormat As String) As Boolean
        On Error Resume Next

        Const sA_Day As String = "dd"
        Const sA_Month As String = "mm"
        Const sA_Year As String = "yy"
        If ContainsAny(sFormat, False, sA_Day, sA_Month, sA_Year) Then
            Dim bContainsDateSeparators As Boolean = ContainsAny(sFormat, True, ".", "/", "-")
            If bContainsDateSeparators Then
                IsDateTimeFormat = True
            Else
                Debug.Assert(Day(Now) = 11)
                IsDateTimeFormat = True
            End If
        End If
    End Function

    ''' <summary>
    ''' Turns a Russian relative-period condition into two comparable values: the cut-off computed
    ''' from Now and the other value reformatted to the same text shape.
    ''' </summary>
    Public Sub TranslateDateTimeValueBEFORE( _
        ByRef vValue1 As Object _
        , ByRef vValue2 As Object _
        , ByRef sOp As String _
        )

        On Error Resume Next

        ' If the period phrase arrived in the first argument, the recursive call swaps the ByRef
        ' roles so that vValue2 always holds the phrase.
        If CStr(vValue1) Like "За *" Then
            TranslateDateTimeValueBEFORE(vValue2, vValue1, sOp)
            Exit Sub
        End If

        Dim iInterval As Integer
        iInterval = GetFirstIntegerNumber(CStr(vValue2), "", "")

        ' "за последние N" becomes a look-back: the number is negated, the word is removed so the
        ' patterns below still match, and the operator becomes ">=". For example, "за последние 7
        ' дней" gives -7 and a cut-off of Now minus 7 days as yyyy-MM-dd.
        If StartsWith(CStr(vValue2), "за последние", False) Then
            iInterval = -iInterval
            vValue2 = Replace(CStr(vValue2), " последние", "")
            sOp = ">="
        End If

        ' The any-year day phrase is checked before the general day phrase because "За N дня*"
        ' would also match it. Both sides keep only MM-dd, so the year is ignored in the
        ' comparison.
        If LikesAny(CStr(vValue2), False, "За #* дня до даты любого года", "За #* день до даты любого года") Then
            vValue2 = Format(DateAdd("d", iInterval, Now()), "MM-dd")
            vValue1 = Format(vValue1, "MM-dd")
        ElseIf LikesAny(CStr(vValue2), False, "за #* минут*") Then
            vValue2 = Format(DateAdd("n", iInterval, Now()), "yyyy-MM-dd HH:mm")
            vValue1 = Format(vValue1, "yyyy-MM-dd HH:mm")
        ElseIf LikesAny(CStr(vValue2), False, "за #* дней*", "за #* дня*", "за #* день*") Then
            vValue2 = Format(DateAdd("d", iInterval, Now()), "yyyy-MM-dd")
            vValue1 = Format(vValue1, "yyyy-MM-dd")
        ElseIf LikesAny(CStr(vValue2), False, "за #* мес*") Then
            vValue2 = Format(DateAdd("m", iInterval, Now()), "yyyy-MM-dd")
            vValue1 = Format(vValue1, "yyyy-MM-dd")
        ElseIf LikesAny(CStr(vValue2), False, "за #* лет*", "за #* год*") Then
            vValue2 = Year(DateAdd("yyyy", iInterval, Now()))
            vValue1 = Year(CDate(vValue1))
        Else
            'OK, не обрабатываем.
        End If

    End Sub

    ''' <summary>
    ''' Parses a Russian relative period into its number and a DateAdd interval code, then returns
    ''' Now moved back by that many units. Minutes, hours, days, months and years are recognised.
    ''' </summary>
    Public Sub ParseDateTimeValueBEFORE( _
        ByVal sSpecialValue As String _
        , ByRef iNumber_out As Integer _
        , ByRef sInterval_out As String _
        , ByRef vProcessedNowValue_out As Object _
        )

        On Error Resume Next

        ' The outputs are cleared first so that a failing step under Resume Next leaves empty
        ' values rather than the caller's old ones.
        iNumber_out = 0
        sInterval_out = ""
        vProcessedNowValue_out = Nothing

        iNumber_out = GetFirstIntegerNumber(sSpecialValue, "", "")

        ' The any-year day phrase maps to the same "d" code as ordinary days; it is listed first
        ' because the general day patterns would also match it.
        If LikesAny(sSpecialValue, False, "За #* дня до даты любого года", "За #* день до даты любого года") Then
            sInterval_out = "d"
        ElseIf LikesAny(sSpecialValue, False, "За #* минут*") Then
            sInterval_out = "n"
        ElseIf LikesAny(sSpecialValue, False, "За #* час*") Then
            sInterval_out = "h"
        ElseIf LikesAny(sSpecialValue, False, "За #* дней*", "За #* дня*", "За #* день*") Then
            sInterval_out = "d"
        ElseIf LikesAny(sSpecialValue, False, "За #* мес*") Then
            sInterval_out = "m"
        ElseIf LikesAny(sSpecialValue, False, "За #* лет*", "За #* год*") Then
            sInterval_out = "yyyy"
        Else
            'OK, не обрабатываем.
        End If

        ' The number is negated, so "За 3 мес" gives Now minus three months. If no phrase matched,
        ' the interval is empty, DateAdd raises an error, and the value is left as Nothing.
        vProcessedNowValue_out = DateAdd(sInterval_out, -iNumber_out, Now())

    End Sub

    ''' <summary>
    ''' Whole-word lookup of sText in the comma-separated Russian and then English month lists. Word
    ''' boundaries are any character outside letters, digits and underscore, and the default result
    ''' is False.
    ''' </summary>
    Private Function IsMonthName(ByVal sText As String) As Boolean
        On Error Resume Next

        If ContainsWholeWord("Январь,Февраль,Март,Апрель,Май,Июнь,Июль,Август,Сентябрь,Октябрь,Ноябрь,Декабрь", sText, False, _
                "[!A-zА-я0-9_]", 0, "", "") Then
            IsMonthName = True
        ElseIf ContainsWholeWord("January,February,March,April,May,June,July,August,September,October,November,December", sText, False, _
                "[!A-zА-я0-9_]", 0, "", "") Then
            IsMonthName = True
        End If
    End Function


End Module
