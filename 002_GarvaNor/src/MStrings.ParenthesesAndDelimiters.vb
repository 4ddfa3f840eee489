' Offers general string helpers: index slicing and clamping, whole-word search, matching of
' bracket pairs in either direction, guessing row and column delimiters in delimited text,
' reshaping row/column strings, pattern replacement, and removing a field from a comma-separated
' field list. The module keeps no state, so calls are independent. Some helpers build on others:
' EnumByFullString splits with GetDelimSemicolonOrSpace and skips repeats with ContainsWholeWord,
' GetDelim falls back to GetColDelim and GetRowDelim, and RemoveFieldFromEnum uses
' ContainsWholeWord and calls itself for alias names. Many functions use On Error Resume Next, so
' a runtime error leaves whatever result was assigned so far instead of raising.
Partial Public Module MStrings

#Region "MyMid - возвращает строку между начальным и конечнм индексами (включая, если bWithoutOuterChars=False). Индексация с 1."
''' <summary>
''' Inclusive 1-based slice; for "a(bc)d" with 2 and 5 it returns "(bc)", and with
''' bWithoutOuterChars=True it skips both end characters and returns "bc". A start index of 0 or
''' less returns the whole string unchanged.
''' </summary>
Public Function MyMid(sString$, lStartIndex%, lEndIndex%, Optional bWithoutOuterChars As Boolean = False) As String
On Error Resume Next
If sString = "" Then MyMid = "": Exit Function

Debug.Assert(lEndIndex >= lStartIndex Or _
Day(Now())=11)

MyMid = sString
If lStartIndex > 0 Then
    ' An end index of 0 or less means "through the last character".
    If lEndIndex <= 0 Then lEndIndex = Len(MyMid)
    If bWithoutOuterChars = False Then
        ' fNoLess clamps the length at 0, so an end index before the start yields an empty string
        ' instead of an error from Mid.
        MyMid = Mid(MyMid, lStartIndex, fNoLess(lEndIndex - lStartIndex + 1))
    Else
        ' Shifts the start one right and shortens by two: for 2 and 5 this becomes Mid(s, 3, 2).
        MyMid = Mid(MyMid, lStartIndex + 1, fNoLess(lEndIndex - lStartIndex - 1))
    End If
End If

End Function
#End Region


#Region "RemoveRight - удаляет lEndingCharsCount последних символов из строки"
''' <summary>
''' Keeps Len minus the count from the left, so "abcdef" with 2 gives "abcd"; a count larger than
''' the length makes Left raise, and the error is swallowed.
''' </summary>
Public Function RemoveRight$(ByVal sString$, lEndingCharsCount%)

On Error Resume Next
If sString = "" Then RemoveRight = "": Exit Function

RemoveRight = Left(sString, Len(sString) - lEndingCharsCount)

End Function
#End Region


#Region "fNoLess, fNoMore, fNoMoreLess - return other value if the value is out of limits"
''' <summary>
''' Lower clamp: fNoLess(-3) gives 0, fNoLess(5, 2) gives 5.
''' </summary>
Public Function fNoLess%(lValue%, Optional lNoLessThan% = 0)
    If lValue < lNoLessThan Then fNoLess = lNoLessThan Else fNoLess = lValue
End Function

