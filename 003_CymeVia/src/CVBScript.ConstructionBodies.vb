Option Strict Off
Option Explicit On

Imports IxbeVex.MFileSystem
Imports IxbeVex.MStrings
Imports IxbeVex.MArraysAndCollections

Partial Public Class CVBScript


    ''' <summary>
    ''' Returns the lines from the For line through its closing Next, joined with vbCr.
    ''' iStartLineI_out is passed ByRef, so the caller receives the end index set below.
    ''' </summary>
    Private Function GetForNextConstructionBody(ByVal a_sLines() As String, _
                                         ByRef iStartLineI_out As Integer, _
                                         Optional ByRef sCycleFirstLine As String = "" _
                                         ) As String
        'Функция предназначена для вычленения целого цикла For - Next из заданного блока строк кода.

        'IN:
        'a_sLines()    - массив строк, из которого надо выдрать цикл

        'OUT:
        'iStartLineI_out   - индекс последней строки цикла во входном массиве а_sLines


        On Error Resume Next

        Dim bThisIsTheLastNext As Boolean
        Dim curLineI As Integer, nestedForNexts As Integer
        Dim sCycleFirstLeft As String = "", curCycleBody As String = "", curLine As String = ""
        Dim sFirstLine As String, internalFinishLineI As String = ""

        nestedForNexts = 0

        For curLineI = iStartLineI_out To UBound(a_sLines)

            curLine = ""

            'переменная iStartLineI_out - это номер строки в массиве a_sLines
            'в которой собственно определено начало цикла
            If curLineI = iStartLineI_out Then
                ' The loop variable is taken as the text between "For " and "=". Example: "For i =
                ' 1 To 5" gives "i".
                sFirstLine = MyTrim(a_sLines(curLineI))
                'Находим переменные для организации цикла
                sCycleFirstLeft = Trim(AfterAndBeforeSubstr(sFirstLine, "For ", "="))

            End If

            curLine = a_sLines(curLineI)
            curLine = PrepareCodeLine(curLine)

            ' Lines are joined with vbCr. The first line gets no leading separator.
            curCycleBody = IIf(curCycleBody > "", curCycleBody & vbCr, "") & curLine

            If StartsWith(curLine, "Next") Then

                ' A Next naming the outer loop variable ends the block at any depth. A Next naming
                ' any other variable closes an inner loop.
                If Likes(curLine, "Next ?*") Then
                    If Trim(Mid(Trim(curLine), 6)) = sCycleFirstLeft Then
                        bThisIsTheLastNext = True
                    Else
                        nestedForNexts = nestedForNexts - 1
                    End If
                Else

                    ' A bare Next ends the block only at depth zero.
                    If nestedForNexts = 0 Then
                        bThisIsTheLastNext = True
                    ElseIf nestedForNexts > 0 Then
                        nestedForNexts = nestedForNexts - 1
                    End If
                End If

                If bThisIsTheLastNext Then

                    internalFinishLineI = curLineI

                    Exit For

                End If

            ElseIf StartsWith(curLine, "For ") Then

                ' The start line is itself a For, so it is not counted as nesting.
                If curLineI > iStartLineI_out Then
                    nestedForNexts = nestedForNexts + 1
                End If

            End If

        Next 'curLineI

        ' This runs only when the scan reached the last line without finding the closing Next. The
        ' body then holds every remaining line.
        If internalFinishLineI = "" Then
            If StartsWith(curLine, "Next") Then
                internalFinishLineI = curLineI
            End If
        Else
            Debug.Assert(True)
        End If

        iStartLineI_out = internalFinishLineI

        GetForNextConstructionBody = curCycleBody

        Debug.Assert(LikesAny(AfterSubstrRev(MyTrim(curCycleBody), vbCr), False, "*Next*") Or Day(Now) = 0)

    End Function


    Private Function GetIfThenConstructionBody(ByVal a_sLines() As String, _
                                               ByRef iStartLineI_out As Integer _
                                               ) As String
        'Функция предназначена для вычленения целого условного блока If ... End If из заданного блока строк кода.

        'IN:
        'a_sLines()    - массив строк, из которого надо выдрать условный блок

        'OUT:
        'iStartLineI_out   - индекс последней строки условного оператора во входном массиве а_sLines

        On Error Resume Next

        Dim curLineI As Integer
        Dim nestedIfs As Integer
        Dim curCycleBody As String = "", curLine As String
        Dim sConditionAll As String
        Dim sLinesJoined As String, sMsg As String
        Dim nIfTotal As Integer, nEndIfTotal As Integer


        sLinesJoined = Join(a_sLines, vbCr)

        ' Nesting is counted only after the start line, so the opening If on iStartLineI_out does
        ' not count against itself.
        For curLineI = iStartLineI_out To UBound(a_sLines)

            curLine = ""

            curLine = PrepareCodeLine(a_sLines(curLineI))

            'Находим окончание условного оператора

            curCycleBody = IIf(curCycleBody > "", curCycleBody & vbCr, "") & curLine

            If Likes(curLine, "If * Then") And curLineI > iStartLineI_out Then

                nestedIfs = nestedIfs + 1

            ElseIf StartsWithAny(curLine, "End If", "EndIf") Then

                ' An End If at depth zero closes the block. Only then is iStartLineI_out moved to
                ' it. Otherwise the caller keeps its start index.
                If nestedIfs > 0 Then
                    nestedIfs = nestedIfs - 1
                Else
                    'Найдено окончание блока условия
                    iStartLineI_out = curLineI

                    Exit For

                End If

            ElseIf Likes(curLine, "ElseIf*") Then

                Debug.Assert(True)

            End If

        Next 'curLineI

        If EndsWithAny(curCycleBody, "End If") Then

            Debug.Assert(True)

        Else
            Debug.Assert(Day(Now) = 4)

            ' The counts cover the whole array, not just the lines from the start index on.
            nIfTotal = CountArrayItemsByPattern(a_sLines, "*If * Then*")
            nEndIfTotal = CountArrayItemsByPattern(a_sLines, "*End If*")

            ' Balanced counts produce no warning even though this block was not closed. In both
            ' cases the partial body is returned.
            If nIfTotal <> nEndIfTotal Then

                sConditionAll = "Ошибочная условная конструкция в триггере типа VBScript"
                sMsg = "Не совпадает количество If и End If. Проверьте условную конструкцию."
                sMsg = sMsg & " Начало блока:" & vbCr & vbCr
                sMsg = sMsg & sLinesJoined
                MsgBox(sMsg, vbExclamation + vbOKOnly, sConditionAll)
            End If

        End If

        GetIfThenConstructionBody = curCycleBody

    End Function

    Private Function GetSelectCaseConstructionBody(ByVal a_sLines() As String, _
                                             ByRef iStartLineI_out As Integer _
                                             ) As String
        'Функция предназначена для вычленения целого блока Select Case ... End Select из заданного блока строк кода.

        'IN:
        'a_sLines()    - массив строк, из которого надо выдрать блок Select Case

        'OUT:
        'GetSelectCaseConstructionBody - строки блока Select Case ... End Select, разделенные vbCr

        On Error Resume Next

        Dim curLineI As Integer
        Dim nestedIfs As Integer
        Dim curCycleBody As String = "", curLine As String

        ' Works the same way as the If scan. nestedIfs counts inner Select Case lines here, and
        ' iStartLineI_out is ByRef, so the caller gets the end index.
        For curLineI = iStartLineI_out To UBound(a_sLines)

            curLine = ""

            curLine = a_sLines(curLineI)
            curLine = PrepareCodeLine(curLine)

            curCycleBody = IIf(curCycleBody > "", curCycleBody & vbCr, "") & curLine

            If Likes(curLine, "Select Case *") And curLineI > iStartLineI_out Then

                nestedIfs = nestedIfs + 1

            ElseIf StartsWith(curLine, "End Select") Then

                If nestedIfs > 0 Then
                    nestedIfs = nestedIfs - 1
                Else
                    'Найдено окончание блока условия
                    iStartLineI_out = curLineI

                    Exit For

                End If
            End If

        Next 'curLineI

        GetSelectCaseConstructionBody = curCycleBody

    End Function

    Private Function GetTrulyBlock(ByVal sEntire As String, _
                                   Optional ByRef lBlockEndIn_out As Integer = 0 _
                                   ) As String
        'Обеспечивает вычленение в заданной строке всех операторов из одной связки, из цикла и таких структур как BEGIN TRY.

        'IN:
        'sEntire  - строка кода, из которой надо выдрать условный блок
        'Optional lBlockEndIn_out  - если на входе у параметра задано какое-то положительное число, то в этом параметре 
        '           передается номер записи, с которой начинается поиск окончания условного блока.
        '           На выходе этот параметр содержит номер записи конца условного блока.

        'OUT:
        'GetTrulyBlock - возвращается строка кода, ограниченная изначальным и завершающим оператором блока (условия, цикла и т.п.)
        'Optional lBlockEndIn_out  - если на входе у параметра задано какое-то положительное число, то в этом параметре 
        '           передается номер записи, с которой начинается поиск окончания условного блока.
        '           На выходе этот параметр содержит номер записи конца условного блока.

        On Error Resume Next

        ' Any input value is discarded. The scan always starts at the first line of sEntire.
        lBlockEndIn_out = 0

        Dim sLines() As String, i As Integer, lOffsetI As Integer, lLineLenght As Integer, sLine As String
        Dim lNestedConditions As Integer, sBlock As String

        sBlock = ""

        sLines = Split(sEntire, vbCr)

        For i = 0 To UBound(sLines)

            sLine = PrepareCodeLine(MyTrim(sLines(i)))

            lLineLenght = Len(sLines(i))

            ' Only lines that end with Then open a nested level. Single-line If statements do not.
            If Likes(sLine, "If * Then") Then

                lNestedConditions = lNestedConditions + 1


            ElseIf Likes(sLine, "Else*") Then

                If lNestedConditions = 0 Then
                    lBlockEndIn_out = lOffsetI
                    Exit For
                Else
                    Debug.Assert(True)
                End If

            ElseIf LikesAny(sLine, False, "End If", "EndIf") Then

                If lNestedConditions = 0 Then
                    lBlockEndIn_out = lOffsetI
                    Exit For
                Else
                    lNestedConditions = lNestedConditions - 1
                End If
            End If

            ' Lines are stored trimmed and prepared, but offsets are counted on the raw lines.
            sBlock = IIf(sBlock > "", sBlock & vbCr, "") & sLine

            ' This is the zero-based character offset of the next line in sEntire. The +1 covers
            ' the vbCr. Example: "x=1", "y=2", "Else" puts Else at 4 + 4 = 8.
            lOffsetI = lOffsetI + lLineLenght + 1

        Next

        ' With no terminator, the offset points one past the end of sEntire. A terminator on the
        ' first line leaves 0, the same as empty input.
        If lBlockEndIn_out = 0 Then
            If sBlock > "" Then
                lBlockEndIn_out = lOffsetI
            End If
        End If

        GetTrulyBlock = sBlock


    End Function

    Private Sub ParseSelectCaseFirstLine(ByVal sSelectCaseConditionLine As String, _
                                         ByRef sLeft_out As String, _
                                         Optional ByRef sRight_out As String = "" _
                                         )
        'Приводит начальную строка из Select Case ... End Select к формату, аналогичному VBA_стандарту, т.е. без Select Case и с оптимизацией

        'IN:
        'sSelectCaseConditionLine - заданная для обработки строка

        'OUT:
        'sLeft_out   - строка слева от Is
        'sRight_out  - строки справа от Is

        On Error Resume Next

        Dim sRemained As String

        Debug.Assert(Not ContainsAny(sSelectCaseConditionLine, False, " AND ", " OR "))

        sLeft_out = ""
        sRight_out = ""

        sRemained = sSelectCaseConditionLine

        sRemained = RemoveStartSubstr(sRemained, "Case ")

        Dim lIsPos As Integer
        ' lIsPos is used as a 1-based position of " Is ". Example: "Case x Is Nothing" gives left
        ' "x" and right "Nothing".
        If Contains(sRemained, " Is ", , lIsPos) Then
            sLeft_out = Trim(Left(sRemained, lIsPos - 1))
            sRight_out = Trim(Mid(sRemained, lIsPos + Len(" Is ")))
        Else
            ' Case Else leaves both outputs empty.
            If UCase(sRemained) = "ELSE" Then
                Debug.Assert(True)
            Else
                ' Any other case becomes a comparison with True. Example: "Case a > b" gives left
                ' "a > b = True" and right "True".
                sRemained = sRemained & " = True"
                sLeft_out = sRemained
                sRight_out = "True"
            End If
        End If

    End Sub

    Public Sub FillDictionaryByArray(ByVal oDictionary As Object, _
                                     ByVal a_sArray() As String, _
                                     Optional ByVal vValue As Object = Nothing, _
                                     Optional ByVal bClearExistent As Boolean = False, _
                                     Optional ByVal bConsiderArrays As Boolean = False _
                                     )
        ' Добавляет строки из целевого массива а_sArray в словарь oDictionary
        ' IN: 
        '     oDictionary - словарь, к которому будут добавлены значения из а_sArray
        '     а_sArray - целевой массив
        '     vValue     - значение по умолчанию, добавляемое к строке при ключе из 
        '     bClearExistent  - True - очистить словарь перед наполнением строками
        '     bConsiderArrays - True - сохраняем информацию об индексе набора, если объявлениие массива строки. Например, sDims(5) as string
        '                       При этом суффикс вида "(5)" отбрасывается.   

        On Error Resume Next

        ' A Nothing dictionary ends the call with no change.
        If Not oDictionary Is Nothing Then
        Else
            Exit Sub
        End If

        Debug.Assert(IsArray(a_sArray))

        Dim str As String, i As Integer, bIsUnique As Boolean

        Dim lLeftA As Integer, lRightA As Integer, sIndexI As String, lIndexI As Integer
        Dim vValues() As Object

        If oDictionary Is Nothing Then
            oDictionary = CreateObject("Scripting.Dictionary")
            oDictionary.CompareMode = vbTextCompare
        Else
            If bClearExistent Then
                oDictionary.RemoveAll()
            End If
        End If

        For i = 0 To UBound(a_sArray)

            str = ""
            bIsUnique = True

            str = Trim(a_sArray(i))

            ' Entries that are blank after trimming are skipped.
            If str > "" Then

                If bConsiderArrays Then
                    'Сохраняем информацию об индексе набора, если объявлениие массива строки. Например, sDims(5) as string
                    'При этом суффикс вида "(5)" отбрасывается.
                    lLeftA = InStr(1, str, "(")
                    If lLeftA > 0 Then

                        lRightA = InStr(1, str, ")")
                        sIndexI = Mid(str, lLeftA + 1, lRightA - lLeftA - 1)

                        If sIndexI = "" Then
                            Debug.Assert(True)
                        Else
                            lIndexI = GetEndingIntegerNumber(sIndexI, False)
                        End If
                        ' The entry is cut at "(" and added here with an array sized by the index as
                        ' its value. Example: "sDims(5) as string" adds the key "sDims". A table of
                        ' texts refuses the array, and the plain Add below adds the key.
                        str = Left(str, lLeftA - 1)

                        ReDim vValues(lIndexI)
                        oDictionary.Add(str, vValues)

                    End If
                End If

                If bIsUnique Then
                    ' Every key gets the same vValue. If oDictionary is a Scripting.Dictionary, a
                    ' duplicate key raises an error that On Error Resume Next passes over, so the
                    ' first entry stays.
                    oDictionary.Add(str, vValue)
                End If

            End If

        Next

    End Sub


End Class
