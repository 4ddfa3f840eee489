' Text helpers that find pattern matches and substrings, normalise line breaks, spaces and
' punctuation, and pull leading, trailing, first or last numbers out of strings. Most functions
' copy the input into a working string and rebuild it with Left/Mid around 1-based positions from
' InStr or GetPatternIn, looping until the search returns zero. Some build on one another:
' RemoveDummyPunctMarks ends by calling RemoveEmptyRows, RemoveDoubleCRs and RemoveCRs only
' forward to other functions, and AfterFirstIntegerNumber uses GetFirstIntegerNumber. No
' module-level state is kept, so the functions can be called in any order.
Partial Public Module MStrings

    Public Function GetAllSubstrsByPattern(sString As String, sPattern As String) As String()
        Dim iLen As Integer
        Dim i As Integer
        Dim iPos As Integer
        Dim j As Integer = -1
        Dim sTempString As String
        Dim sSubstrs() As String
        ' The Like test screens the whole string once, so no scanning happens when the pattern
        ' occurs nowhere; in that case, or when no match is collected, the function returns
        ' Nothing rather than an empty array, and callers must allow for that.
        If sString Like "*" & sPattern & "*" Then
            ReDim sSubstrs(0)
            Do
                ' Each search starts one character after the previous match start, so a match that
                ' begins inside an earlier one is collected as well.
                iPos = GetPatternIn(sString, sPattern, False, iPos + 1)
                If iPos <= 0 Then Exit Do
                sTempString = Mid(sString, iPos)
                ' The candidate grows one character at a time, and the first prefix that LikesAny
                ' accepts is kept, so each entry is the shortest match from that start; if no
                ' prefix is accepted, the whole tail of the string is kept.
                For i = 1 To Len(sTempString)
                    If LikesAny(Mid(sTempString, 1, i), False, sPattern) Then
                        sTempString = Mid(sTempString, 1, i)
                        Exit For
                    End If
                Next
                ' j starts at -1, so the first match lands at index 0 and the array grows by
                ' exactly one slot per match.
                j = j + 1
                ReDim Preserve sSubstrs(j)
                sSubstrs(j) = sTempString
            Loop
            If j > -1 Then
                GetAllSubstrsByPattern = sSubstrs
            End If
        End If
    End Function

    ' Возвращает подстроку, Наиболее близко к началу строки
    Public Function GetFirstSubstr(sString As String, ParamArray a_sSubstrs() As String) As String
        Dim i As Integer
        Dim iPos As Integer
        Dim iMinPos As Integer
        Dim sMinString As String
        sMinString = ""
        For i = LBound(a_sSubstrs) To UBound(a_sSubstrs)
            iPos = InStr(sString, a_sSubstrs(i))
            ' iMinPos = 0 means nothing has been found yet; the strict < keeps the earlier
            ' argument on a tie. Example: GetFirstSubstr("a,b;c", ";", ",") returns "," (position
            ' 2 beats 4); if nothing is found, "" is returned.
            If iPos > 0 AndAlso (iPos < iMinPos Or iMinPos = 0) Then
                iMinPos = iPos
                sMinString = a_sSubstrs(i)
            End If
        Next
        GetFirstSubstr = sMinString
    End Function

    Public Function InsertAfterSubstr(sString As String, sSubstr As String, sInsertString As String, Optional bMatchCase As Boolean = False) As String
        Dim iPos As Integer
        Dim iBeforePos As Integer
        Dim sLeft As String
        Dim sTempString As String
        sTempString = sString
        Do
            ' Not bMatchCase turns into the InStr compare mode: False gives True, CInt gives -1
            ' and Abs gives 1 (text compare, case-insensitive); True gives 0 (binary compare).
            ' Example: ("a-b-c", "-", "+") finds "-" at 2 and gives "a-+b-c", then the search from
            ' 3 finds "-" at 5 and gives "a-+b-+c".
            iPos = InStr(iPos + 1, sTempString, sSubstr, Math.Abs(CInt(Not bMatchCase)))
            If iPos <= 0 Then Exit Do
            iBeforePos = iPos + Len(sSubstr)
            sLeft = Left(sTempString, iBeforePos - 1)
            sTempString = sLeft & sInsertString & Mid(sTempString, iBeforePos)
        Loop
        InsertAfterSubstr = sTempString
    End Function

    Public Function RemoveDummyPunctMarks(sText As String,
                                  Optional iIterationNum As Integer = 1,
                                  Optional bReplaceCr As Boolean = False) As String
        Dim i As Integer
        Dim asRows() As String
        Dim sTempText As String
        sTempText = Trim(sText)
        ' Each pass moves a space from before punctuation to after it and collapses doubles, and
        ' some inputs need more than one pass: "a  ." becomes "a . " after pass one and "a. "
        ' after pass two.
        For i = 1 To iIterationNum
            sTempText = Replace(sTempText, " .", ". ")
            sTempText = Replace(sTempText, " ,", ", ")
            sTempText = Replace(sTempText, " ;", "; ")
            sTempText = Replace(sTempText, " :", ": ")
            sTempText = Replace(sTempText, "  ", " ")
            sTempText = Replace(sTempText, "::", ":")
            sTempText = Replace(sTempText, ":.", ":")
            sTempText = Replace(sTempText, ":,", ":")
            sTempText = Replace(sTempText, ":;", ":")
            sTempText = Replace(sTempText, "( ", "(")
            sTempText = Replace(sTempText, " )", ")")
            sTempText = Replace(sTempText, ",.,", ",")
            sTempText = Replace(sTempText, ",,", ",")
            sTempText = Replace(sTempText, ",.", ".")
            sTempText = Replace(sTempText, "..", ".")
            sTempText = Replace(sTempText, "..", ".")
        Next
        ' Together with the next step this turns lone CR and CRLF into CRLF: an existing CRLF
        ' first becomes CR LF LF, and the collapse of LF LF brings it back to CRLF. A lone LF is
        ' left as it is.
        sTempText = Replace(sTempText, vbCr, vbCrLf)
        sTempText = Replace(sTempText, vbLf & vbLf, vbLf)
        ' Only CRLF splits rows here, so text joined by a bare LF is trimmed as a single row.
        asRows = Split(sTempText, vbCrLf)
        For i = 0 To UBound(asRows)
            asRows(i) = Trim(asRows(i))
        Next
        sTempText = Join(asRows, vbCrLf)

        ' Blank rows are collapsed only after row trimming, so rows that held nothing but spaces
        ' are already empty and merge too.
        sTempText = RemoveEmptyRows(sTempText)

        ' Line breaks become spaces only after the rows are cleaned, and the single-pass
        ' double-space collapse that follows tidies the joins.
        If bReplaceCr Then
            sTempText = Replace(sTempText, vbCr, " ")
            sTempText = Replace(sTempText, vbLf, " ")
        End If
        sTempText = Replace(sTempText, "  ", " ")

        sTempText = RemoveAllStartSubstrs(sTempText, True, "!")
        ' A final Trim is needed because removing breaks and leading substrings can leave spaces
        ' at the ends.
        RemoveDummyPunctMarks = Trim(sTempText)
    End Function

    Public Function InsertSpaceBetweenJointWords(sText As String) As String
        Dim i As Integer
        Dim iLen As Integer
        Dim iPos As Integer
        Dim sTempText As String
        sTempText = Trim(sText)
        ' The counter caps the work at 32767 insertions. Each match is three lowercase Cyrillic
        ' letters followed by a capitalised word. With iPos as the match start, Left(iPos + 2)
        ' keeps the three lowercase letters: in "словоДругое" the match starts at 3, so the result
        ' is "слово" & " " & "Другое".
        For i = 0 To 32766
            iPos = GetPatternIn(sTempText, "[а-я][а-я][а-я][A-ZА-Я][a-zа-я][a-zа-я][a-zа-я]", True, iPos + 1)
            If iPos <= 0 Then Exit For
            sTempText = Left(sTempText, iPos + 2) & " " & Mid(sTempText, iPos + 3)
        Next
        sTempText = Trim(sTempText)
        ' This phrase is followed by a lowercase letter, which the capital-letter pattern above
        ' cannot catch, so it gets its own Replace, and that Replace adds a space after every
        ' occurrence of the phrase.
        If sTempText Like "*Тип предложения[a-zа-я]*" Then
            sTempText = Replace(sTempText, "Тип предложения", "Тип предложения ")
        End If
        InsertSpaceBetweenJointWords = sTempText
    End Function

    Public Function RemoveEmptyRows(sText As String) As String
        Dim sTempText As String
        ' Replace makes one non-overlapping pass, so runs are cut from length eight down to two to
        ' shrink long runs step by step. Rows that contain spaces are not adjacent breaks and
        ' survive.
        sTempText = Replace(sText, vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf, vbCrLf)
        sTempText = Replace(sTempText, vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf, vbCrLf)
        sTempText = Replace(sTempText, vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf, vbCrLf)
        sTempText = Replace(sTempText, vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf, vbCrLf)
        sTempText = Replace(sTempText, vbCrLf & vbCrLf & vbCrLf & vbCrLf, vbCrLf)
        sTempText = Replace(sTempText, vbCrLf & vbCrLf & vbCrLf, vbCrLf)
        sTempText = Replace(sTempText, vbCrLf & vbCrLf, vbCrLf)

        ' After the CRLF pass, CR and LF runs are collapsed on their own, which also merges mixed
        ' endings such as CR CR LF into CR LF.
        sTempText = Replace(sTempText, vbCr & vbCr & vbCr & vbCr & vbCr & vbCr & vbCr & vbCr, vbCr)
        sTempText = Replace(sTempText, vbCr & vbCr & vbCr & vbCr & vbCr & vbCr & vbCr, vbCr)
        sTempText = Replace(sTempText, vbCr & vbCr & vbCr & vbCr & vbCr & vbCr, vbCr)
        sTempText = Replace(sTempText, vbCr & vbCr & vbCr & vbCr & vbCr, vbCr)
        sTempText = Replace(sTempText, vbCr & vbCr & vbCr & vbCr, vbCr)
        sTempText = Replace(sTempText, vbCr & vbCr & vbCr, vbCr)
        sTempText = Replace(sTempText, vbCr & vbCr, vbCr)

        sTempText = Replace(sTempText, vbLf & vbLf & vbLf & vbLf & vbLf & vbLf & vbLf & vbLf, vbLf)
        sTempText = Replace(sTempText, vbLf & vbLf & vbLf & vbLf & vbLf & vbLf & vbLf, vbLf)
        sTempText = Replace(sTempText, vbLf & vbLf & vbLf & vbLf & vbLf & vbLf, vbLf)
        sTempText = Replace(sTempText, vbLf & vbLf & vbLf & vbLf & vbLf, vbLf)
        sTempText = Replace(sTempText, vbLf & vbLf & vbLf & vbLf, vbLf)
        sTempText = Replace(sTempText, vbLf & vbLf & vbLf, vbLf)
        sTempText = Replace(sTempText, vbLf & vbLf, vbLf)

        RemoveEmptyRows = sTempText
    End Function

    Public Function RemoveDoubleCRs(sText As String) As String
        RemoveDoubleCRs = RemoveEmptyRows(sText)
    End Function

    Public Function ReplaceCRs(sText As String, _
                               Optional sReplaceWith As String = "", _
                               Optional bReplaceDoubleSpaces As Boolean = True) As String
        Dim sTempText As String
        sTempText = sText

        ' A placeholder is used so the replacement text is not touched by the later CR or LF
        ' passes; for example, sReplaceWith = vbCrLf would otherwise be rewritten again.
        sTempText = Replace(sTempText, vbCrLf, "<%z%>")
        sTempText = Replace(sTempText, vbCr, "<%z%>")
        sTempText = Replace(sTempText, vbLf, "<%z%>")
        sTempText = Replace(sTempText, "<%z%>", sReplaceWith)
        ' A single pass only: three spaces in a row end up as two.
        If bReplaceDoubleSpaces Then sTempText = Replace(sTempText, "  ", " ")

        ReplaceCRs = sTempText
    End Function

    Public Function RemoveCRs(sText As String) As String
        ' Lines are joined with nothing between them; double spaces that meet at the join are
        ' collapsed once.
        RemoveCRs = ReplaceCRs(sText, "", True)
    End Function

    Public Function ReplaceCRsInSql( _
    sSql As String, _
    Optional bReplaceDoubleSpaces As Boolean = True _
    ) As String
        Dim asSubstrs() As String
        Dim bRemovedCrs As Boolean
        Dim bFound As Boolean
        Dim i As Integer
        Dim iPos As Integer
        Dim sSubstr As String
        Dim sSubstrs As String
        Dim sBefore As String
        Dim sAfter As String
        Dim sTempSql As String
        sTempSql = sSql
        ' Tokens are matched case-insensitively as plain substrings, not whole words, and the
        ' trailing space and comma entries also remove breaks that sit next to any space or comma.
        sSubstrs = "SELECT|FROM|WHERE|ORDER BY|GROUP BY|HAVING|" & _
        "INNER|LEFT|RIGHT|FULL|JOIN|" & _
        "AND|OR|NOT|AS|ISNULL|SUM|" & _
        "ON|UNION|" & _
        " |,"
        asSubstrs = Split(sSubstrs, "|")
        For i = LBound(asSubstrs) To UBound(asSubstrs)
            sSubstr = asSubstrs(i)
            iPos = 0
            Do
                iPos = InStr(iPos + 1, sTempSql, sSubstr, 1)
                If iPos <= 0 Then Exit Do
                sBefore = ""
                sAfter = ""
                bRemovedCrs = False
                sBefore = Left(sTempSql, fNoLess(iPos - 1, 0))
                sAfter = Mid(sTempSql, iPos + Len(sSubstr))
                ' Longer endings are tested before their shorter tails (space+CRLF before
                ' space+CR, CRLF before CR). Example: "a \r\nFROM" leaves "a " before FROM, and
                ' "a\r\n FROM" takes three characters off and adds a space, also giving "a ".
                If EndsWith(sBefore, " " & vbCrLf, False) Then
                    sBefore = Left(sBefore, Len(sBefore) - 2)
                    bRemovedCrs = True
                ElseIf EndsWithAny(sBefore, " " & vbCr, " " & vbLf) Then
                    sBefore = Left(sBefore, Len(sBefore) - 1)
                    bRemovedCrs = True
                ElseIf EndsWith(sBefore, vbCrLf & " ", False) Then
                    sBefore = Left(sBefore, Len(sBefore) - 3) & " "
                    bRemovedCrs = True
                ElseIf EndsWithAny(sBefore, vbCr & " ", vbLf & " ") Then
                    sBefore = Left(sBefore, Len(sBefore) - 2) & " "
                    bRemovedCrs = True
                ElseIf EndsWithAny(sBefore, vbCrLf, vbCr, vbLf) Then
                    sBefore = MyTrim(sBefore, "") & " "
                    bRemovedCrs = True
                End If
                ' Every branch on the after-side leaves exactly one space between the token and
                ' the rest, which has been passed through MyTrim.
                If StartsWith(sAfter, " " & vbCrLf, False) Then
                    sAfter = " " & MyTrim(sAfter, "")
                    bRemovedCrs = True
                ElseIf StartsWithAny(sAfter, " " & vbCr, " " & vbLf) Then
                    sAfter = " " & MyTrim(sAfter, "")
                    bRemovedCrs = True
                ElseIf StartsWith(sAfter, vbCrLf & " ", False) Then
                    sAfter = " " & MyTrim(sAfter, "")
                    bRemovedCrs = True
                ElseIf StartsWithAny(sAfter, vbCr & " ", vbLf & " ") Then
                    sAfter = " " & MyTrim(sAfter, "")
                    bRemovedCrs = True
                ElseIf StartsWithAny(sAfter, vbCrLf, vbCr, vbLf) Then
                    sAfter = " " & MyTrim(sAfter, "")
                    bRemovedCrs = True
                End If
                ' The string is rebuilt only when a break was removed; the search then goes on
                ' from iPos + 1 in the rebuilt text, and bFound records that at least one rewrite
                ' happened.
                If bRemovedCrs Then
                    sTempSql = sBefore & sSubstr & sAfter
                    bFound = True
                End If
            Loop
        Next
        ' Double spaces are collapsed only when some break was removed, but the result is always
        ' trimmed.
        If bReplaceDoubleSpaces And bFound Then
            sTempSql = Replace(sTempSql, "  ", " ")
        End If
        ReplaceCRsInSql = Trim(sTempSql)
    End Function

    Public Function CorrectCRs(sText As String, Optional sCorrectCR As String = vbLf) As String
        Dim sTempText As String
        sTempText = sText
        ' A placeholder stops the new line ending from being rewritten by the later passes.
        ' Example with the default vbLf: "a\r\nb\rc" becomes "a\nb\nc", each ending counted once.
        sTempText = Replace(sTempText, vbCrLf, "<~>")
        sTempText = Replace(sTempText, vbCr, "<~>")
        sTempText = Replace(sTempText, vbLf, "<~>")
        sTempText = Replace(sTempText, "<~>", sCorrectCR)

        CorrectCRs = sTempText
    End Function

    Public Function ReplaceStandaloneCRs(sText As String, Optional sReplaceWith As String = vbCrLf) As String
        Dim iPos As Integer
        Dim sBefore As String
        Dim sAfter As String
        Dim sPrevChar As String
        Dim sNextChar As String
        Dim sTempText As String
        sTempText = sText
        Do
            iPos = InStr(iPos + 1, sTempText, vbCr)
            If iPos <= 0 Then Exit Do
            sBefore = Left(sTempText, iPos - 1)
            sAfter = Mid(sTempText, iPos + 1)
            sPrevChar = Right(sBefore, 1)
            sNextChar = Left(sAfter, 1)
            ' Only a CR with neither CR nor LF on either side is replaced; at the string edges,
            ' Left/Right return "", which counts as no break. Example: "a\rb" gives "a\r\nb", and
            ' the next search from 3 finds no CR.
            If sPrevChar <> vbCr And sPrevChar <> vbLf And _
            sNextChar <> vbCr And sNextChar <> vbLf Then
                sTempText = sBefore & sReplaceWith & sAfter
            End If
        Loop
        ReplaceStandaloneCRs = sTempText
    End Function

    Public Function RemoveDoubleSpaces(sText As String) As String
        Dim sTempText As String
        sTempText = sText
        ' Unlike the single Replace passes elsewhere, this repeats until no double space is left:
        ' "a    b" becomes "a  b", then "a b".
        Do While sTempText Like "*  *"
            sTempText = Replace(sTempText, "  ", " ")
        Loop
        RemoveDoubleSpaces = sTempText
    End Function

    Public Function TrimAllLines(sText As String) As String
        Dim i As Integer
        Dim sTempText As String
        Dim asLines() As String
        sTempText = sText
        ' Lines are split on CR alone and rejoined with CRLF, so lone CR endings come out as CRLF.
        asLines = Split(sTempText, vbCr)
        For i = 0 To UBound(asLines)
            asLines(i) = MyTrim(asLines(i), "")
        Next
        sTempText = Join(asLines, vbCrLf)
        TrimAllLines = sTempText
    End Function

    Public Function InsertSpaceAfterDigits(sText As String) As String
        Dim iPos As Integer
        Dim sTempText As String
        sTempText = sText
        Do
            ' Every pass searches again from position 1, and each insertion breaks the match it
            ' fixed, so the loop ends. Example: "5шт" becomes "5 шт".
            iPos = GetPatternIn(sTempText, "#[а-я]", False, 1)
            If iPos = 0 Then Exit Do
            sTempText = Left(sTempText, iPos) & " " & Mid(sTempText, iPos + 1)
        Loop
        InsertSpaceAfterDigits = sTempText
    End Function

    Public Function InsertSpaceAfterPunctMarks(sText As String) As String
        Dim iPos As Integer
        Dim sTempText As String
        sTempText = sText
        Do
            ' With iPos on the letter before the mark, Left(iPos + 1) keeps the letter and the
            ' mark: "да,нет" matches at 2 and becomes "да, нет".
            iPos = GetPatternIn(sTempText, "[А-я][,.][А-я0-9]", False, 1)
            If iPos = 0 Then Exit Do
            sTempText = Left(sTempText, iPos + 1) & " " & Mid(sTempText, iPos + 2)
        Loop
        InsertSpaceAfterPunctMarks = sTempText
    End Function

    Public Function NumberOfDigits(sString As String) As Integer
        Dim i As Integer
        Dim iLen As Integer
        Dim iCounter As Integer
        Dim sTempString As String
        ' Each character is tested on its own with IsNumeric, so the count covers characters
        ' anywhere in the string, not only runs of digits.
        For i = 1 To Len(sString)
            sTempString = Mid(sString, i, 1)
            If IsNumeric(sTempString) Then
                iCounter = iCounter + 1
            End If
        Next
        NumberOfDigits = iCounter
    End Function

    ' Ex: NumberOfSubstr("Have a nice day", "a") -> 3
    '               "Smith and Smithson"  "th"  -> 2
    Public Function NumberOfSubstr(sString As String, sSubstr As String, _
    Optional bMatchCase As Boolean = False) As Integer
        Dim iCounter As Integer
        Dim iPos As Integer
        Do
            ' The search restarts one character after the last hit, so overlapping occurrences
            ' count: ("aaa", "aa") gives 2. By default the compare is case-insensitive.
            iPos = InStr(iPos + 1, sString, sSubstr, Math.Abs(CInt(Not bMatchCase)))
            If iPos <= 0 Then Exit Do
            iCounter = iCounter + 1
        Loop
        NumberOfSubstr = iCounter
    End Function

    Public Function GetStartingIntegerNumber(sString As String) As String
        ' Debug.Assert runs in debug builds only; it flags strings whose first 12 characters
        ' contain a digit, a space and a digit.
        Debug.Assert(Not Left(sString, 12) Like "*# #*")
        Dim i As Integer
        Dim sChar As String
        Dim sTempString As String
        sTempString = Trim(sString)
        For i = 1 To Len(sTempString)
            sChar = Mid(sTempString, i, 1)
            ' The result is the leading run of numeric characters after trimming: "12abc" gives
            ' "12", a non-numeric first character gives "", and an all-numeric string comes back
            ' whole.
            If Not IsNumeric(sChar) Then
                GetStartingIntegerNumber = Trim(Left(sTempString, i - 1))
                Exit Function
            End If
        Next
        GetStartingIntegerNumber = sTempString
    End Function

    Public Function GetFirstIntegerNumber(sString As String, _
    Optional sException1 As String = "", _
    Optional sException2 As String = "") As Integer
        Dim i As Integer
        Dim sChar As String
        Dim sResult As String
        sResult = ""
        For i = 1 To Len(sString)
            sChar = Mid(sString, i, 1)
            If IsNumeric(sChar) Then
                sResult = sResult + sChar
            ElseIf sResult > "" Then
                If sChar = sException1 Or sChar = sException2 Then
                    sResult = sResult + sChar
                Else
                    Exit For
                End If
            End If
        Next
        ' Val reads until the first character it can't parse and CInt rounds it: "32, кв. 13"
        ' gives 32, "1.5" with "." as an exception gives 2, no digits gives 0, and values beyond
        ' the Integer range raise an overflow.
        GetFirstIntegerNumber = CInt(Val(sResult))
    End Function

    ' Напр, из "Москва, д. 32, кв. 13" выбирает "кв. 13"
    Public Function AfterFirstIntegerNumber(sString As String) As String
        Dim sTempString As String
        Dim sNumber As String
        sTempString = sString
        ' The number is turned back into text, so leading zeros are lost ("007" becomes "7"), and
        ' a string without digits gives "0".
        sNumber = CStr(GetFirstIntegerNumber(sTempString, "", ""))
        sTempString = AfterSubstr(sTempString, sNumber, True, 1, True, False, 1, 0)
        AfterFirstIntegerNumber = sTempString
    End Function

    Public Function GetLastNumber(sString As String, _
    Optional sException1 As String = "", _
    Optional sException2 As String = "") As String
        Dim i As Integer
        Dim sChar As String
        Dim sNumber As String
        sNumber = ""
        ' The scan goes right to left, prepending characters, so the last run of digits comes back
        ' in its normal order: "ул. 5, стр. 12" gives "12"; trailing non-digits are skipped until
        ' the first digit.
        For i = Len(sString) To 1 Step -1
            sChar = Mid(sString, i, 1)
            If IsNumeric(sChar) Then
                sNumber = sChar & sNumber
            ElseIf sNumber > "" Then
                If sChar = sException1 Or sChar = sException2 Then
                    sNumber = sChar & sNumber
                Else
                    Exit For
                End If
            End If
        Next
        GetLastNumber = sNumber
    End Function

    Public Function GetFirstNumber(sString As String) As String
        Dim i As Integer
        Dim sChar As String
        Dim sNumber As String
        Dim bMetPoint As Boolean
        sNumber = ""
        For i = 1 To Len(sString)
            sChar = Mid(sString, i, 1)
            If IsNumeric(sChar) Then
                sNumber = sNumber + sChar
            ElseIf sNumber > "" Then
                ' Separators are kept only after a digit, so the raw result can end with one:
                ' "Цена 12.00, итого" gives "12.00," before the trailing substrings are removed.
                If sChar = "." Or sChar = "," Then
                    sNumber = sNumber + sChar
                Else
                    Exit For
                End If
            End If
        Next
        sNumber = RemoveAllEndSubstrs(sNumber, True, ".", ",", ".00")
        GetFirstNumber = sNumber
    End Function

    Public Function GetEndNumber(sString As String) As String
        Dim i As Integer
        Dim sChar As String
        Dim sNumber As String
        sNumber = ""
        For i = Len(sString) To 1 Step -1
            sChar = Mid(sString, i, 1)
            ' Going right to left, a "." or "," is taken only once digits have been collected, and
            ' trailing non-digits are skipped: "до 3,5 кг" gives "3,5". A separator left at the
            ' front, as in ".5" from "a.5", is passed to RemoveAllStartSubstrs.
            If IsNumeric(sChar) _
            Or ((sChar = "." Or sChar = ",") _
            And sNumber > "") Then
                sNumber = sChar & sNumber
            ElseIf sNumber > "" Then
                Exit For
            End If
        Next
        sNumber = RemoveAllStartSubstrs(sNumber, True, ".", ",")
        GetEndNumber = sNumber
    End Function

    Public Function GetEndingIntegerNumber(sString As String, _
    Optional bIgnoreSpace As Boolean = False) As String
        Dim i As Integer
        Dim sChar As String
        Dim sTempString As String
        sTempString = Trim(sString)
        For i = Len(sTempString) To 1 Step -1
            sChar = Mid(sTempString, i, 1)
            ' With bIgnoreSpace, spaces inside the trailing number are stepped over and kept: "дом
            ' 1 2" gives "1 2" instead of "2". A string ending in a non-digit gives "".
            If sChar = " " And bIgnoreSpace Then
            ElseIf Not IsNumeric(sChar) Then
                GetEndingIntegerNumber = Trim(Mid(sTempString, i + 1))
                Exit Function
            End If
        Next
        GetEndingIntegerNumber = sTempString
    End Function

    Public Function IncreaseEndNumber(sString As String, Optional iPlusNumber As Integer = 1) As String

        ' Напр, для строки "Иванов2" возвращает "Иванов3"

        Dim iNumber As Integer
        ' The ending number is parsed, its text removed from the end, and the increased value
        ' appended, so iPlusNumber may also be negative or zero.
        Dim sTempString As String
        sTempString = sString
        iNumber = CInt(MWords.GetEndingNumber(sTempString, 0))
        sTempString = RemoveEndSubstr(sTempString, CStr(iNumber), False, True)
        sTempString = sTempString & CStr(iNumber + iPlusNumber)
        IncreaseEndNumber = sTempString
    End Function

    ' Напр,
    ' RemoveAllInQuotes("Вместо 'все слова в кавычках' будет написано это.")
    ' т.е. удаляется всё, что стоит в кавычках, сами кавычки остаются
    Public Function RemoveAllInQuotes( _
    ByVal sString As String, _
    Optional sQuote As String = "'" _
    ) As String
        ' iPos2 starts at -1 so the first search begins at 1. After a removal, the closing quote
        ' sits at iPos2 + 1, and starting the next search at iPos2 + 2 stops it being read as a
        ' new opening quote. Example: "a 'xy' b 'z'" gives "a '' b ''". Empty quotes are left
        ' alone, and an unmatched last quote ends the loop.
        Dim iPos1 As Integer
        Dim iPos2 As Integer = -1
        Dim sTempString As String
        sTempString = sString
        Do
            iPos2 = InStr(iPos2 + 2, sTempString, sQuote)
            If iPos2 <= 0 Then Exit Do
            iPos1 = InStr(iPos2 + 1, sTempString, sQuote)
            If iPos1 <= 0 Then Exit Do
            If iPos1 - iPos2 > 1 Then
                sTempString = Left(sTempString, iPos2) & Mid(sTempString, iPos1)
            End If
        Loop
        RemoveAllInQuotes = sTempString
    End Function


    ' sAndStartChar1, sAndStartChar2 - символы, которые нужно удалять в начале строки в дополнение к символам-цифрам
    Public Function RemoveStartNumbers(ByVal sString As String, Optional ByVal sAndStartChar1 As String = "", Optional ByVal sAndStartChar2 As String = "") As String
        Dim sChar As String
        Dim sCurrString As String

        sCurrString = sString
        Do
            'если строка начинается с цифры, то цифру удаляем
            sChar = Left(sCurrString, 1)
            ' Each leading digit or extra character is removed and the rest trimmed: "12 - текст"
            ' with "-" gives "текст". A leading space is not trimmed first, so it stops the loop
            ' at once; the > "" checks let an emptied string end the loop.
            If sChar Like "#" Then
                sCurrString = Trim(Mid(sCurrString, 2))
            ElseIf sAndStartChar1 > "" And sChar = sAndStartChar1 Then
                sCurrString = Trim(Mid(sCurrString, 2))
            ElseIf sAndStartChar2 > "" And sChar = sAndStartChar2 Then
                sCurrString = Trim(Mid(sCurrString, 2))
            Else
                Exit Do
            End If
        Loop

        RemoveStartNumbers = sCurrString
    End Function

    Public Function RemoveStartNonNumbers(sString As String) As String
        Dim sChar As String
        Dim sRes As String = ""

        'если начинается с цифры, то уходим
        If Left(sString, 1) Like "#" Then Return sString

        sRes = sString
        'перебираем символы в строке 
        For i = 1 To Len(sString)
            sChar = Mid(sString, i, 1)
            If sChar Like "#" Then 'если символ -цифра, то выходим
                Exit For
            End If
            sRes = Trim(Mid(sString, i + 1))
        Next

        Return sRes
    End Function

    'Если строка начинается с указанной подстроки (с учетом или без учета регистра), 
    'то подстрока заменяется указанной строкой sReplaceWith (может быть пустой)
    Public Function ReplaceStartSubstr(ByVal sString As String, sSubstr As String, ByVal sReplaceWith As String, Optional bMatchCase As Boolean = True) As String
        Dim sCurrString, sSubstr1 As String

        sCurrString = sString
        sSubstr1 = Left(sCurrString, Len(sSubstr))
        ' Case-insensitive matching upper-cases both sides. Example: ("Mr. Smith", "mr. ", "",
        ' False) gives "Smith". An empty sSubstr always matches, so sReplaceWith is prepended.
        If Not bMatchCase Then
            sSubstr1 = UCase(sSubstr1)
            sSubstr = UCase(sSubstr)
        End If
        If sSubstr1 = sSubstr Then
            sCurrString = sReplaceWith & Mid(sCurrString, Len(sSubstr) + 1)
        End If

        ReplaceStartSubstr = sCurrString
    End Function
End Module