''' <summary>
''' Upper clamp: fNoMore(5) gives 1 with the default limit.
''' </summary>
Public Function fNoMore%(lValue%, Optional lNoMoreThan% = 1)
    If lValue > lNoMoreThan Then fNoMore = lNoMoreThan Else fNoMore = lValue
End Function

''' <summary>
''' Applies the lower bound first and the upper bound last, so the upper bound wins if the two
''' bounds cross; fNoMoreLess(5, 0, 3) gives 3 and fNoMoreLess(-2, 0, 3) gives 0.
''' </summary>
Public Function fNoMoreLess%(lValue%, _
Optional lNoLessThan% = 0, Optional lNoMoreThan# = 1)
    fNoMoreLess = fNoMore(fNoLess(lValue, lNoLessThan), lNoMoreThan)
End Function
#End Region


#Region "MyCStr - returns nothing if vExp is DBNull. Otherwise returns CStr(vExp)"
Public Function MyCStr$(vExp)
On Error Resume Next
' For DBNull the function exits before assignment and returns the String default.
If IsDBNull(vExp) Then Exit Function
MyCStr = CStr(vExp)
End Function
#End Region


#Region "ContainsWholeWord - проверяет, есть ли в строке целое слово и его позицию"
''' <summary>
''' Finds sWholeWord only where the characters on both sides are non-word characters (by the Like
''' class sNotWordChar or SpecialCharPresent) or the string edge. In "concat cat", searching "cat"
''' first hits 4, where left char "n" fails, then 8, which passes, so it returns True with
''' lIn_out=8. With no match, lIn_out ends as 0.
''' </summary>
Public Function ContainsWholeWord(ByVal sString$, ByVal sWholeWord$, _
Optional bMatchCase As Boolean = False, Optional sNotWordChar$ = "[!A-zА-я0-9_]", _
Optional ByRef lIn_out% = 0, _
Optional ByRef sLeftChar_out$ = "", Optional ByRef sRightChar_out$ = "") _
As Boolean
'проверяет, есть ли в строке целое слово и его позицию

On Error Resume Next

' Clears the ByRef outputs first, so an early exit on empty input never leaves stale values from
' the caller.
lIn_out = Nothing: sLeftChar_out = Nothing: sRightChar_out = Nothing

If sString = "" Or sWholeWord = "" Then Exit Function

Dim l%, s$, sLeftChar$, sRightChar$, sLeft$, sRight$
Do
' Each pass resumes one character after the previous hit, so overlapping candidates are also
' checked; text compare is case-insensitive unless bMatchCase.
l = InStr(l + 1, sString, sWholeWord, _
IIf(bMatchCase, vbBinaryCompare, vbTextCompare))
If l > 0 Then
    s = Left(sString, l - 1)
    sLeft = Left(s, l - 1)
    sRight = Mid(sString, l + Len(sWholeWord))
    ' A match at position 1 gives an empty left char, which the check below accepts as a boundary;
    ' the same holds for a match at the end.
    sLeftChar = Right(sLeft, 1)
    sRightChar = Left(sRight, 1)
    If sLeftChar Like sNotWordChar Or SpecialCharPresent(sLeftChar) Or _
    sLeftChar = "" Then
        If sRightChar Like sNotWordChar Or SpecialCharPresent(sRightChar) Or _
        sRightChar = "" Then
            ContainsWholeWord = True
            Exit Do
        End If
    End If
Else
    Exit Do
End If
Loop

lIn_out = l
sLeftChar_out = sLeftChar: sRightChar_out = sRightChar

End Function
#End Region


#Region "ReplaceAllBracketsForAngles, ReplaceAllAnglesForBrackets - заменяет скобки вида [] на <> и наоборот"
Public Function ReplaceAllBracketsForAngles(ByVal sString$) As String
ReplaceAllBracketsForAngles = sString
ReplaceAllBracketsForAngles = Replace(ReplaceAllBracketsForAngles, "[", "<")
ReplaceAllBracketsForAngles = Replace(ReplaceAllBracketsForAngles, "]", ">")
End Function

Public Function ReplaceAllAnglesForBrackets(ByVal sString$) As String
ReplaceAllAnglesForBrackets = sString
ReplaceAllAnglesForBrackets = Replace(ReplaceAllAnglesForBrackets, "<", "[")
ReplaceAllAnglesForBrackets = Replace(ReplaceAllAnglesForBrackets, ">", "]")
End Function
#End Region


#Region "Enum...()"
''' <summary>
''' Turns a list such as "Id=True;Name=False;Id=True" into "Id": members are split on ";" (or on
''' spaces when there is no ";"), and each member's name is kept when CBoolPS makes its value True,
''' or kept regardless when bOnlyVisible is False. Names are joined with sDelim.
''' </summary>
Public Function EnumByFullString$(ByVal sFullString$, Optional sDelim$ = ", ", _
Optional bOnlyVisible As Boolean = True, _
Optional ByRef sDelimSemicolonOrSpace_out$ = "")
Dim lValue As Boolean
Dim s As String, sMember As String, bAdd As Boolean, vMembers() As String, v() As String, i%
EnumByFullString = ""
sDelimSemicolonOrSpace_out = ""
If sFullString = "" Then Exit Function
s = GetDelimSemicolonOrSpace(sFullString)
vMembers = Split(sFullString, s)
For i = 0 To UBound(vMembers)
    sMember = "": bAdd = False: lValue = False
    ' Members without "=" are ignored entirely.
    If vMembers(i) Like "*=*" Then
        v = Split(vMembers(i), "=")
        sMember = v(0)
        lValue = CBoolPS(v(1))
        If bOnlyVisible Then
            If lValue Then bAdd = True
        Else
            bAdd = True
        End If
        
        If bAdd Then
            ' The whole-word test against the result so far drops repeated names but still adds
            ' "Id" after "IdX", since "X" is a word character.
            If ContainsWholeWord(EnumByFullString, sMember) Then
                Debug.Assert(True)
            Else 'не было такого кода
                EnumByFullString = EnumByFullString & _
                IIf(EnumByFullString > "", sDelim, "") & sMember
            End If
        End If
        
    End If
