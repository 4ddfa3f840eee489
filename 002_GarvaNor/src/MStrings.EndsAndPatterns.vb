Partial Public Module MStrings





    Public Function ReplaceStartSubstrs(ByVal sString As String, sReplaceWith As String, bMatchCase As Boolean, ByVal ParamArray a_sSubstrs() As String) As String
        Dim sCurrString As String
        Dim i As Integer

        sCurrString = sString
        For i = 0 To UBound(a_sSubstrs)
            ' Each entry is tested against the result of the previous replacement, so the order of
            ' a_sSubstrs affects the result.
            sCurrString = ReplaceStartSubstr(sCurrString, a_sSubstrs(i), sReplaceWith, bMatchCase)
        Next

        ReplaceStartSubstrs = sCurrString
    End Function

    ' Удаление подстрок в начале строки sString
    'a_sSubstrs - подстроки, которые нужно удалять

    Public Function RemoveAllStartSubstrs(ByVal sString As String, bMatchCase As Boolean, ByVal ParamArray a_sSubstrs() As String) As String
        Dim sRes As String
        Dim i As Integer

        sRes = MyTrim(sString, "")

        For i = 0 To UBound(a_sSubstrs)
            If a_sSubstrs(i) > "" Then
                If StartsWith(sRes, a_sSubstrs(i), bMatchCase) Then
                    'удаляем подстроку a_sSubstrs(i) в начале в строке sRes
                    sRes = Mid(sRes, Len(a_sSubstrs(i)) + 1)
                    sRes = Trim(sRes)
                    ' Setting i to -1 makes Next bring it back to 0, so the whole list is scanned
                    ' again from the first entry after every removal. The loop ends only when no
                    ' non-empty entry matches the current start.
                    i = -1
                End If
            End If
        Next

        RemoveAllStartSubstrs = MyTrim(sRes, "")
    End Function

    Public Function RemoveStartAndEndSubstrs(ByVal sString As String, ByVal sStartSubstr As String, sEndSubstr As String, Optional ByVal bMatchCase As Boolean = False) As String
        Dim sRes As String

        sRes = sString
        sRes = RemoveStartSubstr(sRes, sStartSubstr, bMatchCase, False)
        sRes = RemoveEndSubstr(sRes, sEndSubstr, bMatchCase, True)

        RemoveStartAndEndSubstrs = sRes
    End Function

    'Удаляется самая последняя подстрока из a_sSubstrs, которая содержится в конце строки
    Public Function RemoveEndSubstrs(ByVal sString As String, bMatchCase As Boolean, ByVal ParamArray a_sSubstrs() As String) As String
        Dim sRes As String
        Dim i As Integer, sCurrString As String

        sRes = sString
        For i = 0 To UBound(a_sSubstrs)
            sCurrString = Right(sRes, Len(a_sSubstrs(i)))
            If Not bMatchCase Then
                sCurrString = UCase(sCurrString)
                a_sSubstrs(i) = UCase(a_sSubstrs(i))
            End If
            ' Only the first entry, in argument order, that matches is removed, and later entries
            ' are not tested. An empty entry always matches and removes nothing, so it stops the
            ' scan.
            If sCurrString = a_sSubstrs(i) Then
                sRes = Left(sRes, Len(sRes) - Len(a_sSubstrs(i)))
                Exit For
            End If
        Next

        RemoveEndSubstrs = sRes
    End Function

    'Если строка sString заканчивается подстрокой sEndSubstr, то удаляем ее и заменяем на sReplaceWith
    Public Function ReplaceEndSubstr(ByVal sString As String, ByVal bMatchCase As Boolean, ByVal sEndSubstr As String, ByVal sReplaceWith As String) As String
        Dim sCurrString As String, sRes As String

        sRes = sString

        sCurrString = Right(sRes, Len(sEndSubstr))
        If Not bMatchCase Then
            sCurrString = UCase(sCurrString)
            sEndSubstr = UCase(sEndSubstr)
        End If
        ' If sString is shorter than sEndSubstr, Right returns the whole string, which cannot
        ' equal the longer text. An empty sEndSubstr always matches, so sReplaceWith is appended.
        If sCurrString = sEndSubstr Then
            sRes = Left(sRes, Len(sRes) - Len(sEndSubstr)) & sReplaceWith
        End If

        ReplaceEndSubstr = sRes
    End Function

    'Ищется самая последняя подстрока из a_sSubstrs, которая содержится в конце строки. Если она найдена, то 
    'удаляется и заменяется на sReplaceWith
    Public Function ReplaceEndSubstrs(ByVal sString As String, ByVal bMatchCase As Boolean, ByVal sReplaceWith As String, ByVal ParamArray a_sSubstrs() As String) As String
        Dim sRes As String
        Dim i As Integer, sCurrString As String

        sRes = sString
        For i = 0 To UBound(a_sSubstrs)
            sCurrString = Right(sRes, Len(a_sSubstrs(i)))
            If Not bMatchCase Then
                sCurrString = UCase(sCurrString)
                a_sSubstrs(i) = UCase(a_sSubstrs(i))
            End If
            ' The first matching entry in argument order is replaced, and the rest are skipped. An
            ' empty entry matches any string, so sReplaceWith is appended.
            If sCurrString = a_sSubstrs(i) Then
                sRes = Left(sRes, Len(sRes) - Len(a_sSubstrs(i))) & sReplaceWith
                Exit For
            End If
        Next

        ReplaceEndSubstrs = sRes
    End Function

    'Если строка заканчивается подстроками из a_sSubstrs, то они удаляются
    Public Function RemoveAllEndSubstrs(ByVal sString As String, bMatchCase As Boolean, ByVal ParamArray a_sSubstrs() As String) As String
        Dim sRes As String
        Dim i As Integer

        sRes = sString
        For i = 0 To UBound(a_sSubstrs)
            If EndsWith(sRes, a_sSubstrs(i), bMatchCase) Then
                'удаляем подстроку из a_sSubstrs(i) в конце в строке sRes
                sRes = Left(sRes, Len(sRes) - Len(a_sSubstrs(i)))
                sRes = Trim(sRes)
                ' Setting i to -1 restarts the scan from the first entry after every removal, so
                ' entries can be stripped in any order and any number of times. With no arguments
                ' UBound is -1 and sString is returned unchanged.
                i = -1
            End If
        Next

        RemoveAllEndSubstrs = sRes
    End Function

    Public Function RemoveAllEndSubstr(ByVal sString As String, sSubstr As String) As String
        Dim sRes As String

        sRes = sString
        Do Until sRes = ""
            ' sSubstr is used as a Like pattern, not as literal text. Each pass drops Len(sSubstr)
            ' characters and tests again. Example: "abc!!" with "!" gives "abc".
            If sRes Like "*" & sSubstr Then
                sRes = Left(sRes, Len(sRes) - Len(sSubstr))
            Else
                Exit Do
            End If
        Loop

        RemoveAllEndSubstr = sRes
    End Function

    'удаление всех символов в конце строки, кроме букв и цифр
    Function RemoveAllEndNonChars(ByVal sString As String, Optional ByVal sException1 As String = "", Optional sException2 As String = "") As String
        Dim sRes As String

        sRes = sString
        ' The empty-string test also ends the loop, so an input with no kept character gives "".
        Do Until IsChar(Right(sRes, 1), True, sException1, sException2, "") Or sRes = ""
            sRes = Left(sRes, Len(sRes) - 1)
        Loop

        RemoveAllEndNonChars = sRes
    End Function

    Function RemoveAllEndNumbers(ByVal sString As String) As String
        Dim sRes As String

        sRes = sString
        ' Example: "abc123" gives "abc". A string made only of digits gives "".
        Do Until Not sRes Like "*#" Or sRes = ""
            sRes = Left(sRes, Len(sRes) - 1)
        Loop

        RemoveAllEndNumbers = sRes
    End Function

    Public Function RemoveAllEndNonNumbers(ByVal sString As String) As String
        Dim sRes As String

        sRes = sString
        ' Example: "12ab" gives "12". A string with no digit gives "".
        Do Until sRes Like "*#" Or sRes = ""
            sRes = Left(sRes, Len(sRes) - 1)
        Loop

        RemoveAllEndNonNumbers = sRes
    End Function

    Public Function RemoveAllStartNonNumbers(ByVal sString As String) As String
        Dim sRes As String

        sRes = sString
        ' Example: "ab12" gives "12". A string with no digit gives "".
        Do Until sRes Like "#*" Or sRes = ""
            sRes = Mid(sRes, 2)
        Loop

        RemoveAllStartNonNumbers = sRes
    End Function

    Public Function RemoveAllStartAndEndSubstrs(ByVal sString As String, bMatchCase As Boolean, ByVal ParamArray a_sSubstrs() As String) As String
        Dim sRes As String
        Dim i As Integer

        sRes = sString

        For i = 0 To UBound(a_sSubstrs)
            If StartsWith(sRes, a_sSubstrs(i), bMatchCase) Then
                'удаляем подстроку из a_sSubstrs(i) в начале в строке sRes
                sRes = Mid(sRes, Len(a_sSubstrs(i)) + 1)
                sRes = Trim(sRes)
                ' Restarts the start scan from the first entry. The start side is fully stripped
                ' before the end side is looked at.
                i = -1
            End If
        Next
        For i = 0 To UBound(a_sSubstrs)
            If EndsWith(sRes, a_sSubstrs(i), bMatchCase) Then
                'удаляем подстроку из a_sSubstrs(i) в конце в строке sRes
                sRes = Left(sRes, Len(sRes) - Len(a_sSubstrs(i)))
                sRes = Trim(sRes)
                ' Restarts the end scan from the first entry after each removal.
                i = -1
            End If
        Next

        RemoveAllStartAndEndSubstrs = sRes
    End Function

    'Удаление всех символов, кроме букв и цифр
    'sException1, sException2 - 2 символа, которые не нужно удалять
    Public Function RemoveNonChars(ByVal sString As String, Optional ByVal sException1 As String = "", Optional ByVal sException2 As String = "") As String
        Dim sChar, sRes As String, i As Integer

        sRes = ""
        For i = 1 To Len(sString)
            sChar = Mid(sString, i, 1)
            If IsChar(sChar, False, sException1, sException2, "") Then sRes = sRes & sChar
        Next

        RemoveNonChars = sRes
    End Function

    'Удаление всех символов, кроме цифр
    'sException1-6 - 6 символов, которые не нужно удалять
    Public Function RemoveNonNumbers(ByVal sString As String, Optional ByVal sException1 As String = "", Optional ByVal sException2 As String = "",
                                     Optional ByVal sException3 As String = "", Optional ByVal sException4 As String = "",
                                     Optional ByVal sException5 As String = "", Optional ByVal sException6 As String = "") As String
        Dim sChar, sRes As String, i As Integer

        sRes = ""
        For i = 1 To Len(sString)
            sChar = Mid(sString, i, 1)
            ' An empty exception never matches, because sChar is always one character inside the
            ' loop.
            If IsNumeric(sChar) Or sChar = sException1 Or sChar = sException2 Or
                sChar = sException3 Or sChar = sException4 Or sChar = sException5 Or sChar = sException6 Then sRes = sRes & sChar
        Next

        RemoveNonNumbers = sRes
    End Function

    'Удаление из конца строки все символы, кроме цифр, начиная с последнего, пока не появляется цифра
    'sException1-6 - 6 символов, которые не нужно удалять
    Public Function RemoveEndNonNumbers(ByVal sString As String, Optional ByVal sException1 As String = "", Optional ByVal sException2 As String = "",
                                        Optional ByVal sException3 As String = "", Optional ByVal sException4 As String = "",
                                        Optional ByVal sException5 As String = "", Optional ByVal sException6 As String = "") As String
        Dim sChar, sRes As String, i As Integer

        sRes = sString
        ' The loop walks sString from its end and stops at the first digit or exception character.
        For i = Len(sString) To 1 Step -1
            sChar = Mid(sString, i, 1)
            If IsNumeric(sChar) Or sChar = sException1 Or sChar = sException2 Or
            sChar = sException3 Or sChar = sException4 Or sChar = sException5 Or sChar = sException6 Then
                Exit For
            Else
                sRes = RemoveEndSubstr(sRes, sChar, False, True)
            End If
        Next

        RemoveEndNonNumbers = sRes
    End Function

    'Удаляет все цифры из строки
    Public Function RemoveNumbers(ByVal sString As String) As String
        Dim sChar, sRes As String, i As Integer

        sRes = ""
        For i = 1 To Len(sString)
            sChar = Mid(sString, i, 1)
            ' Each character is tested on its own, and only characters that IsNumeric rejects are
            ' kept.
            If Not IsNumeric(sChar) Then sRes = sRes & sChar
        Next

        RemoveNumbers = sRes
    End Function

    Public Function RemoveCharsByPattern(ByVal sString As String, Optional ByVal sCharPattern As String = "[0-9A-zА-я]", Optional ByVal sChar1 As String = "",
                                         Optional ByVal sChar2 As String = "", Optional ByVal sChar3 As String = "") As String
        Dim sChar, sRes As String, i As Integer

        sRes = ""
        For i = 1 To Len(sString)
            sChar = Mid(sString, i, 1)
            ' Characters matching sCharPattern or one of the three characters are dropped, and all
            ' others are kept. Empty optional characters never match a single character.
            If sChar Like sCharPattern Or sChar = sChar1 Or sChar = sChar2 Or sChar = sChar3 Then 'удаляемый символ
            Else
                sRes = sRes & sChar
            End If
        Next

        RemoveCharsByPattern = sRes
    End Function

    ' Получить первое вхождение одной из подстрок
    Public Function GetOneOfSubstrIn(ByVal sString As String, ByVal bMatchCase As Boolean, ByVal ParamArray a_sSubstrs() As String) As Integer
        Dim i As Integer, lInStr As Integer

        For i = 0 To UBound(a_sSubstrs)
            ' Returns the position of the first substring, in argument order, that occurs
            ' anywhere. This is not necessarily the leftmost match in sString.
            lInStr = InStr(1, sString, a_sSubstrs(i), IIf(bMatchCase, CompareMethod.Binary, CompareMethod.Text))
            If lInStr > 0 Then
                Return lInStr
            End If
        Next

        Return 0
    End Function

    Public Function GetOneOfSubstrInExt(ByVal sString As String, ByVal bMatchCase As Boolean, ByVal lStart As Integer, ByVal ParamArray a_sSubstrs() As String) As Integer
        Dim i As Integer, lInStr As Integer

        For i = 0 To UBound(a_sSubstrs)
            lInStr = InStr(fNoLess(lStart, 1), sString, a_sSubstrs(i), IIf(bMatchCase, CompareMethod.Binary, CompareMethod.Text))
            If lInStr > 0 Then
                Return lInStr
            End If
        Next

        Return 0
    End Function

    'возвращает позицию вхождения шаблона sPattern в sString, начиная с позиции lStart
    'Возвращается 0, если sPattern не входит в sString
    Public Function GetPatternIn(sString As String, sPattern As String, Optional ByVal bMatchCase As Boolean = False,
                                 Optional ByVal lStart As Integer = 1) As Integer 'позиция начала
        ' Any runtime error is skipped. If no position is assigned, the function returns 0.
        On Error Resume Next

        Dim sString1 As String, sPattern1 As String, sChar1, sChar2, sAfterChar As String
        Dim iStart As Integer

        If bMatchCase Then
            sString1 = sString
            sPattern1 = sPattern
        Else
            sString1 = UCase(sString)
            sPattern1 = UCase(sPattern)
        End If

        ' The whole-word form is decided on the original sPattern. The delimiter class is then
        ' removed from the uppercased copy, and the text that is left is matched on its own.
        If StartsWithAndEndsWith(sPattern, "[!A-zА-я0-9_]", "[!A-zА-я0-9_]", True) Then 'шаблон из "целых слов", т.е. начинается и заканчивается не на "A-zА-я0-9_"
            'удаляем символы-разделители шаблона - "[!A-zА-я0-9_]"
            sPattern1 = Replace(sPattern1, "[!A-zА-я0-9_]", "")
            'сначала проверяем вхождение символа внутри строки
            If Not sString1 Like "*" & sPattern1 & "*" Then
                'если шаблона точно нет, то выходим
                Return 0
            Else
                'если может быть, то проверяем на "целое слово"
                sChar1 = sString1
                ' Only start positions from lStart on are tried. If the only match lies before
                ' lStart, the result is 0 even though the check above passed.
                For iStart = lStart To Len(sString1)
                    sChar1 = Mid(sString1, iStart)
                    If sChar1 Like sPattern1 & "*" Then
                        sChar2 = Mid(sString1, iStart - 1, 1) 'символ перед шаблоном
                        sAfterChar = Left(RemoveStartSubstr(sChar1, sPattern1, False, False), 1) 'символ после шаблона
                        'проверяем, чтобы перед шаблоном был разделитель [!A-zА-я0-9_] и после тоже
                        If (sChar2 Like "[!A-zА-я0-9_]" Or sChar2 = "[") _
                            And (sAfterChar Like "[!A-zА-я0-9_]" Or sAfterChar = "]") Then
                            GetPatternIn = iStart - 1
                        Else
                            GetPatternIn = iStart
                        End If
                        Exit For
                    End If
                Next
            End If
        Else
            'сначала проверяем вхождение символа внутри строки
            If Not sString1 Like "*" & sPattern1 & "*" Then
                'если шаблона точно нет, то выходим
                Return 0
            Else
                'если может быть, то проверяем 
                sChar1 = sString1
                ' Returns the first 1-based position, at or after lStart, where the rest of the
                ' string starts with the pattern.
                For iStart = lStart To Len(sString1)
                    sChar1 = Mid(sString1, iStart)
                    If sChar1 Like sPattern1 & "*" Then
                        GetPatternIn = iStart
                        Exit For
                    End If
                Next
            End If
        End If
    End Function

    'Выделяется подстрока в sString, которая попадает под шаблон sPattern: *Ious *  "aaaIouss bbb" -> "Iouss"
    Public Function GetSubstrByPattern(ByVal sString As String, ByVal sPattern As String, Optional ByVal bMatchCase As Boolean = False) As String 'символы нижнего и верхнего регистра вводятся свободно
        Dim sString1 As String, sPattern1 As String, sPartBeforeSub As String, sPatternBefore As String, sPatternAfter As String, sChar1 As String = ""
        Dim iStart1 As Integer, iStart2 As Integer, iStop1 As Integer, iStop2 As Integer, iEnd As Integer

        If bMatchCase Then
            sString1 = sString
            sPattern1 = sPattern
        Else
            sString1 = UCase(sString)
            sPattern1 = UCase(sPattern)
        End If

        ' This whole-string check returns "" early. The scans below run only when a match is known
        ' to exist.
        If Not sString1 Like "*" & sPattern1 & "*" Then
            'если шаблона нет, то выходим
            Return ""
        Else
            If Contains(sPattern, "*", True, 0) Then
                sPartBeforeSub = ""
                sPatternBefore = BeforeSubstr(sPattern1, "*", True, 1, True, True, False, 0)
                sPatternAfter = AfterSubstr(sPattern1, "*", True, 1, False, False, 1, 0)
                'ищем первое вхождение части шаблона после символа *
                For iStart1 = 1 To Len(sString1)
                    sChar1 = Mid(sString1, iStart1)
                    If sChar1 Like sPatternAfter & "*" Then
                        sPartBeforeSub = Left(sString1, iStart1 - 1)
                        Exit For
                    End If
                Next

                'ищем последнее вхождение части шаблона до символа * перед найденной частью
                For iStart2 = Len(sPartBeforeSub) To 1 Step -1
                    sChar1 = Mid(sPartBeforeSub, iStart2)
                    If sChar1 Like sPatternBefore & "*" Then
                        sPartBeforeSub = sChar1
                        Exit For
                    End If
                Next
                iStart2 = fNoLess(iStart2, 1)
                ' The pieces are cut from the original sString, not from the uppercased copy, so
                ' the result keeps the input's own case.
                GetSubstrByPattern = Mid(sString, iStart2, Len(sChar1)) & Mid(sString, iStart1, Len(sPatternAfter))
            Else
                'если нет подстановочного символа - ищем первое вхождение
                For iStop1 = 1 To Len(sString1)
                    sChar1 = Mid(sString1, iStop1)
                    If sChar1 Like sPattern1 & "*" Then
                        iStart1 = iStop1
                        Exit For
                    End If
                Next
                ' The range goes up to Len + 1 so that the last candidate is the text from iStart1
                ' to the end of the string. Example: "aBcDe" with pattern "B?D" gives iStart1 = 2,
                ' iEnd = 5, result "BcD".
                For iStop2 = iStart1 To Len(sString1) + 1
                    sChar1 = Mid(sString1, iStart1, iStop2 - iStart1)
                    If sChar1 Like sPattern1 Then
                        iEnd = iStop2
                        Exit For
                    End If
                Next
                GetSubstrByPattern = Mid(sString, iStart1, iEnd - iStart1)
            End If
        End If
    End Function

    'Удаляются первые lTimes вхождений подстроки, попадающей под шаблон sPattern: *Ious *  "aaaIouss bbb" -> "aaa "
    'lTimes - необязательный параметр. По умолчанию, если опущен, то удаляются все вхождения найденной подстроки
    Public Function RemoveStringByPattern(ByVal sString As String, ByVal sPattern As String, Optional ByVal bMatchCase As Boolean = False,
                                          Optional ByVal lTimes As Integer = -1) As String 'символы нижнего и верхнего регистра вводятся свободно
        On Error Resume Next

        Dim sRes As String, sDelsubstr As String

        sRes = sString
        sDelsubstr = GetSubstrByPattern(sRes, sPattern, bMatchCase)
        If sDelsubstr > "" Then
            ' Only literal copies of the first matched text are removed, up to lTimes copies, with
            ' -1 meaning all of them. Other text that would match the pattern differently stays.
            sRes = Replace(sRes, sDelsubstr, "", 1, lTimes)
        End If

        RemoveStringByPattern = sRes
    End Function

    'Удаляется lTimes-е вхождение подстрок, попадающих под шаблон sPattern: *Ious *  "aaaIouss bbb" -> "aaa "
    'lTimes - необязательный параметр. По умолчанию, если опущен, то удаляются все вхождения шаблона
    Public Function RemoveStringsByPattern(ByVal sString As String, ByVal sPattern As String, Optional ByVal bMatchCase As Boolean = False,
                                           Optional ByVal lTimes As Integer = -1) As String 'символы нижнего и верхнего регистра вводятся свободно
        On Error Resume Next

        Dim sRes As String, sDelsubstr As String, i As Integer

        sRes = sString
        i = 0
        Do
            sDelsubstr = GetSubstrByPattern(sRes, sPattern, bMatchCase)
            If sDelsubstr > "" Then
                ' Each pass removes the text matched on that pass, then looks for the pattern
                ' again in the shortened string. This lets several different matches be removed.
                sRes = Replace(sRes, sDelsubstr, "", 1, lTimes, IIf(bMatchCase, CompareMethod.Binary, CompareMethod.Text))
            Else
                Exit Do
            End If
            i = i + 1
        Loop While i <= 999

        RemoveStringsByPattern = sRes
    End Function

    'Возвращается string, который соответствует одному из заданных шаблонов
    Public Function GetStringByOneOfPatterns(ByVal sString As String, ByVal bMatchCase As Boolean, ByVal ParamArray a_sPatterns() As String) As String 'символы нижнего и верхнего регистра вводятся свободно
        Dim i As Integer, sWord As String

        For i = 0 To UBound(a_sPatterns)
            ' An empty result counts as no match. The first pattern in argument order that yields
            ' text wins.
            sWord = GetSubstrByPattern(sString, a_sPatterns(i), bMatchCase)
            If sWord > "" Then
                Return sWord
            End If
        Next

        Return ""
    End Function

    Public Function GetPatternInRev(ByVal sString As String, ByVal sPattern As String, Optional ByVal bMatchCase As Boolean = False) As Integer
        Dim i As Integer, sString1 As String, sPattern1 As String, sChar1 As String

        If bMatchCase Then
            sString1 = sString
            sPattern1 = sPattern
        Else
            sString1 = UCase(sString)
            sPattern1 = UCase(sPattern)
        End If

        'сначала проверяем вхождение символа внутри строки
        If Not sString1 Like "*" & sPattern1 & "*" Then
            'если шаблона точно нет, то выходим
            Return 0
        Else
            'если может быть, то проверяем 
            sChar1 = sString1
            ' Start positions are scanned from right to left, so the first hit is the largest
            ' matching position.
            For i = Len(sString1) - 1 To 1 Step -1
                sChar1 = Mid(sString1, i)
                If sChar1 Like sPattern1 & "*" Then
                    Return i
                End If
            Next
        End If

        Return 0
    End Function

    ' Получить первое вхождение одного из шаблонов
    Public Function GetOneOfPatternsIn(ByVal sString As String, ByVal bMatchCase As Boolean, ByVal ParamArray a_sPatterns() As String) As Integer
        Dim i As Integer, lInStr As Integer

        For i = 0 To UBound(a_sPatterns)
            ' Patterns are tried in argument order and always from position 1. The first pattern
            ' that matches wins, even if another pattern matches further left.
            lInStr = GetPatternIn(sString, a_sPatterns(i), bMatchCase, 1)
            If lInStr > 0 Then
                Return lInStr
            End If
        Next

        Return 0
    End Function

End Module
