''' <summary>
''' Turns a field or bookmark name that ends in an underscore and a suffix, such as `_SPELLMONEY` or
''' `_DATESHORT`, into formatted text. RecognizeStandardEnding and ParseEnding split the name into
''' its base and a suffix. ProcessEndings then turns a value into text according to that suffix:
''' amounts or quantities spelled in Russian or English words with the right currency or unit form,
''' spelled dates, date and time formats, initials, or a substring. SpellNumber pads the integer
''' part to twelve digits and builds four three-digit groups through DoParse, with Declension
''' choosing each plural form. The module keeps no mutable state; only the constants below are
''' shared.
''' </summary>
Public Module MSpell
''' <summary>
''' Pipe-separated list of every suffix the module knows. RecognizeStandardEnding searches it as a
''' whole entry, and ParseEnding walks it in this order, taking the first entry that ends the
''' bookmark.
''' </summary>
Public Const g_sEndingsLine As String = "ПРОПИСЬЮ|SPELL|SPELLMONEY|SPELLMONEYINT|SPELLMONEYDEC|SPELLNUMBER|SPELLNUMBERINT|SPELLSQUAREMETER|SPELLSQUAREMETERS|SPELLCUBICMETER|" &
        "SPELLCUBICALMETER|SPELLCUBICMETERS|SPELLCUBICALMETERS|SPELLDATE|SPELLDATEFULL|SPELLDATESHORT|SPELLMETER|SPELLMETERS|SPELLGRAMM|SPELLGRAMMS|SPELLKILOGRAMM|SPELLKILOGRAMMS|" &
        "SPELLTON|SPELLTONS|SPELLDAYS|SPELLWORKDAYS|" &
        "DATEFULL|DATELONG|DATESHORT|TIMELONG|TIMESHORT|DATETIME|TIME|DATEDAY|DAY|DATEMONTH|MONTH|DATEMONTHSHORT|MONTHSHORT|DATEYEAR|YEAR|" &
        "COUNT|INITIALS|INITIALS2|INITIALS3|LCASE|UCASE|" &
        "SPELLENG|SPELLNUMBERENG|SPELLDATEENG|MONTHENG|DATEMONTHENG|SPELLMETERENG|SPELLMETERSENG|SPELLSQUAREMETERENG|SPELLSQUAREMETERSENG|DATEFULLENG|DATEDAYENG|DATEMONTHENG|DATEYEARENG|" &
        "SPELLUAH|SPELLNUMBERUAH|SPELLDATEUAH|MONTHUAH|DATEMONTHUAH|SPELLMETERUAH|SPELLMETERSUAH|SPELLSQUAREMETERUAH|SPELLSQUAREMETERSUAH|DATEFULLUAH|DATEDAYUAH|DATEMONTHUAH|DATEYEARUAH|" &
        "CODE128|EAN13|CODE39|QRCODE|NOFORMAT|INT"

''' <summary>
''' Nominative Russian month names, indexed by month minus one. DATEFULL also uses them to detect a
''' Russian long date.
''' </summary>
Public Const g_sMonthsRu As String = "Январь,Февраль,Март,Апрель,Май,Июнь,Июль,Август,Сентябрь,Октябрь,Ноябрь,Декабрь"
''' <summary>
''' English month names, indexed by month minus one, for the ENG and UAH date and month variants.
''' </summary>
Public Const g_sMonthsEn As String = "January,February,March,April,May,June,July,August,September,October,November,December"

''' <summary>
''' Returns the canonical suffix of a name, or "" when the name has none. Aliases collapse to one
''' form, so `Area_SpellSquareMeters` gives SPELLSQUAREMETER and `Vol_SpellCubicalMeters` gives
''' SPELLCUBICMETER. Known endings and the LEFT, RIGHT, MID and LETTERSOVER patterns come back
''' unchanged in upper case.
''' </summary>
Public Function RecognizeStandardEnding(ByVal sFieldWithEnding As String, Optional ByVal bUnderscoreBefore As Boolean = True) As String
    ' With Resume Next any runtime error moves on to the next statement, so the caller gets
    ' whatever result was last assigned, at worst "".
    On Error Resume Next

    If sFieldWithEnding = "" Then
        Return ""
    End If

    Dim sEnding As String
    Dim iUnderscoreAt As Integer

    RecognizeStandardEnding = ""
    Dim sWithoutEnding As String

    ' Only the text after the last underscore counts, so `A_B_SPELL` yields SPELL. A name with no
    ' underscore returns "" at once.
    iUnderscoreAt = InStrRev(sFieldWithEnding, "_")
    If iUnderscoreAt > 0 Then
        sWithoutEnding = UCase(Left(sFieldWithEnding, iUnderscoreAt - 1))
        sEnding = UCase(Mid(sFieldWithEnding, iUnderscoreAt + 1))
    Else
        Return ""
    End If

    Select Case sEnding
        Case "SPELL", "ПРОПИСЬЮ"
            RecognizeStandardEnding = sEnding
        Case "SPELLMONEY"
            RecognizeStandardEnding = sEnding
        Case "SPELLMONEYINT"
            RecognizeStandardEnding = sEnding
        Case "SPELLMONEYDEC"
            RecognizeStandardEnding = sEnding
        Case "SPELLNUMBER"
            RecognizeStandardEnding = sEnding
        Case "SPELLNUMBERINT"
            RecognizeStandardEnding = sEnding
        Case "SPELLMETER", "SPELLMETERS"
            RecognizeStandardEnding = "SPELLMETER"
        Case "SPELLSQUAREMETER", "SPELLSQUAREMETERS"
            RecognizeStandardEnding = "SPELLSQUAREMETER"
        Case "SPELLCUBICMETER", "SPELLCUBICALMETER", "SPELLCUBICMETERS", "SPELLCUBICALMETERS"
            RecognizeStandardEnding = "SPELLCUBICMETER"
        Case "SPELLDATE", "SPELLDATEFULL"
            RecognizeStandardEnding = "SPELLDATE"
        Case "SPELLDATESHORT"
            RecognizeStandardEnding = "SPELLDATESHORT"
        Case "DATEFULL"
            RecognizeStandardEnding = sEnding
        Case "DATELONG"
            RecognizeStandardEnding = sEnding
        Case "DATESHORT"
            RecognizeStandardEnding = sEnding
        Case "TIMEFULL", "TIMELONG"
            RecognizeStandardEnding = sEnding
        Case "TIMESHORT"
            RecognizeStandardEnding = sEnding
        Case "DATETIME"
            RecognizeStandardEnding = sEnding
        Case "TIME"
            RecognizeStandardEnding = sEnding
        Case "DATEDAY", "DAY"
            RecognizeStandardEnding = sEnding
        Case "DATEYEAR", "YEAR"
            RecognizeStandardEnding = sEnding
        Case "DATEMONTH", "MONTH"
            RecognizeStandardEnding = sEnding
        Case "DATEMONTHSHORT", "MONTHSHORT"
            RecognizeStandardEnding = sEnding
        Case "INITIALS"
            RecognizeStandardEnding = sEnding
        Case "INITIALS2"
            RecognizeStandardEnding = sEnding
        Case "INITIALS3"
            RecognizeStandardEnding = sEnding
        Case "LCASE"
            RecognizeStandardEnding = sEnding
        Case "UCASE"
            RecognizeStandardEnding = sEnding
        Case Else
            ' In Like, `#` is one digit and `*` any run. LEFT3 or MID2AND4 match, but a bare LEFT
            ' does not. LETTERSOVER must be followed by exactly one digit and nothing else.
            If sEnding Like "LEFT#*" Then
                RecognizeStandardEnding = sEnding
            ElseIf sEnding Like "RIGHT#*" Then
                RecognizeStandardEnding = sEnding
            ElseIf sEnding Like "MID#*" Then
                RecognizeStandardEnding = sEnding
            ElseIf sEnding Like "LETTERSOVER#" Then
                RecognizeStandardEnding = sEnding
            ElseIf sEnding = "LETTERS" Then
                RecognizeStandardEnding = sEnding
            Else
                Select Case sEnding
                    Case "FOOTER"
                        RecognizeStandardEnding = sEnding
                    Case "EAN13"
                        RecognizeStandardEnding = sEnding
                    Case "CODE128"
                        RecognizeStandardEnding = sEnding
                    Case "CODE39"
                        RecognizeStandardEnding = sEnding
                    Case Else
                        ' Wrapping both sides in pipes makes only a whole list entry match. MONEY
                        ' is not found inside SPELLMONEY, while SPELLENG, SPELLNUMBERUAH or
                        ' NOFORMAT are returned as they stand.
                        If InStr(1, "|" & g_sEndingsLine & "|", "|" & sEnding & "|") > 0 Then RecognizeStandardEnding = sEnding
                End Select
            End If
    End Select

