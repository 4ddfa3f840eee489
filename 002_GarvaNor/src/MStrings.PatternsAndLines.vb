Imports VB = Microsoft.VisualBasic

Partial Public Module MStrings

#Region "Поиск шаблонов"

    ''' <summary>
    ''' Проверяет, существует ли в строке sString один из шаблонов a_sPatterns, сравнивая с образцом Like.
    ''' </summary>
    ''' <param name="sString">Строка, в которой будет осуществляться поиск</param>
    ''' <param name="bMatchCase">Если задано True, учитывается регистр букв (функция чувствительна к регистру)</param>
    ''' <param name="a_sPatterns">Массив, перечисляющий искомые шаблоны
    ''' Например, Call OneOfPatternsExists(s1, True, "*кий", "*кого", "*ким", "*умы", "*амы", "*они")</param>
    ''' <returns>True - если строка sString подходит под один из шаблонов a_sPatterns
    ''' False - в противном случае</returns>
    ''' <remarks>Зависимые функции: нет</remarks>
    Public Function OneOfPatternsExists(ByVal sString As String, ByVal bMatchCase As Boolean, ParamArray a_sPatterns() As String) As Boolean
        Dim bRes As Boolean
        Dim i As Integer

        ' With an empty pattern list the loop is not entered and the function returns its default,
        ' False.
        For i = 0 To UBound(a_sPatterns, 1)
            If bMatchCase Then
                bRes = sString Like a_sPatterns(i)
                If bRes Then
                    OneOfPatternsExists = True
                    Exit Function
                End If
            Else
                ' Both sides are lowercased, including any bracket ranges in the pattern.
                bRes = LCase(sString) Like LCase(a_sPatterns(i))
                If bRes Then
                    OneOfPatternsExists = True
                    Exit Function
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' В строке sString заменяет все вхождения любых шаблонов a_sPatterns на sReplaceWith
    ''' </summary>
    ''' <param name="sString">Строка, в которой будет осуществляться замена</param>
    ''' <param name="sReplaceWith">Строка, на которую будут заменяться найденные шаблоны</param>
    ''' <param name="bMatchCase">Если задано True, учитывается регистр букв (функция чувствительна к регистру)</param>
    ''' <param name="a_sPatterns">Массив, перечисляющий искомые шаблоны</param>
    ''' <returns>Строка с замененными шаблонами</returns>
    ''' <remarks>Зависимые функции: GetPatternIn</remarks>
    Public Function ReplacePatterns(ByVal sString As String, ByVal sReplaceWith As String, ByVal bMatchCase As Boolean, ParamArray a_sPatterns() As String) As String
        Dim lPos As Integer, i As Integer, sRes As String, lStart As Integer, lLen As Integer

        sRes = sString

        For i = 0 To UBound(a_sPatterns, 1)
            lStart = 1
            Do
                ' Searching resumes after the text inserted by the last replacement, so text brought
                ' in by sReplaceWith is not searched again.
                lPos = GetPatternIn(sRes, a_sPatterns(i), bMatchCase, lStart)
                If lPos = 0 Then Exit Do
                ' The cut length is that of the shortest text at lPos that is Like the pattern. For
                ' "[0-9]" at position 3 of "xx1yy" with "Z", the result is "xxZyy".
                For lLen = 1 To VB.Len(sRes) - lPos
                    If LikesAny(VB.Mid$(sRes, lPos, lLen), bMatchCase, a_sPatterns(i)) Then Exit For
                Next
                sRes = VB.Left$(sRes, lPos - 1) & sReplaceWith & VB.Mid$(sRes, lPos + lLen)
                lStart = lPos + VB.Len(sReplaceWith)
            Loop
        Next
        ReplacePatterns = sRes
    End Function

    ''' <summary>
    ''' Удаляет шаблон sPattern в начале строки, сравнивая с шаблоном Like
    ''' </summary>
    ''' <param name="sString">Строка, из которой будет удален шаблон</param>
    ''' <param name="bMatchCase">Если задано True, учитывается регистр букв (функция чувствительна к регистру)</param>
    ''' <param name="sPattern">Шаблон, который необходимо удалить из строки, можно использовать символы шаблона Like (?, #, *, [])
    ''' Например, RemoveStartPattern("Тексттекст##*tekst", True, "*#*#*")</param>
    ''' <returns>Строка без шаблона sPattern в начале</returns>
    ''' <remarks>Зависимые функции: LikesAny</remarks>
    ''' <revision>4.0.4 24.06.2007</revision>
    Public Function RemoveStartPattern(ByVal sString As String, ByVal bMatchCase As Boolean, ByVal sPattern As String) As String
        Dim i As Integer

        If LikesAny(sString, bMatchCase, sPattern & "*") Then
            ' Prefixes are tried from shortest to longest, so the shortest prefix matching
            ' sPattern is removed: "12abc" with "#" gives "2abc".
            For i = 1 To Len(sString)
                If LikesAny(VB.Left$(sString, i), bMatchCase, sPattern) Then GoTo L_0
            Next
' This is reached either by GoTo or after the loop ends. In the second case i = Len + 1 and the
' result is "".
L_0:        RemoveStartPattern = VB.Mid$(sString, i + 1)
        Else
            RemoveStartPattern = sString
        End If
    End Function

    ''' <summary>
    ''' Удаляет первый из шаблонов a_sPatterns, найденный в начале строки, сравнивая с шаблоном Like
    ''' </summary>
    ''' <param name="sString">Строка, из которой будет удален шаблон</param>
    ''' <param name="bMatchCase">Если задано True, учитывается регистр букв (функция чувствительна к регистру)</param>
    ''' <param name="a_sPatterns">Массив шаблонов, наличие которых проверяется в начале строки sString
    ''' Например, RemoveOneOfStartPatterns("Тексттекст##*tekst", True, "*shar", "Тек?т")</param>
    ''' <returns>Строка с удаленным шаблоном из массива a_sPatterns</returns>
    ''' <remarks>Зависимые функции: LikesAny, RemoveStartPattern</remarks>
    ''' <revision>4.0.4 24.06.2007</revision>
    Public Function RemoveOneOfStartPatterns(ByVal sString As String, ByVal bMatchCase As Boolean, ParamArray a_sPatterns() As String) As String
        'Вместо одного шаблона - теперь массив a_sPatterns
        Dim sTemp As String, i As Integer

        sTemp = ""

        For i = 0 To UBound(a_sPatterns, 1)
            sTemp = RemoveStartPattern(sString, bMatchCase, a_sPatterns(i))
            If Len(sTemp) <> Len(sString) Then Exit For
        Next
        RemoveOneOfStartPatterns = sTemp
    End Function

    ''' <summary>
    ''' Удаляет все вхождения шаблона sPattern в начале строки
    ''' </summary>
    ''' <param name="sString">Строка, из которой будет удален шаблон</param>
    ''' <param name="bMatchCase">Если задано True, учитывается регистр букв (функция чувствительна к регистру)</param>
    ''' <param name="sPattern">Шаблон, все вхождения которого необходимо удалить из начала строки sString
    ''' Например, RemoveAllStartPatterns("006_111_222_555_4_4_15_Руководство_Курс_1.doc", True, "#_")</param>
    ''' <returns>Строка с удаленными шаблонами sPattern</returns>
    ''' <remarks>Зависимые функции: LikesAny, RemoveStartPattern</remarks>
    ''' <created>31.05.2008 13:39</created>
    Public Function RemoveAllStartPatterns(ByVal sString As String, ByVal bMatchCase As Boolean, ByVal sPattern As String) As String
        Dim i As Integer, sTemp As String

        sTemp = sString

        ' The 32767-pass cap stops the loop even if the pattern keeps matching.
        For i = 0 To 32766
            If LikesAny(sTemp, bMatchCase, sPattern & "*") Then
                sTemp = RemoveStartPattern(sTemp, bMatchCase, sPattern)
            Else
                Exit For
            End If
        Next

        RemoveAllStartPatterns = sTemp
    End Function

    ''' <summary>
    ''' Удаляет все буквы в начале строки
    ''' </summary>
    ''' <param name="sString">Строка, из которой будут удалены все буквы в начале</param>
    ''' <param name="bRusLetters">Удаляются русские буквы (диапазон А-я)</param>
    ''' <param name="bEngLetters">Удаляются английские буквы (диапазон A-z)</param>
    ''' <returns>Строку без букв в начале</returns>
    ''' <remarks>Зависимые процедуры: RemoveAllStartPatterns</remarks>
    ''' <created>15.11.2008 19:59</created>
    Public Function RemoveAllStartLetters(ByVal sString As String, Optional ByVal bRusLetters As Boolean = True, Optional ByVal bEngLetters As Boolean = False) As String
        Dim sPattern As String, sTemp As String

        'Диапазоны A-z и А-я охватывают буквы обоих регистров
        sPattern = "[" & VB.IIf(bEngLetters, "A-z", "") & VB.IIf(bRusLetters, "А-я", "") & "]*"
        ' True is passed because the ranges already cover both cases.
        sTemp = RemoveAllStartPatterns(sString, True, sPattern)
        RemoveAllStartLetters = sTemp
    End Function

    ''' <summary>
    ''' Вставляет в строку sString строку sInsertString во всех найденных шаблонах sPattern
    ''' ВНИМАНИЕ! Если lLeftIndent = 0, lRightIndent = 0 и sInsertString = "", теоретически, можно войти в бесконечный цикл
    ''' </summary>
    ''' <param name="sString">Строка, в которой будем делать вставки</param>
    ''' <param name="sPattern">Шаблон, в который будем вставлять строки</param>
    ''' <param name="bMatchCase">Если задано True, учитывается регистр букв (функция чувствительна к регистру)</param>
    ''' <param name="lLeftIndent">Смещение места вставки от начала шаблона sPattern</param>
    ''' <param name="sInsertString">Строка, которая вставляется во все шаблоны sPattern</param>
    ''' <param name="lRightIndent">Смещение продолжения строки после места вставки</param>
    ''' <returns>Строку sString со вставленными строками sInsertString</returns>
    ''' <created>26.04.2011 - добавлен возврат значения</created>
    Public Function InsertIntoPattern(ByVal sString As String, ByVal sPattern As String, Optional ByVal bMatchCase As Boolean = False, Optional ByVal lLeftIndent As Integer = 0, Optional ByVal sInsertString As String = "", Optional ByVal lRightIndent As Integer = 0) As String
        Dim lPos As Integer, sTemp As String

        sTemp = sString

        Do
            ' lPos starts at 0, so the first search runs from position 1. Later searches start one
            ' past the last match.
            lPos = GetPatternIn(sTemp, sPattern, bMatchCase, lPos + 1)
            If lPos = 0 Then Exit Do
            ' For "abcd", pattern "bc" found at 2, lLeftIndent 1 and "-", the result is "ab-cd".
            ' lRightIndent drops that many characters after the insertion point, so with 1 the
            ' result is "ab-d".
            sTemp = Left$(sTemp, lPos - 1 + lLeftIndent) & sInsertString & Mid$(sTemp, lPos + lLeftIndent + lRightIndent)
            If lLeftIndent <= 0 Then lPos = lPos + Len(sInsertString)
        Loop

        InsertIntoPattern = sTemp
    End Function

    ''' <summary>
    ''' Вернуть все подстроки, подходящие по шаблону sPattern
    ''' </summary>
    ''' <param name="sString">Строка, из которой будут выданы подстроки</param>
    ''' <param name="sPattern">Шаблон, по которому будут найдены и вырезаны подстроки</param>
    ''' <returns>Массив найденных подстрок или Nothing</returns>
    ''' <remarks>Зависимые процедуры: GetPatternIn</remarks>
    ''' <created>13.12.2007 20:26</created>
    Public Function GetAllSubstrsByPattern(ByVal sString As String, ByVal sPattern As String) As String()
        Dim asRes() As String, i As Integer, l As Integer, sTemp As String, lTemp As Integer

        ' The early exit returns Nothing, not an empty array, so callers must test for Nothing.
        If Not sString Like "*" & sPattern & "*" Then
            GetAllSubstrsByPattern = Nothing
            Exit Function
        End If

        ReDim asRes(0)
        ' -1 means nothing has been stored yet. The array is grown one slot per find.
        l = -1

        Do
            ' This search is always case-insensitive.
            lTemp = GetPatternIn(sString, sPattern, False, lTemp + 1)
            If lTemp > 0 Then
                sTemp = VB.Mid$(sString, lTemp)
                ' The shortest prefix of the tail that matches is kept. If none matches, the whole
                ' tail from lTemp is stored.
                For i = 1 To VB.Len(sTemp)
                    If LikesAny(Mid$(sTemp, 1, i), False, sPattern) Then
                        sTemp = Mid$(sTemp, 1, i)
                        GoTo L_0
                    End If
                Next
