' Provides stateless string helpers in three groups: single-character tests (English letters,
' digits, punctuation and a group selected by character code), 1-based scans that return a
' position or a prefix, and prefix, suffix and containment tests. IsChar combines IsRusChar,
' IsEngChar and IsNumChar, and BeforeChar, BeforeNonChar, BeforeNonCharOrNumber and FirstCharIndex
' build on it. Index scans return 0 when nothing matches. The prefix, suffix and containment tests
' compare case-insensitively by default. Several functions use On Error Resume Next, so a runtime
' error there leaves the result at its default value: an empty string, 0 or False.
Imports VB = Microsoft.VisualBasic


Partial Public Module MStrings

  Function FirstChar(ByVal sString As String) As String
    On Error Resume Next
    ' Left returns the whole string when it is shorter than one character, so an empty input gives
    ' "".
    FirstChar = Left(sString, 1)
  End Function

  Function LastChar(ByVal sString As String) As String
    On Error Resume Next
    LastChar = Right(sString, 1)
  End Function

  Function LeftChar(ByVal sString As String) As String
    ' Delegates to FirstChar, so both names behave the same and changes belong in FirstChar.
    LeftChar = FirstChar(sString)
  End Function

  Function RightChar(ByVal sString As String) As String
    RightChar = LastChar(sString)
  End Function

  Function RemoveFirstAndEndOneChar(ByVal sString As String) As String
    On Error Resume Next
    ' Strings of length 0 or 1 come back unchanged. A length-2 string such as "()" gives "",
    ' because Mid is asked for 0 characters.
    If Len(sString) < 2 Then RemoveFirstAndEndOneChar = sString : Exit Function
    ' For "(ab)", Len is 4, so Mid takes 2 characters from position 2 and returns "ab".
    RemoveFirstAndEndOneChar = Mid(sString, 2, Len(sString) - 2)
  End Function

  Function BeforeNumber(ByVal sString As String) As String
    Dim lNumIn As Integer

    ' GetPatternIn is asked for "#". A position of 0 or less leaves the input whole; a position of
    ' 4 in "abc1" gives "abc".
    lNumIn = GetPatternIn(sString, "#", False, 1)
    If lNumIn > 0 Then
      BeforeNumber = Left(sString, lNumIn - 1)
    Else
      BeforeNumber = sString
    End If
  End Function

  Function BeforeChar(ByVal sString As String, _
                       Optional ByVal bReturnStringIfNotFound As Boolean = False, _
                       Optional ByRef lCharIn_out As Integer = 0) As String
    On Error Resume Next
    Dim i As Integer
    Dim sChar As String
    Dim sBeforeChar As String = ""

    ' The out position is reset first, so 0 reliably means no letter or digit was found.
    lCharIn_out = 0
    For i = 1 To Len(sString)
      sChar = Mid(sString, i, 1)
      ' With bConsiderNumChar True, digits stop the scan as well as letters. For "  ab" it stops
      ' at 3, returning "  " with lCharIn_out = 3.
      If IsChar(sChar, True) Then
        sBeforeChar = Left(sString, i - 1)
        lCharIn_out = i
        Exit For
      End If
    Next
    ' The test is on an empty prefix, so when the flag is set a match at position 1 also returns
    ' the whole string. lCharIn_out still tells the two cases apart: 1 for a match at position 1,
    ' 0 for no match.
    If sBeforeChar = "" And bReturnStringIfNotFound Then sBeforeChar = sString
    BeforeChar = sBeforeChar
  End Function

  Function BeforeNonChar(ByVal sString As String, _
                         Optional ByVal sException1 As String = "", _
                         Optional ByVal sException2 As String = "", _
                         Optional ByVal sException3 As String = "", _
                         Optional ByVal sException4 As String = "", _
                         Optional ByRef lNonCharIn_out As Integer = 0) As String
    On Error Resume Next
    Dim i As Integer
    Dim sChar As String
    Dim sBeforeChar As String = ""

    lNonCharIn_out = 0
    For i = 1 To Len(sString)
      sChar = Mid(sString, i, 1)
      ' Letters, digits and "_" are skipped, as are any of the four exception characters. Empty
      ' exceptions never match, because Mid always yields exactly one character here.
      If IsChar(sChar, True, "_") Then
        Debug.Assert(True)
      ElseIf sChar = sException1 Or sChar = sException2 Or sChar = sException3 Or sChar = sException4 Then
        Debug.Assert(True)
      Else
        ' For "abc def" the space at 4 stops the scan, giving "abc" and lNonCharIn_out = 4.
        sBeforeChar = Left(sString, i - 1)
        lNonCharIn_out = i
        Exit For
      End If
    Next
    ' Both "no stopping character" and "stopping character at position 1" produce an empty prefix,
    ' so both return the whole string. Only lNonCharIn_out (0 versus 1) distinguishes them.
    If sBeforeChar = "" Then sBeforeChar = sString
    BeforeNonChar = sBeforeChar
  End Function

  Function BeforeNonCharOrNumber(ByVal sString As String, _
                                 Optional ByVal sException1 As String = "", _
                                 Optional ByVal sException2 As String = "", _
                                 Optional ByVal sException3 As String = "", _
                                 Optional ByVal sException4 As String = "", _
                                 Optional ByRef lNonCharIn_out As Integer = 0) As String
    On Error Resume Next
    Dim i As Integer
    Dim sChar As String
    Dim sBeforeChar As String = ""

    lNonCharIn_out = 0
    For i = 1 To Len(sString)
      sChar = Mid(sString, i, 1)
      If IsChar(sChar, True, "_") Then
        Debug.Assert(True)
      ElseIf IsNumeric(sChar) Then
        Debug.Assert(True)
      ElseIf sChar = sException1 Or sChar = sException2 Or sChar = sException3 Or sChar = sException4 Then
        Debug.Assert(True)
      Else
        sBeforeChar = Left(sString, i - 1)
        lNonCharIn_out = i
        Exit For
      End If
    Next
    If sBeforeChar = "" Then sBeforeChar = sString
    BeforeNonCharOrNumber = sBeforeChar
  End Function

  '-----------------------------------------------------------------------------------------
  'NOTE: Examples: 1) IsEngWord("Cc-cc", True) - True; 2) IsEngWord("cc-cc") - False
  '-----------------------------------------------------------------------------------------
  Function IsEngWord(ByVal sWord As String, _
                     Optional ByVal bConsiderDashAsPartOfWord As Boolean = False, _
                     Optional ByVal bConsiderNonStartNumbers As Boolean = True) As Boolean
    On Error Resume Next
    Dim sChar As String
    Dim i As Integer

    ' An empty word is rejected before the loop, which would otherwise accept it.
    If sWord = "" Then IsEngWord = False : Exit Function

    ' The result is preset to False so that the early Exit Function in the "other" branch returns
    ' False.
    IsEngWord = False
    For i = 1 To Len(sWord)
      sChar = Mid(sWord, i, 1)
      If IsEngChar(sChar) Then                                          'engl
      ElseIf sChar = "-" And bConsiderDashAsPartOfWord Then             'dash
      ElseIf IsNumChar(sChar) And bConsiderNonStartNumbers And i > 1 Then 'numb
      Else                                                              'other
        Exit Function
      End If
    Next

    IsEngWord = True
  End Function


  Function IsEngChar(ByVal sChar As String) As Boolean
    Dim lAsc As Integer

    If sChar = "" Then IsEngChar = False : Exit Function

    lAsc = Asc(sChar)
    ' Within each range the two bounds are joined by And before the Or, because VB gives And
    ' higher precedence. Only the 52 ASCII letters pass.
    If lAsc >= Asc("A") And lAsc <= Asc("Z") Or _
       lAsc >= Asc("a") And lAsc <= Asc("z") Then
      IsEngChar = True
    Else
      IsEngChar = False
    End If
  End Function

  Function IsRusChar(ByVal sChar As String, _
                     Optional ByVal bConsiderNumChar As Boolean = False, _
                     Optional ByVal sException1 As String = "", _
                     Optional ByVal sException2 As String = "") As Boolean
    Dim lAsc As Integer

    If sChar = "" Then IsRusChar = False : Exit Function

    lAsc = Asc(sChar)
    ' Accepts codes of 192 and above, 168 or 184, plus digits when requested and up to two exact
    ' exception characters. And binds tighter than Or, so each line is its own alternative. VB's
    ' And and Or do not short-circuit, so IsNumChar is evaluated even when the flag is False.
    If lAsc >= 192 Or _
       lAsc = 168 Or lAsc = 184 Or _
       bConsiderNumChar And IsNumChar(sChar) Or _
       sException1 > "" And sChar = sException1 Or _
       sException2 > "" And sChar = sException2 Then
      IsRusChar = True
    Else
      IsRusChar = False
    End If
  End Function

  Function IsNumChar(ByVal sChar As String) As Boolean
    Dim lAsc As Integer

    If sChar = "" Then IsNumChar = False : Exit Function

    lAsc = Asc(sChar)
    If lAsc >= Asc("0") And lAsc <= Asc("9") Then
      IsNumChar = True
    Else
      IsNumChar = False
    End If
  End Function

  Function IsPunctMarkChar(ByVal sChar As String, _
                           Optional ByVal sException1 As String = "", _
                           Optional ByVal sException2 As String = "") As Boolean
    If sChar = "" Then IsPunctMarkChar = False : Exit Function
    ' The ten listed characters are always punctuation. Two optional single characters can be
    ' added per call, and an empty exception never matches.
    Select Case sChar
      Case "!", """", ",", ".", "-", ":", ";", "?", "'", "/"
        IsPunctMarkChar = True
      Case Else
        If sException1 > "" And sChar = sException1 Or _
         sException2 > "" And sChar = sException2 Then
          IsPunctMarkChar = True
        Else
          IsPunctMarkChar = False
        End If
    End Select
  End Function

  Function FirstCharIsRusCapital(ByVal sString As String) As Boolean
    ' Like with the range [А-Я] matches one character between А and Я. Under binary comparison
    ' this excludes lower case and Ё, which lies outside that contiguous range.
    FirstCharIsRusCapital = Left(sString, 1) Like "[А-Я]"
  End Function

  Function FirstCharToCapital(ByVal sString As String) As String
    ' The first character is upper-cased and the rest is kept unchanged: "abc" gives "Abc", and ""
    ' stays "".
    FirstCharToCapital = UCase(Left(sString, 1)) & Mid(sString, 2)
  End Function

  Function RusCapitalCount(ByVal sString As String) As Integer
    Dim i As Integer
    Dim sChar As String
    Dim lResult As Integer

    For i = 1 To Len(sString)
      sChar = Mid(sString, i, 1)
      ' Uses the same [А-Я] range as FirstCharIsRusCapital, so Ё is not counted under binary
      ' comparison.
      If sChar Like "[А-Я]" Then
        lResult += 1
      End If
    Next
    RusCapitalCount = lResult
  End Function

  Function IsChar(ByVal sChar As String, _
                  Optional ByVal bConsiderNumChar As Boolean = True, _
                  Optional ByVal sException1 As String = "", _
                  Optional ByVal sException2 As String = "", _
                  Optional ByVal sException3 As String = "") As Boolean
    If sChar = "" Then IsChar = False : Exit Function
    ' IsRusChar is called without its own digit flag, so digits count only through
    ' bConsiderNumChar here. Letters from both groups always count. Up to three exception
    ' characters widen the set.
    If IsRusChar(sChar) Or IsEngChar(sChar) Or _
       bConsiderNumChar And IsNumChar(sChar) Or _
       sException1 > "" And sChar = sException1 Or _
       sException2 > "" And sChar = sException2 Or _
       sException3 > "" And sChar = sException3 Then
      IsChar = True
    Else
      IsChar = False
    End If
  End Function

  Function IsCharacter(ByVal sChar As String) As Boolean
    If sChar = "" Then IsCharacter = False : Exit Function
    ' The pattern А-я spans upper- and lower-case Cyrillic in one range, excluding ё and Ё. Digits
    ' and "_" are included.
    IsCharacter = sChar Like "[A-Za-zА-я0-9_]"
  End Function

  Function PatternCharPresent(ByVal sString As String) As Boolean
    ' Looks for characters that have meaning in a Like pattern. SpecialCharPresent also checks the
    ' bracket characters used for ranges.
    PatternCharPresent = ContainsAny(sString, False, "*", "!", "?", "#")
  End Function

  Function SpecialCharPresent(ByVal sString As String) As Boolean
    SpecialCharPresent = ContainsAny(sString, False, "*", "[", "]", "!", "?", "#")
  End Function

  Function FirstNanIndex(ByVal sString As String, _
                         ByVal bExcludeCommaAndDot As Boolean) As Integer
    Dim i As Integer
    Dim sChar As String

    For i = 1 To Len(sString)
      sChar = Mid(sString, i, 1)
      ' Each character is tested alone with IsNumeric, so a run such as "12" is checked one digit
      ' at a time.
      If Not IsNumeric(sChar) Then
        If bExcludeCommaAndDot And (sChar = "," Or sChar = ".") Then
          ' With the exclusion on, a comma or dot counts as numeric only when a digit follows. For
          ' "12.5a" the dot is skipped and the result is 5. For "12." Mid past the end gives "",
          ' which is not numeric, so the result is 3.
          If Not IsNumeric(Mid(sString, i + 1, 1)) Then FirstNanIndex = i : Exit Function
        Else
          FirstNanIndex = i : Exit Function
        End If
      End If
    Next
  End Function

  Function FirstNanIndexRev(ByVal sString As String, _
                            ByVal bExcludeCommaAndDot As Boolean) As Integer
    Dim i As Integer
    Dim sChar As String

    For i = Len(sString) To 1 Step -1
      sChar = Mid(sString, i, 1)
      If Not IsNumeric(sChar) Then
        If bExcludeCommaAndDot And (sChar = "," Or sChar = ".") Then
          ' A separator at position 1 has no previous character to check, so it is returned
          ' directly rather than calling Mid with position 0.
          If i = 1 Then FirstNanIndexRev = i : Exit Function
          ' This mirrors FirstNanIndex but looks at the preceding character. For "a1.5" the dot is
          ' skipped because "1" precedes it, and the result is 1.
          If Not IsNumeric(Mid(sString, i - 1, 1)) Then FirstNanIndexRev = i : Exit Function
        Else
          FirstNanIndexRev = i : Exit Function
        End If
      End If
    Next
  End Function

  Function FirstNumIndex(ByVal sString As String) As Integer
    Dim i As Integer
    Dim sChar As String

    For i = 1 To Len(sString)
      sChar = Mid(sString, i, 1)
      ' The first single character that IsNumeric accepts wins. The result stays 0 when there is
      ' none.
      If IsNumeric(sChar) Then FirstNumIndex = i : Exit Function
    Next
  End Function

  Function FirstNumIndexRev(ByVal sString As String) As Integer
    Dim i As Integer
    Dim sChar As String

    For i = Len(sString) To 1 Step -1
      sChar = Mid(sString, i, 1)
      If IsNumeric(sChar) Then FirstNumIndexRev = i : Exit Function
    Next
  End Function

  Function FirstCharIndex(ByVal sString As String, _
                          Optional ByVal bConsiderNumChar As Boolean = False, _
                          Optional ByVal sException1 As String = "", _
                          Optional ByVal sException2 As String = "") As Integer
    Dim i As Integer
    Dim sChar As String

    For i = 1 To Len(sString)
      sChar = Mid(sString, i, 1)
      ' Digits are off by default here, unlike in IsChar. Pass True to treat digits as hits.
      If IsChar(sChar, bConsiderNumChar, sException1, sException2) Then FirstCharIndex = i : Exit Function
    Next
  End Function

  Function FirstNacIndex(ByVal sString As String, _
                         Optional ByVal lStart As Integer = 1) As Integer
    Dim i As Integer
    Dim sChar As String

    For i = lStart To Len(sString)
      sChar = Mid(sString, i, 1)
      ' Returns the first position from lStart whose character fails IsRusChar, with no digits or
      ' exceptions allowed.
      If Not IsRusChar(sChar) Then FirstNacIndex = i : Exit Function
    Next
  End Function

  Function FirstNacIndexRev(ByVal sString As String, _
                            Optional ByVal bConsiderNumChar As Boolean = False, _
                            Optional ByVal sException1 As String = "", _
                            Optional ByVal sException2 As String = "") As Integer
    Dim i As Integer
    Dim sChar As String

    For i = Len(sString) To 1 Step -1
      sChar = Mid(sString, i, 1)
      If Not (IsRusChar(sChar, bConsiderNumChar, sException1, sException2)) Then FirstNacIndexRev = i : Exit Function
    Next
  End Function

  Function GetCharIndexByPatternRev(ByVal sString As String, _
                                    ByVal sPattern As String, _
                                    Optional ByVal bMatchCase As Boolean = False) As Integer
    Dim i As Integer
    Dim sChar As String

    For i = Len(sString) To 1 Step -1
      sChar = Mid(sString, i, 1)
      ' The first test is case-sensitive. When bMatchCase is False, both sides are then
      ' upper-cased, so "[A-Z]" also finds "b".
      If sChar Like sPattern Then Exit For
      If Not bMatchCase And UCase(sChar) Like UCase(sPattern) Then Exit For
    Next
    ' After a match, i holds that position. Without a match the For loop leaves i at 0, which
    ' becomes the result: "ab1c" with "#" gives 3, "abc" gives 0.
    GetCharIndexByPatternRev = i
  End Function


  Function StartsWith(ByVal sString As String, ByVal sSubstr As String, _
                      Optional ByVal bMatchCase As Boolean = False) As Boolean
    If bMatchCase Then
      ' An empty sSubstr makes Left return "", which equals it, so an empty prefix always matches.
      If Left(sString, Len(sSubstr)) = sSubstr Then StartsWith = True
    Else
      If UCase(Left(sString, Len(sSubstr))) = UCase(sSubstr) Then StartsWith = True
    End If
  End Function

  <Extension()>
  Function StartsWithAny(ByVal sString As String, _
                         ByVal ParamArray a_sSubstrs() As String) As Boolean
    Dim i As Integer

    ' An empty string returns False before the loop, even if one of the prefixes is empty.
    If sString = "" Then StartsWithAny = False : Exit Function
    ' When no prefixes are passed, UBound of the empty ParamArray is -1, so the loop is skipped
    ' and the result is False.
    For i = 0 To UBound(a_sSubstrs)
      If UCase(Left(sString, Len(a_sSubstrs(i)))) = UCase(a_sSubstrs(i)) Then
        StartsWithAny = True
        Exit Function
      End If
    Next
    StartsWithAny = False
  End Function

  Function EndsWith(ByVal sString As String, ByVal sSubstr As String, _
                    Optional ByVal bMatchCase As Boolean = False) As Boolean
    If bMatchCase Then
      If Right(sString, Len(sSubstr)) = sSubstr Then EndsWith = True
    Else
      If UCase(Right(sString, Len(sSubstr))) = UCase(sSubstr) Then EndsWith = True
    End If
  End Function

  Function EndsWithAny(ByVal sString As String, _
                       ByVal ParamArray a_sSubstrs() As String) As Boolean
    Dim i As Integer
    For i = 0 To UBound(a_sSubstrs)
      ' Always case-insensitive. With no suffixes the loop does not run and the function returns
      ' the default False.
      If UCase(Right(sString, Len(a_sSubstrs(i)))) = UCase(a_sSubstrs(i)) Then
        EndsWithAny = True
        Exit Function
      End If
    Next
  End Function

  Function StartsWithAndEndsWith(ByVal sString As String, _
                                 ByVal sStartsWith As String, _
                                 ByVal sEndsWith As String, _
                                 Optional ByVal bMatchCase As Boolean = False) As Boolean
    ' Both tests run, because And does not short-circuit. Each side follows StartsWith and
    ' EndsWith, so an empty argument always passes.
    StartsWithAndEndsWith = StartsWith(sString, sStartsWith, bMatchCase) And _
                            EndsWith(sString, sEndsWith, bMatchCase)
  End Function

  Function StartsOrEndsWithAny(ByVal sString As String, _
                               ByVal bMatchCase As Boolean, _
                               ByVal ParamArray a_sSubstrs() As String) As Boolean
    Dim i As Integer

    For i = 0 To UBound(a_sSubstrs)
      If bMatchCase Then
        ' Each candidate is tried as prefix and then as suffix before the next candidate. The
        ' first hit returns True.
        If Left(sString, Len(a_sSubstrs(i))) = a_sSubstrs(i) Or _
         Right(sString, Len(a_sSubstrs(i))) = a_sSubstrs(i) Then
          StartsOrEndsWithAny = True
          Exit Function
        End If
      Else
        If UCase(Left(sString, Len(a_sSubstrs(i)))) = UCase(a_sSubstrs(i)) Or _
         UCase(Right(sString, Len(a_sSubstrs(i)))) = UCase(a_sSubstrs(i)) Then
          StartsOrEndsWithAny = True
          Exit Function
        End If
      End If
    Next
  End Function

  Function Contains(ByVal sString As String, ByVal sSubstr As String, _
                    Optional ByVal bMatchCase As Boolean = False, _
                    Optional ByRef lIn_out As Integer = 0) As Boolean
    On Error Resume Next
    ' Not False is True, CInt gives -1 and Abs gives 1, which is CompareMethod.Text. Not True
    ' gives 0, which is Binary. lIn_out receives the 1-based position, or 0 when not found.
    lIn_out = InStr(1, sString, sSubstr, Math.Abs(CInt(Not (bMatchCase))))
    Contains = (lIn_out > 0)
  End Function

  'this function does not take into account the chars in dbl quotes, like com ftt. ""
  Function ContainsPure(ByVal sString As String, ByVal sSubstr As String, _
                        Optional ByVal bMatchCase As Boolean = False, _
                        Optional ByRef lIn_out As Integer = 0) As Boolean
    On Error Resume Next
    Dim sStringTmp As String

    sStringTmp = sString
    ' The search runs on the string returned by MSql.ReplaceContentInDblQuotesWithChars, so
    ' lIn_out is a position in that returned string.
    sStringTmp = MSql.ReplaceContentInDblQuotesWithChars(sStringTmp, True, " ", False)
    lIn_out = InStr(1, sStringTmp, sSubstr, Math.Abs(CInt(Not (bMatchCase))))
    ContainsPure = (lIn_out > 0)
  End Function

  Function ContainsComma(ByVal sString As String, _
                         Optional ByRef lCommaIn_out As Integer = 0) As Boolean
    ' The search is case-insensitive, which makes no difference for a comma. lCommaIn_out receives
    ' the comma's position.
    ContainsComma = Contains(sString, ",", False, lCommaIn_out)
  End Function

  <Extension()>
  Function ContainsAny(ByVal sString As String, _
                       ByVal bMatchCase As Boolean, _
                       ByVal ParamArray a_sSubstrs() As String) As Boolean
    Dim i As Integer

    For i = 0 To UBound(a_sSubstrs)
      ' Returns on the first candidate found anywhere in sString. With no candidates the result
      ' stays False.
      If InStr(1, sString, a_sSubstrs(i), IIf(bMatchCase, CompareMethod.Binary, CompareMethod.Text)) > 0 Then
        ContainsAny = True
        Exit Function
      End If
    Next
  End Function

  Function ContainsAnySubstrByLine(ByVal sString As String, _
                                   ByVal bMatchCase As Boolean, _
                                   ByVal sLine As String, _
                                   Optional ByVal sDelim As String = ";") As Boolean
    Dim i As Integer
    Dim a_sSubstrs() As String

    ' Split turns "a;b" into two candidates. An empty piece from a doubled or trailing delimiter
    ' matches any non-empty sString, because InStr returns the start position for an empty search
    ' string.
    a_sSubstrs = Split(sLine, sDelim)
    For i = 0 To UBound(a_sSubstrs)
      If InStr(1, sString, a_sSubstrs(i), IIf(bMatchCase, CompareMethod.Binary, CompareMethod.Text)) > 0 Then
        ContainsAnySubstrByLine = True
        Exit Function
      End If
    Next
  End Function

  Function ContainsAll(ByVal sString As String, _
                       ByVal ParamArray a_sSubstrs() As String) As Boolean
    Dim i As Integer
    For i = 0 To UBound(a_sSubstrs)
      ' Text comparison makes every check case-insensitive. Any absent candidate returns False,
      ' and with no candidates the loop is skipped and the result is True.
      If InStr(1, sString, a_sSubstrs(i), CompareMethod.Text) = 0 Then Exit Function
    Next
    ContainsAll = True
  End Function

  <Extension()>
  Function ContainsRusChar(ByVal sString As String) As Boolean
    Dim sChar As String
    Dim i As Integer

    For i = 1 To Len(sString)
      sChar = Mid(sString, i, 1)
      ' Uses IsRusChar with no digits or exceptions. The first qualifying character returns True.
      If IsRusChar(sChar) Then ContainsRusChar = True : Exit Function
    Next
  End Function

  Function ContainsOnlyEngCharsAndNumbers(ByVal sString As String) As Boolean
    Dim sChar As String
    Dim i As Integer

    For i = 1 To Len(sString)
      sChar = Mid(sString, i, 1)
      ' Any other character exits with the default False. An empty string skips the loop and
      ' returns True.
      If IsEngChar(sChar) Or IsNumChar(sChar) Then Continue For
      Exit Function
    Next
    ContainsOnlyEngCharsAndNumbers = True
  End Function

  Function MyEqual(ByVal vValue1 As Object, ByVal vValue2 As Object, _
                   Optional ByVal bMatchCase As Boolean = False) As Boolean

    On Error Resume Next
    If bMatchCase Then
      ' With bMatchCase the two Object values are compared directly. Otherwise both are passed
      ' through UCase and compared as strings. Any error in either path leaves the result False.
      MyEqual = vValue1 = vValue2
    Else
      MyEqual = (UCase(vValue1) = UCase(vValue2))
    End If
  End Function

  Function EqualsAny(ByVal vValue As Object, ParamArray a_vValues() As String) As Boolean
    Dim i As Integer
    For i = 0 To UBound(a_vValues)
      ' vValue is converted once per candidate with CStr and compared with plain =. A value that
      ' CStr cannot convert raises an error here, because this function has no On Error handler.
      If CStr(vValue) = a_vValues(i) Then EqualsAny = True : Exit Function
    Next
  End Function


End Module
