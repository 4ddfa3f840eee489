' Normalises filter operators and aggregate names written in English or Russian. TransformOp turns
' word operators into SQL LIKE or NOT LIKE padded with spaces, ready to sit between a field and a
' value. TranslateGroupOperationInRus gives Russian captions for SUM, AVG, MIN, MAX and COUNT.
Partial Public Module MLocalization
    Public Function TransformOp(ByVal sOp As String) As String
        Dim sOpS As String
        Select Case UCase(Trim(sOp))
            ' Contains, starts with and ends with all yield the same " LIKE ". No wildcard is
            ' placed here to tell them apart.
            Case "CONTAINS", "СОДЕРЖИТ" : sOpS = " LIKE "
            Case "NOT CONTAINS", "НЕ СОДЕРЖИТ" : sOpS = " NOT LIKE "
            Case "STARTS WITH", "НАЧИНАЕТСЯ С" : sOpS = " LIKE "
            Case "NOT STARTS WITH", "НЕ НАЧИНАЕТСЯ С" : sOpS = " NOT LIKE "
            Case "ENDS WITH", "КОНЧАЕТСЯ НА" : sOpS = " LIKE "
            Case "NOT ENDS WITH", "НЕ КОНЧАЕТСЯ НА" : sOpS = " NOT LIKE "
            Case "=", "<>", ">", "<", ">=", "<=", "LIKE", "NOT LIKE"
                sOpS = " " & Trim(sOp) & " "
            ' Unrecognised operators come back exactly as passed: untrimmed and unpadded.
            Case Else : sOpS = sOp
        End Select
        Return sOpS

    End Function
    'Перевод короткого по размеру перечисления групповых операций в русский
    Public Function TranslateGroupOperationInRus(ByVal sGroupOperation As String) As String
        Dim sRet As String = sGroupOperation
        Select Case UCase(Trim(sRet))
            Case "SUM" : sRet = "Сумма"
            Case "AVG" : sRet = "Среднее арифметическое"
            Case "MIN" : sRet = "Минимальное значение"
            Case "MAX" : sRet = "Максимальное значение"
            Case "COUNT" : sRet = "Общее количество"
        End Select
        Return sRet

    End Function
End Module