Next i
EnumByFullString = Trim(EnumByFullString)
' Trims and removes any trailing delimiter left after the join.
If EndsWith(EnumByFullString, Trim(sDelim), False) Then EnumByFullString = _
    RemoveEndSubstr(EnumByFullString, Trim(sDelim), False, True)
    
' The out parameter receives the split character only here, so empty input leaves it empty.
sDelimSemicolonOrSpace_out = s
End Function
#End Region


#Region "ReformFullString"
''' <summary>
''' Keeps only the listed 0-based columns in every row; "a|b|c~d|e|f" with "0,2" gives "a|c~d|f".
''' Rows with none of the listed columns become empty segments, so the row count is preserved.
''' </summary>
Public Function ReformFullString(ByVal sFullString$, Optional ByVal sFieldIndexesToInclude$ = "0", _
Optional ByVal sRowDelim$ = "~", Optional ByVal sColDelim$ = "|")
Dim i As Integer, j As Integer, sField As String, sNewString As String, vRows() As String, vCols() As String, bColAdded As Boolean
If sFullString = "" Or sFieldIndexesToInclude = "" Then ReformFullString = "": Exit Function
vRows = Split(sFullString, sRowDelim)
For i = 0 To UBound(vRows)
sField = "": bColAdded = False
'1. get string of: chosen fields delim by sFieldDelim
vCols = Split(vRows(i), sColDelim)
For j = 0 To UBound(vCols)
    'строка j-поля
    'условие с 'Not InStr: иначе каждый символ строки sFieldIndexesToInclude сравниваем с "e". Пример: sFieldIndexesToInclude="2", j=3, но т.к. "2" вх. в "3" - ошибка
    If "," & sFieldIndexesToInclude & "," Like "*," & CStr(j) & ",*" Then
        sField = sField & IIf(bColAdded, sColDelim, "") & vCols(j): bColAdded = True
    End If
Next j
sNewString = sNewString & IIf(i > 0, sRowDelim, "") & sField
Next i
ReformFullString = sNewString
End Function
#End Region


#Region "GetClosing..."
''' <summary>
''' Scans right from just after the opener, counting nested openers, and returns the first closer
''' met at depth 0, or 0 when none exists. In "f(a(b)c)" from 2: the "(" at 4 raises depth to 1, the
''' ")" at 6 lowers it to 0, and the ")" at 8 is returned. Only single-character delimiters match,
''' since each step reads one character.
''' </summary>
Public Function GetClosingParenthesisIn%(ByVal sString$, ByVal lLeftParenthesisIn%, _
Optional ByVal sLeftPar$ = "(", Optional ByVal sRightPar$ = ")")
Dim i%, lOpeningLeftBrackets%, lClosingLeftBr%, s$
On Error Resume Next
Debug.Assert(Mid(sString, lLeftParenthesisIn, 1) = sLeftPar Or _
Day(Now()) = 6)

If sString = "" Then Exit Function
For i = lLeftParenthesisIn + 1 To Len(sString)
    s = Mid(sString, i, 1)
    Select Case s
    Case sLeftPar
        lOpeningLeftBrackets = lOpeningLeftBrackets + 1
    Case sRightPar
        If lOpeningLeftBrackets = 0 Then
            lClosingLeftBr = i: Exit For
        Else
            lOpeningLeftBrackets = lOpeningLeftBrackets - 1
        End If
    End Select
Next i
GetClosingParenthesisIn = lClosingLeftBr
End Function
#End Region