L_0:
                l = l + 1
                ReDim Preserve asRes(l)
                asRes(l) = sTemp
            Else
                Exit Do
            End If
        Loop

        If l > -1 Then
            GetAllSubstrsByPattern = asRes
        Else
            GetAllSubstrsByPattern = Nothing
        End If
    End Function

    ''' <summary>
    ''' Найти подстроку из массива a_sSubstrs, входящую в строку sString в наименьшей позиции
    ''' </summary>
    ''' <param name="sString">Строка, в которой будет произведен поиск</param>
    ''' <param name="a_sSubstrs">Массив искомых подстрок</param>
    ''' <returns>Найденную подстроку либо пустую строку ("")</returns>
    ''' <created>10.01.2008 19:31</created>
    Public Function GetFirstSubstr(ByVal sString As String, ByVal ParamArray a_sSubstrs() As String) As String
        Dim iSubstrPos As Integer, iGlobalSubstrPos As Integer, i As Integer
        Dim sResSubstr As String

        sResSubstr = ""
        For i = 0 To UBound(a_sSubstrs, 1)
            ' An empty entry is found at position 1 in any non-empty string.
            iSubstrPos = InStr(sString, a_sSubstrs(i))
            If iSubstrPos > 0 Then
                ' Ties keep the earlier array entry because of the strict "<". For "abc" with "bc"
                ' and "b", the result is "bc".
                If iSubstrPos < iGlobalSubstrPos Or iGlobalSubstrPos = 0 Then
                    iGlobalSubstrPos = iSubstrPos
                    sResSubstr = a_sSubstrs(i)
                End If
            End If
        Next

        GetFirstSubstr = sResSubstr
    End Function

    ''' <summary>
    ''' Вставляет в строку sString строку sInsertString после всех подстрок sSubstr
    ''' Внимание! Если sInsertString содержит подстроку sSubstr, возникает явление "смычки"
    ''' (когда вставленная строка перекрывает старые подстроки), которое надо обойти. Пока так.
    ''' </summary>
    ''' <param name="sString">Строка, в которой надо сделать вставки</param>
    ''' <param name="sSubstr">Строка, после которой делаем вставку сочетания символов sInsertString</param>
    ''' <param name="sInsertString">Строка, которая вставляется после всех подстрок sSubstr</param>
    ''' <param name="bMatchCase">Если задано True, учитывается регистр букв при поиске подстрок (функция чувствительна к регистру)</param>
    ''' <returns>Строку со вставками</returns>
    ''' <remarks>Зависимые процедуры: Нет</remarks>
    Public Function InsertAfterSubstr(ByVal sString As String, ByVal sSubstr As String, ByVal sInsertString As String, Optional ByVal bMatchCase As Boolean = False) As String
        Dim iPos As Integer, iFoundPos As Integer, sRes As String

        sRes = sString

        Do
            ' Abs(Not bMatchCase) maps True to 0 (vbBinaryCompare) and False to 1 (vbTextCompare).
            ' Search resumes one past the previous match start, so the inserted text is scanned
            ' too.
            iPos = InStr(iPos + 1, sRes, sSubstr, Abs(Not bMatchCase))
            If iPos > 0 Then
                ' iFoundPos is the first character after the match: "a,b" with "," and " " gives
                ' "a, b".
                iFoundPos = iPos + Len(sSubstr)
                sRes = Left$(sRes, iFoundPos - 1) & sInsertString & Mid(sRes, iFoundPos)
            Else
                Exit Do
            End If
        Loop

        InsertAfterSubstr = sRes
    End Function

