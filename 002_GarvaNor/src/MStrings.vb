' Gives string helpers for single characters, character classes, position searches and prefix,
' suffix and substring tests. IsEngChar, IsRusChar and IsNumChar test a character code, IsChar
' combines them, and the scanning functions walk the string one 1-based position at a time with
' Mid, using these tests to find cut points or indexes. Position results are 1-based, and 0 means
' no position was found. The module keeps no state. Functions with On Error Resume Next fall back
' to their default result ("" , 0 or False) when a statement fails.
Partial Public Module MStrings


    ''' <summary>***** 1st level functions: one char (as input or output) *****</summary>
    Public Function FirstChar(ByVal sString As String) As String
        On Error Resume Next
        FirstChar = Left(sString, 1)
    End Function
    Public Function LastChar(ByVal sString As String) As String
        On Error Resume Next
        LastChar = Right(sString, 1)
    End Function
    Public Function LeftChar(ByVal sString As String) As String
        LeftChar = FirstChar(sString)
    End Function
    Public Function RightChar(ByVal sString As String) As String
        RightChar = LastChar(sString)
    End Function
    Public Function RemoveFirstAndEndOneChar(ByVal sString As String) As String
        ' Strings shorter than two characters come back unchanged; "(x)" gives "x" and "ab" gives
        ' "".
        On Error Resume Next
        If Len(sString) < 2 Then
            RemoveFirstAndEndOneChar = sString
        Else
            RemoveFirstAndEndOneChar = Mid(sString, 2, Len(sString) - 2)
        End If
    End Function

    ''' <summary>***** 2nd level functions: all from one symbol in input to all in input except the one symbol (as input or output) *****</summary>
    Public Function BeforeNumber(ByVal sString As String) As String
        ' When GetPatternIn reports a position above 0, only the text to its left is kept;
        ' otherwise the whole string is returned.
        Dim l As Integer = GetPatternIn(sString, "#", False, 1)

        If l > 0 Then
            BeforeNumber = Left(sString, l - 1)
        Else
            BeforeNumber = sString
        End If

    End Function
    ''' <summary>
    ''' Returns the text before the first letter or digit (IsChar with its default digit flag) and
    ''' puts that position in lCharIn_out, which stays 0 when none is found.
    ''' </summary>
    Public Function BeforeChar(ByVal sString As String, Optional ByVal bReturnStringIfNotFound As Boolean = False, Optional ByRef lCharIn_out As Integer = 0) As String
        On Error Resume Next
        lCharIn_out = 0
        Dim i As Integer
        Dim sChar As String
        BeforeChar = ""
        For i = 1 To Len(sString)
            sChar = Mid(sString, i, 1)
            If IsChar(sChar) Then
                BeforeChar = Left(sString, i - 1)
                lCharIn_out = i
                Exit For
            End If
        Next
        ' The test is on an empty result, not on lCharIn_out, so a match at position 1 also gives
        ' the whole string when the flag is set.
        If BeforeChar = "" And bReturnStringIfNotFound Then BeforeChar = sString
    End Function
    ''' <summary>
    ''' Scans past letters, digits, underscore and the up to four exception characters. It stops at
    ''' the first other character, returns the text before it and reports its position. For example,
    ''' "abc_1 x" gives "abc_1" with lNonCharIn_out = 6.
    ''' </summary>
    Public Function BeforeNonChar(ByVal sString As String, Optional ByVal sException1 As String = "", Optional ByVal sException2 As String = "", Optional ByVal sException3 As String = "", Optional ByVal sException4 As String = "", Optional ByRef lNonCharIn_out As Integer = 0) As String
        On Error Resume Next

        lNonCharIn_out = 0
        Dim i As Integer
        Dim sChar As String
        BeforeNonChar = ""
        For i = 1 To Len(sString)
            sChar = Mid(sString, i, 1)
            If IsChar(sChar, True, "_") Then Debug.Assert(True) : GoTo CONTINUE_
            ' Unused exceptions default to "" and never equal a one-character sChar, so they add
            ' nothing.
            If sChar = sException1 Or sChar = sException2 Or sChar = sException3 Or sChar = sException4 Then Debug.Assert(True) : GoTo CONTINUE_
            BeforeNonChar = Left(sString, i - 1)
            lNonCharIn_out = i
            Exit For
CONTINUE_:
        Next
        ' A stop at position 1 and a scan with no stop both yield "" here, and both return the
        ' whole string; lNonCharIn_out tells them apart (1 or 0).
        If BeforeNonChar = "" Then BeforeNonChar = sString
    End Function
    ''' <summary>
    ''' Same scan as BeforeNonChar, except any character IsNumeric accepts is also passed over
    ''' before the exceptions are checked.
    ''' </summary>
    Public Function BeforeNonCharOrNumber(ByVal sString As String, Optional ByVal sException1 As String = "", Optional ByVal sException2 As String = "", Optional ByVal sException3 As String = "", Optional ByVal sException4 As String = "", Optional ByRef lNonCharIn_out As Integer = 0) As String
        On Error Resume Next

        lNonCharIn_out = 0
        Dim i As Integer
        Dim sChar As String
        BeforeNonCharOrNumber = ""
        For i = 1 To Len(sString)
            sChar = Mid(sString, i, 1)
            If IsChar(sChar, True, "_") Then Debug.Assert(True) : GoTo CONTINUE_
            If IsNumeric(sChar) Then Debug.Assert(True) : GoTo CONTINUE_
            If sChar = sException1 Or sChar = sException2 Or sChar = sException3 Or sChar = sException4 Then Debug.Assert(True) : GoTo CONTINUE_
            BeforeNonCharOrNumber = Left(sString, i - 1)
            lNonCharIn_out = i
            Exit For
CONTINUE_:
        Next
        If BeforeNonCharOrNumber = "" Then BeforeNonCharOrNumber = sString
    End Function

    ''' <summary>***** 3rd level functions: check for char/nan/etc (return boolean) *****</summary>
    Public Function IsEngWord(ByVal sWord As String, Optional ByVal bConsiderDashAsPartOfWord As Boolean = False, Optional ByVal bConsiderNonStartNumbers As Boolean = True) As Boolean
        On Error Resume Next

        ' An empty word is not a word: the function exits with False.
        If sWord = "" Then Exit Function

        Dim bResult As Boolean = False
        Dim i As Integer
        Dim sChar As String
        ' Every character must be an English letter, a dash when allowed, or a digit past the
        ' first position when allowed. With the defaults, "a1" passes and "1a" fails.
        For i = 1 To Len(sWord)
            sChar = Mid(sWord, i, 1)
            If IsEngChar(sChar) Then
            ElseIf sChar = "-" And bConsiderDashAsPartOfWord Then
            ElseIf IsNumChar(sChar) And bConsiderNonStartNumbers And i > 1 Then
            Else
                Exit Function
            End If
        Next
        IsEngWord = True
    End Function
    Public Function IsEngChar(ByVal sChar As String) As Boolean
        Dim lAsc As Integer


        If sChar = "" Then Exit Function
        ' Asc reads only the first character, so longer strings are judged by it alone.
        lAsc = Asc(sChar)

        ' And binds tighter than Or, so this accepts the ranges 65–90 and 97–122 (A–Z and a–z).
        If lAsc >= 65 And lAsc <= 90 Or lAsc >= 97 And lAsc <= 122 Then IsEngChar = True Else Exit Function
    End Function

    Public Function IsRusChar(ByVal sChar As String, Optional ByVal bConsiderNumChar As Boolean = False, Optional ByVal sException1 As String = "", Optional ByVal sException2 As String = "") As Boolean
        Dim lAsc As Integer


        If sChar = "" Then Exit Function
        lAsc = Asc(sChar)

        ' Accepts codes 192 and above or exactly 168 or 184. Digits count only when
        ' bConsiderNumChar is set. Each exception counts only when it is non-empty and equals
        ' sChar.
        If lAsc >= 192 Or lAsc = 168 Or lAsc = 184 Or bConsiderNumChar And IsNumChar(sChar) Or sException1 > "" And sChar = sException1 Or sException2 > "" And sChar = sException2 Then IsRusChar = True Else Exit Function
    End Function
    Public Function IsNumChar(ByVal sChar As String) As Boolean
        Dim lAsc As Integer


        If sChar = "" Then Exit Function
        lAsc = Asc(sChar)

        ' Accepts codes 48–57, the digits 0–9.
        If lAsc >= 48 And lAsc <= 57 Then IsNumChar = True Else Exit Function
    End Function
    Public Function IsPunctMarkChar(ByVal sChar As String, Optional ByVal sException1 As String = "", Optional ByVal sException2 As String = "") As Boolean


        If sChar = "" Then Exit Function

        Select Case sChar
            ' These ten characters are always punctuation. Other characters count only when they
            ' match a non-empty exception.
            Case "!", """", ",", ".", "-", ":", ";", "?", "'", "/"
                IsPunctMarkChar = True
            Case Else
                If sException1 > "" And sChar = sException1 Or sException2 > "" And sChar = sException2 Then IsPunctMarkChar = True Else Exit Function
        End Select
    End Function
    Public Function FirstCharIsRusCapital(ByVal sString As String) As Boolean
        ' Uses a Like range; an empty string gives "" for Left, which does not match, so the
        ' result is False.
        FirstCharIsRusCapital = Left(sString, 1) Like ("[А-Я]")
    End Function
    Public Function FirstCharToCapital(ByVal sString As String) As String
        ' Only the first character changes; Mid from 2 keeps the rest as is, and an empty string
        ' stays empty.
        FirstCharToCapital = UCase(Left(sString, 1)) & Mid(sString, 2)
    End Function
    Public Function RusCapitalCount(ByVal sString As String) As Integer
        Dim i As Integer, sChar As String
        For i = 1 To Len(sString)
            sChar = Mid(sString, i, 1)
            ' Counts each character matching the Like range, so "АбВ" gives 2.
            If sChar Like ("[А-Я]") Then RusCapitalCount = RusCapitalCount + 1
        Next
    End Function
    Public Function IsChar(ByVal sChar As String, Optional ByVal bConsiderNumChar As Boolean = True, Optional ByVal sException1 As String = "", Optional ByVal sException2 As String = "", Optional ByVal sException3 As String = "") As Boolean


        If sChar = "" Then Exit Function
        ' IsRusChar is called here with no digit flag or exceptions; digits are governed only by
        ' this function's own bConsiderNumChar, which defaults to True.
        If IsRusChar(sChar) Or IsEngChar(sChar) Or bConsiderNumChar And IsNumChar(sChar) Or sException1 > "" And sChar = sException1 Or sException2 > "" And sChar = sException2 Or sException3 > "" And sChar = sException3 Then IsChar = True Else Exit Function
    End Function
    Public Function IsCharacter(ByVal sChar As String) As Boolean


        If sChar = "" Then Exit Function
        ' Unlike IsChar, this uses one Like class of Latin letters, the Cyrillic range, digits and
        ' underscore.
        IsCharacter = sChar Like ("[A-Za-zА-я0-9_]")
    End Function
    Public Function PatternCharPresent(ByVal sString As String) As Boolean
        ' Looks for Like wildcard characters, ignoring case. Brackets are not counted here, unlike
        ' SpecialCharPresent.
        PatternCharPresent = ContainsAny(sString, False, "*", "!", "?", "#")
    End Function
    Public Function SpecialCharPresent(ByVal sString As String) As Boolean
        SpecialCharPresent = ContainsAny(sString, False, "*", "[", "]", "!", "?", "#")
    End Function
    ''' <summary>
    ''' Returns the first position whose character IsNumeric rejects, or 0 when every character
    ''' passes.
    ''' </summary>
    Public Function FirstNanIndex(ByVal sString As String, ByVal bExcludeCommaAndDot As Boolean) As Integer
        Dim i As Integer, sChar As String

        For i = 1 To Len(sString)
            sChar = Mid(sString, i, 1)
            If IsNumeric(sChar) Then GoTo CONTINUE_
            ' A comma or dot followed by a digit counts as part of a number. "12.5kg" gives 5 with
            ' the flag and 3 without.
            If bExcludeCommaAndDot And (sChar = "," Or sChar = ".") Then
                If IsNumeric(Mid(sString, i + 1, 1)) Then GoTo CONTINUE_
            End If
            FirstNanIndex = i
            Exit Function
CONTINUE_:
        Next
    End Function
    ''' <summary>
    ''' Mirror of FirstNanIndex scanning from the end, where a comma or dot counts as numeric only
    ''' when a digit precedes it. With the flag, "kg12,5" gives 2.
    ''' </summary>
    Public Function FirstNanIndexRev(ByVal sString As String, ByVal bExcludeCommaAndDot As Boolean) As Integer
        Dim i As Integer, sChar As String

        For i = Len(sString) To 1 Step -1
            sChar = Mid(sString, i, 1)
            If IsNumeric(sChar) Then GoTo CONTINUE_
            If bExcludeCommaAndDot And (sChar = "," Or sChar = ".") Then
                ' A comma or dot at position 1 has nothing before it, so it is the result.
                If i = 1 Then FirstNanIndexRev = i : Exit Function
                If Not IsNumeric(Mid(sString, i - 1, 1)) Then FirstNanIndexRev = i : Exit Function
                GoTo CONTINUE_
            End If
            FirstNanIndexRev = i
            Exit Function
CONTINUE_:
        Next
    End Function
    Public Function FirstNumIndex(ByVal sString As String) As Integer
        Dim i As Integer, sChar As String

        For i = 1 To Len(sString)
            sChar = Mid(sString, i, 1)
            ' Returns the first position IsNumeric accepts, or 0 if there is none;
            ' FirstNumIndexRev returns the last such position.
            If IsNumeric(sChar) Then FirstNumIndex = i : Exit Function
        Next
    End Function
    Public Function FirstNumIndexRev(ByVal sString As String) As Integer
        Dim i As Integer, sChar As String

        For i = Len(sString) To 1 Step -1
            sChar = Mid(sString, i, 1)
            If IsNumeric(sChar) Then FirstNumIndexRev = i : Exit Function
        Next
    End Function
    ''' <summary>
    ''' Digits are excluded by default here, while IsChar counts them by default.
    ''' </summary>
    Public Function FirstCharIndex(ByVal sString As String, Optional ByVal bConsiderNumChar As Boolean = False, Optional ByVal sException1 As String = "", Optional ByVal sException2 As String = "") As Integer
        Dim i As Integer, sChar As String

        For i = 1 To Len(sString)
            sChar = Mid(sString, i, 1)
            If IsChar(sChar, bConsiderNumChar, sException1, sException2) Then FirstCharIndex = i : Exit Function
        Next
    End Function
    Public Function FirstNacIndex(ByVal sString As String, Optional ByVal lStart As Integer = 1) As Integer
        Dim i As Integer, sChar As String

        ' lStart must be 1 or more, because Mid rejects a start below 1. The result is the first
        ' position from lStart that is not a Russian character per IsRusChar's defaults, or 0.
        For i = lStart To Len(sString)
            sChar = Mid(sString, i, 1)
            If Not IsRusChar(sChar) Then FirstNacIndex = i : Exit Function
        Next
    End Function
    Public Function FirstNacIndexRev(ByVal sString As String, Optional ByVal bConsiderNumChar As Boolean = False, Optional ByVal sException1 As String = "", Optional ByVal sException2 As String = "") As Integer
        Dim i As Integer, sChar As String

        ' Returns the last position failing IsRusChar with the given digit flag and exceptions, or
        ' 0 when every character passes.
        For i = Len(sString) To 1 Step -1
            sChar = Mid(sString, i, 1)
            If Not IsRusChar(sChar, bConsiderNumChar, sException1, sException2) Then FirstNacIndexRev = i : Exit Function
        Next
    End Function
    Public Function GetCharIndexByPatternRev(ByVal sString As String, ByVal sPattern As String, Optional ByVal bMatchCase As Boolean = False) As Integer
        Dim i As Integer, sChar As String

        ' When no character matches, the loop runs out with i = 0, which is returned as not found.
        For i = Len(sString) To 1 Step -1
            sChar = Mid(sString, i, 1)
            If sChar Like sPattern Then Exit For
            ' Without bMatchCase, both the character and the pattern are uppercased before a
            ' second Like test.
            If Not bMatchCase And UCase(sChar) Like UCase(sPattern) Then Exit For
        Next
        GetCharIndexByPatternRev = i
    End Function

    Public Function StartsWith(ByVal sString As String, ByVal sSubstr As String, Optional ByVal bMatchCase As Boolean = False) As Boolean
        If bMatchCase Then
            ' Compares the prefix of sSubstr's length; an empty sSubstr always matches, because
            ' Left(s, 0) is "".
            If Left(sString, Len(sSubstr)) = sSubstr Then StartsWith = True : Exit Function
        Else
            If UCase(Left(sString, Len(sSubstr))) = UCase(sSubstr) Then StartsWith = True : Exit Function
        End If
    End Function
    Public Function StartsWithAny(ByVal sString As String, ParamArray a_sSubstrs() As String) As Boolean
        Dim i As Integer

        ' An empty sString never matches, even an empty candidate; with no candidates UBound is -1
        ' and the loop is skipped.
        If sString = "" Then Exit Function
        For i = 0 To UBound(a_sSubstrs)
            ' The comparison always ignores case through UCase.
            If UCase(Left(sString, Len(a_sSubstrs(i)))) = UCase(a_sSubstrs(i)) Then StartsWithAny = True : Exit Function
        Next
    End Function
    Public Function EndsWith(ByVal sString As String, ByVal sSubstr As String, Optional ByVal bMatchCase As Boolean = False) As Boolean
        If bMatchCase Then
            ' Same length-based comparison as StartsWith, so an empty sSubstr always matches.
            If Right(sString, Len(sSubstr)) = sSubstr Then EndsWith = True : Exit Function
        Else
            If UCase(Right(sString, Len(sSubstr))) = UCase(sSubstr) Then EndsWith = True : Exit Function
        End If
    End Function
    Public Function EndsWithAny(ByVal sString As String, ParamArray a_sSubstrs() As String) As Boolean
        Dim i As Integer

        ' Always case-insensitive. Unlike StartsWithAny, an empty sString is not rejected first.
        For i = 0 To UBound(a_sSubstrs)
            If UCase(Right(sString, Len(a_sSubstrs(i)))) = UCase(a_sSubstrs(i)) Then EndsWithAny = True : Exit Function
        Next
    End Function
    Public Function StartsWithAndEndsWith(ByVal sString As String, ByVal sStartsWith As String, ByVal sEndsWith As String, Optional ByVal bMatchCase As Boolean = False) As Boolean
        ' Both tests use the same case mode and must pass.
        StartsWithAndEndsWith = StartsWith(sString, sStartsWith, bMatchCase) And EndsWith(sString, sEndsWith, bMatchCase)
    End Function
    Public Function StartsOrEndsWithAny(ByVal sString As String, ByVal bMatchCase As Boolean, ParamArray a_sSubstrs() As String) As Boolean
        Dim i As Integer
        ' Each candidate is tried as both prefix and suffix; the first hit returns True.
        For i = 0 To UBound(a_sSubstrs)
            If bMatchCase Then
                If Left(sString, Len(a_sSubstrs(i))) = a_sSubstrs(i) Or Right(sString, Len(a_sSubstrs(i))) = a_sSubstrs(i) Then StartsOrEndsWithAny = True : Exit Function
            Else
                If UCase(Left(sString, Len(a_sSubstrs(i)))) = UCase(a_sSubstrs(i)) Or UCase(Right(sString, Len(a_sSubstrs(i)))) = UCase(a_sSubstrs(i)) Then StartsOrEndsWithAny = True : Exit Function
            End If
        Next
    End Function
    Public Function Contains(ByVal sString As String, ByVal sSubstr As String, Optional ByVal bMatchCase As Boolean = False, Optional ByRef lIn_out As Integer = 0) As Boolean
        On Error Resume Next
        lIn_out = InStr(1, sString, sSubstr, Math.Abs(-(Not bMatchCase))) 'bMatchCase = True gives 0 (vbBinaryCompare, case sensitive); bMatchCase = False gives 1 (vbTextCompare, case insensitive). Math.Abs(-True) = 1; Math.Abs(-False) = 0.
        If lIn_out > 0 Then Contains = True
    End Function
    ''' <summary>
    ''' Searches the copy that MSql.ReplaceContentInDblQuotesWithChars returns rather than sString.
    ''' The found position in lIn_out refers to that copy.
    ''' </summary>
    Public Function ContainsPure(ByVal sString As String, ByVal sSubstr As String, Optional ByVal bMatchCase As Boolean = False, Optional ByRef lIn_out As Integer = 0) As Boolean
        On Error Resume Next


        Dim sStringPure As String

        sStringPure = sString

        sStringPure = MSql.ReplaceContentInDblQuotesWithChars(sStringPure, True, " ", False)

        lIn_out = InStr(1, sStringPure, sSubstr, Math.Abs(-(Not bMatchCase))) 'bMatchCase = True gives 0 (vbBinaryCompare, case sensitive); bMatchCase = False gives 1 (vbTextCompare, case insensitive). Math.Abs(-True) = 1; Math.Abs(-False) = 0.
        If lIn_out > 0 Then ContainsPure = True
    End Function
    Public Function ContainsComma(ByVal sString As String, Optional ByRef lCommaIn_out As Integer = 0) As Boolean
        ' Always case-insensitive; the comma position, or 0, is passed back through lCommaIn_out.
        ContainsComma = Contains(sString, ",", False, lCommaIn_out)
    End Function
    Public Function ContainsAny(ByVal sString As String, ByVal bMatchCase As Boolean, ParamArray a_sSubstrs() As String) As Boolean
        Dim i As Integer
        For i = 0 To UBound(a_sSubstrs)
            ' IIf returns Object, so CInt turns the chosen CompareMethod into InStr's numeric
            ' compare argument (Binary 0, Text 1).
            If InStr(1, sString, a_sSubstrs(i), CInt(IIf(bMatchCase, CompareMethod.Binary, CompareMethod.Text))) > 0 Then ContainsAny = True : Exit Function
        Next
    End Function
    ''' <summary>From the string sLine, split the sDelim-delimited substrings, then evaluate whether the string sString contains any substring of the split substrings, i.e. if contains any word from the line. Use for filtering categories of synonym buildings</summary>
    Public Function ContainsAnySubstrByLine(ByVal sString As String, ByVal bMatchCase As Boolean, ByVal sLine As String, Optional ByVal sDelim As String = ";") As Boolean
        ' Each piece of sLine is searched for in sString. An empty piece, such as one from a
        ' trailing delimiter, is found at position 1 in any non-empty sString.
        Dim a_sSubstrs() As String = Strings.Split(sLine, sDelim)
        Dim i As Integer
        For i = 0 To UBound(a_sSubstrs)
            If InStr(1, sString, a_sSubstrs(i), CInt(IIf(bMatchCase, CompareMethod.Binary, CompareMethod.Text))) > 0 Then ContainsAnySubstrByLine = True : Exit Function
        Next
    End Function
    Public Function ContainsAll(ByVal sString As String, ParamArray a_sSubstrs() As String) As Boolean
        Dim i As Integer
        For i = 0 To UBound(a_sSubstrs)
            ' Always a text (case-insensitive) comparison; with no substrings given, the result is
            ' True.
            If InStr(1, sString, a_sSubstrs(i), vbTextCompare) = 0 Then Exit Function
        Next
        ContainsAll = True
    End Function
    Public Function ContainsRusChar(ByVal sString As String) As Boolean
        Dim i As Integer, sChar As String

        For i = 1 To Len(sString)
            sChar = Mid(sString, i, 1)
            ' True at the first character IsRusChar accepts with its defaults.
            If IsRusChar(sChar) Then ContainsRusChar = True : Exit Function
        Next
    End Function
    Public Function ContainsOnlyEngCharsAndNumbers(ByVal sString As String) As Boolean
        Dim i As Integer, sChar As String

        ' An empty string skips the loop and gives True.
        For i = 1 To Len(sString)
            sChar = Mid(sString, i, 1)
            If IsEngChar(sChar) Or IsNumChar(sChar) Then
                'OK
            Else
                Exit Function
            End If
        Next

        ContainsOnlyEngCharsAndNumbers = True
    End Function

    ''' <summary>Overloading Equal() based on CVar() function. Should work with NumEqual(Int, Int) too (because of ADO)</summary>
    Public Function MyEqual(ByVal vValue1 As Object, ByVal _
        vValue2 As Object, Optional ByVal bMatchCase As Boolean = False) As Boolean
        ' If the late-bound comparison raises an error, the assignment is skipped and the result
        ' stays False.
        On Error Resume Next
        ' The case-insensitive branch uppercases both values, so "abc" and "ABC" are equal; the
        ' case-sensitive branch compares the values as given.
        If bMatchCase Then ' case sensitive comparison
            ' compare converted values
            MyEqual = (vValue1 = vValue2)
        Else    ' default: case insensitive comparison
            ' compare converted values
            MyEqual = (UCase(vValue1) = UCase(CStr(vValue2)))
        End If
    End Function


End Module