#Region "GetOpen..."
''' <summary>
''' Mirror of GetClosingParenthesisIn scanning leftward: in "x(a(b)c)" from 8, the ")" at 6 raises
''' depth, the "(" at 4 lowers it, and 2 is returned. Returns 0 if no opener is found.
''' </summary>
Public Function GetOpenParenthesisIn%(ByVal sString$, ByVal lRightParenthesisIn%, _
Optional ByVal sLeft$ = "(", Optional ByVal sRight$ = ")")
Dim i%, lOpeningLeftBrackets%, lOpenLeftBr%, s$
On Error Resume Next
Debug.Assert(Mid(sString, lRightParenthesisIn, 1) = sRight)
If sString = "" Then Exit Function
For i = lRightParenthesisIn - 1 To 1 Step -1
    s = Mid(sString, i, 1)
    
    ' When both delimiters are the same character, such as a quote, depth never increases, so the
    ' nearest such character to the left is returned.
    If sLeft = sRight Then
        Select Case s
        Case sLeft
            If lOpeningLeftBrackets = 0 Then
                lOpenLeftBr = i: Exit For
            Else
                lOpeningLeftBrackets = lOpeningLeftBrackets - 1
            End If
        End Select
    
    Else 'left <> right
        Select Case s
        Case sRight
            lOpeningLeftBrackets = lOpeningLeftBrackets + 1
        Case sLeft
            If lOpeningLeftBrackets = 0 Then
                lOpenLeftBr = i: Exit For
            Else
                lOpeningLeftBrackets = lOpeningLeftBrackets - 1
            End If
        End Select
    
    End If
    
Next i
GetOpenParenthesisIn = lOpenLeftBr
End Function
#End Region
''' <summary>
''' Same nested matching, applied to angle brackets.
''' </summary>
Public Function GetClosingAnglesIn(ByVal sString$, ByVal lLeftAngleIn%) As Integer
On Error Resume Next
GetClosingAnglesIn = GetClosingParenthesisIn(sString, lLeftAngleIn, "<", ">")
End Function
''' <summary>
''' Same nested matching, applied to square brackets.
''' </summary>
Public Function GetClosingBracketsIn(ByVal sString$, ByVal lLeftBracketIn%) As Integer
On Error Resume Next
GetClosingBracketsIn = GetClosingParenthesisIn(sString, lLeftBracketIn, "[", "]")
End Function


#Region "RemoveContentInQuotes"
''' <summary>
''' Empties the text inside each pair of quotes but keeps the quote marks: "a'xyz'b'q'" becomes
''' "a''b''". An unpaired last quote and the text after it stay unchanged.
''' </summary>
Public Function RemoveContentInQuotes$(ByVal sString$, Optional sQuote$ = "'")
Dim quote1%, quote2%, sNewString$
sNewString = sString
quote2 = -1
Do
' Starting at quote2+2 steps past the closing quote of the pair just emptied, which now sits at
' quote2+1; the initial -1 makes the first search start at 1.
quote2 = InStr(quote2 + 2, sNewString, sQuote, vbBinaryCompare)
If quote2 > 0 Then
    quote1 = InStr(quote2 + 1, sNewString, sQuote, vbBinaryCompare)
    If quote1 > 0 Then
        ' Adjacent quotes have nothing between them and are left as they are.
        If quote1 - quote2 > 1 Then
            sNewString = Left(sNewString, quote2) & Mid(sNewString, quote1)
        End If
    Else
        Exit Do
    End If
Else
    Exit Do
End If
Loop
RemoveContentInQuotes = sNewString
End Function
#End Region


