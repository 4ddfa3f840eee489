Imports IxbeVex.MBase

Partial Public Module MStrings

#Region "Функции удаления/замены начальных/конечных подстрок. Удаление/замена символов. Замена по маскам"
    ''' <summary>
    ''' Заменяет начало строки на указанные подстроки
    ''' </summary>
    ''' <param name="sString"></param>
    ''' <param name="sReplaceWith"></param>
    ''' <param name="bMatchCase"></param>
    ''' <param name="a_sSubstrs"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReplaceStartSubstrs(sString As String, sReplaceWith As String, bMatchCase As Boolean, ParamArray a_sSubstrs() As String) As String
        Dim i As Integer
        ReplaceStartSubstrs = sString
        For i = 0 To UBound(a_sSubstrs, 1)
            ' Each entry is applied to the result of the previous one, so list order matters.
            ReplaceStartSubstrs = ReplaceStartSubstr(ReplaceStartSubstrs, a_sSubstrs(i), sReplaceWith, bMatchCase)
        Next
    End Function

    ''' <summary>
    ''' Удаляет подстроки, пока есть начальные совпадения с ними
    ''' </summary>
    ''' <param name="sString"></param>
    ''' <param name="bMatchCase"></param>
    ''' <param name="a_sSubstrs"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Extension()>
    Public Function RemoveAllStartSubstrs(sString As String, bMatchCase As Boolean, ParamArray a_sSubstrs() As String) As String
        Dim i As Integer
        RemoveAllStartSubstrs = MyTrim(sString, "")
        For i = 0 To UBound(a_sSubstrs, 1)
            ' Empty entries are skipped. Removing zero characters and restarting could never
            ' make progress.
            If a_sSubstrs(i) > "" AndAlso StartsWith(RemoveAllStartSubstrs, a_sSubstrs(i), bMatchCase) Then
                RemoveAllStartSubstrs = Mid(RemoveAllStartSubstrs, Len(a_sSubstrs(i)) + 1)
                ' Spaces are trimmed after each removal, so "ab  cd" with "ab" becomes "cd"
                ' and the next check sees "cd".
                RemoveAllStartSubstrs = Trim(RemoveAllStartSubstrs)
                ' Setting i to -1 restarts the scan at the first entry after Next. This way
                ' removal repeats until no entry matches the start. For example, "ab ab x"
                ' with "ab" becomes "x".
                i = -1
            End If
        Next
        RemoveAllStartSubstrs = MyTrim(RemoveAllStartSubstrs, "")
    End Function

    ''' <summary>
    ''' Удаляет начальную и конечную подстроки
    ''' </summary>
    ''' <param name="sString"></param>
    ''' <param name="sStartSubstr"></param>
    ''' <param name="sEndSubstr"></param>
    ''' <param name="bMatchCase"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RemoveStartAndEndSubstrs(sString As String, sStartSubstr As String, sEndSubstr As String, Optional bMatchCase As Boolean = False) As String
        RemoveStartAndEndSubstrs = sString
        RemoveStartAndEndSubstrs = RemoveStartSubstr(RemoveStartAndEndSubstrs, sStartSubstr, bMatchCase, False)
        RemoveStartAndEndSubstrs = RemoveEndSubstr(RemoveStartAndEndSubstrs, sEndSubstr, bMatchCase, True)
    End Function

    ''' <summary>
    ''' Удаляет конечные подстроки, если они найдены
    ''' </summary>
    ''' <param name="sString"></param>
    ''' <param name="bMatchCase"></param>
    ''' <param name="a_sSubstrs"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RemoveEndSubstrs(sString As String, bMatchCase As Boolean, ParamArray a_sSubstrs() As String) As String
        Dim i As Integer, sEnd As String
        RemoveEndSubstrs = sString
        For i = 0 To UBound(a_sSubstrs, 1)
            ' Right returns the whole string when the substring is longer, so the comparison
            ' then succeeds only on equal text.
            sEnd = Right(RemoveEndSubstrs, Len(a_sSubstrs(i)))
            If Not bMatchCase Then
                sEnd = UCase(sEnd)
                a_sSubstrs(i) = UCase(a_sSubstrs(i))
            End If
            If sEnd = a_sSubstrs(i) Then
                RemoveEndSubstrs = Left(RemoveEndSubstrs, Len(RemoveEndSubstrs) - Len(a_sSubstrs(i)))
                ' Only the first matching entry in list order is removed, so longer suffixes
                ' that end with shorter ones must be listed first.
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Заменяет подстроку в конце строки
    ''' </summary>
    ''' <param name="sString">Строка</param>
    ''' <param name="bMatchCase">Регистр важен</param>
    ''' <param name="sEndSubstr">Искомая конечная подстрока</param>
    ''' <param name="sReplaceWith">На что заменять</param>
    ''' <returns>Измененная строка</returns>
    ''' <remarks></remarks>
    Public Function ReplaceEndSubstr(sString As String, bMatchCase As Boolean _
                                        , sEndSubstr As String, sReplaceWith As String) As String
        Dim sEnd As String
        ReplaceEndSubstr = sString
        sEnd = Right(ReplaceEndSubstr, Len(sEndSubstr))
        If Not bMatchCase Then
            sEnd = UCase(sEnd)
            sEndSubstr = UCase(sEndSubstr)
        End If
        ' With an empty sEndSubstr, Right returns "", which always matches. sReplaceWith is
        ' then appended to the whole string.
        If sEnd = sEndSubstr Then ReplaceEndSubstr = Left(ReplaceEndSubstr, Len(ReplaceEndSubstr) - Len(sEndSubstr)) + sReplaceWith
    End Function

    ''' <summary>
    ''' Заменяет конечные подстроки, если они найдены
    ''' </summary>
    ''' <param name="sString"></param>
    ''' <param name="bMatchCase"></param>
    ''' <param name="a_sSubstrs"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReplaceEndSubstrs(sString As String, bMatchCase As Boolean, sReplaceWith As String, ParamArray a_sSubstrs() As String) As String
        Dim i As Integer, sEnd As String
        ReplaceEndSubstrs = sString
        For i = 0 To UBound(a_sSubstrs, 1)
            sEnd = Right(ReplaceEndSubstrs, Len(a_sSubstrs(i)))
            If Not bMatchCase Then
                sEnd = UCase(sEnd)
                a_sSubstrs(i) = UCase(a_sSubstrs(i))
            End If
            If sEnd = a_sSubstrs(i) Then
                ReplaceEndSubstrs = Left(ReplaceEndSubstrs, Len(ReplaceEndSubstrs) - Len(a_sSubstrs(i))) + sReplaceWith
                ' Only the first matching entry in list order is replaced, so longer suffixes
                ' must come before shorter ones they end with.
                Exit For
            End If
        Next
    End Function

    Public Function RemoveAllEndSubstrs(sString As String, bMatchCase As Boolean, ParamArray a_sSubstrs() As String) As String
        Dim i As Integer
        RemoveAllEndSubstrs = sString
        For i = 0 To UBound(a_sSubstrs, 1)
            If EndsWith(RemoveAllEndSubstrs, a_sSubstrs(i), bMatchCase) Then
                RemoveAllEndSubstrs = Left(RemoveAllEndSubstrs, Len(RemoveAllEndSubstrs) - Len(a_sSubstrs(i)))
                RemoveAllEndSubstrs = Trim(RemoveAllEndSubstrs)
                ' Setting i to -1 restarts the scan from the first entry, so suffixes are
                ' removed repeatedly until none matches the end.
                i = -1
            End If
        Next
    End Function

    ''' <summary>
    ''' Удаляет с конца строки все совпадения подстроки, пока есть совпадения
    ''' </summary>
    ''' <param name="sString"></param>
    ''' <param name="sSubstr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RemoveAllEndSubstr(sString As String, sSubstr As String) As String
        RemoveAllEndSubstr = sString
        Do Until RemoveAllEndSubstr = ""
            ' sSubstr is used as a Like pattern, so ?, #, * and [ in it act as wildcards. Each
            ' pass drops Len(sSubstr) characters.
            If Not RemoveAllEndSubstr Like "*" & sSubstr Then Exit Do
            RemoveAllEndSubstr = Left(RemoveAllEndSubstr, Len(RemoveAllEndSubstr) - Len(sSubstr))
        Loop
    End Function

    ''' <summary>
    ''' Удаляет последние нечисловые символы, кроме символов-исключений
    ''' </summary>
    ''' <param name="sString"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RemoveAllEndNonChars(sString As String, Optional sException1 As String = "", Optional sException2 As String = "") As String
        RemoveAllEndNonChars = sString
        ' Or does not short-circuit, so IsChar also runs on the empty string produced by
        ' Right. The emptiness test ends the loop.
        Do Until IsChar(Right(RemoveAllEndNonChars, 1), True, sException1, sException2, "") Or RemoveAllEndNonChars = ""
            RemoveAllEndNonChars = Left(RemoveAllEndNonChars, Len(RemoveAllEndNonChars) - 1)
        Loop
    End Function

    ''' <summary>
    ''' Удаляет последние цифры
    ''' </summary>
    ''' <param name="sString"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RemoveAllEndNumbers(sString As String) As String
        RemoveAllEndNumbers = sString
        Do Until RemoveAllEndNumbers = ""
            ' "*#" is true only when the last character is a digit 0-9. For example, "ab12"
            ' becomes "ab".
            If RemoveAllEndNumbers Like "*#" = False Then Exit Do
            RemoveAllEndNumbers = Left(RemoveAllEndNumbers, Len(RemoveAllEndNumbers) - 1)
        Loop
    End Function

    ''' <summary>
    ''' Удаляет завершающие нечисловые символы
    ''' </summary>
    ''' <param name="sString"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RemoveAllEndNonNumbers(sString As String) As String
        RemoveAllEndNonNumbers = sString
        Do Until RemoveAllEndNonNumbers = ""
            ' Stops at the first trailing digit. For example, "12ab." becomes "12".
            If RemoveAllEndNonNumbers Like "*#" Then Exit Do
            RemoveAllEndNonNumbers = Left(RemoveAllEndNonNumbers, Len(RemoveAllEndNonNumbers) - 1)
        Loop
    End Function

    ''' <summary>
    ''' Удаляет начальные символы, пока не была найдена цифра
    ''' </summary>
    ''' <param name="sString"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RemoveAllStartNonNumbers(sString As String) As String
        RemoveAllStartNonNumbers = sString
        Do Until RemoveAllStartNonNumbers = ""
            ' Drops leading characters until a digit comes first. For example, "ab12" becomes
            ' "12".
            If RemoveAllStartNonNumbers Like "#*" Then Exit Do
            RemoveAllStartNonNumbers = Mid(RemoveAllStartNonNumbers, 2)
        Loop
    End Function

    ''' <summary>
    ''' Удаляет начало и конец строки, если они содержат подстроки
    ''' </summary>
    ''' <param name="sString"></param>
    ''' <param name="bMatchCase"></param>
    ''' <param name="a_sSubstrs"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RemoveAllStartAndEndSubstrs(sString As String, bMatchCase As Boolean, ParamArray a_sSubstrs() As String) As String
        Dim i As Integer
        RemoveAllStartAndEndSubstrs = sString
        ' удаляем начальные подстроки
        For i = 0 To UBound(a_sSubstrs, 1)
            If StartsWith(RemoveAllStartAndEndSubstrs, a_sSubstrs(i), bMatchCase) Then
                RemoveAllStartAndEndSubstrs = Mid(RemoveAllStartAndEndSubstrs, Len(a_sSubstrs(i)) + 1)
                RemoveAllStartAndEndSubstrs = Trim(RemoveAllStartAndEndSubstrs)
                ' Setting i to -1 restarts the scan from the first entry, so start removal
                ' repeats until no entry matches.
                i = -1
            End If
        Next
        ' удаляем конечные подстроки
        For i = 0 To UBound(a_sSubstrs, 1)
            If EndsWith(RemoveAllStartAndEndSubstrs, a_sSubstrs(i), bMatchCase) Then
                RemoveAllStartAndEndSubstrs = Left(RemoveAllStartAndEndSubstrs, Len(RemoveAllStartAndEndSubstrs) - Len(a_sSubstrs(i)))
                RemoveAllStartAndEndSubstrs = Trim(RemoveAllStartAndEndSubstrs)
                ' Setting i to -1 restarts the scan, so end removal repeats until no entry
                ' matches the end.
                i = -1
            End If
        Next
    End Function

    Public Function RemoveNonChars(sString As String, Optional sException1 As String = "", Optional sException2 As String = "") As String
        Dim i As Integer, sChar As String
        RemoveNonChars = ""
        For i = 1 To Len(sString)
            sChar = Mid(sString, i, 1)
            If IsChar(sChar, False, sException1, sException2, "") Then RemoveNonChars = RemoveNonChars & sChar
        Next
    End Function

    ''' <summary>
    ''' Удаляет нечисловые символы
    ''' </summary>
    ''' <param name="sString"></param>
    ''' <param name="sException1"></param>
    ''' <param name="sException2"></param>
    ''' <param name="sException3"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RemoveNonNumbers(sString As String _
                                , Optional sException1 As String = "" _
                                , Optional sException2 As String = "" _
                                , Optional sException3 As String = "" _
                                , Optional sException4 As String = "" _
                                , Optional sException5 As String = "" _
                                , Optional sException6 As String = "") As String
        Dim i As Integer, sChar As String
        RemoveNonNumbers = ""
        For i = 1 To Len(sString)
            sChar = Mid(sString, i, 1)
            ' Each sChar is one character, so an exception left as "" never matches. Only
            ' non-empty exceptions keep extra characters.
            If IsNumeric(sChar) _
           Or sChar = sException1 _
           Or sChar = sException2 _
           Or sChar = sException3 _
           Or sChar = sException4 _
           Or sChar = sException5 _
           Or sChar = sException6 _
            Then RemoveNonNumbers = RemoveNonNumbers & sChar
        Next
    End Function

    ''' <summary>
    ''' Удаляет с конца строки нечисловые символы, пока не будет найден символ-исключение
    ''' </summary>
    ''' <param name="sString">Строка</param>
    ''' <param name="sException1"></param>
    ''' <param name="sException2"></param>
    ''' <param name="sException3"></param>
    ''' <param name="sException4"></param>
    ''' <param name="sException5"></param>
    ''' <param name="sException6"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RemoveEndNonNumbers(sString As String _
                                , Optional sException1 As String = "" _
                                , Optional sException2 As String = "" _
                                , Optional sException3 As String = "" _
                                , Optional sException4 As String = "" _
                                , Optional sException5 As String = "" _
                                , Optional sException6 As String = "") As String
        Dim i As Integer, sChar As String
        RemoveEndNonNumbers = sString
        For i = Len(sString) To 1 Step -1
            ' Characters are read from the original sString by index while removals apply to
            ' the result. The walk stops at the first digit or exception from the end.
            sChar = Mid(sString, i, 1)
            If IsNumeric(sChar) _
           Or sChar = sException1 _
           Or sChar = sException2 _
           Or sChar = sException3 _
           Or sChar = sException4 _
           Or sChar = sException5 _
           Or sChar = sException6 _
           Then Exit For
            RemoveEndNonNumbers = RemoveEndSubstr(RemoveEndNonNumbers, sChar, False, True)
        Next
    End Function

    ''' <summary>
    ''' Удаляет в строке цифры
    ''' </summary>
    ''' <param name="sString"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RemoveNumbers(sString As String) As String
        Dim i As Integer, sChar As String
        RemoveNumbers = ""
        For i = 1 To Len(sString)
            sChar = Mid(sString, i, 1)
            If Not IsNumeric(sChar) Then RemoveNumbers = RemoveNumbers & sChar
        Next
    End Function

    ''' <summary>
    ''' Удаляет символы, подходящие под шаблон
    ''' </summary>
    ''' <param name="sString"></param>
    ''' <param name="sCharPattern">Шаблон удаляемого символа</param>
    ''' <param name="sChar1">Дополнительно удаляемый символ</param>
    ''' <param name="sChar2">Дополнительно удаляемый символ</param>
    ''' <param name="sChar3">Дополнительно удаляемый символ</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RemoveCharsByPattern(sString As String _
                                         , Optional sCharPattern As String = "[0-9A-zА-я]" _
                                         , Optional sChar1 As String = "", Optional sChar2 As String = "", Optional sChar3 As String = "") As String
        Dim i As Integer, sChar As String
        RemoveCharsByPattern = ""
        For i = 1 To Len(sString)
            sChar = Mid(sString, i, 1)
            ' A character is kept only if it matches neither the pattern nor any of the extra
            ' characters. Extras left as "" match nothing.
            If Not (sChar Like sCharPattern) _
            And Not (sChar = sChar1) _
            And Not (sChar = sChar2) _
            And Not (sChar = sChar3) _
            Then
                RemoveCharsByPattern = RemoveCharsByPattern & sChar
            End If
        Next
    End Function
#End Region

#Region "Функции получения части строки"
    Public Function GetOneOfSubstrIn(sString As String, bMatchCase As Boolean, ParamArray a_sSubstrs() As String) As Integer
        Dim i As Integer, lPos As Integer
        For i = 0 To UBound(a_sSubstrs, 1)
            ' Returns the position of the first listed substring that occurs, not the leftmost
            ' one overall. For example, "abc" with "c", "a" returns 3. An empty entry returns
            ' 1, because InStr reports the start position for an empty search string.
            lPos = InStr(1, sString, a_sSubstrs(i), CInt(IIf(bMatchCase, CompareMethod.Binary, CompareMethod.Text)))
            If lPos > 0 Then Return lPos
        Next
        Return 0
    End Function

    Public Function GetOneOfSubstrInExt(sString As String, bMatchCase As Boolean, lStart As Integer, ParamArray a_sSubstrs() As String) As Integer
        Dim i As Integer, lPos As Integer
        For i = 0 To UBound(a_sSubstrs, 1)
            ' Entries are tried in list order from lStart. An empty entry returns the start
            ' position.
            lPos = InStr(fNoLess(lStart, 1), sString, a_sSubstrs(i), CInt(IIf(bMatchCase, CompareMethod.Binary, CompareMethod.Text)))
            If lPos > 0 Then Return lPos
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Получает позицию шаблона в строке
    ''' </summary>
    ''' <param name="sString">Строка</param>
    ''' <param name="sPattern">Шаблон</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetPatternIn(sString As String, sPattern As String, Optional bMatchCase As Boolean = False, Optional lStart As Integer = 1) As Integer
        ' Any runtime error is swallowed, and the function then returns the iBeg found so far,
        ' 0 if none.
        On Error Resume Next
        Dim sPtrn As String, sStr As String, sBefore As String, sAfter As String, i As Integer, iBeg As Integer, iEnd As Integer

        ' Without bMatchCase, both string and pattern are uppercased. This also uppercases
        ' letter ranges inside brackets, so "[a-z]" becomes "[A-Z]".
        If bMatchCase = True Then
            sStr = sString
            sPtrn = sPattern
        Else
            sStr = UCase(sString)
            sPtrn = UCase(sPattern)
        End If
        If StartsWithAndEndsWith(sPattern, "[!A-zА-я0-9_]", "[!A-zА-я0-9_]", True) Then
            sPtrn = Replace(sPtrn, "[!A-zА-я0-9_]", "")
            ' A quick whole-string Like test returns 0 before the per-position scan when the
            ' pattern occurs nowhere.
            If Not sStr Like "*" & sPtrn & "*" Then Exit Function
            ' пробегаемся по строке
            Dim sCurStr As String = sStr
            For i = lStart To Len(sStr)
                ' находим строку, начинающуюся с поисковой подстроки
                sCurStr = Mid(sStr, i)
                If sCurStr Like sPtrn & "*" Then
                    ' определяем символ перед началом найденной подстроки
                    sBefore = Mid(sStr, i - 1, 1)
                    sAfter = Left(RemoveStartSubstr(sCurStr, sPtrn, False, False), 1)
                    ' An opening or closing square bracket also counts as a word boundary.
                    If (sBefore Like "[!A-zА-я0-9_]" Or sBefore = "[") _
                      And _
                       (sAfter Like "[!A-zА-я0-9_]" Or sAfter = "]") _
                    Then
                        ' Returns the position of the boundary character before the word. That
                        ' character is what the pattern's leading bracket class stands for.
                        iBeg = i - 1
                        Exit For
                    Else
                        ' не подходит - начальная позиция будет ДАЛЬШЕ
                        ' Only with bMatchCase are the boundary classes cut from sPtrn; without it
                        ' they stay in sPtrn, so this tail already starts at the boundary.
                        If Not bMatchCase Then iBeg = i : Exit For
                    End If
                End If
            Next
        Else
            If Not sStr Like "*" & sPtrn & "*" Then Exit Function
            ' пробегаемся по строке
            Dim sCurStr As String = sStr
            For i = lStart To Len(sStr)
                ' находим строку, начинающуюся с поисковой подстроки
                sCurStr = Mid(sStr, i)
                ' Returns the 1-based start of the first tail from lStart that begins with the
                ' pattern. For example, "xxAB" with "A?" returns 3.
                If sCurStr Like sPtrn & "*" Then
                    iBeg = i
                    Exit For
                End If
            Next
        End If

        GetPatternIn = iBeg
    End Function

    ''' <summary>
    ''' Получает подстроку по шаблону
    ''' </summary>
    ''' <param name="sString"></param>
    ''' <param name="sPattern"></param>
    ''' <param name="bMatchCase"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSubstrByPattern(sString As String, sPattern As String, Optional bMatchCase As Boolean = False) As String
        Dim i As Integer, j As Integer, iBeg As Integer, iEnd As Integer
        Dim sPtrn As String, sStr As String, sCurStr As String = "", sBefore As String, sAfter As String

        If bMatchCase = True Then
            sStr = sString
            sPtrn = sPattern
        Else
            sStr = UCase(sString)
            sPtrn = UCase(sPattern)
        End If
        ' проверяем наличие шаблона в строке
        If Not sStr Like "*" & sPtrn & "*" Then Return ""
        If Contains(sPattern, "*", True, 0) Then
            Dim sBeforePtrn As String = "", sAfterPtrn As String = "", sBeforeStr As String = "", sAfterStr As String = "", sSubstr As String = ""
            ' шаблон состоит из двух подстановок
            sBeforePtrn = BeforeSubstr(sPtrn, "*", True, 1, True, True, False, 0)
            sAfterPtrn = AfterSubstr(sPtrn, "*", True, 1, False, False, 1, 0)
            ' ищем совпадение конечной подстановки
            For i = 1 To Len(sStr)
                sCurStr = Mid(sStr, i)
                If sCurStr Like sAfterPtrn & "*" Then
                    sBeforeStr = Left(sStr, i - 1)
                    sSubstr = Mid(sStr, i, Len(sAfterPtrn))
                    iEnd = i
                    Exit For
                End If
            Next
            ' ищем совпадение начальной подстановки
            For j = Len(sBeforeStr) To 1 Step -1
                sCurStr = Mid(sBeforeStr, j)
                If sCurStr Like sBeforePtrn & "*" Then
                    sBeforeStr = sCurStr
                    iBeg = j
                    Exit For
                End If
            Next
            j = fNoLess(j, 1)
            ' The result is cut from sString, not the uppercased copy, so original case is
            ' kept. The end part is taken as Len(sAfterPtrn) characters: "?" and "#" count as
            ' one, but a bracket class counts its full text length.
            GetSubstrByPattern = Mid(sString, j, Len(sCurStr)) + Mid(sString, i, Len(sAfterPtrn))
        Else
            ' в шаблоне нет подстановки, ищем просто от первого вхождения
            For i = 1 To Len(sStr)
                sCurStr = Mid(sStr, i)
                If sCurStr Like sPtrn & "*" Then
                    iBeg = i
                    Exit For
                End If
            Next
            ' находим последнее вхождение
            For i = iBeg To Len(sStr) + 1
                sCurStr = Mid(sStr, iBeg, i - iBeg)
                If sCurStr Like sPtrn Then
                    iEnd = i
                    Exit For
                End If
            Next
            ' iEnd is exclusive. For example, "xxAB1" with pattern "AB#" gives iBeg 3 and iEnd
            ' 6, so the result is Mid(sString, 3, 3) = "AB1".
            GetSubstrByPattern = Mid(sString, iBeg, iEnd - iBeg)
        End If
    End Function

    ''' <summary>
    ''' Удаляет подстроку в соответствии с шаблоном
    ''' </summary>
    ''' <param name="sString"></param>
    ''' <param name="sPattern"></param>
    ''' <param name="bMatchCase"></param>
    ''' <param name="lTimes"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RemoveStringByPattern(sString As String, sPattern As String, Optional bMatchCase As Boolean = False, Optional lTimes As Integer = -1) As String
        ' Errors are swallowed, so a failing search returns the input unchanged.
        On Error Resume Next
        Dim sRemoveString As String
        RemoveStringByPattern = sString
        sRemoveString = GetSubstrByPattern(RemoveStringByPattern, sPattern, bMatchCase)
        ' Replace with lTimes -1 removes every occurrence of the found text, not only the
        ' matched one.
        If sRemoveString > "" Then RemoveStringByPattern = Replace(RemoveStringByPattern, sRemoveString, "", , lTimes)
    End Function

    ''' <summary>
    ''' Удаляет подстроки по шаблону
    ''' </summary>
    ''' <param name="sString"></param>
    ''' <param name="sPattern"></param>
    ''' <param name="bMatchCase"></param>
    ''' <param name="lTimes"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RemoveStringsByPattern(sString As String, sPattern As String, Optional bMatchCase As Boolean = False, Optional lTimes As Integer = -1) As String
        On Error Resume Next
        Dim i As Integer, sRemoveString As String
        RemoveStringsByPattern = sString
        ' At most 1000 passes. Each pass looks up a new match in the already shortened string
        ' and stops when none is left.
        For i = 0 To 999
            sRemoveString = GetSubstrByPattern(RemoveStringsByPattern, sPattern, bMatchCase)
            If sRemoveString > "" Then
                RemoveStringsByPattern = Replace(RemoveStringsByPattern, sRemoveString, "", , lTimes, IIf(bMatchCase, CompareMethod.Binary, CompareMethod.Text))
            Else
                Exit For
            End If
        Next
    End Function

    Public Function GetStringByOneOfPatterns(sString As String, bMatchCase As Boolean, ParamArray a_sPatterns() As String) As String
        Dim i As Integer, sSubstr As String
        For i = 0 To UBound(a_sPatterns, 1)
            sSubstr = GetSubstrByPattern(sString, a_sPatterns(i), bMatchCase)
            ' The first pattern in list order that yields text wins, not the leftmost match.
            If sSubstr > "" Then Return sSubstr
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Получает последнее вхождение шаблона в строке
    ''' </summary>
    ''' <param name="sString"></param>
    ''' <param name="sPattern"></param>
    ''' <param name="bMatchCase"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetPatternInRev(sString As String, sPattern As String, Optional bMatchCase As Boolean = False) As Integer
        Dim i As Integer, sPtrn As String, sStr As String

        If bMatchCase = True Then
            sStr = sString
            sPtrn = sPattern
        Else
            sStr = UCase(sString)
            sPtrn = UCase(sPattern)
        End If

        If Not sStr Like "*" & sPtrn & "*" Then Exit Function
        ' пробегаемся по строке
        Dim sCurStr As String = sStr
        For i = Len(sStr) To 1 Step -1
            ' находим строку, начинающуюся с поисковой подстроки
            sCurStr = Mid(sStr, i)
            ' Scanning backwards, the first tail that starts with the pattern gives the
            ' rightmost start found.
            If sCurStr Like sPtrn & "*" Then
                Return i
            End If
        Next
        Return 0
    End Function

    Public Function GetOneOfPatternsIn(sString As String, bMatchCase As Boolean, ParamArray a_sPatterns() As String) As Integer
        Dim i As Integer, lPos As Integer
        For i = 0 To UBound(a_sPatterns, 1)
            lPos = GetPatternIn(sString, a_sPatterns(i), bMatchCase)
            If lPos > 0 Then Return lPos
        Next
        Return 0
    End Function

    Public Function OneOfPatternsExists(sString As String, bMatchCase As Boolean, ParamArray a_sPatterns() As String) As Boolean
        Dim i As Integer, bRes As Boolean
        For i = 0 To UBound(a_sPatterns, 1)
            If bMatchCase Then
                ' The whole string must match the pattern, so a containment test needs "*"
                ' around the pattern.
                If sString Like a_sPatterns(i) Then
                    bRes = True
                    Exit For
                End If
            Else
                ' Lowercasing both sides also lowercases bracket ranges in the pattern.
                If LCase(sString) Like LCase(a_sPatterns(i)) Then
                    bRes = True
                    Exit For
                End If
            End If
        Next
        Return bRes
    End Function
