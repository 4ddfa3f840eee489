' String helpers that cut text before or after a delimiter, or test text against several values or
' Like patterns. Most cutters locate a position with InStr, InStrRev, GetPatternIn or
' GetPatternInRev and then slice with Left or Mid, so every position is 1-based. The Optional
' flags decide case sensitivity, whether the delimiter stays in the result, whether the result is
' trimmed, and what comes back when nothing is found. The defaults for that last case differ
' between families: BeforeSubstr returns the whole string, while AfterSubstr returns an empty
' string. The thin wrappers (BeforeComma, AfterColon, BeforeTilda and the like) inherit those
' defaults from BeforeSubstr, AfterSubstr or BeforeNearestSubstr.
Partial Public Module MStrings

#Region "EqualsAny..."
    ''' <summary>
    ''' Converts vValue with CStr and compares it with each candidate using plain =, so case
    ''' handling follows the project's Option Compare setting. An empty ParamArray gives UBound -1,
    ''' the loop never runs, and the result is False.
    ''' </summary>
    Public Function EqualsAny(ByVal vValue As Object, ParamArray ByVal a_vValues() As String) As Boolean
        Dim i As Integer
        For i = 0 To UBound(a_vValues) Step 1
            If CStr(vValue) = a_vValues(i) Then Return True
        Next i
        Return False
    End Function

    ''' <summary>
    ''' Returns True if vValue matches any of [a_vValues], False if no match is found
    ''' </summary>
    Public Function EqualsAnyEx(ByVal vValue As Object, ByVal bMatchCase As Boolean, ParamArray ByVal a_vValues() As String) As Boolean
        ' With bMatchCase the Object is compared directly with each String through late binding;
        ' otherwise both sides go through LCase. With no match the function leaves the loop and
        ' returns the default Boolean, False.
        Dim i As Integer
        For i = 0 To UBound(a_vValues) Step 1
            If bMatchCase Then
                If vValue = a_vValues(i) Then Return True
            Else
                If LCase(vValue) = LCase(a_vValues(i)) Then Return True
            End If
        Next i
    End Function
#End Region