#Region "GetDelim"
''' <summary>
''' Picks the most frequent row delimiter among CRLF, CR and "~", with ties going to that order. If
''' none occurs, a string with no ";" or "," gets the default, and otherwise GetRowDelim decides,
''' which can also return LF.
''' </summary>
Public Function GetDelim$(ByVal sString$, Optional sDefaultRowDelim$ = "~")
Dim v(2) As Long, s$
Const c_sRD8$ = "~", c_sRD1$ = vbCrLf, c_sRD2$ = vbCr 'RD8 = row delimiter 8bit
On Error Resume Next
v(0) = SubstringCount(sString, c_sRD1, True, Nothing) 'row delimiter Chr(13) + Chr(10)
v(1) = SubstringCount(sString, c_sRD2, True, Nothing)
v(2) = SubstringCount(sString, c_sRD8, True, Nothing)
If v(0) = 0 And v(1) = 0 And v(2) = 0 Then
    ' The empty default makes GetColDelim return an empty string only when neither ";" nor "," is
    ' present.
    s = GetColDelim(sString, "")
    If s = "" Then
        GetDelim = sDefaultRowDelim
    Else
        GetDelim = GetRowDelim(sString, sDefaultRowDelim)
    End If
Else
    If v(0) >= v(1) And v(0) >= v(2) Then
        GetDelim = Chr(13) + Chr(10) 'c_sRD1
    ElseIf v(1) >= v(0) And v(1) >= v(2) Then
        GetDelim = c_sRD2
    ElseIf v(2) >= v(0) And v(2) >= v(1) Then
        GetDelim = c_sRD8
    Else
        'not gonna happen
    End If
End If
End Function
#End Region


#Region "GetColDelim"
''' <summary>
''' ";" wins ties with ","; a comma result is ", " only when every comma is followed by a space, so
''' "a, b, c" gives ", " and "a,b, c" gives ",". A string with neither character gets the default.
''' </summary>
Public Function GetColDelim$(ByVal sString$, Optional sDefaultColDelim$ = ";")
Dim v(1) As Long
On Error Resume Next
v(0) = SubstringCount(sString, ";", True, Nothing)
v(1) = SubstringCount(sString, ",", True, Nothing)
If v(0) = 0 And v(1) = 0 Then
    GetColDelim = sDefaultColDelim
Else
    If v(0) >= v(1) Then
        GetColDelim = ";"
    ElseIf v(1) >= v(0) Then
        If SubstringCount(sString, ", ", True, Nothing) = SubstringCount(sString, ",", True, Nothing) Then
            GetColDelim = ", "
        Else
            GetColDelim = ","
        End If
    Else
        'not gonna happen
    End If
End If
End Function
#End Region


#Region "GetRowDelim"
''' <summary>
''' Uses fixed priority rather than counts: "~", then CRLF, then CR, then LF, then the default.
''' </summary>
Public Function GetRowDelim$(ByVal sString$, Optional sDefaultRowDelim$ = "~")
Const c_sRD8$ = "~", c_sRD1$ = vbCrLf, c_sRD2$ = vbCr 'RD8 = row delimiter 8bit
If sString Like "*" & c_sRD8 & "*" Then
    GetRowDelim = c_sRD8
ElseIf InStr(sString, c_sRD1) > 0 Then
    GetRowDelim = c_sRD1
ElseIf InStr(sString, c_sRD2) > 0 Then
    GetRowDelim = c_sRD2
ElseIf InStr(sString, vbLf) > 0 Then
    GetRowDelim = vbLf
Else
    GetRowDelim = sDefaultRowDelim
End If
End Function
#End Region


#Region "GetPossibleDelim"
''' <summary>
''' Returns the first candidate found in the string, in argument order; the third is tested only
''' when not empty. If none is found, it still returns the first.
''' </summary>
Public Function GetPossibleDelim$(ByVal sString$, Optional sPossibleDelim1$ = "~", _
Optional ByVal sPossibleDelim2$ = "|", Optional sPossibleDelim3$ = "")
'Proc. created on 09.04.2107
On Error Resume Next
If InStr(sString, sPossibleDelim1) > 0 Then
    GetPossibleDelim = sPossibleDelim1
ElseIf InStr(sString, sPossibleDelim2) > 0 Then
    GetPossibleDelim = sPossibleDelim2
ElseIf sPossibleDelim3 > "" And InStr(sString, sPossibleDelim3) > 0 Then
    GetPossibleDelim = sPossibleDelim3
Else
    GetPossibleDelim = sPossibleDelim1
End If
End Function
#End Region