End Function

''' <summary>
''' Thin wrapper that returns the canonical suffix from RecognizeStandardEnding, or "" when there is
''' none.
''' </summary>
Public Function GetStandardEnding(ByVal sFieldWithEnding As String) As String
    On Error Resume Next

    Dim sEndingStandard As String

    sEndingStandard = RecognizeStandardEnding(sFieldWithEnding)

    Return sEndingStandard

End Function

''' <summary>
''' True when the name carries a recognised suffix; sEnding_out receives the canonical form, for
''' example SPELLMETER for `Len_SPELLMETERS`.
''' </summary>
Public Function HasStandardEnding(ByVal sFieldWithEnding As String, Optional ByRef sEnding_out As String = "") As Boolean
    On Error Resume Next

    sEnding_out = ""
    sEnding_out = RecognizeStandardEnding(sFieldWithEnding)

    Return sEnding_out > ""

End Function

''' <summary>
''' Returns the name without its recognised suffix and the underscore before it. A name whose suffix
''' is not recognised comes back unchanged.
''' </summary>
Public Function RemoveStandardEnding(ByVal sFieldWithEnding As String, Optional ByRef sEnding_out As String = "") As String
    On Error Resume Next

    sEnding_out = ""

    Dim sFieldWithoutEnding As String

    sFieldWithoutEnding = sFieldWithEnding

    sEnding_out = RecognizeStandardEnding(sFieldWithEnding)

    If sEnding_out > "" Then
        ' The raw text after the last underscore is removed, not sEnding_out, because an alias
        ' such as SPELLMETERS canonicalises to SPELLMETER, which would not match the end of the
        ' name. The second call then drops the underscore left behind.
        sFieldWithoutEnding = RemoveEndSubstr(sFieldWithoutEnding, Mid(sFieldWithEnding, InStrRev(sFieldWithEnding, "_") + 1), False, True)
        sFieldWithoutEnding = RemoveEndSubstr(sFieldWithoutEnding, "_", False, True)
    End If

    Return sFieldWithoutEnding

End Function