#End Region 'Поиск шаблонов

#Region "Форматирование текста"

    ''' <summary>
    ''' Удалить лишние пробелы перед знаками пунктуации, образовавшиеся при вставке пустых полей в Word-документ
    ''' </summary>
    ''' <param name="sText">Текст, в котором надо это дело выполнить</param>
    ''' <param name="iIterationNum">Количество итераций проверки, по умолчанию 1 - можно задать 2 или больше,
    ''' если за один проход лишние пробелы и знаки удаляются не полностью</param>
    ''' <param name="bReplaceCr">Если задано False (по умолчанию), знаки CR сохраняются; если задано True, CR -> пробел</param>
    ''' <returns>Текст без лишних пробелов, знаков пунктуации и пустых строк</returns>
    ''' <remarks>Зависимые функции: RemoveEmptyRows, RemoveAllStartSubstrs</remarks>
    Public Function RemoveDummyPunctMarks(ByVal sText As String, Optional ByVal iIterationNum As Integer = 1, Optional ByVal bReplaceCr As Boolean = False) As String
        Dim i As Integer, sRes As String, a_sText() As String

        sRes = Trim(sText)

        ' Order matters: a space before a mark is first moved after it ("word ." -> "word. "),
        ' then double spaces are folded, then a colon swallows the mark that follows it.
        For i = 1 To iIterationNum
            sRes = Replace(sRes, " .", ". ")
            sRes = Replace(sRes, " ,", ", ")
            sRes = Replace(sRes, " ;", "; ")
            sRes = Replace(sRes, " :", ": ")
            sRes = Replace(sRes, "  ", " ")

            sRes = Replace(sRes, "::", ":")
            sRes = Replace(sRes, ":.", ":")
            sRes = Replace(sRes, ":,", ":")
            sRes = Replace(sRes, ":;", ":")

            sRes = Replace(sRes, "( ", "(")
            sRes = Replace(sRes, " )", ")")

            sRes = Replace(sRes, ",.,", ",")
            sRes = Replace(sRes, ",,", ",")
            sRes = Replace(sRes, ",.", ".")
            ' The line is repeated because one Replace pass is not enough: "..." gives ".." after
            ' the first pass and "." after the second. Five dots still leave "..", which is why
            ' iIterationNum exists.
            sRes = Replace(sRes, "..", ".")
            sRes = Replace(sRes, "..", ".")
        Next

        ' Every CR becomes CRLF. An existing CRLF therefore turns into CR LF LF, and the next line
        ' folds the doubled LF back. So "a" & vbCr & "b" and "a" & vbCrLf & "b" both end up as
        ' CRLF. A lone LF stays as LF and is not split on below.
        sRes = Replace(sRes, Chr(13), Chr(13) & Chr(10))
        sRes = Replace(sRes, Chr(10) & Chr(10), Chr(10))

        a_sText = Split(sRes, vbCrLf)

        For i = 0 To UBound(a_sText, 1)
            a_sText(i) = Trim(a_sText(i))
        Next

        sRes = Join(a_sText, vbCrLf)

        ' Empty rows are removed only after every line is trimmed, so lines holding only spaces
        ' count as empty.
        sRes = RemoveEmptyRows(sRes)
        If bReplaceCr Then
            sRes = Replace(sRes, Chr(13), " ")
            sRes = Replace(sRes, Chr(10), " ")
        End If
        sRes = Replace(sRes, "  ", " ")
        RemoveDummyPunctMarks = Trim(RemoveAllStartSubstrs(sRes, True, "!"))
    End Function

    ''' <summary>
    ''' Вставляет пробелы между "склеенными" словами, содержащими в середине прописные буквы
    ''' Например, InsertSpaceBetweenJointWords("ДействительноСуществуетТекстДляПроверки")
    ''' </summary>
    ''' <param name="sText">Строка, в которой будут вставляться пробелы</param>
    ''' <returns>Строку, в которой вставлены пробелы</returns>
    ''' <remarks>Зависимые процедуры: GetPatternIn</remarks>
    ''' <created>09.10.2007 16:39</created>
    Public Function InsertSpaceBetweenJointWords(ByVal sText As String) As String
        Dim i As Integer, lPos As Integer, sTemp As String

        sTemp = Trim(sText)

        ' The 32767-pass cap bounds the loop. The inserted space breaks the current match, so the
        ' next search moves on.
        For i = 0 To 32766
            ' The pattern needs three lowercase Cyrillic letters before the capital and three
            ' lowercase letters after it. In "ДействительноСуществует" the match starts at "ь"
            ' (11). Left$(…, 13) keeps "Действительно", and the space goes before "С".
            lPos = GetPatternIn(sTemp, "[а-я][а-я][а-я][A-ZА-Я][a-zа-я][a-zа-я][a-zа-я]", True, lPos + 1)
            If lPos > 0 Then
                sTemp = VB.Left$(sTemp, lPos + 2) & " " & VB.Mid$(sTemp, lPos + 3)
            Else
                Exit For
            End If
        Next

        sTemp = Trim(sTemp)
        'Особый случай: склеенное со следующим словом "Тип предложения"
        If sTemp Like "*Тип предложения[a-zа-я]*" Then sTemp = Replace(sTemp, "Тип предложения", "Тип предложения ")

        InsertSpaceBetweenJointWords = sTemp
    End Function

    ''' <summary>
    ''' Удаляет из текста sText пустые строки: 8 idem 1, 7 idem 1, 6 idem 1, 5 idem 1, 4 idem 1, 3 idem 1, 2 idem 1
    ''' </summary>
    ''' <param name="sText">Текст, из которого будут убираться лишние пустые строки</param>
    ''' <returns>Старую строку без лишних пустых строк</returns>
    ''' <remarks>Нет зависимых функций</remarks>
    ''' <created>26.04.2011 - переименована, была RemoveDoubleCRs</created>
    Public Function RemoveEmptyRows(ByVal sText As String) As String
        Dim sRes As String

        ' Runs are folded longest first. For example, 9 CRLF give 2 after this step and 1 after
        ' the pair step. CRLF runs are handled before CR-only and LF-only runs.
        sRes = Replace(sText, vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf, vbCrLf)
        sRes = Replace(sRes, vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf, vbCrLf)
        sRes = Replace(sRes, vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf, vbCrLf)
        sRes = Replace(sRes, vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf, vbCrLf)
        sRes = Replace(sRes, vbCrLf & vbCrLf & vbCrLf & vbCrLf, vbCrLf)
        sRes = Replace(sRes, vbCrLf & vbCrLf & vbCrLf, vbCrLf)
        sRes = Replace(sRes, vbCrLf & vbCrLf, vbCrLf)

        sRes = Replace(sRes, vbCr & vbCr & vbCr & vbCr & vbCr & vbCr & vbCr & vbCr, vbCr)
        sRes = Replace(sRes, vbCr & vbCr & vbCr & vbCr & vbCr & vbCr & vbCr, vbCr)
        sRes = Replace(sRes, vbCr & vbCr & vbCr & vbCr & vbCr & vbCr, vbCr)
        sRes = Replace(sRes, vbCr & vbCr & vbCr & vbCr & vbCr, vbCr)
        sRes = Replace(sRes, vbCr & vbCr & vbCr & vbCr, vbCr)
        sRes = Replace(sRes, vbCr & vbCr & vbCr, vbCr)
        sRes = Replace(sRes, vbCr & vbCr, vbCr)

        sRes = Replace(sRes, vbLf & vbLf & vbLf & vbLf & vbLf & vbLf & vbLf & vbLf, vbLf)
        sRes = Replace(sRes, vbLf & vbLf & vbLf & vbLf & vbLf & vbLf & vbLf, vbLf)
        sRes = Replace(sRes, vbLf & vbLf & vbLf & vbLf & vbLf & vbLf, vbLf)
        sRes = Replace(sRes, vbLf & vbLf & vbLf & vbLf & vbLf, vbLf)
        sRes = Replace(sRes, vbLf & vbLf & vbLf & vbLf, vbLf)
        sRes = Replace(sRes, vbLf & vbLf & vbLf, vbLf)
        sRes = Replace(sRes, vbLf & vbLf, vbLf)

        RemoveEmptyRows = sRes
    End Function

    ''' <summary>
    ''' Удаляет из текста sText пустые строки (прежнее имя функции RemoveEmptyRows)
    ''' </summary>
    ''' <param name="sText">Текст, из которого будут убираться лишние пустые строки</param>
    ''' <returns>Старую строку без лишних пустых строк</returns>
    ''' <remarks>Зависимые процедуры: RemoveEmptyRows</remarks>
    Public Function RemoveDoubleCRs(ByVal sText As String) As String
        RemoveDoubleCRs = RemoveEmptyRows(sText)
    End Function

    ''' <summary>
    ''' Заменяет знаки перевода строки (CR/LF, CR, LF) в тексте на строку-заменитель
    ''' </summary>
    ''' <param name="sText">Исходный текст, в котором знаки перевода строки заменяются на строку, по умолчанию "", т.е. удаляются</param>
    ''' <param name="sReplaceWith">Строка, на которую будут заменяться знаки перевода строки, в т.ч. CR/LF</param>
    ''' <param name="bReplaceDoubleSpaces">Также заменяет двойные пробелы, при этом нет задваивания пробелов на границе двух строк</param>
    ''' <returns>Новый текст, в котором заменены перечисленные знаки</returns>
    ''' <remarks>Сочетание CR/LF заменяется один раз, одиночные CR и LF - каждый отдельно.</remarks>
    Public Function ReplaceCRs(ByVal sText As String, Optional ByVal sReplaceWith As String = "", Optional ByVal bReplaceDoubleSpaces As Boolean = True) As String
        Dim lSrcTextLen As Integer, sTemp As String

        lSrcTextLen = Len(sText)

        sTemp = sText
        ' CRLF is turned into a marker first so that it counts as one break; replacing CR and LF
        ' separately would give two replacements for "a" & vbCrLf & "b". Going through a marker
        ' also keeps CR or LF inside sReplaceWith from being replaced again by the next lines.
        sTemp = Replace(sTemp, vbCrLf, "<%z%>")
        sTemp = Replace(sTemp, vbCr, "<%z%>")
        sTemp = Replace(sTemp, vbLf, "<%z%>")
        sTemp = Replace(sTemp, "<%z%>", sReplaceWith)
        If bReplaceDoubleSpaces Then sTemp = Replace(sTemp, "  ", " ")

        ReplaceCRs = sTemp
    End Function

    ''' <summary>
    ''' Удобная функция: удаляет из текста все знаки перевода строки
    ''' </summary>
    ''' <param name="sText">Исходный текст</param>
    ''' <returns>Новый текст, в котором удалены перечисленные знаки</returns>
    ''' <remarks>Сочетание CR/LF удаляется целиком, одиночные CR и LF - каждый отдельно.
    ''' Зависимые функции: ReplaceCRs</remarks>
    Public Function RemoveCRs(ByVal sText As String) As String
        RemoveCRs = ReplaceCRs(sText)
    End Function

    ''' <summary>
    ''' Заменяет знаки перевода строки вокруг ключевых слов SQL-запроса на пробелы
    ''' </summary>
    ''' <param name="sSql">SQL-строка, в которой надо проделать эту операцию</param>
    ''' <param name="bReplaceDoubleSpaces">Также заменяет двойные пробелы, при этом нет задваивания пробелов на границе двух строк</param>
    ''' <returns>Текст sSql, в котором CR/LF заменены на пробелы теми или иными способами</returns>
    ''' <history>22.01.2008 - функция дописана (до этого она работала некорректно)</history>
    Public Function ReplaceCRsInSql(ByVal sSql As String, Optional ByVal bReplaceDoubleSpaces As Boolean = True) As String
        Dim sOper As String
        Dim sCheckSubstr As String, a_sCheckSubstrs() As String
        Dim iCheckSubstrPos As Integer, iCheckSubstrIndex As Integer
        Dim sStartText As String, sEndText As String, bReplaced As Boolean, bOnlyTrueCRs As Boolean

        sOper = sSql

        ' Each entry is found as a plain substring with case-insensitive comparison, not as a
        ' whole word. "ON" also hits inside "UNION" and "AS" inside "CASE". The space and the
        ' comma come last.
        sCheckSubstr = "SELECT|FROM|WHERE|ORDER BY|GROUP BY|HAVING|INNER|LEFT|RIGHT|FULL|JOIN|AND|OR|NOT|AS|ISNULL|SUM|ON|UNION| |,"
        a_sCheckSubstrs = Split(sCheckSubstr, "|")

        For iCheckSubstrIndex = 0 To UBound(a_sCheckSubstrs, 1)
            sCheckSubstr = a_sCheckSubstrs(iCheckSubstrIndex)
            iCheckSubstrPos = 0

            Do
                iCheckSubstrPos = InStr(iCheckSubstrPos + 1, sOper, sCheckSubstr, vbTextCompare)
                If iCheckSubstrPos > 0 Then
                    sStartText = "" : sEndText = "" : bReplaced = False
                    sStartText = Left$(sOper, fNoLess(iCheckSubstrPos - 1, 0))
                    sEndText = Mid$(sOper, iCheckSubstrPos + Len(sCheckSubstr))

                    If EndsWith(sStartText, " " & vbCrLf, False) Then 'Удаляем CR/LF, оставляем пробел
                        sStartText = Left$(sStartText, Len(sStartText) - 2)
                        bReplaced = True
                    ElseIf EndsWithAny(sStartText, " " & vbCr, " " & vbLf) Then 'Удаляем одиночный CR или LF, оставляем пробел
                        sStartText = Left$(sStartText, Len(sStartText) - 1)
                        bReplaced = True
                    ElseIf EndsWith(sStartText, vbCrLf & " ", False) Then 'Удаляем CR/LF и ставим 1 пробел
                        ' This drops the CRLF and the space after it, then adds back one space:
                        ' "a" & vbCrLf & " FROM" becomes "a FROM".
                        sStartText = Left$(sStartText, Len(sStartText) - 3) & " "
                        bReplaced = True
                    ElseIf EndsWithAny(sStartText, vbCr & " ", vbLf & " ") Then 'Удаляем одиночный CR или LF и ставим 1 пробел
                        sStartText = Left$(sStartText, Len(sStartText) - 2) & " "
                        bReplaced = True
                    ElseIf EndsWithAny(sStartText, vbCrLf, vbCr, vbLf) Then
                        sStartText = MyTrim(sStartText, "") & " "
                        bReplaced = True
                    End If

                    If StartsWith(sEndText, " " & vbCrLf, False) Then
                        sEndText = " " & MyTrim(sEndText, "")
                        bReplaced = True
                    ElseIf StartsWithAny(sEndText, " " & vbCr, " " & vbLf) Then
                        sEndText = " " & MyTrim(sEndText, "")
                        bReplaced = True
                    ElseIf StartsWith(sEndText, vbCrLf & " ", False) Then
                        sEndText = " " & MyTrim(sEndText, "")
                        bReplaced = True
                    ElseIf StartsWithAny(sEndText, vbCr & " ", vbLf & " ") Then
                        sEndText = " " & MyTrim(sEndText, "")
                        bReplaced = True
                    ElseIf StartsWithAny(sEndText, vbCrLf, vbCr, vbLf) Then
                        sEndText = " " & MyTrim(sEndText, "")
                        bReplaced = True
                    End If

                    If bReplaced Then
                        sOper = sStartText & sCheckSubstr & sEndText
                        ' Double spaces are folded at the end only if at least one break was
                        ' removed.
                        bOnlyTrueCRs = True
                    End If
                Else
                    Exit Do
                End If
            Loop
        Next

        If bReplaceDoubleSpaces And bOnlyTrueCRs Then sOper = Replace(sOper, "  ", " ")
        ReplaceCRsInSql = Trim(sOper)
    End Function

    ''' <summary>
    ''' Приводит все варианты знаков перевода строки (CR/LF, CR, LF) к одному виду sCorrectCR
    ''' </summary>
    ''' <param name="sText">Строка, в которой будут заменяться все вариации CR/LF</param>
    ''' <param name="sCorrectCR">На что должны быть заменены знаки перевода строки - например, на LF или на CR/LF</param>
    ''' <returns>Строка sText c заменой всех вариаций CR/LF на sCorrectCR</returns>
    ''' <remarks>Зависимые функции: нет</remarks>
    Public Function CorrectCRs(ByVal sText As String, Optional ByVal sCorrectCR As String = vbLf) As String
        Dim sRes As String

        sRes = sText
        ' The marker step lets sCorrectCR itself contain CR or LF. For example, with vbCrLf the
        ' inserted pairs are not split up again by the CR and LF passes that follow.
        sRes = Replace(sRes, vbCrLf, "<~>")
        sRes = Replace(sRes, vbCr, "<~>")
        sRes = Replace(sRes, vbLf, "<~>")
        sRes = Replace(sRes, "<~>", sCorrectCR)

        CorrectCRs = sRes
    End Function

    ''' <summary>
    ''' Заменяет все одиночные CR на sReplaceWith
    ''' </summary>
    ''' <param name="sText">Текст, в котором будут делаться замены</param>
    ''' <param name="sReplaceWith">Знаки, на которые будут заменяться все одиночные CR - по умолчанию Chr(13)&amp;Chr(10)</param>
    ''' <returns>Строку, в которой одиночные CR заменены на sReplaceWith</returns>
    ''' <created>26.12.2008 23:51</created>
    Public Function ReplaceStandaloneCRs(ByVal sText As String, Optional ByVal sReplaceWith As String = vbCrLf) As String
        Dim lPosChr13 As Integer, sPrevChr As String, sNextChr As String, sTemp As String
        Dim sPrevText As String, sNextText As String

        sTemp = sText

        Do
            ' The next search starts one past the found CR. With the default vbCrLf, the inserted
            ' CR sits at that found position, so it is not checked again.
            lPosChr13 = InStr(lPosChr13 + 1, sTemp, Chr$(13))
            If lPosChr13 > 0 Then
                sPrevText = Left$(sTemp, lPosChr13 - 1)
                sNextText = Mid$(sTemp, lPosChr13 + 1)

                sPrevChr = Right$(sPrevText, 1)
                sNextChr = Left$(sNextText, 1)

                ' A CR is replaced only when neither neighbour is CR or LF. CRLF pairs and runs of
                ' CR stay unchanged: "a" & vbCr & "b" -> "a" & vbCrLf & "b".
                If sPrevChr <> Chr$(13) And sPrevChr <> Chr$(10) And sNextChr <> Chr$(13) And sNextChr <> Chr$(10) Then 'Заменяем
                    sTemp = sPrevText & sReplaceWith & sNextText
                End If
            Else
                Exit Do
            End If
        Loop

        ReplaceStandaloneCRs = sTemp
    End Function

    ''' <summary>
    ''' Заменяет в строке sText все сочетания пробелов Chr(32) Chr(32) на ОДИН пробел, т.е. idem Chr(32)
    ''' </summary>
    ''' <param name="sText">Исходный текст</param>
    ''' <returns>Строку sText, в которой заменены все двойные пробелы на одинарные</returns>
    ''' <remarks>Зависимые функции: нет</remarks>
    Public Function RemoveDoubleSpaces(sText As String) As String
        Dim sRes As String

        sRes = sText

        Do
            ' Repeating is needed because one Replace pass leaves doubles from longer runs: 4
            ' spaces -> 2 -> 1.
            If sRes Like "*  *" Then sRes = Replace(sRes, "  ", " ") Else Exit Do
        Loop

        RemoveDoubleSpaces = sRes
    End Function

    ''' <summary>
    ''' Очищает все строки в тексте от спец.символов в начале и в конце строки
    ''' </summary>
    ''' <param name="sText">Текст, в котором надо это дело выполнить</param>
    ''' <returns>Текст с очищенными строками</returns>
    ''' <remarks>Зависимые функции: MyTrim</remarks>
    Public Function TrimAllLines(ByVal sText As String) As String
        Dim a_sText() As String, i As Integer, sRes As String

        sRes = sText

        ' Lines are split at CR only, so the LF of a CRLF stays at the start of the next piece.
        ' The result is always rejoined with CRLF.
        a_sText = Split(sRes, Chr(13))
        For i = 0 To UBound(a_sText, 1)
            a_sText(i) = MyTrim(a_sText(i), "")
        Next

        sRes = Join(a_sText, vbCrLf)
        TrimAllLines = sRes
    End Function

    ''' <summary>
    ''' Вставляет пробел после цифры, за которой сразу следует символ в диапазоне [а-я]
    ''' Например, InsertSpaceAfterDigits("число12число3число75124число")
    ''' </summary>
    ''' <param name="sText">Текст, в котором надо это дело проделать</param>
    ''' <returns>Текст, в котором вставлены пробелы после цифр
    ''' Либо текст sText, если ни в одном месте не вставлен пробел</returns>
    ''' <remarks>Зависимые процедуры: GetPatternIn</remarks>
    ''' <created>07.10.2008</created>
    Public Function InsertSpaceAfterDigits(ByVal sText As String) As String
        Dim sTemp As String, lPos As Integer

        sTemp = sText

        Do
            ' The search restarts at 1 each time, and lPos is the digit's position.
            ' "число12число3" gives "число12 число3".
            lPos = GetPatternIn(sTemp, "#[а-я]", False, 1)
            If lPos = 0 Then Exit Do
            sTemp = Left$(sTemp, lPos) & " " & Mid$(sTemp, lPos + 1)
        Loop

        InsertSpaceAfterDigits = sTemp
    End Function

    ''' <summary>
    ''' Вставляет пробел после знака пунктуации, за которым сразу следует символ в диапазоне [А-я0-9]
    ''' Например, InsertSpaceAfterPunctMarks("Сделай,чтобы все было.Без пробелов,которых нет")
    ''' </summary>
    ''' <param name="sText">Текст, в котором надо это дело проделать</param>
    ''' <returns>Текст, в котором вставлены пробелы после знаков пунктуации
    ''' Либо текст sText, если ни в одном месте не вставлен пробел</returns>
    ''' <remarks>Зависимые процедуры: GetPatternIn</remarks>
    ''' <created>07.10.2008</created>
    Public Function InsertSpaceAfterPunctMarks(ByVal sText As String) As String
        Dim sTemp As String, lPos As Integer

        sTemp = sText

        Do
            ' A Cyrillic letter is required before the mark, so "3.5" is left alone. In
            ' "Сделай,чтобы" the match starts at "й", and the space goes after the comma.
            lPos = GetPatternIn(sTemp, "[А-я][,.][А-я0-9]", False, 1)
            If lPos = 0 Then Exit Do
            sTemp = Left$(sTemp, lPos + 1) & " " & Mid$(sTemp, lPos + 2)
        Loop

        InsertSpaceAfterPunctMarks = sTemp
    End Function