#Region "GetDelimSemicolonOrSpace"
''' <summary>
''' Blank or whitespace-only input gets the default; any ";" selects ";"; otherwise a single space.
''' </summary>
Public Function GetDelimSemicolonOrSpace$(ByVal sString$, Optional sDefault$ = ";")
Dim i%, ik%
On Error Resume Next
If Trim(sString) = "" Then
    GetDelimSemicolonOrSpace = sDefault
ElseIf InStr(1, sString, ";") > 0 Then
    GetDelimSemicolonOrSpace = ";"
Else
    GetDelimSemicolonOrSpace = " "
End If
i = SubstringCount(GetDelimSemicolonOrSpace, ";", False, Nothing)
ik = SubstringCount(GetDelimSemicolonOrSpace, " ", False, Nothing)
If i > 0 And ik > 0 Then Debug.Assert(True)
End Function
#End Region


#Region "ReplacePattern, RemovePattern"
''' <summary>
''' Repeatedly locates the pattern from just after the previous match, then takes the shortest
''' prefix at that point that is Like sPattern and replaces it. With pattern "[0-9]" on "a1b2" and a
''' match at 2, the prefix "1" is replaced. iRightIndent keeps that many characters of the match
''' before the replacement, and iCount caps the replacements (-1 means no cap).
''' </summary>
Public Function ReplacePattern$(ByVal sString$, ByVal bMatchCase As Boolean, _
ByVal sPattern$, Optional ByVal sReplaceWith$ = "", Optional ByVal iRightIndent% = 0, _
Optional ByVal iCount% = -1)
Dim lPos%, i%, lEndPos%, sNewString$, iCounted%, lLen%

sNewString = sString
lLen = Len(sString)
' The pass count is bounded by the original length, which ends the loop even if matches keep
' occurring.
For i = 1 To lLen
    lPos = GetPatternIn(sNewString, sPattern, bMatchCase, lPos + 1)
    If lPos > 0 Then
        ' If no prefix matches, lEndPos finishes one past the length, and everything from lPos
        ' onward is replaced.
        For lEndPos = 1 To Len(Mid(sNewString, lPos))
            If Left(Mid(sNewString, lPos), lEndPos) Like sPattern Then
                Exit For
            End If
        Next
        sNewString = Left(sNewString, lPos - 1 + iRightIndent) _
        & sReplaceWith & Mid(Mid(sNewString, lPos), lEndPos + 1)
        iCounted = iCounted + 1
        If iCount > -1 Then If iCounted >= iCount Then Exit For
    Else
        Exit For
    End If
Next
ReplacePattern = sNewString
End Function

Public Function RemovePattern$(ByVal sString$, ByVal bMatchCase As Boolean, _
ByVal sPattern$, Optional ByVal sReplaceWith$ = "", Optional ByVal iRightIndent% = 0, _
Optional ByVal iCount% = -1)
' Delegates unchanged; with the empty default replacement, matches are deleted.
RemovePattern = ReplacePattern(sString, bMatchCase, sPattern, sReplaceWith, iRightIndent, iCount)
End Function
#End Region


#Region "RemoveFieldFromEnum"
''' <summary>
''' Removes entries naming sDeletedField from a comma-separated field list: the bare name,
''' "Table.Field" without spaces, "... AS Field", or "Table.Field AS FieldCalc". Square brackets are
''' stripped before comparing and stay stripped in the output. Concatenations lose their " &amp;
''' Field" part and are kept, so "Name &amp; Code AS Full" without Code becomes "Name AS Full".
''' Other entries still containing the word are dropped, and their aliases are removed afterwards
''' too.
''' </summary>
Public Function RemoveFieldFromEnum$(ByVal sFields$, _
ByVal sDelim$, ByVal sDeletedField$)
'proc. created on 05.04.2010
'removes the sField in given sFields_fStr

'version 1.1.2.0 (if sFields Like "* AS *" Then...)

Dim i As Integer, v() As String, s As String, b As Boolean, sAs As String, i2 As Integer, bCommasReplaced As Boolean
Dim sNewEnum$, sParsedField$

sNewEnum = ""
sAs = ""
If sFields Like "* AS *" Then
    ' Commas inside such expressions would break the Split below, so they become ";" and are
    ' restored at output.
    If sFields Like "*,*" Then
        'нужно заменить запятые на ; чтобы правильно конвертировать св-во txtSelect в массив
        sFields = ReplaceAllSubstrsInBrackets(sFields, ",", ";", True, "(", " AS ")
        bCommasReplaced = True
    End If
End If

v = Split(sFields, ",")
For i = 0 To UBound(v)
    s = RemoveSubstrs(Trim(v(i)), True, "[", "]")
    If s = sDeletedField Then
        b = False
    ElseIf s Like "*." & sDeletedField And Not Contains(s, " ", False, 0) Then
        b = False
    ElseIf s Like "* AS " & sDeletedField Then
        b = False
     'or "Sum(YTableName.Field1 AS CalcField1)"
    ElseIf s Like "*." & sDeletedField & " AS " & sDeletedField & "Calc" Then
        b = False
        
    ElseIf ContainsWholeWord(s, sDeletedField, False) Then
        i2 = 0
        Do 'while any sDeletedFields present
            ' Cuts the deleted field out of a concatenation and keeps the entry; repeats while the
            ' word remains.
            If s Like "* & " & sDeletedField & " *" Then 'YTableName.FieldA & FieldB AS FieldC
                s = Replace(s, " & " & sDeletedField & " ", " ")
                b = True
                If Not ContainsWholeWord(s, sDeletedField, False) Then Exit Do
            ElseIf s Like "* " & sDeletedField & " & *" Then
                
                s = Replace(s, " " & sDeletedField & " & ", " ")
                b = True
                If Not ContainsWholeWord(s, sDeletedField, False) Then Exit Do
            Else 'not found
                b = False
                Exit Do
            End If
            ' Hard cap of 1000 passes keeps the loop finite.
            i2 = i2 + 1: If i2 > 999 Then Exit Do
        Loop
        If Not b Then
            If UCase(s) Like "* AS *" Then
                ' The alias of a dropped expression is collected so fields referring to it can be
                ' removed next.
                sAs = sAs & IIf(sAs > "", ", ", "") & AfterSubstr(s, " AS ", False, 1, False, False, 1, 0)
            End If
        End If
    Else '+2.0.0.6: else...
        b = True
    End If
    If b Then
        If bCommasReplaced And s Like "*;*" Then s = Replace(s, ";", ",")
        sNewEnum = sNewEnum & IIf(sNewEnum > "", ", ", "") & s
    Else
        If s Like "*.*" And Not ContainsAny(s, False, "(", ")", "select") Then
            sParsedField = AfterSubstrRev(BeforeSubstr(s, ".", False, 1, True, True, False, 0), " ", False, True, False, -1, 0)
        End If
    End If
Next i
'change 04.05.2010:
If sAs > "" Then
    ' Aliases were joined with ", "; splitting on "," and trimming recovers each name.
    v = Split(sAs, ",")
    For i = 0 To UBound(v)
        s = RemoveSubstrs(Trim(v(i)), True, "[", "]")
        ' Each recursive call removes one alias from the already reduced list.
        sNewEnum = RemoveFieldFromEnum(sNewEnum, ", ", s)
    Next i
End If

RemoveFieldFromEnum = sNewEnum
End Function
#End Region


#Region "RepeatSubstr"
''' <summary>
''' A count of 0 or less gives an empty string; "ab" with 3 gives "ababab".
''' </summary>
Public Function RepeatSubstr$(ByVal sSubstr As String, ByVal iTimes%)
Dim i%
On Error Resume Next
RepeatSubstr = ""
For i = 1 To iTimes
    RepeatSubstr = RepeatSubstr & sSubstr
