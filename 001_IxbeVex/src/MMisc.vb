''' <summary>
''' Collects general helpers: a formatter that turns dates, times, booleans and numbers into display
''' text, a checker that recognises and evaluates a comparison such as "A &lt; B", and routines that
''' read pipe-separated toolbar lines and set button visibility from them. IsSimpleBooleanExpression
''' relies on GetCompareOperator for both the operator and its position, then cuts the text at that
''' position into left and right sides. RefreshDetailsToolbarByFullString splits its input into
''' lines and hands each to ParseToolbarLine, which resets every output before filling it. No
''' module-level state is shared, so the members can be called in any order.
''' </summary>
Public Module MMisc
    ''' <summary>
    ''' Both parameters are ByRef, so the caller's two variables trade contents through the
    ''' temporary.
    ''' </summary>
    Public Sub ExchangeValues(ByRef sVariable1 As String, ByRef sVariable2 As String)
        'Exchange the contents of two variables:
        Dim sTemp As String
        sTemp = sVariable1
        sVariable1 = sVariable2
        sVariable2 = sTemp
    End Sub
    ''' <summary>
    ''' Picks one branch by field type and format: Boolean, empty format, "N", date/time, or numeric
    ''' otherwise. A DBNull value returns an empty string before any branch runs.
    ''' </summary>
    Public Function MyFormat(ByVal oValue As Object, ByVal sFormat As String, Optional ByVal sFieldType As String = "") As String
        'Note: Format(, "0.0#") gives: "0.0" if value is "0.0"
        '              MyFormat(, "0.0#") gives: "0.00" if value is "0.0"
        If IsDBNull(oValue) Then Return ""
        Dim iDecimals As Integer, z As Integer, x As Integer, y As Integer
        Dim hh As Integer, mm As Integer, ss As Integer, sTime As String = ""
        Dim v As Integer
        Dim sRest As String, sPart As String, sDelim As String
        Dim sNumberFormat As String, sDecimals As String
        Dim sDayOfWeek As String
        Dim bOK As Boolean

        ' Setting the type here lets a day-first or year-first date format reach the date branch
        ' even when the caller passes no field type.
        If sFieldType = "" Then
            If LikesAny(sFormat, False, "YYYY?MM?DD*", "DD?MM?YY*") Then
                sFieldType = "DateTime"
            End If
        End If

        If sFieldType = "Boolean" Then
            ' The first fixed caption is returned when oValue equals True, the second otherwise.
            MyFormat = IIf(oValue = True, "Да", "Нет")
        ElseIf sFormat = "" Then
            MyFormat = oValue.ToString
        ElseIf sFormat = "N" Then
            ' A string is first converted with MyCDbl so that the "N" format is applied to a
            ' number rather than to text.
            If TypeName(oValue) = "String" Then oValue = MyCDbl(oValue, "")
            MyFormat = Format(oValue, sFormat)
        ElseIf DateTimeFieldType(sFieldType) Then

            ' The empty result acts as a flag: the following block runs only if the short
            ' day-first formats produced nothing.
            MyFormat = ""
            bOK = True
            If ContainsAny(sFormat, False, "d", "M", "y", "h", "s") Then
                'This is Date sFormat
                bOK = True
            End If
            ' Only the exact formats "DD?MM?YY" and "DD?MM?YYYY" produce text here. A longer one
            ' such as "DD.MM.YYYY HH:MM" matches the first pattern but neither inner test, so
            ' MyFormat stays empty and the next block handles it.
            If LikesAny(sFormat, False, "DD?MM?YY*", "DD?MM?YYYY") Then

                'Problem: when "DD.MM.YYYY HH:MM"
                '        FINDS: "DD?MM?YY*" satisfies the FUNCTION
                '   BUT actually "DD?MM?YYYY" matches better in this case

                If TypeName(oValue) = "String" Then oValue = MyCDate(oValue)
                y = Year(oValue)
                x = Month(oValue)
                z = Day(oValue)
                If UCase(sFormat) Like "DD?MM?YY" Then
                    ' Day and month are zero-padded to two digits, so a day of 5 and a month of 3
                    ' become "05.03"; Right keeps only the last two digits of the year. The
                    ' separator is always "." whatever the format uses.
                    MyFormat = Right("0" & z, 2) & "." & Right("0" & x, 2) & "." & Right(y, 2)
                ElseIf UCase(sFormat) Like "DD?MM?YYYY" Then
                    MyFormat = Right("0" & z, 2) & "." & Right("0" & x, 2) & "." & Right(y, 4)
                End If
                v = Weekday(oValue)
                sDayOfWeek = WeekdayName(v)
            End If
            If MyFormat = "" Then
                If UCase(sFormat) Like "DD?MM?YYYY*" Then
                    If TypeName(oValue) = "String" Then oValue = MyCDate(oValue)
                    y = Year(oValue)
                    x = Month(oValue)
                    z = Day(oValue)
                    MyFormat = Right("0" & z, 2) & "." & Right("0" & x, 2) & "." & Right(y, 4)

                    v = Weekday(oValue)
                    sDayOfWeek = WeekdayName(v)

                    ' Position 11 is just past the ten characters of "DD.MM.YYYY"; the trimmed
                    ' rest picks "HH:MM" or "HH:MM:SS" without regard to case.
                    If Mid(sFormat, 11) > "" Then
                        Debug.Assert(True)
                        sDelim = Trim(Mid(sFormat, 11))
                        hh = Hour(oValue)
                        mm = Minute(oValue)
                        ss = Second(oValue)

                        If UCase(sDelim) = "HH:MM" Then
                            ' Example: hh = 7 and mm = 5 give "07:05".
                            sTime = Right("0" & hh, 2) & ":" & Right("0" & mm, 2)
                        ElseIf UCase(sDelim) = "HH:MM:SS" Then
                            sTime = Right("0" & hh, 2) & ":" & Right("0" & mm, 2) & ":" & Right("0" & ss, 2)
                        End If
                        MyFormat = MyFormat & " " & sTime
                        ' Returning here skips the time-only and year-first checks below and the
                        ' final Trim.
                        Return MyFormat
                    End If
                End If
                ' A time-only format gives the time of oValue.
                If UCase(sFormat) = "HH:MM:SS" Then
                    MyFormat = Format(MyCDate(oValue), "HH:mm:ss")
                ElseIf UCase(sFormat) = "HH:MM" Then
                    ' The seconds are formatted and then cut off, so "14:30:59" becomes "14:30";
                    ' minutes are truncated, not rounded.
                    MyFormat = Format(MyCDate(oValue), "HH:mm:ss")
                    MyFormat = Left(MyFormat, 5)
                End If
                If UCase(sFormat) Like "YYYY?MM?DD*" Then
                    If TypeName(oValue) = "String" Then oValue = MyCDate(oValue)
                    y = Year(oValue)
                    x = Month(oValue)
                    z = Day(oValue)
                    ' The year is written as returned by Year, while month and day are
                    ' zero-padded, so the assert's "####-##-##" pattern holds for four-digit
                    ' years.
                    MyFormat = y & "-" & Right("0" & x, 2) & "-" & Right("0" & z, 2)

                    Debug.Assert(MyFormat Like "####-##-##")

                    v = Weekday(oValue)
                    sDayOfWeek = WeekdayName(v)

                    ' Unlike the day-first path this one does not return, so the time-only tests
                    ' below still run; they match only formats without a date part.
                    If Mid(sFormat, 11) > "" Then
                        Debug.Assert(True)
                        sDelim = Trim(Mid(sFormat, 11))
                        hh = Hour(oValue)
                        mm = Minute(oValue)
                        ss = Second(oValue)

                        If UCase(sDelim) = "HH:MM" Then
                            sTime = Right("0" & hh, 2) & ":" & Right("0" & mm, 2)
                        ElseIf UCase(sDelim) = "HH:MM:SS" Then
                            sTime = Right("0" & hh, 2) & ":" & Right("0" & mm, 2) & ":" & Right("0" & ss, 2)
                        End If
                        MyFormat = MyFormat & " " & sTime
                    End If
                End If

                If sFormat = "hh:mm:ss" Then
                    MyFormat = Format(MyCDate(oValue), "HH:mm:ss")
                ElseIf sFormat = "hh:mm" Then
                    MyFormat = Format(MyCDate(oValue), "HH:mm:ss")
                    MyFormat = Left(MyFormat, 5)
                End If

            End If
        Else
            ' The numeric branch starts from MyCDbl's value and reformats it only when the number
            ' pattern taken from sFormat looks like "0.0…".
            MyFormat = MyCDbl(oValue, "")
            sNumberFormat = AfterSubstr(sFormat, "0", False, 1, False, True, 1, 0)
            If LikesAny(sNumberFormat, True, "0.0*") Then
                'This is Number sFormat
                sDecimals = AfterDot(sNumberFormat)
                iDecimals = Len(sDecimals)
                ' The count of characters after the dot sets the decimals: "0.0#" gives iDecimals
                ' = 2 and a zero value formats as "0.00", which is why this differs from Format as
                ' the note above says.
                MyFormat = Format(MyCDbl(oValue, ""), "0." & StrDup(iDecimals, "0"))
                ' Format writes the decimal separator of the current culture, so the separator is
                ' chosen between "," and "." before the fraction is padded with zeros and cut to
                ' iDecimals characters.
                sDelim = GetNearestSubstr(MyFormat, ",", ".")
                sPart = BeforeSubstr(MyFormat, sDelim, False, 1, True, True, False, 0)
                sRest = AfterSubstr(MyFormat, sDelim, False, 1, False, False, 1, 0)
                MyFormat = sPart & sDelim & MyLeft(sRest & "00000", iDecimals, True)
            End If

        End If

        If ContainsAny(MyFormat, False, "YY", "MM", "DD") Then Debug.Assert(True)

        ' Every branch that reaches this point gets trimmed.
        MyFormat = Trim(MyFormat)


    End Function
    ''' <summary>
    ''' The machine name comes from My.Computer.Name and is returned in upper case.
    ''' </summary>
    Public Function GetComputerName(Optional ByVal bToUpper As Boolean = True) As String
        'this works on Windows only and uses the Microsoft.VisualBasic.Devices.Computer class to get the name.

        GetComputerName = UCase(My.Computer.Name)

    End Function

    Public Function GetWorkgroupName() As String
        On Error Resume Next
        ' The result is always an empty string.
        GetWorkgroupName = ""
    End Function

    Public Function IsPairTables(ByVal sTableOrQdf1 As String, ByVal sTableOrQdf2 As String) As Boolean
        On Error Resume Next
        'Tables "tblMyTable" and "qdfMyTable" are IsPairTables for example.

        If sTableOrQdf1 > "" And sTableOrQdf2 > "" Then
            ' Names are compared from the fourth character on, so their three-character prefixes
            ' are ignored: "tblOrders" and "qdfOrders" pair. If either name is empty the result
            ' keeps the Boolean default False.
            IsPairTables = (Mid(sTableOrQdf1, 4) = Mid(sTableOrQdf2, 4))
        End If

    End Function

    Public Function IsSimpleBooleanExpression(ByVal sExpression As String, Optional ByVal bOnlyIfWithBrackets As Boolean = False, Optional ByRef sOperator_out As String = "", Optional ByRef sLeft_out As String = "", Optional ByRef sRight_out As String = "") As Boolean
        On Error Resume Next
        'Function checks if a criteria or an expression is like: "A < B" (boolean value)
        '  if it finds such an expression it returns TRUE
        '  if it does not, the function returns FALSE

        '  A and B in this case can be constants or variables
        'be careful because this function will not know that this is an object property

        sOperator_out = ""
        ' The _out parameters are cleared first, so a caller sees empty sides unless a single
        ' comparison is split below.
        sLeft_out = ""
        sRight_out = ""

        If sExpression = "" Then Return False

        Dim iIn As Integer, rr As Integer, bYes As Boolean

        Dim sRes As String = "", sCopyOfExpr As String
        sCopyOfExpr = sExpression
        sCopyOfExpr = RemoveParentheses(sCopyOfExpr, "(", ")")
        sCopyOfExpr = ReplaceContentInParenthesesWithChars(sCopyOfExpr, True, "X")

        ' The operator is searched in the processed copy, not in sExpression, and iIn receives its
        ' 1-based position there.
        sOperator_out = GetCompareOperator(sCopyOfExpr, iIn)

        If sOperator_out > "" Then
            ' Exactly one operator and no And/Or means a single comparison. Otherwise the text is
            ' split on And/Or and every part must be simple on its own.
            If SubstringCount(sCopyOfExpr, sOperator_out, False, Nothing) = 1 And UBound(MySplitExpressionByAndOr(ReplaceContentInQuotesWithChars(sCopyOfExpr), "")) = 0 Then
                ' "1" means simple; it is replaced by a comparison result only when both sides can
                ' be evaluated, so other single comparisons still count as simple.
                sRes = "1"

                If iIn > 0 Then

                    ' Left takes iIn - 1 characters and Mid starts after the operator: in "A >= 5"
                    ' the operator is at 3, giving "A" and "5".
                    sLeft_out = Trim(Left(sCopyOfExpr, iIn - 1))
                    sRight_out = Trim(Mid(sCopyOfExpr, iIn + Len(sOperator_out)))


                    If sOperator_out > "" Then

                        If Trim(UCase(sOperator_out)) <> "LIKE" Then
                            ' Evaluated pairs are two numbers, a quoted left side with a numeric
                            ' right side, or two quoted or apostrophed values with their quotes
                            ' removed before comparing.
                            If (IsNumeric(sLeft_out) And IsNumeric(sRight_out)) Or _
                              (IsInQuotes(sLeft_out, False, False) And IsNumeric(sRight_out)) Then
                                sRes = MyAbs(CompareTwoValues(sLeft_out, sRight_out, sOperator_out, "", False, Nothing))
                            ElseIf IsInQuotesOrInApostrophes(sLeft_out, False) And IsInQuotesOrInApostrophes(sRight_out, False) Then
                                sRes = MyAbs(CompareTwoValues(RemoveQuotes(sLeft_out, False, False), RemoveQuotes(sRight_out, False, False), sOperator_out, "", False, Nothing))
                            End If
                        End If
                    End If

                End If
            Else
                Debug.Assert(Day(Now) = 30)

                Dim sSplit() As String
                sSplit = MySplitExpressionByAndOr(sCopyOfExpr, "")
                ' Each part is checked by a fresh call with default options; the first part that
                ' is not simple sets "0" and stops the loop.
                For rr = 0 To UBound(sSplit)
                    bYes = IsSimpleBooleanExpression(sSplit(rr))
                    If Not bYes Then
                        sRes = "0"
                        Exit For
                    End If
                Next
                ' If every part passed, sRes is still empty and becomes "1".
                If sRes = "" Then sRes = "1"


            End If
        End If

        If sRes = "" Then
            If ContainsAny(sCopyOfExpr, False, " LIKE ") Then
                Debug.Assert(Day(Now) = 11)
            End If
        End If

        ' sRes holds "1", "0" or a comparison result, or stays empty when no operator was found,
        ' and CBoolPS turns it into the returned Boolean.
        IsSimpleBooleanExpression = CBoolPS(sRes)

    End Function

    ''' <summary>
    ''' "&gt;=" and "&lt;=" are tested before "=". "&lt;&gt;" is looked for only when none of
    ''' these exists.
    ''' </summary>
    Public Function GetCompareOperator(ByVal sExp As String, Optional ByRef lIn_out As Integer = 0) As String
        On Error Resume Next
        'Function GetCompareOperator finds ">", "<", ">=", "<=", "=" operators to compare two values and
        '   if it finds such an compare operators it returns it.
        '   otherwise it returns empty ""
        '  Usage: Select Case GetCompareOperator(sOper)

        lIn_out = 0
        ' The first operator kind found wins, not the leftmost one: "A <= B = C" gives "<=".
        ' lIn_out receives the 1-based position of the found operator, or 0.
        Dim sOper As String, iIn As Integer
        sOper = ""

        iIn = InStr(sExp, ">=")
        If iIn > 0 Then sOper = ">="
        If iIn = 0 Then
            iIn = InStr(sExp, "<=")
            If iIn > 0 Then sOper = "<="
        End If
        If iIn = 0 Then
            ' Once neither ">=" nor "<=" is present, any "=" is taken.
            iIn = InStr(sExp, "=")
            If iIn > 0 Then sOper = "="
        End If

        If iIn = 0 Then
            iIn = InStr(sExp, "<>")
            If iIn > 0 Then sOper = "<>"
        End If
        If iIn = 0 Then
            ' Bare ">" and "<" are found only with a space on each side, so "A>B" returns "" with
            ' position 0.
            iIn = InStr(sExp, " > ")
            If iIn > 0 Then sOper = ">"
        End If
        If iIn = 0 Then
            iIn = InStr(sExp, " < ")
            If iIn > 0 Then sOper = "<"
        End If

        lIn_out = iIn
        GetCompareOperator = sOper
    End Function
    Public Sub ParseToolbarLine(ByVal sToolbarLine As String, Optional ByRef sKey_out As String = "", Optional ByRef sCaption_out As String = "", Optional ByRef sToolTip_out As String = "", Optional ByRef sImage_out As String = "", Optional ByRef bVisible_out As Boolean = False, Optional ByRef bEnabled_out As Boolean = False, Optional ByRef sCommand_out As String = "", Optional ByRef sParameter_out As String = "", Optional ByRef sHotKey_out As String = "")
        On Error Resume Next
        Dim sToolbar() As String
        ' Every output is reset first, so a blank line leaves all of them empty or False.
        sKey_out = ""
        sCaption_out = ""
        sToolTip_out = ""
        sImage_out = ""
        bVisible_out = False
        bEnabled_out = False
        sCommand_out = ""
        sParameter_out = ""
        sHotKey_out = ""


        If Trim(sToolbarLine) = "" Then Exit Sub

        ' Fields are read in fixed order: key, caption, tooltip, image, visible, enabled, command,
        ' parameter, hotkey. Under On Error Resume Next a line with fewer fields leaves the later
        ' outputs at their reset values.
        sToolbar = Split(sToolbarLine, "|", , vbBinaryCompare)

        Debug.Assert(UBound(sToolbar) = 8)

        sKey_out = sToolbar(0)
        sCaption_out = sToolbar(1)
        ' This one caption is replaced by a fixed shorter form.
        If sCaption_out = "Добавить много" Then sCaption_out = "Доб. много"
        sToolTip_out = sToolbar(2)
        sImage_out = sToolbar(3)
        bVisible_out = CBoolPS(sToolbar(4))
        bEnabled_out = CBoolPS(sToolbar(5))
        sCommand_out = sToolbar(6)
        sParameter_out = sToolbar(7)
        sHotKey_out = sToolbar(8)

    End Sub

    Public Sub RefreshDetailsToolbarByFullString(ByVal sDetailsToolbarFullString As String, ByRef btnSaveAndReturn As Object, ByRef btnSave As Object, ByRef btnReturn As Object, ByRef Reset1 As Object)
        On Error Resume Next

        If Trim(sDetailsToolbarFullString) = "" Then Exit Sub

        Dim sToolbars() As String, sToolbarLine As String
        Dim sKey As String, sCaption As String, sToolTip As String, sImage As String
        Dim bVisible As Boolean, bEnabled As Boolean, sCommand As String, sParameter As String, sHotKey As String
        sKey = ""
        sCaption = ""
        sToolTip = ""
        sImage = ""
        bVisible = False
        bEnabled = False
        sCommand = ""
        sParameter = ""
        sHotKey = ""

        Dim sDelim As String
        sDelim = GetDelim(sDetailsToolbarFullString, "~")

        sToolbars = Split(sDetailsToolbarFullString, sDelim, , vbBinaryCompare)
        Dim i As Integer
        For i = 0 To UBound(sToolbars)

            sToolbarLine = ""
            sToolbarLine = sToolbars(i)

            ' The same variables serve every line; ParseToolbarLine resets them, so nothing
            ' carries over from the previous line.
            ParseToolbarLine(sToolbarLine, sKey, sCaption, sToolTip, sImage, bVisible, bEnabled, sCommand, sParameter, sHotKey)

            ' Only the keys OK, Apply and Cancel change buttons, with Cancel driving both
            ' btnReturn and Reset1; other keys are ignored, and a later line with the same key
            ' overrides an earlier one.
            If sKey = "OK" Then
                btnSaveAndReturn.Visible = bVisible
            ElseIf sKey = "Apply" Then
                btnSave.Visible = bVisible
            ElseIf sKey = "Cancel" Then
                btnReturn.Visible = bVisible
                Reset1.Visible = bVisible
            End If

        Next
    End Sub

End Module