#Region "Like..."
    ''' <summary>
    ''' Without bMatchCase both text and pattern are uppercased before Like, so pattern ranges are
    ''' uppercased as well, e.g. [a-c] becomes [A-C]. A failed match falls through to the default
    ''' return value, False.
    ''' </summary>
    Public Function Likes(ByVal sString As String, ByVal sPattern As String, Optional ByVal bMatchCase As Boolean = False) As Boolean
        If bMatchCase Then
            If sString Like sPattern Then Return True
        Else
            If UCase(sString) Like UCase(sPattern) Then Return True
        End If
    End Function

    ''' <summary>
    ''' Returns on the first pattern that matches, so the order of the patterns only affects speed.
    ''' Patterns use VB Like syntax, e.g. "ab*" or "#?".
    ''' </summary>
    Public Function LikesAny(ByVal sString As String, ByVal bMatchCase As Boolean, ParamArray ByVal a_sPatterns() As String) As Boolean
        Dim i As Integer
        For i = 0 To UBound(a_sPatterns)
            If bMatchCase Then
                If sString Like a_sPatterns(i) Then Return True
            Else
                If UCase(sString) Like UCase(a_sPatterns(i)) Then Return True
            End If
        Next i
        Return False
    End Function

    ''' <summary>
    ''' Returns False at the first pattern that fails. An empty pattern list never enters the loop
    ''' and so yields True.
    ''' </summary>
    Public Function LikesAll(ByVal sString As String, ByVal bMatchCase As Boolean, ParamArray ByVal a_sPatterns() As String) As Boolean
        Dim i As Integer
        For i = 0 To UBound(a_sPatterns)
            If bMatchCase Then
                If Not sString Like a_sPatterns(i) Then Return False
            Else
                If Not (UCase(sString) Like UCase(a_sPatterns(i))) Then Return False
            End If
        Next i
        Return True
    End Function
#End Region

#Region "OneOfStringsLikesAny"
    ''' <summary>
    ''' Every pattern is tried against sString1 before any pattern is tried against sString2; True
    ''' means at least one of the two strings matched at least one pattern.
    ''' </summary>
    Public Function OneOfStringsLikesAny(ByVal sString1 As String, ByVal sString2 As String, ByVal bMatchCase As Boolean, ParamArray ByVal a_sPatterns() As String) As Boolean
        Dim i As Integer
        For i = 0 To UBound(a_sPatterns)
            Select Case bMatchCase
                Case True
                    If sString1 Like a_sPatterns(i) Then Return True
                Case Else
                    If UCase(sString1) Like UCase(a_sPatterns(i)) Then Return True
            End Select
        Next i
        For i = 0 To UBound(a_sPatterns)
            Select Case bMatchCase
                Case True
                    If sString2 Like a_sPatterns(i) Then Return True
                Case Else
                    If UCase(sString2) Like UCase(a_sPatterns(i)) Then Return True
            End Select
        Next i
        Return False
    End Function
#End Region

#Region "BeforeSubstr...(Reversed)"

    ''' <summary>
    ''' Returns the text before the first sSubstr at or after lStart and reports the match position
    ''' through lIn_out. Example: "abc, def" with "," gives position 4, so Left(…, 3) returns "abc";
    ''' with bWithSubstr, Left(…, 4) returns "abc,". The result is passed through MyTrim unless
    ''' bTrimResult is False.
    ''' </summary>
    Public Function BeforeSubstr(ByVal sString As String, ByVal sSubstr As String, Optional ByVal bMatchCase As Boolean = False, _
                             Optional ByVal lStart As Integer = ONE, Optional ByVal bReturnStringIfNotFound As Boolean = TRUE_, _
                             Optional ByVal bTrimResult As Boolean = TRUE_, Optional ByVal bWithSubstr As Boolean = FALSE_, _
                             Optional ByRef lIn_out As Integer = NOT_FOUND) As String

        Dim sReturn As String = ""

        ' lIn_out is reset so that a caller never sees a stale position when sSubstr is empty and
        ' the search below is skipped.
        lIn_out = NOT_FOUND
        ' The Binary comparison is case-sensitive and the Text comparison is not. An empty sSubstr
        ' fails the > "" test and leaves lIn_out at NOT_FOUND.
        If sSubstr > "" Then lIn_out = InStr(lStart, sString, sSubstr, IIf(bMatchCase, CompareMethod.Binary, CompareMethod.Text))
        If lIn_out > NOT_FOUND Then
            If bWithSubstr Then
                sReturn = Left(sString, lIn_out - 1 + Len(sSubstr))
            Else
                sReturn = Left(sString, lIn_out - 1)
            End If
        Else
            If bReturnStringIfNotFound Then
                sReturn = sString
            End If
        End If
        If bTrimResult Then
            sReturn = MyTrim(sReturn, "")
        End If
        Return sReturn
    End Function

    ''' <summary>
    ''' Cuts at whichever of CR or LF comes first, so both Windows and Unix line ends are handled.
    ''' BeforeNearestSubstr already trims its input and returns all of it when neither character is
    ''' present.
    ''' </summary>
    Public Function BeforeCR(ByVal sString As String, Optional ByVal bDoMyTrim As Boolean = TRUE_) As String
        Dim sReturn As String
        sReturn = BeforeNearestSubstr(sString, TRUE_, CR, LF)
        If bDoMyTrim Then
            sReturn = MyTrim(sReturn, "")
        End If
        Return sReturn
    End Function

    ''' <summary>
    ''' Case-sensitive, and it keeps BeforeSubstr's other defaults: with no TILDA present the whole
    ''' string comes back, trimmed.
    ''' </summary>
    Public Function BeforeTilda(ByVal sString As String) As String
        Return BeforeSubstr(sString, TILDA, TRUE_)
    End Function

    ''' <summary>
    ''' lCommaIn_out receives the comma position from BeforeSubstr through ByRef. Example: "a, b"
    ''' gives position 2, the function returns "a" and sAfterComma_out becomes "b". With no comma
    ''' the whole trimmed string is returned and sAfterComma_out stays empty.
    ''' </summary>
    Public Function BeforeComma(ByVal sString As String, Optional ByRef lCommaIn_out As Integer = 0, Optional ByRef sAfterComma_out As String = "") As String
        On Error Resume Next
        Dim sReturn As String

        lCommaIn_out = 0
        sAfterComma_out = ""
        sReturn = BeforeSubstr(sString, ",", , , , , , lCommaIn_out)
        If lCommaIn_out > 0 Then
            sAfterComma_out = Trim(Mid(sString, lCommaIn_out + 1))
        End If
        BeforeComma = sReturn
    End Function

    Public Function AfterComma(ByVal sString As String) As String
        ' Uses AfterSubstr's defaults, so a string without a comma yields an empty string, and the
        ' text after the comma is not trimmed.
        Return AfterSubstr(sString, COMMA)
    End Function

    ''' <summary>
    ''' Splits at the last comma. Example: "a,b,c" has its last comma at 4, so the result is "a,b".
    ''' It returns an empty string when there is no comma.
    ''' </summary>
    Public Function BeforeCommaRev(ByVal sString As String) As String

        Dim sReturn As String = ""
        Dim lPos As Integer = InStrRev(sString, COMMA)
        If lPos > 0 Then
            sReturn = Trim(Left(sString, lPos - 1))
        End If

        Return sReturn
    End Function

    ''' <summary>
    ''' Trimmed text after the last comma. Example: "a,b, c" gives " c", which is trimmed to "c". It
    ''' returns an empty string when there is no comma.
    ''' </summary>
    Public Function AfterCommaRev(ByVal sString As String) As String

        Dim sReturn As String = ""
        Dim lPos As Integer = InStrRev(sString, ",")
        If lPos > 0 Then
            sReturn = Trim(Mid(sString, lPos + 1))
        End If

        Return sReturn
    End Function

    ''' <summary>
    ''' Returns the untrimmed text after the first SPACE, or the input unchanged when there is none.
    ''' </summary>
    Public Function AfterSpace(ByVal sString As String) As String
        Dim sReturn As String
        Dim lPos As Integer

        sReturn = sString
        lPos = InStr(sReturn, SPACE)
        If lPos > 0 Then
            sReturn = Mid(sReturn, lPos + 1)
        End If
        AfterSpace = sReturn
    End Function

    ''' <summary>
    ''' '(' or ' ', whatever is before in 'sString' and the first
    ''' </summary>
    Public Function AfterSpaceOrParenthesis(ByVal sString As String, Optional ByRef sSpaceOrParenthesis_out As String = "") As String
        ' Whichever delimiter appears first wins. When the opening parenthesis wins, the text is
        ' also cut at the last closing parenthesis. Example: "f(x y) z" has the space at 4 and the
        ' parenthesis at 2, so the result is "x y" and sSpaceOrParenthesis_out is PARENTHESES(0).
        Dim sReturn As String
        Dim lParenthesis As Integer
        Dim lSpace As Integer

        sReturn = sString
        lSpace = InStr(sString, SPACE)

        lParenthesis = InStr(sString, PARENTHESES(0))
        ' The NOT_FOUND checks matter because an absent delimiter has position 0, which would
        ' otherwise always look "earlier" than the one that was found.
        If lSpace < lParenthesis And lSpace > NOT_FOUND Then
            sReturn = Mid(sString, lSpace + 1)
            sSpaceOrParenthesis_out = SPACE

        ElseIf lParenthesis < lSpace And lParenthesis > NOT_FOUND Then
            sReturn = Mid(sString, lParenthesis + 1)
            sReturn = BeforeSubstrRev(sReturn, PARENTHESES(1), FALSE_, FALSE_)
            sSpaceOrParenthesis_out = PARENTHESES(0)

        Else
            If lSpace > NOT_FOUND Then
                sReturn = Mid(sString, lSpace + 1)
                sSpaceOrParenthesis_out = SPACE

            ElseIf lParenthesis > NOT_FOUND Then
                sReturn = Mid(sString, lParenthesis + 1)
                ' bReturnStringIfNotFound is FALSE_ here, so an opening parenthesis without a
                ' closing one yields an empty string.
                sReturn = BeforeSubstrRev(sReturn, PARENTHESES(1), FALSE_, FALSE_)
                sSpaceOrParenthesis_out = PARENTHESES(0)
            End If
        End If

        Return sReturn
    End Function

    ''' <summary>
    ''' The prefix is cut at sParenthesisChar, while the inner content is always read with
    ''' PARENTHESES(0) and PARENTHESES(1) through GetContentInParenthesis, independent of
    ''' sParenthesisChar. On Error Resume Next lets any error in those calls pass silently and keeps
    ''' whatever values were already set.
    ''' </summary>
    Public Function BeforeParenthesis(ByVal sString As String, Optional ByVal sParenthesisChar As String = "(", Optional ByRef sInsideParenthesis_out As String = "") As String
        On Error Resume Next
        Dim sReturn As String

        sInsideParenthesis_out = ""
        sReturn = BeforeSubstr(sString, sParenthesisChar)
        sInsideParenthesis_out = GetContentInParenthesis(sString, PARENTHESES(0), PARENTHESES(1), False)

        Return sReturn
    End Function

    ''' <summary>
    ''' '(' or ' ', whateverisbefore in 'sString' and the first
    ''' </summary>
    Public Function BeforeSpaceOrParenthesis(ByVal sString As String, Optional ByRef sSpaceOrParenthesis_out As String = "") As String
        ' Mirror of AfterSpaceOrParenthesis that returns the text before the earlier delimiter.
        ' Example: "Foo(x) y" has the parenthesis at 4 and the space at 7, so the result is "Foo".
        ' With neither delimiter the input comes back unchanged.
        Dim sReturn As String
        Dim lParenthesis As Integer
        Dim lSpace As Integer

        sReturn = sString
        lSpace = InStr(sString, SPACE)

        lParenthesis = InStr(sString, PARENTHESES(0))
        If lSpace < lParenthesis And lSpace > NOT_FOUND Then
            sReturn = Left(sString, lSpace - ONE)
            sSpaceOrParenthesis_out = SPACE

        ElseIf lParenthesis < lSpace And lParenthesis > NOT_FOUND Then
            sReturn = Left(sString, lParenthesis - ONE)
            sSpaceOrParenthesis_out = PARENTHESES(0)

        Else
            If lSpace > NOT_FOUND Then
                sReturn = Left(sString, lSpace - ONE)
                sSpaceOrParenthesis_out = SPACE
            ElseIf lParenthesis > NOT_FOUND Then
                sReturn = Left(sString, lParenthesis - ONE)
                sSpaceOrParenthesis_out = PARENTHESES(0)
            End If
        End If

        Return sReturn
    End Function

    ''' <summary>
    ''' Text before the last occurrence of sSubstr. Unlike BeforeSubstr, the result is not trimmed,
    ''' and the not-found default here is an empty string.
    ''' </summary>
    Public Function BeforeSubstrRev(ByVal sString As String, ByVal sSubstr As String, Optional ByVal bMatchCase As Boolean = FALSE_, _
                             Optional bReturnStringIfNotFound As Boolean = FALSE_) As String

        Dim sReturn As String
        Dim lPos As Integer

        Debug.Assert(sSubstr > "")

        sReturn = ""
        lPos = InStrRev(sString, sSubstr, , IIf(bMatchCase, CompareMethod.Binary, CompareMethod.Text))
        If lPos > NOT_FOUND Then
            sReturn = Left(sString, lPos - 1)
        Else
            If bReturnStringIfNotFound Then
                sReturn = sString
            End If
        End If
        Return sReturn
    End Function

    ''' <summary>
    ''' Cuts before the iTime-th occurrence. Each search starts one character after the previous
    ''' hit, so overlapping hits count. Example: "a.b.c" with "." and iTime 2 finds positions 2 and
    ''' then 4, giving "a.b".
    ''' </summary>
    Public Function BeforeSubstrEx(ByVal sString As String, ByVal sSubstr As String, Optional ByVal bMatchCase As Boolean = FALSE_, _
                             Optional ByVal iTime As Integer = FIRST, Optional ByVal bReturnStringIfNotFound As Boolean = TRUE_, _
                             Optional ByVal bWithSubstr As Boolean = FALSE_) As String

        Dim i As Integer, iPos As Integer
        Dim sReturn As String

        Debug.Assert(sSubstr > "")

        sReturn = ""
        For i = 1 To iTime
            iPos = InStr(iPos + 1, sString, sSubstr, IIf(bMatchCase, CompareMethod.Binary, CompareMethod.Text))
            If iPos > NOT_FOUND Then
                If bWithSubstr Then
                    sReturn = Left(sString, iPos - 1 + Len(sSubstr))
                Else
                    sReturn = Left(sString, iPos - 1)
                End If
            Else
                sReturn = sString
                Exit For
            End If

        Next

        If iPos = 0 And (Not bReturnStringIfNotFound) Then sReturn = STR_EMPTY

        Return sReturn
    End Function

    ''' <summary>
    ''' Takes the first substring in argument order that is found at all, not the one that occurs
    ''' earliest. Example: "a-b+c" with "+" and "-" cuts at "+" and gives "a-b"; BeforeNearestSubstr
    ''' would give "a".
    ''' </summary>
    Public Function BeforeAnySubstr(ByVal sString As String, ByVal bMatchCase As Boolean, _
                                    ParamArray ByVal a_sSubstrs() As String) As String
        Dim i As Integer, iPos As Integer
        Dim sReturn As String

        sReturn = ""
        For i = 0 To UBound(a_sSubstrs)
            Debug.Assert(a_sSubstrs(i) > "")
            iPos = InStr(FIRST, sString, a_sSubstrs(i), IIf(bMatchCase, CompareMethod.Binary, CompareMethod.Text))
            If iPos > NOT_FOUND Then
                sReturn = Left(sString, iPos - ONE)
                Exit For
            End If
        Next i
        ' An empty prefix (a match at position 1, or no match) is replaced by the whole string, so
        ' this function never returns "" for non-empty input.
        If sReturn = STR_EMPTY Then sReturn = sString
        Return sReturn

    End Function

    ''' <summary>
    ''' Cuts at the earliest position among all the substrings. Positions refer to the trimmed
    ''' string, which is also what is cut. Example: "ab;c,d" with "," and ";" finds 5 and 3, so it
    ''' keeps 3 and returns "ab".
    ''' </summary>
    Public Function BeforeNearestSubstr(ByVal sString As String, ByVal bMatchCase As Boolean, _
                     ParamArray ByVal a_sSubstrs() As String) As String

        Dim i As Integer, iPos As Integer
        Dim iNearestPos As Integer  'for the respective 'sSubstr'
        Dim sReturn As String

        sReturn = Trim(sString)
        iNearestPos = 0

        For i = 0 To UBound(a_sSubstrs)
            iPos = InStr(FIRST, sReturn, a_sSubstrs(i), IIf(bMatchCase, CompareMethod.Binary, CompareMethod.Text))
            If iPos > NOT_FOUND Then
                ' iNearestPos = 0 means nothing has been found yet, so the first hit is always
                ' taken.
                If iPos < iNearestPos Or iNearestPos = 0 Then
                    iNearestPos = iPos
                End If
            End If
        Next i
        If iNearestPos > NOT_FOUND Then sReturn = Left(sReturn, iNearestPos - 1)
        Return sReturn

    End Function

    ''' <summary>
    ''' Searching starts at lStart, after it is passed through fNoLess with FIRST, but the result is
    ''' still the prefix of the trimmed string from its first character. Text before lStart is
    ''' therefore kept in the result.
    ''' </summary>
    Public Function BeforeNearestSubstrExt(ByVal sString As String, ByVal bMatchCase As Boolean, _
                    ByVal lStart As Integer, ParamArray ByVal a_sSubstrs() As String) As String

        Dim i As Integer, iPos As Integer
        Dim iNearestPos As Integer  'for the respective 'sSubstr'
        Dim sReturn As String

        sReturn = Trim(sString)
        iNearestPos = 0

        For i = 0 To UBound(a_sSubstrs)
            iPos = InStr(fNoLess(lStart, FIRST), sReturn, a_sSubstrs(i), IIf(bMatchCase, CompareMethod.Binary, CompareMethod.Text))
            If iPos > NOT_FOUND Then
                If iPos < iNearestPos Or iNearestPos = 0 Then
                    iNearestPos = iPos
                End If
            End If
        Next i
        If iNearestPos > NOT_FOUND Then sReturn = Left(sReturn, iNearestPos - 1)
        Return sReturn

    End Function