#End Region 'Форматирование текста

#Region "Математические функции"

    ''' <summary>
    ''' Подсчет количества всех цифр в строке
    ''' </summary>
    ''' <param name="sString">Строка, из которой будет выполнен подсчет цифр</param>
    ''' <returns>Количество цифр в строке sString</returns>
    ''' <remarks>Зависимые процедуры: нет</remarks>
    Public Function NumberOfDigits(ByVal sString As String) As Integer
        Dim lPos As Integer

        For lPos = 1 To Len(sString)
            If IsNumeric(Mid$(sString, lPos, 1)) Then NumberOfDigits = NumberOfDigits + 1
        Next
    End Function

    ''' <summary>
    ''' Считает, сколько раз подстрока sSubstr входит в строку sString; idem InStr, только считает все вхождения sSubstr в sString
    ''' </summary>
    ''' <param name="sString">Строка, в которой ищутся вхождения sSubstr</param>
    ''' <param name="sSubstr">Строка, вхождения которой в sString подсчитываются</param>
    ''' <param name="bMatchCase">Если задано True, учитывается регистр букв (функция чувствительна к регистру)</param>
    ''' <returns>Количество вхождений sSubstr в sString
    ''' Либо 0, если в sString нет sSubstr</returns>
    ''' <remarks>Зависимые функции: Нет</remarks>
    Public Function NumberOfSubstr(ByVal sString As String, ByVal sSubstr As String, Optional ByVal bMatchCase As Boolean = False) As Integer
        Dim lPos As Integer

        Do
            ' Each search starts one past the previous start, so overlapping matches count: "aaa"
            ' contains "aa" twice.
            lPos = InStr(lPos + 1, sString, sSubstr, Abs(Not bMatchCase))
            If lPos > 0 Then
                NumberOfSubstr = NumberOfSubstr + 1
            Else
                Exit Do
            End If
        Loop
    End Function

#End Region 'Математические функции

#Region "Извлечение из строки"

    ''' <summary>
    ''' Вернуть начальное целое число в строке; в отладке проверяется, что в начале строки нет чисел, разделенных пробелом (Like "*# #*")
    ''' </summary>
    ''' <param name="sString">Строка, в начале которой надо проверить наличие целого числа</param>
    ''' <returns>Цифры в начале строки либо пустую строку</returns>
    ''' <remarks>Зависимые процедуры: Нет</remarks>
    ''' <created>03.01.2008 20:57</created>
    Public Function GetStartingIntegerNumber(ByVal sString As String) As String
        Dim sTemp As String, i As Integer

        ' The assertion runs only in debug builds and checks only the first 12 characters.
        Debug.Assert(Not Left$(sString, 12) Like "*# #*")

        sTemp = Trim(sString)

        For i = 1 To Len(sTemp)
            ' The result is a String, so leading zeros stay: "007abc" gives "007". It is "" when
            ' the first character is not a digit.
            If Not IsNumeric(Mid(sTemp, i, 1)) Then GetStartingIntegerNumber = Trim(Left(sTemp, i - 1)) : Exit Function
        Next

        GetStartingIntegerNumber = sTemp
    End Function

    ''' <summary>
    ''' Вернуть первое целое число в строке; символы sException1 и sException2 допускаются внутри числа
    ''' </summary>
    ''' <param name="sString">Строка, из которой надо извлечь первое целое число</param>
    ''' <param name="sException1">Символ, допустимый внутри числа (например, пробел)</param>
    ''' <param name="sException2">2-й символ, допустимый внутри числа</param>
    ''' <returns>Первое целое число в строке sString</returns>
    ''' <remarks>Зависимые процедуры: Нет</remarks>
    ''' <created>03.01.2008 18:30</created>
    Public Function GetFirstIntegerNumber(ByVal sString As String, Optional ByVal sException1 As String = "", Optional ByVal sException2 As String = "") As Integer
        Dim sTemp As String, i As Integer, sTemp2 As String

        sTemp2 = ""

        For i = 1 To Len(sString)
            sTemp = Mid(sString, i, 1)
            If IsNumeric(sTemp) Then
                sTemp2 = sTemp2 & sTemp
            ElseIf sTemp2 > "" Then
                If sTemp = sException1 Or sTemp = sException2 Then
                    sTemp2 = sTemp2 & sTemp
                Else
                    Exit For
                End If
            End If
        Next

        ' Val skips spaces, so with sException1 = " " the string "abc 1 234 x" collects "1 234 "
        ' and yields 1234. If no digits are found, the result is 0. A value above 2147483647
        ' throws OverflowException when converted to Integer.
        GetFirstIntegerNumber = Val(sTemp2)
    End Function

    ''' <summary>
    ''' Вернуть строку, которая идет после первого встреченного целого числа
    ''' </summary>
    ''' <param name="sString">Строка, в которой будет выполнен поиск</param>
    ''' <returns>Строку, которая идет после первого встреченного целого числа</returns>
    ''' <remarks>Зависимые функции: AfterSubstr, GetFirstIntegerNumber</remarks>
    ''' <created>21.01.2008 20:00</created>
    Public Function AfterFirstIntegerNumber(ByVal sString As String) As String
        Dim sTemp As String, sNumber As String

        sTemp = sString
        ' CStr of the Integer drops leading zeros, so for "x007y" the text searched for is "7". If
        ' there are no digits, it is "0".
        sNumber = CStr(GetFirstIntegerNumber(sTemp))
        sTemp = AfterSubstr(sTemp, sNumber, True, 1, True, False, 1, 0)

        AfterFirstIntegerNumber = sTemp
    End Function

#End Region 'Извлечение из строки

End Module 'MStrings
