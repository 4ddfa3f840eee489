' Provides string-slicing helpers that test strings against VB Like patterns and cut a string
' before or after a substring, a pattern, a comma, a colon, a space or a parenthesis.
' Case-insensitive matching is done in one of two ways: InStr/InStrRev with vbTextCompare, or
' upper-casing both sides before Like. Many small wrappers delegate to BeforeSubstr, AfterSubstr
' and BeforeNearestSubstr, and several pattern scanners call LikesAny on each suffix with "*"
' appended. Positions are 1-based, and 0 means not found.
Option Strict Off
Option Explicit On

Imports System.Web
Imports System
Imports System.Data.SqlClient


Partial Public Module MStrings

    '............................................... EqualsAnyEx
    Public Function EqualsAnyEx(vValue As Object, bMatchCase As Boolean, ParamArray a_vValues() As String) As Boolean
        ' Returns False when nothing matches, because the function's default value is never
        ' overwritten. With Option Strict Off, the Object value is compared with each string
        ' through late binding.
        Dim i As Integer

        ' An empty ParamArray has UBound -1, so the loop does not run and the result is False.
        For i = 0 To UBound(a_vValues)
            ' When bMatchCase is False, both sides are lower-cased first. For example, "Abc"
            ' against "ABC" becomes "abc" = "abc", which is True.
            If bMatchCase Then
                If vValue = a_vValues(i) Then
                    EqualsAnyEx = True
                    Exit Function
                End If
            Else
                If LCase(vValue) = LCase(a_vValues(i)) Then
                    EqualsAnyEx = True
                    Exit Function
                End If
            End If
        Next i
    End Function

    '............................................... Likes
    Public Function Likes(ByVal sString As String, _
                          ByVal sPattern As String, _
                          Optional ByVal bMatchCase As Boolean = False) As Boolean

        ' Returns False unless a branch sets True. In the case-insensitive branch, both the string
        ' and the pattern are upper-cased, so letter case cannot change the outcome. Letters
        ' inside bracket lists are upper-cased too: "[a-c]" becomes "[A-C]".
        If bMatchCase Then
            If sString Like sPattern Then
                Likes = True
                Exit Function
            End If
        Else
            If UCase(sString) Like UCase(sPattern) Then
                Likes = True
                Exit Function
            End If
        End If

    End Function

    '............................................... LikesAny
    ' True if sString is Like any of a_sPatterns.
    <Extension()>
    Public Function LikesAny(ByVal sString As String, ByVal bMatchCase As Boolean, _
                             ParamArray a_sPatterns() As String) As Boolean
        Dim i As Integer

        ' Stops at the first matching pattern. An empty pattern list gives False.
        For i = 0 To UBound(a_sPatterns)
            If bMatchCase Then
                If sString Like a_sPatterns(i) Then
                    LikesAny = True
                    Exit Function
                End If
            Else
                If UCase(sString) Like UCase(a_sPatterns(i)) Then
                    LikesAny = True
                    Exit Function
                End If
            End If
        Next i

    End Function

    '............................................... LikesAll
    ' True if sString is Like all of a_sPatterns.
    Public Function LikesAll(ByVal sString As String, ByVal bMatchCase As Boolean, _
                             ParamArray a_sPatterns() As String) As Boolean
        Dim i As Integer

        ' Exits with False at the first pattern that fails. With an empty pattern list the loop is
        ' skipped, and the result is True.
        For i = 0 To UBound(a_sPatterns)
            If bMatchCase Then
                If Not sString Like a_sPatterns(i) Then
                    LikesAll = False
                    Exit Function
                End If
            Else
                If Not UCase(sString) Like UCase(a_sPatterns(i)) Then
                    LikesAll = False
                    Exit Function
                End If
            End If
        Next i

        ' Reached only after every pattern has matched, or when there were no patterns.
        LikesAll = True
    End Function

    '............................................... OneOfStringsLikesAny
    ' Return True if any of sString1 or sString2 is Like any (at least one) of a_sPatterns.
    Public Function OneOfStringsLikesAny(ByVal sString1 As String, ByVal sString2 As String, _
                                         ByVal bMatchCase As Boolean, _
                                         ParamArray a_sPatterns() As String) As Boolean
        Dim i As Integer

        ' Tests sString1 against all patterns before it tests sString2. The result equals
        ' LikesAny(sString1) Or LikesAny(sString2) with the same bMatchCase.
        For i = 0 To UBound(a_sPatterns)
            If bMatchCase Then
                If sString1 Like a_sPatterns(i) Then
                    OneOfStringsLikesAny = True
                    Exit Function
                End If
            Else
                If UCase(sString1) Like UCase(a_sPatterns(i)) Then
                    OneOfStringsLikesAny = True
                    Exit Function
                End If
            End If
        Next i

        For i = 0 To UBound(a_sPatterns)
            If bMatchCase Then
                If sString2 Like a_sPatterns(i) Then
                    OneOfStringsLikesAny = True
                    Exit Function
                End If
            Else
                If UCase(sString2) Like UCase(a_sPatterns(i)) Then
                    OneOfStringsLikesAny = True
                    Exit Function
                End If
            End If
        Next i

    End Function

    '............................................... BeforeSubstr
    <Extension()>
    Public Function BeforeSubstr(ByVal sString As String, _
                                 ByVal sSubstr As String, _
                                 Optional ByVal bMatchCase As Boolean = False, _
                                 Optional ByVal lStart As Integer = 1, _
                                 Optional ByVal bReturnStringIfNotFound As Boolean = True, _
                                 Optional ByVal bTrimResult As Boolean = True, _
                                 Optional ByVal bWithSubstr As Boolean = False, _
                                 Optional ByRef lIn_out As Integer = 0) As String
        Dim sRet As String

        ' Reset first so the caller gets 0 when sSubstr is empty or not found. Otherwise it
        ' receives the 1-based position of the match.
        lIn_out = 0
        sRet = ""

        ' if sSubstr is a particular string - did not compare sString = sSubstr - because trailing spaces
        If sSubstr > "" Then
            ' The search begins at lStart, but Left below still counts from the start of the
            ' string. For example, "a,b,c" with "," and lStart 3 finds position 4 and returns
            ' "a,b".
            lIn_out = InStr(lStart, sString, sSubstr, IIf(bMatchCase, vbBinaryCompare, vbTextCompare))
        End If

        If lIn_out > 0 Then
            If bWithSubstr Then
                ' Keeps the delimiter itself. For example, "key=val" with "=" gives "key=".
                sRet = Left(sString, lIn_out - 1 + Len(sSubstr))
            Else
                sRet = Left(sString, lIn_out - 1)
            End If
        Else
            ' When there is no match, the result is the whole string or "", depending on the flag.
            If bReturnStringIfNotFound Then
                sRet = sString
            End If
        End If

        ' Trimming is applied to the not-found result as well as to a cut result.
        If bTrimResult Then
            sRet = MyTrim(sRet, "")
        End If

        BeforeSubstr = sRet
    End Function

    '............................................... BeforeCR
    Public Function BeforeCR(ByVal sString As String, Optional bDoMyTrim As Boolean = True) As String
        Dim sRet As String

        ' Cuts at whichever of CR or LF occurs first. BeforeNearestSubstr trims its input first,
        ' so for "ab" & vbCrLf & "cd" the result is "ab".
        sRet = BeforeNearestSubstr(sString, True, vbCr, vbLf)

        If bDoMyTrim Then sRet = MyTrim(sRet, "")

        BeforeCR = sRet
    End Function

    '............................................... BeforeTilda
    Public Function BeforeTilda(ByVal sString As String) As String

        ' Case-sensitive search from position 1. With no tilde, the whole string is returned,
        ' trimmed.
        BeforeTilda = BeforeSubstr(sString, "~", True, 1, True, True)
    End Function

    '............................................... BeforeComma
    Function BeforeComma(ByVal sString As String, _
                         Optional ByRef lCommaIn_out As Integer = 0, _
                         Optional ByRef sAfterComma_out As String = "" _
                         ) As String
        Dim sRet As String

        ' Any runtime error below is skipped and execution continues. In that case the outputs
        ' keep the reset values set on the next lines.
        On Error Resume Next
        lCommaIn_out = 0
        sAfterComma_out = ""
        ' lCommaIn_out is passed ByRef, so BeforeSubstr writes the comma's position into it. For
        ' example, "Smith, John" gives "Smith", position 6 and sAfterComma_out "John".
        sRet = BeforeSubstr(sString, ",", False, 1, True, , , lCommaIn_out)
        If lCommaIn_out > 0 Then
            ' Takes everything after the first comma, trimmed, including any later commas: "a,b,c"
            ' gives "b,c".
            sAfterComma_out = Trim$(Mid$(sString, lCommaIn_out + 1))
        End If

        BeforeComma = sRet
    End Function

    '............................................... AfterComma
    Function AfterComma(ByVal sString As String) As String

        ' Uses AfterSubstr's defaults: the text after the first comma, untrimmed, or "" when there
        ' is no comma.
        AfterComma = AfterSubstr(sString, ",")
    End Function

    '............................................... BeforeCommaRev
    ' Return sString before the last comma.
    Function BeforeCommaRev(ByVal sString As String) As String
        Dim sRet As String
        Dim lIn As Integer

        sRet = ""
        ' Returns "" when there is no comma, not the input. For example, "a, b, c" gives "a, b".
        lIn = InStrRev(sString, ",", -1, vbBinaryCompare)   ' -1 means goes till the end of the string; returns 0 if not found.
        If lIn > 0 Then
            sRet = Trim$(Left$(sString, lIn - 1))
        End If

        BeforeCommaRev = sRet
    End Function

    '............................................... AfterCommaRev
    ' Return string after the last comma.
    Function AfterCommaRev(ByVal sString As String) As String
        Dim sRet As String
        Dim lIn As Integer

        sRet = ""
        lIn = InStrRev(sString, ",", -1, vbBinaryCompare)   ' -1 means goes till the end of the string; returns 0 if not found.
        If lIn > 0 Then
            ' Trimmed text after the last comma. For example, "a, b, c" gives "c", and a trailing
            ' comma gives "".
            sRet = Trim$(Mid$(sString, lIn + 1))
        End If

        AfterCommaRev = sRet
    End Function

    '............................................... AfterSpace
    Public Function AfterSpace(ByVal sString As String) As String
        Dim sRet As String
        Dim i As Integer

        sRet = sString
        ' Uses the first space only and does not trim the result. For example, "a  b" gives " b".
        ' With no space, the input comes back unchanged.
        i = InStr(sRet, " ")
        If i > 0 Then
            sRet = Mid(sRet, i + 1)
        End If

        AfterSpace = sRet
    End Function

    '............................................... AfterSpaceOrParenthesis
    Public Function AfterSpaceOrParenthesis(ByVal sString As String, _
                                            Optional ByRef sSpaceOrParenthesis_out As String = "") As String
        Dim sRet As String
        Dim lSpace_L As Integer
        Dim lParenthesis_L As Integer

        ' If neither a space nor "(" is found, the input is returned unchanged, and
        ' sSpaceOrParenthesis_out keeps the caller's value.
        AfterSpaceOrParenthesis = sString
        sRet = sString

        lSpace_L = InStr(sString, " ")
        lParenthesis_L = InStr(sString, "(")

        ' The first two branches pick whichever delimiter comes earlier when both exist. When one
        ' is missing, its position is 0, so those branches fail and the last two handle the single
        ' delimiter. For example, "f(x) y" has "(" at 2 and space at 5, so the "(" branch runs.
        If lSpace_L < lParenthesis_L And lSpace_L > 0 Then
            sRet = Mid(sString, lSpace_L + 1)
            sSpaceOrParenthesis_out = Chr(32)
        ElseIf lParenthesis_L < lSpace_L And lParenthesis_L > 0 Then
            ' Takes the text after "(" and then cuts at the last ")". So "f(x) y" yields "x".
            ' BeforeSubstrRev defaults to returning "" when no ")" follows.
            sRet = Mid(sString, lParenthesis_L + 1)
            sRet = BeforeSubstrRev(sRet, ")")
            sSpaceOrParenthesis_out = Chr(40)
        ElseIf lSpace_L > 0 Then
            sRet = Mid(sString, lSpace_L + 1)
            sSpaceOrParenthesis_out = Chr(32)
        ElseIf lParenthesis_L > 0 Then
            sRet = Mid(sString, lParenthesis_L + 1)
            sRet = BeforeSubstrRev(sRet, ")")
            sSpaceOrParenthesis_out = Chr(40)
        End If

        AfterSpaceOrParenthesis = sRet
    End Function

    '............................................... BeforeParenthesis
    Public Function BeforeParenthesis(ByVal sString As String, _
                                      Optional ByVal sParenthesisChar As String = "(", _
                                      Optional ByRef sInsideParenthesis_out As String = "" _
                                      ) As String
        Dim sRet As String
        Dim lFoundAtIndex As Integer

        On Error Resume Next
        sInsideParenthesis_out = ""

        ' The split uses sParenthesisChar, case-insensitively, and trims the result. The inside
        ' text is then looked up with the fixed "(" and ")" delimiters.
        sRet = BeforeSubstr(sString, sParenthesisChar, False, , True, True, False, lFoundAtIndex)
        sInsideParenthesis_out = GetContentInParenthesis(sString, "(", ")", False)

        BeforeParenthesis = sRet
    End Function

    '............................................... BeforeSpaceOrParenthesis
    ' Return sString before one of the following (which ever comes first): space or open parenthesis.
    Public Function BeforeSpaceOrParenthesis(ByVal sString As String, _
                                             Optional ByRef sSpaceOrParenthesis_out As String = "") As String
        Dim sRet As String
        Dim lSpace_L As Integer
        Dim lParenthesis_L As Integer

        BeforeSpaceOrParenthesis = sString
        sRet = sString

        lSpace_L = InStr(sString, " ")
        lParenthesis_L = InStr(sString, "(")

        ' Same branch order as AfterSpaceOrParenthesis, keeping the left part. For example,
        ' "Func(a b)" has "(" at 5 and space at 7, so it returns "Func" with "(" as the out value.
        If lSpace_L < lParenthesis_L And lSpace_L > 0 Then
            sRet = Left(sString, lSpace_L - 1)
            sSpaceOrParenthesis_out = " "
        ElseIf lParenthesis_L < lSpace_L And lParenthesis_L > 0 Then
            sRet = Left(sString, lParenthesis_L - 1)
            sSpaceOrParenthesis_out = "("
        ElseIf lSpace_L > 0 Then
            sRet = Left(sString, lSpace_L - 1)
            sSpaceOrParenthesis_out = " "
        ElseIf lParenthesis_L > 0 Then
            sRet = Left(sString, lParenthesis_L - 1)
            sSpaceOrParenthesis_out = "("
        End If

        BeforeSpaceOrParenthesis = sRet
    End Function

    '............................................... BeforeSubstrRev
    <Extension()>
    Public Function BeforeSubstrRev(ByVal sString As String, _
                                 ByVal sSubstr As String, _
                                 Optional ByVal bMatchCase As Boolean = False, _
                                 Optional ByVal bReturnStringIfNotFound As Boolean = False) As String
        Dim sRet As String
        Dim lIn As Integer

        ' Debug.Assert is checked only in debug builds. In release builds an empty sSubstr reaches
        ' InStrRev unchecked.
        System.Diagnostics.Debug.Assert(sSubstr > "")

        sRet = ""
        lIn = InStrRev(sString, sSubstr, -1, IIf(bMatchCase, vbBinaryCompare, vbTextCompare))   ' -1 means go till the end of the string; returns 0 if not found.
        If lIn > 0 Then
            ' Cuts before the last occurrence. For example, "a/b/c" with "/" gives "a/b". By
            ' default a missing substring yields "".
            sRet = Left(sString, lIn - 1)
        Else
            If bReturnStringIfNotFound Then
                sRet = sString
            End If
        End If

        BeforeSubstrRev = sRet
    End Function

    '............................................... BeforeSubstrEx
    Public Function BeforeSubstrEx(ByVal sString As String, _
                                 ByVal sSubstr As String, _
                                 Optional ByVal bMatchCase As Boolean = False, _
                                 Optional ByVal iTime As Integer = 1, _
                                 Optional ByVal bReturnStringIfNotFound As Boolean = True, _
                                 Optional ByVal bWithSubstr As Boolean = False) As String
        Dim sRet As String
        Dim i As Integer
        Dim lIn As Integer

        System.Diagnostics.Debug.Assert(sSubstr > "")

        sRet = ""
        ' lIn starts at 0, so the first search begins at 1. Each later search starts one past the
        ' previous match start, so overlapping occurrences count. For example, "a.b.c" with "."
        ' and iTime 2 finds 2, then 4, and gives "a.b".
        For i = 1 To iTime
            lIn = InStr(lIn + 1, sString, sSubstr, IIf(bMatchCase, vbBinaryCompare, vbTextCompare))
            If lIn > 0 Then
                If bWithSubstr Then
                    sRet = Left(sString, lIn - 1 + Len(sSubstr))
                Else
                    sRet = Left(sString, lIn - 1)
                End If
            Else
                ' Fewer than iTime occurrences falls back to the whole string. The next line
                ' blanks it when bReturnStringIfNotFound is False.
                sRet = sString
                Exit For
            End If
        Next
        ' When iTime is 0 or less, the loop is skipped and sRet stays "".
        If lIn = 0 And Not bReturnStringIfNotFound Then sRet = ""

        BeforeSubstrEx = sRet
    End Function

    '............................................... BeforeAnySubstr
    <Extension()>
    Public Function BeforeAnySubstr(ByVal sString As String, _
                                    ByVal bMatchCase As Boolean, _
                                    ParamArray a_sSubstrs() As String) As String
        Dim sRet As String
        Dim i As Integer
        Dim lFoundAt As Integer

        sRet = ""
        ' Substrings are tried in list order, and the first one present wins, whatever its
        ' position. For example, "a;b,c" with "," then ";" gives "a;b".
        For i = 0 To UBound(a_sSubstrs)
            System.Diagnostics.Debug.Assert(a_sSubstrs(i) > "")

            lFoundAt = InStr(1, sString, a_sSubstrs(i), IIf(bMatchCase, vbBinaryCompare, vbTextCompare))
            If lFoundAt > 0 Then
                sRet = Left(sString, lFoundAt - 1)
                Exit For
            End If
        Next i
        ' A match at position 1 also leaves sRet as "", so that case returns the whole string too,
        ' just like no match or an empty list.
        If sRet = "" Then sRet = sString

        BeforeAnySubstr = sRet
    End Function

    '............................................... BeforeNearestSubstr
    ' Return string in sString before the nearest substring in a_sSubstrs occuring in sString.
    <Extension()>
    Public Function BeforeNearestSubstr(ByVal sString As String, _
                                        ByVal bMatchCase As Boolean, _
                                        ParamArray a_sSubstrs() As String) As String
        Dim sRet As String
        Dim i As Integer
        Dim lFoundAt As Integer
        Dim lNearestFoundAt As Integer

        ' Works on the trimmed string, so positions refer to it. Only the left side of the result
        ' is trimmed: "ab ;c" with ";" gives "ab ".
        sRet = Trim$(sString)
        For i = 0 To UBound(a_sSubstrs)
            lFoundAt = InStr(1, sRet, a_sSubstrs(i), IIf(bMatchCase, vbBinaryCompare, vbTextCompare))
            ' A value of 0 in lNearestFoundAt means nothing has been found yet. The smallest
            ' position across all substrings is kept, so "a;b,c" with "," and ";" gives "a".
            If lFoundAt > 0 AndAlso (lFoundAt < lNearestFoundAt Or lNearestFoundAt = 0) Then
                lNearestFoundAt = lFoundAt
            End If
        Next i
        If lNearestFoundAt > 0 Then sRet = Left(sRet, lNearestFoundAt - 1)

        BeforeNearestSubstr = sRet
    End Function

    '............................................... BeforeNearestSubstrExt
    ' Return string in sString before the nearest substring in a_sSubstrs occuring in sString
    ' after lStart.
    Public Function BeforeNearestSubstrExt(ByVal sString As String, _
                                        ByVal bMatchCase As Boolean, _
                                        ByVal lStart As Integer, _
                                        ParamArray a_sSubstrs() As String) As String
        Dim sRet As String
        Dim i As Integer
        Dim lFoundAt As Integer
        Dim lNearestFoundAt As Integer

        sRet = Trim$(sString)
        For i = 0 To UBound(a_sSubstrs)
            ' Every substring is searched from the same start in the trimmed string. Left still
            ' counts from the first character, so text before lStart is kept in the result.
            lFoundAt = InStr(fNoLess(lStart, 1), sRet, a_sSubstrs(i), IIf(bMatchCase, vbBinaryCompare, vbTextCompare))
            If lFoundAt > 0 AndAlso (lFoundAt < lNearestFoundAt Or lNearestFoundAt = 0) Then
                lNearestFoundAt = lFoundAt
            End If
        Next i
        If lNearestFoundAt > 0 Then sRet = Left(sRet, lNearestFoundAt - 1)

        BeforeNearestSubstrExt = sRet
    End Function

    '............................................... BeforePattern
    Public Function BeforePattern(ByVal sString As String, _
                                 ByVal sPattern As String, _
                                 Optional ByVal bMatchCase As Boolean = False, _
                                 Optional ByVal lRightIndent As Integer = 0, _
                                 Optional ByVal lStart As Integer = 1, _
                                 Optional ByVal bReturnStringIfNotFound As Boolean = True, _
                                 Optional ByVal bWithPattern As Boolean = False _
                                 ) As String
        Dim sRet As String
        Dim lFoundAtIndex As Integer

        sRet = ""
        ' GetPatternIn supplies the match position, or 0. lRightIndent moves the cut point. For
        ' example, "abc123" with "#" is found at 4, and lRightIndent 1 gives "abc1".
        lFoundAtIndex = GetPatternIn(sString, sPattern, bMatchCase, lStart)
        If lFoundAtIndex > 0 Then
            If Not bWithPattern Then
                sRet = Left(sString, lFoundAtIndex - 1 + lRightIndent)
            Else
                ' Len(sPattern) counts the pattern's own characters, so the kept length equals the
                ' match length only for patterns without wildcards or brackets.
                sRet = Left(sString, lFoundAtIndex - 1 + Len(sPattern))
            End If
        Else
            If bReturnStringIfNotFound Then
                sRet = sString
            End If
        End If

        BeforePattern = sRet
    End Function

    '............................................... BeforePatternRev
    Public Function BeforePatternRev(ByVal sString As String, _
                                 ByVal sPattern As String, _
                                 Optional ByVal bMatchCase As Boolean = False, _
                                 Optional ByVal bReturnStringIfNotFound As Boolean = True _
                                 ) As String
        Dim sRet As String
        Dim lFoundAtIndex As Integer

        sRet = ""
        ' GetPatternInRev locates the last match. Everything before it is returned, untrimmed.
        lFoundAtIndex = GetPatternInRev(sString, sPattern, bMatchCase)
        If lFoundAtIndex > 0 Then
            sRet = Left(sString, lFoundAtIndex - 1)
        Else
            If bReturnStringIfNotFound Then
                sRet = sString
            End If
        End If

        BeforePatternRev = sRet
    End Function

    '............................................... AfterPatternRev
    ' Get the string after the last sPattern.
    Function AfterPatternRev(ByVal sString As String, _
                             ByVal sPattern As String, _
                       Optional ByVal bMatchCase As Boolean = False, _
                       Optional ByVal bReturnStringIfNotFound As Boolean = True, _
                       Optional ByVal bWithPattern As Boolean = True _
                       ) As String
        Dim sRet As String
        Dim lFoundAtIndex As Integer

        sRet = ""
        lFoundAtIndex = GetPatternInRev(sString, sPattern, bMatchCase)
        If lFoundAtIndex > 0 Then
            If bWithPattern Then
                ' Keeps the matched text and everything after it, starting from the match
                ' position.
                sRet = Mid(sString, lFoundAtIndex)
            Else
                ' The cut here skips Len(sPattern) characters. The assert excludes "[", because a
                ' bracket list such as "[0-9]" is five characters long but matches only one.
                System.Diagnostics.Debug.Assert(Not Contains(sPattern, "[", False, 0))
                sRet = Mid(sString, lFoundAtIndex + Len(sPattern))
            End If
        Else
            If bReturnStringIfNotFound Then
                sRet = sString
            End If
        End If

        AfterPatternRev = sRet
    End Function

    '............................................... BeforeAnyPattern
    ' Get string before any one of a_sPatterns.
    Public Function BeforeAnyPattern(ByVal sString As String, _
                                    ByVal bMatchCase As Boolean, _
                                    ParamArray a_sPatterns() As String) As String
        Dim sRet As String
        Dim i As Integer
        Dim lFoundAt As Integer

        sRet = ""
        For i = 0 To UBound(a_sPatterns)
            ' Patterns are tried in list order, always searching from position 1. As in
            ' BeforeAnySubstr, a hit at position 1 leaves sRet empty, and the whole string is
            ' returned.
            lFoundAt = GetPatternIn(sString, a_sPatterns(i), bMatchCase, 1)
            If lFoundAt > 0 Then
                sRet = Left(sString, lFoundAt - 1)
                Exit For
            End If
        Next i
        If sRet = "" Then sRet = sString

        BeforeAnyPattern = sRet
    End Function

    '............................................... BeforeNearestPattern
    ' Get string before any nearest one of a_sPatterns.
    Public Function BeforeNearestPattern(ByVal sString As String, _
                                        ByVal bMatchCase As Boolean, _
                                        ParamArray a_sPatterns() As String) As String
        Dim i As Integer
        Dim j As Integer
        Dim sAtRight As String

        ' Tests each suffix from the left, appending "*" so the pattern only has to match the
        ' suffix's start. The first i that hits is the leftmost match. For example, "abc123" with
        ' "#" stops at 4 and returns "abc". The cost is Len(sString) times the number of patterns
        ' in Like tests.
        For i = 1 To Len(sString)
            sAtRight = Mid(sString, i)
            For j = 0 To UBound(a_sPatterns)
                If LikesAny(sAtRight, bMatchCase, a_sPatterns(j) & "*") Then
                    Return Trim(Left(sString, i - 1))
                End If
            Next j
        Next i

        ' No pattern matched at any position, so the trimmed input is returned.
        BeforeNearestPattern = Trim(sString)
    End Function

    '............................................... BeforeFarthestPattern
    ' Get string before the farthest occurence of any of a_sPatterns.
    Public Function BeforeFarthestPattern(ByVal sString As String, _
                                        ByVal bMatchCase As Boolean, _
                                        ParamArray a_sPatterns() As String) As String
        Dim sRet As String
        Dim i As Integer
        Dim j As Integer
        Dim sAtRight As String

        sRet = Trim(sString)
        ' Scanning starts at the last character and moves left, so the first hit is the rightmost
        ' start position, and a hit at position 1 gives "". Example: "a-b-c" with "-" stops at 4
        ' and returns "a-b".
        For i = Len(sRet) To 1 Step -1
            ' sAtRight is the suffix starting at i, trimmed input included. Appending "*" to each
            ' pattern lets Like accept a match at the suffix's start.
            sAtRight = Mid(sRet, i)
            For j = 0 To UBound(a_sPatterns)
                If LikesAny(sAtRight, bMatchCase, a_sPatterns(j) & "*") Then
                    BeforeFarthestPattern = Left(sRet, i - 1)
                    Exit Function
                End If
            Next j
        Next i

        ' Reached when no pattern matches at any position; the trimmed input is returned.
        BeforeFarthestPattern = sRet
    End Function

    '............................................... BeforeFarthestSubstrs
    ' Get string before the farthest occurence of any of a_sSubstrs.
    Public Function BeforeFarthestSubstrs(ByVal sString As String, _
                                        ByVal bMatchCase As Boolean, _
                                        ParamArray a_sSubstrs() As String) As String
        Dim sRet As String
        Dim i As Integer
        Dim j As Integer
        Dim sAtRight As String

        sRet = Trim(sString)
        ' Uses the same right-to-left scan as BeforeFarthestPattern. Because the substrings go
        ' through Like with "*" appended, characters such as "?", "#", "*" and "[" in them act as
        ' wildcards. For example, "a.b.c" with "." gives "a.b".
        For i = Len(sRet) To 1 Step -1
            sAtRight = Mid(sRet, i)
            For j = 0 To UBound(a_sSubstrs)
                If LikesAny(sAtRight, bMatchCase, a_sSubstrs(j) & "*") Then
                    BeforeFarthestSubstrs = Left(sRet, i - 1)
                    Exit Function
                End If
            Next j
        Next i

        BeforeFarthestSubstrs = sRet
    End Function

    '............................................... AfterSubstr
    ' Get string after sSubstr.
    <Extension()>
    Public Function AfterSubstr(ByVal sString As String, _
                                ByVal sSubstr As String, _
                                Optional ByVal bMatchCase As Boolean = False, _
                                Optional ByVal lStart As Integer = 1, _
                                Optional ByVal bReturnStringIfNotFound As Boolean = False, _
                                Optional ByVal bWithSubstr As Boolean = False, _
                                Optional ByVal iTime As Integer = 1, _
                                Optional ByRef lIn_out As Integer = 0 _
                                 ) As String
        Dim sRet As String
        Dim i As Integer
        Dim lIn As Integer

        On Error Resume Next
        sRet = ""

        ' Finds the first occurrence from lStart, then moves on to later ones until the iTime-th
        ' is reached.
        lIn = InStr(lStart, sString, sSubstr, IIf(bMatchCase, vbBinaryCompare, vbTextCompare))
        If (iTime > 1 And lIn > 0) Then
            For i = 2 To iTime
                ' Each search starts one past the previous match start. For example, "a=b=c" with
                ' "=" and iTime 2 finds 2, then 4, and returns "c".
                lIn = InStr(lIn + 1, sString, sSubstr, IIf(bMatchCase, vbBinaryCompare, vbTextCompare))
                If (lIn = 0) Then
                    ' Too few occurrences returns "" even when bReturnStringIfNotFound is True.
                    ' lIn_out is left unchanged.
                    AfterSubstr = ""
                    Exit Function
                End If
            Next i
        End If

        If lIn > 0 Then
            If bWithSubstr Then
                sRet = Mid(sString, lIn)
            Else
                ' Skips the delimiter. lIn_out is written only on success, so on a miss it keeps
                ' whatever the caller passed in.
                sRet = Mid(sString, lIn + Len(sSubstr))
            End If
            lIn_out = lIn
        Else
            If bReturnStringIfNotFound Then
                sRet = sString
            End If
        End If

        AfterSubstr = sRet
    End Function

    '............................................... AfterColon
    Public Function AfterColon(ByVal sString As String) As String

        ' Text after the first colon, untrimmed, or "" without a colon. For example, "Key: v"
        ' gives " v".
        AfterColon = AfterSubstr(sString, ":")
    End Function

    '............................................... BeforeColon
    Public Function BeforeColon(ByVal sString As String) As String

        ' The sixth argument is bTrimResult. The result is trimmed, and with no colon the whole
        ' trimmed string is returned.
        BeforeColon = BeforeSubstr(sString, ":", , , , True)
    End Function

    '............................................... AfterSubstrEx
    ' Experimental: Don't use.
    Public Function AfterSubstrEx(ByVal sString As String, _
                                  ByVal sSubstr As String, _
                                  Optional ByVal bMatchCase As Boolean = False, _
                                  Optional ByVal iStart As Integer = 1, _
                                  Optional ByVal bReturnStringIfNotFound As Boolean = False, _
                                  Optional ByVal bWithSubstr As Boolean = False, _
                                  Optional ByVal iTime As Integer = 1 _
                                  ) As String
        Dim sRet As String
        Dim i As Integer

        sRet = sString
        For i = 1 To iTime
            ' Each pass cuts after the first match in the previous remainder, starting at iStart.
            ' For example, "a=b=c" with "=" and iTime 2 gives "b=c", then "c".
            sRet = AfterSubstr(sRet, sSubstr, bMatchCase, iStart, bReturnStringIfNotFound, bWithSubstr)
        Next

        AfterSubstrEx = sRet
    End Function

    '............................................... AfterAnySubstr
    <Extension()>
    Public Function AfterAnySubstr(ByVal sString As String, _
                                ByVal bMatchCase As Boolean, _
                                ByVal bReturnStringIfNotFound As Boolean, _
                                ByVal bWithSubstr As Boolean, _
                                ParamArray a_sSubstrs() As String) As String
        Dim sRet As String
        Dim i As Integer
        Dim lFoundAt As Integer

        sRet = ""
        ' Substrings are tried in list order, and the first one present wins. For example, "k:v"
        ' with "=" then ":" gives "v".
        For i = 0 To UBound(a_sSubstrs)
            System.Diagnostics.Debug.Assert(a_sSubstrs(i) > "")

            lFoundAt = InStr(1, sString, a_sSubstrs(i), IIf(bMatchCase, vbBinaryCompare, vbTextCompare))
            If lFoundAt > 0 Then
                If bWithSubstr Then
                    sRet = Mid(sString, lFoundAt)
                Else
                    sRet = Mid(sString, lFoundAt + Len(a_sSubstrs(i)))
                End If
                Exit For
            End If
        Next i
        ' A match at the very end also produces "", so with bReturnStringIfNotFound it returns the
        ' whole string, the same as no match.
        If sRet = "" And bReturnStringIfNotFound Then sRet = sString

        AfterAnySubstr = sRet
    End Function

End Module