#End Region

#Region "Функции удаления подстроки"
    ''' <summary>
    ''' Заменяет подстроки
    ''' </summary>
    ''' <param name="sString"></param>
    ''' <param name="bMatchCase"></param>
    ''' <param name="a_sPatterns"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReplacePatterns(sString As String, sReplaceWith As String, bMatchCase As Boolean, ParamArray a_sPatterns() As String) As String
        Dim i As Integer, lPos As Integer, lStart As Integer, lLen As Integer
        ReplacePatterns = sString
        For i = 0 To UBound(a_sPatterns, 1)
            lStart = 1
            While True
                lPos = GetPatternIn(ReplacePatterns, a_sPatterns(i), bMatchCase, lStart)
                If lPos = 0 Then Exit While
                ' The shortest text at lPos that is Like the pattern is replaced, as wildcards and
                ' ranges make it shorter or longer than the pattern text. Each pass searches on
                ' after the inserted sReplaceWith.
                For lLen = 1 To Len(ReplacePatterns) - lPos
                    If LikesAny(Mid(ReplacePatterns, lPos, lLen), bMatchCase, a_sPatterns(i)) Then Exit For
                Next
                ReplacePatterns = Left(ReplacePatterns, lPos - 1) + sReplaceWith + Mid(ReplacePatterns, lPos + lLen)
                lStart = lPos + Len(sReplaceWith)
            End While
        Next
    End Function

    ''' <summary>
    ''' Удаляет начальный шаблон, если есть совпадение с ним
    ''' </summary>
    ''' <param name="sString"></param>
    ''' <param name="bMatchCase"></param>
    ''' <param name="sPattern"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RemoveStartPattern(sString As String, bMatchCase As Boolean, sPattern As String) As String
        If LikesAny(sString, bMatchCase, sPattern & "*") Then
            Dim i As Integer
            For i = 1 To Len(sString)
                ' Finds the shortest prefix that matches. For example, "12ab" with "#*"
                ' matches "1" and yields "2ab".
                If LikesAny(Left(sString, i), bMatchCase, sPattern) Then Exit For
            Next
            RemoveStartPattern = Mid(sString, i + 1)
        Else
            RemoveStartPattern = sString
        End If
    End Function

    ''' <summary>
    ''' Удаляет первый из перечисленных начальных шаблонов, пока есть совпадения
    ''' </summary>
    ''' <param name="sString"></param>
    ''' <param name="bMatchCase"></param>
    ''' <param name="a_sPatterns"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RemoveOneOfStartPatterns(sString As String, bMatchCase As Boolean, ParamArray a_sPatterns() As String) As String
        Dim i As Integer, sRes As String = ""
        For i = 0 To UBound(a_sPatterns, 1)
            sRes = RemoveStartPattern(sString, bMatchCase, a_sPatterns(i))
            ' A successful removal always drops at least one character, so an unchanged length
            ' means no match. With no patterns at all the result is "".
            If Len(sRes) <> Len(sString) Then Exit For
        Next
        Return sRes
    End Function

    ''' <summary>
    ''' Удаляет начальные шаблоны, пока есть совпадения
    ''' </summary>
    ''' <param name="sString"></param>
    ''' <param name="bMatchCase"></param>
    ''' <param name="sPattern"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RemoveAllStartPatterns(sString As String, bMatchCase As Boolean, sPattern As String) As String
        Dim i As Integer
        RemoveAllStartPatterns = sString
        ' The cap of Short.MaxValue passes bounds the loop. Each pass removes at least one
        ' leading character.
        For i = 0 To Short.MaxValue - 1
            ' The current string is tested for a prefix matching sPattern.
            If LikesAny(RemoveAllStartPatterns, bMatchCase, sPattern & "*") Then
                RemoveAllStartPatterns = RemoveStartPattern(RemoveAllStartPatterns, bMatchCase, sPattern)
            Else
                Exit For
            End If
        Next
    End Function

    Public Function RemoveAllStartLetters(sString As String, Optional bRusLetters As Boolean = True, Optional bEngLetters As Boolean = False) As String
        ' With only bRusLetters set, the pattern is "[А-я]*", so "абв12" loses one letter per
        ' pass and becomes "12".
        Dim sPtrn As String = "[" & IIf(bEngLetters, "A-z", "") & IIf(bRusLetters, "А-я", "") & "]*"
        Return RemoveAllStartPatterns(sString, True, sPtrn)
    End Function
