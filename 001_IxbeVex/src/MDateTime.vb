' Decides whether free-form text, such as an operand of an SQL where clause, is a date, and
' returns the converted Date and whether a time part is present. It also converts Russian or
' English month names and Russian weekday names to numbers, rewrites #yyyy-MM-dd# literals into
' another format, and turns relative period phrases into concrete Now-based bounds. MyIsDate runs
' a fixed sequence of stages, and each stage runs only while its three-state result string is
' still undecided. It calls IsMonthName, and all procedures lean on string helpers from other
' modules. The module keeps no state between calls.
Option Explicit On
Imports Microsoft.VisualBasic.Information
Imports Microsoft.VisualBasic.DateAndTime
Imports Microsoft.VisualBasic.FileSystem

Imports System.Data.SqlClient

Public Module MDateTime
#Region "MyIsDate and Dependencies"
    ''' <summary>
    ''' Analyzes string and finds out whether it is a Date or not.
    ''' Includes time detection in date substring, as well. Used when an analyzed
    ''' string is the expression to be evaluated by a where clause in an SQL statement.
    ''' </summary>
    ''' <param name="sText">the string to be analyzed</param>
    ''' <param name="dtCorrectDate_out">when sText is a date, the correct Date is returned here</param>
    ''' <param name="bDateHasTime_out">when the 'correct date' is returned, is returned true also in case 
    ''' when sText has date substring with time substring</param>
    ''' <returns>boolean</returns>
    Public Function MyIsDate(ByVal sText As String, _
                            Optional ByRef dtCorrectDate_out As Date = Nothing, _
                            Optional ByRef bDateHasTime_out As Boolean = False) As Boolean
        ' Any failed conversion, for example assigning an unparseable string to a Date, is skipped
        ' silently and leaves dtCorrectDate_out at Nothing, which later checks rely on.
        On Error Resume Next
        ' The out values are reset first, so a caller's previous values never survive a call.
        dtCorrectDate_out = Nothing
        bDateHasTime_out = False
        ' A three-state result: "" is undecided, "0" is rejected and "1" is accepted. Each later
        ' stage is guarded by an "" check, so the first stage that decides wins.
        Dim sReturnValue As String = ""
        Dim iFrom As Integer
        Dim sBeforeDot, sAfterDot As String
        Dim sLikeFormat_DateOnly, sLikeFormat_DateOnly2, sLikeFormat_DateWithTimeWoSeconds, _
        sLikeFormat_DateWithTime, sLikeFormat_DateWithTime2, sLikeFormat_DateWithTime3, sLikeFormat_DateWithSmallTimeWoSeconds, _
        sLikeFormat_DateWithSmallTime, sLikeFormat_DateWithSmallTime2, sLikeFormat_DateWithSmallTime3, sLikeFormat_DateWithNoPoints, _
        sLikeFormat_DateInSQLFormat, sLikeFormat_Mmyyyy, sLikeFormat_MONTHNAME As String
        ' Six-digit strings and strings starting with "-" are rejected before any pattern is
        ' tried.
        If LikesAny(sText, True, "######", "-*") Then
            sReturnValue = "0"
        End If
        ' A quoted compact date-time such as '20240115 10:30:00' is accepted at once and converted
        ' by MyCDate after the quote and sharp characters are handled by RemoveSurround.
        If sText Like "'######## ##:##:##'" Then
            sReturnValue = "1"
            dtCorrectDate_out = MyCDate(RemoveSurround(sText, """", "'", "#"))
        End If
        If sReturnValue = "" Then
            ' In Like patterns, # is one digit and [./-] is one separator. For example,
            ' "15.01.2024" matches sLikeFormat_DateOnly2 and "15.01.2024 9:05" matches
            ' sLikeFormat_DateWithSmallTimeWoSeconds.
            sLikeFormat_DateOnly = "##[./-]##[./-]##"
            sLikeFormat_DateOnly2 = "##[./-]##[./-]####"
            sLikeFormat_DateWithTimeWoSeconds = "##[./-]##[./-]#### ##:##"
            sLikeFormat_DateWithTime = "##[./-]##[./-]#### ##:##:##"
            sLikeFormat_DateWithTime2 = "####[./-]##[./-]## ##:##:##"
            sLikeFormat_DateWithSmallTimeWoSeconds = "##[./-]##[./-]#### #:##"
            sLikeFormat_DateWithSmallTime = "##[./-]##[./-]#### #:##:##"
            sLikeFormat_DateWithSmallTime2 = "####[./-]##[./-]## #:##:##"
            sLikeFormat_DateInSQLFormat = "####-##-##"
            ' The code matches a year starting with 20, 21 or 22 followed by a month, e.g.
            ' "2024-05".
            sLikeFormat_Mmyyyy = "2[012]##[./-][01]#"
            ' Matches a two-digit month followed by a four-digit year, e.g. "05.2024".
            sLikeFormat_MONTHNAME = "##[./-]####"
            ' The first matching pattern wins. Most branches assign the text to a Date by implicit
            ' conversion, so how it is read depends on the current culture. Only the branch for a
            ' date with a time but no seconds uses MyCDate.
            If sText Like sLikeFormat_DateOnly Then
                sReturnValue = "1"
                dtCorrectDate_out = RemoveSurround(sText, """", "'", "#")
            ElseIf sText Like sLikeFormat_DateOnly2 Then
                sReturnValue = "1"
                dtCorrectDate_out = RemoveSurround(sText, """", "'", "#")
            ElseIf sText Like sLikeFormat_DateWithTimeWoSeconds Then
                sReturnValue = "1"
                dtCorrectDate_out = MyCDate(sText)
            ElseIf sText Like sLikeFormat_DateWithTime Then
                sReturnValue = "1"
                dtCorrectDate_out = RemoveSurround(sText, """", "'", "#")
            ElseIf sText Like sLikeFormat_DateWithTime2 Then
                sReturnValue = "1"
                dtCorrectDate_out = RemoveSurround(sText, """", "'", "#")
            ElseIf sText Like sLikeFormat_DateWithSmallTimeWoSeconds Then
                sReturnValue = "1"
                dtCorrectDate_out = RemoveSurround(sText, """", "'", "#")
            ElseIf sText Like sLikeFormat_DateWithSmallTime Then
                sReturnValue = "1"
                dtCorrectDate_out = RemoveSurround(sText, """", "'", "#")
            ElseIf sText Like sLikeFormat_DateWithSmallTime2 Then
                sReturnValue = "1"
                dtCorrectDate_out = RemoveSurround(sText, """", "'", "#")
            ElseIf sText Like sLikeFormat_DateInSQLFormat Then
                sReturnValue = "1"
                dtCorrectDate_out = RemoveSurround(sText, """", "'", "#")
            ElseIf sText Like sLikeFormat_Mmyyyy Then
                sReturnValue = "1"
                dtCorrectDate_out = RemoveSurround(sText, """", "'", "#")
            ElseIf sText Like sLikeFormat_MONTHNAME Then
                sReturnValue = "1"
                dtCorrectDate_out = RemoveSurround(sText, """", "'", "#")
            End If
            ' If the conversion left Nothing, it is retried once. If it still fails, only the ISO
            ' shape "####-##-##" is turned into a rejection, and every other matched shape stays
            ' accepted with no Date returned.
            If sReturnValue = "1" Then
                If dtCorrectDate_out = Nothing Then
                    dtCorrectDate_out = RemoveSurround(sText, """", "'", "#")
                    If dtCorrectDate_out = Nothing Then
                        If sText Like "####-##-##" Then
                            sReturnValue = "0"
                        Else
                            Debug.Assert(Now.Day = 13)
                        End If
                    End If
                End If
            End If

        End If
        ' Handles literals wrapped in exactly two sharps, such as "#2024-01-15#". The pattern
        ' variables it reuses were assigned by the previous stage, which always ran whenever this
        ' one runs.
        If sReturnValue = "" Then
            If StartsWith(sText, "#", False) And EndsWith(sText, "#", False) And SubstringCount(sText, "#", False, Nothing) = 2 Then
                Debug.Assert(True)
                Dim sSecondGroup As String = RemoveStartAndEndSubstrs(sText, "#", "#", False)
                If LikesAny(sSecondGroup, True, sLikeFormat_DateOnly, sLikeFormat_DateOnly2, sLikeFormat_DateWithTimeWoSeconds, sLikeFormat_DateWithTime,
                            sLikeFormat_DateWithTime2, sLikeFormat_DateWithSmallTimeWoSeconds, sLikeFormat_DateWithSmallTime, sLikeFormat_DateWithSmallTime2,
                            sLikeFormat_DateInSQLFormat, sLikeFormat_Mmyyyy, sLikeFormat_MONTHNAME) Then
                    sReturnValue = "1"
                    Dim sTimeTrimmed As String = RemoveStartAndEndSubstrs(sText, "#", "#", False)
                    ' A trailing " 00:00:00" is dropped before conversion. Time detection at the
                    ' end still looks at the original sText.
                    sTimeTrimmed = RemoveEndSubstr(sTimeTrimmed, " 00:00:00", False, True)
                    dtCorrectDate_out = sTimeTrimmed
                    Debug.Assert(Year(dtCorrectDate_out) > 2000 Or Now.Day = 8)
                End If
            End If
        End If
        ' This stage reassigns the patterns to forms without separators: eight digits, optionally
        ' followed by a time.
        If sReturnValue = "" Then
            sLikeFormat_DateOnly2 = "########"
            sLikeFormat_DateWithTimeWoSeconds = "######## ##:##"
            sLikeFormat_DateWithTime = "######## ##:##:##"
            sLikeFormat_DateWithTime2 = "######## ##:##:##"
            sLikeFormat_DateWithSmallTimeWoSeconds = "######## #:##"
            sLikeFormat_DateWithSmallTime = "######## #:##:##"
            sLikeFormat_DateWithSmallTime2 = "######## #:##:##"

            ' A five-digit string is rejected and the function returns at once, skipping the time
            ' detection at the end.
            If sText Like "#####" Then
                sReturnValue = "0"
                MyIsDate = CBoolPS(sReturnValue)
                Exit Function
            ElseIf sText Like sLikeFormat_DateOnly2 Then
                sReturnValue = "1"
                ' Eight digits are tried first as yyyyMMdd ("20240115" becomes "2024-01-15"), then
                ' as ddMMyyyy ("15012024" becomes "15.01.2024"). Failing both, a string starting
                ' with 9 is rejected, and otherwise the raw text is offered to IsDate.
                If IsDate(Left(sText, 4) & "-" & Mid(sText, 5, 2) & "-" & Right(sText, 2)) Then
                    dtCorrectDate_out = Left(sText, 4) & "-" & Mid(sText, 5, 2) & "-" & Right(sText, 2)
                ElseIf IsDate(Left(sText, 2) & "." & Mid(sText, 3, 2) & "." & Right(sText, 4)) Then
                    dtCorrectDate_out = Left(sText, 2) & "." & Mid(sText, 3, 2) & "." & Right(sText, 4)
                ElseIf sText Like "9*" Then
                    Debug.Assert(True)
                    sReturnValue = "0"
                ElseIf IsDate(sText) Then
                    On Error Resume Next
                    dtCorrectDate_out = sText
                End If
                ' If none of the attempts produced a Date, the eight digits are rejected.
                If dtCorrectDate_out = Nothing Then
                    sReturnValue = "0"
                End If
            ElseIf sText Like sLikeFormat_DateWithTimeWoSeconds Then
                sReturnValue = "1"
                dtCorrectDate_out = MyCDate(sText)
            ElseIf sText Like sLikeFormat_DateWithTime Then
                sReturnValue = "1"
                ' The text is rebuilt with dashes: "20240115 10:30:00" becomes "2024" & "-" & "01"
                ' & "-" & "15 10:30:00".
                dtCorrectDate_out = Left(sText, 4) & "-" & Mid(sText, 5, 2) & "-" & Mid(sText, 7)
            ElseIf sText Like sLikeFormat_DateWithTime2 Then
                sReturnValue = "1"
                dtCorrectDate_out = sText
            ElseIf sText Like sLikeFormat_DateWithSmallTimeWoSeconds Then
                sReturnValue = "1"
                dtCorrectDate_out = sText
            ElseIf sText Like sLikeFormat_DateWithSmallTime Then
                sReturnValue = "1"
                dtCorrectDate_out = sText
            ElseIf sText Like sLikeFormat_DateWithSmallTime2 Then
                sReturnValue = "1"
                dtCorrectDate_out = sText
            End If
            If sReturnValue = "1" Then
            End If
        End If
        ' The dot count is computed once here and used by the IsDate filters below.
        Dim iNrOfDots As Integer = SubstringCount(sText, ".", False, Nothing)

        If sReturnValue = "" Then
            ' The first ten characters must look like dd.MM.yyyy, and IsDate must accept the whole
            ' text. Only those ten characters are converted, so any trailing time is not part of
            ' the returned Date.
            If Left(sText, 10) Like "##[./]##[./]####" Then
                If IsDate(sText) Then
                    sReturnValue = "1"
                    dtCorrectDate_out = Left(sText, 10)
                    Debug.Assert(Year(dtCorrectDate_out) > 2000)
                End If
            ElseIf sText Like "####.##.##" Then
                If IsDate(sText) Then
                    sReturnValue = "1"
                    dtCorrectDate_out = sText
                End If
            ElseIf SubstringCount(sText, " / ", False, Nothing) = 1 Then
                sReturnValue = "0"
            ElseIf Contains(sText, ",", False, iFrom) Then
                sBeforeDot = Left(sText, iFrom - 1)
                sAfterDot = Trim(Mid(sText, iFrom + 1))
                If sAfterDot Like "[A-ЯА-я][a-zа-я]*" Then
                    If SubstringCount(sAfterDot, ".", False, Nothing) = 2 Or SubstringCount(sAfterDot, "/", False, Nothing) = 2 Then
                        If IsDate(sBeforeDot) Then
                            If Contains(sText, " - ", False) Then
                                sReturnValue = "0"
                            Else
                                sReturnValue = "1"
                                dtCorrectDate_out = BeforeSubstrRev(sText, ",", False, False)
                            End If
                        End If
                    End If
                End If
            End If
        End If
        ' IsDate also accepts many numeric strings, so this stage filters them out. One dot (e.g.
        ' "1.5") or more than two dots, or a value that is numeric once commas are removed, is
        ' rejected.
        If sReturnValue = "" Then
            If IsDate(sText) Then
                If iNrOfDots = 1 Then
                    sReturnValue = "0"
                End If
                If iNrOfDots > 2 Then
                    sReturnValue = "0"
                End If
                If sReturnValue = "" Then
                    If IsNumeric(Replace(sText, ",", "")) Then
                        sReturnValue = "0"
                    End If
                End If
                If sReturnValue = "" Then
                    ' With a colon, only the listed time-like shapes are accepted, e.g. "10:30" or
                    ' "2024-01-15 10:30".
                    If Contains(sText, ":", False) Then
                        If LikesAny(sText, True, "##:##:##", "#:##:##", "##:##", "#:##", "####-##-## ##:##") Then
                            sReturnValue = "1"
                            dtCorrectDate_out = sText
                        End If
                    Else
                        ' Without a colon, short decimals, "# - #" and four-digit numbers with a
                        ' separator such as "1 000" are rejected.
                        If LikesAny(sText, True, "#[.,]#", "#[.,]##", "#[.,]###", "##[.,]#") Then
                            sReturnValue = "0"
                        ElseIf sText Like "##[.,]##" Then
                            sReturnValue = "0"
                        ElseIf sText Like "# - #" Then
                            sReturnValue = "0"
                        ElseIf Trim(sText) Like "#?###" Then
                            sReturnValue = "0"
                        ElseIf Trim(sText) Like "#?###" Then
                            sReturnValue = "0"
                        ElseIf IsMonthName(BeforeSpace(sText)) And AfterSpace(sText) Like "[12]###" Then
                            sReturnValue = "1"
                        Else
                            Debug.Assert(Now.Day = 26)
                        End If
                    End If
                End If
            End If
        End If
        ' Non-numeric characters are stripped from both ends by the helpers. If that changes the
        ' text and leaves something IsDate accepts, the stripped text is converted.
        If sReturnValue = "" Then
            Dim sTestString As String = sText
            sTestString = _
                Trim(RemoveStartNonNumbers(sTestString))
            sTestString = _
                Trim(RemoveEndNonNumbers(sTestString, "", "", "", _
                                         "", "", ""))
            If sTestString <> sText And Len(sTestString) > 0 Then
                If IsDate(sTestString) Then
                    sReturnValue = "1"
                    dtCorrectDate_out = sTestString
                End If
            End If
        End If
        If sReturnValue = "" Then
            Dim sTestString As String = _
                Trim(RemoveNonNumbers(sText, " ", ".", "/", ":", _
                                      "", ""))
            If sTestString <> sText And Len(sTestString) > 0 Then
            End If
        End If

        If sReturnValue = "" Then
        End If
        ' The three-state string is turned into the Boolean result by CBoolPS.
        MyIsDate = CBoolPS(sReturnValue)
        If CBoolPS(sReturnValue) Then
            ' The time flag is set from the text after the first space of the trimmed input, which
            ' must begin and end with a digit and contain a colon. "15.01.2024 10:30" gives
            ' "10:30" and True, while "March 2024" gives "2024" and False.
            If Contains(Trim(sText), " ", False, iFrom) Then
                Dim sTime As String = _
                    Trim(Mid(Trim(sText), iFrom + 1))
                If sTime Like "#*#" Then
                    If Contains(sTime, ":", False) Then
                        bDateHasTime_out = True
                    End If
                End If
            End If
            If Len(sText) = 8 Then

            End If
        End If
    End Function
    ''' <summary>
    ''' Converts a Russian month name or the beginning of a Russian or
    ''' English month name to the month number.
    ''' </summary>
    ''' <param name="sMonthName">name of the month</param>
    ''' <returns>number of the month if found, -1 if not found</returns>
    Public Function GetMonthNumberByName(ByVal sMonthName As String) As Integer
        On Error Resume Next
        ' Full Russian nominative month names are matched first. The zero-based index returned by
        ' GetArrayElementIndex becomes the month number, so index 0 gives 1.
        Dim sMonthNames As String() = _
            Split("Январь,Февраль,Март,Апрель,Май,Июнь,Июль,Август,Сентябрь," & _
                  "Октябрь,Ноябрь,Декабрь", ",")
        GetMonthNumberByName = _
            GetArrayElementIndex(sMonthNames, sMonthName, False, False)
        If GetMonthNumberByName > -1 Then
            GetMonthNumberByName = GetMonthNumberByName + 1
        Else
            ' The fallback compares the first three characters, lowercased. The two-letter cases
            ' therefore match only a trimmed input exactly two characters long: "January" gives
            ' "jan" and 1, while "ja" itself also gives 1. If nothing matches, the value from
            ' GetArrayElementIndex is kept.
            Dim sShortene As String = LCase(Left(Trim(sMonthName), 3))
            Select Case sShortene
                Case "янв", "jan", "ja"
                    GetMonthNumberByName = 1
                    Exit Function
                Case "фев", "feb", "fe"
                    GetMonthNumberByName = 2
                    Exit Function
                Case "мар", "mar"
                    GetMonthNumberByName = 3
                Case "апр", "apr", "ap"
                    GetMonthNumberByName = 4
                    Exit Function
                Case "май", "мая", "may"
                    GetMonthNumberByName = 5
                Case "июн", "jun"
                    GetMonthNumberByName = 6
                Case "июл", "jul"
                    GetMonthNumberByName = 7
                Case "авг", "aug", "au"
                    GetMonthNumberByName = 8
                    Exit Function
                Case "сен", "sep", "se"
                    GetMonthNumberByName = 9
                    Exit Function
                Case "окт", "oct", "oc"
                    GetMonthNumberByName = 10
                    Exit Function
                Case "ноя", "nov", "no"
                    GetMonthNumberByName = 11
                    Exit Function
                Case "дек", "dec", "de"
                    GetMonthNumberByName = 12
                    Exit Function
            End Select
        End If
    End Function
#End Region

#Region "Weekdays"
    ''' <summary>
    ''' Convert an existing Russian weekday name to its number.
    ''' </summary>
    ''' <param name="sWeekday">Понедельник, Вторник, etc.</param>
    ''' <returns>its number if found, -1 when not found</returns>
    Public Function GetWeekDayNumberByName(ByVal sWeekday As String) As Integer
        On Error Resume Next
        ' The names run Monday first, so Monday becomes 1 and Sunday 7. A negative not-found index
        ' is returned unchanged.
        Dim sWkDays As String() = Split("Понедельник,Вторник,Среда,Четверг,Пятница," & "Суббота,Воскресенье", ",")
        Dim iReturnValue As Integer = MArraysAndCollections.GetArrayElementIndex(sWkDays, sWeekday, False, False)
        If iReturnValue > -1 Then
            iReturnValue = iReturnValue + 1
        End If
        Return iReturnValue
    End Function
#End Region

#Region "RegionalFormats"
    ''' <summary>
    ''' Replaces date literals like #yyyy-MM-dd# in text by dates in the given format
    ''' </summary>
    ''' <param name="sText">text to adjust</param>
    ''' <param name="sFormat">pattern format</param>
    ''' <returns>string</returns>
    ''' <remarks>General use</remarks>
    Public Function ChangeDateFormatsInText(ByVal sText As String, _
                                            Optional ByVal sFormat As String = "dd.MM.yyyy") As String
        On Error Resume Next
        Dim sReturnValue As String = sText
        Dim iIndx, iFindIndx As Integer
        Dim sDate, sResDate As String
        ' The match is 12 characters long: a 10-character yyyy-MM-dd date plus the two surrounding
        ' sharps.
        Dim iLen As Integer = 12
        ' At most 1000 literals are replaced. The search resumes one character after the last
        ' match, and iFindIndx starts at 0, so the first search begins at position 1.
        For iIndx = 0 To 999
            iFindIndx = GetPatternIn(sReturnValue, "[#]????-??-??[#]", True, iFindIndx + 1)
            If iFindIndx > 0 Then
                sDate = Mid(sReturnValue, iFindIndx, iLen)
                sDate = RemoveSharps(sDate)
                ' An invalid date such as "#2024-13-45#" is left untouched, and the search moves
                ' past it. A valid one, e.g. "x #2024-01-15# y", becomes "x 15.01.2024 y" with the
                ' default format.
                If IsDate(sDate) Then
                    sResDate = Format(CDate(sDate), sFormat)
                    sReturnValue = Left(sReturnValue, iFindIndx - 1) & sResDate & _
                                   Mid(sReturnValue, iFindIndx + iLen)
                End If
            Else
                Exit For
            End If
        Next
        Return sReturnValue
    End Function
#End Region

#Region "Misc DateTime Procedures"
    ''' <summary>
    ''' Change special Date and DateTime values for Less (Before).
    ''' Used when special value has to be parsed in SQL statement for
    ''' date time value.
    ''' </summary>
    ''' <param name="vValue1">Column Name in SQL Expression</param>
    ''' <param name="vValue2">Special value in text like 'За 10 дней до даты любого года'</param>
    ''' <param name="sOp">SQL operator</param>
    Public Sub TranslateDateTimeValueBEFORE(ByRef vValue1 As Object, ByRef vValue2 As Object, ByRef sOp As String)
        On Error Resume Next
        ' If the phrase was passed as the first operand, the call repeats with the ByRef arguments
        ' swapped, so the phrase is always handled in vValue2 and the caller's variables are
        ' rewritten in place.
        If CStr(vValue1) Like "За *" Then
            TranslateDateTimeValueBEFORE(vValue2, vValue1, sOp)
            Exit Sub
        End If
        Dim iFrom As Integer = GetFirstIntegerNumber(CStr(vValue2), "", "")
        ' A phrase starting "за последние" negates the number, removes that word and switches the
        ' operator to ">=". "за последние 10 дней" thus yields -10, the phrase "за 10 дней" and a
        ' bound of Now minus 10 days.
        If StartsWith(CStr(vValue2), "за последние", False) Then
            iFrom = -iFrom
            vValue2 = Replace(CStr(vValue2), " последние", "")
            sOp = ">="
        End If

        ' Each branch formats both operands with the same pattern so they compare at the same
        ' granularity. The any-year phrase compares only MM-dd, and the year phrases compare
        ' integer years. Without "последние" the number stays positive, so the bound lies after
        ' Now.
        If LikesAny(CStr(vValue2), False, "За #* дня до даты любого года", "За #* день до даты любого года") Then
            vValue2 = Format(DateAdd("d", iFrom, Now), "MM-dd")
            vValue1 = Format(vValue1, "MM-dd")
        ElseIf LikesAny(CStr(vValue2), False, "за #* минут*") Then
            vValue2 = Format(DateAdd("n", iFrom, Now), "yyyy-MM-dd hh:mm")
            vValue1 = Format(vValue1, "yyyy-MM-dd hh:mm")
        ElseIf LikesAny(CStr(vValue2), False, "за #* дней*", "за #* дня*", "за #* день*") Then
            vValue2 = Format(DateAdd("d", iFrom, Now), "yyyy-MM-dd")
            vValue1 = Format(vValue1, "yyyy-MM-dd")
        ElseIf LikesAny(CStr(vValue2), False, "за #* мес*") Then
            vValue2 = Format(DateAdd("m", iFrom, Now), "yyyy-MM-dd")
            vValue1 = Format(vValue1, "yyyy-MM-dd")
        ElseIf LikesAny(CStr(vValue2), False, "за #* лет*", "за #* год*") Then
            vValue2 = DateAdd("yyyy", iFrom, Now).Year
            vValue1 = CDate(vValue1).Year
        End If
    End Sub
    Public Sub ParseDateTimeValueBEFORE(ByVal sSpecialValue As String, _
                                       ByRef iNumber_out As Integer, _
                                       ByRef sInterval_out As String, _
                                       ByRef vProcessedNowValue_out As Object)
        On Error Resume Next
        iNumber_out = 0
        sInterval_out = ""
        vProcessedNowValue_out = Nothing
        ' The interval codes match DateAdd's: "n" minutes, "h" hours, "d" days, "m" months, "yyyy"
        ' years. The any-year phrase is tested before the generic day phrases, though both give
        ' "d".
        iNumber_out = GetFirstIntegerNumber(sSpecialValue, "", "")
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
        End If
        ' The bound is Now minus the number of intervals, e.g. "За 3 часа" gives 3, "h" and Now
        ' minus three hours. When no phrase matched, the interval is "" and DateAdd fails, which
        ' On Error skips, so vProcessedNowValue_out stays Nothing.
        vProcessedNowValue_out = _
        DateAdd(sInterval_out, -iNumber_out, Now)
    End Sub
    ''' <summary>
    ''' Checks if given string contains any of the SQL
    ''' DateTime functions DATEADD, DATEDIFF, DATEPART, WEEKDAY
    ''' </summary>
    ''' <param name="sExp">the SQL expression or other string</param>
    ''' <returns>Boolean</returns>
    Public Function ContainsAnyDateTimeFunction(ByVal sExp As String) As Boolean
        ' The function names are passed as one pipe-separated line, which the helper splits on
        ' "|".
        Return ContainsAnySubstrOfLine(sExp, False, "DATEADD|DATEDIFF|DATEPART|WEEKDAY", "|", False)
    End Function
    ''' <summary>
    ''' Checks if given string has characteristic substring 
    ''' which means datetime format
    ''' </summary>
    ''' <param name="sFormat">checked substring</param>
    ''' <returns>Boolean</returns>
    Public Function IsDateTimeFormat(ByVal sFormat As String) As Boolean
        On Error Resume Next
        Dim bCheck, bReturnValue As Boolean
        ' Any format containing dd, mm or yy is reported as a date-time format, whether or not it
        ' holds a ".", "/" or "-" separator. The separator check only chooses between two branches
        ' that both return True.
        If ContainsAny(sFormat, False, "dd", "mm", "yy") Then
            bCheck = ContainsAny(sFormat, True, ".", "/", "-")
            If bCheck Then
                bReturnValue = True
                '//Possible DateTime Format string found
            Else
                Debug.Assert(Now.Day = 11)
                bReturnValue = True
            End If
        End If
        Return bReturnValue
    End Function
    ''' <summary>
    ''' Checks whether the given text is a whole Russian
    ''' or English month name
    ''' </summary>
    ''' <param name="sText">the checked substring</param>
    ''' <returns>Boolean</returns>
    Private Function IsMonthName(ByVal sText As String) As Boolean
        On Error Resume Next
        Dim bReturnValue As Boolean
        Dim iIndex As Integer = 0
        Dim sFoundWord, sBeforeWord, sAfterWord As String
        '//First, the Russian Month Names
        If ContainsWholeWord("Январь,Февраль,Март,Апрель,Май,Июнь,Июль,Август,Сентябрь,Октябрь,Ноябрь,Декабрь", _
                                sText, False, "[!A-zА-я0-9_]", iIndex, _
                                sBeforeWord, sFoundWord) Then
            bReturnValue = True
        Else
            '//Then, the English Month Names
            If ContainsWholeWord("January,February,March,April,May,June,July,August,September," & _
                                 "October,November,December", _
                                 sText, False, "[!A-zА-я0-9_]", iIndex, sAfterWord, _
                                 sFoundWord) Then
                bReturnValue = True
            End If
        End If
        Return bReturnValue
    End Function



#End Region
End Module
