#Region " Option(s) "
Option Explicit On
Option Infer Off
#End Region

#Region " Import(s) "
#End Region

#Region " Namespace IxbeVex "
Partial Public Module MSql

#Region " Public Methods "

    ''' <summary>
    ''' Построение инструкции SQL SELECT
    ''' </summary>
    Public Function BuildSelect(ByVal sSelect As String, _
                                 Optional ByVal sFrom As String = "", _
                                 Optional ByVal sWhere As String = "", _
                                 Optional ByVal sOrderBy As String = "", _
                                 Optional ByVal sGroupBy As String = "", _
                                 Optional ByVal sHaving As String = "") As String
        ' With On Error Resume Next, a failing step is skipped and execution goes on to the next
        ' statement, so the function can return a partial string instead of raising.
        On Error Resume Next

        ' Clauses are appended in SQL grammar order (FROM, WHERE, GROUP BY, HAVING, ORDER BY),
        ' whatever order the optional arguments are given in; an empty sSelect becomes "*", so
        ' BuildSelect("", "T", "A=1") gives "SELECT * FROM T WHERE A=1".
        Dim sRetVal As String = "SELECT " & IIf(sSelect = "", "*", sSelect)

        ' The test sFrom > "" is true for any non-empty string, so each clause keyword is added
        ' only when its argument has text.
        If sFrom > "" Then sRetVal &= " FROM " & sFrom
        Debug.Assert(sFrom > "")

        If sWhere > "" Then sRetVal &= " WHERE " & sWhere
        ' If the WHERE text already contains "GROUP BY", sGroupBy is not appended, so that clause
        ' is not written twice.
        If sGroupBy > "" AndAlso Contains(sWhere, "GROUP BY", False, 0) Then
            Debug.Assert(Day(Now) = 4)
        ElseIf sGroupBy > "" Then
            sRetVal &= " GROUP BY " & sGroupBy
        End If
        If sHaving > "" Then sRetVal &= " HAVING " & sHaving
        ' The ORDER BY text is trimmed, passed to RemoveEndSubstr with "," and then to
        ' RemoveStartSubstr with "ORDER BY", and trimmed again before the keyword is prefixed.
        If sOrderBy > "" Then sRetVal &= " ORDER BY " & Trim(RemoveStartSubstr(RemoveEndSubstr(Trim(sOrderBy), ",", False, True), "ORDER BY", False, False))

        BuildSelect = sRetVal
    End Function


    ''' <summary>
    ''' Построить инструкцию SQL SELECT по критериям,
    ''' определённым в словаре
    ''' </summary>
    ''' <param name="oDictionary">Словарь критерий</param>
    ''' <param name="sDbTable">Таблица</param>
    ''' <returns>Инструкция SQL SELECT с заданными критериями</returns>
    Public Function BuildSelectByDictionary(ByVal oDictionary As Object, ByVal sDbTable As String) As String
        ' oDictionary is late-bound; it must expose Keys, Items and Count, and its keys and items
        ' are read by position.
        On Error Resume Next

        Dim iCount As Integer
        Dim sField As String
        Dim sValue As String

        Dim sWhere As String = ""
        Dim sSelect As String = ""

        ' A missing dictionary yields an empty string rather than a statement.
        If oDictionary Is Nothing Then Return ""

        With oDictionary
            ' Keys and Items are fetched once before the loop and then indexed in step, so the
            ' field at position iCount pairs with the value at the same position.
            Dim oKeys As Object = .Keys, oItems As Object = .Items
            For iCount = 0 To oDictionary.Count - 1
                Dim bCorrect As Boolean = True
                sField = ""
                sValue = ""

                sField = oKeys(iCount)
                sValue = oItems(iCount)

                ' Values shaped like dd.mm.yyyy, or dd.mm.yyyy hh:mm with optional trailing text,
                ' are tested after RemoveSurround strips the quote and # characters; matches
                ' become date or date-time literals through AbsDateFormat or AbsDateTimeFormat.
                If LikesAny(RemoveSurround(sValue, """", "'", "#"), True, "##.##.####") Then
                    sValue = AbsDateFormat(RemoveSurround(sValue, """", "'", "#"))
                ElseIf LikesAny(RemoveSurround(sValue, """", "'", "#"), True, "##.##.#### ##:##*") Then
                    sValue = AbsDateTimeFormat(RemoveSurround(sValue, """", "'", "#"))
                End If

                ' A single empty value abandons the whole statement and returns "", rather than
                ' skipping just that pair.
                If sValue = "" Then Return ""
                ' A value that ContainsAll reports as containing both ' and " is left out of the
                ' WHERE clause, but the loop carries on.
                If ContainsAll(sValue, "'", """") Then bCorrect = False

                If bCorrect Then
                    ' Conditions are joined with AND; the first one gets no prefix. Fields go
                    ' through Brackets with "[" and "]", and values are inserted as given, so text
                    ' values must already carry their quotes.
                    sWhere = IIf(sWhere > "", sWhere & " AND ", "") & Brackets(sField, "[", "]") & " = " & sValue
                End If
            Next
        End With

        ' When every pair was skipped, or the dictionary was empty, no statement is built.
        If sWhere = "" Then Return ""
        sSelect = "SELECT * FROM " & Brackets(sDbTable, "[", "]") & " WHERE " & sWhere
        Debug.Assert(sWhere > "")
        BuildSelectByDictionary = sSelect
        Debug.Assert(Not Contains(sSelect, " =  AND ", False, 0))
    End Function

    ''' <summary>
    ''' Transform the value to the date format as #2012-09-28#
    ''' </summary>
    ''' <param name="vValue">Value for Date</param>
    ''' <returns>Date literal or NULL</returns>
    Public Function AbsDateFormat(ByVal vValue As Object, _
                      Optional ByVal sSurrChar As String = "", _
                      Optional ByVal bDoSurround As Boolean = True, _
                      Optional ByVal bUseDashIfMsSql As Boolean = True, _
                      Optional ByVal bMSSQLCurrent As Boolean = False) As String
        On Error Resume Next

        Dim sRetVal As String = ""
        Dim sDateDotDel As String
        Dim sDateDash As String

        ' An explicit sSurrChar always wins; otherwise the default is ' for the MS SQL mode and #
        ' for the other mode. Passing bDoSurround False with no sSurrChar leaves the literal bare.
        If sSurrChar = "" And bDoSurround Then
            sSurrChar = IIf(bMSSQLCurrent, "'", "#")
        End If

        ' Dashes are dropped only in MS SQL mode with bUseDashIfMsSql False, so the literal takes
        ' the form '20100305' instead of '2010-03-05'.
        If Not bUseDashIfMsSql And bMSSQLCurrent Then
            sDateDash = ""
        Else
            sDateDash = "-"
        End If

        ' A value wrapped in # on both sides is unwrapped before the IsDate test.
        If Left(CStr(vValue), 1) = "#" And Right(CStr(vValue), 1) = "#" Then
            vValue = RemoveSurround(CStr(vValue), """", "'", "#")
        End If

        ' IsDate and the Year, Month and Day functions follow the current culture; month and day
        ' are zero-padded to two digits.
        If IsDate(vValue) Then
            sRetVal = sSurrChar & Year(vValue) & _
                      sDateDash & _
                      Right("0" & Month(vValue), 2) & sDateDash & _
                      Right("0" & Day(vValue), 2) & _
                      sSurrChar
        ElseIf CStr(vValue) Like "##[.,/]##[.,/]####*" Then
            ' This branch runs when IsDate rejects a dd.mm.yyyy-shaped string. Fixed positions
            ' give year 7–10, month 4–5 and day 1–2, so "05.03.2010" becomes #2010-03-05#.
            sRetVal = sSurrChar & Mid(CStr(vValue), 7, 4) & sDateDash & _
                      Mid(CStr(vValue), 4, 2) & sDateDash & _
                      Left(CStr(vValue), 2) & sSurrChar
        ElseIf CStr(vValue) Like "'####-##-##'" Then
            ' A value that is already a quoted 'yyyy-mm-dd' literal is unquoted, converted with
            ' MyCDate and wrapped again.
            sRetVal = CStr(MyCDate(RemoveQuotes(CStr(vValue), False, False)))
            If sRetVal > "" Then
                sRetVal = sSurrChar & sRetVal & sSurrChar
            End If
        Else
            ' As a fallback, the value is trimmed and its line breaks are replaced with spaces; it
            ' is formatted through ParseDateTime only if the cleaned string passes IsDate.
            sDateDotDel = MyTrim(CStr(vValue), "")
            sDateDotDel = ReplaceCRs(sDateDotDel, " ", True)
            If IsDate(sDateDotDel) Then
                sRetVal = sSurrChar & ParseDateTime(sDateDotDel) & sSurrChar
            End If
        End If

        ' Any value that no branch could format becomes the unquoted keyword NULL, so it can be
        ' placed straight into SQL.
        If sRetVal = "" Then
            sRetVal = "NULL"
#If DEBUG Then
            Debug.Assert(Not CStr(vValue) Like "*##*")
#End If
        End If

        AbsDateFormat = sRetVal
    End Function

    ''' <summary>
    ''' Transform the value to the date and time format as #2012-09-28 18:59:06#
    ''' </summary>
    ''' <param name="vValue">Value for Date and Time</param>
    ''' <returns>Date and time literal or NULL</returns>
    Public Function AbsDateTimeFormat(ByVal vValue As Object, _
                      Optional ByVal sSurrChar As String = "", _
                      Optional ByVal bIncludeSeconds As Boolean = True, _
                      Optional ByVal bDoSurround As Boolean = True, _
                      Optional ByVal bUseDashIfMsSql As Boolean = True, _
                      Optional ByVal bMSSQLCurrent As Boolean = False) As String
        On Error Resume Next

        Dim sRetVal As String = ""
        Dim sDateDotDel As String
        Dim sDateDash As String

        ' The surround and dash rules match AbsDateFormat.
        If sSurrChar = "" And bDoSurround Then
            sSurrChar = IIf(bMSSQLCurrent, "'", "#")
        End If

        If Not bUseDashIfMsSql And bMSSQLCurrent Then
            sDateDash = ""
        Else
            sDateDash = "-"
        End If

        ' Seconds are appended only when bIncludeSeconds is True; hours and minutes are always
        ' zero-padded to two digits.
        If IsDate(vValue) Then
            sRetVal = sSurrChar & _
                      Year(vValue) & sDateDash & _
                      Right("0" & Month(vValue), 2) & _
                                      sDateDash & _
                      Right("0" & Day(vValue), 2) & _
                      " " & _
                      Right("0" & Hour(vValue), 2) & ":" & _
                      Right("0" & Minute(vValue), 2) & IIf(bIncludeSeconds, ":" & _
                      Right("0" & Second(vValue), 2), "") & sSurrChar
        ElseIf IsDBNull(vValue) Then
            ' A database null maps directly to NULL.
            sRetVal = "NULL"
        Else
            sDateDotDel = MyTrim(CStr(vValue), "")
            sDateDotDel = ReplaceCRs(sDateDotDel, " ", True)
            ' Text is cut to 19 characters, the length of "dd.mm.yyyy hh:mm:ss", which drops
            ' trailing text such as milliseconds.
            sDateDotDel = Left(sDateDotDel, 19)
            If Not IsDate(sDateDotDel) Then
                ' If the cut string is still not a date but starts with dd.mm.yyyy, only that
                ' 10-character date part is kept, and the time is lost.
                If sDateDotDel Like "##[.,/]##[.,/]####*" Then
                    sDateDotDel = Left(sDateDotDel, 10)
                End If
            End If
            ' The final text comes from ParseDateTime, which selects a layout by pattern.
            If IsDate(sDateDotDel) Then
                sRetVal = sSurrChar & ParseDateTime(sDateDotDel) & sSurrChar
            End If
        End If

        ' As in AbsDateFormat, an unparsed value falls back to NULL.
        If sRetVal = "" Then
            sRetVal = "NULL"
#If DEBUG Then
            Debug.Assert(Not CStr(vValue) Like "*#*")
#End If
        End If

        AbsDateTimeFormat = sRetVal
    End Function


    ''' <summary>
    ''' Transform the value to the time format as hh:mm:ss
    ''' </summary>
    ''' <param name="oValue">Value as Date</param>
    ''' <returns>08:13:18</returns>
    Public Function AbsTimeFormat(ByVal oValue As Object) As String
        ' Non-date input returns an empty string, not NULL as in the date formatters; for example,
        ' a value at 8:05:09 gives "08:05:09".
        If IsDate(oValue) Then
            Dim dDate As Date = CDate(oValue)
            Return Right("0" & Hour(dDate), 2) & ":" _
                    & Right("0" & Minute(dDate), 2) & ":" _
                    & Right("0" & Second(dDate), 2)
        End If
        Return ""
    End Function

#End Region

#Region " Helper Methods "

    Public Function ParseDate(ByVal sValue As String) As String
        Dim sRetVal As String = ""
        Dim sYear As String
        Dim sMonth As String
        Dim sDay As String

        ' In slash layouts, the year is the four characters after the last "/", the month is the
        ' text before the first "/", and the day is the text between the slashes.
        If LikesAny(sValue, True, "##/##/####*", "#*/#*/####*") Then
            sYear = Mid(sValue, InStrRev(sValue, "/") + 1, 4)
            sMonth = Trim(BeforeSubstr(sValue, "/", False, 1, True, True, False, 0))
            sDay = Trim(AfterAndBeforeSubstr(sValue, "/", "/", True, False, False, True, 1, ""))
            ' When the month field exceeds 12, ExchangeValues is called on the month and day
            ' fields before they are padded.
            If Val(sMonth) > 12 Then
                ExchangeValues(sMonth, sDay)
            End If
            sRetVal = sYear & "-" & Right("0" & sMonth, 2) & "-" & Right("0" & sDay, 2)
        ElseIf sValue Like "##.##.####" Then
            ' Dotted layouts are read day first: "05.03.2010" gives "2010-03-05".
            sYear = Right(sValue, 4)
            sMonth = Mid(sValue, 4, 2)
            sDay = Left(sValue, 2)
            If Val(sMonth) > 12 Then
                ExchangeValues(sMonth, sDay)
            End If
            sRetVal = sYear & "-" & Right("0" & sMonth, 2) & "-" & Right("0" & sDay, 2)
        ElseIf sValue Like "##.##.##" Then
            ' Two-digit years starting with 0, or not above the current year mod 100, go to 20xx;
            ' others go to 19xx. With the current year mod 100 at 24, "05" gives 2005, "15" gives
            ' 2015 and "30" gives 1930.
            sYear = Right(sValue, 2)
            If StartsWith(sYear, "0", False) Then
                sYear = "20" & sYear
            ElseIf Val(sYear) <= Year(Now) Mod 100 Then
                sYear = "20" & sYear
            Else
                sYear = "19" & sYear
            End If
            sMonth = Mid(sValue, 4, 2)
            sDay = Left(sValue, 2)
            If Val(sMonth) > 12 Then
                ExchangeValues(sMonth, sDay)
            End If
            sRetVal = sYear & "-" & Right("0" & sMonth, 2) & "-" & Right("0" & sDay, 2)
        ElseIf sValue Like "##.## ##:##" Then
            ' A day and month without a year take the current year; the time part is discarded
            ' here.
            sYear = CStr(Year(Now))
            sMonth = Mid(sValue, 4, 2)
            sDay = Left(sValue, 2)
            If Val(sMonth) > 12 Then
                ExchangeValues(sMonth, sDay)
            End If
            sRetVal = sYear & "-" & sMonth & "-" & sDay
        ElseIf sValue Like "сегодня*" Then
            ' The Russian words for "today" and "yesterday" resolve to the system date; the Like
            ' match is governed by the module's Option Compare setting.
            sRetVal = CStr(Today)
            sRetVal = CStr(Year(sRetVal)) & "-" & Right("0" & Month(sRetVal), 2) & "-" & Right("0" & Day(sRetVal), 2)
        ElseIf sValue Like "вчера*" Then
            sRetVal = CStr(DateAdd("d", -1, Today))
            sRetVal = CStr(Year(sRetVal)) & "-" & Right("0" & Month(sRetVal), 2) & "-" & Right("0" & Day(sRetVal), 2)
        End If

        ' An input that matches no layout returns "".
        Return sRetVal
    End Function

    Public Function ParseDateTime(ByVal sExp As String) As String
        Dim sRetVal As String
        Dim sYear As String
        Dim sMonth As String
        Dim sDay As String
        Dim sHour As String
        Dim sMinute As String
        Dim sSecond As String

        ' The layouts are tested longest first, so a value with seconds is not caught by the
        ' pattern without seconds; "05.03.2010 18:59:06" becomes "2010-03-05 18:59:06".
        If sExp Like "##.##.#### ##:##:##" Then
            sYear = Mid(sExp, 7, 4)
            sMonth = Mid(sExp, 4, 2)
            sDay = Left(sExp, 2)
            If Val(sMonth) > 12 Then
                ExchangeValues(sMonth, sDay)
            End If
            sHour = Mid(sExp, 12, 2)
            sMinute = Mid(sExp, 15, 2)
            sSecond = Mid(sExp, 18, 2)
            sRetVal = sYear & "-" & sMonth & "-" & sDay & " " & sHour & ":" & sMinute & ":" & sSecond
        ElseIf sExp Like "##.##.#### ##:##" Then
            sYear = Mid(sExp, 7, 4)
            sMonth = Mid(sExp, 4, 2)
            sDay = Left(sExp, 2)
            If Val(sMonth) > 12 Then
                ExchangeValues(sMonth, sDay)
            End If
            sHour = Mid(sExp, 12, 2)
            sMinute = Mid(sExp, 15, 2)
            sRetVal = sYear & "-" & sMonth & "-" & sDay & " " & sHour & ":" & sMinute
        ElseIf sExp Like "##.## ##:##" Then
            ' For dd.mm hh:mm, the current year is used, with the hour at positions 7–8 and the
            ' minutes at 10–11.
            sYear = CStr(Year(Now))
            sMonth = Mid(sExp, 4, 2)
            sDay = Left(sExp, 2)
            If Val(sMonth) > 12 Then
                ExchangeValues(sMonth, sDay)
            End If
            sHour = Mid(sExp, 7, 2)
            sMinute = Mid(sExp, 10, 2)
            sRetVal = sYear & "-" & sMonth & "-" & sDay & " " & sHour & ":" & sMinute
        ElseIf sExp Like "сегодня*" Then
            sRetVal = CStr(Today)
            sRetVal = CStr(Year(sRetVal)) & "-" & Right("0" & Month(sRetVal), 2) & "-" & Right("0" & Day(sRetVal), 2)
        ElseIf sExp Like "вчера*" Then
            sRetVal = CStr(DateAdd("d", -1, Today))
            sRetVal = CStr(Year(sRetVal)) & "-" & Right("0" & Month(sRetVal), 2) & "-" & Right("0" & Day(sRetVal), 2)
        Else
            ' Anything without a time pattern is handed to ParseDate and so may come back empty.
            sRetVal = ParseDate(sExp)
        End If

        Return sRetVal
    End Function


    ''' <summary>
    ''' Получить данные текущей даты и времени
    ''' </summary>
    ''' <param name="sSurChar">Символ ограничения</param>
    ''' <returns>
    ''' Даты и времени в формате [#м/д/гггг ч:м#]
    ''' </returns>
    ''' <remarks>
    ''' Используется вместе с базой данных, принадлежащих среде 
    ''' Microsoft Windows
    ''' </remarks>
    Public Function GetCurDateAndTime(Optional ByVal sSurChar As String = "#") As String
        ' The result uses month/day/year order without zero padding or seconds, wrapped in
        ' sSurChar.
        Return sSurChar & Month(Now) & "/" & Day(Now) & "/" & Year(Now) & " " & Hour(Now) & ":" & Minute(Now) & sSurChar
    End Function

    ''' <summary>
    ''' Перевод союзов в операторы SQL
    ''' </summary>
    ''' <param name="sConj">Текст с союзами</param>
    ''' <returns>
    ''' обработанный текст
    ''' </returns>
    ''' <remarks>
    ''' Правило конъюнкции:
    ''' "ИЛИ" -> "OR"
    ''' "И НЕ" -> "AND NOT"
    ''' "И" -> "AND"
    ''' </remarks>
    Public Function TranslateConj(ByVal sConj As String) As String
        Dim sRetValue As String = sConj
        ' The replacements use text comparison, so they ignore case.
        sRetValue = Replace(sRetValue, "ИЛИ", "OR", 1, -1, CompareMethod.Text)
        ' "И НЕ" is replaced before the lone "И" so it becomes "AND NOT" rather than "AND НЕ".
        sRetValue = Replace(sRetValue, "И НЕ", "AND NOT", 1, -1, CompareMethod.Text)
        ' Padding with spaces lets " И " match at the very start or end as a whole word; Mid then
        ' drops the leading pad.
        sRetValue = Mid(Replace(" " & sRetValue & " ", " И ", " AND ", 1, -1, CompareMethod.Text), 2)
        ' This drops the trailing pad, so empty input comes back empty.
        sRetValue = Left(sRetValue, Len(sRetValue) - 1)
        Return sRetValue
    End Function

#End Region

End Module
#End Region
