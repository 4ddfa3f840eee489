' Turns number-format names into .NET standard format specifiers and back. TranslateFormatInEng
' maps DBNull to an empty string, replaces the Russian names with English words, then turns an
' exact "Standard", "Currency" or "Percent" into N, C or P. TranslateFormatForFormat reverses only
' those three codes.
Partial Module MLocalization

    Public Function TranslateFormatInEng(ByVal oFormat As Object) As String
        Dim sFormat As String = ""
        If IsDBNull(oFormat) = True Then
            sFormat = ""
        Else
            sFormat = CStr(oFormat)
        End If

        ' Replacement works on substrings, so "Денежный 2" becomes "Currency 2" and stays
        ' unmapped. Only an exact name reaches a code.
        sFormat = Replace(Replace(Replace(sFormat, "Основной", "Standard"), "Денежный", "Currency"), "Процентный", "Percent")
        If sFormat = "Standard" Then
            sFormat = "N"
        ElseIf sFormat = "Currency" Then
            sFormat = "C"
        ElseIf sFormat = "Percent" Then
            sFormat = "P"
        End If
        Return CStr(IIf(sFormat Is Nothing, "", sFormat))
    End Function

    Public Function TranslateFormatForFormat(ByVal sFormat As String) As String
        Dim sRet As String = ""
        sRet = sFormat

        If sRet = "N" Then : sRet = "Standard"
        ElseIf sRet = "C" Then : sRet = "Currency"
        ElseIf sRet = "P" Then : sRet = "Percent"
        End If

        Return sRet
    End Function

End Module