Next i
End Function
#End Region


#Region "ContainsOnlyCharsNumbersOrUnderscore"
''' <summary>
''' Accepts Latin letters, digits, underscore and the Cyrillic range А-я; an empty string returns
''' True because the loop never runs.
''' </summary>
Public Function ContainsOnlyCharsNumbersOrUnderscore(ByVal sString$) As Boolean
Dim i%, sChar$
For i = 1 To Len(sString)
    sChar = Mid(sString, i, 1)
    If sChar Like "[A-Za-zА-я0-9_]" Then
    Else
        ContainsOnlyCharsNumbersOrUnderscore = False
        Exit Function
    End If
Next i
ContainsOnlyCharsNumbersOrUnderscore = True
End Function
#End Region


#Region "IsInQuotesOrInApostrophes"
''' <summary>
''' True when the first and last characters are both "'" or both a double quote. A single quote
''' character alone counts, since it is both first and last.
''' </summary>
Public Function IsInQuotesOrInApostrophes(ByVal sString$, _
Optional bNoInnerQuotes As Boolean = False) As Boolean
On Error Resume Next
Dim sLeftChar$, sRightChar$
sLeftChar = Left(sString, 1)
sRightChar = Right(sString, 1)
If sLeftChar = "'" And sRightChar = "'" Then
    IsInQuotesOrInApostrophes = True
ElseIf sLeftChar = Chr(34) And sRightChar = Chr(34) Then
    IsInQuotesOrInApostrophes = True
End If

If IsInQuotesOrInApostrophes = True Then
    ' Requires exactly two occurrences of that quote character, so "'a'b'" (three) gives False,
    ' and so does a lone quote character.
    If bNoInnerQuotes = True Then
        Dim iSubstringCount%
        iSubstringCount = SubstringCount(sString, sLeftChar, False, Nothing)
        If iSubstringCount <> 2 Then
            IsInQuotesOrInApostrophes = False
        End If
    End If
End If
End Function
#End Region


End Module
