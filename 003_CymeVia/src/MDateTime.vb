Imports IxbeVex

''' <summary>
''' Holds helpers that turn a filter value typed by a user (an absolute date, a relative phrase in
''' Russian or English, or an empty value) into an SQL condition on a date or time column.
''' TranslateDateTimeValueForSql is the entry point and hands phrases on to the private handlers and
''' to the word-to-offset and word-to-interval helpers below.
''' </summary>
Public Module MDateTime

#Region "Constants"

    ''' <summary>
    ''' Pipe-separated phrases. ContainsAnySubstrOfLine checks a value against each one, and a hit
    ''' sends it to TodayYesterdayBeforeYesterdayTomorrowAfterTomorrow for a day offset from -2 to
    ''' 2.
    ''' </summary>
    Public Const g_sTodayYesterdayBeforeYesterdayTomorrowAfterTomorrowRu As String = "сегодня|вчера|позавчера|завтра|послезавтра"

    Public Const g_sTodayYesterdayBeforeYesterdayTomorrowAfterTomorrowEn As String = "today|yesterday|beforey esterday|tomorrow|after tomorrow"

    ''' <summary>
    ''' Pipe-separated modifiers. A hit together with the word месяц, год or квартал sends the value
    ''' to CurrentLastBeforeLastNext for a period offset.
    ''' </summary>
    Public Const g_sCurrentLastBeforeLastNextBeforeNextRu As String = "текущий|прошлый|позапрошлый|следующий|после следующего"

    Public Const g_sCurrentLastBeforeLastNextBeforeNextEn As String = "current|last|before last|next|before next"

    ''' <summary>
    ''' Comma list tested with ContainsWholeWord. A value equal to one of these names becomes a
    ''' weekday number and is compared with WEEKDAY(field, 2), where Monday counts as 1.
    ''' </summary>
    Public Const g_sWeekdays As String = CStr("" _
        & "Понедельник,Вторник,Среда,Четверг,Пятница,Суббота,Воскресенье")

    ''' <summary>
    ''' Comma list matched against the first word of the value. That word gives the month number,
    ''' and the first integer in the value is taken as the year.
    ''' </summary>
    Public Const g_sMonthsRu As String = CStr("" _
        & "Январь,Февраль,Март,Апрель,Май,Июнь,Июль,Август,Сентябрь,Октябрь,Ноябрь,Декабрь")

    Public Const g_sMonthsEn As String = CStr("" _
        & "January,February,March,April,May,June,July,August,September,October,November,December")

#End Region ' Constants

#Region "String <-> DateTime"

#Region "TranslateDateTimeValueForSql"
    ''' <summary>
    ''' Builds one SQL condition from sField, sOp and sValue. Checks run in a fixed order and the
    ''' first match wins, so a new phrase must go before any broader pattern that would also accept
    ''' it. sDbTable is used only for the per-field format setting and the companion date column
    ''' lookup. sValue_out receives the value as finally used: the original text, a converted date,
    ''' a day or year number, or an SQL fragment.
    ''' </summary>
    Public Function TranslateDateTimeValueForSql( _
            ByVal sField As String, _
            ByVal sOp As String, _
            ByVal sValue As String, _
            ByVal sDbTable As String, _
            Optional ByRef sValue_out As String = "") As String
        ' Any runtime error skips the failing statement and execution carries on. An unusable
        ' value can therefore leave sResult empty or only partly built instead of raising.
        On Error Resume Next

        Dim sResult As String = ""
        Dim sDateTimeFormat As String
        Dim sOpTrim As String
        Dim sDateTimeFieldFormat_Date As String = ""
        Dim sDateValue As String

        Dim sNewValue As String = sValue
        ' A trailing "()" is dropped so that "NOW()" and "GETDATE()" match the keyword tests
        ' below. The IN branch still uses the unstripped sValue.
        sNewValue = MStrings.RemoveEndSubstr(sNewValue, "()")

        Dim iNum As Integer
        Dim bIsValueInPast As Boolean
        Dim sTimeInterval As String
        Dim dDate As DateTime
        Dim dStartOfWeek As String
        Dim dEndOfWeek As String
        Dim iWeekDayNumber As Integer

        sOpTrim = Trim(sOp)
        Select Case sOpTrim
            Case "IN", "NOT IN"
                ' The list is passed through inside Parentheses and compared with the field
                ' formatted to minute precision.
                sResult = "FORMAT(" & sField & ", 'yyyy-MM-dd hh:mm')" & TransformOp(sOp) & Parentheses(sValue)
            Case Else

                ' Non-empty values go through the phrase checks. An empty value falls to the NULL
                ' handling near the end.
                If sNewValue > "" Then

                    ' The current moment, compared at minute precision on both sides.
                    If sNewValue = "Сейчас" Or UCase(sNewValue) = "NOW" Then
                        sNewValue = Now
                        sResult = "FORMAT(" & sField & ", 'yyyy-MM-dd hh:mm')" & TransformOp(sOp) & Quotes(IxbeVex.MMisc.MyFormat(sNewValue, "yyyy-MM-dd hh:mm"))
                    ElseIf LikesAny(sNewValue, False, "DATE", "GETDATE") Then
                        ' DATE or GETDATE means today, compared by calendar day only.
                        sNewValue = Now
                        sResult = "FORMAT(" & sField & ", 'yyyy-MM-dd')" & TransformOp(sOp) & Quotes(IxbeVex.MMisc.MyFormat(sNewValue, "yyyy-MM-dd"))

                    ElseIf LikesAny(MStrings.RemoveSubstrs(sNewValue, True, "()", " "), False, _
                            "NOW[+-]#", "NOW[+-]##", "NOW[+-]###") Then
                        ' Spaces and parentheses are removed before the pattern test, so "NOW() -
                        ' 3" is read as NOW-3. iNum is 3, the minus makes it -3, and the field is
                        ' compared with the moment three days back. Up to three digits are
                        ' accepted.
                        iNum = GetFirstIntegerNumber(sNewValue)
                        bIsValueInPast = ContainsAny(sNewValue, False, "-")
                        sNewValue = DateAdd("d", iNum * IIf(bIsValueInPast, -1, 1), Now)
                        sResult = "FORMAT(" & sField & ", 'yyyy-MM-dd hh:mm')" & TransformOp(sOp) & Quotes(IxbeVex.MMisc.MyFormat(sNewValue, "yyyy-MM-dd hh:mm"))
                    ElseIf LikesAny(sNewValue, False, "За *") Then
                        ' Phrases starting with За are handled entirely by
                        ' DateTimeSpellValueBeforeForSql.
                        sResult = DateTimeSpellValueBeforeForSql(sNewValue, sField, sOp)
                    ElseIf LikesAny(sNewValue, False, "Ближайши? *") Then
                        ' Phrases such as Ближайшие N units become a half-open range built by
                        ' DateTimeSpellValueNearTermForSql.
                        sResult = DateTimeSpellValueNearTermForSql(sNewValue, sField, sOp)

                    ElseIf ContainsAnySubstrOfLine(sNewValue, False, g_sTodayYesterdayBeforeYesterdayTomorrowAfterTomorrowRu, "|") Then
                        ' The offset runs from -2 to 2 days from now, and the comparison is by
                        ' date only.
                        iNum = TodayYesterdayBeforeYesterdayTomorrowAfterTomorrow(sNewValue)
                        sNewValue = DateAdd("d", iNum, Now)
                        sResult = "FORMAT(" & sField & ", 'yyyy-MM-dd')" & TransformOp(sOp) & Quotes(IxbeVex.MMisc.MyFormat(sNewValue, "yyyy-MM-dd"))

                    ElseIf LikesAny(sNewValue, False, _
                            "Текущая дата плюс *", _
                            "Текущая дата минус *", _
                            "Текущая дата и время плюс *", _
                            "Текущая дата и время минус *", _
                            "Текущее время плюс *", _
                            "Текущее время минус *") _
                            Then
                        ' The last word names the unit and the first integer gives the amount. For
                        ' example, "Текущая дата минус 2 часа" gives interval "h" and iNum 2, and
                        ' минус flips the result to two hours back.
                        sTimeInterval = GetTimeInterval(AfterSubstrRev(sNewValue, " "))
                        iNum = GetFirstIntegerNumber(sNewValue)
                        bIsValueInPast = ContainsAny(sNewValue, False, "минус", "minus")
                        dDate = DateAdd(sTimeInterval, iNum * IIf(bIsValueInPast, -1, 1), Now)
                        ' Precision follows the unit. Seconds keep seconds, hours and minutes keep
                        ' minutes, and every other unit compares by date.
                        Select Case sTimeInterval
                            Case "s"
                                sResult = "FORMAT(" & sField & ", 'dd.MM.yyyy HH:mm:ss')" & TransformOp(sOp) & Quotes(IxbeVex.MMisc.MyFormat(dDate, "dd.MM.yyyy HH:mm:ss"))
                            Case "h", "n"
                                sResult = "FORMAT(" & sField & ", 'dd.MM.yyyy HH:mm')" & TransformOp(sOp) & Quotes(IxbeVex.MMisc.MyFormat(dDate, "dd.MM.yyyy HH:mm"))
                            Case Else
                                sResult = "FORMAT(" & sField & ", 'yyyy-MM-dd')" & TransformOp(sOp) & Quotes(IxbeVex.MMisc.MyFormat(dDate, "yyyy-MM-dd"))
                        End Select
                    ElseIf sNewValue Like "* неделя" Then
                        ' Only these three phrases set dDate. Any other "* неделя" value leaves
                        ' dDate at its default.
                        Select Case sNewValue
                            Case "Текущая неделя"
                                dDate = Now
                            Case "Прошлая неделя"
                                dDate = DateAdd("d", -7, Now)
                            Case "Следующая неделя"
                                dDate = DateAdd("d", 7, Now)
                        End Select
                        ' With Monday as the first day, Monday is 1 and Sunday is 7. For a
                        ' Wednesday (3), the start is dDate - 2 (Monday) and the end is dDate + 5
                        ' (the next Monday). Left keeps the first ten characters of the date's
                        ' text form, which hold the date part when the date prints in a
                        ' ten-character form.
                        iWeekDayNumber = Weekday(dDate, vbMonday)
                        dStartOfWeek = Left(DateAdd("d", -iWeekDayNumber + 1, dDate), 10)
                        dEndOfWeek = Left(DateAdd("d", 8 - iWeekDayNumber, dDate), 10)
                        Select Case Trim(sOp)
                            Case "="
                                ' Equality becomes a half-open range from Monday up to, but not
                                ' including, the next Monday.
                                sResult = "(" & sField & " >= " & AbsDateFormat(dStartOfWeek) & " AND " & sField & " < " & AbsDateFormat(dEndOfWeek) & ")"
                            Case "<>"
                                sResult = "NOT (" & sField & " > " & AbsDateFormat(dStartOfWeek) & " AND " & sField & " < " & AbsDateFormat(dEndOfWeek) & ")"
                            Case ">"
                                ' For > and <=, the bound is the week's Sunday (dDate + 7 -
                                ' weekday). So > means after that Sunday and <= means up to and
                                ' including it.
                                dEndOfWeek = Left(DateAdd("d", 7 - iWeekDayNumber, dDate), 10)
                                sResult = sField & " > " & AbsDateFormat(dEndOfWeek)
                            Case "<"
                                ' For < and >=, the bound is the week's Monday.
                                dStartOfWeek = Left(DateAdd("d", -iWeekDayNumber + 1, dDate), 10)
                                sResult = sField & " < " & AbsDateFormat(dStartOfWeek)
                            Case ">="
                                dStartOfWeek = Left(DateAdd("d", -iWeekDayNumber + 1, dDate), 10)
                                sResult = sField & " >= " & AbsDateFormat(dStartOfWeek)
                            Case "<="
                                dEndOfWeek = Left(DateAdd("d", 7 - iWeekDayNumber, dDate), 10)
                                sResult = sField & " <= " & AbsDateFormat(dEndOfWeek)
                        End Select

                    ElseIf sNewValue = "Текущая дата и месяц любого года" Then
                        ' Compares month and day only, so the same calendar day matches in every
                        ' year.
                        sNewValue = Now
                        sResult = "FORMAT(" & sField & ", 'MM-dd')" & TransformOp(sOp) & Quotes(IxbeVex.MMisc.MyFormat(sNewValue, "MM-dd"))
                    ElseIf sNewValue = "Текущая дата любого месяца и года" Then
                        ' Only the day of the month is compared, as a bare number.
                        sNewValue = Day(Now)
                        sResult = "DAY(" & sField & ")" & TransformOp(sOp) & sNewValue
                    ElseIf sNewValue = "Текущее время любой даты" Then
                        sNewValue = Now
                        ' Time of day only, at minute precision.
                        sResult = "FORMAT(" & sField & ", 'hh:mm')" & TransformOp(sOp) & Quotes(IxbeVex.MMisc.MyFormat(sNewValue, "hh:mm"))

                    ElseIf ContainsAnySubstrOfLine(sNewValue, False, g_sCurrentLastBeforeLastNextBeforeNextRu, "|") _
                        And sNewValue Like "*месяц любого года" _
                    Then
                        ' This check must come before the plain month check, because "месяц любого
                        ' года" also contains the whole word месяц. Here only the month part is
                        ' compared, so any year matches.
                        iNum = CurrentLastBeforeLastNext(sNewValue)
                        sNewValue = DateAdd("m", iNum, Now)
                        sResult = "FORMAT(" & sField & ", 'MM')" & TransformOp(sOp) & Quotes(IxbeVex.MMisc.MyFormat(sNewValue, "MM"))
                    ElseIf ContainsAnySubstrOfLine(sNewValue, False, g_sCurrentLastBeforeLastNextBeforeNextRu, "|") _
                        And ContainsWholeWord(sNewValue, "месяц") _
                    Then
                        iNum = CurrentLastBeforeLastNext(sNewValue)
                        sNewValue = DateAdd("m", iNum, Now)
                        ' Year and month are both compared. For example, "прошлый месяц" gives
                        ' offset -1, which means the month before the current one.
                        sResult = "FORMAT(" & sField & ", 'yyyy-MM')" & TransformOp(sOp) & Quotes(IxbeVex.MMisc.MyFormat(sNewValue, "yyyy-MM"))
                    ElseIf sNewValue Like "[12][8901]##" Then
                        ' Four digits whose first is 1 or 2 and whose second is 8, 9, 0 or 1 count
                        ' as a year and are compared with YEAR(field) as a bare number.
                        sResult = "YEAR(" & sField & ")" & TransformOp(sOp) & sNewValue
                    ElseIf ContainsAnySubstrOfLine(sNewValue, False, g_sCurrentLastBeforeLastNextBeforeNextRu, "|") _
                        And ContainsWholeWord(sNewValue, "год") _
                    Then
                        ' The current year is shifted by the offset and compared as a bare number.
                        iNum = CurrentLastBeforeLastNext(sNewValue)
                        sNewValue = Year(DateAdd("yyyy", iNum, Now))
                        sResult = "YEAR(" & sField & ")" & TransformOp(sOp) & sNewValue

                    ElseIf ContainsAnySubstrOfLine(sNewValue, False, g_sCurrentLastBeforeLastNextBeforeNextRu, "|") _
                        And ContainsWholeWord(sNewValue, "квартал") _
                    Then
                        iNum = CurrentLastBeforeLastNext(sNewValue)
                        ' The current date is shifted by the offset in quarters before formatting.
                        sNewValue = DateAdd("q", iNum, Now)
                        sResult = "FORMAT(" & sField & ", 'yyyy-q')" & TransformOp(sOp) & Quotes(IxbeVex.MMisc.MyFormat(sNewValue, "yyyy-q"))
                    ElseIf ContainsWholeWord(g_sWeekdays, sNewValue) Then
                        ' A weekday name is replaced by its number and compared with
                        ' WEEKDAY(field, 2).
                        sNewValue = GetWeekDayNumberByName(sNewValue)
                        sResult = "WEEKDAY(" & sField & ", 2)" & TransformOp(sOp) & sNewValue
                    ElseIf LikesAnySubstring(BeforeSubstr(sNewValue, " "), False, g_sMonthsRu, ",") Then
                        ' For a value like "Март" followed by a year Y, iNum is Y and the literal
                        ' becomes Y-03. The month number is padded to two digits by Right("0" & n,
                        ' 2).
                        iNum = GetFirstIntegerNumber(sNewValue)
                        sNewValue = GetMonthNumberByName(BeforeSubstr(sNewValue, " "))
                        sResult = "FORMAT(" & sField & ", 'yyyy-MM')" & TransformOp(sOp) & Quotes(iNum & "-" & Right("0" & sNewValue, 2))
                    Else

                        If ContainsAnyDateTimeFunction(sNewValue) Then
                        End If
                        ' Fallback for anything not matched above. A per-field format is read from
                        ' the setting key "<table>.<field>.MyFormat".
                        sDateTimeFormat = CDb.ReadDbSetting(sDbTable & "." & sField & ".MyFormat", "", Nothing, Nothing, False, False, False)
                        If sDateTimeFormat > "" And sNewValue > "" Then
                            ' Now is formatted with that setting, and each digit and letter is
                            ' replaced by "?", giving a Like pattern of the right shape. The flag
                            ' is set when the value has that shape, so here it marks a match with
                            ' the stored format.
                            If sNewValue Like _
                                    ReplaceAllNumbersAndLetters( _
                                            IxbeVex.MMisc.MyFormat(Now, sDateTimeFormat), _
                                            "?") Then
                                bIsValueInPast = True
                            End If
                        End If
                        ' Only = and <> use the stored format directly. They compare FORMAT(field,
                        ' format) with the value as typed.
                        If sDateTimeFormat > "" And EqualsAny(Trim(sOp), "=", "<>") And bIsValueInPast Then
                            sResult = "FORMAT(" & sField & ", " & Quotes(sDateTimeFormat) & ")" & TransformOp(sOp) & Quotes(sNewValue)
                        ElseIf IsDate(sNewValue) Then
                            If sNewValue Like "##.##.####" _
                                    Or sNewValue Like "#.##.####" _
                                    Then
                                sResult = "FORMAT(" & sField & ", 'yyyy-MM-dd')" & TransformOp(sOp) & Quotes(IxbeVex.MMisc.MyFormat(sNewValue, "yyyy-MM-dd"))
                            ElseIf sNewValue Like "##.##.##" Then
                                sResult = "FORMAT(" & sField & ", 'yyyy-MM-dd')" & TransformOp(sOp) & Quotes(IxbeVex.MMisc.MyFormat(sNewValue, "yyyy-MM-dd"))
                            ElseIf sNewValue Like "##.##.#### ##:##" Then
                                sResult = "FORMAT(" & sField & ", 'yyyy-MM-dd HH:mm')" & TransformOp(sOp) & Quotes(IxbeVex.MMisc.MyFormat(sNewValue, "yyyy-MM-dd HH:mm"))
                            ElseIf sNewValue Like "##.##.#### ##:##:##" Then
                                ' A full date with seconds uses FORMAT on MS SQL and
                                ' AbsDateTimeFormat otherwise.
                                If CDb.MsSqlCurrent Then
                                    sResult = "FORMAT(" & sField & ", 'yyyy-MM-dd HH:mm:ss')" & TransformOp(sOp) & Quotes(IxbeVex.MMisc.MyFormat(sNewValue, "yyyy-MM-dd HH:mm:ss"))
                                Else
                                    sResult = sField & TransformOp(sOp) & AbsDateTimeFormat(sNewValue)
                                End If
                            ElseIf LikesAny(sNewValue, False, "##:##:##") Then
                                sResult = "FORMAT(" & sField & ", 'HH:mm:ss')" & TransformOp(sOp) & Quotes(sNewValue)
                            ElseIf LikesAny(sNewValue, False, "##:##") Then
                                sResult = "FORMAT(" & sField & ", 'HH:mm')" & TransformOp(sOp) & Quotes(sNewValue)
                            Else
                                ' Dates that IsDate accepts in other shapes are handled here. ISO
                                ' dates compare directly, month-and-year shapes compare the field
                                ' formatted the same way, and anything else is chosen by length:
                                ' over ten characters is treated as date and time.
                                If sNewValue Like "####-##-##" Then
                                    sResult = sField & TransformOp(sOp) & AbsDateFormat(sNewValue)
                                ElseIf sNewValue Like "##.####" Then
                                    sResult = "FORMAT(" & sField & ", 'MM.yyyy')" & TransformOp(sOp) & Quotes(sNewValue)
                                ElseIf sNewValue Like "##[/]####" Then
                                    sResult = "FORMAT(" & sField & ", 'MM/yyyy')" & TransformOp(sOp) & Quotes(sNewValue)
                                ElseIf sNewValue Like "####-##" Then
                                    sResult = "FORMAT(" & sField & ", 'yyyy-MM')" & TransformOp(sOp) & Quotes(sNewValue)
                                ElseIf sNewValue Like "####.##" Then
                                    sResult = "FORMAT(" & sField & ", 'yyyy.MM')" & TransformOp(sOp) & Quotes(sNewValue)
                                Else
                                    If Len(sNewValue) > 10 Then
                                        sResult = sField & TransformOp(sOp) & AbsDateTimeFormat(sNewValue)
                                    Else
                                        sResult = sField & TransformOp(sOp) & AbsDateFormat(sNewValue)
                                        Debug.Assert(Day(Now) = 31)
                                    End If
                                End If
                            End If
                        Else

                            ' For values that are not dates, LIKE passes the value through with
                            ' Quotes.
                            If Trim(sOp) = "LIKE" Then
                                sResult = sField & " " & Trim(sOp) & " " & Quotes(sNewValue)
                            ElseIf sNewValue Like "[12]###" Then
                                sResult = "YEAR(" & sField & ")" & TransformOp(sOp) & sNewValue

                            ElseIf IsMsSqlDate(sNewValue) Then
                                If CDb.MsSqlCurrent Then
                                    sResult = sField & TransformOp(sOp) & Quotes(sNewValue)
                                Else
                                    sResult = sField & TransformOp(sOp) & AbsDateFormat(MyCDate(sNewValue))
                                End If
                            ElseIf IsExpression(sNewValue) Then
                                ' An expression is inserted unquoted, so the database evaluates
                                ' it.
                                sResult = MStrings.Brackets(sField) & TransformOp(sOp) & sNewValue
                            Else
                                ' "0" is left as it is, so the Case Else below emits it unchanged.
                                If sNewValue = "0" Then
                                    Debug.Assert(True)
                                ElseIf Not MyIsDate(sNewValue) Then
                                    ' If stripping non-digits yields a date, the stripped text is
                                    ' used. For simple compare operators the value is converted
                                    ' with MyCDate. Any other operator goes to
                                    ' ConvertOperatorToLike on the field formatted as yyyy-MM-dd,
                                    ' which fills sResult and skips the block below.
                                    If MyIsDate(Trim(RemoveNonNumbers(sNewValue))) _
                                    Then
                                        sNewValue = Trim(RemoveNonNumbers(sNewValue))
                                    ElseIf IsSimpleCompareOperator(Trim(sOp)) Then
                                        sNewValue = MyCDate(sNewValue)
                                    Else
                                        sResult = "FORMAT(" & sField _
                                            & ", 'yyyy-MM-dd') " _
                                            & ConvertOperatorToLike(sOp, sNewValue)
                                    End If
                                End If
                                If sResult = "" Then
                                    ' Text operators have English and Russian labels. They map to
                                    ' LIKE or NOT LIKE with % on the open side, so Начинается с
                                    ' puts % after the value and Кончается на puts it before.
                                    Select Case Trim(sOp)
                                        Case "Contains", "Содержит"
                                            sResult = Brackets(sField) & " LIKE " & Quotes("%" & sNewValue & "%")
                                        Case "Not contains", "Не содержит"
                                            sResult = Brackets(sField) & " NOT LIKE " & Quotes("%" & sNewValue & "%")
                                        Case "Starts with", "Начинается с"
                                            sResult = Brackets(sField) & " LIKE " & Quotes(sNewValue & "%")
                                        Case "Not starts with", "Не начинается с"
                                            sResult = Brackets(sField) & " NOT LIKE " & Quotes(sNewValue & "%")
                                        Case "Ends with", "Кончается на"
                                            sResult = Brackets(sField) & " LIKE " & Quotes("%" & sNewValue)
                                        Case "Not ends with", "Не кончается на"
                                            sResult = Brackets(sField) & " NOT LIKE " & Quotes("%" & sNewValue)
                                        Case Else
                                            If sNewValue = "0" Then
                                                sResult = sField & TransformOp(sOp) & sNewValue
                                            ElseIf IsDate(sNewValue) Then
                                                If Len(sNewValue) > 10 Then
                                                    sResult = sField & TransformOp(sOp) & AbsDateTimeFormat(sNewValue)
                                                Else
                                                    sResult = sField & TransformOp(sOp) & AbsDateFormat(sNewValue)
                                                End If
                                            Else
                                                ' A value that still is not a date yields a
                                                ' condition built to fail. On MS SQL with an
                                                ' operator other than = the value becomes 0;
                                                ' otherwise "0 = 1" or FALSE takes its place.
                                                If CDb.MsSqlCurrent Then
                                                    If Not Trim(sOp) = "=" And Trim(sOp) > "" Then
                                                        sNewValue = "0"
                                                    Else
                                                        sNewValue = "0 = 1"
                                                    End If
                                                Else
                                                    sNewValue = "FALSE"
                                                End If
                                                sResult = sField & TransformOp(sOp) & sNewValue
                                            End If
                                    End Select
                                End If
                            End If
                        End If

                    End If
                Else
                    ' An empty value is compared against NULL. =, <= and LIKE ask for NULL; >, <>
                    ' and NOT LIKE ask for not NULL. < or no operator gives "0 = 1", >= gives
                    ' TRUE, and any other operator gives "1 = 1".
                    Select Case Trim(sOp)
                        Case "=", "<=", "LIKE"
                            sResult = sField & " IS NULL"
                        Case ">", "<>", "NOT LIKE"
                            sResult = sField & " IS NOT NULL"
                        Case "<", ""
                            sResult = "0 = 1"
                        Case ">="
                            sResult = "TRUE"
                        Case Else
                            sResult = "1 = 1"
                    End Select
                End If

        End Select


        ' When the field has a companion date column, a minute-level comparison is split into a
        ' time part on this field and a date part on the companion column.
        If sResult > "" Then
            ' For example, StartDateTime pairs with StartDate and StartTime also pairs with
            ' StartDate, but only if FieldExistsInDbTable finds that column in sDbTable.
            If sField Like "*DateTime" Then
                If CDb.FieldExistsInDbTable(sDbTable, RemoveEndSubstr(sField, "Time"), "", "") Then
                    sDateTimeFieldFormat_Date = RemoveEndSubstr(sField, "Time")
                End If
            ElseIf sField Like "*Time" Then
                If CDb.FieldExistsInDbTable(sDbTable, ReplaceEndSubstr(sField, True, "Time", "Date"), "", "") Then
                    sDateTimeFieldFormat_Date = ReplaceEndSubstr(sField, True, "Time", "Date")
                End If
            End If
            If sDateTimeFieldFormat_Date > "" Then
                ' The "yyyy-MM-dd " prefix is removed from the format so only hh:mm remains. The
                ' first yyyy-MM-dd shaped text is then taken from the literal and removed with its
                ' trailing space, and an AND clause compares the companion column with that date.
                If MStrings.Contains(sResult, "yyyy-MM-dd hh:mm") Then
                    sResult = Replace(sResult, "yyyy-MM-dd ", "", 1, -1, CompareMethod.Text)
                    sDateValue = GetSubstrByPattern(sResult, "####-##-##")
                    sResult = Replace(sResult, sDateValue & " ", "")
                    If sDateValue > "" Then
                        sResult = sResult & " AND FORMAT(" & sDateTimeFieldFormat_Date & ", 'yyyy-MM-dd') = " & "'" & sDateValue & "'"
                    End If
                Else
                    Debug.Assert(True)
                End If
            End If
        End If

        ' Handed back even when sResult is empty.
        sValue_out = sNewValue

        TranslateDateTimeValueForSql = sResult

    End Function
#End Region ' TranslateDateTimeValueForSql

#Region "DateTimeSpellValueBeforeForSql"

    ''' <summary>
    ''' Handles "За N ..." phrases, taking the count from the first integer. Patterns are ordered so
    ''' narrower forms win: the "до даты любого года" form is tried before the general day form, and
    ''' minutes are tried before hours, days, months and years. Returns "" when no pattern matches.
    ''' </summary>
    Private Function DateTimeSpellValueBeforeForSql( _
            ByVal sNewValue As String, _
            ByVal sField As String, _
            ByVal sOp As String) _
            As Object
        On Error Resume Next

        Dim sResult As String = ""

        Dim iNum As Integer

        iNum = GetFirstIntegerNumber(sNewValue)

        ' "за последние 5 дней" becomes "за 5 дней" with iNum -5 and the operator forced to >=.
        ' The result then means on or after five days ago.
        If StartsWith(sNewValue, "за последние") Then
            iNum = -iNum
            sNewValue = Replace(sNewValue, " последние", "")
            sOp = " >= "
        End If

        If LikesAny(sNewValue, False, _
                "За #* дня до даты любого года", _
                "За #* день до даты любого года") _
                Then
            ' Only month and day are compared, so the match repeats every year.
            sNewValue = Format(DateAdd("d", iNum, Now), "MM-dd")
            sResult = "FORMAT(" & sField & ", 'MM-dd')" & TransformOp(sOp) & Quotes(sNewValue)
        ElseIf LikesAny(sNewValue, False, "За #* минут*") Then
            sNewValue = Format(DateAdd("n", iNum, Now), "yyyy-MM-dd hh:mm")
            sResult = "FORMAT(" & sField & ", 'yyyy-MM-dd hh:mm')" & TransformOp(sOp) & Quotes(sNewValue)
        ElseIf LikesAny(sNewValue, False, "За #* час*") Then
            sNewValue = Format(DateAdd("h", iNum, Now), "yyyy-MM-dd hh:mm")
            sResult = "FORMAT(" & sField & ", 'yyyy-MM-dd hh:mm')" & TransformOp(sOp) & Quotes(sNewValue)
        ElseIf LikesAny(sNewValue, False, _
                "За #* дней*", _
                "За #* дня*", _
                "За #* день*") _
                Then
            ' For days, the bound is an SQL expression using DATEADD and NOW() and is left
            ' unquoted. The database works out the date rather than this code.
            sNewValue = "FORMAT(DATEADD('d', " & iNum & ", NOW()), 'yyyy-MM-dd')"
            sResult = "FORMAT(" & sField & ", 'yyyy-MM-dd')" & TransformOp(sOp) & sNewValue
        ElseIf LikesAny(sNewValue, False, "За #* мес*") Then
            sNewValue = Format(DateAdd("m", iNum, Now), "yyyy-MM-dd")
            sResult = "FORMAT(" & sField & ", 'yyyy-MM-dd')" & TransformOp(sOp) & Quotes(sNewValue)
        ElseIf LikesAny(sNewValue, False, _
                "За #* лет*", _
                "За #* год*") _
                Then
            ' Years are compared as YEAR(field) against a bare year number.
            sNewValue = Year(DateAdd("yyyy", iNum, Now))
            sResult = "YEAR(" & sField & ")" & TransformOp(sOp) & sNewValue

        End If

        DateTimeSpellValueBeforeForSql = sResult


    End Function

#End Region ' DateTimeSpellValueBeforeForSql



    ''' <summary>
    ''' Builds a half-open range from now up to now plus N units, comparing both sides through the
    ''' same FORMAT pattern. For example, "Ближайшие 3 дня" gives iNum 3, unit "d" and format
    ''' yyyy-MM-dd, so the field runs from today up to, but not including, the date three days
    ''' later.
    ''' </summary>
    Private Function DateTimeSpellValueNearTermForSql( _
            ByVal sNewValue As String, _
            ByVal sField As String, _
            ByVal sOp As String) _
            As String
        On Error Resume Next

        Dim sResult As String
        Dim s As String
        Dim dTo As String
        Dim iNum As Integer

        Dim sFormat As String = ""
        Dim dAuthorFormatted As String
        Dim sTimeInterval As String


        ' Repeats the caller's test, so any other text returns "".
        If Not LikesAny(sNewValue, False, "Ближайши? *") Then
            Return ""
        End If

        iNum = GetFirstIntegerNumber(sNewValue)

        ' The unit word is whatever follows the number and a space.
        s = AfterSubstr(sNewValue, iNum & " ")

        sTimeInterval = GetTimeInterval(s)

        ' Format precision follows the unit. Weeks, months and years still compare by full date,
        ' and for "w" no format is set.
        Select Case sTimeInterval
            Case "s"
                sFormat = "yyyy-MM-dd hh:mm:ss"
            Case "n"
                sFormat = "yyyy-MM-dd hh:mm"
            Case "h"
                sFormat = "yyyy-MM-dd hh"
            Case "d"
                sFormat = "yyyy-MM-dd"

            Case "ww"
                sFormat = "yyyy-MM-dd"
            Case "w"

            Case "m"
                sFormat = "yyyy-MM-dd"
            Case "q"
                sFormat = "yyyy-MM-q"

            Case "yyyy", "y"
                sFormat = "yyyy-MM-dd"
        End Select

        dAuthorFormatted = Format(Now, sFormat)
        dTo = Format(DateAdd(sTimeInterval, iNum, Now), sFormat)


        sResult = "FORMAT(" & sField & ", '" & sFormat & "') >= " & Quotes(dAuthorFormatted) & " AND " _
                & "FORMAT(" & sField & ", '" & sFormat & "') < " & Quotes(dTo)


        Return sResult

    End Function

#End Region ' String <-> DateTime

#Region "String -(DateTimeFormat)-> String"

    ''' <summary>
    ''' True when the text contains dd, mm or yy, whatever separators it has. Any other text leaves
    ''' the default False.
    ''' </summary>
    Public Function IsDateTimeFormat(ByVal sFormat As String) As Boolean
        On Error Resume Next

        If ContainsAny(sFormat, False, "dd", "mm", "yy") Then
            If ContainsAny(sFormat, True, ".", "/", "-") Then
                IsDateTimeFormat = True
            Else
                IsDateTimeFormat = True
            End If
        End If

    End Function

#End Region ' String -(DateTimeFormat)-> String

#Region "String -> String"

#Region "GetTimeInterval"
    ''' <summary>
    ''' Maps a unit word to a DateAdd interval code, returning "" for an unknown word. The text is
    ''' lowercased first and tests run in order, so "дня недели" and "day of year" are caught before
    ''' the general day patterns that would also match them.
    ''' </summary>
    Public Function GetTimeInterval(ByVal sWordInRussianOrInEnglish As String) As String
        On Error Resume Next

        Dim sTimeInterval As String = ""
        Dim s As String = LCase(sWordInRussianOrInEnglish)

        If LikesAny(s, True, "лет", "год*", "year") Then
            sTimeInterval = "yyyy"
        ElseIf LikesAny(s, True, "квартал*", "quarter") Then
            sTimeInterval = "q"
        ElseIf LikesAny(s, True, "месяц*", "month") Then
            sTimeInterval = "m"
        ElseIf ContainsAny(s, True, "день года", "дней года", "дня года", "day of year") Then
            sTimeInterval = "y"
        ElseIf LikesAny(s, True, "д* недели", "weekday") Then
            sTimeInterval = "w"
        ElseIf LikesAny(s, True, "дн*", "день", "day*") Then
            sTimeInterval = "d"
        ElseIf LikesAny(s, True, "недел*", "week") Then
            sTimeInterval = "ww"
        ElseIf LikesAny(s, True, "час*", "hour") Then
            sTimeInterval = "h"
        ElseIf LikesAny(s, True, "минут*", "minute") Then
            sTimeInterval = "n"
        ElseIf LikesAny(s, True, "секунд*", "second") Then
            sTimeInterval = "s"
        End If

        GetTimeInterval = sTimeInterval

    End Function

#End Region ' GetTimeInterval

#End Region ' String -> String

#Region "String -> Integer"

#Region "CurrentLastBeforeLastNext"

    ''' <summary>
    ''' Maps a leading modifier to a period offset: текущий/current 0, прошлый/last -1,
    ''' позапрошлый/before last -2, следующий/next 1. Text containing после следующего or
    ''' before…next gives 2. The first four need a word after the modifier; with no match the offset
    ''' stays 0.
    ''' </summary>
    Public Function CurrentLastBeforeLastNext( _
            ByVal sCurrentLastBeforeLastNext As String) _
            As String

        On Error Resume Next

        Dim iOffset As Integer
        Dim s As String = LCase(sCurrentLastBeforeLastNext)

        If LikesAny(s, True, "текущий *", "current *") Then
            iOffset = 0
        ElseIf LikesAny(s, True, "прошлый *", "last *") Then
            iOffset = -1
        ElseIf LikesAny(s, True, "позапрошлый *", "before last *") Then
            iOffset = -2
        ElseIf LikesAny(s, True, "следующий *", "next *") Then
            iOffset = 1
        ElseIf LikesAny(s, True, "*после следующего*", "*before *next*") Then
            iOffset = 2
        End If

        Return iOffset

    End Function

#End Region ' CurrentLastBeforeLastNext

#Region "TodayYesterdayBeforeYesterdayTomorrowAfterTomorrow"

    ''' <summary>
    ''' Returns a day offset from -2 to 2. An unrecognised phrase gives 0, which means today.
    ''' </summary>
    Public Function TodayYesterdayBeforeYesterdayTomorrowAfterTomorrow( _
            ByVal sTodayYesterdayBeforeYesterdayTomorrowAfterTomorrow As String) _
            As String

        On Error Resume Next

        Dim iOffset As Integer
        Dim s As String = LCase(sTodayYesterdayBeforeYesterdayTomorrowAfterTomorrow)

        ' Spaces are removed so two-word forms such as "after tomorrow" match as a single token.
        s = Replace(s, " ", "")

        If EqualsAny(s, "сегодня", "today") Then
            iOffset = 0
        ElseIf EqualsAny(s, "вчера", "yesterday") Then
            iOffset = -1
        ElseIf LikesAny(s, True, "позавчера", "beforeyesterday", "*daybeforeyesterday") Then
            iOffset = -2
        ElseIf EqualsAny(s, "завтра", "tomorrow") Then
            iOffset = 1
        ElseIf LikesAny(s, True, "послезавтра", "aftertomorrow", "*dayaftertomorrow") Then
            iOffset = 2
        End If

        Return iOffset

    End Function

#End Region ' TodayYesterdayBeforeYesterdayTomorrowAfterTomorrow

#End Region 'String -> Integer


End Module