''' <summary>
''' Splits a bookmark into base name, suffix and footer flag. The return value reports only a match
''' from g_sEndingsLine. LEFT, RIGHT, LETTERS or a bare FOOTER fill the outputs but leave the return
''' False.
''' </summary>
Public Function ParseEnding(ByVal sBookmark As String, ByRef sWithoutEnding_out As String, ByRef sEnding_out As String, ByRef bFooterText_out As Boolean) As Boolean

    Dim bFieldWithEnding As Boolean
    Dim asEndings() As String
    Dim iEnding As Integer
    Dim sEnding As String

    sEnding_out = ""
    bFooterText_out = False

    Dim iStartLetters As Integer
    Dim sSample As String

    sSample = sBookmark

    ' Excluded outright because the list's TIME entry would otherwise match its `_TIME` end and
    ' split the name.
    If sBookmark = "DATE_AND_TIME" Then
        Return False
    End If

    asEndings = Split(g_sEndingsLine, "|")

    For iEnding = 0 To UBound(asEndings)
        sEnding = asEndings(iEnding)
        If sEnding > "" Then
            ' Each pattern is anchored to the end of the bookmark with an underscore before the
            ' entry. `X_DATEMONTH` therefore matches DATEMONTH but not MONTH, since MONTH would
            ' need `_MONTH` at the end.
            If LikesAny(sSample, False, "*_" & sEnding) Then
                sEnding_out = AfterSubstrRev(sSample, "_" & sEnding, False, False, True, -1, 0)
                sWithoutEnding_out = BeforeSubstr(sSample, sEnding_out, False, 1, True, True, False, 0)

                ' A footer marker may sit between base and suffix, as in `SUM_FOOTER_SPELL`. It is
                ' stripped from the base and reported through bFooterText_out.
                If LikesAny(sWithoutEnding_out, False, "*_FOOTER") Then
                    bFooterText_out = True
                    sWithoutEnding_out = RemoveEndSubstr(sWithoutEnding_out, "_FOOTER", False, True)
                End If

                bFieldWithEnding = True
                Exit For
            End If
        End If
    Next

    ' Covers a bookmark that ends in `_FOOTER` with no list suffix, for example `NAME_FOOTER`.
    If bFooterText_out = False Then
        If LikesAny(sBookmark, False, "*_FOOTER") Then
            sWithoutEnding_out = RemoveEndSubstr(sBookmark, "_FOOTER", False, True)
            bFooterText_out = True
        End If
    End If

    ' LEFT and RIGHT are not in g_sEndingsLine, so they are detected here. The base then becomes
    ' the text before the last `_LEFT` or `_RIGHT`, overriding anything set by the loop.
    If Likes(sBookmark, "*_LEFT#*", False) Then
        sEnding_out = AfterSubstrRev(sSample, "LEFT", False, False, True, -1, 0)
        sWithoutEnding_out = BeforeSubstrRev(sBookmark, "_LEFT", False, False)
    ElseIf Likes(sBookmark, "*_RIGHT#*", False) Then
        sEnding_out = AfterSubstrRev(sSample, "RIGHT", False, False, True, -1, 0)
        sWithoutEnding_out = BeforeSubstrRev(sBookmark, "_RIGHT", False, False)
    ElseIf Likes(sBookmark, "*_MID#*", False) Then
        Debug.Assert(True)
    Else
        If Likes(sBookmark, "*_LCASE", False) Then

        ElseIf Likes(sBookmark, "*_UCASE", False) Then
            Debug.Assert(True)
        End If
    End If

    ' The first `_LETTERS` wins. For `NAME_LETTERSOVER5` the position of its underscore gives the
    ' suffix LETTERSOVER5 (from one past it) and the base NAME (up to it).
    iStartLetters = InStr(1, sBookmark, "_LETTERS")
    If iStartLetters > 0 Then
        sEnding_out = Mid(sBookmark, iStartLetters + 1)
        sWithoutEnding_out = Left(sBookmark, iStartLetters - 1)
    End If

    ' Upper-cased so later comparisons in ProcessEndings, which are all against upper-case
    ' literals, match whatever case the bookmark used.
    sEnding_out = UCase(sEnding_out)

    ParseEnding = bFieldWithEnding

End Function

' ========================== Spells numbers with rubs & kops
Private Function SpellNumber(sAmount As String, _
    Optional ByVal bShowZeroKopecks As Boolean = True, Optional ByVal bShowCurrency As Boolean = True, _
    Optional ByVal sCurrencyLevel1 As String = "", Optional ByVal sCurrencyLevel2 As String = "", Optional ByVal sSpellMale As String = "", Optional ByVal sSpellFemale As String = "", _
    Optional ByVal sSpellNumerals As String = "", Optional ByVal sSpellTens As String = "", Optional ByVal sSpellHundreds As String = "", _
    Optional ByVal sSpellThousands As String = "", Optional ByVal sSpellMillions As String = "", Optional ByVal sSpellBillions As String = "", _
    Optional ByVal bDotAtEnd As Boolean = True) As String

    On Error Resume Next

    ' Text that already reads as rubles and kopecks is returned untouched, so spelling an already
    ' spelled value does not garble it.
    If sAmount Like "*руб*коп*" Then
        SpellNumber = sAmount
        Exit Function
    End If

    Dim abytChar(14) As Byte
    Dim asCurrencyLevel1() As String
    Dim asCurrencyLevel2() As String
    Dim asSpellBillions() As String
    Dim asSpellMillions() As String
    Dim asSpellThousands() As String
    Dim sIntegralCurrency As String
    Dim iCharPos As Integer
    Dim iDeclension As Integer
    Dim sRub As String
    Dim sFract As String
    Dim s3_Num_1_2 As String
    Dim s6_Num_4_5 As String
    Dim s9_Num_7_8 As String
    Dim iPos As Integer
    Dim sDecimalSeparator As String
    Dim sLastChar As String

    ' Each list is comma-separated and indexed by the form number Declension returns: 0 for one, 1
    ' for two to four, 2 for the rest. An optional fourth entry, index 3, is used by the currency
    ' word.
    asCurrencyLevel1 = Split(sCurrencyLevel1, ",")
    asCurrencyLevel2 = Split(sCurrencyLevel2, ",")
    asSpellBillions = Split(sSpellBillions, ",")
    asSpellMillions = Split(sSpellMillions, ",")
    asSpellThousands = Split(sSpellThousands, ",")

    ' The fraction is the text after the last sDecimalSeparator, and iPos is where that separator
    ' sits. When no separator is found, iPos stays 0 and the fraction becomes 00 below.
    sAmount = MyCDbl(sAmount, sDecimalSeparator)
    sFract = AfterSubstrRev(sAmount, sDecimalSeparator, False, False, False, -1, iPos)
    ' More than two fractional digits are rounded away and the amount is split again: 7.129
    ' becomes 7.13 and fraction 13, while 7.999 rounds to 8, has no separator and gets 00. A
    ' single digit is padded, so 12.3 gives 30.
    If Len(sFract) > 2 Then
        sAmount = Math.Round(MyCDbl(sAmount, ""), 2)
        sFract = AfterSubstrRev(sAmount, sDecimalSeparator, False, False, False, -1, iPos)
        If sFract = "" Then
            sFract = "00"
        End If
    ElseIf Len(sFract) = 1 Then
        sFract = sFract & "0"
    Else
        If sFract = "" Then
            sFract = "00"
        End If
    End If
    If iPos > 0 Then
        sAmount = Left(sAmount, iPos - 1)
    Else
        sFract = "00"
    End If
    ' The check runs on the integer part only, after the fraction has been cut off. A negative
    ' amount or one over twelve digits returns the error text in place of words.
    If (Val(sAmount) < 0) Or (Val(sAmount) > 999999999999.99) Then
        SpellNumber = "Cумма выходит за границы допустимого диапазона (0-999999999999.99)."
        Exit Function
    End If
    ' Left-padding to twelve digits puts each group at a fixed position: 1234 becomes
    ' 000000001234, so billions are digits 1-3, millions 4-6, thousands 7-9 and units 10-12.
    sAmount = Right("000000000000" & sAmount, 12)

    ' abytChar holds one digit per slot. Slots 1-12 are the integer part and 13-14 the two
    ' fraction digits; slot 0 is unused.
    For iCharPos = 1 To 12
        abytChar(iCharPos) = Val(Mid(sAmount, iCharPos, 1))
    Next iCharPos

    For iCharPos = 13 To 14
        abytChar(iCharPos) = Val(Mid(sFract, iCharPos - 12, 1))
    Next iCharPos

    ' Shifts 0, 3, 6 and 9 select the billion, million, thousand and unit groups. A group that is
    ' all zeros spells as "" and gets no scale word, so 1000005 yields only the million and unit
    ' parts.
    sRub = DoParse(0, abytChar, sAmount, sSpellMale, sSpellFemale, sSpellNumerals, sSpellTens, sSpellHundreds)
    If sRub > "" Then sRub = sRub & " " & asSpellBillions(Declension(0, abytChar))

    s3_Num_1_2 = DoParse(3, abytChar, sAmount, sSpellMale, sSpellFemale, sSpellNumerals, sSpellTens, sSpellHundreds)
    If s3_Num_1_2 > "" Then s3_Num_1_2 = s3_Num_1_2 & " " & asSpellMillions(Declension(3, abytChar))
    s6_Num_4_5 = DoParse(6, abytChar, sAmount, sSpellMale, sSpellFemale, sSpellNumerals, sSpellTens, sSpellHundreds)
    If s6_Num_4_5 > "" Then s6_Num_4_5 = s6_Num_4_5 & " " & asSpellThousands(Declension(6, abytChar))
    s9_Num_7_8 = DoParse(9, abytChar, sAmount, sSpellMale, sSpellFemale, sSpellNumerals, sSpellTens, sSpellHundreds)

    ' Joining with spaces and trimming collapses the gaps left by empty groups.
    SpellNumber = Trim(sRub & " " & s3_Num_1_2 & " " & s6_Num_4_5 & " " & s9_Num_7_8)
    ' With no integer currency but a fraction currency, which is the SPELLMONEYDEC call, the
    ' "Ноль" substitution is skipped. A zero integer part then leaves only the fraction text.
    If sCurrencyLevel1 = "" And sCurrencyLevel2 > "" Then
        Debug.Assert(True)
    ElseIf SpellNumber = "" Then
        SpellNumber = "Ноль"
    End If
    SpellNumber = FirstCharToCapital(Trim(SpellNumber))

    ' The currency word follows the unit group. For 1234 the last digit 4 gives form 1, "рубля".
    ' For 21 with the four-form English list, form 0 is raised to 3, "dollars", while 1 keeps
    ' "dollar".
    If bShowCurrency = True And sCurrencyLevel1 > "" Then
        iDeclension = Declension(9, abytChar)
        ' A fourth form, when the list has one, is used for amounts ending in 1 other than 1.
        If iDeclension = 0 And Val(sAmount) <> 1 And UBound(asCurrencyLevel1) >= 3 Then iDeclension = 3
        If UBound(asCurrencyLevel1) >= iDeclension Then
            sIntegralCurrency = asCurrencyLevel1(iDeclension)
        Else
            sIntegralCurrency = asCurrencyLevel1(0)
        End If
        SpellNumber = Trim(SpellNumber & " " & sIntegralCurrency)
    End If

    ' The fraction stays as digits, not words. Its word form follows the last digit: 1 takes the
    ' first form (or the fourth, when given, for other than 1), 2-4 the second, anything else, and
    ' 11-19, the third.
    If bShowZeroKopecks = True Then
        ' Worked cases: 50 ends in 0 and takes form 2, "50 копеек"; 12 matches `1#` and takes form
        ' 2; 03 takes form 1. The fraction is appended as digits, so 1234.5 ends as "рубля 50
        ' копеек".
        If sFract = "0" Or sFract = "00" Or sFract Like "1#" Then
            sFract = sFract & " " & asCurrencyLevel2(2)
        Else
            sLastChar = Right(sFract, 1)
            Select Case sLastChar
                Case "1"
                    sFract = sFract & " " & asCurrencyLevel2(IIf(Val(sFract) <> 1 And UBound(asCurrencyLevel2) >= 3, 3, 0))
                Case "2", "3", "4"
                    sFract = sFract & " " & asCurrencyLevel2(1)
                Case Else
                    sFract = sFract & " " & asCurrencyLevel2(2)
            End Select
        End If
        SpellNumber = Trim(SpellNumber & " " & sFract)
    End If

    ' The units group is always masculine, so the feminine hryvnia needs these corrections after
    ' the text is built.
    SpellNumber = Replace(SpellNumber, "два гривны", "две гривны", 1, -1, CompareMethod.Text)
    SpellNumber = FirstCharToCapital(Replace(SpellNumber, "один гривня", "одна гривня", 1, -1, CompareMethod.Text))

End Function


'-----------------------------------------------
' Spells a date in Russian words
Public Function SpellDate(dtDate As Date, Optional bShortDate As Boolean = False) As String

    Dim asCharsRus() As String
    Dim asMonth() As String
    Dim iDayOfMonth_1_2 As Integer
    Dim iMonth_Num As Integer
    Dim iYear_1_4 As Integer
    Dim iYear_1 As Integer
    Dim iYear_2 As Integer
    Dim iYear_3 As Integer
    Dim iYear_4 As Integer
    Dim asYear_3() As String
    Dim sSpelledDate As String
    Dim sAbsDate As String

    sSpelledDate = ""
    ' The substring positions read AbsDateFormat's result as year in characters 1-4, month in 6-7
    ' and day in 9-10.
    sAbsDate = AbsDateFormat(dtDate, "", False, True, False)

    iDayOfMonth_1_2 = Val(Mid(sAbsDate, 9, 2))
    iMonth_Num = Val(Mid(sAbsDate, 6, 2))
    iYear_1_4 = Val(Left(sAbsDate, 4))

    ' The leading comma leaves index 0 empty, so a day number indexes its ordinal directly, from 1
    ' "первое" to 20 "двадцатое".
    asCharsRus = Split(",первое,второе,третье,четвертое,пятое,шестое,седьмое,восьмое,девятое,десятое,одиннадцатое,двенадцатое," & _
                       "тринадцатое,четырнадцатое,пятнадцатое,шестнадцатое,семнадцатое,восемнадцатое,девятнадцатое,двадцатое,тридцатое", ",")

    ' Genitive month names, with an empty index 0 so month 3 maps straight to "марта".
    asMonth = Split(",января,февраля,марта,апреля,мая,июня,июля,августа,сентября,октября,ноября,декабря", ",")

    ' Short form keeps digits: 5 March 2024 gives "5 марта 2024 года".
    If bShortDate Then
        SpellDate = iDayOfMonth_1_2 & " " & asMonth(iMonth_Num) & " " & iYear_1_4 & " года"
    Else
        ' Days 21-29 reuse the first nine ordinals: 25 Mod 20 is 5, giving "двадцать пятое". 31 is
        ' "тридцать первое".
        If iDayOfMonth_1_2 <= 20 Then
            sSpelledDate = asCharsRus(iDayOfMonth_1_2)
        ElseIf iDayOfMonth_1_2 >= 21 And iDayOfMonth_1_2 <= 29 Then
            sSpelledDate = "двадцать " & asCharsRus(iDayOfMonth_1_2 Mod 20)
        ElseIf iDayOfMonth_1_2 = 30 Then
            sSpelledDate = "тридцатое"
        ElseIf iDayOfMonth_1_2 = 31 Then
            sSpelledDate = "тридцать " & asCharsRus(1)
        End If

        ' The year integer is converted to text implicitly, and each digit is taken back as an
        ' integer for Choose, which is 1-based.
        iYear_1 = Left(iYear_1_4, 1)
        iYear_2 = Mid(iYear_1_4, 2, 1)
        iYear_3 = Mid(iYear_1_4, 3, 1)
        iYear_4 = Mid(iYear_1_4, 4, 1)

        ' Round thousands and round hundreds take a single ordinal word: 2000 gives
        ' "двухтысячного" and 1900 gives "тысяча девятисотого". All other years spell thousands
        ' and hundreds as cardinals and make only the last part ordinal.
        If iYear_1_4 Like "[1-9]000" Then
            SpellDate = Choose(iYear_1, "тысячного", "двухтысячного", "трехтысячного", "четырехтысячного", "пятитысячного", "шеститысячного", "семитысячного", "восьмитысячного", "девятитысячного")
        ElseIf iYear_1_4 Like "[1-9][1-9]00" Then
            SpellDate = Choose(iYear_1, "тысяча", "две тысячи", "три тысячи", "четыре тысячи", "пять тысяч", "шесть тысяч", "семь тысяч", "восемь тысяч", "девять тысяч") & " " & _
                Choose(iYear_2, "сотого", "двухсотого", "трехсотого", "четырехсотого", "пятисотого", "шестисотого", "семисотого", "восьмисотого", "девятисотого")
        Else
            SpellDate = Choose(iYear_1, "тысяча", "две тысячи", "три тысячи", "четыре тысячи", "пять тысяч", "шесть тысяч", "семь тысяч", "восемь тысяч", "девять тысяч")
            If iYear_2 <> "0" Then
                SpellDate = SpellDate & " " & Choose(iYear_2, "сто", "двести", "триста", "четыреста", "пятьсот", "шестьсот", "семьсот", "восемьсот", "девятьсот")
            End If
            ' The order of tests matters: 10, 20 and so on hit `#0` first, 01-19 use the ordinal
            ' table by value, and 21-99 combine a tens word with a unit ordinal. 2024 becomes "две
            ' тысячи двадцать четвертого" and 2005 becomes "две тысячи пятого".
            If Mid(iYear_1_4, 3, 2) Like "#0" Then
                SpellDate = SpellDate & " " & Choose(iYear_3, "десятого", "двадцатого", "тридцатого", "сорокового", "пятидесятого", "шестидесятого", "семидесятого", "восьмидесятого", "девяностого")
            ElseIf Mid(iYear_1_4, 3, 2) Like "[10]#" Then
                asYear_3 = Split(",первого,второго,третьего,четвертого,пятого,шестого,седьмого,восьмого,девятого,десятого,одиннадцатого,двенадцатого,тринадцатого,четырнадцатого,пятнадцатого,шестнадцатого,семнадцатого,восемнадцатого,девятнадцатого", ",")
                SpellDate = SpellDate & " " & asYear_3(Val(Mid(iYear_1_4, 3, 2)))
            ElseIf Mid(iYear_1_4, 3, 2) Like "[2-9]#" Then
                SpellDate = SpellDate & " " & Choose(iYear_3 - 1, "двадцать", "тридцать", "сорок", "пятьдесят", "шестьдесят", "семьдесят", "восемьдесят", "девяносто") & " " & Choose(iYear_4, "первого", "второго", "третьего", "четвертого", "пятого", "шестого", "седьмого", "восьмого", "девятого")
            End If
        End If

        ' Full form example: 5 March 2024 gives "Пятое марта две тысячи двадцать четвертого года"
        ' after capitalisation.
        SpellDate = sSpelledDate & " " & asMonth(iMonth_Num) & " " & SpellDate & " года"
    End If

    SpellDate = FirstCharToCapital(SpellDate)

End Function

' ========================= Decimal To Spell numbers
Private Function DoParse(ByVal lShift As Integer, ByVal a_bytChar() As Byte, ByVal sNumber As String, _
            ByVal sSpellMale As String, ByVal sSpellFemale As String, _
            ByVal sSpellNumerals As String, ByVal sSpellTens As String, ByVal sSpellHundreds As String) As String

    Dim sHMoreThan1000 As String
    Dim asSpellNumerals() As String
    Dim asSpellFemale() As String
    Dim asSpellMale() As String
    Dim asSpellTens() As String
    Dim asSpellHundreds() As String
    Dim sDigital As String = ""
    Dim sChars As String

    ' A leading comma makes index equal the digit for units, tens and hundreds. The teens list has
    ' none, so index 0 is ten and index d is 1d: digit 3 in the tens-1 case gives thirteen.
    asSpellMale = Split("," & sSpellMale, ",")
    asSpellFemale = Split("," & sSpellFemale, ",")
    asSpellNumerals = Split(sSpellNumerals, ",")
    asSpellTens = Split("," & sSpellTens, ",")
    asSpellHundreds = Split("," & sSpellHundreds, ",")

    ' A zero group returns "", which the caller uses to omit the scale word.
    If Val(Mid(sNumber, 1 + lShift, 3)) <> 0 Then
        sHMoreThan1000 = asSpellHundreds(a_bytChar(1 + lShift))

        ' With a tens digit of 1 the unit digit picks a teen word, so "011" becomes eleven and not
        ' "ten one".
        If a_bytChar(2 + lShift) = 1 Then    ' 1X...1XX
            sChars = asSpellNumerals(a_bytChar(3 + lShift))   ' 10...19
        Else
            ' Shift 6 is the thousands group, spelled from the feminine list, so 1000 reads "одна
            ' тысяча" and 2000 "две тысячи". Every other group uses the masculine list.
            If lShift = 6 Then
                sChars = asSpellTens(a_bytChar(2 + lShift)) & " " & asSpellFemale(a_bytChar(3 + lShift)) ' 10,20,30...90
            Else
                sChars = asSpellTens(a_bytChar(2 + lShift)) & " " & asSpellMale(a_bytChar(3 + lShift)) ' 10,20,30...90
            End If
        End If

        ' Empty hundreds or tens leave stray spaces that the trims remove: group "004" yields just
        ' "четыре".
        sDigital = Trim(sHMoreThan1000) & " " & Trim(sChars)
    End If

    DoParse = Trim(sDigital)

End Function

' ========================= Return ending by number
Private Function Declension(ByVal lShift As Integer, ByVal a_bytChar() As Byte) As Integer

    ' Returns the form index for a group from its last two digits. A tens digit of 1 gives 2
    ' (11-19 take the plural of many). Otherwise a unit digit of 1 gives 0, 2-4 give 1, and 0 or
    ' 5-9 give 2. For example, 21 gives 0, 113 gives 2, and 44 gives 1.
    If a_bytChar(2 + lShift) = 1 Then
        Declension = 2
    Else
        Select Case a_bytChar(3 + lShift)
            Case 1
                Declension = 0
            Case 2, 3, 4
                Declension = 1
            Case Else
                Declension = 2
        End Select
    End If

End Function

''' <summary>
''' Formats a value by a suffix such as SPELLMONEY, DATEFULLENG or MID2AND3. A trailing language or
''' currency code is peeled off first to choose word lists and currency forms; the rest selects the
''' conversion. An empty suffix returns the value as is, and a null database value returns "".
''' </summary>
Public Function ProcessEndings(vAmountOrOther As Object, Optional sEndingType As String = "") As String
    On Error Resume Next

    Dim sAmount As String
    Dim sEnding As String
    Dim sIntegralCurrency As String
    Dim sFractCurrency As String
    Dim sCurrencyLevel1 As String
    Dim sCurrencyLevel2 As String
    Dim sSpellMale As String
    Dim sSpellFemale As String
    Dim sSpellNumerals As String
    Dim sSpellThousands As String
    Dim sSpellMillions As String
    Dim sSpellBillions As String
    Dim iDay As Integer
    Dim iMonth As Integer
    Dim iYear As Integer
    Dim iLen As Integer
    Dim iPos As Integer
    Dim sCurrencyLang As String
    Dim asInitials() As String
    Dim iElement As Integer
    Dim sInitial As String
    Dim sSurname As String
    Dim sSurnameAndInitials As String

    ProcessEndings = ""

    ' A DBNull field yields "" before any conversion is tried.
    If IsDBNull(vAmountOrOther) Then
        Exit Function
    End If

    sCurrencyLang = ""
    sAmount = vAmountOrOther

    ' No suffix means no formatting: the value is returned as given.
    If Trim(sEndingType) = "" Then
        Return vAmountOrOther
    End If


    sEnding = UCase(RemoveStartSubstr(sEndingType, "_", False, False))

    ' These locals are passed by position, so their names do not match SpellNumber's parameters.
    ' sCurrencyLevel1 fills the masculine units slot, sCurrencyLevel2 the feminine units,
    ' sSpellMale the teens, sSpellFemale the tens and sSpellNumerals the hundreds.
    sCurrencyLevel1 = "один,два,три,четыре,пять,шесть,семь,восемь,девять"
    sCurrencyLevel2 = "одна,две,три,четыре,пять,шесть,семь,восемь,девять"
    sSpellMale = "десять,одиннадцать,двенадцать,тринадцать,четырнадцать,пятнадцать,шестнадцать,семнадцать,восемнадцать,девятнадцать"
    sSpellFemale = "десять,двадцать,тридцать,сорок,пятьдесят,шестьдесят,семьдесят,восемьдесят,девяносто"
    sSpellNumerals = "сто,двести,триста,четыреста,пятьсот,шестьсот,семьсот,восемьсот,девятьсот"
    sSpellThousands = "тысяча,тысячи,тысяч"
    sSpellMillions = "миллион,миллиона,миллионов"
    sSpellBillions = "миллиард,миллиарда,миллиардов"

    ' An ENG ending swaps in English word lists and four-form dollar and cent lists, then drops
    ' the code so, for example, SPELLENG proceeds as SPELL. Identical plural forms make
    ' Declension's choice irrelevant for the scale words.
    If Right(sEnding, 3) = "ENG" Then

        sIntegralCurrency = "dollar,dollars,dollars,dollars"
        sFractCurrency = "cent,cents,cents,cents"
        sCurrencyLevel1 = "one,two,three,four,five,six,seven,eight,nine"
        sCurrencyLevel2 = "one,two,three,four,five,six,seven,eight,nine"
        sSpellMale = "ten,eleven,twelve,thirteen,fourteen,fifteen,sixteen,seventeen,eighteen,nineteen"
        sSpellFemale = "ten,twenty,thirty,forty,fifty,sixty,seventy,eighty,ninety"
        sSpellNumerals = "one hundred,two hundred,three hundred,four hundred,five hundred,six hundred,seven hundred,eight hundred,nine hundred"

        sSpellThousands = "thousand,thousand,thousand"
        sSpellMillions = "million,million,million"
        sSpellBillions = "billion,billion,billion"

        sEnding = RemoveRight(sEnding, 3)

        sCurrencyLang = "ENG"

    ElseIf Right(sEnding, 3) = "UAH" Then

        sIntegralCurrency = "гривня,гривны,гривень"
        sFractCurrency = "копейка,копейки,копеек"

        sEnding = RemoveRight(sEnding, 3)
        sCurrencyLang = "UAH"

    Else
        ' Other three-letter codes select a currency and are stripped. An ending with no known
        ' code falls to plain rubles and is left intact.
        Select Case Right(sEnding, 3)

            Case "BYR", "BYN"
                sIntegralCurrency = "белорусский рубль,белорусских рубля,белорусских рублей"
                sFractCurrency = "копейка,копейки,копеек"

                sEnding = RemoveRight(sEnding, 3)
                sCurrencyLang = Right(sEnding, 3)

            Case "USD"
                sIntegralCurrency = "доллар США,доллара США,долларов США"
                sFractCurrency = "цент,цента,центов"

                sEnding = RemoveRight(sEnding, 3)
                sCurrencyLang = "USD"

            Case "EUR"
                sIntegralCurrency = "евро,евро,евро"
                sFractCurrency = "евроцент,евроцента,евроцентов"

                sEnding = RemoveRight(sEnding, 3)
                sCurrencyLang = "EUR"

            Case "RUB", "RUR"
                sIntegralCurrency = "российский рубль,российских рубля,российских рублей"
                sFractCurrency = "копейка,копейки,копеек"

                sEnding = RemoveRight(sEnding, 3)
                sCurrencyLang = Right(sEnding, 3)

            Case Else
                sIntegralCurrency = "рубль,рубля,рублей"
                sFractCurrency = "копейка,копейки,копеек"

        End Select

    End If

    ' After the code is stripped, sEnding names the conversion; "" here comes from an ending that
    ' was only a language or currency code.
    Select Case sEnding

        Case "ПРОПИСЬЮ", "SPELL", ""
            ProcessEndings = SpellNumber(sAmount, True, True, sIntegralCurrency, sFractCurrency, _
                                         sCurrencyLevel1, sCurrencyLevel2, sSpellMale, sSpellFemale, sSpellNumerals, sSpellThousands, sSpellMillions, sSpellBillions, True)

        Case "SPELLMONEY"   ' Деньги
            ProcessEndings = SpellNumber(sAmount, True, True, sIntegralCurrency, sFractCurrency, _
                                         sCurrencyLevel1, sCurrencyLevel2, sSpellMale, sSpellFemale, sSpellNumerals, sSpellThousands, sSpellMillions, sSpellBillions, True)
            ' SPELLMONEY is the same text as SPELL but wrapped in parentheses, unless it came out
            ' empty.
            If ProcessEndings > "" Then
                ProcessEndings = "(" & ProcessEndings & ")"
            End If

        Case "SPELLMONEYINT"   ' (Деньги)
            ' Passing False for the fraction flag drops the kopecks, so 1234.56 reads only as the
            ' integer part with its currency word.
            ProcessEndings = SpellNumber(sAmount, False, True, sIntegralCurrency, "", _
                                         sCurrencyLevel1, sCurrencyLevel2, sSpellMale, sSpellFemale, sSpellNumerals, sSpellThousands, sSpellMillions, sSpellBillions, True)

        Case "SPELLMONEYDEC"
            ' The integer part is replaced with 0 and the fraction kept after normalising a dot to
            ' a comma. With no integer currency list, SpellNumber returns only the fraction:
            ' 1234.56 becomes "56 копеек".
            sAmount = "0," & AfterSubstrRev(Replace(sAmount, ".", ","), ",")
            ProcessEndings = SpellNumber(sAmount, True, True, "", sFractCurrency, _
                                         sCurrencyLevel1, sCurrencyLevel2, sSpellMale, sSpellFemale, sSpellNumerals, sSpellThousands, sSpellMillions, sSpellBillions, False)

        Case "SPELLNUMBER"   ' Число
            ' Both currency lists are placeholders and both flags are False, so only the words for
            ' the integer part are returned and any fraction is dropped.
            ProcessEndings = SpellNumber(sAmount, False, False, ",,", ",,", sCurrencyLevel1, sCurrencyLevel2, sSpellMale, sSpellFemale, sSpellNumerals, sSpellThousands, sSpellMillions, sSpellBillions, False)

        Case "SPELLNUMBERINT"   ' Число
            ' The value is cut at the first comma or dot before spelling, so 12.9 spells as
            ' twelve, not thirteen.
            ProcessEndings = SpellNumber(BeforeAnySubstr(sAmount, True, ",", "."), False, False, ",,", ",,", sCurrencyLevel1, sCurrencyLevel2, sSpellMale, sSpellFemale, sSpellNumerals, sSpellThousands, sSpellMillions, sSpellBillions, False)

        Case "SPELLDAY", "SPELLDAYS"
            ' Units reuse the currency slot for their noun, and the fraction is never shown
            ' because the fraction flag is False.
            ProcessEndings = SpellNumber(sAmount, False, True, "день,дня,дней", ",,", sCurrencyLevel1, sCurrencyLevel2, sSpellMale, sSpellFemale, sSpellNumerals, sSpellThousands, sSpellMillions, sSpellBillions, False)

        Case "SPELLWORKDAYS"
            ProcessEndings = SpellNumber(sAmount, False, True, "рабочий день,рабочих дня,рабочих дней", ",,", sCurrencyLevel1, sCurrencyLevel2, sSpellMale, sSpellFemale, sSpellNumerals, sSpellThousands, sSpellMillions, sSpellBillions, False)

        Case "SPELLMETER", "SPELLMETERS"
            ProcessEndings = SpellNumber(sAmount, False, True, "метр,метра,метров", ",,", sCurrencyLevel1, sCurrencyLevel2, sSpellMale, sSpellFemale, sSpellNumerals, sSpellThousands, sSpellMillions, sSpellBillions, False)

        Case "SPELLSQUAREMETER", "SPELLSQUAREMETERS"
            ProcessEndings = SpellNumber(sAmount, False, True, "квадратный метр,квадратных метра,квадратных метров", ",,", sCurrencyLevel1, sCurrencyLevel2, sSpellMale, sSpellFemale, sSpellNumerals, sSpellThousands, sSpellMillions, sSpellBillions, False)

        Case "SPELLCUBICMETER", "SPELLCUBICALMETER", "SPELLCUBICMETERS", "SPELLCUBICALMETERS"
            ProcessEndings = SpellNumber(sAmount, False, True, "кубический метр,кубических метра,кубических метров", ",,", sCurrencyLevel1, sCurrencyLevel2, sSpellMale, sSpellFemale, sSpellNumerals, sSpellThousands, sSpellMillions, sSpellBillions, False)

        Case "SPELLGRAMM", "SPELLGRAMMS"
            ProcessEndings = SpellNumber(sAmount, False, True, "грамм,грамма,граммов", ",,", sCurrencyLevel1, sCurrencyLevel2, sSpellMale, sSpellFemale, sSpellNumerals, sSpellThousands, sSpellMillions, sSpellBillions, False)

        Case "SPELLKILOGRAMM", "SPELLKILOGRAMMS"
            ProcessEndings = SpellNumber(sAmount, False, True, "килограмм,килограмма,килограммов", "грамм,грамма,граммов", sCurrencyLevel1, sCurrencyLevel2, sSpellMale, sSpellFemale, sSpellNumerals, sSpellThousands, sSpellMillions, sSpellBillions, False)

        Case "SPELLTON", "SPELLTONS"
            ProcessEndings = SpellNumber(sAmount, False, True, "тонна,тонны,тонн", "килограмм,килограмма,килограммов", sCurrencyLevel1, sCurrencyLevel2, sSpellMale, sSpellFemale, sSpellNumerals, sSpellThousands, sSpellMillions, sSpellBillions, False)
            ' The unit group is always masculine, so the feminine "тонна" needs one and two
            ' corrected afterwards, as SpellNumber does for hryvnias.
            ProcessEndings = FirstCharToCapital(Replace(Replace(ProcessEndings, "один тонна", "одна тонна", 1, -1, CompareMethod.Text), "два тонны", "две тонны", 1, -1, CompareMethod.Text))

        Case "SPELLDATE", "SPELLDATEFULL"
            ProcessEndings = SpellDate(CDate(sAmount))

        Case "SPELLDATESHORT"
            ProcessEndings = SpellDate(CDate(sAmount), True)
            Debug.Assert(ProcessEndings > "")

        Case "DATEFULL", "DATELONG"   ' Дата
            ' The long date comes from the current culture. When it is Russian, the month is
            ' matched against the nominative names and the text is rebuilt with a custom pattern
            ' plus "г.".
            ProcessEndings = FormatDateTime(CDate(sAmount), DateFormat.LongDate)

            If ProcessEndings Like "*[А-я]*" Then
                If ContainsAnySubstrOfLine(ProcessEndings, False, g_sMonthsRu, ",", False, 0, "") Then
                    ProcessEndings = Format(CDate(sAmount), "dd MMMM yyyy") & " г."
                    Debug.Assert(ProcessEndings <> "0:00:00")
                End If
            End If

            ' For ENG and UAH the culture text is replaced with day, English month and year, for
            ' example "5 March 2024". Other codes keep the culture-based result.
            iDay = Day(CDate(sAmount))
            iMonth = Month(CDate(sAmount))
            iYear = Year(CDate(sAmount))

            If sCurrencyLang = "ENG" Then
                ProcessEndings = iDay & " " & GetArrayElement(Split(g_sMonthsEn, ","), iMonth - 1) & " " & iYear
            ElseIf sCurrencyLang = "UAH" Then
                ProcessEndings = iDay & " " & GetArrayElement(Split(g_sMonthsEn, ","), iMonth - 1) & " " & iYear
            End If

        Case "DATESHORT"   ' Дата
            ProcessEndings = Format(CDate(sAmount), "dd.MM.yyyy")

        Case "TIMEFULL", "TIMELONG"   ' Время
            ProcessEndings = FormatDateTime(CDate(sAmount), DateFormat.LongTime)

        Case "TIMESHORT"
            ProcessEndings = FormatDateTime(CDate(sAmount), DateFormat.ShortTime)

        Case "DATETIME", "TIME"
            ' DATETIME and TIME both give only 24-hour hours and minutes.
            ProcessEndings = Format(CDate(sAmount), "HH:mm")

        Case "INITIALS" ' Инициалы, какое имя, какая фамилия
            ' The text before the first space is the surname and the rest are names, reduced to
            ' upper-case initials. "Иванов Иван Петрович" becomes "Иванов И. П." and then "Иванов
            ' И.П." once the space after each dot is removed.
            sSurname = Trim(BeforeSubstr(sAmount, " ", False, 1, True, True, False, 0))
            sSurnameAndInitials = Trim(AfterSubstr(sAmount, " ", False, 1, False, False, 1, 0))

            asInitials = Split(sSurnameAndInitials, " ")
            Debug.Assert(UBound(asInitials) = 1 Or sAmount = "" Or Day(Now) = 27)

            ProcessEndings = sSurname

            For iElement = 0 To UBound(asInitials)
                sInitial = Left(asInitials(iElement), 1)
                ProcessEndings = ProcessEndings & IIf(ProcessEndings > "", " ", "") & UCase(sInitial) & "."
            Next

            ProcessEndings = Replace(ProcessEndings, ". ", ".")

        Case "INITIALS2" ' Инициалы, какое имя, какая фамилия
            ' For names written surname-last, the word after the last space leads and the
            ' preceding words become initials. "Иван Петрович Иванов" gives "Иванов И.П.".
            sSurnameAndInitials = Trim(AfterSubstrRev(sAmount, " ", False, False, False, -1, 0))
            sSurname = Trim(RemoveEndSubstr(sAmount, sSurnameAndInitials, False, True))

            asInitials = Split(sSurname, " ")
            Debug.Assert(UBound(asInitials) = 1 Or sAmount = "")

            ProcessEndings = sSurnameAndInitials

            For iElement = 0 To UBound(asInitials)
                sInitial = Left(asInitials(iElement), 1)
                ProcessEndings = ProcessEndings & IIf(ProcessEndings > "", " ", "") & UCase(sInitial) & "."
            Next

            ProcessEndings = Replace(ProcessEndings, ". ", ".")

        Case "INITIALS3" ' Инициалы, какое имя, какая фамилия
            ' Same split as INITIALS but with no space added, so "Иванов Иван Петрович" gives
            ' "ИвановИ.П.".
            sSurname = Trim(BeforeSubstr(sAmount, " ", False, 1, True, True, False, 0))
            sSurnameAndInitials = Trim(AfterSubstr(sAmount, " ", False, 1, False, False, 1, 0))

            asInitials = Split(sSurnameAndInitials, " ")
            Debug.Assert(UBound(asInitials) = 1 Or sAmount = "")

            ProcessEndings = sSurname

            For iElement = 0 To UBound(asInitials)
                sInitial = Left(asInitials(iElement), 1)
                ProcessEndings = IIf(ProcessEndings > "", ProcessEndings, "") & UCase(sInitial) & "."
            Next

            ProcessEndings = Replace(ProcessEndings, ". ", ".")


        Case "LCASE"
            ProcessEndings = LCase(vAmountOrOther)

        Case "UCASE"
            ProcessEndings = UCase(vAmountOrOther)

        Case Else ' Непосредственные указания позиций выводимого знака
            ' Val reads digits until the first non-digit, so LEFT5 keeps five characters and
            ' RIGHT3 keeps three. The count applies to the raw value, not to sAmount.
            If sEnding Like "LEFT#*" Then
                iLen = Val(Mid(sEnding, 5))
                ProcessEndings = Left(vAmountOrOther, iLen)
            ElseIf sEnding Like "RIGHT#*" Then
                iLen = Val(Mid(sEnding, 6))
                ProcessEndings = Right(vAmountOrOther, iLen)
            ElseIf sEnding Like "MID#*AND#*" Then
                iPos = Val(Mid(sEnding, 4))
                iLen = Val(AfterSubstr(sEnding, "AND", False, 1, False, False, 1, 0))
                ProcessEndings = Mid(vAmountOrOther, iPos, iLen)
            ElseIf sEnding Like "MID#*" Then
                iPos = Val(Mid(sEnding, 4))
                ProcessEndings = Mid(vAmountOrOther, iPos)
            ElseIf sEnding Like "LETTERSOVER#*" Then

            ElseIf sEnding = "LETTERS" Then

            Else ' Без обработки, полное содержание
                Select Case sEnding
                    Case "FOOTER"
                        ProcessEndings = vAmountOrOther
                    Case "DATEDAY", "DAY"
                        ' Day and short month are zero-padded to two digits through "0" plus the
                        ' number, then the right two characters, so 5 becomes "05".
                        ProcessEndings = Right("0" & Day(MyCDate(sAmount)), 2)
                    Case "DATEMONTH", "MONTH"
                        ' The month number selects an English name for ENG and a nominative
                        ' Russian name otherwise, with index month minus one.
                        ProcessEndings = Month(MyCDate(sAmount))
                        If sCurrencyLang = "ENG" Then
                            ProcessEndings = GetArrayElement(Split(g_sMonthsEn, ","), Val(ProcessEndings) - 1)
                        Else ' default russian
                            ProcessEndings = GetArrayElement(Split(g_sMonthsRu, ","), Val(ProcessEndings) - 1)
                        End If
                    Case "DATEYEAR", "YEAR"
                        ProcessEndings = Year(MyCDate(sAmount))
                    Case "DATEMONTHSHORT", "MONTHSHORT"
                        ProcessEndings = Right("0" & Month(MyCDate(sAmount)), 2)
                    Case "NOFORMAT"
                        ProcessEndings = sAmount
                        ' Number formatting is removed first, then the value is cut at the first
                        ' comma or dot, so only the integer digits remain.
                        If ValueHasNumberFormat(ProcessEndings) Then
                            ProcessEndings = RemoveNumberFormat(ProcessEndings, "", False, False)
                        End If
                        ProcessEndings = BeforeAnySubstr(ProcessEndings, True, ",", ".")
                    Case "INT"
                        ProcessEndings = BeforeAnySubstr(sAmount, True, ",", ".")

                    Case "CODE128"
                    Case "EAN13"
                    Case "CODE39"

                End Select
            End If
    End Select

    Debug.Assert(sEnding <> "QRCODE")

    If StartsWith(sEnding, "INITIALS", False) Then
        Debug.Assert(True)
    Else
        ' Every result except initials loses a trailing dot, so a Russian DATEFULL ending in " г."
        ' is returned without its final dot.
        ProcessEndings = RemoveEndSubstr(ProcessEndings, ".", False, True)
    End If

End Function


End Module