#End Region

#Region "BeforePattern...(Reversed)"
    ''' <summary>
    ''' lRightIndent lengthens or shortens the cut relative to the match start. Example: a match at
    ''' 5 with lRightIndent 1 keeps 5 characters. With bWithPattern the cut adds Len(sPattern),
    ''' which is the length of the pattern text, not of the matched text.
    ''' </summary>
    Public Function BeforePattern(ByVal sString As String, ByVal sPattern As String, Optional ByVal bMatchCase As Boolean = FALSE_, _
            Optional ByVal lRightIndent As Integer = ZERO, Optional ByVal lStart As Integer = FIRST, _
            Optional bReturnStringIfNotFound As Boolean = TRUE_, Optional ByVal bWithPattern As Boolean = FALSE_) As String

        Dim sReturn As String
        Dim lPos As Integer

        sReturn = ""
        lPos = GetPatternIn(sString, sPattern, bMatchCase, lStart)
        If lPos > NOT_FOUND Then
            If Not bWithPattern Then
                sReturn = Left(sString, lPos - 1 + lRightIndent)
            Else
                sReturn = Left(sString, lPos - 1 + Len(sPattern))
            End If
        Else
            If bReturnStringIfNotFound Then
                sReturn = sString
            End If
        End If
        Return sReturn
    End Function

    ''' <summary>
    ''' Prefix before the last position reported by GetPatternInRev. By default the whole string is
    ''' returned when nothing matches.
    ''' </summary>
    Public Function BeforePatternRev(ByVal sString As String, ByVal sPattern As String, Optional ByVal bMatchCase As Boolean = FALSE_, _
                            Optional bReturnStringIfNotFound As Boolean = TRUE_) As String

        Dim sReturn As String
        Dim lPos As Integer

        sReturn = ""
        lPos = GetPatternInRev(sString, sPattern, bMatchCase)
        If lPos > NOT_FOUND Then
            sReturn = Left(sString, lPos - 1)
        Else
            If bReturnStringIfNotFound Then
                sReturn = sString
            End If
        End If
        Return sReturn
    End Function

    ''' <summary>
    ''' By default the result starts at the match itself. Without the pattern, Len(sPattern) is
    ''' skipped, which equals the matched length only when the pattern has no bracket classes; that
    ''' is what the assert checks.
    ''' </summary>
    Public Function AfterPatternRev(ByVal sString As String, ByVal sPattern As String, Optional ByVal bMatchCase As Boolean = FALSE_, _
                             Optional bReturnStringIfNotFound As Boolean = TRUE_, Optional ByVal bWithPattern As Boolean = TRUE_) As String

        Dim sReturn As String
        Dim lPos As Integer

        sReturn = ""
        lPos = GetPatternInRev(sString, sPattern, bMatchCase)
        If lPos > NOT_FOUND Then
            If bWithPattern Then
                sReturn = Mid(sString, lPos)
            Else
                Debug.Assert(Not Contains(sPattern, "[", False, 0))
                sReturn = Mid(sString, lPos + Len(sPattern))
            End If
        Else
            If bReturnStringIfNotFound Then
                sReturn = sString
            End If
        End If
        Return sReturn
    End Function

    ''' <summary>
    ''' Like BeforeAnySubstr, but with patterns: the first pattern in argument order that matches
    ''' decides the cut, and an empty prefix becomes the whole string.
    ''' </summary>
    Public Function BeforeAnyPattern(ByVal sString As String, ByVal bMatchCase As Boolean, _
                                    ParamArray ByVal a_sPatterns() As String) As String
        Dim i As Integer, iPos As Integer
        Dim sReturn As String

        sReturn = ""
        For i = 0 To UBound(a_sPatterns)
            iPos = GetPatternIn(sString, a_sPatterns(i), bMatchCase, FIRST)
            If iPos > NOT_FOUND Then
                sReturn = Left(sString, iPos - ONE)
                Exit For
            End If
        Next i
        If sReturn = STR_EMPTY Then sReturn = sString
        Return sReturn

    End Function

    ''' <summary>
    ''' Tries each start position from left to right, testing the tail against every pattern with
    ''' ASTERISK appended as a trailing wildcard, so the earliest position where any pattern begins
    ''' wins. Example: "abc123" with "#" matches at 4 and returns "abc". This takes about length
    ''' times pattern-count Like calls, each on a new tail copy.
    ''' </summary>
    Public Function BeforeNearestPattern(ByVal sString As String, ByVal bMatchCase As Boolean, _
                     ParamArray ByVal a_sPatterns() As String) As String

        Dim i As Integer, iPos As Integer
        Dim sFromPos As String

        For iPos = 1 To Len(sString)
            sFromPos = Mid(sString, iPos)
            For i = 0 To UBound(a_sPatterns)
                If LikesAny(sFromPos, bMatchCase, a_sPatterns(i) & ASTERISK) Then
                    Return Trim(Left(sString, iPos - 1))
                End If
            Next i
        Next iPos
        ' No pattern starts anywhere, so the whole string is returned trimmed, matching the
        ' trimmed prefix returned above.
        Return Trim(sString)

    End Function

    ''' <summary>
    ''' Scans start positions from the end of the trimmed string toward the start, so the last place
    ''' where any pattern begins wins. Example: "a1b2c" with "#" hits at 4 and returns "a1b". The
    ''' prefix itself is not trimmed again.
    ''' </summary>
    Public Function BeforeFarthestPattern(ByVal sString As String, ByVal bMatchCase As Boolean, _
                     ParamArray ByVal a_sPatterns() As String) As String
        Dim i As Integer, iPos As Integer
        Dim sFromPos As String
        Dim sReturn As String

        sReturn = Trim(sString)
        For iPos = Len(sReturn) To FIRST Step MINUS_ONE
            sFromPos = Mid(sReturn, iPos)
            For i = 0 To UBound(a_sPatterns)
                If LikesAny(sFromPos, bMatchCase, a_sPatterns(i) & ASTERISK) Then
                    Return Left(sReturn, iPos - ONE)
                End If
            Next i
        Next iPos
        Return sReturn

    End Function

    ''' <summary>
    ''' Same right-to-left scan as BeforeFarthestPattern. Because each substring is used as a Like
    ''' pattern, characters such as *, ?, # and [ in it act as wildcards rather than literals.
    ''' </summary>
    Public Function BeforeFarthestSubstrs(ByVal sString As String, ByVal bMatchCase As Boolean, _
                    ParamArray ByVal a_sSubstrs() As String) As String
        Dim i As Integer, iPos As Integer
        Dim sFromPos As String
        Dim sReturn As String

        sReturn = Trim(sString)
        For iPos = Len(sReturn) To FIRST Step MINUS_ONE
            sFromPos = Mid(sReturn, iPos)
            For i = 0 To UBound(a_sSubstrs)
                If LikesAny(sFromPos, bMatchCase, a_sSubstrs(i) & ASTERISK) Then
                    Return Left(sReturn, iPos - ONE)
                End If
            Next i
        Next iPos
        Return sReturn

    End Function
#End Region

#Region "AfterSubstr...(Reversed)"

    ''' <summary>
    ''' Returns the text after the iTime-th occurrence of sSubstr found from lStart, and reports its
    ''' position through lIn_out. Example: "k=v=w" with "=" and iTime 2 finds 2 and then 4, giving
    ''' "w".
    ''' </summary>
    Public Function AfterSubstr(ByVal sString As String, ByVal sSubstr As String, Optional ByVal bMatchCase As Boolean = FALSE_, _
                              Optional ByVal lStart As Integer = ONE, Optional ByVal bReturnStringIfNotFound As Boolean = FALSE_, _
                              Optional ByVal bWithSubstr As Boolean = FALSE_, Optional ByVal iTime As Integer = FIRST, _
                              Optional ByRef lIn_out As Integer = NOT_FOUND) As String
        On Error Resume Next
        Dim sReturn As String
        Dim iArg As Integer

        sReturn = ""
        ' Unlike BeforeSubstr, there is no guard for an empty sSubstr; On Error Resume Next
        ' swallows any error raised along this path.
        lIn_out = InStr(lStart, sString, sSubstr, IIf(bMatchCase, CompareMethod.Binary, CompareMethod.Text))
        If iTime > FIRST And lIn_out > NOT_FOUND Then
            For iArg = 2 To iTime
                lIn_out = InStr(lIn_out + 1, sString, sSubstr, IIf(bMatchCase, CompareMethod.Binary, CompareMethod.Text))
                ' A missing later occurrence returns an empty string even when
                ' bReturnStringIfNotFound is set. Only a missing first occurrence honours that
                ' flag.
                If lIn_out = NOT_FOUND Then Return STR_EMPTY
            Next
        End If
        If lIn_out > NOT_FOUND Then
            If bWithSubstr Then
                sReturn = Mid(sString, lIn_out)
            Else
                sReturn = Mid(sString, lIn_out + Len(sSubstr))
            End If
        Else
            If bReturnStringIfNotFound = TRUE_ Then
                sReturn = sString
            End If
        End If
        Return sReturn
    End Function

    Public Function AfterColon(ByVal sString As String) As String
        ' With AfterSubstr's defaults, a string without COLON gives an empty string and the result
        ' is untrimmed.
        Return AfterSubstr(sString, COLON)
    End Function

    Public Function BeforeColon(ByVal sString As String) As String
        ' With BeforeSubstr's defaults, a string without COLON comes back whole, and the result is
        ' trimmed.
        Return BeforeSubstr(sString, COLON)
    End Function

    ''' <summary>
    ''' Applies AfterSubstr iTime times, each time to the previous result, so iStart counts from the
    ''' start of every shortened string. Once a step finds nothing and bReturnStringIfNotFound is
    ''' False, the result becomes "" and stays empty for the remaining steps.
    ''' </summary>
    Public Function AfterSubstrEx(ByVal sString As String, ByVal sSubstr As String, Optional ByVal bMatchCase As Boolean = FALSE_, _
                              Optional ByVal iStart As Integer = FIRST, Optional ByVal bReturnStringIfNotFound As Boolean = FALSE_, _
                              Optional ByVal bWithSubstr As Boolean = FALSE_, Optional ByVal iTime As Integer = FIRST) As String
        Dim i As Integer
        Dim sReturn As String
        sReturn = sString
        For i = 1 To iTime
            sReturn = AfterSubstr(sReturn, sSubstr, bMatchCase, iStart, bReturnStringIfNotFound, bWithSubstr)
        Next i
        Return sReturn
    End Function
#End Region


End Module
