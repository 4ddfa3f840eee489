' Text helpers for Russian and English wording, built as stateless functions in one module with no
' shared state. They cover several jobs: singular and plural forms, matching a Russian noun to a
' count, finding, replacing and removing whole words, and pulling street names, numbers and dates
' out of free text. They also proper-case names, spell amounts in Russian words, check identifiers
' in field and table expressions, and transliterate Cyrillic. Most of them call string helpers
' from MStrings and rely on Like patterns with Cyrillic and Latin character classes. Many use On
' Error Resume Next, so a failing step is skipped and the function returns whatever it has built
' so far, often "" or False. Several groups chain together: ReplaceWholeWord does the work for the
' Remove functions, the GetWordsBeforePunctMarks pair feeds FindStreetByPrefix and
' GetWordsBeforeOrAfter, and SpellNumber hands a shared digit array to Parse and Declension.
#Region "Imports"

Imports GarvaNor.MStrings

#End Region

''' <summary>
''' Members of a Module are shared, and the MStrings import lets helpers such as EndsWith, Contains
''' and LikesAny be called unqualified.
''' </summary>
Public Module MWords

#Region "Базовые функции по плюрализации и выявлению"

    ''' <summary>
    ''' Возвращает множественное число английского слова.
    ''' </summary>
    Public Function Plural(ByVal sSingular As String) As String

        ' Three suffix rules, checked in order: a final "y" becomes "ies" ("Company" →
        ' "Companies"), a final "s" gets "es" ("Address" → "Addresses"), and anything else gets
        ' "s" ("Order" → "Orders").
        If EndsWith(sSingular, "y") Then
            Return Left(sSingular, Len(sSingular) - 1) + "ies"
        ElseIf EndsWith(sSingular, "s") Then
            Return sSingular + "es"
        Else
            Return sSingular + "s"
        End If

    End Function

    ''' <summary>
    ''' Reverses Plural. Names whose last character is Cyrillic go to SingularRus, and the rest are
    ''' handled with English suffix rules.
    ''' </summary>
    Function Singular(ByVal sPlural As String) As String

        ' If a step raises an error it is skipped and the current sSingular is returned, which is
        ' "" at worst.
        On Error Resume Next

        Dim sSingular As String

        sSingular = ""

        ' The class runs from "А" to "я", so a name counts as Russian when its last character is
        ' Cyrillic.
        If sPlural Like "*[А-я]" Then

            sSingular = SingularRus(sPlural)

        Else

            ' "Categories" → "Category". The "es" branch is tested before the plain "s" branch, so
            ' "es" words never reach the plain rule.
            If EndsWith(sPlural, "ies") Then
                sSingular = Left(sPlural, Len(sPlural) - 3) & "y"
            ElseIf EndsWith(sPlural, "es") Then
                ' Only two "es" words get a result: "Stores" is returned unchanged, and names
                ' ending in "Invoices" lose just the final "s". Any other word ending in "es"
                ' passes neither test and comes back as "".
                Debug.Assert(sPlural Like "*Invoices" Or sPlural = "Stores")
                If sPlural = "Stores" Then
                    sSingular = sPlural
                ElseIf sPlural Like "*Invoices" Then
                    sSingular = Left(sPlural, Len(sPlural) - 1)
                End If
            ElseIf EndsWith(sPlural, "s") Then
                sSingular = Left(sPlural, Len(sPlural) - 1)
            Else
                sSingular = sPlural
            End If

        End If

        Return sSingular

    End Function

    ''' <summary>
    ''' The lookup is case-insensitive because the Select compares LCase(sPlural) against the
    ''' lower-case keys. Known words return a capitalised singular from the table, and unknown words
    ''' fall to the suffix rules in Case Else.
    ''' </summary>
    Function SingularRus(ByVal sPlural As String) As String

        Dim sSingular As String

        Select Case LCase(sPlural)

            Case "объявления"
                sSingular = "Объявление"
            Case "клиенты"
                sSingular = "Клиент"
            Case "контрагенты"
                sSingular = "Контрагент"
            Case "константы"
                sSingular = "Константа"
            Case "партнеры"
                sSingular = "Партнер"
            Case "контакты"
                sSingular = "Контакт"
            Case "мероприятия"
                sSingular = "Мероприятие"
            Case "услуги"
                sSingular = "Услуга"
            Case "Продукты"
                sSingular = "Продукт"
            Case "Заказы"
                sSingular = "Заказ"
            Case "сделки"
                sSingular = "Сделка"
            Case "договоры", "договора"
                sSingular = "Договор"
            Case "счета"
                sSingular = "Счет"
            Case "продажи"
                sSingular = "Продажа"
            Case "платежи"
                sSingular = "Платеж"
            Case "сотрудники"
                sSingular = "Сотрудник"
            Case "книги"
                sSingular = "Книга"
            Case "читатели"
                sSingular = "Читатель"
            Case "авторы"
                sSingular = "Автор"
            Case Else
                ' Suffix fallback: a final "ии" becomes "ия" ("категории" → "категория"), and a
                ' final "ы" or "а" is dropped ("товары" → "товар"). Any other word is returned
                ' unchanged.
                If LCase(sPlural) Like "*ии" Then
                    sSingular = Left(sPlural, Len(sPlural) - 1) & "я"
                ElseIf EndsWithAny(LCase(sPlural), "ы", "а") Then
                    sSingular = Left(sPlural, Len(sPlural) - 1)
                Else
                    sSingular = sPlural
                End If
        End Select

        Return sSingular

    End Function

    ''' <summary>
    ''' Picks the noun form that agrees with a count. Counts 0–20 are listed explicitly. Larger
    ''' counts recurse on their last one or two digits, so 21 behaves like 1 and 112 like 12. A
    ''' negative count matches no Case and returns "".
    ''' </summary>
    Function DeclineRusWordAd(ByVal lNumber As Integer) As String

        Dim sSin As String

        sSin = ""

        Select Case lNumber

            Case 1
                sSin = "объявления"
            Case 0, 2, 3, 4
                sSin = "объявлений"

            Case 5, 6, 7, 8, 9
                sSin = "объявлений"
            Case 10, 11, 12, 13, 14, 15, 16, 17, 18, 19
                sSin = "объявлений"
            Case 20
                sSin = "объявлений"
            ' Right(lNumber, n) gives a string, which is converted back to Integer for the
            ' recursive call. A two-digit number recurses on its last digit (23 → 3). Longer
            ' numbers recurse on their last two digits (121 → 21 → 1, and 100 → "00" → 0).
            Case Is > 20

                If Len(CStr(lNumber)) = 2 Then
                    sSin = DeclineRusWordAd(Right(lNumber, 1))
                ElseIf Len(CStr(lNumber)) > 2 Then
                    sSin = DeclineRusWordAd(Right(lNumber, 2))
                End If

        End Select

        DeclineRusWordAd = sSin

    End Function

    ''' <summary>
    ''' Uses the same digit scheme as DeclineRusWordAd but returns "объявление" for 1, "объявления"
    ''' for 2–4 and "объявлений" otherwise. For example, 22 → 2 → "объявления".
    ''' </summary>
    Function DeclineRusWordAd2(ByVal lNumber As Integer) As String

        Dim sSin As String

        sSin = ""

        Select Case lNumber

            Case 1
                sSin = "объявление"
            Case 2, 3, 4
                sSin = "объявления"

            Case 0, 5, 6, 7, 8, 9
                sSin = "объявлений"
            Case 10, 11, 12, 13, 14, 15, 16, 17, 18, 19
                sSin = "объявлений"
            Case 20
                sSin = "объявлений"
            Case Is > 20

                If Len(CStr(lNumber)) = 2 Then
                    sSin = DeclineRusWordAd2(Right(lNumber, 1))
                ElseIf Len(CStr(lNumber)) > 2 Then
                    sSin = DeclineRusWordAd2(Right(lNumber, 2))
                End If

        End Select

        DeclineRusWordAd2 = sSin

    End Function

    ''' <summary>
    ''' Form of "ссылка" for a count. For example, 31 → 1 → "ссылка", 104 → 4 → "ссылки", and 111 →
    ''' 11 → "ссылок".
    ''' </summary>
    Function DeclineRusWordRef(ByVal lNumber As Integer) As String

        Dim sSin As String

        sSin = ""

        Select Case lNumber

            Case 0, 5, 6, 7, 8, 9
                sSin = "ссылок"
            Case 10, 11, 12, 13, 14, 15, 16, 17, 18, 19
                sSin = "ссылок"
            Case 20
                sSin = "ссылок"
            Case 1
                sSin = "ссылка"
            Case 2, 3, 4
                sSin = "ссылки"
            Case Is > 20

                If Len(CStr(lNumber)) = 2 Then
                    sSin = DeclineRusWordRef(Right(lNumber, 1))
                ElseIf Len(CStr(lNumber)) > 2 Then
                    sSin = DeclineRusWordRef(Right(lNumber, 2))
                End If

        End Select

        DeclineRusWordRef = sSin

    End Function

    ''' <summary>
    ''' Form of "запись" for a count. For example, 23 → 3 → "записи" and 1012 → 12 → "записей".
    ''' </summary>
    Function DeclineRusWordRecord(ByVal lNumber As Integer) As String

        Dim sSin As String

        sSin = ""

        Select Case lNumber

            Case 0, 5, 6, 7, 8, 9
                sSin = "записей"
            Case 10, 11, 12, 13, 14, 15, 16, 17, 18, 19
                sSin = "записей"
            Case 20
                sSin = "записей"
            Case 1
                sSin = "запись"
            Case 2, 3, 4
                sSin = "записи"
            Case Is > 20

                If Len(CStr(lNumber)) = 2 Then
                    sSin = DeclineRusWordRecord(Right(lNumber, 1))
                ElseIf Len(CStr(lNumber)) > 2 Then
                    sSin = DeclineRusWordRecord(Right(lNumber, 2))
                End If

        End Select

        DeclineRusWordRecord = sSin

    End Function

    ''' <summary>
    ''' Only two forms exist here: "раза" after 2–4 and "раз" for everything else, including 1 (for
    ''' example, 42 → 2 → "раза").
    ''' </summary>
    Function DeclineRusWordTimes(ByVal lNumber As Integer) As String

        Dim sSin As String

        sSin = ""

        Select Case lNumber

            Case 0, 1, 5, 6, 7, 8, 9
                sSin = "раз"
            Case 10, 11, 12, 13, 14, 15, 16, 17, 18, 19
                sSin = "раз"
            Case 20
                sSin = "раз"
            Case 2, 3, 4
                sSin = "раза"
            Case Is > 20

                If Len(CStr(lNumber)) = 2 Then
                    sSin = DeclineRusWordTimes(Right(lNumber, 1))
                ElseIf Len(CStr(lNumber)) > 2 Then
                    sSin = DeclineRusWordTimes(Right(lNumber, 2))
                End If

        End Select

        DeclineRusWordTimes = sSin

    End Function

    ''' <summary>
    ''' Form of "год" for a count. For example, 21 → 1 → "год", 33 → 3 → "года", and 115 → 15 →
    ''' "лет".
    ''' </summary>
    Function DeclineRusWordYears(ByVal lNumber As Integer) As String

        Dim sSin As String

        sSin = ""

        Select Case lNumber

            Case 0
                sSin = "лет"
            Case 1
                sSin = "год"
            Case 2, 3, 4
                sSin = "года"
            Case 5, 6, 7, 8, 9
                sSin = "лет"
            Case 10, 11, 12, 13, 14, 15, 16, 17, 18, 19
                sSin = "лет"
            Case 20
                sSin = "лет"
            Case Is > 20

                If Len(CStr(lNumber)) = 2 Then
                    sSin = DeclineRusWordYears(Right(lNumber, 1))
                ElseIf Len(CStr(lNumber)) > 2 Then
                    sSin = DeclineRusWordYears(Right(lNumber, 2))
                End If

        End Select

        DeclineRusWordYears = sSin

    End Function

    ''' <summary>
    ''' Form of "строка" for a count. For example, 1 → "строка", 52 → 2 → "строки", and 211 → 11 →
    ''' "строк".
    ''' </summary>
    Function DeclineRusWordRow(ByVal lNumber As Integer) As String

        Dim sSin As String

        sSin = ""

        Select Case lNumber

            Case 0, 5, 6, 7, 8, 9
                sSin = "строк"
            Case 10, 11, 12, 13, 14, 15, 16, 17, 18, 19
                sSin = "строк"
            Case 20
                sSin = "строк"
            Case 1
                sSin = "строка"
            Case 2, 3, 4
                sSin = "строки"
            Case Is > 20

                If Len(CStr(lNumber)) = 2 Then
                    sSin = DeclineRusWordRow(Right(lNumber, 1))
                ElseIf Len(CStr(lNumber)) > 2 Then
                    sSin = DeclineRusWordRow(Right(lNumber, 2))
                End If

        End Select

        DeclineRusWordRow = sSin

    End Function

#End Region

#Region "Обрезание слов целиком"

    ''' <summary>
    ''' Returns True as soon as one of the words occurs as a whole word. The boundary class treats
    ''' anything that is not a Latin or Cyrillic letter, a digit or "_" as a separator. An empty
    ''' word list leaves the loop unrun and returns False.
    ''' </summary>
    Public Function ContainsAnyWholeWord(ByVal sString As String, ByVal bMatchCase As Boolean, ParamArray a_sWords() As String) As Boolean

        Dim i As Integer

        ContainsAnyWholeWord = False

        For i = 0 To UBound(a_sWords)

            If MStrings.ContainsWholeWord(sString, a_sWords(i), bMatchCase, "[!A-zА-я0-9_]") Then
                ContainsAnyWholeWord = True
                Exit For
            End If

        Next

    End Function

    ''' <summary>
    ''' Replaces occurrences of sWord that stand alone. A match counts only when the characters on
    ''' both sides match sNotWordChar, pass SpecialCharPresent, or are the edge of the string.
    ''' iCount above 1 reruns the whole replacement that many extra times.
    ''' </summary>
    Public Function ReplaceWholeWord(ByVal sString As String, _
                                     ByVal sWord As String, _
                                     ByVal sReplaceWith As String, _
                                     Optional ByVal bMatchCase As Boolean = False, _
                                     Optional ByVal bConsiderDotInTheEnd As Boolean = False, _
                                     Optional ByVal iCount As Integer = 1, Optional ByVal sNotWordChar As String = "[!A-zА-я0-9_]") As String

        Dim lInd As Integer

        On Error Resume Next

        ' An empty word would match at every position, so the input is returned as is.
        If sWord = "" Then ReplaceWholeWord = sString : Exit Function

        Dim sBefore As String, sAfter As String, sLeftChar As String, sRightChar As String

        ReplaceWholeWord = sString

        ' A string that is exactly the word is replaced wholesale, without scanning. When
        ' bMatchCase is False, the comparison is made in upper case.
        If ReplaceWholeWord = sWord Then
            ReplaceWholeWord = sReplaceWith
        ElseIf Not bMatchCase And UCase(ReplaceWholeWord) = UCase(sWord) Then
            ReplaceWholeWord = sReplaceWith
        ElseIf Contains(ReplaceWholeWord, sWord, bMatchCase) Then

            Dim i As Integer

            i = 0
            Do

                ' Each search starts one character after the last position. Matches that fail the
                ' boundary test are skipped this way and are not re-tested.
                lInd = InStr(lInd + 1, ReplaceWholeWord, sWord, IIf(bMatchCase, vbBinaryCompare, vbTextCompare))

                If lInd > 0 Then

                    sBefore = Left(ReplaceWholeWord, lInd - 1)
                    sAfter = Mid(ReplaceWholeWord, lInd + Len(sWord))
                    sLeftChar = Right(sBefore, 1)
                    sRightChar = Left(sAfter, 1)

                    ' Example: in "cat catalog cat", the "cat" inside "catalog" has "a" on its
                    ' right, so it is left alone. Only the first and last occurrences are
                    ' replaced.
                    If (sLeftChar Like sNotWordChar Or SpecialCharPresent(sLeftChar) Or sLeftChar = "") And _
                       (sRightChar Like sNotWordChar Or SpecialCharPresent(sRightChar) Or sRightChar = "") Then

                        ' When a word between two spaces is deleted, the rest of the string is
                        ' trimmed so that no double space remains. For example, removing "foo"
                        ' from "a foo b" gives "a b".
                        If sLeftChar = " " And sRightChar = " " And sReplaceWith = "" Then
                            ReplaceWholeWord = sBefore & sReplaceWith & Trim(sAfter)
                        Else
                            ReplaceWholeWord = sBefore & sReplaceWith & sAfter
                        End If

                        ' Moving past the inserted text stops the next search from finding sWord
                        ' inside sReplaceWith, for example when "cat" is replaced by "cats".
                        lInd = lInd + Len(sReplaceWith)
                    End If
                Else
                    Exit Do
                End If
                i = i + 1

            Loop While i <= 333
            ' The loop makes at most 334 passes, so this assertion flags strings that reach that
            ' cap.
            Debug.Assert(i < 334)

        End If

        Dim j As Integer
        ' Every extra pass calls the function again with the default non-word class, whatever
        ' sNotWordChar was given.
        For j = 2 To iCount

            ReplaceWholeWord = ReplaceWholeWord(ReplaceWholeWord, sWord, sReplaceWith, bMatchCase, bConsiderDotInTheEnd)

        Next

    End Function

    ''' <summary>
    ''' Applies ReplaceWholeWord for each word in order, always on the result of the previous word.
    ''' A later word can therefore match text that an earlier replacement inserted.
    ''' </summary>
    Function ReplaceWholeWords(ByVal sString As String, ByVal bMatchCase As Boolean, _
                               ByVal sReplaceWith As String, ParamArray a_sWords() As String) As String

        Dim i As Integer

        ReplaceWholeWords = sString

        For i = 0 To UBound(a_sWords)

            ReplaceWholeWords = ReplaceWholeWord(ReplaceWholeWords, a_sWords(i), sReplaceWith, bMatchCase, False)

        Next

    End Function

    ''' <summary>
    ''' Deletes sWord as a whole word in up to 1000 passes. Each pass first tries the cheap cases:
    ''' the whole string, the word at the start followed by a separator, or the word at the end
    ''' preceded by one. Only then does it fall back to ReplaceWholeWord. The loop ends when no case
    ''' applies.
    ''' </summary>
    Function RemoveWholeWord(ByVal sString As String, ByVal sWord As String, _
                             Optional ByVal bMatchCase As Boolean = False) As String

        Dim lInd As Integer

        RemoveWholeWord = sString

        For lInd = 0 To 999

            If RemoveWholeWord = sWord Then
                RemoveWholeWord = ""
            ElseIf Not bMatchCase And UCase(RemoveWholeWord) = UCase(sWord) Then
                RemoveWholeWord = ""
            ElseIf LikesAny(RemoveWholeWord, bMatchCase, sWord & "[!A-zА-я0-9_]*", bMatchCase) Then
                RemoveWholeWord = Mid(RemoveWholeWord, Len(sWord) + 1)
            ElseIf LikesAny(RemoveWholeWord, bMatchCase, "*[!A-zА-я0-9_]" & sWord, bMatchCase) Then
                RemoveWholeWord = Left(RemoveWholeWord, Len(RemoveWholeWord) - Len(sWord))
            ElseIf Contains(sString, sWord, bMatchCase) Then
                RemoveWholeWord = ReplaceWholeWord(RemoveWholeWord, sWord, "", bMatchCase)
            Else
                Exit For
            End If

        Next

        ' The separator left behind by a start or end cut can leave double spaces, and a single
        ' Replace pass collapses them.
        RemoveWholeWord = Replace(RemoveWholeWord, "  ", " ")

    End Function

    ''' <summary>
    ''' Does the same work as RemoveWholeWord for several words. Empty entries are skipped, and each
    ''' word is removed repeatedly until none of the four cases matches any more.
    ''' </summary>
    Function RemoveWholeWords(ByVal sString As String, ByVal bMatchCase As Boolean, ParamArray a_sSubstrs() As String) As String

        Dim i As Integer

        RemoveWholeWords = sString

        For i = 0 To UBound(a_sSubstrs)

            If a_sSubstrs(i) > "" Then

                Do
                    If RemoveWholeWords = a_sSubstrs(i) Then
                        RemoveWholeWords = ""
                    ElseIf Not bMatchCase And UCase(RemoveWholeWords) = UCase(a_sSubstrs(i)) Then
                        RemoveWholeWords = ""
                    ElseIf LikesAny(RemoveWholeWords, bMatchCase, a_sSubstrs(i) & "[!A-zА-я0-9_]*", bMatchCase) Then
                        RemoveWholeWords = Mid(RemoveWholeWords, Len(a_sSubstrs(i)) + 1)
                    ElseIf LikesAny(RemoveWholeWords, bMatchCase, "*[!A-zА-я0-9_]" & a_sSubstrs(i), bMatchCase) Then
                        RemoveWholeWords = Left(RemoveWholeWords, Len(RemoveWholeWords) - Len(a_sSubstrs(i)))
                    ElseIf LikesAny(RemoveWholeWords, bMatchCase, "*[!A-zА-я0-9_]" & a_sSubstrs(i) & "[!A-zА-я0-9_]*") Then
                        RemoveWholeWords = ReplaceWholeWord(RemoveWholeWords, a_sSubstrs(i), "", bMatchCase)
                    Else
                        Exit Do
                    End If
                Loop

            End If

        Next

        RemoveWholeWords = Replace(RemoveWholeWords, "  ", " ")

    End Function

    ''' <summary>
    ''' Returns the leading run of characters that IsChar accepts, with the two exception characters
    ''' and, optionally, digits counted as word characters. If the first character is rejected, or
    ''' every character is accepted, the result is the whole trimmed text cut before the first CR or
    ''' LF.
    ''' </summary>
    Public Function GetStartingWord(ByVal sString As String, Optional ByVal sException1 As String = "", Optional ByVal sException2 As String = "", Optional ByVal bConsiderNumChars As Boolean = False) As String

        Dim i As Integer, sChar As String

        GetStartingWord = ""

        Dim sTemp As String

        sTemp = Trim(sString)

        For i = 1 To Len(sTemp)

            sChar = Mid(sTemp, i, 1)

            If Not IsChar(sChar, bConsiderNumChars, sException1, sException2) Then
                GetStartingWord = Trim(Left(sTemp, i - 1))
                Exit For
            End If

        Next

        If GetStartingWord = "" Then

            GetStartingWord = sTemp

            GetStartingWord = BeforeAnySubstr(GetStartingWord, True, vbCr, vbLf)

        End If

    End Function

    ''' <summary>
    ''' If a line break appears within the first 34 characters, the trimmed first line is returned
    ''' as the phrase. Otherwise the result is the first word.
    ''' </summary>
    Function GetStartingPhrase(ByVal sString As String, Optional ByVal sException1 As String = "", Optional ByVal sException2 As String = "", Optional ByVal bConsiderNumChars As Boolean = False) As String

        Dim lCrLfInd As Integer

        lCrLfInd = GetNearestSubstrIn(sString, True, vbCr, vbLf)

        If lCrLfInd > 0 And lCrLfInd < 35 Then

            GetStartingPhrase = MyTrim(Left(sString, lCrLfInd))

        Else
            GetStartingPhrase = GetStartingWord(sString, sException1, sException2, bConsiderNumChars)
        End If

    End Function

    ''' <summary>
    ''' Scans backwards to the last non-word character and returns what follows it. A hyphen hits
    ''' the empty branch and is kept, so "Санкт-Петербург" comes back as one word. If nothing is
    ''' found, or only the last character is rejected, the whole trimmed string is returned.
    ''' </summary>
    Function GetEndingWord(ByVal sString As String, Optional ByVal sException1 As String = "", Optional ByVal sException2 As String = "", Optional ByVal sException3 As String = "") As String

        Dim i As Integer, sChar As String

        GetEndingWord = ""

        Dim sTemp As String

        sTemp = Trim(sString)

        For i = Len(sTemp) To 1 Step -1

            sChar = Mid(sTemp, i, 1)

            If sChar = "-" Then

            ElseIf Not IsChar(sChar, False, sException1, sException2, sException3) Then
                GetEndingWord = Trim(Mid(sTemp, i + 1))
                Exit For
            End If

        Next

        If GetEndingWord = "" Then
            GetEndingWord = sTemp
        End If

    End Function

    ''' <summary>
    ''' Finds sSubstring case-insensitively and widens it to the surrounding word. Both scans stop
    ''' at a non-word character, a hyphen, "@" or a special character.
    ''' </summary>
    Public Function GetWholeWord(ByVal sString As String, ByVal sSubstring As String) As String

        Dim lInd As Integer, lInd0 As Integer, sChar As String

        On Error Resume Next

        lInd = InStr(1, sString, sSubstring, vbTextCompare)

        If lInd = 0 Then GetWholeWord = "" : Exit Function

        Dim i As Integer
        Dim j As Integer

        j = lInd + Len(sSubstring)

        ' Example: for "tel: abc123 x" and "c12", the match is at 8. The left scan stops at the
        ' space at 5, so the word starts at 6. The right scan stops at the space at 12, giving
        ' "abc123".
        For i = lInd - 1 To 1 Step -1

            sChar = Mid(sString, i, 1)

            If Not sChar Like "[A-zА-я0-9_]" Or sChar = "-" Or sChar = "@" Or SpecialCharPresent(sChar) Then
                lInd0 = i + 1
                Exit For
            End If

        Next

        ' lInd0 stays 0 when the match is at position 1 or the word runs back to the start of the
        ' string. In that case "" is returned.
        If lInd0 = 0 Then GetWholeWord = "" : Exit Function

        ' Once the index passes the end of the string, Mid returns "", and the end of the word is
        ' set to just past the last character.
        For i = j To 32766

            sChar = Mid(sString, i, 1)

            If sChar > "" Then

                If Not sChar Like "[A-zА-я0-9_]" Or sChar = "-" Or sChar = "@" Or SpecialCharPresent(sChar) Then
                    lInd = i
                    Exit For
                End If
            Else
                lInd = Len(sString) + 1
                Exit For
            End If
        Next

        GetWholeWord = Mid(sString, lInd0, fNoLess(lInd - lInd0))

    End Function

    ''' <summary>
    ''' Returns the position of the first case-insensitive occurrence whose left and right
    ''' neighbours are not word characters. Digits, "@", "_" and "-" count as word characters here.
    ''' The result is 0 when there is none.
    ''' </summary>
    Function GetWholeWordIn(ByVal sString As String, ByVal sSubstring As String, Optional ByVal lStart As Integer = 1) As Integer

        Dim lInd As Integer

        On Error Resume Next

        ' A start of 1 is turned into 0 because the loop searches from lInd + 1. Any other lStart
        ' makes the search begin one character after it.
        If lStart = 1 Then lStart = 0
        lInd = lStart

        Do

            lInd = InStr(lInd + 1, sString, sSubstring, vbTextCompare)

            If lInd > 0 Then

                Dim sLeftChar As String, sRightChar As String

                sLeftChar = Mid(sString, lInd - 1, 1)
                sRightChar = Mid(sString, lInd + Len(sSubstring), 1)

                If Not IsChar(sLeftChar, True, "@", "_", "-") And Not IsChar(sRightChar, True, "@", "_", "-") Then
                    GetWholeWordIn = lInd
                    Exit Function
                End If
            Else
                Exit Do
            End If
        Loop

    End Function

    ''' <summary>
    ''' Returns a window of text around the first case-sensitive occurrence: by default 5 characters
    ''' before it and 8 after. The window is not widened to word boundaries.
    ''' </summary>
    Function GetWholeWordWithContext(ByVal sString As String, ByVal sSubstring As String, Optional ByVal iLeftNumberOfChars As Integer = 5, Optional ByVal iRightNumberOfChars As Integer = 8) As String

        GetWholeWordWithContext = ""

        If sString = "" Or sSubstring = "" Then GetWholeWordWithContext = "" : Exit Function

        GetWholeWordWithContext = ""

        ' The Like pre-check treats sSubstring as a pattern, so wildcard characters in it affect
        ' whether the window is taken at all.
        If sString Like "*" & sSubstring & "*" Then

            Dim lInd As Integer, lStart As Integer

            lInd = InStr(sString, sSubstring, vbBinaryCompare)

            If lInd > 0 Then
                lStart = fNoLess(lInd - iLeftNumberOfChars)
                GetWholeWordWithContext = Mid(sString, lStart, iLeftNumberOfChars + Len(sSubstring) + iRightNumberOfChars)
            End If

        End If

    End Function

    ''' <summary>
    ''' Returns the letters that start at the match of sContext. A "не" just before the match turns
    ''' it into a joined negative, such as "не" + "Оплачен" → "неоплачен".
    ''' </summary>
    Function GetWholePhrase(ByVal sString As String, ByVal sContext As String, Optional ByVal bMatchCase As Boolean = False) As String

        Dim lInd As Integer, sBefore As String, sAfter As String

        GetWholePhrase = ""

        ' Maps bMatchCase to a compare mode: Not False is True, CInt gives −1 and Abs gives 1
        ' (text compare), while Not True gives 0 (binary compare).
        lInd = InStr(1, sString, sContext, Math.Abs(CInt(Not bMatchCase)))

        If lInd > 0 Then

            sBefore = Trim(Left(sString, lInd - 1))

            sAfter = Mid(sString, lInd)
            sAfter = BeforePattern(sAfter, "[!A-zА-я]", False)

            If SubstringCount(sAfter, " ", True, Nothing) > 1 Then
                sAfter = BeforeSubstrEx(sAfter, " ", , 2)
            End If

            ' sBefore is trimmed, so "не" followed by a space still matches. The result joins "не"
            ' to the lower-cased word with no space.
            If EndsWith(sBefore, "не") Then
                GetWholePhrase = "не" & LCase(sAfter)
            Else
                GetWholePhrase = sAfter
            End If

        End If

    End Function

#End Region

#Region "Получение слов из сожержания после знаков пунктуации"

    ''' <summary>
    ''' Collects the leading run of Russian text up to the first punctuation mark. Up to two leading
    ''' punctuation characters are skipped first. Digits are allowed only as the first two
    ''' characters, so "5-я" or "12 Мая" can start the run.
    ''' </summary>
    Function GetWordsBeforePunctMarks(ByVal sString As String) As String

        Dim i As Integer, sChar As String

        GetWordsBeforePunctMarks = ""

        Dim sTemp As String

        sTemp = Trim(sString)

        If IsPunctMarkChar(Left(sTemp, 1)) Then sTemp = Trim(Mid(sTemp, 2))
        If IsPunctMarkChar(Left(sTemp, 1)) Then sTemp = Trim(Mid(sTemp, 2))

        For i = 1 To Len(sTemp)

            sChar = Mid(sTemp, i, 1)

            If IsRusChar(sChar) Then
                GetWordsBeforePunctMarks = GetWordsBeforePunctMarks + sChar
            ElseIf IsNumChar(sChar) And (i = 1 Or i = 2) Then
                GetWordsBeforePunctMarks = GetWordsBeforePunctMarks + sChar
            ElseIf sChar = "-" Then
                ' A hyphen is kept only when a capital and a lower-case Cyrillic letter follow it,
                ' as in "Ростов-На…".
                If Mid(sTemp, i + 1, 2) Like "[А-Я][а-я]" Then
                    GetWordsBeforePunctMarks = GetWordsBeforePunctMarks + sChar
                Else
                    Exit For
                End If
            ElseIf sChar = "." Then
                ' A dot is kept only when a capitalised Cyrillic word follows, with or without a
                ' space. That keeps abbreviations such as "Св. Петра" and stops at sentence ends.
                If LikesAny(Mid(sTemp, i + 1, 3), True, "[А-Я][а-я][а-я]", " [А-Я][а-я]") Then
                    GetWordsBeforePunctMarks = GetWordsBeforePunctMarks + sChar
                Else
                    Exit For
                End If
            ElseIf sChar = " " Then
                ' A space is kept only when at least two Cyrillic letters follow. Otherwise the
                ' run ends, as with "Ленина, д. 5" → "Ленина".
                If Mid(sTemp, i + 1, 2) Like "[А-я][а-я]" Then
                    GetWordsBeforePunctMarks = GetWordsBeforePunctMarks + sChar
                Else
                    Exit For
                End If
            Else
                Exit For
            End If

        Next

        GetWordsBeforePunctMarks = Trim(GetWordsBeforePunctMarks)

        ' A trailing one-character token such as " д" is cut off together with its space.
        If GetWordsBeforePunctMarks Like "* ?" Then GetWordsBeforePunctMarks = Left(GetWordsBeforePunctMarks, Len(GetWordsBeforePunctMarks) - 2)

    End Function

    ''' <summary>
    ''' Mirror of GetWordsBeforePunctMarks: it scans backwards from the end after dropping up to two
    ''' trailing punctuation characters.
    ''' </summary>
    Function GetWordsBeforePunctMarksRev(ByVal sString As String) As String

        Dim i As Integer, sChar As String

        GetWordsBeforePunctMarksRev = ""

        Dim sTemp As String

        sTemp = Trim(sString)

        If IsPunctMarkChar(Right(sTemp, 1)) Then sTemp = Trim(Left(sTemp, Len(sTemp) - 1))
        If IsPunctMarkChar(Right(sTemp, 1)) Then sTemp = Trim(Left(sTemp, Len(sTemp) - 1))

        For i = Len(sTemp) To 1 Step -1

            sChar = Mid(sTemp, i, 1)

            If IsRusChar(sChar) Then
                GetWordsBeforePunctMarksRev = sChar + GetWordsBeforePunctMarksRev
            ElseIf sChar = "-" Then
                ' A hyphen is kept when two lower-case letters precede it, or when it is part of
                ' an ordinal ending such as "2-я".
                If LCase(Mid(sTemp, fNoLess(i - 2), 2)) Like "[а-я][а-я]" Then
                    GetWordsBeforePunctMarksRev = sChar + GetWordsBeforePunctMarksRev
                ElseIf LCase(Mid(sTemp, fNoLess(i - 1))) Like "#-я" Then
                    GetWordsBeforePunctMarksRev = sChar + GetWordsBeforePunctMarksRev
                Else
                    Exit For
                End If
            ElseIf sChar = "." Then
                If LCase(Mid(sTemp, fNoLess(i - 2), 2)) Like "[а-я][а-я]" Then
                    GetWordsBeforePunctMarksRev = sChar + GetWordsBeforePunctMarksRev
                Else
                    Exit For
                End If
            ElseIf sChar = " " Then
                ' A space is kept only when the word ending just before it starts with a Russian
                ' capital. The run therefore grows over capitalised words such as "Большая
                ' Садовая" and stops at lower-case words.
                If FirstCharIsRusCapital(GetEndingWord(Left(sTemp, i))) Then
                    GetWordsBeforePunctMarksRev = sChar + GetWordsBeforePunctMarksRev
                Else
                    Exit For
                End If
            ElseIf IsNumeric(sChar) Then
                If LikesAny(Mid(sTemp, i), False, "#-я", "##-я") Then
                    GetWordsBeforePunctMarksRev = sChar + GetWordsBeforePunctMarksRev
                Else
                    Exit For
                End If
            Else
                Exit For
            End If

        Next

        GetWordsBeforePunctMarksRev = Trim(GetWordsBeforePunctMarksRev)

        ' A leading token of one or two characters followed by a space is dropped, so short
        ' abbreviations before the name do not stay in the result.
        If GetWordsBeforePunctMarksRev Like "? *" Then
            GetWordsBeforePunctMarksRev = Mid(GetWordsBeforePunctMarksRev, 3)
        ElseIf GetWordsBeforePunctMarksRev Like "?? *" Then
            GetWordsBeforePunctMarksRev = Mid(GetWordsBeforePunctMarksRev, 4)
        End If

    End Function

    ''' <summary>
    ''' Looks at the text around position iIn. The three characters starting at iIn are skipped, and
    ''' if lower-case Russian words follow, they are taken from iIn + 4. Otherwise, if a word and a
    ''' space end just before iIn, that word is read backwards.
    ''' </summary>
    Function GetWordsBeforeOrAfter(ByVal sString As String, ByVal iIn As Integer, Optional ByVal sEnding As String = "") As String

        GetWordsBeforeOrAfter = ""

        If LikesAny(Mid(sString, iIn + 3), False, ". [а-я][а-я]*", " [а-я][а-я]*", ".[а-я][а-я]*") Then

            GetWordsBeforeOrAfter = GetWordsBeforePunctMarks(Mid(sString, iIn + 4))

        ElseIf LCase(Left(sString, iIn)) Like "*[а-я] " Then

            GetWordsBeforeOrAfter = GetWordsBeforePunctMarksRev(Left(sString, iIn - 1))

        End If

        ' A result ending in a one-letter word is discarded completely, not trimmed.
        If GetWordsBeforeOrAfter Like "* [а-я]" Then GetWordsBeforeOrAfter = ""

        GetWordsBeforeOrAfter = MyProperCase(GetWordsBeforeOrAfter)

        ' sEnding is appended, after a space, only when both it and the result are non-empty.
        GetWordsBeforeOrAfter = GetWordsBeforeOrAfter & IIf(GetWordsBeforeOrAfter > "" And sEnding > "", " " & sEnding, "")

    End Function

#End Region

#Region "Извлечение информации из полей"

    ''' <summary>
    ''' Finds a street name next to a prefix such as "ул" and returns it proper-cased, with the
    ''' prefix appended when bAddPrefixToEnd is True. The name is looked for after the prefix or
    ''' before it, depending on a cascade of patterns on the 25 characters on each side.
    ''' </summary>
    Function FindStreetByPrefix(ByVal sString As String, ByVal sPrefix As String, Optional ByVal bAddPrefixToEnd As Boolean = True) As String

        Dim iInd As Integer, sBefore As String, sAfter As String

        FindStreetByPrefix = ""

        Dim sOriginal As String

        ' Two leading spaces make sure that a prefix at the very start of the text still has a
        ' non-letter character before it for the patterns to match.
        sOriginal = "  " & sString

        ' The prefix must have a non-letter, non-digit character before it and one of ":", ".", "
        ' ", "," or ";" after it. iInd is then used as the position of that preceding character.
        iInd = GetOneOfPatternsIn(sOriginal, False, "[!А-я0-9]" & sPrefix & ":", "[!А-я0-9]" & sPrefix & ".", "[!А-я0-9]" & sPrefix & " ", _
                                  "[!А-я0-9]" & sPrefix & ",", "[!А-я0-9]" & sPrefix & ";")

        If iInd > 0 Then

            sBefore = Right(Left(sOriginal, iInd), 25)
            ' sAfter starts past the character that follows the prefix: iInd + 1 + Len(sPrefix) is
            ' that character, and +2 skips it.
            sAfter = Left(Mid(sOriginal, iInd + 2 + Len(sPrefix)), 25)

            ' Example: "г. Москва, ул. Ленина, д. 5". sBefore ends with "," and sAfter starts with
            ' "Л", so the words after the prefix are taken, giving "Ленина".
            If Trim(sBefore) Like "*[(),.;]" And Not Trim(sAfter) Like "[(),.;]*" Then
                FindStreetByPrefix = GetWordsBeforePunctMarks(sAfter)
            ElseIf sBefore Like "* " And sAfter Like "[А-Я]*" Then
                FindStreetByPrefix = GetWordsBeforePunctMarks(sAfter)
            ElseIf LCase(sBefore) Like "*[а-я][а-я][а-я] " And Not EndsWith(Trim(sBefore), "угол") Then
                FindStreetByPrefix = GetWordsBeforePunctMarksRev(sBefore)

                If Not FindStreetByPrefix Like "[А-Я]*" Then
                    If RusCapitalCount(FindStreetByPrefix) = 0 And Not LikesAny(FindStreetByPrefix, False, "*ий", "*ая") Then
                        FindStreetByPrefix = ""
                    End If
                Else
                    If LikesAny(BeforeSubstr(sBefore, FindStreetByPrefix, False, 1, True, True, False), False, "*[!а-я]м.") Then
                        FindStreetByPrefix = ""
                    End If
                End If
            ElseIf LCase(sBefore) Like "*[а-я][а-я][а-я][а-я]." Then
                FindStreetByPrefix = GetWordsBeforePunctMarksRev(sBefore)
            ElseIf LCase(sBefore) Like "*[а-я][а-я][а-я][а-я]. " Then
                FindStreetByPrefix = GetWordsBeforePunctMarksRev(sBefore)
            ElseIf LikesAny(Trim(sAfter), True, "[А-Я][А-я.][А-я ][А-я]*", "#я [А-Я][А-я]*", "##я [А-Я][А-я]*", "# [А-Я][А-я]*") Then

                If Not EndsWith(sBefore, " м.") Then
                    FindStreetByPrefix = GetWordsBeforePunctMarks(sAfter)
                End If

            ElseIf LCase(sBefore) Like "*[а-я][а-я][а-я] " And RusCapitalCount(sString) = 0 Then
                FindStreetByPrefix = GetWordsBeforePunctMarksRev(sBefore)
            ElseIf LikesAny(Trim(sAfter), True, "[а-я][а-я]*") And RusCapitalCount(sString) = 0 Then

                If Not EndsWith(sBefore, " м.") Then
                    FindStreetByPrefix = GetWordsBeforePunctMarks(sAfter)
                End If

            ElseIf LikesAny(sBefore, False, "*[а-я][а-я][а-я] #-й ", "*[а-я][а-я][а-я] ##-й ") Then
                FindStreetByPrefix = Trim(sBefore)
                FindStreetByPrefix = Trim(Left(FindStreetByPrefix, Len(FindStreetByPrefix) - 4))
                FindStreetByPrefix = GetWordsBeforePunctMarksRev(FindStreetByPrefix) & " " & Trim(Right(Trim(sBefore), 4))
            ElseIf LikesAny(sBefore, False, "*[а-я][а-я][а-я] #я ", "*[а-я][а-я][а-я] ##я ") Then
                FindStreetByPrefix = Trim(sBefore)
                FindStreetByPrefix = Trim(Left(FindStreetByPrefix, Len(FindStreetByPrefix) - 3))
                FindStreetByPrefix = GetWordsBeforePunctMarksRev(FindStreetByPrefix) & " " & Trim(Right(Trim(sBefore), 3))
            ElseIf Trim(sAfter) Like "#-го [А-Я][А-я][А-я]*" Then
                FindStreetByPrefix = BeforeAnySubstr(sAfter, True, ",", ".", ";", ":")
                FindStreetByPrefix = Replace(FindStreetByPrefix, "-го", "")
            ElseIf Trim(sAfter) Like "#-? [А-Я][А-я][А-я]*" Then
                FindStreetByPrefix = BeforeAnySubstr(sAfter, True, ",", ".", ";", ":")
                FindStreetByPrefix = Left(FindStreetByPrefix, 1) & " " & Mid(FindStreetByPrefix, 5)
            ElseIf Trim(sAfter) Like "##-? [А-Я][А-я][А-я]*" Then
                FindStreetByPrefix = BeforeAnySubstr(sAfter, True, ",", ".", ";", ":")
                FindStreetByPrefix = Left(FindStreetByPrefix, 2) & " " & Mid(FindStreetByPrefix, 6)
            ElseIf Trim(sAfter) Like "#-ая [А-Я][а-я][а-я]*" Then
                FindStreetByPrefix = BeforeNearestPattern(Trim(sAfter), True, ",", ".", ";", ":", "######")
            ElseIf LikesAny(Trim(sAfter), True, "## ??? [А-Я][А-я]*", "##??? [А-Я][А-я]*", "##???? [А-Я][А-я]*") Then
                FindStreetByPrefix = Trim(BeforeAnySubstr(sAfter, True, ",", ".", ";", ":"))
                FindStreetByPrefix = Trim(BeforePattern(FindStreetByPrefix, " #", False))
            ElseIf LikesAny(Trim(sAfter), True, "800-летия Москвы*") Then
                FindStreetByPrefix = "800-летия Москвы"
            ElseIf Trim(sAfter) Like "26 Бакинских Комиссаров*" Then
                FindStreetByPrefix = "26 Бакинских Комиссаров"
            ElseIf LikesAny(Trim(sAfter), True, "16 Парковая*") Then
                FindStreetByPrefix = "16 Парковая"
            ElseIf LikesAny(Trim(sAfter), True, "1905 года *") Then
                FindStreetByPrefix = Trim(Left(sAfter, 9))
            ElseIf LikesAny(Trim(sAfter), True, "[А-Я][а-я][а-я]. [А-Я][а-я][а-я]*", "[А-Я][а-я]. [А-Я][а-я][а-я]*") Then
                FindStreetByPrefix = BeforeAnySubstr(Trim(sAfter), True, ",", ".", ";", ":")
            End If

            ' Names shorter than three characters are rejected. The prefix is then appended with a
            ' single trailing dot after a space.
            If Len(FindStreetByPrefix) < 3 Then FindStreetByPrefix = ""
            FindStreetByPrefix = MyProperCase(FindStreetByPrefix)

            If bAddPrefixToEnd And FindStreetByPrefix > "" Then
                FindStreetByPrefix = AddEnding(FindStreetByPrefix, " " & AddEnding(RemoveEndSubstr(sPrefix, ".", False, True), "."))
            End If

        End If

        ' When this occurrence gave no name, the search repeats on the text after it. iInd is
        ' offset by the two added spaces, so Mid(sString, iInd + Len(sPrefix)) starts just past
        ' the character that followed the prefix, and each call works on a strictly shorter
        ' string.
        If FindStreetByPrefix = "" And iInd > 0 Then
            FindStreetByPrefix = FindStreetByPrefix(Mid(sString, iInd + Len(sPrefix)), sPrefix, bAddPrefixToEnd)
        End If

    End Function

    ''' <summary>
    ''' Collapses a label that is repeated right after its own colon. For example, "Телефон: Телефон
    ''' мобильный" becomes "Телефон: мобильный". The colon is moved to the end of the repeated label
    ''' inside the text after it.
    ''' </summary>
    Function BeforeAndAfterColon(ByVal sString As String) As String

        Dim lInd As Integer

        BeforeAndAfterColon = sString

        lInd = InStr(BeforeAndAfterColon, ": ")

        ' The label before ": " must be under 24 characters long, which keeps ordinary sentences
        ' with a colon untouched.
        If lInd > 0 And lInd < 25 Then
            Dim sBefore As String, sAfter As String

            sBefore = Left(BeforeAndAfterColon, lInd - 1)
            sAfter = Trim(Mid(BeforeAndAfterColon, lInd + 1))

            If StartsWith(sAfter, sBefore) Or StartsWith(sAfter, Replace(sBefore, " ", "-")) Then

                Dim m As Integer
                Dim n As Integer
                Dim sChar As String

                m = Len(sBefore) + 1
                n = Len(sAfter)

                ' Starting just past the repeated label, the scan skips further word characters
                ' and hyphens, so a label continued with hyphens is taken whole before the colon
                ' is reinserted.
                For m = m To n
                    sChar = Mid(sAfter, m, 1)
                    If Not IsChar(sChar, True) And sChar <> "-" Then
                        Exit For
                    End If
                Next

                BeforeAndAfterColon = Left(sAfter, m - 1) & ":" & Mid(sAfter, m)

                ' If the new label contains a hyphen, its first hyphen is turned back into a space
                ' to match the "spaces replaced by hyphens" form accepted above.
                If InStr(Left(BeforeAndAfterColon, lInd), "-") > 0 Then
                    BeforeAndAfterColon = Replace(BeforeAndAfterColon, "-", " ", 1, 1)
                End If

            End If
        End If

    End Function

    ''' <summary>
    ''' Finds sWord where it is bounded by non-lower-case-Cyrillic characters and returns the number
    ''' nearest to it. A number right after the word wins over one before it. If neither side holds
    ''' one, the listed end strings are removed from the text before the word and both sides are
    ''' tried again.
    ''' </summary>
    Public Function GetNumberBeforeOrAfterWord(ByVal sString As String, ByVal sWord As String, ByVal bMatchCase As Boolean, ParamArray a_sEndCharsToRemove() As String) As String

        Dim lInd As Integer, sBefore As String, sAfter As String, i As Integer

        GetNumberBeforeOrAfterWord = ""

        ' The pattern needs one character on each side of the word, so a word at the very start or
        ' end of the text is not found. lInd is the character before the word.
        lInd = GetPatternIn(sString, "[!а-я]" & sWord & "[!а-я]", bMatchCase)

        If lInd > 0 Then

            ' Each side is limited to 20 characters, and a leading "-" or "." after the word is
            ' dropped, so "кв. 12" and "кв.-12" both read the digit.
            sBefore = Trim(Right(Trim(Left(sString, lInd)), 20))
            sAfter = Trim(Mid(sString, lInd + Len(sWord) + 1, 20))
            sAfter = Trim(RemoveStartSubstrs(sAfter, True, "-", "."))

            If sAfter Like "#*" Then
                GetNumberBeforeOrAfterWord = GetFirstNumber(sAfter)

            ElseIf sBefore Like "*#" Then
                GetNumberBeforeOrAfterWord = GetEndNumber(sBefore)
            Else
                For i = 0 To UBound(a_sEndCharsToRemove)
                    sBefore = Replace(sBefore, a_sEndCharsToRemove(i), "", , , IIf(bMatchCase, vbBinaryCompare, vbTextCompare))
                Next
                If Trim(sBefore) Like "*#" Then
                    GetNumberBeforeOrAfterWord = GetEndNumber(sBefore)
                End If
                If GetNumberBeforeOrAfterWord = "" Then
                    sAfter = Trim(RemoveStartSubstrs(sAfter, True, "."))
                    If sAfter Like "#*" Then
                        GetNumberBeforeOrAfterWord = GetFirstNumber(sAfter)
                    End If
                End If
            End If
        End If

    End Function

#End Region

#Region "Регистр и пропись"

    ''' <summary>
    ''' Proper-cases the grid cell sField when the field name suggests a person's name. The grid is
    ''' late-bound, and any errors it raises are skipped.
    ''' </summary>
    Public Sub DoProperCase(ByRef grdA As Object, ByVal sField As String)

        On Error Resume Next

        Dim sText As String

        sText = grdA.Columns(sField).Text

        If LikesAny(sField, False, "Patient", "Contact", "Person", "*FIO") Then

            sText = StrConv(sText, VbStrConv.ProperCase)

            ' The value is written back only when it changed, so untouched cells are not assigned
            ' again.
            If sText <> grdA.Columns(sField).Text Then
                grdA.Columns(sField).Text = sText
            End If

        End If

    End Sub

    ''' <summary>
    ''' Proper-cases Russian text with locale 1049 while keeping initials and short locality
    ''' prefixes as typed. For example, "И.П. иванов" keeps "И.П." and capitalises the rest.
    ''' </summary>
    Public Function MyProperCase(ByVal sString As String) As String

        On Error Resume Next

        Dim lInd As Integer

        MyProperCase = sString

        If Left(MyProperCase, 4) Like "[А-Я].[А-Я][а-я]" Then
            MyProperCase = Left(MyProperCase, 2) & StrConv(Mid(MyProperCase, 3), VbStrConv.ProperCase, 1049)
        ElseIf Left(MyProperCase, 4) Like "[А-Я].[А-Я]." Then
            MyProperCase = Left(MyProperCase, 4) & StrConv(Mid(MyProperCase, 5), VbStrConv.ProperCase, 1049)
        ElseIf Right(MyProperCase, 4) Like "[А-Я].[А-Я]." Then
            MyProperCase = StrConv(Left(MyProperCase, Len(MyProperCase) - 4), VbStrConv.ProperCase, 1049) & Right(MyProperCase, 4)
        ElseIf StartsWithAny(MyProperCase, "г. ", "п. ") Then
            MyProperCase = Left(MyProperCase, 3) & StrConv(Mid(MyProperCase, 4), VbStrConv.ProperCase, 1049)
        ElseIf StartsWithAny(MyProperCase, "Ленобласть г. ", "Ленобласть п. ") Then
            MyProperCase = Left(MyProperCase, 14) & StrConv(Mid(MyProperCase, 15), VbStrConv.ProperCase, 1049)
        Else

            ' Text containing "линия" is returned as given, without proper-casing.
            If Contains(MyProperCase, "линия", False) Then Exit Function

            MyProperCase = StrConv(MyProperCase, VbStrConv.ProperCase, 1049)

            ' After proper-casing, the first "lower-case letter, hyphen, four lower-case letters"
            ' match gets a capital after the hyphen. For example, "Санкт-петербург" has its match
            ' at 5, and the letter at 7 becomes "П", giving "Санкт-Петербург".
            lInd = GetPatternIn(MyProperCase, "[а-я]-[а-я][а-я][а-я][а-я]", True, 1)

            If lInd > 0 Then
                MyProperCase = Left(MyProperCase, lInd + 1) & UCase(Mid(MyProperCase, lInd + 2, 1)) & Mid(MyProperCase, lInd + 3)
            End If

        End If

    End Function

    ''' <summary>
    ''' Spells an amount in Russian words, with the currency forms chosen by the count. Example:
    ''' 21.05 gives "Двадцать один рубль 05 копеек". Kopecks stay as digits, and the second currency
    ''' word agrees with them.
    ''' </summary>
    Public Function SpellNumber(ByVal sAmount As String, Optional ByVal bShowZeroKopecks As Boolean = True, Optional ByVal bShowCurrency As Boolean = True, _
                                Optional ByVal sCurrencyLevel1 As String = "рубль,рубля,рублей", Optional ByVal sCurrencyLevel2 As String = "копейка,копейки,копеек", _
                                Optional ByVal bWithParenthesis As Boolean = False) As String

        On Error Resume Next

        Dim a_bytChar(14) As Byte
        Dim a_sBillions() As String, a_sCurrency1() As String, a_sCurrency2() As String, a_sMillions() As String, a_sThousands() As String
        Dim i As Integer, lInd As Integer
        Dim sBillions As String, sUnits As String, sKopecks As String, sMillions As String, sNumber As String
        Dim sResult As String, sCurrency As String, sThousands As String

        ' Text that already contains "руб" followed by "коп" is treated as spelled and returned
        ' unchanged.
        If sAmount Like "*руб*коп*" Then
            SpellNumber = sAmount
            Exit Function
        End If

        ' Passing the value through MyCDbl and CStr normalises the amount before its separator is
        ' located.
        sAmount = CStr(MyCDbl(sAmount))

        a_sCurrency1 = Split(sCurrencyLevel1, ",")
        a_sCurrency2 = Split(sCurrencyLevel2, ",")
        a_sBillions = Split("миллиард,миллиарда,миллиардов", ",")
        a_sMillions = Split("миллион,миллиона,миллионов", ",")
        a_sThousands = Split("тысяча,тысячи,тысяч", ",")

        sResult = ""

        ' Adding the four InStr results gives the position of the separator when exactly one of
        ' these characters is present. A result of 0 means there is no fractional part.
        lInd = InStr(sAmount, "=") + InStr(sAmount, "-") + InStr(sAmount, ".") + InStr(sAmount, ",")

        If lInd = 0 Then
            sKopecks = "00"
            lInd = Len(sAmount) + 1
        Else
            ' The first two digits after the separator are taken and padded with "00": "12.5" →
            ' "50" and "12.345" → "34".
            sKopecks = Left(Mid(sAmount, lInd + 1, 2) & "00", 2)
        End If

        ' The integer part is left-padded with zeros to 12 digits, for example "1234" →
        ' "000000001234". Slots 1–12 of a_bytChar then hold the digits, and 13–14 hold the
        ' kopecks.
        sNumber = Right("000000000000" & Mid(sAmount, 1, lInd - 1), 12)

        If Val(sNumber) < 0 Or Val(sNumber) > 999999999999.99 Then
            SpellNumber = "Cумма выходит за границы допустимого диапазона (0-999999999999.99)."
            Exit Function
        End If

        For i = 1 To 12
            a_bytChar(i) = CByte(Val(Mid(sNumber, i, 1)))
        Next

        For i = 13 To 14
            a_bytChar(i) = CByte(Val(Mid(sKopecks, i - 12, 1)))
        Next

        ' Parse and Declension read three digits from shift + 1: shift 0 is billions, 3 millions,
        ' 6 thousands and 9 units. A zero triple gives "", so its scale word is omitted.
        sBillions = Parse(0, a_bytChar, sNumber)
        If sBillions > "" Then
            sBillions = sBillions & " " & a_sBillions(Declension(0, a_bytChar))
        End If

        sMillions = Parse(3, a_bytChar, sNumber)
        If sMillions > "" Then
            sMillions = sMillions & " " & a_sMillions(Declension(3, a_bytChar))
        End If

        sThousands = Parse(6, a_bytChar, sNumber)
        If sThousands > "" Then
            sThousands = sThousands & " " & a_sThousands(Declension(6, a_bytChar))
        End If

        sUnits = Parse(9, a_bytChar, sNumber)

        sResult = Trim(sBillions & " " & sMillions & " " & sThousands & " " & sUnits)

        If sResult = "" Then
            sResult = "Ноль"
        End If

        sResult = FirstCharToCapital(Trim(sResult))

        If bWithParenthesis Then
            sResult = "(" & sResult & ")"
        End If

        If bShowCurrency Then
            ' The currency word agrees with the last two integer digits (slots 11–12): 21 →
            ' "рубль", 22 → "рубля", 11 → "рублей".
            sCurrency = a_sCurrency1(Declension(9, a_bytChar))
            sResult = Trim(sResult & " " & sCurrency)
        End If

        ' Shift 11 makes Declension read slots 13–14, the kopecks. For "05" the last digit is 5,
        ' giving "копеек".
        If bShowZeroKopecks Or sKopecks <> "00" Then
            sKopecks = Trim(sKopecks & " " & a_sCurrency2(Declension(11, a_bytChar)))
            sResult = Trim(sResult & " " & sKopecks)
        End If

        SpellNumber = sResult

    End Function

    ''' <summary>
    ''' Spells one three-digit group starting at slot lShift + 1. Index 0 of each word list is
    ''' empty, so zero digits add no words, and Trim removes the gaps.
    ''' </summary>
    Private Function Parse(ByVal lShift As Integer, ByVal a_bytChar() As Byte, ByVal sNumber As String) As String

        Dim a_sOnesFem() As String, a_sHundreds() As String, a_sOnes() As String, a_sTeens() As String, a_sTens() As String
        Dim sHundreds As String, sTens As String
        Dim sResult As String

        sResult = ""

        a_sOnes = Split(",один,два,тpи,четыpе,пять,шесть,семь,восемь,девять", ",")
        a_sOnesFem = Split(",одна,две,тpи,четыpе,пять,шесть,семь,восемь,девять", ",")
        a_sTeens = Split("десять,одиннадцать,двенадцать,тринадцать,четырнадцать,пятнадцать,шестнадцать,семнадцать,восемнадцать,девятнадцать", ",")
        a_sTens = Split(",десять,двадцать,тpидцать,сорок,пятьдесят,шестьдесят,семьдесят,восемьдесят,девяносто", ",")
        a_sHundreds = Split(",сто,двести,тpиста,четыреста,пятьсот,шестьсот,семьсот,восемьсот,девятьсот", ",")

        If Val(Mid(sNumber, 1 + lShift, 3)) <> 0 Then

            sHundreds = a_sHundreds(a_bytChar(1 + lShift))

            ' A tens digit of 1 selects a teen word from the units digit (1,1,5 → "сто
            ' пятнадцать"). Otherwise tens and units are spelled separately.
            If a_bytChar(2 + lShift) = 1 Then
                sTens = a_sTeens(a_bytChar(3 + lShift))
            Else
                ' The thousands group (shift 6) uses the feminine "одна" and "две" to agree with
                ' "тысяча".
                sTens = Trim(a_sTens(a_bytChar(2 + lShift)) + " " & IIf(lShift = 6, a_sOnesFem(a_bytChar(3 + lShift)), a_sOnes(a_bytChar(3 + lShift))))
            End If

            sResult = Trim(sHundreds) & " " & Trim(sTens)

        End If

        Return Trim(sResult)

    End Function

    ''' <summary>
    ''' Returns the index of the noun form: 0 for a last digit of 1, 1 for 2–4, and 2 otherwise or
    ''' whenever the tens digit is 1. For example, 11 and 12 give 2, while 21 gives 0.
    ''' </summary>
    Private Function Declension(ByVal lShift As Integer, ByVal a_bytChar() As Byte) As Integer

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
    ''' Selects a spelling preset by name, case-insensitively and with any leading "_" removed.
    ''' Unknown names return "".
    ''' </summary>
    Public Function SpellNumberEx(ByVal sAmount As String, Optional ByVal sSpellType As String = "") As String

        On Error Resume Next

        Dim sCurrencyLevel1 As String, sCurrencyLevel2 As String, sType As String

        SpellNumberEx = ""

        sType = LCase(RemoveStartSubstr(sSpellType, "_", False))

        Select Case sType

            Case "прописью", "spell"
                sCurrencyLevel1 = "рубль,рубля,рублей"
                sCurrencyLevel2 = "копейка,копейки,копеек"
                SpellNumberEx = SpellNumber(sAmount, True, True, sCurrencyLevel1, sCurrencyLevel2, False)
            Case "spellmoney"
                sCurrencyLevel1 = "рубль,рубля,рублей"
                sCurrencyLevel2 = "копейка,копейки,копеек"
                SpellNumberEx = SpellNumber(sAmount, True, True, sCurrencyLevel1, sCurrencyLevel2, True)
            Case "spellnumber"
                ' ",," splits into three empty forms, so the Declension index stays within range
                ' while no unit words are added.
                SpellNumberEx = SpellNumber(sAmount, False, False, ",,", ",,", False)
            Case "spellmeter", "spellmeters"
                SpellNumberEx = SpellNumber(sAmount, False, True, "метр,метра,метров", ",,", False)
            Case "spellsquaremeter", "spellsquaremeters"
                SpellNumberEx = SpellNumber(sAmount, False, True, "квадратный метр,квадратных метра,квадратных метров", ",,", False)
            Case "spellcubicmeter", "spellcubicalmeter", "spellcubicmeters", "spellcubicalmeters"
                SpellNumberEx = SpellNumber(sAmount, False, True, "кубический метр,кубических метра,кубических метров", ",,", False)
            Case "spelldate", "spelldatefull"
                SpellNumberEx = SpellDate(CDate(sAmount), False)
            Case "spelldateshort"
                SpellNumberEx = SpellDate(CDate(sAmount), True)

        End Select

    End Function

#End Region

#Region "Числа и даты"

    ''' <summary>
    ''' Finds the last date-like token in sText and returns it formatted. If sText yields nothing,
    ''' sText2 is searched once: the recursive call passes an empty sText2, so the depth is at most
    ''' two.
    ''' </summary>
    Public Function FindDate(ByVal sText As String, Optional ByVal sText2 As String = "", Optional ByVal sCharToSplitBy As String = " ") As String

        On Error Resume Next

        Dim a_sWords() As String
        Dim i As Integer, iFirst As Integer, iSecond As Integer
        Dim sTemp As String

        FindDate = ""

        sTemp = sText

        ' Line breaks become spaces unless they are the split character, so a date broken across
        ' lines can still match.
        If sCharToSplitBy <> vbCr And sCharToSplitBy <> vbLf And sCharToSplitBy <> vbCrLf Then
            sTemp = ReplaceCRs(sTemp, " ", True)
        End If

        If sCharToSplitBy > "" Then
            a_sWords = Split(sTemp, sCharToSplitBy)
        Else
            ReDim a_sWords(0)
            a_sWords(0) = sTemp
        End If

        If FindDate = "" Then

            For i = 0 To UBound(a_sWords)

                If Len(a_sWords(i)) < 20 Then

                    ' A "day month-name year" token can only occur when the split character is not
                    ' a space. The month name is read from the third character onward.
                    If LikesAny(a_sWords(i), True, "# ?*? 20##", "## ?*? 20##") Then

                        FindDate = GetMonthNumberByName(Mid(a_sWords(i), 3)) & "/" & Trim(Left(a_sWords(i), 2)) & "/" & Right(a_sWords(i), 4)

                    ElseIf LikesAny(a_sWords(i), True, "##.##.20##", "#.##.20##", "##-##-20##", "#-##-20##") Then

                        iFirst = CInt(RemoveNonNumbers(Left(a_sWords(i), 2), "", "", "", "", "", ""))
                        iSecond = CInt(RemoveNonNumbers(Mid(a_sWords(i), 3, 3), "", "", "", "", "", ""))

                        ' Day and month are sorted by range: "15.03.2024" gives day 15 and month
                        ' 3, producing "3/15/2024". When both values are 12 or less, as in
                        ' "05.03.2024", the first is taken as the day.
                        If iFirst > 12 And iFirst <= 31 And (iSecond > 0 And iSecond <= 12) Then
                            FindDate = iSecond & "/" & iFirst & "/" & Right(a_sWords(i), 4)
                        ElseIf iSecond > 12 And iSecond <= 31 And (iFirst > 0 And iFirst <= 12) Then
                            FindDate = iFirst & "/" & iSecond & "/" & Right(a_sWords(i), 4)
                        Else
                            FindDate = iSecond & "/" & iFirst & "/" & Right(a_sWords(i), 4)
                        End If

                    ElseIf LikesAny(a_sWords(i), True, "##:##") Then

                        ' A bare "hh:mm" token is combined with today's date.
                        FindDate = AbsDateFormat(Now, "", False, True, False) & " " & a_sWords(i)

                    End If

                End If

            Next

        End If

        ' Results of ten characters or fewer are pure dates. Longer ones include a time and use
        ' the date-time format.
        If FindDate > "" Then
            If Len(FindDate) <= 10 Then
                FindDate = AbsDateFormat(FindDate, "", True, True, False)
            Else
                FindDate = AbsDateTimeFormat(FindDate, "", True, True, True, False)
            End If
        ElseIf sText2 > "" Then
            FindDate = FindDate(sText2, "", " ")
        End If

    End Function

    ''' <summary>
    ''' Joins digit groups that are split by spaces. For example, "цена 12 500 руб" becomes "цена
    ''' 12500 руб": the word around "2 5" is "12 500", which matches "## ###", so that space is
    ''' removed.
    ''' </summary>
    Public Function RemoveSpacesInNumbers(ByVal sString As String, Optional ByVal bConsiderWholeWord As Boolean = True) As String

        Dim lInd As Integer, sWord As String

        RemoveSpacesInNumbers = sString

        Do While RemoveSpacesInNumbers Like "*# #*"

            lInd = GetPatternIn(RemoveSpacesInNumbers, "# #", True, 1)

            If bConsiderWholeWord Then

                ' In whole-word mode, the loop stops at the first split that does not look like a
                ' thousands group, which also leaves later groups unjoined.
                sWord = GetWholeWord(RemoveSpacesInNumbers, Mid(RemoveSpacesInNumbers, lInd, 3))

                If LikesAny(sWord, True, "# ###", "## ###", "### ###") Then
                    RemoveSpacesInNumbers = Left(RemoveSpacesInNumbers, lInd) & Mid(RemoveSpacesInNumbers, lInd + 2)
                Else
                    Exit Do
                End If

            Else
                ' Without the whole-word check, every digit-space-digit is joined, for example "1
                ' 2 3" → "123".
                RemoveSpacesInNumbers = Left(RemoveSpacesInNumbers, lInd) & Mid(RemoveSpacesInNumbers, lInd + 2)
            End If

        Loop

    End Function

    ''' <summary>
    ''' Reads the number at the end of a text of up to 16 trailing characters. Currency and area
    ''' units are ignored, and a "тыс" or "млн" suffix scales the value. A trailing word that is not
    ''' recognised gives "0".
    ''' </summary>
    Public Function GetEndingNumber(ByVal sString As String, Optional ByVal dblMultiplyBy As Double = 0) As String

        Dim bDecimalFound As Boolean, i As Integer, sChar As String, sResult As String, sTemp As String

        ' Purely numeric input is returned unchanged, without normalisation.
        If IsNumeric(sString) Then Return sString

        sResult = ""

        sTemp = Trim(Right(Trim(sString), 16))
        sTemp = RemoveAllEndSubstrs(sTemp, False, ".", ",", "/", "руб", "rur", "$", "usd", "eur", "у.е", "м.кв", "м. кв")

        If Not sTemp Like "*#" Then

            ' A matched suffix overrides any dblMultiplyBy that was passed in, so "15 тыс" yields
            ' 15 × 1000.
            If LikesAny(sTemp, False, "*#тыс", "*# тыс", "*# тыс?", "*# тысяч", "*#т", "*# т") Then
                sTemp = RemoveAllEndNonNumbers(sTemp)
                dblMultiplyBy = 1000
            ElseIf LikesAny(sTemp, False, "*#млн", "*# млн") Then
                sTemp = RemoveAllEndNonNumbers(sTemp)
                dblMultiplyBy = 1000000
            ElseIf sTemp Like "*#[а-я]" Then
                Debug.Assert(sTemp Like "*#к")
                sTemp = Left(sTemp, Len(sTemp) - 1)
            ElseIf sTemp Like "*#[а-я][а-я]" Then
                Debug.Assert(sTemp Like "*#км")
                sTemp = Left(sTemp, Len(sTemp) - 2)
            Else
                Return "0"
            End If

        End If

        ' The backwards scan allows one decimal separator, and only when at most three digits
        ' follow it. A space is accepted only after exactly "000", so "1 000" is read whole, while
        ' in "12 34" only "34" is taken.
        For i = Len(sTemp) To 1 Step -1

            sChar = Mid(sTemp, i, 1)

            If IsNumeric(sChar) Then
                sResult = sChar & sResult
            ElseIf sChar = "." Or sChar = "," Then
                If bDecimalFound Then Exit For
                If Len(sResult) > 3 Then Exit For
                If sResult > "" Then
                    sResult = sChar & sResult
                    bDecimalFound = True
                End If
            ElseIf sChar = " " Then
                If sResult = "000" Then
                    sResult = sChar & sResult
                Else
                    Exit For
                End If
            Else
                Exit For
            End If

        Next

        ' A separator left at the front, as in ".5" read from "x.5", is stripped before
        ' conversion.
        sResult = RemoveAllStartSubstrs(sResult, True, ".", ",")

        If dblMultiplyBy > 0 Then
            sResult = CStr(MyCDbl(sResult) * dblMultiplyBy)
        End If

        sResult = CStr(MyCDbl(sResult))

        ' A zero fraction such as ",00" is removed after normalisation.
        If sResult Like "*[,.]*" Then
            sResult = ReplaceEndSubstrs(sResult, True, "", ",00", ".00")
        End If

        Return sResult

    End Function

    ''' <summary>
    ''' Reads the number at the start of a text. Up to two leading non-digit characters, such as
    ''' "№", are skipped. A following "тыс", "тысяч" or "т" token, or bTisMentioned, scales the
    ''' value to thousands.
    ''' </summary>
    Public Function GetStartingNumber(ByVal sString As String, Optional ByVal bTisMentioned As Boolean = False) As String

        Dim i As Integer, sChar As String, sResult As String, sTemp As String, sAfter As String

        If sString = "" Then Return ""

        If IsNumeric(sString) Then Return Trim(sString)

        Debug.Assert(Not Left(sString, 12) Like "*# #*")

        sResult = ""

        sTemp = Trim(Left(sString, 12))

        ' Only the first 12 characters are examined, after trimming.
        If Not sTemp Like "#*" Then
            If sTemp Like "?#*" Then
                sTemp = Mid(sTemp, 2)
            ElseIf sTemp Like "??#*" Then
                sTemp = Mid(sTemp, 3)
            Else
                Return ""
            End If
        End If

        For i = 1 To Len(sTemp)

            sChar = Mid(sTemp, i, 1)

            If Not IsNumeric(sChar) And sChar <> "." And sChar <> "," Then

                sResult = Left(sTemp, i - 1)

                If Right(sResult, 1) = "." Or Right(sResult, 1) = "," Then sResult = Left(sResult, Len(sResult) - 1)

                If ContainsAny(sResult, False, ",", ".") Then
                    sResult = CStr(MyCDbl(sResult))
                End If

                sAfter = Trim(Mid(sTemp, i))

                If LikesAny(sAfter, False, "тысяч[!А-я]*", "тыс[!А-я]*", "т[!А-я]*") Then bTisMentioned = True

                ' Scaling rules: a fraction is multiplied ("1.5 тыс" → 1500), an integer of 1–4
                ' digits gets "000" appended ("15 тыс" → "15000"), and longer integers are kept as
                ' they are.
                If bTisMentioned Then
                    If IsNumeric(sResult) Then
                        If CDbl(sResult) <> Int(CDbl(sResult)) Then
                            sResult = CStr(CDbl(sResult) * 1000)
                        ElseIf Len(sResult) >= 1 And Len(sResult) <= 4 Then
                            sResult = sResult & "000"
                        ElseIf Len(sResult) > 4 And Len(sResult) <= 6 Then
                            sResult = CStr(CLng(sResult))
                        Else
                            sResult = CStr(CLng(sResult))
                        End If
                        Exit For
                    End If
                Else
                    ' Without thousands, results of 4–6 characters are normalised through CDbl,
                    ' and other whole numbers through CLng, which drops leading zeros ("007" →
                    ' "7").
                    If Len(sResult) >= 4 And Len(sResult) <= 6 Then
                        sResult = CStr(CDbl(sResult))
                    ElseIf CDbl(sResult) = Int(CDbl(sResult)) Then
                        sResult = CStr(CLng(sResult))
                    End If
                    Exit For
                End If

            End If

        Next

        Return sResult

    End Function

    ''' <summary>
    ''' Takes the leading run of digits, "." and "/" after separators at the start have been
    ''' stripped. The run is returned with slashes if only the slashed form parses as a date.
    ''' </summary>
    Public Function GetStartingDate(ByVal sString As String) As String

        Dim i As Integer, sChar As String, sResult As String

        sResult = Trim(RemoveStartSubstrs(Trim(sString), True, ":", "-", ",", "."))

        For i = 1 To 32766
            sChar = Mid(sResult, i, 1)
            If Not IsChar(sChar, True, ".", "/", "") Then
                Exit For
            End If
        Next

        sResult = Left(sResult, i - 1)

        ' A "dd.mm.yyyy" date followed by three or more characters, such as a time, is cut to its
        ' first ten characters.
        If sResult Like "##.##.####???*" Then sResult = Left(sResult, 10)

        If Not IsDate(sResult) Then
            If IsDate(Replace(sResult, ".", "/")) Then
                sResult = Replace(sResult, ".", "/")
            ElseIf Len(sResult) > 0 Then
                Debug.Assert(Not sResult Like "*#*")
            End If
        End If

        Return sResult

    End Function

#End Region

#Region "Поля и выражения"

    ''' <summary>
    ''' Returns the field at the start of an expression: the text inside a leading "[…]", or a
    ''' leading identifier that starts with a letter. bOnlyInBrachets limits the result to the
    ''' bracketed form.
    ''' </summary>
    Public Function GetStartingFieldInExp(ByVal sExp As String, Optional ByVal bOnlyInBrachets As Boolean = False) As String

        On Error Resume Next

        GetStartingFieldInExp = ""

        If StartsWith(Trim(sExp), "[", True) Then
            GetStartingFieldInExp = Mid(Trim(sExp), 2)
            GetStartingFieldInExp = BeforeSubstr(GetStartingFieldInExp, "]", False, 1, True, True, False)
        ElseIf Trim(sExp) Like "[A-zА-я]*" And Not bOnlyInBrachets Then
            GetStartingFieldInExp = BeforePattern(Trim(sExp), "[!A-zА-я0-9_]", False, 0, 1, True, False)
        End If

    End Function

    ''' <summary>
    ''' Mirror of GetStartingFieldInExp for the end of an expression. For example, "a + [Total]"
    ''' gives "Total".
    ''' </summary>
    Public Function GetEndingFieldInExp(ByVal sExp As String, Optional ByVal bOnlyInBrachets As Boolean = False) As String

        On Error Resume Next

        GetEndingFieldInExp = ""

        If EndsWith(Trim(sExp), "]", True) Then
            GetEndingFieldInExp = Left(Trim(sExp), Len(Trim(sExp)) - 1)
            GetEndingFieldInExp = AfterSubstrRev(GetEndingFieldInExp, "[", True, False, False, -1)
        ElseIf Trim(sExp) Like "*[A-zА-я]" And Not bOnlyInBrachets Then
            GetEndingFieldInExp = Mid(AfterPatternRev(Trim(sExp), "[!A-zА-я0-9_]", False, True, True), 2)
        End If

    End Function

    ''' <summary>
    ''' After a leading "." has been removed, returns the bracketed name or the text up to the first
    ''' space. For example, ".[Name] x" gives "Name".
    ''' </summary>
    Public Function GetNearbyField(ByVal sString As String) As String

        Dim lInd As Integer

        GetNearbyField = Trim(sString)

        GetNearbyField = RemoveStartSubstr(GetNearbyField, ".", True)

        If Left(GetNearbyField, 1) = "[" Then
            lInd = InStr(GetNearbyField, "]")
            GetNearbyField = Mid(GetNearbyField, 2, lInd - 2)
        Else
            GetNearbyField = BeforeSubstr(GetNearbyField, " ", True, 1, True, True, False)
        End If

    End Function

    ''' <summary>
    ''' Returns the first identifier: an English letter followed by letters, digits or "_". Its
    ''' start and end positions are passed back by reference. For example, "x1 + y" gives "x1" with
    ''' start 1 and end 3, and "12ab" gives "ab", because digits cannot start a field.
    ''' </summary>
    Public Function GetFirstFieldInExp(ByVal sExp As String, Optional ByRef lStartIn_out As Integer = 0, Optional ByRef lEndIn_out As Integer = 0) As String

        On Error Resume Next

        Dim bAdd As Boolean, i As Integer, sChar As String, sField As String

        sField = ""
        GetFirstFieldInExp = ""

        For i = 1 To Len(sExp)

            bAdd = False
            sChar = Mid(sExp, i, 1)

            If sField = "" Then
                If IsEngChar(sChar) Then
                    bAdd = True
                    lStartIn_out = i
                End If
            ElseIf IsEngChar(sChar) Or IsNumChar(sChar) Or sChar = "_" Then
                bAdd = True
            Else
                GetFirstFieldInExp = sField
                sField = ""
                If GetFirstFieldInExp > "" Then
                    lEndIn_out = i
                    Exit For
                End If
            End If

            If bAdd Then
                sField = sField & sChar
            End If

        Next

        ' An identifier that runs to the end of the text gets Len + 1 as its end, the value the
        ' For loop leaves in i.
        If GetFirstFieldInExp = "" And sField > "" Then
            GetFirstFieldInExp = sField
            lEndIn_out = i
        End If

    End Function

    ''' <summary>
    ''' Returns the leading single-quoted literal with its quotes, so "'abc' AND x" gives "'abc'".
    ''' If the quote is not closed, the whole trimmed text is returned. Text that does not start
    ''' with a quote gives "".
    ''' </summary>
    Public Function GetStartingExpressionInQuotes(ByVal sSqlOrExp As String) As String

        On Error Resume Next

        Dim lInd As Integer

        GetStartingExpressionInQuotes = Trim(sSqlOrExp)

        If Left(GetStartingExpressionInQuotes, 1) = "'" Then
            lInd = InStr(2, GetStartingExpressionInQuotes, "'")
            If lInd > 0 Then
                GetStartingExpressionInQuotes = Left(GetStartingExpressionInQuotes, lInd)
            End If
        Else
            GetStartingExpressionInQuotes = ""
        End If

    End Function

    ''' <summary>
    ''' True for a bracketed or plain name longer than one character that does not start with a
    ''' digit. Every character must pass IsChar with "_" and "." allowed, and at most one dot may
    ''' appear, which separates table and field.
    ''' </summary>
    Public Function IsFieldOrTableName(ByVal sExp As String, Optional ByVal sTableOfField_out As String = "", Optional ByVal sField_out As String = "") As Boolean

        On Error Resume Next

        Dim i As Integer, sChar As String

        If Not Len(Trim(sExp)) > 1 Then IsFieldOrTableName = False : Exit Function

        If sExp Like "#*" Then IsFieldOrTableName = False : Exit Function

        sTableOfField_out = ""
        sField_out = ""

        If IsInBrackets(sExp, "[", "]", True) Then
            sExp = RemoveBrackets(sExp, "[", "]")
        End If

        For i = 1 To Len(sExp)
            sChar = Mid(sExp, i, 1)
            If Not IsChar(sChar, True, "_", ".", "") Then IsFieldOrTableName = False : Exit Function
        Next

        If sExp Like "*.*" Then
            If SubstringCount(sExp, ".", False, Nothing) = 1 Then
                sTableOfField_out = BeforeSubstr(sExp, ".", False, 1, True, True, False)
                sField_out = AfterSubstr(sExp, ".", False, 1, False, False, 1)
            Else
                IsFieldOrTableName = False : Exit Function
            End If
        End If

        IsFieldOrTableName = True

        If sField_out = "" Then
            sField_out = sExp
        End If

    End Function

    ''' <summary>
    ''' A field name here is a non-empty identifier of letters, digits and "_" with no spaces and no
    ''' leading digit. It must not start with the table-style prefix pattern that IsTableName
    ''' requires, such as "tbl".
    ''' </summary>
    Public Function IsFieldName(ByVal sExp As String) As Boolean

        On Error Resume Next

        IsFieldName = False

        If Trim(sExp) > "" Then
            If Not sExp Like "#*" Then
                If Not sExp Like "[tq][bd][lf]*" Then
                    If InStr(sExp, " ") = 0 Then
                        If Not sExp Like "*[!A-zА-я0-9_]*" Then
                            IsFieldName = True
                        End If
                    End If
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' True for identifiers whose first three letters match "[tq][bd][lf]", such as "tblOrders",
    ''' and that contain only letters, digits and "_".
    ''' </summary>
    Public Function IsTableName(ByVal sExp As String) As Boolean

        On Error Resume Next

        IsTableName = False

        If Trim(sExp) > "" Then
            If Not sExp Like "#*" Then
                If sExp Like "[tq][bd][lf]*" Then
                    If Not sExp Like "*[!A-zА-я0-9_]*" Then
                        IsTableName = True
                    End If
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Requires a first character in the 0-9, A-z or "_" class, with digits excluded by the check
    ''' above. Cyrillic letters and digits may follow.
    ''' </summary>
    Public Function IsName(ByVal sExp As String) As Boolean

        On Error Resume Next

        IsName = False

        If Trim(sExp) > "" Then
            If Not sExp Like "#*" Then
                If Not sExp Like "[!0-9A-z_]*" Then
                    If Not sExp Like "*[!A-zА-я0-9_]*" Then
                        IsName = True
                    End If
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Removes a trailing count suffix such as " (5/120)", cutting at the last " (", so "Orders
    ''' (5/120)" gives "Orders".
    ''' </summary>
    Public Function RemoveRecordsCountInfo(ByVal sCaption As String) As String

        On Error Resume Next

        RemoveRecordsCountInfo = sCaption

        If RemoveRecordsCountInfo Like "* (*#/#*)" Then
            RemoveRecordsCountInfo = BeforeSubstrRev(RemoveRecordsCountInfo, " (", True, True)
        End If

        RemoveRecordsCountInfo = Trim(RemoveRecordsCountInfo)

    End Function

    ''' <summary>
    ''' Drops a schema prefix before the first dot: "dbo", or any identifier under 16 characters. It
    ''' then returns the bracketed table name, or one that starts with the table prefix. For
    ''' example, "dbo.[Order Items] x" gives "Order Items".
    ''' </summary>
    Public Function GetStartingDbTableInExp(ByVal sExp As String, Optional ByVal bOnlyInBrachets As Boolean = False) As String

        On Error Resume Next

        Dim bSchemaFound As Boolean, lInd As Integer, sSchema As String

        GetStartingDbTableInExp = Trim(sExp)

        sSchema = BeforeSubstr(GetStartingDbTableInExp, ".", False, 1, True, True, False, lInd)

        If sSchema = "dbo" Then
            bSchemaFound = True
        ElseIf Len(sSchema) < 16 Then
            If Not sSchema Like "*[!A-zА-я0-9_]*" Then
                bSchemaFound = True
            End If
        End If

        If bSchemaFound Then
            GetStartingDbTableInExp = Mid(GetStartingDbTableInExp, lInd + 1)
        End If

        If StartsWith(GetStartingDbTableInExp, "[", True) Then
            GetStartingDbTableInExp = Mid(GetStartingDbTableInExp, 2)
            GetStartingDbTableInExp = BeforeSubstr(GetStartingDbTableInExp, "]", False, 1, True, True, False)
        ElseIf GetStartingDbTableInExp Like "[tq][bd][lf]*" And Not bOnlyInBrachets Then
            GetStartingDbTableInExp = BeforePattern(GetStartingDbTableInExp, "[!A-zА-я0-9_]", False, 0, 1, True, False)
        Else
            GetStartingDbTableInExp = ""
        End If

    End Function

    ''' <summary>
    ''' Rejects empty text, date-format tokens, "#" and empty quote pairs, names that start with a
    ''' digit, and table-prefixed names. The rest are accepted if the characters before the last one
    ''' are English letters or digits. The "1" or "0" flag is turned into a Boolean by CBoolPS.
    ''' </summary>
    Public Function IsCorrectFieldName(ByVal sExp As String) As Boolean

        On Error Resume Next

        Dim i As Integer, sChar As String, sResult As String

        If Trim(sExp) = "" Then IsCorrectFieldName = False : Exit Function

        If LikesAny(sExp, False, "yyyy", "mm", "dd", "hh", "ss") Then IsCorrectFieldName = False : Exit Function

        If EqualsAny(sExp, "#", "''", """""") Then IsCorrectFieldName = False : Exit Function

        sResult = ""

        If Trim(sExp) > "" Then
            If Not sExp Like "#*" Then
                If Not sExp Like "[tq][bd][lf]*" Then

                    For i = 1 To Len(sExp) - 1
                        sChar = Mid(sExp, i, 1)
                        If Not IsEngChar(sChar) AndAlso Not IsNumeric(sChar) Then
                            sResult = "0"
                            Exit For
                        End If
                    Next

                    If sResult = "" Then
                        sResult = "1"
                    End If

                End If
            End If
        End If

        IsCorrectFieldName = CBoolPS(sResult)

    End Function

    ''' <summary>
    ''' Names that start with a lower-case type prefix followed by a capital, such as "sName" or
    ''' "dtStart", are accepted directly. Other names go through the field-name rules.
    ''' </summary>
    Public Function IsCorrectVariableName(ByVal sExp As String) As Boolean

        On Error Resume Next

        IsCorrectVariableName = False

        If Trim(sExp) > "" Then
            If sExp Like "[a-z][A-Z]*" Then
                IsCorrectVariableName = True
            ElseIf sExp Like "dt[A-Z]*" Then
                IsCorrectVariableName = True
            Else
                IsCorrectVariableName = IsCorrectFieldName(sExp)
            End If
        End If

    End Function

#End Region

#Region "Транслитерация"

    ''' <summary>
    ''' Transliterates character by character through two parallel 66-entry tables. Characters that
    ''' are not in the table pass through unchanged. Capital letters map to all-capital digraphs, so
    ''' "Щука" gives "SCHuka".
    ''' </summary>
    Public Function Translit(ByVal sRussianText As String, Optional ByVal bRemoveSpaces As Boolean = False) As String

        Dim a_sLatin() As String, a_sRussian() As String
        Dim bFound As Boolean, i As Integer, j As Integer
        Dim sChar As String, sLatin As String, sResult As String

        sLatin = ""
        sResult = ""

        a_sRussian = Split("а|б|в|г|д|е|ё|ж|з|и|й|к|л|м|н|о|п|р|с|т|у|ф|х|ц|ч|ш|щ|ъ|ы|ь|э|ю|я|А|Б|В|Г|Д|Е|Ё|Ж|З|И|Й|К|Л|М|Н|О|П|Р|С|Т|У|Ф|Х|Ц|Ч|Ш|Щ|Ъ|Ы|Ь|Э|Ю|Я", "|")
        a_sLatin = Split("a|b|v|g|d|e|jo|zh|z|i|j|k|l|m|n|o|p|r|s|t|u|f|kh|ts|ch|sh|sch|''|y|'|e|yu|ya|A|B|V|G|D|E|JO|ZH|Z|I|J|K|L|M|N|O|P|R|S|T|U|F|KH|TS|CH|SH|SCH|''|Y|'|E|YU|YA", "|")

        For i = 1 To Len(sRussianText)

            bFound = False
            sChar = Mid(sRussianText, i, 1)

            ' Linear search of the table; the index j links a Cyrillic letter to its Latin
            ' spelling, so both Split lists must keep the same order and length.
            For j = 0 To 65
                If a_sRussian(j) = sChar Then
                    sLatin = a_sLatin(j)
                    bFound = True
                    Exit For
                End If
            Next

            If bFound Then
                sResult = sResult & sLatin
            Else
                sResult = sResult & sChar
            End If

        Next

        If bRemoveSpaces Then sResult = Replace(sResult, " ", "")

        Return sResult

    End Function

#End Region

End Module