#End Region

#Region "Функции вставки подстрок по шаблону"
    Public Function InsertIntoPattern(sString As String, sPattern As String _
                            , Optional bMatchCase As Boolean = False _
                            , Optional lLeftIndent As Integer = 0 _
                            , Optional sInsertString As String = "" _
                            , Optional lRightIndent As Integer = 0 _
        ) As String
        Dim lPos As Integer
        InsertIntoPattern = sString
        Do
            ' lPos starts at 0, so the first search begins at 1. Each later search begins one
            ' past the previous match, counted in the already modified string.
            lPos = GetPatternIn(InsertIntoPattern, sPattern, bMatchCase, lPos + 1)
            If lPos = 0 Then Exit Do
            ' Keeps lLeftIndent characters of the match, inserts sInsertString, then drops the
            ' next lRightIndent characters. For example, "a,b" with pattern ",", left 1,
            ' insert " " and right 0 gives "a," + " " + "b" = "a, b". The next search starts
            ' at 3 and finds nothing. With left 0 or less, the search goes on past the inserted
            ' text, so the moved match is not found again.
            InsertIntoPattern = Left(InsertIntoPattern, lPos - 1 + lLeftIndent) + sInsertString + Mid(InsertIntoPattern, lPos + lLeftIndent + lRightIndent)
            If lLeftIndent <= 0 Then lPos = lPos + Len(sInsertString)
        Loop
    End Function
#End Region

End Module
