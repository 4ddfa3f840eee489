' Converts loosely formatted values (DBNull fields, text with comma or dot separators, spaces,
' suffixes, Russian or English words) into numbers, Booleans, dates and SQL date text, and
' compares two such values under a named operator. CompareTwoValues coerces both sides by field
' type and keyword through MyCDbl, MyCDate and CBoolPS, and then the private DoCompare applies the
' operator. Number parsing follows the current culture's separator, read by GetDecimalSep. Many
' members use On Error Resume Next, so a failed conversion leaves the result at its default (0,
' False, empty or Date.MinValue) instead of raising.
Imports System.Globalization
Imports System.Threading

Public Module MNumbers
    ''' <summary>
    ''' Returns oIfNullValue for DBNull or Nothing, and otherwise the value converted to String.
    ''' With bAbsBoolean set, a Boolean's string form is mapped so that False becomes "" and True
    ''' becomes "1". For example, GetValid(True, , True) gives "1" and GetValid(DBNull.Value, "0")
    ''' gives "0".
    ''' </summary>
    Function GetValid(ByVal oValue As Object, Optional ByVal oIfNullValue As Object = "", Optional bAbsBoolean As Boolean = False) As String
        'оценка значения числового поля Recordset (если NULL, возвращается lIfNullValue)

        Select Case True
            Case IsDBNull(oValue)
                GetValid = oIfNullValue
            Case oValue Is Nothing
                GetValid = oIfNullValue
            Case Else
                GetValid = oValue
                If bAbsBoolean Then
                    Select Case GetValid
                        Case "False"
                            GetValid = ""
                        Case "True"
                            GetValid = "1" 'VBA default is -1
                    End Select
                End If
        End Select
    End Function

    ''' <summary>
    ''' Same null handling and Boolean mapping as GetValid, but with no declared return type the
    ''' function returns Object. A non-null value that is not mapped therefore comes back with its
    ''' original type instead of as a string.
    ''' </summary>
    Function GetValid2(ByVal oValue As Object, Optional ByVal oIfNullValue As Object = "", Optional bAbsBoolean As Boolean = False)
        'оценка значения числового поля Recordset (если NULL, возвращается lIfNullValue)

        Select Case True
            Case IsDBNull(oValue)
                GetValid2 = oIfNullValue
            Case oValue Is Nothing
                GetValid2 = oIfNullValue
            Case Else
                GetValid2 = oValue
                If bAbsBoolean Then
                    Select Case GetValid2
                        Case "False"
                            GetValid2 = ""
                        Case "True"
                            GetValid2 = "1" 'VBA default is -1
                    End Select
                End If
        End Select
    End Function

    ''' <summary>
    ''' Returns oRetValue when both arguments are Nothing or when their string forms match, and
    ''' oValue otherwise. Coalesce(Nothing) gives "" because oEvalValue defaults to Nothing.
    ''' Coalesce(0, "0", 1) gives 1 because both print as "0". Coalesce(Nothing, 0) gives Nothing,
    ''' because only one side is Nothing.
    ''' </summary>
    Function Coalesce(ByVal oValue As Object, Optional ByVal oEvalValue As Object = Nothing, _
                      Optional oRetValue As Object = "") As Object
        If oValue Is Nothing And oEvalValue Is Nothing Then
            Coalesce = oRetValue
        ElseIf oValue IsNot Nothing AndAlso oEvalValue IsNot Nothing AndAlso oValue.ToString = oEvalValue.ToString Then
            Coalesce = oRetValue
        Else
            Coalesce = oValue
        End If
    End Function

    ''' <summary>
    ''' Both bounds are exclusive: MoreAndLess(5, 0, 10) is True while MoreAndLess(10, 0, 10) is
    ''' False.
    ''' </summary>
    Function MoreAndLess(ByVal lValue As Integer, Optional ByVal lMoreThan As Integer = 0, _
                         Optional ByVal lLessThan As Double = 1) As Boolean
        MoreAndLess = lValue > lMoreThan And lValue < lLessThan
    End Function

    ''' <summary>
    ''' Keeps the largest argument by late-bound &gt; comparison, starting from the first element.
    ''' At least one argument is required, or a_vVals(0) raises an index error. Because the test is
    ''' strict, ties keep the earlier value.
    ''' </summary>
    Function GetMax(ParamArray a_vVals()) As Object
        Dim lMax As Object
        Dim i As Integer
        lMax = a_vVals(0)
        For i = 0 To UBound(a_vVals)
            If a_vVals(i) > lMax Then lMax = a_vVals(i)
        Next
        GetMax = lMax
    End Function

    ''' <summary>
    ''' Mirror of GetMax using &lt;. It has the same need for at least one argument, and ties
    ''' likewise keep the earlier value.
    ''' </summary>
    Function GetMin(ParamArray a_vVals()) As Object
        Dim lMin As Object
        Dim i As Integer
        lMin = a_vVals(0)
        For i = 0 To UBound(a_vVals)
            If a_vVals(i) < lMin Then lMin = a_vVals(i)
        Next
        GetMin = lMin
    End Function

    ''' <summary>
    ''' Returns the smallest argument greater than zero, or 0 when none is positive. The first loop
    ''' seeds lMin with the first positive value so the second loop starts from a non-zero value;
    ''' for ("0", "7", "3") the seed is 7 and the result is 3. Each string is converted to a number
    ''' for the comparisons, so a non-numeric argument raises a conversion error.
    ''' </summary>
    Function GetMinAndNotZero(ParamArray a_iVals() As String) As Integer
        Dim lMin As Integer
        Dim i As Integer

        For i = 0 To UBound(a_iVals)
            If a_iVals(i) > 0 Then
                lMin = a_iVals(i)
                Exit For
            End If
        Next

        For i = 0 To UBound(a_iVals)
            If a_iVals(i) < lMin And a_iVals(i) > 0 Then lMin = a_iVals(i)
        Next

        GetMinAndNotZero = lMin
    End Function



    ''' <summary>
    ''' Parses a number from loosely formatted text and also returns, through sDecimalSep_out, the
    ''' current culture's decimal separator. The text is tried as it is, then with dots as commas,
    ''' then with commas as dots. If none of these is numeric, spaces are removed, both separators
    ''' become the culture one, and Val reads what remains. Blank input returns 0, and because of On
    ''' Error Resume Next a final CDbl that fails also leaves 0.
    ''' </summary>
    Function MyCDbl(ByVal vNumber As Object, Optional ByRef sDecimalSep_out As String = "") As Double
        On Error Resume Next
        sDecimalSep_out = ""
        sDecimalSep_out = GetDecimalSep()

        Dim sNum As String
        sNum = CStr(vNumber)
        Dim sNum_Temp As String
        sNum_Temp = Trim(sNum) 'заодно гарантированно преображаем в строку

        If sNum_Temp > "" Then
            ' Text longer than 21 characters is cut to its first 20 and passed to RemoveNonNumbers
            ' with "." and "," before any other cleanup.
            If Len(sNum_Temp) > 21 Then
                Debug.Assert(Day(Now) = 31)

                sNum_Temp = Left(sNum_Temp, 20)
                sNum_Temp = RemoveNonNumbers(sNum_Temp, ".", ",", "", "", "", "")
            End If

            ' Three steps prepare the text before the numeric tests: RemoveStartSubstr with an
            ' apostrophe, RemoveAllEndNonNumbers on the tail, and BeforePattern with " [!0-9]?", a
            ' Like pattern for a space, a non-digit and one more character.
            sNum_Temp = RemoveStartSubstr(sNum_Temp, "'")
            sNum_Temp = RemoveAllEndNonNumbers(sNum_Temp)
            sNum_Temp = BeforePattern(sNum_Temp, " [!0-9]?", True)

            If IsNumeric(sNum_Temp) Then
                Debug.Assert(True)
            Else
                ' The two retries let either separator be accepted: when the culture rejects "1.5"
                ' but accepts "1,5", the dot is rewritten and the value becomes 1.5.
                If IsNumeric(Replace(sNum_Temp, ".", ",")) Then
                    sNum_Temp = Replace(sNum_Temp, ".", ",")
                Else
                    If IsNumeric(Replace(sNum_Temp, ",", ".")) Then
                        sNum_Temp = Replace(sNum_Temp, ",", ".")
                    Else
                        ' This is the last resort. In a comma-decimal culture, "1.234,5" fails
                        ' both retries and becomes "1,234,5" after separators are unified. It then
                        ' has two separators and is passed to BeforeSubstrEx with occurrence 2.
                        sNum_Temp = RemoveSpaces(sNum_Temp)
                        sNum_Temp = Replace(Replace(sNum_Temp, ",", sDecimalSep_out), ".", sDecimalSep_out)
                        If SubstringCount(sNum_Temp, sDecimalSep_out) > 1 Then
                            sNum_Temp = BeforeSubstrEx(sNum_Temp, sDecimalSep_out, , 2)
                        End If

                        ' Val reads only the leading number and treats only "." as a decimal
                        ' point. A "##:##:##" time is left as it is, so the final CDbl fails on it
                        ' and, under Resume Next, the result stays 0.
                        If Not IsNumeric(sNum_Temp) Then
                            Debug.Assert(sNum_Temp = "" Or Day(Now) = 23)

                            'при IsNumeric сюда попадать не должны
                            If sNum_Temp Like "##:##:##" Then
                            Else
                                sNum_Temp = CStr(Val(sNum_Temp))
                            End If
                        End If
                    End If
                End If
            End If
        End If

        ' CDbl is culture-aware, which is why the separator was normalised to the culture one
        ' above.
        If sNum_Temp > "" Then
            MyCDbl = CDbl(sNum_Temp)
        End If
    End Function

    ''' <summary>
    ''' Removes spaces through MyReplaceSpaces, and passes text that has a comma or dot to
    ''' BeforeNearestPattern with both separators. Val then parses the result. Numeric text is cut
    ''' to nine characters, which keeps the value inside Integer range: "12345678901" becomes
    ''' "123456789". Empty text gives 0, and Val stops at the first character it cannot read, so
    ''' "12abc" gives 12.
    ''' </summary>
    Function MyCLng(ByVal sNumber As String) As Integer
        Dim sTemp As String

        sTemp = MyReplaceSpaces(sNumber)

        If sTemp > "" Then
            If sTemp Like "*,*" Or sTemp Like "*.*" Then sTemp = BeforeNearestPattern(sTemp, True, ",", ".")
            If IsNumeric(sTemp) Then sTemp = Left(sTemp, 9)
        End If

        MyCLng = CLng(Val(sTemp))
    End Function

    ''' <summary>
    ''' Same steps as MyCLng, returning Val's Double result converted implicitly to Integer.
    ''' </summary>
    Function MyCInt(ByVal sNumber As String) As Integer
        Dim sTemp As String

        sTemp = MyReplaceSpaces(sNumber)

        If sTemp > "" Then
            If sTemp Like "*,*" Or sTemp Like "*.*" Then sTemp = BeforeNearestPattern(sTemp, True, ",", ".")
            If IsNumeric(sTemp) Then sTemp = Left(sTemp, 9)
        End If

        MyCInt = Val(sTemp)
    End Function

    ''' <summary>
    ''' Returns a Long or a Double, chosen from the text itself or from lFieldType. With lFieldType
    ''' 0, numeric text containing a comma or dot goes through MyCDbl. Whole numbers below
    ''' 2147467259 become Long, and larger ones are returned as the original string: "42" gives 42
    ''' and "3000000000" stays a string. Non-numeric text leaves the result Nothing. With a field
    ''' type given, FractionalNumericFieldType chooses between MyCDbl and CLng.
    ''' </summary>
    Function MyCNumeric(ByVal sNumber As String, Optional ByVal lFieldType As Integer = 0) As Object
        'если lFieldType задан, то используется он
        'если lFieldType = 0, то проверяем по виду числа - целое оно или дроби

        On Error Resume Next
        MyCNumeric = Nothing

        If lFieldType = 0 Then
            ' Text such as "1.5" that IsNumeric rejects is retried with a comma; the pattern
            ' "*#.#*" requires a digit on each side of the dot.
            If Not IsNumeric(sNumber) And sNumber Like "*#.#*" Then sNumber = Replace(sNumber, ".", ",")

            If IsNumeric(sNumber) Then
                If (ContainsAny(sNumber, , ",", ".")) Then
                    MyCNumeric = MyCDbl(sNumber)
                Else
                    If Val(sNumber) < 2147467259 Then
                        MyCNumeric = CLng(sNumber)
                    Else
                        MyCNumeric = sNumber
                    End If
                End If
            End If
        Else
            Debug.Assert(NumericFieldType(CStr(lFieldType)))

            If FractionalNumericFieldType(CStr(lFieldType)) Then
                MyCNumeric = MyCDbl(sNumber)
            Else
                ' A conversion error here or in the CLng above is swallowed by Resume Next,
                ' leaving Nothing.
                MyCNumeric = CLng(sNumber)
            End If
        End If
    End Function

    ''' <summary>
    ''' Builds a Date from many text layouts, trying them in a fixed order. Month-name forms come
    ''' first ("Jan 5 2023", "March 5 2023", "Jan 5 23", "5 Mar 2023", "5 March 2023"), then
    ''' anything IsDate accepts, then fixed numeric forms, and finally Date.Parse. Month names go
    ''' through GetMonthNumberByName and the parts through DateSerial. Empty input, Nothing, or text
    ''' that no branch can read returns the default Date (Date.MinValue), because errors are resumed
    ''' past and nothing is assigned.
    ''' </summary>
    Function MyCDate(ByVal oDate As Object) As Date
        On Error Resume Next

        Dim iDay As Integer
        Dim iPos As Integer
        Dim iMonth As Integer
        Dim iYear As Integer
        Dim sTempDateString As String
        Dim sRoughDate As String
        Dim sRoughMonth As String
        Dim sRoughYear As String

        sTempDateString = oDate.ToString()

        If sTempDateString > "" Then 'ошибка при пустом String
            If IsInQuotes(sTempDateString) Then sTempDateString = RemoveQuotes(sTempDateString)

            ' Commas become spaces and double spaces are collapsed once, so "March 5, 2023" turns
            ' into "March 5 2023" and matches the long-name pattern below.
            If ContainsComma(sTempDateString) Then
                sTempDateString = Replace(sTempDateString, ",", " ")
                sTempDateString = Replace(sTempDateString, "  ", " ")
            End If
            ' A leading two-letter word is dropped when the text has at least 10 characters: "We 5
            ' Mar 2023" becomes "5 Mar 2023".
            If sTempDateString Like "[A-Z][A-z] *" And Len(sTempDateString) >= 10 Then sTempDateString = Mid(sTempDateString, 4)

            ' This form is three characters starting with a non-digit, then a one- or two-digit
            ' day and a four-digit year. For "Jan 5 2023" the month text is "Jan", the day 5 and
            ' the year 2023.
            If LikesAny(sTempDateString, False, "[!0-9]?? # ####", "[!0-9]?? ## ####") Then
                sRoughMonth = BeforeSpace(sTempDateString)
                iMonth = GetMonthNumberByName(sRoughMonth)
                sRoughDate = AfterAndBeforeSubstr(sTempDateString, " ", " ", , , , 1)
                iDay = Val(sRoughDate)
                iYear = CInt(Right(sTempDateString, 4))
                MyCDate = DateSerial(iYear, iMonth, iDay)
            ElseIf LikesAny(sTempDateString, False, "[!0-9]* # ####", "[!0-9]* ## ####") Then
                iPos = InStr(sTempDateString, " ")
                sRoughMonth = Left(sTempDateString, iPos - 1)
                sRoughDate = Trim(Mid(sTempDateString, iPos + 1))
                sRoughDate = BeforeSpace(sRoughDate)
                iDay = Val(sRoughDate)
                iMonth = GetMonthNumberByName(sRoughMonth)
                iYear = CInt(Right(sTempDateString, 4))
                MyCDate = DateSerial(iYear, iMonth, iDay)
            ElseIf LikesAny(sTempDateString, False, "[!0-9]?? # ##", "[!0-9]?? ## ##") Then
                sRoughMonth = BeforeSpace(sTempDateString)
                iMonth = GetMonthNumberByName(sRoughMonth)
                sRoughDate = AfterAndBeforeSubstr(sTempDateString, " ", " ", , , , 1)
                iDay = Val(BeforeSpace(sRoughDate))
                sRoughYear = Right(sTempDateString, 2)
                iYear = Val(sRoughYear)
                MyCDate = DateSerial(iYear, iMonth, iDay)
            ElseIf sTempDateString Like "# ??? ####" Or sTempDateString Like "## ??? ####" Then
                iDay = BeforeSpace(sTempDateString)
                sRoughMonth = AfterAndBeforeSubstr(sTempDateString, " ", " ", , , , 1)
                iMonth = GetMonthNumberByName(sRoughMonth)
                iYear = CInt(Right(sTempDateString, 4))
                MyCDate = DateSerial(iYear, iMonth, iDay)
            ElseIf sTempDateString Like "# [A-z]*[A-z] ####" Or sTempDateString Like "## [A-z]*[A-z] ####" Then
                iDay = BeforeSpace(sTempDateString)
                sRoughMonth = AfterAndBeforeSubstr(sTempDateString, " ", " ", , , , 1)
                iMonth = GetMonthNumberByName(sRoughMonth)
                iYear = CInt(Right(sTempDateString, 4))
                MyCDate = DateSerial(iYear, iMonth, iDay)
            ElseIf IsDate(sTempDateString) Then
                MyCDate = CDate(sTempDateString)
            ElseIf sTempDateString Like "[#]####-##-##[#]" Then
                MyCDate = DateSerial(CInt(Mid(sTempDateString, 2, 4)), CInt(Mid(sTempDateString, 7, 2)), CInt(Mid(sTempDateString, 10, 2)))
            ElseIf sTempDateString Like "####/##/##" Then
                MyCDate = DateSerial(CInt(Left(sTempDateString, 4)), CInt(Mid(sTempDateString, 6, 2)), CInt(Mid(sTempDateString, 9, 2)))
            ElseIf sTempDateString Like "##:##:##" Then
                MyCDate = TimeSerial(CInt(Left(sTempDateString, 2)), CInt(Mid(sTempDateString, 4, 2)), CInt(Mid(sTempDateString, 7, 2)))
            ElseIf sTempDateString Like "######" Then
                'Определяем дату вида 090409, 100409 и т.п.
                MyCDate = DateSerial(CInt("20" & Left(sTempDateString, 2)), CInt(Mid(sTempDateString, 3, 2)), CInt(Mid(sTempDateString, 5, 2)))
            ElseIf sTempDateString Like "[0-2]#######" Then
                ' Eight digits starting with 0, 1 or 2 are read as yyyyMMdd, so "20230305" is 5
                ' March 2023. Six-digit text was read just above as yyMMdd with "20" put in front.
                MyCDate = DateSerial(CInt(Left(sTempDateString, 4)), CInt(Mid(sTempDateString, 5, 2)), CInt(Mid(sTempDateString, 7, 2)))
            Else
                Debug.Assert(True)
                ' This is the last attempt; a failure here is skipped by Resume Next and leaves
                ' the default date.
                MyCDate = Date.Parse(sTempDateString)
            End If
        End If
    End Function

    ''' <summary>
    ''' Maps a value to Boolean. "FALSE", "0", "НЕТ", "NO" and "OFF" give False; "TRUE", "-1", "1",
    ''' "ДА", "YES" and "ON" give True. Anything else is True exactly when Val reads a non-zero
    ''' number, so "2" is True and "abc" is False. UCase makes the words case-insensitive, and
    ''' DBNull or Nothing arrive from GetValid as "", which gives False.
    ''' </summary>
    Function CBoolPS(ByVal vNumberOrExp As Object) As Boolean
        'for Parse Service

        On Error Resume Next
        Dim sTemp As String
        sTemp = UCase(GetValid(vNumberOrExp))

        If sTemp > "" Then
            If sTemp = "FALSE" Or sTemp = "0" Or sTemp = "НЕТ" Or sTemp = "NO" Or sTemp = "OFF" Then
                CBoolPS = False
            ElseIf sTemp = "TRUE" Or sTemp = "-1" Or sTemp = "1" Or sTemp = "ДА" Or sTemp = "YES" Or sTemp = "ON" Then
                CBoolPS = True
            Else
                CBoolPS = Not (Val(sTemp) = 0)
            End If
        Else
            CBoolPS = False
        End If
    End Function

    ''' <summary>
    ''' Returns 1 for "true" and 0 for Nothing or "false", in any case. Otherwise it returns the
    ''' absolute value of Val's number rounded by CInt: "-3.6" reads as -3.6, rounds to -4, and
    ''' returns 4. A number outside Integer range raises an overflow error from CInt.
    ''' </summary>
    Function MyAbs(ByVal vNumberOrExp As Object) As Integer
        If vNumberOrExp Is Nothing Then
            MyAbs = 0
        Else
            If UCase(vNumberOrExp) = "TRUE" Then
                MyAbs = 1
            ElseIf UCase(vNumberOrExp) = "FALSE" Then
                MyAbs = 0
            Else
                MyAbs = Math.Abs(CInt(Val(vNumberOrExp)))
            End If
        End If
    End Function

    ''' <summary>
    ''' MyCDbl passes this value out through its ByRef argument and uses it as the target when it
    ''' rewrites "." and ",".
    ''' </summary>
    Function GetDecimalSep() As String
        ' This reads the currency separator of CurrentCulture, the culture that CDbl and IsNumeric
        ' parse with.
        Return CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator 'разделитель дробной части
    End Function

    ''' <summary>
    ''' Returns the culture name of the calling thread, such as "ru-RU"; this is the same culture
    ''' that GetDecimalSep reads.
    ''' </summary>
    Function GetCultureName() As String
        Dim currentCulture As CultureInfo
        currentCulture = Thread.CurrentThread.CurrentCulture
        GetCultureName = currentCulture.Name
    End Function

    ''' <summary>
    ''' Compares calendar dates only and ignores time: 5 March 2023 08:00 and 5 March 2023 23:59 are
    ''' equal.
    ''' </summary>
    Function DatesEqual(ByVal dtDate1 As Date, ByVal dtDate2 As Date) As Boolean
        DatesEqual = False
        If Year(dtDate1) = Year(dtDate2) Then
            If Month(dtDate1) = Month(dtDate2) Then
                If Day(dtDate1) = Day(dtDate2) Then
                    DatesEqual = True
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Splits the text on sDivider, strips parentheses from each piece, parses each piece with
    ''' MyCDbl and adds the results. In a comma-decimal culture, "1 (2) 3,5" sums to 6.5. Empty
    ''' pieces from repeated dividers parse as 0, and empty input returns 0.
    ''' </summary>
    Function SumOfNumbersInString(ByVal sString As String, Optional ByVal sDivider As String = " ", _
                                  Optional ByVal bRemoveBrackets As Boolean = True) As Double

        SumOfNumbersInString = 0
        If sString = "" Then Exit Function

        Dim A As String()
        Dim i As Integer
        A = Split(sString, sDivider)

        For i = 0 To UBound(A)
            A(i) = Replace(Replace(A(i), "(", ""), ")", "")
            ' The parsed value goes back to text through CStr and is converted again by the
            ' addition below. Both conversions use the current culture, so the round trip keeps
            ' the value.
            A(i) = CStr(MyCDbl(A(i)))
            If Not IsNumeric(A(i)) Then
                Debug.Assert(False)
                A(i) = CStr(Val(A(i)))
            End If
            SumOfNumbersInString = SumOfNumbersInString + A(i)
        Next
    End Function

    Function CompareTwoNumbers(ByVal lNumber1 As Integer, ByVal lNumber2 As Integer) As Integer
        ' Returns the absolute percentage by which lNumber2 differs from lNumber1, rounded by
        ' CLng. (200, 250) gives |25000 / 200 − 100| = 25, and (200, 150) also gives 25. lNumber1
        ' must not be zero.
        CompareTwoNumbers = Math.Abs(CLng((lNumber2 * 100) / lNumber1 - 100))
    End Function

    ''' <summary>
    ''' Decides whether vValue1 relates to vValue2 under sOp after coercing both to a common form.
    ''' The steps run in a fixed order, and several return early: empty operator, NULL against empty
    ''' text, semicolon lists, Boolean fields, BETWEEN on fractional fields, and the NOW and DATE
    ''' keywords. Otherwise date keywords, bracketed constants from CDB, and numeric and Boolean
    ''' normalisation follow, and DoCompare makes the final test. Errors are resumed past, so a
    ''' failing step leaves its value unchanged.
    ''' </summary>
    Function CompareTwoValues(ByVal vValue1 As Object, ByVal vValue2 As Object, _
                              Optional ByVal sOp As String = "=", _
                              Optional ByVal sFieldType As String = "", Optional ByVal bConsiderSemicolon As Boolean = False, _
                              Optional ByRef CDB As Object = Nothing) As Boolean
        '  bConsiderSemicolon - если да, то при образовании условий Where, текст после ";" не берется (предварительно текст между кавычек отметается)
        'сравнивает
        'считаем, что vValue1 прибыло из recordset-а, а vValue2 - это выражение, которое наладчик хочет сравнить с recordset-ом; 

        On Error Resume Next
        CompareTwoValues = False

        Dim sExpSubStr1 As String
        Dim sExpSubStr2 As String
        Dim sExpSubStr As String

        Dim bIsEqual As Boolean
        Dim lPos As Integer
        Dim lYear As Integer

        sExpSubStr1 = "" : sExpSubStr2 = "" : sExpSubStr = ""

        ' An empty operator sets no condition, so every pair of values matches.
        If sOp = "" Then
            Debug.Assert(vValue2 = "" Or Day(Now) = 0)
            CompareTwoValues = True
            Exit Function
        End If

        Dim sVal1Type As String
        Dim sVal2Type As String
        Dim sRoughValue2 As String
        sVal1Type = TypeName(vValue1)
        sVal2Type = TypeName(vValue2)

        If Not IsDBNull(vValue1) AndAlso Not IsDBNull(vValue2) Then
            ' "NULL" on one side and an empty string or '' on the other count as equal, in either
            ' order.
            If CStr(vValue1) = "NULL" And (CStr(vValue2) = "" Or CStr(vValue2) = "''") Then
                CompareTwoValues = True
                Exit Function
            End If
            If CStr(vValue2) = "NULL" And (CStr(vValue1) = "" Or CStr(vValue1) = "''") Then
                CompareTwoValues = True
                Exit Function
            End If
        End If

        Dim i As Integer
        Dim aBoolean() As Boolean
        Dim A() As String

        Dim mDay As Date
        Dim oDW As Integer
        Dim sStartDOW As String
        Dim sEndDOW As String
        ' With bConsiderSemicolon set, a vValue2 such as "a;b" is tested part by part through
        ' recursive calls. For "=" and the containment and LIKE operators, one matching part is
        ' enough; for the other operators every part must pass, so "<>" with "a;b" is true only
        ' when vValue1 differs from both. The recursive calls pass neither the flag nor CDB.
        If bConsiderSemicolon Then
            If CStr(vValue2) Like "*;*" Then
                A = Split(CStr(vValue2), ";")
                ReDim aBoolean(UBound(A))
                For i = 0 To UBound(A)
                    aBoolean(i) = CompareTwoValues(vValue1, A(i), sOp, sFieldType)
                    If i = 0 Then
                        CompareTwoValues = aBoolean(i)
                    Else
                        Select Case Trim(sOp)
                            Case "=", "Contains", "Starts with", "Ends with", "Содержит", "Начинается с", "Кончается на", "LIKE"
                                CompareTwoValues = CompareTwoValues Or aBoolean(i)
                            Case Else
                                CompareTwoValues = CompareTwoValues And aBoolean(i)
                        End Select
                    End If
                Next

                Exit Function
            End If
        End If

        ' From here on, DBNull and Nothing are treated as empty strings.
        If IsDBNull(vValue1) Or vValue1 Is Nothing Then vValue1 = ""
        If IsDBNull(vValue2) Or vValue2 Is Nothing Then vValue2 = ""

        ' Boolean fields are compared as they are, without the keyword and Boolean-word
        ' conversions below.
        If sFieldType = "Boolean" Then
            CompareTwoValues = DoCompare(vValue1, vValue2, sOp)
            Exit Function
        End If

        ' "" against a pair of quotes or apostrophes is made equal by emptying the quoted side.
        If vValue1 = "" And (vValue2 = """""" Or vValue2 = "''") Then
            vValue2 = ""
        ElseIf (vValue1 = """""" Or vValue1 = "''") And vValue2 = "" Then
            vValue1 = ""
        End If

        ' BETWEEN on a fractional field with bounds written as "x и y" goes straight to DoCompare.
        ' This keeps the bound text from being parsed by the MyCDbl calls further down.
        If FractionalNumericFieldType(sFieldType) Then
            If UCase(Trim(sOp)) = "МЕЖДУ" Then
                If IsNumeric(vValue1) Then
                    If Contains(CStr(vValue2), " и ", False, lPos) Then
                        CompareTwoValues = DoCompare(vValue1, vValue2, sOp)
                        Exit Function
                    End If
                End If
            End If
        End If

        ' After RemoveEndParenthesis, "NOW" or "DATE" on either side, in any case, is replaced by
        ' the current time or today's date. The other side is parsed as a date when IsDate rejects
        ' it, and the field type defaults to DateTime. vValue1 is checked first, so when both
        ' sides are keywords only vValue1 is replaced.
        If UCase(RemoveEndParenthesis(CStr(vValue1))) = "NOW" Then
            vValue1 = Now
            If sFieldType = "" Then sFieldType = "DateTime"
            If Not IsDate(vValue2) Then vValue2 = CDate(ParseDateTime(CStr(vValue2)))
            CompareTwoValues = DoCompare(vValue1, vValue2, sOp)
            Exit Function
        ElseIf UCase(RemoveEndParenthesis(CStr(vValue1))) = "DATE" Then
            vValue1 = Today
            If sFieldType = "" Then sFieldType = "DateTime"
            If Not IsDate(vValue2) Then vValue2 = CDate(ParseDate(CStr(vValue2)))
            CompareTwoValues = DoCompare(vValue1, vValue2, sOp)
            Exit Function
        ElseIf UCase(RemoveEndParenthesis(CStr(vValue2))) = "NOW" Then
            vValue2 = Now
            If sFieldType = "" Then sFieldType = "DateTime"
            If Not IsDate(vValue1) Then vValue1 = CDate(ParseDateTime(CStr(vValue1)))
            CompareTwoValues = DoCompare(vValue1, vValue2, sOp)
            Exit Function
        ElseIf UCase(RemoveEndParenthesis(CStr(vValue2))) = "DATE" Then
            vValue2 = Today
            If sFieldType = "" Then sFieldType = "DateTime"
            If Not IsDate(vValue1) Then vValue1 = MyCDate(ParseDate(CStr(vValue1)))
            CompareTwoValues = DoCompare(vValue1, vValue2, sOp)
            Exit Function
        End If

        ' Relative keywords for date fields rewrite both sides to the same granularity, so only
        ' that part is compared. For "Сегодня" both sides become "yyyy-MM-dd" text, and time of
        ' day no longer matters. Month keywords use "yyyy-MM", year keywords "yyyy", and quarter
        ' keywords the form made by FormatYearQuarter.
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
                    mDay = Now
                ElseIf vValue2 = "Прошлая неделя" Then
                    mDay = DateAdd("d", -7, Now)
                ElseIf vValue2 = "Следующая неделя" Then
                    mDay = DateAdd("d", 7, Now)
                End If

                oDW = Weekday(mDay, FirstDayOfWeek.Monday)
                sStartDOW = Format(DateAdd("d", -oDW + 1, mDay), "yyyy-MM-dd")
                sEndDOW = Format(DateAdd("d", 8 - oDW, mDay), "yyyy-MM-dd")
                Debug.Assert(TypeName(vValue1) = "Date" Or vValue1 = 0)
                Select Case Trim(sOp)
                    Case "="
                        ' The lower bound is inclusive and the upper strict, so values from the
                        ' Monday date up to before the next Monday date match.
                        CompareTwoValues = vValue1 >= CDate(sStartDOW) And vValue1 < CDate(sEndDOW)
                    Case "<>"
                        CompareTwoValues = Not (vValue1 >= CDate(sStartDOW) And vValue1 < CDate(sEndDOW))
                    Case ">"
                        sEndDOW = Format(DateAdd("d", 7 - oDW, mDay), "yyyy-MM-dd")
                        CompareTwoValues = vValue1 > CDate(sEndDOW)
                    Case "<"
                        sStartDOW = Format(DateAdd("d", -oDW + 1, mDay), "yyyy-MM-dd")
                        CompareTwoValues = vValue1 < CDate(sStartDOW)
                    Case ">="
                        sStartDOW = Format(DateAdd("d", -oDW + 1, mDay), "yyyy-MM-dd")
                        CompareTwoValues = vValue1 >= CDate(sStartDOW)
                    Case "<="
                        sEndDOW = Format(DateAdd("d", 7 - oDW, mDay), "yyyy-MM-dd")
                        CompareTwoValues = vValue1 <= CDate(sEndDOW)
                End Select
                Exit Function
                'наверно нижеследующих кейсов не будет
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
                vValue2 = Day(Now)
                vValue1 = Day(CDate(vValue1))
            ElseIf vValue2 = "Прошлый месяц" Then
                vValue2 = Format(DateAdd("m", -1, Now), "yyyy-MM")
                vValue1 = Format(vValue1, "yyyy-MM")
            ElseIf vValue2 = "Прошлый месяц любого года" Then
                vValue2 = Month(DateAdd("m", -1, Now))
                vValue1 = Month(CDate(vValue1))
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
                vValue1 = Month(CDate(vValue1))
            ElseIf vValue2 = "Текущий год" Then
                vValue2 = Format(Now, "yyyy")
                vValue1 = Format(vValue1, "yyyy")
            ElseIf vValue2 = "Прошлый год" Then
                ' Characters 7 to 10 of the date's text form are taken as the year. This holds
                ' when the culture prints dates as dd.MM.yyyy; for 05.03.2022 the result is
                ' "2022".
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
                vValue1 = Weekday(vValue1, FirstDayOfWeek.Monday)
            ElseIf LikesAnySubstring(BeforeSubstr(CStr(vValue2), " "), False, "Январь,Февраль,Март,Апрель,Май,Июнь,Июль,Август,Сентябрь,Октябрь,Ноябрь,Декабрь", ",") _
                Or LikesAnySubstring(BeforeSubstr(CStr(vValue2), " "), False, "Января,Февраля,Марта,Апреля,Мая,Июня,Июля,Августа,Сентября,Октября,Ноября,Декабря", ",") Then
                ' A month name followed by a year becomes "MM.yyyy" text, with the month number
                ' padded to two digits; with a month number of 3, "Март 2023" becomes "03.2023".
                ' vValue1 is formatted the same way, and both name lists shown above are accepted.
                lYear = AfterSubstr(CStr(vValue2), " ")
                vValue2 = BeforeSubstr(CStr(vValue2), " ")
                vValue2 = GetMonthNumberByName(vValue2)
                vValue2 = Right("0" & vValue2, 2) & "." & lYear
                vValue1 = Format(vValue1, "MM.yyyy")
            Else
                Debug.Assert(True)
            End If

            ' A LIKE pattern that is not itself a date is matched directly against a date-valued
            ' vValue1.
            If sOp = "LIKE" Then
                If IsDate(vValue1) Then
                    If Not IsDate(vValue2) Then
                        CompareTwoValues = vValue1 Like vValue2
                        Exit Function
                    End If
                End If
            ElseIf sOp = "=" Then
                ' For "=", a value with a time part compared with a date-only value is cut to its
                ' first ten characters, so "05.03.2023 14:20:00" equals "05.03.2023".
                If LikesAny(CStr(vValue1), True, "##.##.#### ##:##:##", "##.##.#### #:##*") And CStr(vValue2) Like "##.##.####" Then
                    vValue1 = Left(CStr(vValue1), 10)
                ElseIf LikesAny(CStr(vValue2), True, "##.##.#### ##:##:##", "##.##.#### #:##*") And CStr(vValue1) Like "##.##.####" Then
                    vValue2 = Left(CStr(vValue2), 10)
                End If
            End If

            ' Text that IsDate accepts becomes a Date, so the final test compares dates rather
            ' than text.
            If IsDate(vValue1) Then
                vValue1 = CDate(vValue1)
            End If
            If IsDate(vValue2) Then
                vValue2 = CDate(vValue2)
            End If
        End If

        ' For string fields, a value that IsInAnglesOrInBrackets accepts is replaced by the result
        ' of CDB.GetGlobalConstant and upper-cased. CDB is late-bound, so it has to be passed
        ' whenever such values can occur.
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

        ' Fractional fields go through MyCDbl on both sides. Other numeric fields go through Val
        ' only when either original argument was a String, using the type names taken before any
        ' conversion above.
        If FractionalNumericFieldType(sFieldType) Then
            vValue1 = MyCDbl(CStr(vValue1))
            vValue2 = MyCDbl(CStr(vValue2))
        ElseIf NumericFieldType(sFieldType) Then
            If sVal1Type = "String" Or sVal2Type = "String" Then
                vValue1 = Val(vValue1)
                vValue2 = Val(vValue2)
            End If
        End If

        If sFieldType = "Boolean" Then
            ConsiderBoolValue(vValue1)
            ConsiderBoolValue(vValue2)
        Else
            ' Outside Boolean fields, the words FALSE, НЕТ, NO, OFF and TRUE, ДА, YES, ON become
            ' Booleans. bIsEqual records that either side did, which later sends an untyped
            ' comparison through CBoolPS.
            If EqualsAny(UCase(vValue1), "FALSE", "НЕТ", "NO", "OFF") Then
                vValue1 = False
                bIsEqual = True
            ElseIf EqualsAny(UCase(vValue1), "TRUE", "ДА", "YES", "ON") Then
                vValue1 = True
                bIsEqual = True
            End If
            If EqualsAny(UCase(vValue2), "FALSE", "НЕТ", "NO", "OFF") Then
                vValue2 = False
                bIsEqual = True
            ElseIf EqualsAny(UCase(vValue2), "TRUE", "ДА", "YES", "ON") Then
                vValue2 = True
                bIsEqual = True
            End If
        End If

        ' Untyped comparison: if MSql.IsExpression accepts vValue1, the three parts produced by
        ' MSql.ParseExpression become the two values and the operator of a recursive call. The
        ' Boolean result of that call replaces vValue1.
        If sFieldType = "" Then
            sRoughValue2 = CStr(vValue1)
            If MSql.IsExpression(sRoughValue2) Then
                'в этом случае vValue1 в любом случае имеет тип string
                MSql.ParseExpression(CStr(vValue1), , sExpSubStr1, sExpSubStr, sExpSubStr2)
                vValue1 = CompareTwoValues(sExpSubStr1, sExpSubStr, sExpSubStr2)
            End If

            ' And binds tighter than Or. Both sides therefore go through CBoolPS when both are
            ' "true"/"false" text, or when either side was a Boolean word above.
            If IsBoolean(vValue1) And IsBoolean(vValue2) Or bIsEqual Then
                '21.07.2003
                vValue1 = CBoolPS(vValue1)
                vValue2 = CBoolPS(vValue2)
            Else
                ' Otherwise numeric-looking text on each side is parsed with MyCDbl, as is text
                ' with a dot between digits once ReplaceDotToComma makes it numeric. So when the
                ' culture accepts only "1,5", the values "1,5" and "1.5" both end as 1.5 and
                ' compare equal.
                If IsNumeric(vValue1) Then
                    Debug.Assert(True)
                    vValue1 = MyCDbl(vValue1)
                    If IsNumeric(vValue2) Then
                        vValue1 = MyCDbl(vValue1)
                    Else
                        If IsNumeric(ReplaceDotToComma(CStr(vValue2))) Then
                            vValue2 = MyCDbl(vValue2)
                        Else
                            Debug.Assert(sVal1Type = sVal2Type)
                        End If
                    End If
                Else
                    If CStr(vValue1) Like "*#.#*" Then
                        If IsNumeric(ReplaceDotToComma(CStr(vValue1))) Then
                            vValue1 = MyCDbl(CStr(vValue1))
                        End If
                    End If
                End If

                If IsNumeric(vValue2) Then
                    vValue2 = MyCDbl(vValue2)
                Else
                    If CStr(vValue2) Like "*#.#*" Then
                        If IsNumeric(ReplaceDotToComma(CStr(vValue2))) Then
                            vValue2 = MyCDbl(CStr(vValue2))
                        End If
                    End If
                End If
            End If
        End If

        ' Every path that did not return early ends here.
        CompareTwoValues = DoCompare(vValue1, vValue2, sOp)
    End Function

    ''' <summary>
    ''' Applies sOperator, trimmed and upper-cased, to two values that have already been coerced. It
    ''' returns False for an unknown operator, or when the comparison raises, because errors are
    ''' resumed past before the result is assigned. The contains, starts and ends operators use
    ''' Like, so "*", "?", "#" and "[" in vValue2 act as patterns: "contains" with "a?c" matches
    ''' "xabcx".
    ''' </summary>
    Private Function DoCompare(ByVal vValue1 As Object, ByVal vValue2 As Object, ByVal sOperator As String) As Boolean
        'сравнение в зависимости от оператора, одинаковые типы данных 
        On Error Resume Next

        Dim lPos As Integer
        Dim sDigit1 As String
        Dim sDigit2 As String

        Select Case UCase(Trim(sOperator))
            ' For "=", the words "четное" and "нечетное" in vValue2 test whether vValue1 is even
            ' or odd instead of testing equality. An empty vValue1 counts as even.
            Case "=", ""
                Debug.Assert(sOperator > "")
                If LCase(vValue2) = "четное" Then
                    If CStr(vValue1) = "" Then
                        DoCompare = True
                    Else
                        DoCompare = (vValue1 Mod 2 = 0)
                    End If
                ElseIf LCase(vValue2) = "нечетное" Then
                    DoCompare = (vValue1 Mod 2 = 1)
                Else
                    DoCompare = (vValue1 = vValue2)
                End If
            Case "<>"
                DoCompare = vValue1 <> vValue2
            Case ">"
                DoCompare = vValue1 > vValue2
            Case ">="
                DoCompare = vValue1 >= vValue2
            Case "<"
                DoCompare = vValue1 < vValue2
            Case "<="
                DoCompare = vValue1 <= vValue2
            Case "CONTAINS", "СОДЕРЖИТ"
                DoCompare = vValue1 Like ("*" & vValue2 & "*")
            Case "NOT CONTAINS", "НЕ СОДЕРЖИТ"
                DoCompare = Not (vValue1 Like ("*" & vValue2 & "*"))
            Case "STARTS WITH", "НАЧИНАЕТСЯ С"
                DoCompare = vValue1 Like (vValue2 & "*")
            Case "NOT STARTS WITH", "НЕ НАЧИНАЕТСЯ С"
                DoCompare = Not (vValue1 Like (vValue2 & "*"))
            Case "ENDS WITH", "КОНЧАЕТСЯ НА"
                DoCompare = vValue1 Like ("*" & vValue2)
            Case "NOT ENDS WITH", "НЕ КОНЧАЕТСЯ НА"
                DoCompare = Not (vValue1 Like ("*" & vValue2))
            ' "%" becomes "*", and quoted values are unwrapped through RemoveQuotes, so an
            ' SQL-style pattern such as '%abc%' works with Like.
            Case "LIKE"
                If Contains(CStr(vValue2), "%") Then vValue2 = Replace(CStr(vValue2), "%", "*")
                If IsInQuotesOrInApostrophes(CStr(vValue1), True) Then vValue1 = RemoveQuotes(CStr(vValue1), False, False)
                If IsInQuotesOrInApostrophes(CStr(vValue2), True) Then vValue2 = RemoveQuotes(CStr(vValue2), False, False)
                DoCompare = CStr(vValue1) Like CStr(vValue2)
            Case "NOT LIKE"
                DoCompare = Not (vValue1 Like vValue2)
            ' IS is true only for '' against "NOT NULL"; any other pair keeps the default False.
            Case "IS"
                If vValue1 = "''" And vValue2 = "NOT NULL" Then DoCompare = True
            ' Both bounds are exclusive. With "5 и 10", and lPos as the position that Contains
            ' reports for " и " (2), the left part is "5" and the part after the three-character
            ' separator is "10". So 7 matches, but 5 and 10 do not.
            Case "BETWEEN", "МЕЖДУ"
                If vValue1 = "''" And vValue2 = "NOT NULL" Then
                    DoCompare = True
                ElseIf IsNumeric(vValue1) Then
                    'типы здесь всегда numeric
                    If Contains(CStr(vValue2), " и ", False, lPos) Then
                        sDigit1 = Left(CStr(vValue2), lPos - 1)
                        sDigit2 = Mid(CStr(vValue2), lPos + 3)
                        If vValue1 > Val(sDigit1) Then
                            If vValue1 < Val(sDigit2) Then DoCompare = True
                        End If
                    End If
                End If
            ' The list in vValue2 has its spaces removed and is wrapped in commas, and vValue1 is
            ' searched for as ",value,", so only whole items match. For example, "1" is not found
            ' in "10, 2", because ",10,2," contains no ",1,". An empty vValue1 gives False.
            Case "IN"
                If CStr(vValue1) > "" Then
                    lPos = InStr(1, "," & RemoveSpaces(CStr(vValue2)) & ",", "," & vValue1 & ",")
                    If lPos > 0 Then DoCompare = True
                End If
            ' NOT IN is the inverse of IN, except that an empty vValue1 still gives False.
            Case "NOT IN"
                If CStr(vValue1) > "" Then
                    lPos = InStr(1, "," & RemoveSpaces(CStr(vValue2)) & ",", "," & vValue1 & ",")
                    If lPos > 0 Then
                        DoCompare = False
                    Else
                        DoCompare = True
                    End If
                End If
            Case "LIKE"
                DoCompare = CStr(vValue1) Like CStr(vValue2)
        End Select
    End Function


    ''' <summary>
    ''' Joins the year and the quarter number with a hyphen and no padding, so a date in March 2023
    ''' gives "2023-1".
    ''' </summary>
    Private Function FormatYearQuarter(ByVal oDate As Object) As String
        Return Format(oDate, "yyyy") & "-" & DatePart("q", oDate)
    End Function

    ''' <summary>
    ''' True only for the values listed.
    ''' </summary>
    Function FineNumber(ByVal lNumber As Integer) As Boolean
        Select Case lNumber
            Case 1, 10, 15, 20, 25, 30, 35, 40, 45, 50, 100
                FineNumber = True
            Case Else
                FineNumber = False
        End Select
    End Function

    ''' <summary>
    ''' Returns the top coordinate that centres a control of the given height between sngTopPoint
    ''' and sngLowPointOrScaleHeight. Height 20 between 100 and 300 gives (300 − 100 − 20) / 2 + 100
    ''' = 190, so the control spans 190 to 210 around the midpoint 200.
    ''' </summary>
    Function FineTop(ByVal sngMovableControlHeight As Single, ByVal sngTopPoint As Single, _
                     ByVal sngLowPointOrScaleHeight As Single) As Single

        FineTop = (sngLowPointOrScaleHeight - sngTopPoint - _
                   sngMovableControlHeight) / 2 + sngTopPoint
    End Function

    ''' <summary>
    ''' Horizontal counterpart of FineTop: width 40 between 0 and 200 gives (200 − 0 − 40) / 2 + 0 =
    ''' 80.
    ''' </summary>
    Function FineLeft(ByVal sngMovableControlWidth As Single, ByVal sngLeftPoint As Single, _
                      ByVal sngRightPointOrScaleWidth As Single) As Single

        FineLeft = (sngRightPointOrScaleWidth - sngLeftPoint - _
                    sngMovableControlWidth) / 2 + sngLeftPoint
    End Function


    ''' <summary>
    ''' Formats a count of seconds as hours, minutes and seconds. For 3725 that is 1 hour with 125
    ''' seconds left, then 2 minutes and 5 seconds: "01:02:05". Hours are padded to at least two
    ''' digits but not capped, so 360000 gives "100:00:00". Empty or non-numeric input returns "".
    ''' </summary>
    Function MyCTimeHHmmss(ByVal vSeconds As Object) As String
        Dim lHours As Integer
        Dim lMinutes As Integer
        Dim lRemainder As Integer

        MyCTimeHHmmss = ""


        If CStr(vSeconds) > "" Then
            'проверять на число
            If IsNumeric(vSeconds) Then
                ' CLng rounds fractional seconds, so 59.6 counts as 60.
                lRemainder = CLng(vSeconds)
                lHours = Int(lRemainder / 3600)

                lRemainder = lRemainder - (lHours * 3600)
                lMinutes = Int(lRemainder / 60)

                lRemainder = lRemainder - (lMinutes * 60)
                MyCTimeHHmmss = IIf(Len(CStr(lHours)) < 2, "0" & lHours, lHours) _
                    & ":" & Right("0" & CStr(lMinutes), 2) _
                    & ":" & Right("0" & CStr(lRemainder), 2)
            End If
        End If
    End Function


    ''' <summary>
    ''' Gives the value that stands for "empty" in a field of the given type. "" or "0" gives
    ''' sReturnWhatIfZero, or Nothing when that is empty; string types give ""; Boolean, numeric and
    ''' date types give 0; anything else gives Nothing. The tests run in this order, so the first
    ''' one that accepts sFieldType decides.
    ''' </summary>
    Function GetEmptyValue(ByVal sFieldType As String, Optional ByVal bReturnNullForString As Boolean = False, Optional ByVal sReturnWhatIfZero As String = "") As Object

        On Error Resume Next

        If sFieldType = "" Or sFieldType = "0" Then
            If sReturnWhatIfZero > "" Then
                GetEmptyValue = sReturnWhatIfZero
            Else
                'возвращаем Nothing
                GetEmptyValue = Nothing
            End If
        ElseIf StringFieldType(sFieldType) Then
            If bReturnNullForString Then
                GetEmptyValue = ""
            Else
                GetEmptyValue = ""
            End If
        ElseIf sFieldType = "Boolean" Then
            'случай boolean
            GetEmptyValue = 0
        ElseIf NumericFieldType(sFieldType) Then
            GetEmptyValue = 0
        ElseIf DateTimeFieldType(sFieldType) Then
            GetEmptyValue = 0
        Else
            GetEmptyValue = Nothing
        End If

    End Function

    ''' <summary>
    ''' True for "0", "0.00" and "0,00". It is also true for text starting with "0," or "0." that
    ''' RemoveSubstrs empties after taking out "0", "," and ".", such as "0,000". "00" matches none
    ''' of these and is not zero, and empty text returns bIncludingEmptyString.
    ''' </summary>
    Function IsZero(ByVal sExp As String, Optional ByVal bIncludingEmptyString As Boolean = False) As Boolean
        On Error Resume Next
        If sExp > "" Then
            If sExp = "0" Then
                IsZero = True
            ElseIf sExp Like "0[.,]00" Then
                IsZero = True
            ElseIf sExp Like "0[.,]*" Then
                If RemoveSubstrs(sExp, , "0", ",", ".") = "" Then
                    IsZero = True
                Else
                    IsZero = False
                End If
            Else
                IsZero = False
            End If
        Else
            If bIncludingEmptyString Then
                IsZero = True
            Else
                IsZero = False
            End If
        End If
    End Function

    ''' <summary>
    ''' Decides emptiness by field type after some type-independent checks. DBNull is always empty.
    ''' "0" is empty when bConsiderZeroAsEmpty is set, which is the default, so "0" in a string
    ''' field counts as empty. "''" is empty when bConsiderTwoApostrophesAsEmpty is set. Nothing
    ''' becomes "" through CStr, so it counts as empty for string, date, Boolean and numeric types.
    ''' </summary>
    Function MyIsEmpty(ByVal oValue As Object, ByVal sFieldType As String, _
                       Optional ByVal bConsiderZeroAsEmpty As Boolean = True, _
                       Optional ByVal bConsiderTwoApostrophesAsEmpty As Boolean = False) As Boolean

        On Error Resume Next

        If IsDBNull(oValue) Then
            MyIsEmpty = True
            Exit Function
        End If

        Dim sValue As String
        'осторожно, переменная оValue используется далее для сравнения
        sValue = CStr(oValue)

        If bConsiderZeroAsEmpty And sValue = "0" Then
            MyIsEmpty = True
        ElseIf bConsiderTwoApostrophesAsEmpty And sValue = "''" Then
            MyIsEmpty = True
        ElseIf StringFieldType(sFieldType) Then
            If sValue = "" Then
                MyIsEmpty = True
            ElseIf sValue = "''" Then
                MyIsEmpty = True
            End If
        ElseIf DateTimeFieldType(sFieldType) Then
            ' A date is empty when its text is empty, or when MyCDate yields 1 January 1899 or
            ' Date.MinValue. Because MyCDate returns Date.MinValue for text it cannot read,
            ' unreadable date text also counts as empty.
            MyIsEmpty = sValue = "" Or MyCDate(oValue) = #1/1/1899# Or MyCDate(oValue) = Date.MinValue
        ElseIf sFieldType = "Boolean" Then
            ' A Boolean value is empty when it is "", "0", "False", "0,00" or "0.00".
            MyIsEmpty = sValue = "" Or oValue = "0" Or oValue = "False" Or oValue Like "0[,.]00"
        ElseIf NumericFieldType(sFieldType) Then
            If sValue = "" Then
                MyIsEmpty = True
            ElseIf IsZero(CStr(oValue)) Then
                MyIsEmpty = True
            End If
        Else
            MyIsEmpty = False
        End If
    End Function

    ''' <summary>
    ''' True for text that starts with a digit and also does one of three things: ends in "р." after
    ''' a digit, has a comma or dot and ends in 0, or contains a space. "1 000", "12,50" and "150р."
    ''' qualify; "12,5" and "12" do not.
    ''' </summary>
    Function ValueHasNumberFormat(ByVal sValue As String) As Boolean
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
    ''' Turns displayed numbers into plain numeric text with a dot separator by default. A leading
    ''' minus is set aside and restored, trailing non-digits go through RemoveAllEndNonNumbers, and
    ''' spaces and no-break spaces between digits are removed before MyCDbl parses the rest. Because
    ''' sTemp is a String, MyCDbl's result comes back as culture-formatted text, which is why the
    ''' separator is rewritten last. In a comma culture, "1 234,50" becomes 1234.5, then "1234,5",
    ''' then "1234.5".
    ''' </summary>
    Function RemoveNumberFormat(ByVal sValue As String, Optional ByVal sFormat As String = "", _
                                Optional ByVal bDecimalSepToDot As Boolean = True, Optional ByVal bDecimalSepToComma As Boolean = False) As String
        On Error Resume Next
        'only set bDecimalSepToDot=True OR set bDecimalSepToComma = True. Don't set both.
        If Trim(sValue) = "" Then
            RemoveNumberFormat = ""
            Exit Function
        End If

        Dim bIsNegative As Boolean
        Dim sTemp As String
        sTemp = sValue
        If Left(sTemp, 1) = "-" Then
            bIsNegative = True
            sTemp = Mid(sTemp, 2)
        End If

        'в каких форматах разделитель между чиселами не пробел:
        If sFormat > "" Then
            If sTemp > "" Then
                If sFormat = "Percent" Then
                    Debug.Assert(True)
                ElseIf sFormat = "Currency" Then
                    sTemp = RemoveAllEndNonNumbers(sTemp)
                    sTemp = MyCDbl(sTemp)
                ElseIf sFormat = "Standard" Then
                    sTemp = MyCDbl(sTemp)
                End If
            End If
        End If
        ' "0,00" is turned into "0" by assigning 0 to the String.
        If sTemp = "" Then
            sTemp = ""
        ElseIf sTemp = "0,00" Then
            sTemp = 0
        End If

        If sTemp Like "#*[!0-9]" Then sTemp = RemoveAllEndNonNumbers(sTemp)

        If sTemp Like "*# #*" Then
            sTemp = Replace(sTemp, " ", "")
        End If
        If sTemp Like "*#" & ChrW(160) & "#*" Then
            sTemp = Replace(sTemp, ChrW(160), "")
        End If

        If sTemp Like "#*" Then sTemp = MyCDbl(sTemp)

        ' A comma is produced only when bDecimalSepToComma is set; every other combination of
        ' flags yields a dot.
        If bDecimalSepToComma Then
            sTemp = Replace(sTemp, ".", ",")
        ElseIf bDecimalSepToDot Then
            sTemp = Replace(sTemp, ",", ".")
        Else
            sTemp = Replace(sTemp, ",", ".")
        End If

        If bIsNegative Then sTemp = "-" & sTemp

        RemoveNumberFormat = sTemp
    End Function

    ''' <summary>
    ''' True only for "true" or "false" in any case; "1" and "yes" return False.
    ''' </summary>
    Function IsBoolean(ByVal sText As String) As Boolean
        IsBoolean = EqualsAny(UCase(sText), "FALSE", "TRUE")
    End Function

    ''' <summary>
    ''' Returns "NULL" for DBNull, Nothing, empty text, or text that MyIsDate rejects. Otherwise it
    ''' returns MyCDate's date formatted by AbsDateTimeFormat, with bDoSurround passed through.
    ''' </summary>
    Function MyCDateForSql(ByVal vDateExp As Object, Optional ByVal bDoSurround As Boolean = True) As String
        On Error Resume Next
        Dim sTemp As String

        sTemp = GetValid(vDateExp)

        If sTemp = "" Then
            MyCDateForSql = "NULL"
        ElseIf MyIsDate(sTemp) Then
            MyCDateForSql = AbsDateTimeFormat(MyCDate(sTemp), , True, bDoSurround, True, False)
        Else
            MyCDateForSql = "NULL"
        End If
    End Function

    ''' <summary>
    ''' Judges by the runtime type name. Double, Single, Currency and Decimal values are fractional
    ''' even when whole, so 3.0 counts. Strings count when IsNumeric accepts them and they contain a
    ''' comma or dot, so "3" does not count.
    ''' </summary>
    Function IsFractionalNumber(ByVal vNumber As Object) As Boolean
        Select Case TypeName(vNumber)
            Case "Double", "Single", "Currency", "Decimal"
                IsFractionalNumber = True
            Case "String"
                If IsNumeric(vNumber) Then
                    If ContainsAny(CStr(vNumber), True, ",", ".") Then IsFractionalNumber = True 'для дробей 
                End If
        End Select
    End Function

    ''' <summary>
    ''' Counts only Integer and Long values, and numeric strings with no comma or dot; a Short, or a
    ''' Double holding 3.0, does not count.
    ''' </summary>
    Function IsIntegerNumber(ByVal vNumber As Object) As Boolean
        Select Case TypeName(vNumber)
            Case "Integer", "Long"
                IsIntegerNumber = True
            Case "String"
                If IsNumeric(vNumber) Then
                    If Not ContainsAny(CStr(vNumber), True, ",", ".") Then IsIntegerNumber = True
                End If
        End Select
    End Function

    ''' <summary>
    ''' "NULL" returns bIncludingNull, and a leading "+" is rejected. Otherwise a leading "-" goes
    ''' through RemoveStartSubstr, and the first comma between digits (or, failing that, the first
    ''' dot) is removed. Single spaces and no-break spaces are then dropped before IsNumeric. "1
    ''' 234,5" passes as "12345".
    ''' </summary>
    Function MyIsNumeric(ByVal sText As String, Optional ByVal bIncludingNull As Boolean = True, _
                         Optional ByVal bDontStartWithZero As Boolean = False, Optional ByVal bDontContainSpace As Boolean = False) As Boolean

        On Error Resume Next
        Dim sNumber As String

        If sText = "NULL" Then
            MyIsNumeric = bIncludingNull
        ElseIf sText Like "+*" Then
            MyIsNumeric = False
        Else
            sNumber = sText

            sNumber = RemoveStartSubstr(sNumber, "-", True)

            If sNumber Like "*#,#*" Then
                sNumber = Replace(sNumber, ",", "", , 1)
            ElseIf sNumber Like "*#.#*" Then
                sNumber = Replace(sNumber, ".", "", , 1)
            End If

            ' Two consecutive spaces reject the text, keeping the default False.
            If InStr(sNumber, "  ") > 0 Then Exit Function

            sNumber = Replace(sNumber, " ", "")
            sNumber = Replace(sNumber, Chr(160), "")
            If IsNumeric(sNumber) Then MyIsNumeric = True

            ' bDontStartWithZero rejects text such as "012". bDontContainSpace checks the original
            ' text, so "1 234" is rejected even though it parsed.
            If MyIsNumeric And bDontStartWithZero Then
                If sNumber Like "0#*" Then MyIsNumeric = False
            End If

            If MyIsNumeric And bDontContainSpace Then
                If Contains(sText, " ") Then MyIsNumeric = False
            End If
        End If
    End Function

    ''' <summary>
    ''' Mod is late-bound. A value that cannot be converted raises an error, the error is resumed
    ''' past, and the result stays False.
    ''' </summary>
    Function IsEvenNumber(ByVal vNumber As Object) As Boolean
        On Error Resume Next
        IsEvenNumber = vNumber Mod 2 = 0
    End Function

    ''' <summary>
    ''' The test uses &lt;&gt; 0, so negative odd numbers such as -3 (remainder -1) count as odd.
    ''' Non-numeric input returns False, as in IsEvenNumber.
    ''' </summary>
    Function IsOddNumber(ByVal vNumber As Object) As Boolean
        On Error Resume Next
        IsOddNumber = vNumber Mod 2 <> 0
    End Function

    ''' <summary>
    ''' Replaces only the first dot: "1.234.5" becomes "1,234.5".
    ''' </summary>
    Function ReplaceDotToComma(ByVal sNumber As String) As String
        On Error Resume Next
        Dim sNew As String
        sNew = sNumber
        sNew = Replace(sNew, ".", ",", , 1)

        ReplaceDotToComma = sNew
    End Function

    ''' <summary>
    ''' Normalises a value in place. Empty text, DBNull and Nothing become False; the listed words,
    ''' "0", "-1" and "1" become Booleans in any case; any other non-zero number becomes True. Zero
    ''' in another numeric spelling, such as "00", and non-numeric text are left unchanged.
    ''' </summary>
    Sub ConsiderBoolValue(ByRef vPossibleBoolValue As Object)
        On Error Resume Next

        If IsDBNull(vPossibleBoolValue) Or vPossibleBoolValue Is Nothing Then vPossibleBoolValue = ""

        If CStr(vPossibleBoolValue) = "" Then
            vPossibleBoolValue = False
        ElseIf EqualsAny(UCase(CStr(vPossibleBoolValue)), "FALSE", "0", "НЕТ", "NO", "OFF") Then
            vPossibleBoolValue = False
        ElseIf EqualsAny(UCase(CStr(vPossibleBoolValue)), "TRUE", "-1", "1", "ДА", "YES", "ON") Then
            vPossibleBoolValue = True
        ElseIf IsNumeric(vPossibleBoolValue) Then
            If vPossibleBoolValue <> 0 Then vPossibleBoolValue = True
        End If
    End Sub

    ''' <summary>
    ''' Replaces only the first comma: "1,234,5" becomes "1.234,5".
    ''' </summary>
    Function ReplaceCommaToDot(ByVal sNumber As String) As String
        On Error Resume Next
        Dim sNew As String
        sNew = sNumber
        sNew = Replace(sNew, ",", ".", , 1)

        ReplaceCommaToDot = sNew
    End Function

    ''' <summary>
    ''' Accepts the same type names as IsFractionalNumber; any other name returns False.
    ''' </summary>
    Function IsFractionalTypeName(ByVal sTypeName As String) As Boolean
        Select Case sTypeName
            Case "Double", "Single", "Currency", "Decimal"
                IsFractionalTypeName = True
        End Select
    End Function

    ''' <summary>
    ''' Rewrites each comma that GetPatternIn finds between two digits to a dot, and sets bWas_out
    ''' when at least one was changed: "a 1,5 b 2,25" becomes "a 1.5 b 2.25". Taking iPos as the
    ''' position of the match's first digit, Left keeps that digit and the comma after it is
    ''' replaced. The search resumes at iPos + 1, and since the text keeps its length, later
    ''' positions stay valid.
    ''' </summary>
    Function ReplaceCommaToDotInNumbers(ByVal sLineWithNumbers As String, _
                                       Optional ByRef bWas_out As Boolean = False) As String
        On Error Resume Next
        bWas_out = False

        Dim iPos As Integer
        Dim sAfter As String

        Dim sChange As String
        sChange = sLineWithNumbers
        Do
            iPos = GetPatternIn(sChange, "#,#", True, iPos + 1)
            If iPos > 0 Then
                sAfter = Left(sChange, iPos)
                sChange = sAfter & "." & Mid(sChange, iPos + 2)
                bWas_out = True
            Else
                Exit Do
            End If
        Loop
        ReplaceCommaToDotInNumbers = sChange
    End Function

    ''' <summary>
    ''' Same loop for "#.#", rewriting each dot between digits to a comma, so "1.5" becomes "1,5".
    ''' </summary>
    Function ReplaceDotToCommaInNumbers(ByVal sLineWithNumbers As String, _
                                       Optional ByRef bWas_out As Boolean = False) As String
        On Error Resume Next
        bWas_out = False

        Dim iPos As Integer
        Dim sAfter As String

        Dim sChange As String
        sChange = sLineWithNumbers
        Do
            iPos = GetPatternIn(sChange, "#.#", True, iPos + 1)
            If iPos > 0 Then
                sAfter = Left(sChange, iPos)
                sChange = sAfter & "," & Mid(sChange, iPos + 2)
                bWas_out = True
            Else
                Exit Do
            End If
        Loop
        ReplaceDotToCommaInNumbers = sChange
    End Function
End Module
