' Recognizes the keyword ("ending") that follows the last underscore of a bookmark or grid field
' name, and renders a value according to such a keyword. RecognizeStandardEnding is the core
' matcher. GetStandardEnding, HasStandardEnding and RemoveStandardEnding wrap it, while
' ParseEnding splits a bookmark into base name, ending and footer flag using the pipe-delimited
' list g_sEndingsLine. ProcessEndings takes a value and an ending and picks word lists from an
' optional three-letter language or currency suffix. It then dispatches to SpellNumber (words for
' amounts, built from DoParse and Declension), SpellDate, date and time formats, initials, case
' changes or substrings. No state is kept between calls; the module constants are the only shared
' data.
#Region "Imports"

Imports Microsoft.VisualBasic.Compatibility

#End Region


Public Module MSpell

#Region "Public Consts"

    ''' <summary>
    ''' Pipe-delimited catalogue of endings. RecognizeStandardEnding accepts any whole entry by
    ''' searching for it wrapped in pipes, and ParseEnding tries the entries in this order against
    ''' the end of a bookmark. No entry contains an underscore, so the pattern "*_" &amp; entry can
    ''' only match the final segment. DATEMONTHENG and DATEMONTHUAH each appear twice, which changes
    ''' nothing because the first hit wins.
    ''' </summary>
    Public Const g_sEndingsLine As String = _
                       "ПРОПИСЬЮ|SPELL|SPELLMONEY|SPELLMONEYINT|SPELLMONEYDEC|SPELLNUMBER|SPELLNUMBERINT|" + _
                       "SPELLSQUAREMETER|SPELLSQUAREMETERS|SPELLCUBICMETER|SPELLCUBICALMETER|SPELLCUBICMETERS|" + _
                       "SPELLCUBICALMETERS|" + _
                       "SPELLDATE|SPELLDATEFULL|SPELLDATESHORT|" + _
                        "SPELLMETER|SPELLMETERS|" + _
                        "SPELLGRAMM|SPELLGRAMMS|" + _
                        "SPELLKILOGRAMM|SPELLKILOGRAMMS|" + _
                        "SPELLTON|SPELLTONS|" + _
                        "SPELLDAYS|SPELLWORKDAYS|" + _
                       "DATEFULL|DATELONG|DATESHORT|TIMELONG|TIMESHORT|DATETIME|TIME|DATEDAY|DAY|DATEMONTH|MONTH|" + _
                            "DATEMONTHSHORT|MONTHSHORT|" + _
                       "DATEYEAR|YEAR|COUNT|" + _
                       "INITIALS|INITIALS2|INITIALS3|" + _
                       "LCASE|UCASE|SPELLENG|SPELLNUMBERENG|SPELLDATEENG|MONTHENG|DATEMONTHENG|SPELLMETERENG|" + _
                            "SPELLMETERSENG|SPELLSQUAREMETERENG|SPELLSQUAREMETERSENG|" + _
                            "DATEFULLENG|DATEDAYENG|DATEMONTHENG|DATEYEARENG|" + _
                       "SPELLUAH|SPELLNUMBERUAH|SPELLDATEUAH|MONTHUAH|DATEMONTHUAH|SPELLMETERUAH|" + _
                       "SPELLMETERSUAH|SPELLSQUAREMETERUAH|SPELLSQUAREMETERSUAH|" + _
                       "DATEFULLUAH|DATEDAYUAH|DATEMONTHUAH|DATEYEARUAH|" + _
                       "CODE128|EAN13|CODE39|QRCODE|NOFORMAT|INT"

    ''' <summary>
    ''' Nominative Russian month names, January first. ProcessEndings indexes the split list with
    ''' month minus one for DATEMONTH, and searches it to detect a Russian long date.
    ''' </summary>
    Public Const g_sMonthsRu As String = "Январь,Февраль,Март,Апрель,Май,Июнь,Июль,Август,Сентябрь,Октябрь,Ноябрь,Декабрь"
    ''' <summary>
    ''' English month names in the same order, used for DATEMONTH with the ENG suffix and for
    ''' DATEFULL/DATELONG under ENG or UAH.
    ''' </summary>
    Public Const g_sMonthsEn As String = "January,February,March,April,May,June,July,August,September,October,November,December"

#End Region


    'Распознать стандартную завершайку,
    'записанную в область данных табличного поля DBGrid
    'TEST: frmTestCase_Endings.Case_GetNameOfStandardEnding
    Public Function RecognizeStandardEnding(ByVal sFieldWithEnding As String, _
                                            Optional ByVal bUnderscoreBefore As Boolean = True) _
                                                As String
        'Проверка недействительного кода
        On Error Resume Next

        'Eсли имя закладки пустая строка, значит, окончание закладки 
        'отделять не от чего и в нашем случае заканчиваем работу функции.
        If sFieldWithEnding = "" Then
            ' Empty input has nothing to separate, so the result is the empty string, the same as
            ' for an unrecognized ending.
            RecognizeStandardEnding = ""
            Exit Function
        End If

        ' The ending is everything after the last underscore, upper-cased, so "Price_spell" and
        ' "Price_SPELL" both yield "SPELL"; a name without an underscore returns "" at once. With
        ' On Error Resume Next above, a runtime error skips the failing statement instead of
        ' propagating.
        Dim i As Integer
        Dim sEnding As String
        Dim sBefore As String
        Dim sEnding_out As String = ""
        'Отделяем завершающее окончание от имени целиком.
        'Например, отделяем "SPELL" от формата вывода "12.05.2016_SPELL"
        'И нового названия Word-закладки.
        'Важно! Ведь строка-формат вывода условно запрещена к использованию,
        'поэтому допускаем только чистые завершающие окончания.

        i = InStrRev(sFieldWithEnding, "_")
        If i > 0 Then
            'Применяем UCase, чтобы сравнение значений не зависело от регистра.
            sBefore = UCase(Left(sFieldWithEnding, i - 1))
            ' Mid without a length takes the rest of the string; an underscore at the very end
            ' leaves an empty ending, which matches none of the branches below and returns "".
            sEnding = UCase(Mid(sFieldWithEnding, i + 1))
        Else
            Return ""
        End If


        ' Branches are tried top to bottom and the first match sets the result. Most return the
        ' ending as written, but variant and plural spellings are folded to one canonical name so
        ' callers compare against a single value.
        If EqualsAny(sEnding, "SPELL", "ПРОПИСЬЮ") Then
            'Если в API изменяем что-то в наименованиях стандартных
            'окончаний, то значит, изменяем и в пользовательском
            'приложении.
            sEnding_out = sEnding

        ElseIf EqualsAny(sEnding, "SPELLMONEY") Then
            sEnding_out = sEnding

        ElseIf EqualsAny(sEnding, "SPELLMONEYINT") Then
            sEnding_out = sEnding

        ElseIf EqualsAny(sEnding, "SPELLMONEYDEC") Then
            sEnding_out = sEnding

        ElseIf EqualsAny(sEnding, "SPELLNUMBER") Then
            sEnding_out = sEnding

        ElseIf EqualsAny(sEnding, "SPELLNUMBERINT") Then
            sEnding_out = sEnding

            'TEST: Case_NumeralEnding_Distinguish_From_Others
        ElseIf EqualsAny(sEnding, "SPELLMETER", "SPELLMETERS") Then
            ' Example: "Length_SpellMeters" gives "SPELLMETER", not "SPELLMETERS".
            sEnding_out = "SPELLMETER"

            'TEST: Case_NumeralEnding_Distinguish_From_Others
        ElseIf EqualsAny(sEnding, "SPELLSQUAREMETER", "SPELLSQUAREMETERS") Then
            sEnding_out = "SPELLSQUAREMETER"

            'TEST: Case_NumeralEnding_Distinguish_From_Others
        ElseIf EqualsAny(sEnding, "SPELLCUBICMETER", "SPELLCUBICALMETER", "SPELLCUBICMETERS", "SPELLCUBICALMETERS") Then
            ' All four cubic-meter spellings, singular and plural, collapse to SPELLCUBICMETER.
            sEnding_out = "SPELLCUBICMETER"

        ElseIf EqualsAny(sEnding, "SPELLDATE", "SPELLDATEFULL") Then
            ' SPELLDATEFULL is treated as SPELLDATE, the long spelled form; SPELLDATESHORT stays
            ' distinct.
            sEnding_out = "SPELLDATE"

        ElseIf EqualsAny(sEnding, "SPELLDATESHORT") Then
            sEnding_out = "SPELLDATESHORT"

        ElseIf EqualsAny(sEnding, "DATEFULL") Then
            sEnding_out = sEnding

        ElseIf EqualsAny(sEnding, "DATELONG") Then
            sEnding_out = sEnding

        ElseIf EqualsAny(sEnding, "DATESHORT") Then
            sEnding_out = sEnding

        ElseIf EqualsAny(sEnding, "TIMEFULL", "TIMELONG") Then
            ' TIMEFULL is accepted here although g_sEndingsLine does not list it, so ParseEnding's
            ' catalogue loop does not split it off.
            sEnding_out = sEnding

        ElseIf EqualsAny(sEnding, "TIMESHORT") Then
            sEnding_out = sEnding

        ElseIf EqualsAny(sEnding, "DATETIME") Then
            sEnding_out = sEnding

        ElseIf EqualsAny(sEnding, "TIME") Then
            sEnding_out = sEnding

        ElseIf EqualsAny(sEnding, "DATEDAY", "DAY") Then
            sEnding_out = sEnding

        ElseIf EqualsAny(sEnding, "DATEYEAR", "YEAR") Then
            sEnding_out = sEnding

        ElseIf EqualsAny(sEnding, "DATEMONTH", "MONTH") Then
            sEnding_out = sEnding

        ElseIf EqualsAny(sEnding, "DATEMONTHSHORT", "MONTHSHORT") Then
            sEnding_out = sEnding

        ElseIf EqualsAny(sEnding, "INITIALS") Then
            sEnding_out = sEnding

        ElseIf EqualsAny(sEnding, "INITIALS2") Then
            sEnding_out = sEnding

        ElseIf EqualsAny(sEnding, "INITIALS3") Then
            sEnding_out = sEnding

        ElseIf EqualsAny(sEnding, "LCASE") Then
            sEnding_out = sEnding

        ElseIf EqualsAny(sEnding, "UCASE") Then
            sEnding_out = sEnding

        ElseIf sEnding Like "LEFT#*" Then
            ' In Like, # is exactly one digit and * any run, so LEFT followed by at least one
            ' digit matches (LEFT3, LEFT12, LEFT3X), while plain LEFT does not.
            sEnding_out = sEnding

        ElseIf sEnding Like "RIGHT#*" Then
            sEnding_out = sEnding

        ElseIf sEnding Like "MID#*" Then
            sEnding_out = sEnding

        ElseIf sEnding Like "LETTERSOVER#" Then
            ' Unlike the LEFT/RIGHT/MID forms, exactly one digit is allowed here: LETTERSOVER5
            ' matches, LETTERSOVER12 falls through and returns "".
            sEnding_out = sEnding

        ElseIf sEnding = "LETTERS" Then
            sEnding_out = sEnding

        ElseIf EqualsAny(sEnding, "FOOTER") Then
            ' FOOTER, LETTERS and the LEFT/RIGHT/MID forms are recognized by these branches only;
            ' they are not in g_sEndingsLine.
            sEnding_out = sEnding

        ElseIf EqualsAny(sEnding, "EAN13") Then
            sEnding_out = sEnding

        ElseIf EqualsAny(sEnding, "CODE128") Then
            sEnding_out = sEnding

        ElseIf EqualsAny(sEnding, "CODE39") Then
            sEnding_out = sEnding

        ElseIf InStr(1, "|" & g_sEndingsLine & "|", "|" & sEnding & "|") > 0 Then
            sEnding_out = sEnding

        Else
            'Нет, не стандартная завершайка.
            'Никаких действий выполнять не надо.

        End If


        If sEnding_out > "" And bUnderscoreBefore Then
        End If

        RecognizeStandardEnding = sEnding_out

    End Function


    'Получить стандартную завершайку,
    'записанную в область данных табличного поля DBGrid.
    'TEST: case__GetStandardEnding
    Public Function GetStandardEnding(ByVal sFieldWithEnding As String) As String
        'Проверка недействительного кода
        On Error Resume Next

        Dim sEnding_out As String

        ' Same result as RecognizeStandardEnding with its default flag, e.g. "Qty_Count" gives
        ' "COUNT".
        sEnding_out = RecognizeStandardEnding(sFieldWithEnding)

        GetStandardEnding = sEnding_out

    End Function


    '************************************************************************
    ' NAME:     HasStandardEnding
    ' PURPOSE:  Проверить, содержит ли строка стандартное окончание.
    '
    ' RETURN:   True   - это строка со стандартным окончанием.
    '           False - не строка со стандартным окончанием.
    '
    ' WARNING:
    ' PARAMS:   sFieldWithEnding - проверяемая строка.
    '           sEnding_out      - окончание.
    '
    ' NOTES:    В API изменяем эту функцию, т.к. это касается
    '           стандартных окончаний слов.
    '
    ' MOD HIST: 22.08.2014
    '   15.05.2013
    '************************************************************************
    Public Function HasStandardEnding(ByVal sFieldWithEnding As String, _
                                      Optional ByVal sEnding_out As String = "") As Boolean
        'Проверка недействительного кода
        On Error Resume Next

        ' sEnding_out is passed ByVal, so the ending found here stays local and only the Boolean
        ' reaches the caller.
        sEnding_out = ""

        ' The result is True exactly when RecognizeStandardEnding returns a non-empty name, since
        ' any non-empty string compares greater than "".
        sEnding_out = RecognizeStandardEnding(sFieldWithEnding)

        'Проверки
        '----------------------------------------------------------------------------------
        HasStandardEnding = sEnding_out > ""

    End Function


    'Удалить стандартную завершайку,
    'записанную в области данных табличного поля DBGrid.
    'TEST: case__RemoveStandardEnding
    Public Function RemoveStandardEnding(ByVal sFieldWithEnding As String, _
                                         Optional ByVal sEnding_out As String = "") As String
        'Проверка недействительного кода
        On Error Resume Next

        'Проверки

        sEnding_out = ""

        Dim sWithoutEnding_out As String
        sWithoutEnding_out = sFieldWithEnding

        ' Only a recognized ending is removed; otherwise the input is returned unchanged, e.g.
        ' "Client_Name" stays as it is.
        sEnding_out = RecognizeStandardEnding(sFieldWithEnding)

        If sEnding_out > "" Then
            ' The text removed is the raw suffix after the last underscore, in its original case,
            ' not the canonical name. For "Area_SpellSquareMeters" the canonical value
            ' SPELLSQUAREMETER would not match the tail, so the raw "SpellSquareMeters" is removed
            ' instead.
            sWithoutEnding_out = RemoveEndSubstr(sWithoutEnding_out, Mid(sFieldWithEnding, InStrRev(sFieldWithEnding, "_") + 1), False, True)
            ' A second pass drops the underscore left behind, so "Sum_Spell" becomes "Sum_" and
            ' then "Sum".
            sWithoutEnding_out = RemoveEndSubstr(sWithoutEnding_out, "_", False, True)
        End If

        RemoveStandardEnding = sWithoutEnding_out

    End Function


    'Выделить имя закладки и завершающее слово,
    'записанное в текстовом редакторе в закладку.
    'Во входных параметрах передается завершающее слово, 
    'а на выходе - имя закладки.
    'TEST: case__ParseEnding
    Public Function ParseEnding(ByVal sBookmark As String, _
                                ByRef sWithoutEnding_out As String, _
                                ByRef sEnding_out As String, _
                                ByRef bFooterText_out As Boolean) As Boolean
        ' Outputs are reset here, except sWithoutEnding_out, which keeps the caller's value when
        ' nothing below assigns it. The function result is True only when the catalogue loop finds
        ' an ending. The FOOTER, LEFT, RIGHT and LETTERS passes after it fill the ByRef outputs
        ' but leave the result False.
        sEnding_out = ""
        bFooterText_out = False

        ' This exact name returns False with an empty ending and no footer flag.
        If sBookmark = "DATE_AND_TIME" Then
            'Текущая дата и время уже разобраны,
            'там нет завершайки.
            Exit Function
        End If

        Dim sLine As String
        sLine = sBookmark

        Dim arrEnding() As String
        ' Split yields one element per catalogue entry, tried in the listed order.
        arrEnding = Split(g_sEndingsLine, "|")

        Dim i, n As Integer
        Dim sEnding As String

        For i = 0 To UBound(arrEnding)
            ' Each entry is tested as the last underscore-separated segment. Since no entry
            ' contains an underscore, only one distinct entry can match, and the loop stops at it.
            sEnding = arrEnding(i)

            'Если не пустая строка.
            If sEnding > "" Then
                'Если закладка содержит завершайку. 
                'Причем завершайка стоит в конце.
                If LikesAny(sLine, False, "*_" & sEnding) Then
                    'Выделяем завершайку
                    sEnding_out = AfterSubstrRev(sLine, "_" & sEnding, False, False, True, -1, 0)
                    ' What precedes the extracted ending in the bookmark becomes the base name.
                    sWithoutEnding_out = BeforeSubstr(sLine, sEnding_out, False, 1, True, True, False, 0)
                    'Проверка на завершайку,
                    'проставляемую ниже красным цветом.
                    If LikesAny(sWithoutEnding_out, False, "*_FOOTER") Then
                        ' A _FOOTER segment directly in front of the ending is also peeled off and
                        ' flagged, so the base name carries neither suffix.
                        bFooterText_out = True
                        sWithoutEnding_out = RemoveEndSubstr(sWithoutEnding_out, "_FOOTER", False, True)
                    End If

                    ParseEnding = True

                    'Achtung!
                    Exit For
                End If
            End If
        Next i

        If Not bFooterText_out Then
            ' When no catalogue ending preceded it, a bookmark that itself ends in _FOOTER still
            ' gets the flag and loses that suffix; the ending output stays empty in this case.
            If LikesAny(sBookmark, False, "*_FOOTER") Then
                'Например: "Серьги_Земельный_FOOTER"
                sWithoutEnding_out = RemoveEndSubstr(sBookmark, "_FOOTER", False, True)
                'Устанавливаем для удаления красным цветом
                'при создании новой закладки.
                bFooterText_out = True
            End If
        End If

        ' These checks run after the loop and override its outputs. LEFT and RIGHT are not in the
        ' catalogue, so they are detected here by pattern, with # requiring a digit right after
        ' the keyword. The MID, LCASE and UCASE branches assign nothing.
        If Likes(sBookmark, "*_LEFT#*", False) Then
            sEnding_out = AfterSubstrRev(sLine, "LEFT", False, False, True, -1, 0)
            sWithoutEnding_out = BeforeSubstrRev(sBookmark, "_LEFT", False, False)
        ElseIf Likes(sBookmark, "*_RIGHT#*", False) Then
            sEnding_out = AfterSubstrRev(sLine, "RIGHT", False, False, True, -1, 0)
            sWithoutEnding_out = BeforeSubstrRev(sBookmark, "_RIGHT", False, False)
        ElseIf Likes(sBookmark, "*_MID#*", False) Then
            Debug.Assert(True)
        ElseIf Likes(sBookmark, "*_LCASE", False) Then
        ElseIf Likes(sBookmark, "*_UCASE", False) Then
            Debug.Assert(True)
        End If

        ' InStr finds the first _LETTERS, and everything after its underscore becomes the ending.
        ' For example, "Name_LETTERSOVER5" gives ending "LETTERSOVER5" and base "Name", overriding
        ' any earlier result.
        n = InStr(1, sBookmark, "_LETTERS")
        If n > 0 Then
            'Выделяем завершайку
            sEnding_out = Mid(sBookmark, n + 1)
            sWithoutEnding_out = Left(sBookmark, n - 1)
        End If

        ' Upper-casing last makes the returned ending uniform whichever branch produced it.
        sEnding_out = UCase(sEnding_out)

    End Function


    '-----------------------------------------------------------
    ' Преобразует число в строку символов, находит цифровой код
    ' валюты и преобразует его текстовое описание
    ' Возвращает строку утвердительного характера
    '-----------------------------------------------------------
    ' аргументы (подробнее смотрите в примере)
    ' *bShowZeroKopecks    показывать нулевую копейку (TRUE/false)
    ' *bShowCurrency       показывать типа валюты    (TRUE/false)
    ' *sCurrencyLevel1     два варианта "рубль,рубля", ""
    ' *sCurrencyLevel2     три варианта "копейка,копейки,копеек", ""
    ' *sSpellMale          массив 9 элементов "один,два,три,..."
    ' *sSpellFemale        массив 9 элементов "одна,две,три,..."
    ' *sSpellNumerals      массив 9 элементов "десять,одинадцать,..."
    ' *sSpellTens          массив 9 элементов "десять,двадцать,..."
    ' *sSpellHundreds      массив 9 элементов "сто,двести,триста,..."
    ' *sSpellThousands     три варианта "тысяча,тысячи,тысяч", ""
    ' *sSpellMillions      три варианта "миллион,миллиона,миллионов", ""
    ' *sSpellBillions      три варианта "миллиард,миллиарда,миллиардов", ""
    ' *bDotAtEnd           точка в конце суммы        (TRUE/false)
    '
    Private Function SpellNumber(ByVal sAmount As String, _
                                 Optional ByVal bShowZeroKopecks As Boolean = True, _
                                 Optional ByVal bShowCurrency As Boolean = True, _
                                 Optional ByVal sCurrencyLevel1 As String = "", _
                                 Optional ByVal sCurrencyLevel2 As String = "", _
                                 Optional ByVal sSpellMale As String = "", _
                                 Optional ByVal sSpellFemale As String = "", _
                                 Optional ByVal sSpellNumerals As String = "", _
                                 Optional ByVal sSpellTens As String = "", _
                                 Optional ByVal sSpellHundreds As String = "", _
                                 Optional ByVal sSpellThousands As String = "", _
                                 Optional ByVal sSpellMillions As String = "", _
                                 Optional ByVal sSpellBillions As String = "", _
                                 Optional ByVal bDotAtEnd As Boolean = True) As String
        ' Errors are skipped statement by statement, so malformed input yields a partial or empty
        ' phrase rather than an exception. Each currency and magnitude list holds the forms for 1,
        ' for 2-4 and for 5-20 or 0, in that order. A currency list may add a fourth form.
        On Error Resume Next

        ' Text that already matches a spelled rubles-and-kopecks pattern is returned unchanged
        ' instead of being parsed.
        If sAmount Like "*руб*коп*" Then
            SpellNumber = sAmount
            Exit Function
        End If

        ' Digit buffer: positions 1-12 hold the zero-padded integer part and 13-14 the two kopeck
        ' digits; element 0 is never used.
        Dim a_bytChar(14) As Byte
        Dim sDecimalSep As String
        Dim lSepPos As Integer
        Dim sKopecks As String
        Dim sCaseKop As String
        Dim i As Integer

        Dim arrLevel1() As String
        arrLevel1 = Split(sCurrencyLevel1, ",")

        Dim arrLevel2() As String
        arrLevel2 = Split(sCurrencyLevel2, ",")

        Dim arrSpellBillions() As String
        arrSpellBillions = Split(sSpellBillions, ",")

        Dim arrSpellMillions() As String
        arrSpellMillions = Split(sSpellMillions, ",")

        Dim arrSpellThousands() As String
        arrSpellThousands = Split(sSpellThousands, ",")

        Dim sLane1, sLane2, sLane3 As String
        Dim sCaseUnt, sCaseTex As String
        Dim sLastDigit As String
        Dim sNumberSpell As String


        'ПРИВОДИМ ПЕРЕДАННОЕ ЧИСЛО В ПРИГОДНЫЙ ДЛЯ АНАЛИЗА ВИД
        '----------------------------------------------------------------------------------
        sKopecks = sAmount

        'ВЫДЕЛЯЕМ КОПЕЙКИ ВО ВСПОМОГАТЕЛЬНУЮ ПЕРЕМЕННУЮ
        '----------------------------------------------------------------------------------
        sKopecks = MyCDbl(sKopecks, sDecimalSep)
        ' The digits after the decimal separator become sCaseKop, and lSepPos is later used as
        ' that separator's position to cut off the integer part.
        sCaseKop = AfterSubstrRev(sKopecks, sDecimalSep, False, False, False, -1, lSepPos)

        ' More than two fractional digits are rounded to two places, e.g. 12.3456 becomes 12.35
        ' with kopecks "35". If rounding removes the fraction, as 5.999 becomes 6, the kopecks
        ' become "00".
        If Len(sCaseKop) > 2 Then

            ' ЕСЛИ НЕОБХОДИМО, ОКРУГЛЯЕМ
            '------------------------------------------------------------------------------
            sKopecks = Math.Round(MyCDbl(sKopecks, ""), 2)
            sCaseKop = AfterSubstrRev(sKopecks, sDecimalSep, False, False, False, -1, lSepPos)

            If sCaseKop = "" Then sCaseKop = "00"

        Else

            ' ЕСЛИ КОПЕЕЧНАЯ ЧАСТЬ ОТСУТСТВУЕТ ИЛИ ВЫГЛЯДИТ НЕ ТАК, ЗАМЕНЯЕМ ЕЕ НА 00
            '------------------------------------------------------------------------------
            If Len(sCaseKop) = 1 Then
                ' A single fractional digit is tenths, so "12.5" gives "50" kopecks, not 5.
                sCaseKop = sCaseKop + "0"
            ElseIf sCaseKop = "" Then
                sCaseKop = "00"
            End If

        End If


        ' УДАЛЯЕМ ИЗ ЧИСЛА КОПЕЙКИ (ИЛИ ЗАМЕНЯЕМ ИХ НА 00, ЕСЛИ ИХ НЕТ)
        ' И ПРОВЕРЯЕМ ЭТОГО ДОПУСТИМОСТЬ ПО ВЕЛИЧИНЕ ОБРАБАТЫВАЕМОГО ЧИСЛА
        '----------------------------------------------------------------------------------
        If lSepPos > 0 Then
            ' The integer part is everything left of the separator; with no separator the whole
            ' text is the integer and the kopecks are zero.
            sKopecks = Left(sKopecks, lSepPos - 1)
        Else
            sCaseKop = "00"
        End If


        ' Val reads the integer text; negatives and values above twelve digits get an explanatory
        ' message instead of words.
        If Val(sKopecks) < 0 Or Val(sKopecks) > 999999999999.99 Then
            SpellNumber = "Cумма выходит за границы допустимого диапазона (0-999999999999.99)."
            Exit Function
        End If

        ' Left-padding to twelve characters aligns the groups: 2001005 becomes "000002001005", so
        ' billions, millions, thousands and units always start at offsets 0, 3, 6 and 9.
        sKopecks = Right("000000000000" + sKopecks, 12)


        ' ПРИВОДИМ ЧИСЛО В ФОРМАТ МАССИВА СИМВОЛОВ
        '----------------------------------------------------------------------------------
        For i = 1 To 12
            ' Each character becomes one digit 0-9; kopecks "21" put 2 and 1 at positions 13 and
            ' 14.
            a_bytChar(i) = Val(Mid(sKopecks, i, 1))
        Next i

        For i = 13 To 14
            a_bytChar(i) = Val(Mid(sCaseKop, i - 12, 1))
        Next i


        ' ПРОИЗВОДИМ ОЗВУЧИВАНИЕ КАЖДОЙ СОСТАВЛЯЮЩЕЙ ЧИСЛА
        ' ВКЛЮЧАЯ ЦЕЛО-ЧИСЛЕННОЕ ЗНАЧЕНИЕ СУММЫ И КОПЕЙКИ
        '------------------------------------------------------------------------------
        'sLane1 - миллиарды
        'sLane2 - миллионы 
        'sLane3 - тысячи
        '------------------------------------------------------------------------------
        sLane1 = DoParse(0, a_bytChar, sKopecks, sSpellMale, sSpellFemale, sSpellNumerals, sSpellTens, sSpellHundreds)
        If sLane1 > "" Then
            sLane1 = sLane1 & " " & arrSpellBillions(Declension(0, a_bytChar))
        End If

        sLane2 = DoParse(3, a_bytChar, sKopecks, sSpellMale, sSpellFemale, sSpellNumerals, sSpellTens, sSpellHundreds)
        If sLane2 > "" Then
            sLane2 = sLane2 & " " & arrSpellMillions(Declension(3, a_bytChar))
        End If

        sLane3 = DoParse(6, a_bytChar, sKopecks, sSpellMale, sSpellFemale, sSpellNumerals, sSpellTens, sSpellHundreds)
        If sLane3 > "" Then
            sLane3 = sLane3 & " " & arrSpellThousands(Declension(6, a_bytChar))
        End If

        sCaseUnt = DoParse(9, a_bytChar, sKopecks, sSpellMale, sSpellFemale, sSpellNumerals, sSpellTens, sSpellHundreds)

        ' Trim removes only the outer spaces, giving "два миллиона одна тысяча пять" for the
        ' example; an empty middle group leaves a double space inside.
        sNumberSpell = Trim(sLane1 & " " & sLane2 & " " & sLane3 & " " & sCaseUnt)

        ' With no main-unit forms but kopeck forms (the SPELLMONEYDEC call), a zero integer stays
        ' empty and only the kopecks are printed; any other zero amount reads "Ноль".
        If sCurrencyLevel1 = "" And sCurrencyLevel2 > "" Then
            Debug.Assert(True)
        Else
            If sNumberSpell = "" Then sNumberSpell = "Ноль"
        End If

        sNumberSpell = FirstCharToCapital(Trim(sNumberSpell))

        ' ОЗВУЧИВАЕМ, ЕСЛИ НЕОБХОДИМО, ТИП ВАЛЮТЫ
        '----------------------------------------------------------------------------------
        If bShowCurrency And sCurrencyLevel1 > "" Then
            Dim ii As Integer
            ' Declension(9) reads digits 11 and 12; tens 0 and units 5 in the example give form 2,
            ' "рублей".
            ii = Declension(9, a_bytChar)
            ' A fourth form, when the list has one, is used for amounts ending in 1 other than 1.
            If ii = 0 And Val(sKopecks) <> 1 And UBound(arrLevel1) >= 3 Then ii = 3
            ' A list with fewer forms than the chosen index falls back to its first form.
            If UBound(arrLevel1) >= ii Then
                sCaseTex = arrLevel1(ii)
            Else
                sCaseTex = arrLevel1(0)
            End If

            sNumberSpell = Trim(sNumberSpell & " " & sCaseTex)
        End If


        ' ОЗВУЧИВАЕМ, ЕСЛИ НЕОБХОДИМО, КОПЕЙКИ
        '------------------------------------------------------------------------------
        If bShowZeroKopecks Then
            ' The kopecks stay as digits and only the unit word is declined. The last digit
            ' picks the form: 1 gives form 0, 2-4 give form 1, 11-19 or anything else gives form 2.
            ' A fourth form, when given, replaces form 0 for amounts other than 1.
            ' Whenever bShowZeroKopecks is True, sCurrencyLevel2 must hold three comma-separated
            ' forms.
            If (sCaseKop = "0") Or (sCaseKop = "00") Then
                ' Zero kopecks are still printed, as "00 копеек" with the default lists.
                sCaseKop = sCaseKop + " " + arrLevel2(2)
            Else
                sLastDigit = Right(sCaseKop, 1)
                If Right(sCaseKop, 2) Like "1#" Then
                    sCaseKop = sCaseKop + " " + arrLevel2(2)

                ElseIf EqualsAny(sLastDigit, "1") And Val(sCaseKop) <> 1 And UBound(arrLevel2) >= 3 Then
                    sCaseKop = sCaseKop + " " + arrLevel2(3)

                ElseIf EqualsAny(sLastDigit, "1") Then
                    sCaseKop = sCaseKop + " " + arrLevel2(0)

                ElseIf EqualsAny(sLastDigit, "2", "3", "4") Then
                    sCaseKop = sCaseKop + " " + arrLevel2(1)

                Else
                    sCaseKop = sCaseKop + " " + arrLevel2(2)

                End If
            End If

            sNumberSpell = Trim(sNumberSpell & " " & sCaseKop)
        End If


        ' ИСКЛЮЧАЕМ НЕЛЕПОСТИ ПРИ СКЛОНЕНИИ ЧИСЕЛ В ЧИТАЕМОМ ВИДЕ
        '------------------------------------------------------------------------------
        sNumberSpell = Replace(sNumberSpell, "два гривны", "две гривны", 1, , vbTextCompare)
        ' The unit lists are masculine, so before hryvnia forms "два" and "один" are switched to
        ' the feminine. vbTextCompare lets the capitalized first word match, and
        ' FirstCharToCapital restores the capital that the replacement removed.
        sNumberSpell = FirstCharToCapital(Replace(sNumberSpell, "один гривня", "одна гривня", 1, , vbTextCompare))


        If sNumberSpell > "" Then
            If bDotAtEnd Then
            End If
        End If

        SpellNumber = sNumberSpell

    End Function


    '------------------------------------------------------------------------------
    ' Превращает число типа дата (01.01.1900) в текстовый вид.
    '------------------------------------------------------------------------------
    ' *dtDate     Дата для превращения
    ' *bShortDate Краткий вид даты
    Public Function SpellDate(ByVal dtDate As Date, _
                          Optional ByVal bShortDate As Boolean = False) As String

        'Месяцы в родительном падеже
        Dim arrMonths() As String
        'Массив порядковых числительных!
        Dim arrNumerals() As String
        'Десятки и сотни при склонении порядковых числительных.
        Dim arrundd() As String
        ' The date is split into day, month and year and spelled as a Russian ordinal date with
        ' the month in the genitive. With bShortDate, the day and year stay as digits around the
        ' genitive month name.
        Dim iThousands, iHundreds, iTens, iUnits, iDay, iMonth As Integer
        Dim sNumerals As String
        Dim sNumber As String
        Dim sinputval As String

        sNumerals = ""
        ' The AbsDateFormat text is read by position: year in characters 1-4, month in 6-7 and day
        ' in 9-10, so that layout must hold.
        sinputval = AbsDateFormat(dtDate, "", False, True, False)
        iDay = Val(Mid(sinputval, 9, 2))
        iMonth = Val(Mid(sinputval, 6, 2))

        Dim iYear As Integer = Val(Left(sinputval, 4))


        '**************
        arrNumerals = Split(",первое,второе,третье,четвертое,пятое,шестое,седьмое,восьмое,девятое,десятое,одиннадцатое,двенадцатое,тринадцатое,четырнадцатое,пятнадцатое,шестнадцатое,семнадцатое,восемнадцатое,девятнадцатое,двадцатое,тридцатое", ",")
        '**************

        '***************
        arrMonths = Split(",января,февраля,марта,апреля,мая,июня,июля,августа,сентября,октября,ноября,декабря", ",")
        '****************

        If bShortDate Then
            ' The short form keeps numbers: day 5 of month 5 gives "5 мая", then the year digits
            ' and "года".
            SpellDate = iDay & " " & arrMonths(iMonth) & " " & iYear & " года"

        Else

            ' Day ordinals are neuter. The leading empty element in arrNumerals lets the day index
            ' it directly for 1-20.
            If iDay <= 20 Then
                sNumerals = arrNumerals(iDay)
            ElseIf iDay >= 21 And iDay <= 29 Then
                ' Days 21-29 reuse the 1-9 forms: day 23 gives 23 Mod 20 = 3, "двадцать третье".
                sNumerals = "двадцать " & arrNumerals(iDay Mod 20)
            ElseIf iDay = 30 Then
                sNumerals = "тридцатое"
            ElseIf iDay = 31 Then
                ' Day 31 is composed as "тридцать первое", while 30 has its own word.
                sNumerals = "тридцать " & arrNumerals(1)
            End If


            '*****


            iThousands = CInt(Left(iYear, 1))
            ' The digits are taken from the decimal text of the year, which is assumed to have
            ' four digits.
            iHundreds = CInt(Mid(iYear, 2, 1))
            iTens = CInt(Mid(iYear, 3, 1))
            iUnits = CInt(Mid(iYear, 4, 1))

            ' Round thousands are a single ordinal word: 2000 gives "двухтысячного".
            If iYear Like "[1-9]000" Then
                sNumber = Choose(iThousands, "тысячного", "двухтысячного", "трехтысячного", "четырехтысячного", "пятитысячного", "шеститысячного", "семитысячного", "восьмитысячного", "девятитысячного")
            ElseIf iYear Like "[1-9][1-9]00" Then
                ' Whole hundreds (hundreds digit 1-9, last two digits 00) take cardinal thousands
                ' plus an ordinal hundreds word, e.g. 1900 gives "тысяча девятисотого".
                sNumber = Choose(iThousands, "тысяча", "две тысячи", "три тысячи", "четыре тысячи", "пять тысяч", "шесть тысяч", "семь тысяч", "восемь тысяч", "девять тысяч")
                sNumber = sNumber & " " & Choose(iHundreds, "сотого", "двухсотого", "трехсотого", "четырехсотого", "пятисотого", "шестисотого", "семисотого", "восьмисотого", "девятисотого")
            Else
                sNumber = Choose(iThousands, "тысяча", "две тысячи", "три тысячи", "четыре тысячи", "пять тысяч", "шесть тысяч", "семь тысяч", "восемь тысяч", "девять тысяч")
                ' Otherwise thousands and any hundreds stay cardinal, and only the last two digits
                ' become ordinal.
                If iHundreds <> "0" Then
                    sNumber = sNumber & " " & Choose(iHundreds, "сто", "двести", "триста", "четыреста", "пятьсот", "шестьсот", "семьсот", "восемьсот", "девятьсот")
                End If

                ' Tens ending in zero use the ordinal tens word, e.g. 1990 ends "девятьсот
                ' девяностого". "00" cannot reach here because the branches above catch it.
                If Mid(iYear, 3, 2) Like "#0" Then
                    sNumber = sNumber & " " & Choose(iTens, "десятого", "двадцатого", "тридцатого", "сорокового", "пятидесятого", "шестидесятого", "семидесятого", "восьмидесятого", "девяностого")
                ElseIf Mid(iYear, 3, 2) Like "[10]#" Then
                    ' Values 01-19 index the ordinal list directly, e.g. 2015 gives "две тысячи
                    ' пятнадцатого".
                    arrundd = Split(",первого,второго,третьего,четвертого,пятого,шестого,седьмого,восьмого,девятого,десятого,одиннадцатого,двенадцатого,тринадцатого,четырнадцатого,пятнадцатого,шестнадцатого,семнадцатого,восемнадцатого,девятнадцатого", ",")
                    sNumber = sNumber & " " & arrundd(Val(Mid(iYear, 3, 2)))
                ElseIf Mid(iYear, 3, 2) Like "[2-9]#" Then
                    ' For 20-99 with a non-zero unit, the cardinal tens come first (Choose is
                    ' 1-based, hence tens digit minus one), then the ordinal unit. For example, 84
                    ' gives "восемьдесят четвертого".
                    sNumber = sNumber & " " & Choose(iTens - 1, "двадцать", "тридцать", "сорок", "пятьдесят", "шестьдесят", "семьдесят", "восемьдесят", "девяносто")
                    sNumber = sNumber & " " & Choose(iUnits, "первого", "второго", "третьего", "четвертого", "пятого", "шестого", "седьмого", "восьмого", "девятого")
                End If
            End If

            '******

            SpellDate = sNumerals & " " & arrMonths(iMonth) & " " & sNumber & " года"

        End If

        'И сразу капсуем
        SpellDate = FirstCharToCapital(SpellDate)

    End Function


    '------------------------------------------------------------------------------
    ' Озвучивает группу из трех цифр числа, начиная с позиции lShift + 1
    '------------------------------------------------------------------------------
    Private Function DoParse(ByVal lShift As Integer, ByVal a_bytChar() As Byte, _
                             ByVal sNumber As String, _
                             ByVal sSpellMale As String, _
                             ByVal sSpellFemale As String, _
                             ByVal sSpellNumerals As String, _
                             ByVal sSpellTens As String, _
                             ByVal sSpellHundreds As String) As String

        ' Spells one three-digit group starting at a_bytChar(lShift + 1). An all-zero group,
        ' judged from the padded text sNumber, gives an empty string, so the caller also omits its
        ' magnitude word.
        Dim sSpellGroup As String

        Dim sSpellHundred As String
        Dim sSpellTen As String

        Dim arrMale() As String
        Dim arrFemale() As String
        Dim arrNumerals() As String
        Dim arrTens() As String
        Dim arrHundreds() As String

        sSpellGroup = ""

        ' A leading comma shifts each list so that the index equals the digit and digit 0 maps to
        ' an empty word. arrNumerals is not shifted because it is indexed by the unit digit of a
        ' teen, 0 for ten up to 9 for nineteen.
        arrMale = Split("," & sSpellMale, ",")
        arrFemale = Split("," & sSpellFemale, ",")
        arrNumerals = Split(sSpellNumerals, ",")
        arrTens = Split("," & sSpellTens, ",")
        arrHundreds = Split("," & sSpellHundreds, ",")


        'Это запись при форматировании числа
        If Val(Mid(sNumber, 1 + lShift, 3)) <> 0 Then
            sSpellHundred = arrHundreds(a_bytChar(1 + lShift))

            ' A tens digit of 1 means a teen spelled as one word from arrNumerals, e.g. group 015
            ' gives "пятнадцать".
            If a_bytChar(2 + lShift) = 1 Then 'проверяем второй символ группы на 1
                sSpellTen = arrNumerals(a_bytChar(3 + lShift))
            ElseIf lShift = 6 Then
                sSpellTen = arrTens(a_bytChar(2 + lShift)) & " " & arrFemale(a_bytChar(3 + lShift))
            Else
                sSpellTen = arrTens(a_bytChar(2 + lShift)) & " " & arrMale(a_bytChar(3 + lShift))
            End If


            ' Missing parts leave extra spaces, which the Trims remove only at the ends.
            sSpellGroup = Trim(sSpellHundred) & " " & Trim(sSpellTen)
        End If


        DoParse = Trim(sSpellGroup)

    End Function


    '------------------------------------------------------------------------------------------------------
    ' Возвращает индекс падежа для рубля. 
    ' Склонение в русском языке проходит по принципу:
    ' 1 рубль, 2 рубля, 5 рублей, 0 рублей 
    '------------------------------------------------------------------------------------------------------
    ' *lShift Сдвиг: 0 - миллиарды, 3 - миллионы, 6 - тысячи, 9 - единицы
    ' a_bytChar() Массив символов искомого числа
    Private Function Declension(ByVal lShift As Integer, _
                            ByVal a_bytChar() As Byte) As Integer


        ' ВЫБИРАЕМ НУЖНЫЙ ВАРИАНТ ОКОНЧАНИЯ
        '------------------------------------------------------------------------------
        If a_bytChar(2 + lShift) = 1 Then
            ' A tens digit of 1 (11-19) always selects form 2, e.g. 11 рублей.
            Declension = 2
        Else

            ' Otherwise the units digit decides: 21 gives 0 (рубль), 23 gives 1 (рубля), and 25 or
            ' 20 gives 2 (рублей).
            Select Case a_bytChar(3 + lShift)
                Case 1 : Declension = 0
                Case 2, 3, 4 : Declension = 1
                Case Else : Declension = 2
            End Select
        End If


    End Function


    ''' <summary>
    ''' Renders one value according to an ending name. Null gives "", a blank ending returns the
    ''' value as is, and otherwise the ending is normalized, an optional suffix selects word lists,
    ''' and one branch below builds sSpellResult. Runtime errors such as CDate on non-date text skip
    ''' the failing statement, so the result may be empty. Endings without a branch leave the result
    ''' unassigned.
    ''' </summary>
    Public Function ProcessEndings(ByVal vAmountOrOther As Object, _
                                   Optional ByVal sEndingType As String = "") As String
        'Проверка недействительного кода
        On Error Resume Next

        ' Database nulls become an empty string before any conversion is tried.
        If IsDBNull(vAmountOrOther) Then
            ProcessEndings = ""
            Exit Function
        End If

        If Trim(sEndingType) = "" Then
            ' The value goes back without formatting, converted to String by the return type.
            ProcessEndings = vAmountOrOther
            Exit Function
        End If

        Dim arrTwoNames() As String

        Dim i As Integer

        Dim iDay, iMonth, iYear As Integer
        Dim l, n, r As Integer
        Dim sIn As String
        Dim sLine1, sLine2, sLine3 As String
        Dim sSpellResult As String
        Dim sSpellEnding As String


        sIn = vAmountOrOther


        'Allow different registers of end-word.
        sSpellEnding = UCase(RemoveStartSubstr(sEndingType, "_", False, False))


        Dim sSpellMale As String
        Dim sSpellFemale As String
        Dim sSpellNumerals As String
        Dim sSpellTens As String
        Dim sSpellHundreds As String
        Dim sCurrencyLevel1 As String
        Dim sCurrencyLevel2 As String
        Dim sLanguage As String = ""

        '!!! Не локализовано
        sSpellMale = "один,два,тpи,четыpе,пять,шесть,семь,восемь,девять"
        ' The default word lists are Russian, and a suffix check below may replace them. The
        ' masculine and feminine unit lists differ only in one and two, which matters for the
        ' thousands group.
        sSpellFemale = "одна,две,тpи,четыpе,пять,шесть,семь,восемь,девять"
        sSpellNumerals = "десять,одиннадцать,двенадцать,тринадцать,четырнадцать,пятнадцать,шестнадцать,семнадцать,восемнадцать,девятнадцать"
        sSpellTens = "десять,двадцать,тpидцать,сорок,пятьдесят,шестьдесят,семьдесят,восемьдесят,девяносто"
        sSpellHundreds = "сто,двести,тpиста,четыреста,пятьсот,шестьсот,семьсот,восемьсот,девятьсот"
        Dim sSpellThousands As String
        sSpellThousands = "тысяча,тысячи,тысяч"
        Dim sSpellMillions As String
        sSpellMillions = "миллион,миллиона,миллионов"
        Dim sSpellBillions As String
        sSpellBillions = "миллиард,миллиарда,миллиардов"

        ' The last three letters may select a language or currency and are then stripped. For
        ' example, "SPELLMONEYUSD" spells with dollar and cent forms and continues as SPELLMONEY.
        ' With no known suffix, the default ruble and kopeck forms apply.
        If Right$(sSpellEnding, 3) = "ENG" Then
            ' The English lists give four forms so that SpellNumber's fourth-form rule yields
            ' "dollars" for 21 while 1 stays "dollar".
            sCurrencyLevel1 = "dollar,dollars,dollars,dollars"
            sCurrencyLevel2 = "cent,cents,cents,cents"
            sSpellMale = "one,two,three,four,five,six,seven,eight,nine"
            sSpellFemale = "one,two,three,four,five,six,seven,eight,nine"
            sSpellNumerals = "ten,eleven,twelve,thirteen,fourteen,fifteen,sixteen,seventeen,eighteen,nineteen"
            sSpellTens = "ten,twenty,thirty,forty,fifty,sixty,seventy,eighty,ninety"
            sSpellHundreds = "one hundred,two hundred,three hundred,four hundred,five hundred,six hundred,seven hundred,eight hundred,nine hundred"
            ' English magnitude words do not decline, so all three forms are identical.
            sSpellThousands = "thousand,thousand,thousand"
            sSpellMillions = "million,million,million"
            sSpellBillions = "billion,billion,billion"
            sSpellEnding = RemoveRight(sSpellEnding, 3)
            sLanguage = "ENG"
        ElseIf Right$(sSpellEnding, 3) = "UAH" Then
            sCurrencyLevel1 = "гривня,гривны,гривень"
            sCurrencyLevel2 = "копейка,копейки,копеек"
            sSpellEnding = RemoveRight(sSpellEnding, 3)
            sLanguage = "UAH"
        ElseIf EqualsAny(Right$(sSpellEnding, 3), "BYR", "BYN") Then
            sCurrencyLevel1 = "белорусский рубль,белорусских рубля,белорусских рублей"
            sCurrencyLevel2 = "копейка,копейки,копеек"
            sSpellEnding = RemoveRight(sSpellEnding, 3)
            sLanguage = Right$(sSpellEnding, 3)
        ElseIf Right$(sSpellEnding, 3) = "USD" Then
            sCurrencyLevel1 = "доллар США,доллара США,долларов США"
            sCurrencyLevel2 = "цент,цента,центов"
            sSpellEnding = RemoveRight(sSpellEnding, 3)
            sLanguage = "USD"
        ElseIf Right$(sSpellEnding, 3) = "EUR" Then
            sCurrencyLevel1 = "евро,евро,евро"
            sCurrencyLevel2 = "евроцент,евроцента,евроцентов"
            sSpellEnding = RemoveRight(sSpellEnding, 3)
            sLanguage = "EUR"
        ElseIf EqualsAny(Right$(sSpellEnding, 3), "RUB", "RUR") Then
            sCurrencyLevel1 = "российский рубль,российских рубля,российских рублей"
            sCurrencyLevel2 = "копейка,копейки,копеек"
            sSpellEnding = RemoveRight(sSpellEnding, 3)
            sLanguage = Right$(sSpellEnding, 3)
        Else
            sCurrencyLevel1 = "рубль,рубля,рублей"
            sCurrencyLevel2 = "копейка,копейки,копеек"
        End If


        ' An empty name after stripping means the ending was only a currency or language code,
        ' e.g. "USD", which spells the full amount.
        If EqualsAny(sSpellEnding, "ПРОПИСЬЮ", "SPELL", "") Then
            sSpellResult = SpellNumber(sIn, True, True, sCurrencyLevel1, sCurrencyLevel2, sSpellMale, sSpellFemale, sSpellNumerals, sSpellTens, sSpellHundreds, sSpellThousands, sSpellMillions, sSpellBillions, True)


        ElseIf sSpellEnding = "SPELLMONEY" Then
            sSpellResult = SpellNumber(sIn, True, True, sCurrencyLevel1, sCurrencyLevel2, sSpellMale, sSpellFemale, sSpellNumerals, sSpellTens, sSpellHundreds, sSpellThousands, sSpellMillions, sSpellBillions, True)
            If sSpellResult > "" Then
                ' SPELLMONEY is the same phrase wrapped in parentheses; an empty phrase gets no
                ' brackets.
                sSpellResult = "(" & sSpellResult & ")"
            End If

            'Доллары только целые.
        ElseIf sSpellEnding = "SPELLMONEYINT" Then
            ' Kopeck display is off and no kopeck forms are passed, so only the integer amount and
            ' the main currency word appear.
            sSpellResult = SpellNumber(sIn, False, True, sCurrencyLevel1, "", sSpellMale, sSpellFemale, sSpellNumerals, sSpellTens, sSpellHundreds, sSpellThousands, sSpellMillions, sSpellBillions, True)


        ElseIf sSpellEnding = "SPELLMONEYDEC" Then
            ' Only the fraction is kept: the text after the last comma or dot is prefixed with
            ' "0,", so "125.40" becomes "0,40". With no main-unit forms, SpellNumber then prints
            ' just "40 копеек".
            sIn = "0," & AfterAnySubstrRev(sIn, True, ",", ".")
            sSpellResult = SpellNumber(sIn, True, True, "", sCurrencyLevel2, sSpellMale, sSpellFemale, sSpellNumerals, sSpellTens, sSpellHundreds, sSpellThousands, sSpellMillions, sSpellBillions, False)

        ElseIf sSpellEnding = "SPELLNUMBER" Then
            ' For a plain number, ",," supplies three empty currency forms, so a zero input still
            ' reads "Ноль"; the fractional part is not spelled because kopeck display is off.
            sSpellResult = SpellNumber(sIn, False, False, ",,", ",,", sSpellMale, sSpellFemale, sSpellNumerals, sSpellTens, sSpellHundreds, sSpellThousands, sSpellMillions, sSpellBillions, False)

            'Отбрасываем дробную часть.
        ElseIf sSpellEnding = "SPELLNUMBERINT" Then

            'Achtung! Отбросили копейки.
            sSpellResult = SpellNumber(BeforeAnySubstr(sIn, True, ",", "."), False, False, ",,", ",,", sSpellMale, sSpellFemale, sSpellNumerals, sSpellTens, sSpellHundreds, sSpellThousands, sSpellMillions, sSpellBillions, False)

        ElseIf EqualsAny(sSpellEnding, "SPELLDAY", "SPELLDAYS") Then
            ' Count nouns reuse the currency slot for their word forms and show no fraction: 22
            ' gives "Двадцать два дня".
            sSpellResult = SpellNumber(sIn, False, True, "день,дня,дней", ",,", sSpellMale, sSpellFemale, sSpellNumerals, sSpellTens, sSpellHundreds, sSpellThousands, sSpellMillions, sSpellBillions, False)

        ElseIf EqualsAny(sSpellEnding, "SPELLWORKDAYS") Then
            sSpellResult = SpellNumber(sIn, False, True, "рабочий день,рабочих дня,рабочих дней", ",,", sSpellMale, sSpellFemale, sSpellNumerals, sSpellTens, sSpellHundreds, sSpellThousands, sSpellMillions, sSpellBillions, False)

        ElseIf EqualsAny(sSpellEnding, "SPELLMETER", "SPELLMETERS") Then
            sSpellResult = SpellNumber(sIn, False, True, "метр,метра,метров", ",,", sSpellMale, sSpellFemale, sSpellNumerals, sSpellTens, sSpellHundreds, sSpellThousands, sSpellMillions, sSpellBillions, False)

        ElseIf EqualsAny(sSpellEnding, "SPELLSQUAREMETER", "SPELLSQUAREMETERS") Then
            sSpellResult = SpellNumber(sIn, False, True, "квадратный метр,квадратных метра,квадратных метров", ",,", sSpellMale, sSpellFemale, sSpellNumerals, sSpellTens, sSpellHundreds, sSpellThousands, sSpellMillions, sSpellBillions, False)

        ElseIf EqualsAny(sSpellEnding, "SPELLCUBICMETER", "SPELLCUBICALMETER", "SPELLCUBICMETERS", "SPELLCUBICALMETERS") Then
            sSpellResult = SpellNumber(sIn, False, True, "кубический метр,кубических метра,кубических метров", ",,", sSpellMale, sSpellFemale, sSpellNumerals, sSpellTens, sSpellHundreds, sSpellThousands, sSpellMillions, sSpellBillions, False)

        ElseIf EqualsAny(sSpellEnding, "SPELLGRAMM", "SPELLGRAMMS") Then
            sSpellResult = SpellNumber(sIn, False, True, "грамм,грамма,граммов", ",,", sSpellMale, sSpellFemale, sSpellNumerals, sSpellTens, sSpellHundreds, sSpellThousands, sSpellMillions, sSpellBillions, False)

        ElseIf EqualsAny(sSpellEnding, "SPELLKILOGRAMM", "SPELLKILOGRAMMS") Then
            sSpellResult = SpellNumber(sIn, False, True, "килограмм,килограмма,килограммов", "грамм,грамма,граммов", sSpellMale, sSpellFemale, sSpellNumerals, sSpellTens, sSpellHundreds, sSpellThousands, sSpellMillions, sSpellBillions, False)

        ElseIf EqualsAny(sSpellEnding, "SPELLTON", "SPELLTONS") Then
            sSpellResult = SpellNumber(sIn, False, True, "тонна,тонны,тонн", "килограмм,килограмма,килограммов", sSpellMale, sSpellFemale, sSpellNumerals, sSpellTens, sSpellHundreds, sSpellThousands, sSpellMillions, sSpellBillions, False)
            ' Тонна is feminine while the unit list is masculine, so "один" and "два" in front of
            ' it are corrected. The match ignores case to catch the capitalized first word, and
            ' the capital is then restored.
            sSpellResult = FirstCharToCapital(Replace(Replace(sSpellResult, "один тонна", "одна тонна", 1, , vbTextCompare), "два тонны", "две тонны", 1, , vbTextCompare))


        ElseIf EqualsAny(sSpellEnding, "SPELLDATE", "SPELLDATEFULL") Then
            ' The text value is converted implicitly to Date; text that is not a date raises an
            ' error and the result stays unassigned.
            sSpellResult = SpellDate(sIn, False)


        ElseIf sSpellEnding = "SPELLDATESHORT" Then
            sSpellResult = SpellDate(sIn, True)
            Debug.Assert(sSpellResult > "")


        ElseIf EqualsAny(sSpellEnding, "DATEFULL", "DATELONG") Then
            ' The long date follows the system culture. When that text is Cyrillic and contains a
            ' nominative Russian month name, it is rebuilt with the "dd MMMM yyyy" format plus "
            ' г.".
            sSpellResult = FormatDateTime(sIn, DateFormat.LongDate)

            If sSpellResult Like "*[А-я]*" Then
                If ContainsAnySubstrOfLine(sSpellResult, False, g_sMonthsRu, ",", False, 0, "") Then
                    sSpellResult = Format(CDate(sIn), "dd MMMM yyyy") & " г."
                    Debug.Assert(sSpellResult <> "0:00:00")
                End If
            End If

            ' For the ENG and UAH suffixes, the culture text is discarded and rebuilt as day,
            ' English month name and year, without zero padding.
            iDay = DateAndTime.Day(sIn)
            iMonth = DateAndTime.Month(sIn)
            iYear = DateAndTime.Year(sIn)

            If sLanguage = "ENG" Then
                sSpellResult = iDay & " " & GetArrayElement(Split(g_sMonthsEn, ","), iMonth - 1) & " " & iYear
            ElseIf sLanguage = "UAH" Then
                sSpellResult = iDay & " " & GetArrayElement(Split(g_sMonthsEn, ","), iMonth - 1) & " " & iYear
            End If


        ElseIf sSpellEnding = "DATESHORT" Then
            ' A fixed numeric form with two-digit day and month, independent of the culture's date
            ' order.
            sSpellResult = Format(CDate(sIn), "dd.MM.yyyy")


        ElseIf EqualsAny(sSpellEnding, "TIMEFULL", "TIMELONG") Then
            sSpellResult = FormatDateTime(sIn, DateFormat.LongTime)


        ElseIf sSpellEnding = "TIMESHORT" Then
            sSpellResult = FormatDateTime(CDate(sIn), DateFormat.ShortTime)


        ElseIf EqualsAny(sSpellEnding, "DATETIME", "TIME") Then
            ' Both DATETIME and TIME give only the 24-hour time HH:mm; the date part is dropped.
            sSpellResult = Format(CDate(sIn), "HH:mm")

        ElseIf sSpellEnding = "INITIALS" Then
            ' INITIALS keeps the first word and reduces each later word to its upper-cased first
            ' letter and a dot, so "Surname Name Patronymic" gives "Surname N.P.".
            sLine1 = Trim(BeforeSubstr(sIn, " ", False, 1, True, True, False, 0)) 'имена
            sLine2 = Trim(AfterSubstr(sIn, " ", False, 1, False, False, 1, 0)) 'инициалы
            arrTwoNames = Split(sLine2, " ")
            Debug.Assert(UBound(arrTwoNames) = 1 Or sIn = "" Or Day(Now) = 27)

            sSpellResult = sLine1
            For i = 0 To UBound(arrTwoNames)
                sLine3 = Left(arrTwoNames(i), 1)
                sSpellResult = IIf(sSpellResult > "", sSpellResult & " ", "") & UCase(sLine3) & "."
            Next i
            ' Replacing dot-space pairs joins the initials; the space after the surname survives
            ' because it follows a letter, not a dot.
            sSpellResult = Replace(sSpellResult, ". ", ".")


        ElseIf sSpellEnding = "INITIALS2" Then
            ' INITIALS2 takes the last word as the surname and places the initials of the words
            ' before it after it, so "Name Patronymic Surname" gives "Surname N.P.".
            sLine1 = Trim(AfterSubstrRev(sIn, " ", False, False, False, -1, 0)) 'инициалы
            sLine2 = Trim(RemoveEndSubstr(sIn, sLine1, False, True)) 'имена
            arrTwoNames = Split(sLine2, " ")
            'Двойные фамилии может и нет. Бывают двойные имена.
            Debug.Assert(UBound(arrTwoNames) = 1 Or sIn = "")
            sSpellResult = sLine1
            For i = 0 To UBound(arrTwoNames)
                sLine3 = Left(arrTwoNames(i), 1)
                sSpellResult = IIf(sSpellResult > "", sSpellResult & " ", "") & UCase(sLine3) & "."
            Next i
            sSpellResult = Replace(sSpellResult, ". ", ".")

        ElseIf sSpellEnding = "INITIALS3" Then
            sLine1 = Trim(BeforeSubstr(sIn, " ", False, 1, True, True, False, 0)) 'инициалы
            sLine2 = Trim(AfterSubstr(sIn, " ", False, 1, False, False, 1, 0)) 'имена
            arrTwoNames = Split(sLine2, " ")
            Debug.Assert(UBound(arrTwoNames) = 1 Or sIn = "")
            ' INITIALS3 splits like INITIALS but appends the initials without a space after the
            ' first word, giving "SurnameN.P.".
            sSpellResult = sLine1
            For i = 0 To UBound(arrTwoNames)
                sLine3 = Left(arrTwoNames(i), 1)
                sSpellResult = IIf(sSpellResult > "", sSpellResult, "") & UCase(sLine3) & "."
            Next i
            sSpellResult = Replace(sSpellResult, ". ", ".")

        ElseIf sSpellEnding = "LCASE" Then
            sSpellResult = LCase(vAmountOrOther)


        ElseIf sSpellEnding = "UCASE" Then
            sSpellResult = UCase(vAmountOrOther)


        ElseIf sSpellEnding Like "LEFT#*" Then
            ' The count follows the keyword: LEFT3 reads Val("3") and keeps the first three
            ' characters.
            l = Val(Mid(sSpellEnding, 5))
            sSpellResult = Left(vAmountOrOther, l)


        ElseIf sSpellEnding Like "RIGHT#*" Then
            ' Likewise RIGHT5 keeps the last five characters.
            r = Val(Mid(sSpellEnding, 6))
            sSpellResult = Right(vAmountOrOther, r)


            'Возвращает MID#<начальный символ>AND#<количество символов>
        ElseIf sSpellEnding Like "MID#*AND#*" Then
            ' Val stops at the first non-digit, so MID2AND3 gives start 2 from "2AND3" and length
            ' 3 from the text after AND. This pattern must stay ahead of the plain MID branch,
            ' which would also match it.
            n = Val(Mid(sSpellEnding, 4))
            r = Val(AfterSubstr(sSpellEnding, "AND", False, 1, False, False, 1, 0))
            sSpellResult = Mid(vAmountOrOther, n, r)

        ElseIf sSpellEnding Like "MID#*" Then
            ' Without AND, the value is taken from position n to the end.
            n = Val(Mid(sSpellEnding, 4))
            sSpellResult = Mid(vAmountOrOther, n)


        ElseIf sSpellEnding Like "LETTERSOVER#*" Then
            'Пропускаем.


        ElseIf sSpellEnding = "LETTERS" Then
            'Пропускаем.


        ElseIf sSpellEnding = "FOOTER" Then
            ' FOOTER only marks placement, so the value passes through unchanged.
            sSpellResult = vAmountOrOther


        ElseIf EqualsAny(sSpellEnding, "DATEDAY", "DAY") Then
            ' Day and month numbers are zero-padded to two digits, so 7 becomes "07".
            sSpellResult = Right("0" & DateAndTime.Day(MyCDate(sIn)), 2)


        ElseIf EqualsAny(sSpellEnding, "DATEMONTH", "MONTH") Then
            ' The month number 1-12 becomes a nominative name through the zero-based index month
            ' minus one, English for ENG and Russian otherwise.
            sSpellResult = DateAndTime.Month(MyCDate(sIn))

            If sLanguage = "ENG" Then
                sSpellResult = GetArrayElement(Split(g_sMonthsEn, ","), Val(sSpellResult) - 1)
            Else
                sSpellResult = GetArrayElement(Split(g_sMonthsRu, ","), Val(sSpellResult) - 1)
            End If


        ElseIf EqualsAny(sSpellEnding, "DATEYEAR", "YEAR") Then
            sSpellResult = DateAndTime.Year(MyCDate(sIn))


        ElseIf EqualsAny(sSpellEnding, "DATEMONTHSHORT", "MONTHSHORT") Then
            sSpellResult = Right("0" & DateAndTime.Month(MyCDate(sIn)), 2)


        ElseIf sSpellEnding = "NOFORMAT" Then
            sSpellResult = sIn
            ' Number formatting, when present, is removed first, and then only the part before the
            ' first comma or dot is kept.
            If ValueHasNumberFormat(sSpellResult) Then
                sSpellResult = RemoveNumberFormat(sSpellResult, "", False, False)
            End If
            sSpellResult = BeforeAnySubstr(sSpellResult, True, ",", ".")


        ElseIf sSpellEnding = "INT" Then
            ' INT keeps the text before the first comma or dot without converting it, so "12,75"
            ' gives "12".
            sSpellResult = BeforeAnySubstr(sIn, True, ",", ".")


        ElseIf sSpellEnding = "CODE128" Then


        ElseIf sSpellEnding = "EAN13" Then


        ElseIf sSpellEnding = "CODE39" Then

        End If

        ' The barcode endings produce nothing in this function, and in debug builds the assertion
        ' flags a QRCODE ending reaching it.
        Debug.Assert(sSpellEnding <> "QRCODE")

        ' Results other than initials pass through RemoveEndSubstr with "." at the end, so a
        ' trailing dot such as the one in " г." is affected; initials keep theirs.
        If StartsWith(sSpellEnding, "INITIALS", False) Then
            Debug.Assert(True)
        Else
            sSpellResult = RemoveEndSubstr(sSpellResult, ".", False, True)
        End If

        ProcessEndings = sSpellResult

    End Function


End Module
