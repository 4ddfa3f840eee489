' Provides string helpers that take the tail of a string after the last (or an earlier) match of a
' substring or pattern, cut out text between two markers, count matches, and remove or replace
' substrings. Most functions map bMatchCase to CompareMethod.Binary when true and
' CompareMethod.Text otherwise. Several reverse helpers build on AfterSubstrRev, and the pattern
' helpers build on GetPatternIn and GetPatternInRev. When nothing matches, results fall back to
' "", the whole input or a caller-given text, depending on each function's flags. No state is
' shared between calls; extra results come back only through ByRef out parameters.
#Region "************** НАМЕСПЕЙСЫ **************"
Imports System
#End Region

#Region "************** НАМЕСПЕЙСЫ **************"
#End Region

Partial Public Module MStrings

    ''' <summary>
    ''' Finds the last match with InStrRev, or with iTimes &gt; 1 walks back to the iTimes-th match
    ''' from the end, and returns the text from there. For example, "a.b.c" with "." and iTimes = 2
    ''' finds 4, cuts to "a.b", finds 2, and returns "b.c". lIn_out receives the position of the
    ''' match used. iTimes values other than -1 and numbers above 1 assign no result.
    ''' </summary>
    <Extension()>
    Function AfterSubstrRev(ByVal sString As String, _
                            ByVal sSubstr As String, _
                   Optional ByVal bMatchCase As Boolean = False, _
                   Optional ByVal bReturnStringIfNotFound As Boolean = False, _
                   Optional ByVal bWithSubstr As Boolean = False, _
                   Optional ByVal iTimes As Integer = -1, _
                   Optional ByRef lIn_out As Integer = Nothing _
                   ) As String

        On Error Resume Next

        Dim sSource As String, lPos As Integer, lTime As Integer, sResult As String
        ' Reset first so that a call with no match reports 0 through lIn_out.
        lIn_out = 0
        lPos = InStrRev(sString, sSubstr, , IIf(bMatchCase, _
            CompareMethod.Binary, CompareMethod.Text))

        If lPos > 0 Then
            If iTimes = -1 Then
                ' The start skips the match unless bWithSubstr is set: "C:\dir\file.txt" with "\"
                ' gives lPos 7 and "file.txt", or "\file.txt" with bWithSubstr.
                sResult = Mid(sString, lPos + IIf(bWithSubstr, 0, Len(sSubstr)))
            ElseIf iTimes > 1 Then
                ' Cutting off everything from the current match makes the next InStrRev find the
                ' occurrence before it.
                sSource = Left(sString, lPos - 1)
                For lTime = 2 To iTimes
                    lPos = InStrRev(sSource, sSubstr, , IIf(bMatchCase, _
                        CompareMethod.Binary, CompareMethod.Text))
                    If lPos > 0 Then sSource = Left(sSource, lPos - 1)
                Next
                ' The loop searches in a prefix of sString, so lPos is also a valid position in
                ' sString itself.
                sResult = Mid(sString, lPos + IIf(bWithSubstr, 0, Len(sSubstr)))
            End If
            lIn_out = lPos
        Else
            ' Without this flag, a string with no match returns an unassigned result.
            If bReturnStringIfNotFound Then sResult = sString
        End If

        AfterSubstrRev = sResult
    End Function

    'e.g. AfterAnySubstrRev("ABCDEFGHIJKLMNOPQRSTUVYWXZ", False, "qwe", "по", "LMN", "jk") -> "OPQRSTUVYWXZ"
    'не учитывает комбинации в массиве, e.g. такого массива нет "LMNOPQ":
    Function AfterAnySubstrRev(ByVal sString As String, _
                               ByVal bMatchCase As Boolean, _
                               ByVal ParamArray a_sSubstrs() As String) As String
        Dim iSub As Integer
        ' Each substring is searched in the tail left by the previous one, so the array order
        ' decides the result. Because bReturnStringIfNotFound is True, a substring that is not
        ' found leaves the current text unchanged.
        AfterAnySubstrRev = sString
        For iSub = 0 To UBound(a_sSubstrs)
            ' In debug builds, every substring must be non-empty.
            Debug.Assert(a_sSubstrs(iSub) > "")
            AfterAnySubstrRev = AfterSubstrRev(AfterAnySubstrRev, a_sSubstrs(iSub), bMatchCase, True, False)
        Next
    End Function

    'Находит последнюю в массиве последовательность всех символов в строке:
    Function AfterAnySubstrRev2(ByVal sString As String, _
                                ByVal bMatchCase As Boolean, _
                                ByVal bWithSubstr As Boolean, _
                                ByVal ParamArray a_sSubstrs() As String) As String
        Dim iSub As Integer
        ' Unlike AfterAnySubstrRev, each substring is searched in the original string, and the
        ' first one in array order that gives a non-empty tail wins. A match at the very end gives
        ' "" and falls through to the next substring.
        AfterAnySubstrRev2 = ""
        For iSub = 0 To UBound(a_sSubstrs)
            AfterAnySubstrRev2 = AfterSubstrRev(sString, a_sSubstrs(iSub), bMatchCase, False, bWithSubstr)
            If AfterAnySubstrRev2 > "" Then Exit For
        Next
        ' If no substring gave a tail, the whole input is returned.
        If AfterAnySubstrRev2 = "" Then AfterAnySubstrRev2 = sString
    End Function

    'e.g.  AfterPattern("Src\Words\FirstWord1234.doc", "[0-9]")   -> "234.doc"
    '      AfterPattern("Src\Alphabet.doc", "^[^.]*" )            -> ".doc"
    Function AfterPattern(ByVal sString As String, ByVal sPattern As String, _
                          Optional ByVal bMatchCase As Boolean = False, _
                          Optional ByVal lRightIndent As Integer = 0, _
                          Optional ByVal lStart As Integer = 1, _
                          Optional ByVal bReturnStringIfNotFound As Boolean = False, _
                          Optional ByVal bWithPattern As Boolean = False) As String
        Dim lSubstr As Integer, sFromPos As String = ""

        ' A positive return value is taken as the position where the match starts, with the search
        ' beginning at lStart.
        lSubstr = GetPatternIn(sString, sPattern, bMatchCase, lStart)

        If lSubstr > 0 Then
            ' Without bWithPattern, the start moves lRightIndent characters past the match rather
            ' than by the pattern length, so with the default indent of 0 both settings give the
            ' same result.
            sFromPos = Mid(sString, lSubstr + IIf(bWithPattern, 0, lRightIndent))
        Else
            If bReturnStringIfNotFound Then sFromPos = sString
        End If
        AfterPattern = sFromPos
    End Function

    'e.g.  AfterAnyPattern("qwe_rty.sas", False, "[0-9].*", "[a].*", "[.].*") -> ".sas"
    Function AfterAnyPattern(ByVal sString As String, ByVal bMatchCase As Boolean, ByVal ParamArray a_sPatterns() As String) As String
        Dim iPattern As Integer, lSubstr As Integer, sFromPos As String

        ' An empty input returns "" before any pattern is tried.
        If sString = "" Then Return ""
        sFromPos = ""
        For iPattern = 0 To UBound(a_sPatterns)
            ' Patterns are tried in array order from position 1. The first that matches decides
            ' the result, which starts at the match itself, and "" is returned if none matches.
            lSubstr = GetPatternIn(sString, a_sPatterns(iPattern), bMatchCase, 1)
            If lSubstr > 0 Then
                sFromPos = Mid(sString, lSubstr)
                Exit For
            End If
        Next
        AfterAnyPattern = sFromPos
    End Function

    'Находит самый последний паттерн из всех (во всем массиве) 
    'и возвращает всю строку, начиная с его начала.
    ' sString = "Hello My friend  'Cause you know"
    ' ? AfterAnyPatternRev(sString, False, "retf", " .*", "ha") 'Остаётся только " .*"
    ' " My friend  'Cause you know"
    Function AfterAnyPatternRev(ByVal sString As String, _
                                ByVal bMatchCase As Boolean, _
                                ByVal ParamArray a_sPatterns() As String) As String
        Dim iPattern As Integer, lSubstr As Integer, sFromPos As String

        sFromPos = ""
        For iPattern = 0 To UBound(a_sPatterns)
            ' The first pattern in array order that matches wins, even if a later pattern matches
            ' further to the right.
            lSubstr = GetPatternInRev(sString, a_sPatterns(iPattern), bMatchCase)
            If lSubstr > 0 Then
                ' The tail begins one character after the position that GetPatternInRev returns.
                sFromPos = Mid(sString, lSubstr + 1)
                Exit For
            End If
        Next
        AfterAnyPatternRev = sFromPos
    End Function

    'Находит последний паттерн из всех (во всем массиве) 
    'Выводит результаты поиска также, как ф-ции AfterSubstrRev.
    Function AfterAnyPatternsRev(ByVal sString As String, _
                                 ByVal bMatchCase As Boolean, _
                                 ByVal ParamArray a_sPatterns() As String) As String
        Dim iPattern As Integer, sFromPos As String

        sFromPos = ""
        For iPattern = 0 To UBound(a_sPatterns)
            ' Each pattern goes alone to AfterAnyPatternRev. A match that leaves an empty tail is
            ' passed over and the next pattern is tried, where AfterAnyPatternRev would stop and
            ' return "".
            sFromPos = AfterAnyPatternRev(sString, bMatchCase, a_sPatterns(iPattern))
            If sFromPos > "" Then Exit For
        Next
        ' Unlike AfterAnyPatternRev, no match returns the whole input.
        If sFromPos = "" Then sFromPos = sString
        AfterAnyPatternsRev = sFromPos
    End Function

    Function AfterAndBeforeSubstr(ByVal sString As String, _
                                  ByVal sAfterSubstr As String, ByVal sBeforeSubstr As String, _
                        Optional ByVal bMatchCase As Boolean = True, _
                        Optional ByVal bWithStartSubstr As Boolean = False, _
                        Optional ByVal bWithEndSubstr As Boolean = False, _
                        Optional ByVal bReturnStringIfNotFound As Boolean = True, _
                        Optional ByVal lStart As Integer = 1, _
                        Optional ByVal sReturnWhatIfNotFound As String = "" _
                          ) As String
        
        On Error Resume Next

        Dim lSubstr As Integer
        Dim lSubstr2 As Integer
        Dim bEmpty As Boolean

        AfterAndBeforeSubstr = ""
        ' Finds the first start marker at or after lStart; only a match of this marker counts as
        ' found.
        lSubstr = InStr(fNoLess(lStart, 1), sString, sAfterSubstr, _
                        IIf(bMatchCase, CompareMethod.Binary, CompareMethod.Text))
        If lSubstr > 0 Then
            If bWithStartSubstr Then
                AfterAndBeforeSubstr = Mid(sString, lSubstr)
                ' Here the tail still holds the start marker, so the end marker search begins just
                ' past it. "<x>val</x>" with "<x>" and "<" gives the tail "<x>val</x>", finds "<"
                ' at 7 and keeps "<x>val".
                lSubstr2 = InStr(1 + Len(sAfterSubstr), AfterAndBeforeSubstr, sBeforeSubstr, _
                                 IIf(bMatchCase, CompareMethod.Binary, CompareMethod.Text))
            Else
                AfterAndBeforeSubstr = Mid(sString, lSubstr + Len(sAfterSubstr))
                ' Without the start marker, the same input gives the tail "val</x>", "<" at 4 and
                ' the result "val", or "val<" with bWithEndSubstr.
                lSubstr2 = InStr(1, AfterAndBeforeSubstr, sBeforeSubstr, _
                                 IIf(bMatchCase, CompareMethod.Binary, CompareMethod.Text))
            End If
            ' If the end marker is missing, the whole tail after the start marker is returned.
            If lSubstr2 > 0 Then
                AfterAndBeforeSubstr = Left(AfterAndBeforeSubstr, lSubstr2 + IIf(bWithEndSubstr, Len(sBeforeSubstr), 0) - 1)
            End If
            ' bEmpty records that the start marker was found, so an empty text between markers, as
            ' in "<x></x>", stays "" instead of taking the fallback.
            bEmpty = True
        End If

        If AfterAndBeforeSubstr = "" And Not bEmpty Then
            ' A non-empty sReturnWhatIfNotFound takes precedence over bReturnStringIfNotFound.
            If sReturnWhatIfNotFound > "" Then
                AfterAndBeforeSubstr = sReturnWhatIfNotFound
            ElseIf bReturnStringIfNotFound Then
                AfterAndBeforeSubstr = sString
            End If
        End If
    End Function

    Function AfterAndBeforeSubstrRev(ByVal sString As String, _
                                     ByVal sAfterSubstr As String, ByVal sBeforeSubstr As String, _
                            Optional ByVal bMatchCase As Boolean = True, _
                            Optional ByVal bWithsStartSubstr As Boolean = False, _
                            Optional ByVal bWithsEndSubstr As Boolean = False, _
                            Optional ByVal bReturnStringIfNotFound As Boolean = True _
                           ) As String
        AfterAndBeforeSubstrRev = ""
        ' The start marker is taken from the right. A marker at the very end gives "" and is
        ' treated as not found.
        AfterAndBeforeSubstrRev = AfterSubstrRev(sString, sAfterSubstr, bMatchCase, False, bWithsStartSubstr)
        If AfterAndBeforeSubstrRev > "" Then
            ' The tail is then cut by BeforeSubstr using sBeforeSubstr and bWithsEndSubstr.
            AfterAndBeforeSubstrRev = BeforeSubstr(AfterAndBeforeSubstrRev, _
                                      sBeforeSubstr, bMatchCase, 1, True, True, bWithsEndSubstr, 0)
            ' An empty result from either step becomes the whole input if bReturnStringIfNotFound
            ' is set, and "" otherwise.
            If AfterAndBeforeSubstrRev = "" Then
                If bReturnStringIfNotFound Then AfterAndBeforeSubstrRev = sString
            End If
        Else
            If bReturnStringIfNotFound Then AfterAndBeforeSubstrRev = sString
        End If
    End Function

    ' e.g.  SubstringCount(""qwerty \n", ",") = 0
    Function SubstringCount(ByVal sString As String, ByVal sSubstring As String, _
                            Optional ByVal bMatchCase As Boolean = False, _
                            Optional ByRef vInLine_out As Object = Nothing) As Integer

        Dim lSubstr As Integer, lCount As Integer, sLine As String
        ' An empty input returns 0 before any search.
        If sString = "" Then Return 0
        sLine = ""

        ' Any non-Nothing vInLine_out chooses the slower loop below. The Split path counts
        ' non-overlapping matches as the piece count minus one: "a,b,,c" split on "," gives 4
        ' pieces, so the count is 3.
        If vInLine_out Is Nothing Then
            'вариант со SPLIT работает сильно быстрее
            SubstringCount = UBound(Split(sString, sSubstring, , IIf(bMatchCase, _
                    CompareMethod.Binary, CompareMethod.Text)))
        Else
            Do
                ' Each search restarts one character after the last match start, so overlaps are
                ' counted: "aaa" with "aa" counts 2 here but 1 via Split.
                lSubstr = InStr(lSubstr + 1, sString, sSubstring, IIf(bMatchCase, _
                    CompareMethod.Binary, CompareMethod.Text))
                If lSubstr > 0 Then
                    lCount = lCount + 1
                    ' Match positions are joined with "|", e.g. "a,b,c" with "," gives "2|4".
                    sLine = IIf(sLine > "", sLine & "|", "") & lSubstr
                Else
                    Exit Do
                End If
            Loop
            vInLine_out = sLine
            SubstringCount = lCount
        End If
    End Function

    ''' <summary>
    ''' These four wrappers use the default case-insensitive compare, which makes no difference for
    ''' these single punctuation characters.
    ''' </summary>
    Function CountSpaces(ByVal s As String) As Integer
        CountSpaces = SubstringCount(s, " ")
    End Function

    Function CountComma(ByVal s As String) As Integer
        CountComma = SubstringCount(s, ",")
    End Function

    Function CountDot(ByVal s As String) As Integer
        CountDot = SubstringCount(s, ".")
    End Function

    Function CountSemicolon(ByVal s As String) As Integer
        CountSemicolon = SubstringCount(s, ";")
    End Function

    Function SubstringCountInArray(ByVal a_sString() As String, ByVal sSubstring As String, _
                          Optional ByVal bMatchCase As Boolean = False) As Integer

        On Error Resume Next
        Dim sString As String
        ' Items are joined with vbCrLf, so a substring that contains a line break can match across
        ' two items.
        sString = Join(a_sString, vbCrLf)
        SubstringCountInArray = SubstringCount(sString, sSubstring, bMatchCase)
    End Function

    Function RemoveSubstr(ByVal sString As String, _
                                        ByVal sSubstr As String, _
                              Optional ByVal bMatchCase As Boolean = False _
                              ) As String
        ' Start 1 with the default count removes every non-overlapping match in one pass.
        RemoveSubstr = Replace(sString, sSubstr, _
                               "", 1, _
                               , IIf(bMatchCase, CompareMethod.Binary, CompareMethod.Text))
    End Function


    'sString = "Symbol = вместо"
    'RemoveSubstrRev(sString, "вместо", True, 1) ->  "Symbol ="
    'sString = "Symbol = вместо вместо"
    'RemoveSubstrRev(sString, "вместо", True, 1) ->  "Symbol = вместо"
    Function RemoveSubstrRev(ByVal sString As String, _
                             ByVal sSubstr As String, _
                             Optional ByVal bMatchCase As Boolean = False, _
                             Optional ByVal iCount As Integer = -1 _
                            ) As String
        On Error Resume Next

        Dim lPos As Integer, lCount As Integer
        ' Matches are removed from the right, and the string is searched again after each removal,
        ' so a removal can create a new match: "aabb" without "ab" becomes "ab" and then "".
        RemoveSubstrRev = sString

        Do
            lPos = InStrRev(RemoveSubstrRev, sSubstr, , IIf(bMatchCase, _
                CompareMethod.Binary, CompareMethod.Text))
            If lPos > 0 Then
                RemoveSubstrRev = Left(RemoveSubstrRev, lPos - 1) & _
                    Mid(RemoveSubstrRev, lPos + Len(sSubstr))
                lCount = lCount + 1
                ' With -1, or any iCount below 1, the loop runs until no match is left.
                If lCount = iCount And Not iCount = -1 Then Exit Do
            Else
                Exit Do
            End If
        Loop
    End Function

    ''' <summary>
    ''' The parameters are untyped and used late-bound. Items that match become "" but stay in
    ''' place, so ["a","b","c"] minus ["b"] joins to "a  c". Because arrays are reference types, the
    ''' caller's array is changed too.
    ''' </summary>
    Function RemoveArrayItemsByOtherArrayItems(ByVal a_sRemoveFrom, ByVal a_sRemoveWhat) As String
        On Error Resume Next

        Dim iRem1 As Integer, iRem2 As Integer

        For iRem1 = 0 To UBound(a_sRemoveFrom)
            For iRem2 = 0 To UBound(a_sRemoveWhat)
                If a_sRemoveFrom(iRem1) = a_sRemoveWhat(iRem2) Then a_sRemoveFrom(iRem1) = ""
            Next
        Next
        RemoveArrayItemsByOtherArrayItems = Join(a_sRemoveFrom, " ")
    End Function

    Function GetSubstrInQuotes(ByVal sString As String, _
                        Optional ByVal sSingleQuote As String = "'", _
                        Optional ByVal sDoubleQuote As String = """") As String
        Dim iSingle1 As Integer, iSingle2 As Integer, lDiff As Integer
        Dim iDouble1 As Integer, iDouble2 As Integer

        GetSubstrInQuotes = ""
        ' Takes the first pair of single quotes, so "say 'hi' now" gives "hi". A lone quote makes
        ' iSingle2 0, the difference negative and the result empty.
        iSingle1 = InStr(1, sString, sSingleQuote, _
                         CompareMethod.Binary)
        iSingle2 = InStr(iSingle1 + 1, sString, sSingleQuote, _
                         CompareMethod.Binary)
        lDiff = iSingle2 - iSingle1
        If lDiff > 0 Then GetSubstrInQuotes = Mid(sString, iSingle1 + 1, iSingle2 - iSingle1 - 1)

        ' Double quotes are tried only when the single-quote step gave nothing, including an empty
        ' pair ''.
        If GetSubstrInQuotes = "" Then
            iDouble1 = InStr(1, sString, sDoubleQuote, _
                             CompareMethod.Binary)
            iDouble2 = InStr(iDouble1 + 1, sString, sDoubleQuote, _
                             CompareMethod.Binary)
            lDiff = iDouble2 - iDouble1
            If lDiff > 0 Then GetSubstrInQuotes = Mid(sString, iDouble1 + 1, iDouble2 - iDouble1 - 1)
        End If
    End Function

    Function RemoveSubstrInQuotes(ByVal sString As String, _
                        Optional ByVal sQuote As String = """") As String
        Dim i1 As Integer, i2 As Integer, lDif As Integer

        RemoveSubstrInQuotes = ""
        i1 = InStr(1, sString, sQuote, _
                         CompareMethod.Binary)
        i2 = InStr(i1 + 1, sString, sQuote, _
                         CompareMethod.Binary)
        lDif = i2 - i1
        If lDif > 0 Then
            ' The quoted part is removed only if the gap between the quotes is under half the
            ' string's length. "a \"bc\" d" (length 8, quotes at 3 and 6) becomes "a  d" and then
            ' "a d" after the double space is collapsed.
            If lDif < Len(sString) / 2 Then
                RemoveSubstrInQuotes = Left(sString, i1 - 1) & Mid(sString, i2 + 1)
                RemoveSubstrInQuotes = Replace(RemoveSubstrInQuotes, "  ", " ", _
                                        1, , CompareMethod.Binary)
            Else

            End If
        End If
        ' If nothing was removed, or the removal left nothing, the original string is returned.
        If RemoveSubstrInQuotes = "" Then RemoveSubstrInQuotes = sString
    End Function

    Function ReplaceSubstr(ByVal sString As String, _
                               ByVal sFind As String, _
                               ByVal sReplaceWith As String, _
                      Optional ByVal bMatchCase As Boolean = False, _
                      Optional ByVal bAll As Boolean = True) As String
        Dim bBorderLeft As Boolean, bBorderRight As Boolean, sPattern As String
        Dim iCount As Integer, lPos As Integer, lFirst As Integer, lSecond As Integer
        Dim sPart1 As String, sPart2 As String

        sPattern = ""
        ' When sFind starts or ends with a letter, digit or underscore, a negated Like class is
        ' added on that side so only whole-word occurrences match. The match then includes the
        ' left border character, which is why the start below shifts by the left border flag.
        If sFind Like "[A-zА-я0-9_]*" Then
            sPattern = "[!A-zА-я0-9_]" & sPattern
            bBorderLeft = True
        End If
        sPattern = sPattern & sFind
        If sFind Like "*[A-zА-я0-9_]" Then
            sPattern = sPattern & "[!A-zА-я0-9_]"
            bBorderRight = True
        End If
        Do
            ' The search restarts at lPos + 1, so it begins just after the text that was put in.
            lPos = GetPatternIn(sString, sPattern, bMatchCase, lPos + 1)
            If lPos > 0 Then
                ' With a left border, lPos points at the border character, and Left keeps it.
                ' Without one, only the characters before the match are kept.
                lFirst = lPos - IIf(bBorderLeft, 0, 1)
                sPart1 = Left(sString, lFirst)
                ' Skips exactly the length of sFind, so a right border character stays in sPart2.
                ' "a cat sat", "cat" to "dog": lPos 2, sPart1 "a ", lSecond 6, sPart2 " sat",
                ' giving "a dog sat".
                lSecond = lFirst + Len(sFind) + 1
                sPart2 = Mid(sString, lSecond)
                sString = sPart1 & sReplaceWith & sPart2
                ' Moving past the inserted text means a replacement that contains sFind is not
                ' processed again.
                lPos = lFirst + Len(sReplaceWith)
            Else
                Exit Do
            End If
            If Not bAll Then Exit Do
            ' The loop stops after 1000 passes. Each new search starts after the inserted text in
            ' the already rewritten string.
            iCount = iCount + 1
        Loop While iCount <= 999
        ' In debug builds, this stops when the loop reached its pass cap.
        Debug.Assert(iCount < 999)

        ' The border classes need a character on each side, so a match at the very start or end of
        ' the string is missed by the loop and handled here. ReplaceEndSubstr takes bMatchCase as
        ' its second argument.
        If StartsWith(sString, sFind, bMatchCase) Then
            sString = ReplaceStartSubstr(sString, sFind, sReplaceWith, bMatchCase)
        End If
        If EndsWith(sString, sFind, bMatchCase) Then
            sString = ReplaceEndSubstr(sString, bMatchCase, sFind, sReplaceWith)
        End If

        ' When sFind ends in a space and its trimmed form still occurs, a recursive pass replaces
        ' the trimmed form with the same replacement.
        If sFind Like "* " Then
            If sString Like "*" & Trim(sFind) & "*" Then
                sString = ReplaceSubstr(sString, Trim(sFind), sReplaceWith, bMatchCase, bAll)
            End If
        End If

        ReplaceSubstr = sString
    End Function

    Function ReplaceSubstrs(ByVal sString As String, _
                            ByVal bMatchCase As Boolean, _
                            ByVal sReplaceWith As String, _
                            ByVal ParamArray a_sSubstrs() As String) As String

        Dim iSubs As Integer

        ' Replacements run in array order, so a later substring also matches text put in by an
        ' earlier one, including sReplaceWith itself.
        ReplaceSubstrs = sString
        For iSubs = 0 To UBound(a_sSubstrs)
            ReplaceSubstrs = Replace(ReplaceSubstrs, a_sSubstrs(iSubs), _
                                   sReplaceWith, 1, , _
                                   IIf(bMatchCase, CompareMethod.Binary, CompareMethod.Text))
        Next


    End Function

    Function RemoveSubstrs(ByVal sString As String, ByVal bMatchCase As Boolean, _
                ByVal ParamArray a_sSubstrs() As String) As String

        Dim iSubs As Integer

        ' Removals run in sequence, so they can join new matches: "abc" without "b" and then "ac"
        ' becomes "".
        RemoveSubstrs = sString
        For iSubs = 0 To UBound(a_sSubstrs)
            RemoveSubstrs = Replace(RemoveSubstrs, a_sSubstrs(iSubs), _
                                   "", 1, , _
                                   IIf(bMatchCase, CompareMethod.Binary, CompareMethod.Text))
        Next
    End Function

    'RemoveSubstrsByArray например для FilterArraysStr(): FilterArraysStr(a_sSources, "*.doc")
    Function RemoveSubstrsByArray(ByVal sString As String, ByVal bMatchCase As Boolean, _
                ByVal a_sSubstrs As Object) As String

        Dim iSubs As Integer

        ' a_sSubstrs is late-bound and only needs integer indexing and UBound. Count:=-1 removes
        ' every match.
        RemoveSubstrsByArray = sString
        For iSubs = 0 To UBound(a_sSubstrs)
            RemoveSubstrsByArray = Replace(RemoveSubstrsByArray, a_sSubstrs(iSubs), _
                Replacement:="", _
                Count:=-1, _
                Compare:=IIf(bMatchCase, CompareMethod.Binary, CompareMethod.Text) _
                )
        Next
    End Function

    ''' <summary>
    ''' Tries an exact prefix match first, then a UCase comparison when bMatchCase is false:
    ''' "ABCdef" with "abc" gives "def" and sets bWasRemoved_out to True. A string shorter than
    ''' sSubstr never matches.
    ''' </summary>
    <Extension()>
    Function RemoveStartSubstr(ByVal sString As String, _
                               ByVal sSubstr As String, _
                     Optional ByVal bMatchCase As Boolean = False, _
                     Optional ByRef bWasRemoved_out As Boolean = False) As String
        Dim sStart As String

        bWasRemoved_out = False
        RemoveStartSubstr = sString
        sStart = Left(RemoveStartSubstr, Len(sSubstr))
        If sStart = sSubstr Then
            RemoveStartSubstr = Mid(RemoveStartSubstr, Len(sStart) + 1)
            bWasRemoved_out = True
        ElseIf Not bMatchCase Then
            If UCase(sStart) = UCase(sSubstr) Then
                RemoveStartSubstr = Mid(RemoveStartSubstr, Len(sStart) + 1)
                bWasRemoved_out = True
            End If
        End If
    End Function

    Function RemoveStartSubstrs(ByVal sString As String, _
                                ByVal bMatchCase As Boolean, _
                                ByVal ParamArray a_sSubstrs() As String) As String
        Dim iSubs As Integer, sStart As String, sReal As String

        ' Only the first prefix in array order that matches is stripped, then the loop exits:
        ' "xyabc" with "xy" and "x" gives "abc", not "yabc".
        RemoveStartSubstrs = sString
        For iSubs = 0 To UBound(a_sSubstrs)
            sStart = Left(RemoveStartSubstrs, Len(a_sSubstrs(iSubs)))
            sReal = a_sSubstrs(iSubs)
            If sStart = sReal Then
                RemoveStartSubstrs = Mid(RemoveStartSubstrs, Len(sStart) + 1)
                Exit For
            ElseIf Not bMatchCase Then
                If UCase(sStart) = UCase(sReal) Then
                    RemoveStartSubstrs = Mid(RemoveStartSubstrs, Len(sStart) + 1)
                    Exit For
                End If
            End If
        Next
    End Function


End Module

#Region "************** НАМЕСПЕЙСЫ **************"
#End Region
