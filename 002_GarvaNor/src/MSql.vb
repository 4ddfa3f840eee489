Partial Public Module MSql

    ' Следующая функция возвращает команду SELECT на основе передаваемых ей параметров. Функция пытается выбрать
    ' наиболее подходящий синтаксис таким образом, чтобы выполнение команды не вызывало ошибки.
    '
    Public Function BuildSelect(sSelect As String, Optional sFrom As String = "", Optional sWhere As String = "", Optional sOrderBy As String = "", Optional sGroupBy As String = "", Optional sHaving As String = "") As String
        
        ' Any runtime error moves execution on to the next statement, so a failing MStrings call
        ' leaves sReturn as built so far instead of raising to the caller.
        On Error Resume Next
        
        ' An empty select list becomes "*". Each optional part below is tested with > "", which is
        ' true for any non-empty string, so an empty argument just leaves that clause out.
        Dim sReturn As String = "SELECT " & IIf(sSelect = "", "*", sSelect)
        If sFrom > "" Then sReturn &= " FROM " & sFrom
        ' In debug builds this flags a call with no FROM source; release builds still return the
        ' bare SELECT.
        Debug.Assert(sFrom > "")
        ' Clauses are appended in SQL order (WHERE, GROUP BY, HAVING, ORDER BY), whatever order
        ' the parameters come in.
        If sWhere > "" Then sReturn &= " WHERE " & sWhere
        If sGroupBy > "" Then
            ' When the WHERE text already carries a GROUP BY, as checked by MStrings.Contains,
            ' sGroupBy is not appended, so the query never gets the clause twice.
            If MStrings.Contains(sWhere, "GROUP BY", False, 0) Then
                Debug.Assert(Date.Now.Day = 4)
            Else
                sReturn &= " GROUP BY " & sGroupBy
            End If
        End If
        If sHaving > "" Then sReturn &= " HAVING " & sHaving
        If sOrderBy > "" Then
            ' The order list is trimmed and passed through MStrings helpers given "," at its end
            ' and "ORDER BY" at its start, then trimmed again. For example, BuildSelect("a, b",
            ' "T", "x = 1", "b DESC") gives "SELECT a, b FROM T WHERE x = 1 ORDER BY b DESC".
            sReturn &= " ORDER BY " & Trim(MStrings.RemoveStartSubstr(MStrings.RemoveEndSubstr(Trim(sOrderBy), ",", False, True), "ORDER BY", False, False))
        End If
        
        BuildSelect = sReturn
        
    End Function

    ' Следующая функция возвращает команду SELECT на основе объекта-словаря с запрашиваемыми
    ' именами полей и значениями, указанными в словаре
    '
    Public Function BuildSelectByDictionary(oDictionary As Object, sDbTable As String) As String
    
        On Error Resume Next
        
        Dim sReturn As String = ""
        Dim sSQL As String = ""
        Dim sField As String = ""
        Dim sValue As String = ""
        
        ' A missing dictionary returns "" before any late-bound member is touched.
        If oDictionary Is Nothing Then Return ""
        
        ' oDictionary is late-bound. Keys() and Items() are read as parallel arrays indexed from 0
        ' to Count - 1, so key i pairs with value i.
        Dim vKeys = oDictionary.Keys()
        Dim vValues = oDictionary.Items()
        
        Dim iItemNo As Integer
        For iItemNo = 0 To oDictionary.Count - 1
            sField = ""
            sValue = ""
            Dim iFormatOK As Boolean = True
            sField = vKeys(iItemNo)
            ' A DBNull value becomes "[field] IS NULL", because "= NULL" would never match in SQL.
            If IsDBNull(vValues(iItemNo)) Then
                sReturn &= IIf(sReturn > "", " AND ", "") & MStrings.Brackets(sField, "[", "]") & " IS NULL"
                Continue For
            End If
            ' Other values go into the SQL text as they stand, so the caller must pass ready-made
            ' SQL literals (quoted strings, numbers).
            sValue = vValues(iItemNo)
            
            Dim sBareValue As String = MStrings.RemoveSurround(sValue, """", "'", "#")
            ' The date-only pattern has no trailing wildcard, so a value with a time part fails it
            ' and goes on to the date-time test. Either match is rewritten through AbsDateFormat
            ' or AbsDateTimeFormat, so '05.03.2024' becomes #2024-03-05#.
            If MStrings.LikesAny(sBareValue, True, "##.##.####") Then
                sValue = AbsDateFormat(MStrings.RemoveSurround(sValue, """", "'", "#"))
            ElseIf MStrings.LikesAny(sBareValue, True, "##.##.#### ##:##*") Then
                sValue = AbsDateTimeFormat(MStrings.RemoveSurround(sValue, """", "'", "#"))
            End If

            ' An entry whose value holds both a single and a double quote is left out of the WHERE
            ' completely; it does not end the loop.
            If MStrings.ContainsAll(sValue, "'", """") Then iFormatOK = False
            If iFormatOK Then sReturn &= IIf(sReturn > "", " AND ", "") & MStrings.Brackets(sField, "[", "]") & " = " & sValue
            
        Next
        
        ' If every entry was left out, sReturn is empty and the statement ends in " WHERE ".
        sSQL = "SELECT * FROM " & MStrings.Brackets(sDbTable, "[", "]") & " WHERE " & sReturn
        Debug.Assert(sReturn > "") ' пустой where не допускается
        BuildSelectByDictionary = sSQL
        
        ' A value that came through as an empty string would leave " =  AND " in the text; in
        ' debug builds this assert flags it.
        Debug.Assert(MStrings.Contains(sSQL, " =  AND ", False, 0) = False)
        
    End Function


    ' Следующая процедура форматирует дату, передаваемую в ней, в "абсолютную" конструкцию
    '
    Public Function AbsDateFormat(vValue As Object, Optional sSurrChar As String = "", Optional bDoSurround As Boolean = True, Optional bUseDashIfMsSql As Boolean = True, Optional bMSSQLCurrent As Boolean = False) As String
        
        On Error Resume Next
        
        Dim sReturn As String = ""
        
        Dim sDateSeparator As String
        ' With no explicit surround character, MS SQL mode uses a single quote and the other mode
        ' uses #. When bDoSurround is False, the result is bare.
        If sSurrChar = "" And bDoSurround Then sSurrChar = IIf(bMSSQLCurrent, "'", "#")
        ' The separator is dropped only when MS SQL mode is on and dashes are turned off, which
        ' gives yyyymmdd. Every other combination gives yyyy-mm-dd.
        If bUseDashIfMsSql = False And bMSSQLCurrent Then sDateSeparator = "" Else sDateSeparator = "-"
        
        ' Surrounding # marks are stripped first so that IsDate can judge the inner text.
        If Left(vValue, 1) = "#" And Right(vValue, 1) = "#" Then vValue = MStrings.RemoveSurround(vValue, """", "'", "#")
        
        ' IsDate and CDate follow the current culture, so which day and month this branch picks
        ' depends on the machine's settings.
        If IsDate(vValue) Then '=== 1( 
            
            sReturn = sSurrChar & Year(CDate(vValue)) &
                        sDateSeparator &
                        Right("0" & Month(CDate(vValue)), 2) &
                        sDateSeparator &
                        Right("0" & Day(CDate(vValue)), 2) &
                      sSurrChar
            
        ElseIf CStr(vValue) Like "##[.,/]##[.,/]####*" Then '=== 1)( 
            
            ' The positions are fixed: day, separator, month, separator, year. For "05.03.2024",
            ' Mid(7, 4) gives "2024", Mid(4, 2) gives "03" and Left(2) gives "05", so the result
            ' is #2024-03-05#.
            sReturn = sSurrChar & Mid(vValue, 7, 4) &
                        sDateSeparator &
                        Mid(vValue, 4, 2) &
                        sDateSeparator &
                        Left(vValue, 2) &
                      sSurrChar
            
        ElseIf CStr(vValue) Like "'####-##-##'" Then '=== 1)( 
            
                ' A quoted ISO value is unquoted and passed to MNumbers.MyCDate. It is wrapped
                ' only if that returns something, so an empty result still ends as NULL below.
                sReturn = MNumbers.MyCDate(MStrings.RemoveQuotes(vValue, False, False))
                If sReturn > "" Then sReturn = sSurrChar & sReturn & sSurrChar
            
        Else '=== 1)( 
            
            Dim sBareExp As String
            sBareExp = MStrings.MyTrim(vValue, "")
            ' Line breaks are turned into spaces before a last IsDate try, and ParseDateTime then
            ' reorders the date parts.
            sBareExp = MStrings.ReplaceCRs(sBareExp, " ", True)
                
            If IsDate(sBareExp) Then '=== 2( 
                sReturn = sSurrChar & ParseDateTime(sBareExp) & sSurrChar
            End If '=== 2)
            
        End If '=== 1)
        
        If sReturn = "" Then
            ' Input that no branch recognises becomes the unquoted SQL literal NULL. In debug
            ' builds the assert flags such input when it holds two adjacent digits.
            sReturn = "NULL"
            Debug.Assert(CStr(vValue) Like "*##*" = False)
        End If
        
        AbsDateFormat = sReturn
            
    End Function
    
    Public Function AbsDateTimeFormat(vValue As Object, Optional sSurrChar As String = "", Optional bIncludeSeconds As Boolean = True, Optional bDoSurround As Boolean = True, Optional bUseDashIfMsSql As Boolean = True, Optional bMSSQLCurrent As Boolean = False) As String
        
        On Error Resume Next
        
        Dim sReturn As String = ""
        
        Dim sDateSeparator As String
        If sSurrChar = "" And bDoSurround Then sSurrChar = IIf(bMSSQLCurrent, "'", "#")
        If bUseDashIfMsSql = False And bMSSQLCurrent Then sDateSeparator = "" Else sDateSeparator = "-"
        
        ' For a value IsDate accepts, the result is zero-padded, so 5 March 2024 at 14:07:09
        ' becomes #2024-03-05 14:07:09#, or #2024-03-05 14:07# without seconds.
        If IsDate(vValue) Then '=== 1( 
                
                sReturn = sSurrChar &
                        Year(CDate(vValue)) &
                        sDateSeparator &
                        Right("0" & Month(CDate(vValue)), 2) &
                        sDateSeparator &
                        Right("0" & Day(CDate(vValue)), 2) &
                      " " &
                        Right("0" & Hour(CDate(vValue)), 2) &
                        ":" &
                        Right("0" & Minute(CDate(vValue)), 2) &
                        IIf(bIncludeSeconds, ":" & Right("0" & Second(CDate(vValue)), 2), "") &
                      sSurrChar

        ElseIf IsDBNull(vValue) Then
            
                ' IsDate rejects DBNull, so the DBNull value reaches this test and becomes the SQL
                ' literal NULL.
                sReturn = "NULL"
                    
        Else
            
            Dim sBareExp As String
            sBareExp = MStrings.MyTrim(vValue, "")
            sBareExp = MStrings.ReplaceCRs(sBareExp, " ", True)
            ' 19 characters is the length of "dd.mm.yyyy hh:mm:ss", so any text after that is cut
            ' off.
            sBareExp = Left(sBareExp, 19)
            
            If Not IsDate(sBareExp) Then
                
                ' When the text still isn't a date but starts like dd.mm.yyyy, only those 10
                ' characters are kept. The date is kept and the time is lost.
                If sBareExp Like "##[.,/]##[.,/]####*" Then
                    sBareExp = Left(sBareExp, 10)
                End If
                
            End If
                
            If IsDate(sBareExp) Then '=== 2( 
                sReturn = sSurrChar & ParseDateTime(sBareExp) & sSurrChar
            End If '=== 2)
            
        End If
        
        If sReturn = "" Then
            ' Unparsed input gives NULL. In debug builds the assert flags it if the input held any
            ' digit.
            sReturn = "NULL"
            Debug.Assert(CStr(vValue) Like "*#*" = False)
        End If
        
        AbsDateTimeFormat = sReturn
            
    End Function

    Public Function AbsTimeFormat(oValue) As String
           If IsDate(oValue) Then
                Dim dDummy As Date = CDate(oValue)
                ' The result is a zero-padded hh:mm:ss with no surround character. A non-date
                ' gives "", not NULL.
                AbsTimeFormat = Right("0" & Hour(dDummy), 2) & ":" & _
                                Right("0" & Minute(dDummy), 2) & ":" & _
                                Right("0" & Second(dDummy), 2)
            Else
                AbsTimeFormat = ""
            End If

    End Function

    Public Function ParseDate(sValue As String) As String
        Dim sReturn As String = ""
        ' Select Case True takes the first pattern that matches. Input that matches none returns
        ' "".
        Select Case True
            Case MStrings.LikesAny(sValue, True, "##/##/####*", "#*/#*/####*")
                ' The year is the four characters after the last slash, the month comes before the
                ' first slash, and the day lies between the slashes.
                Dim sYear = Mid(sValue, InStrRev(sValue, "/") + 1, 4)
                Dim sMonth As String = Trim(MStrings.BeforeSubstr(sValue, "/", False, 1, True, True, False, 0))
                Dim sDay As String = Trim(MStrings.AfterAndBeforeSubstr(sValue, "/", "/", True, False, False, True, 1, ""))
                ' A "month" above 12 is traded with the day. So "25/12/2024" starts as month 25
                ' and day 12 and ends as "2024-12-25".
                If Val(sMonth) > 12 Then MMisc.ExchangeValues(sMonth, sDay)
                sReturn = sYear & "-" & Right("0" & sMonth, 2) & "-" & Right("0" & sDay, 2)
            Case sValue Like "##.##.####"
                Dim sYear = Right(sValue, 4)
                Dim sMonth As String = Mid(sValue, 4, 2)
                Dim sDay As String = Left(sValue, 2)
                If Val(sMonth) > 12 Then MMisc.ExchangeValues(sMonth, sDay)
                sReturn = sYear & "-" & Right("0" & sMonth, 2) & "-" & Right("0" & sDay, 2)
            Case sValue Like "##.##.##"
                Dim sYear = Right(sValue, 2)
                ' A two-digit year goes to 20xx if it starts with 0 or is at most the current
                ' year's last two digits; otherwise it goes to 19xx. For example, "15.06.87" gives
                ' 1987 while the current two-digit year is below 87.
                If MStrings.StartsWith(sYear, "0", False) Then
                    sYear = "20" & sYear
                ElseIf Val(sYear) <= Year(Date.Now) Mod 100 Then
                    sYear = "20" & sYear
                Else
                    sYear = "19" & sYear
                End If
                Dim sMonth As String = Mid(sValue, 4, 2)
                Dim sDay As String = Left(sValue, 2)
                If Val(sMonth) > 12 Then MMisc.ExchangeValues(sMonth, sDay)
                sReturn = sYear & "-" & Right("0" & sMonth, 2) & "-" & Right("0" & sDay, 2)
            ' A day.month value with a time takes the current year, and its time part is dropped.
            Case sValue Like "##.## ##:##"
                Dim sYear As String = Year(Date.Now)
                Dim sMonth As String = Mid(sValue, 4, 2)
                Dim sDay As String = Left(sValue, 2)
                If Val(sMonth) > 12 Then MMisc.ExchangeValues(sMonth, sDay)
                sReturn = sYear & "-" & sMonth & "-" & sDay
            Case sValue Like "сегодня*"
                ' Today's date goes through a culture-formatted string and back through CDate
                ' before it is rebuilt as yyyy-mm-dd. The "вчера" case does the same with
                ' yesterday's date.
                sReturn = Date.Today
                sReturn = Year(CDate(sReturn)) & "-" & Right("0" & Month(CDate(sReturn)), 2) & "-" & Right("0" & Day(CDate(sReturn)), 2)
            Case sValue Like "вчера*"
                sReturn = DateAdd("d", -1, Date.Today)
                sReturn = Year(CDate(sReturn)) & "-" & Right("0" & Month(CDate(sReturn)), 2) & "-" & Right("0" & Day(CDate(sReturn)), 2)
        End Select
        Return sReturn
    End Function

    Public Function ParseDateTime(sExp As String) As String
        ' Это функция получает строку с датой и временем из внешнего истояника и превращает ее в строку, которую можно
        ' использовать именно как дату и время
        ' Вход: строка даты любого вида из array (сф)
        ' Выход: строка даты в формате "yyyy-mm-dd"
        
        Dim sReturn As String
        ' The time-bearing patterns return yyyy-mm-dd hh:mm[:ss]. For example, "05.03.2024
        ' 14:07:09" reads the time at positions 12, 15 and 18 and gives "2024-03-05 14:07:09".
        Select Case True
            Case sExp Like "##.##.#### ##:##:##"
                Dim sYear = Mid(sExp, 7, 4)
                Dim sMonth As String = Mid(sExp, 4, 2)
                Dim sDay As String = Left(sExp, 2)
                If Val(sMonth) > 12 Then MMisc.ExchangeValues(sMonth, sDay)
                Dim sHH As String = Mid(sExp, 12, 2)
                Dim sMM As String = Mid(sExp, 15, 2)
                Dim sSS As String = Mid(sExp, 18, 2)
                sReturn = sYear & "-" & sMonth & "-" & sDay & " " & sHH & ":" & sMM & ":" & sSS
            Case sExp Like "##.##.#### ##:##"
                Dim sYear = Mid(sExp, 7, 4)
                Dim sMonth As String = Mid(sExp, 4, 2)
                Dim sDay As String = Left(sExp, 2)
                If Val(sMonth) > 12 Then MMisc.ExchangeValues(sMonth, sDay)
                Dim sHH As String = Mid(sExp, 12, 2)
                Dim sMM As String = Mid(sExp, 15, 2)
                sReturn = sYear & "-" & sMonth & "-" & sDay & " " & sHH & ":" & sMM
            Case sExp Like "##.## ##:##"
                Dim sYear As String = Year(Date.Now)
                Dim sMonth As String = Mid(sExp, 4, 2)
                Dim sDay As String = Left(sExp, 2)
                If Val(sMonth) > 12 Then MMisc.ExchangeValues(sMonth, sDay)
                ' In the short day.month form the time starts at position 7, so "05.03 14:07"
                ' gives the current year, then "-03-05 14:07".
                Dim sHH As String = Mid(sExp, 7, 2)
                Dim sMM As String = Mid(sExp, 10, 2)
                sReturn = sYear & "-" & sMonth & "-" & sDay & " " & sHH & ":" & sMM
            Case sExp Like "сегодня*"
                sReturn = Date.Today
                sReturn = Year(CDate(sReturn)) & "-" & Right("0" & Month(CDate(sReturn)), 2) & "-" & Right("0" & Day(CDate(sReturn)), 2)
            Case sExp Like "вчера*"
                sReturn = DateAdd("d", -1, Date.Today)
                sReturn = Year(CDate(sReturn)) & "-" & Right("0" & Month(CDate(sReturn)), 2) & "-" & Right("0" & Day(CDate(sReturn)), 2)
            Case Else
                ' Anything else goes to ParseDate, which returns a date only, or "" for an unknown
                ' form.
                sReturn = ParseDate(sExp)
        End Select
        Return sReturn
    End Function

    Public Function GetCurDateAndTime(Optional sSurChar As String = "#") As String
        ' The parts are month/day/year hour:minute with no zero padding, so 9:07 on 5 March comes
        ' out as #3/5/2024 9:7#.
        GetCurDateAndTime = sSurChar _
        & Month(Date.Now) & "/" & Day(Date.Now) & "/" & Year(Date.Now) & " " _
        & Hour(Date.Now) & ":" & Minute(Date.Now) _
        & sSurChar
    End Function

    Public Function TranslateConj(sConj As String) As String
        ' Исправляет запальные русско-английские операторы на их английские аналоги
        Dim sReturn As String = sConj
        ' The comparisons are case-insensitive (CompareMethod.Text). "И НЕ" is replaced before the
        ' lone "И" so that it becomes "AND NOT" and not "AND НЕ".
        sReturn = Replace(sReturn, "ИЛИ", "OR",,, CompareMethod.Text)
        sReturn = Replace(sReturn, "И НЕ", "AND NOT",,, CompareMethod.Text)
        ' Padding with a space on each side lets an "И" at the very start or end match " И ".
        ' Mid(…, 2) and the Left below then remove the two pad spaces, so "a и b" becomes "a AND
        ' b" and "" stays "".
        sReturn = Mid(Replace(" " & sReturn & " ", " И ", " AND ",,, CompareMethod.Text), 2)
        sReturn = Left(sReturn, Len(sReturn) - 1)
        TranslateConj = sReturn
    End Function

End Module
