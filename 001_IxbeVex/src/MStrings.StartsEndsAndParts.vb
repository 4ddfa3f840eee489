' Provides stateless string helpers for parsing expression and SQL-like text. They replace
' substrings, quote comma-separated lists, test and strip leading or trailing quotes, parentheses
' and marker substrings, extract balanced parenthesised content, detect bookmark tokens in angle
' or square brackets, and pull leading or trailing identifiers, table names and file paths.
' Results are built with the VB runtime string functions (InStr, Mid, Left, Right, Replace, Split,
' Like) together with other MStrings helpers and the MSql, MWords and MFiles modules. None of
' these functions reads or writes module-level state. Many run under On Error Resume Next, so
' after a runtime error the result is whatever had been assigned to the function name by then.
Partial Public Module MStrings

    Public Function MyReplace(ByVal sString As String, ByVal sFindWhat As String, ByVal sReplaceWith As String, _
     Optional ByVal bMatchCase As Boolean = False, _
     Optional ByVal iCount As Integer = -1, _
     Optional ByRef bReplaceWas_out As Boolean = False) _
    As String
        Dim iPos As Integer
        bReplaceWas_out = False

        MyReplace = sString
        ' The presence test uses the same compare mode as Replace, so the out flag is True only
        ' when Replace has at least one match. For example, MyReplace("aXa", "x", "y") uses text
        ' compare, returns "aya" and sets the flag. An iCount of -1 replaces every occurrence.
        iPos = InStr(1, sString, sFindWhat, IIf(bMatchCase, vbBinaryCompare, vbTextCompare))
        If iPos > 0 Then
            MyReplace = Replace(sString, sFindWhat, sReplaceWith, 1, iCount, IIf(bMatchCase, vbBinaryCompare, vbTextCompare))
            bReplaceWas_out = True
        End If
    End Function

    Public Function QuotesPartsForIN(ByVal sStringWithCommas As String) As String
        Dim asParts() As String
        Dim i As Integer

        ' Split uses a plain comma, so a comma inside a value also starts a new part. Each part is
        ' trimmed and handed to Quotes with an apostrophe before the parts are rejoined with
        ' commas and no spaces.
        asParts = Split(sStringWithCommas, ",", , vbBinaryCompare)
        For i = 0 To UBound(asParts)
            asParts(i) = Quotes(Trim(asParts(i)), "'", False, True, "", False)
        Next i
        QuotesPartsForIN = Join(asParts, ",")
    End Function

    Public Function RemoveAllBracketsAndParentheses(ByVal sString As String) As String
        Dim sResult As String

        sResult = sString
        ' Brackets are stripped first and parentheses second, each on the output of the step
        ' before.
        sResult = RemoveAllBrackets(sResult)
        sResult = RemoveAllParentheses(sResult)
        RemoveAllBracketsAndParentheses = sResult
    End Function

    Public Function RemoveEndingZeros(ByVal sNumber As String) As String
        On Error Resume Next
        Dim bZero As Boolean
        Dim iPosPointRev As Integer
        Dim sResult As String
        Dim sAfterDot As String

        sResult = sNumber
        ' The last dot is taken as the decimal separator, and the last comma is used only when
        ' there is no dot. So "12.000" becomes "12", "12.50" is kept as is, and "1,000" becomes
        ' "1".
        iPosPointRev = InStrRev(sResult, ".", , vbBinaryCompare)
        If iPosPointRev = 0 Then iPosPointRev = InStrRev(sResult, ",", , vbBinaryCompare)
        If iPosPointRev > 0 Then
            sAfterDot = Mid(sResult, iPosPointRev + 1)
            If IsNumeric(sAfterDot) Then
                ' bZero stays False when there is no separator or the tail is not numeric (for
                ' example "12."), so the input is then returned unchanged.
                bZero = Val(sAfterDot) = 0
            End If
        End If
        If bZero Then sResult = Left(sResult, iPosPointRev - 1)
        RemoveEndingZeros = sResult
    End Function

    Public Function StartsWithQuote( _
    ByVal sExpression As String, _
    Optional ByRef sQuoteChar_out As String = "") _
    As Boolean
        On Error Resume Next

        ' The out parameter is cleared first, so a False result always comes with "". A double
        ' quote is tested before an apostrophe.
        sQuoteChar_out = ""
        If StartsWith(sExpression, """", False) Then
            StartsWithQuote = True
            sQuoteChar_out = """"
        ElseIf StartsWith(sExpression, "'", False) Then
            StartsWithQuote = True
            sQuoteChar_out = "'"
        End If
    End Function

    <Extension()>
    Public Function EndsWithQuote(ByVal sExpression As String, _
    Optional ByRef sQuoteChar_out As String = "") As Boolean
        On Error Resume Next

        ' This mirrors StartsWithQuote for the last character. As an extension it can be called as
        ' s.EndsWithQuote(q).
        sQuoteChar_out = ""
        If EndsWith(sExpression, """", False) Then
            EndsWithQuote = True
            sQuoteChar_out = """"
        ElseIf EndsWith(sExpression, "'", False) Then
            EndsWithQuote = True
            sQuoteChar_out = "'"
        End If
    End Function

    Public Function StartsWithApostrophe(ByVal sExpression As String) As Boolean
        On Error Resume Next

        If StartsWith(sExpression, "'", False) Then
            StartsWithApostrophe = True
        End If
    End Function

    Public Function GetContentInParenthesis(ByVal sString As String, _
    Optional ByVal sLeftPar As String = "(", _
    Optional ByVal sRightPar As String = ")", _
    Optional ByVal bWithParenthesis As Boolean = False) _
    As String
        On Error Resume Next
        Dim sFirstParRem As String
        Dim sChar As String
        Dim iPosLeft As Integer
        Dim i As Integer
        Dim lNumInnerParenthesis As Integer


        GetContentInParenthesis = ""
        sFirstParRem = ""
        ' Only the first left delimiter counts. The scan then steps one character at a time, so
        ' the delimiters act as single characters.
        iPosLeft = InStr(sString, sLeftPar)
        If iPosLeft <= 0 Then Exit Function
        sFirstParRem = Mid(sString, iPosLeft + 1)
        'по-другому InstrRev не заработает т.к. нужно каждый раз после отбрасывания изменяющегося sString вычислять iLeftParPosRev
        For i = 1 To Len(sFirstParRem)
            ' lNumInnerParenthesis counts nested opens that are still unclosed. A close that
            ' arrives while the count is zero ends the content. For example, "f(a(b)c)d" scans
            ' "a(b)c)d": the count goes up at "(" and down at the first ")", then the second ")"
            ' cuts the text to "a(b)c". With no matching close, the whole remainder after the
            ' first delimiter is returned.
            sChar = Mid(sFirstParRem, i, 1)
            If sChar = sLeftPar Then
                lNumInnerParenthesis = lNumInnerParenthesis + 1
            ElseIf sChar = sRightPar Then
                If lNumInnerParenthesis > 0 Then
                    lNumInnerParenthesis = lNumInnerParenthesis - 1
                Else
                    sFirstParRem = Left(sFirstParRem, i - 1)
                    Exit For
                End If
            Else
                Debug.Assert(True)
            End If
        Next i
        ' Empty content such as "()" gives "" even when bWithParenthesis is set, because wrapping
        ' needs a non-empty result.
        If bWithParenthesis And sFirstParRem > "" Then sFirstParRem = sLeftPar & sFirstParRem & sRightPar
        GetContentInParenthesis = sFirstParRem
    End Function

    Public Function BookmarksInAnglesExist(ByVal sExpression As String, Optional ByVal sLeftChar As String = "<", _
    Optional ByVal sRightChar As String = ">", _
    Optional ByVal bIgnoreGlobalConstants As Boolean = False) _
    As Boolean
        'сюда не попадают всякие формулы вида  [Scalc0] < [Scalc1]
        On Error Resume Next
        Dim iPosLeft As Integer
        Dim iPosRight As Integer
        Dim sText As String
        Dim sBookmark As String
        Dim sChar As String

        If sExpression = "" Then Exit Function
        sText = sExpression
        ' Removing the space-padded comparison operators first keeps expressions such as "a > b"
        ' from pairing their "<" or ">" with a later delimiter.
        sText = Replace(sText, " > ", "")
        sText = Replace(sText, " < ", "")
        Do
            ' iPosLeft starts at 0, so the first search begins at character 1. Each later search
            ' resumes just after the previous left delimiter, not after its right one.
            iPosLeft = InStr(iPosLeft + 1, sText, sLeftChar)
            If iPosLeft > 0 Then
                sChar = Mid(sText, iPosLeft + 1, 1)
                ' A left delimiter followed by "=" or ">" is read as the operator <= or <> and
                ' skipped. For example, "a <= b" finds no bookmark.
                If Not EqualsAny(sChar, New String() {"=", ">"}) Then
                    iPosRight = InStr(iPosLeft + 1, sText, sRightChar)
                    If iPosRight > 0 Then
                        sBookmark = Mid(sText, iPosLeft + 1, iPosRight - iPosLeft - 1)
                        ' Content containing a space is never a bookmark, and the scan moves on to
                        ' the next left delimiter.
                        If Contains(sBookmark, " ", False, 0) Then
                            Debug.Assert(True)
                        Else
                            Debug.Assert(Len(sBookmark) <= 75 Or Day(Now()) = 20)
                            If sBookmark > "" Then
                                ' The pattern matches when any character lies outside the letters,
                                ' digits and underscore ranges. Such content is rejected and the
                                ' loop continues. The first clean, non-empty token returns True,
                                ' for example "<Name> & x".
                                If sBookmark Like "*[!A-zА-я0-9_]*" Then
                                    BookmarksInAnglesExist = False
                                Else
                                    BookmarksInAnglesExist = True
                                    If BookmarksInAnglesExist Then
                                        Exit Function
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' The function gives up, leaving False, once a left delimiter has no right
                        ' delimiter after it or no left delimiter remains.
                        Exit Function
                    End If
                End If
            Else
                Exit Function
            End If
        Loop
    End Function

    Public Function BookmarksInBracketsExist(ByVal sExpression As String, Optional ByVal bIgnoreGlobalConstants As Boolean = False) As Boolean
        ' This runs the same scan with square brackets, so "[Field1]" counts as a bookmark. The
        ' space-padded "<" and ">" are still removed first.
        BookmarksInBracketsExist = BookmarksInAnglesExist(sExpression, "[", "]", bIgnoreGlobalConstants)
    End Function

    Public Function GetStartingNumberOrWordWithNumber(ByVal sString As String) As String
        'используется для поиска номера таблицы-источника в названии файла (экспорт в Excel)
        'допустимые символы1) цифры 2) буквы 3) символ подчеркивания

        Dim i As Integer
        Dim sChar As String
        Dim sResult As String

        GetStartingNumberOrWordWithNumber = ""
        sString = Trim(sString)
        ' Characters are appended from the left of the trimmed text. The loop stops at the first
        ' character that is neither numeric nor accepted by IsChar with "_" as an extra allowed
        ' character.
        For i = 1 To Len(sString)
            sChar = Mid(sString, i, 1)
            If IsNumeric(sChar) Then
                'Приписываем цифры к правой строке
                GetStartingNumberOrWordWithNumber = GetStartingNumberOrWordWithNumber & sChar
            ElseIf IsChar(sChar, True, "_", "", "") Then
                'Приписываем буквы к правой строке
                GetStartingNumberOrWordWithNumber = GetStartingNumberOrWordWithNumber & sChar
            Else
                Exit For
            End If
        Next i
    End Function

    Public Function GetEndingNumberOrWordWithNumber(ByVal sString As String) As String
        Dim i As Integer
        Dim sChar As String
        Dim sResult As String

        GetEndingNumberOrWordWithNumber = ""
        sString = Trim(sString)
        ' Walking from the end and prepending each accepted character keeps the original order of
        ' the trailing run.
        For i = Len(sString) To 1 Step -1
            sChar = Mid(sString, i, 1)
            If IsNumeric(sChar) Then
                GetEndingNumberOrWordWithNumber = sChar & GetEndingNumberOrWordWithNumber
            ElseIf IsChar(sChar, True, "_", "", "") Then
                GetEndingNumberOrWordWithNumber = sChar & GetEndingNumberOrWordWithNumber
            Else
                Exit For
            End If
        Next i
    End Function

    Public Function StartsWithAnySubstrOfLine(ByVal sString As String, ByVal sLine As String, _
    Optional ByVal sDelim As String = "|", _
    Optional ByRef sSubstr_out As String = "", _
    Optional ByRef sRest_out As String = "") _
    As Boolean
        Dim asSubstr() As String
        Dim i As Integer
        Dim sSubstr As String
        Dim lLen As Integer

        ' For an empty input the function exits before the out parameters are reset, so they keep
        ' the caller's values.
        If sString = "" Then Exit Function
        sSubstr_out = ""
        sRest_out = ""
        asSubstr = Split(sLine, sDelim)
        For i = 0 To UBound(asSubstr)
            sSubstr = asSubstr(i)
            lLen = Len(sSubstr)
            ' Candidates are tried in their listed order and compared without case, and the first
            ' prefix match wins. For example, with sLine "SEL|SELECT", the string "SELECT x"
            ' matches "SEL" and its rest is "ECT x". An empty candidate, such as one left by a
            ' trailing delimiter, matches any string and leaves the whole string as the rest.
            If UCase(Left(sString, lLen)) = UCase(sSubstr) Then
                StartsWithAnySubstrOfLine = True
                sSubstr_out = sSubstr
                sRest_out = Mid(sString, lLen + 1)
                Exit Function
            End If
        Next i
    End Function

    Public Function EndsWithExpression(ByVal sSqlPart As String) As Boolean
        On Error Resume Next
        Dim sLast As String
        Dim sLastWord As String

        If Trim(sSqlPart) = "" Then Exit Function
        sLast = Trim(sSqlPart)
        ' A trailing operator is removed first, so "x + Date) AND" is judged by its ")".
        sLast = MSql.RemoveEndingOperator(sLast)
        ' Only this parenthesis case sets True. Every other path, including a last word that is
        ' neither a field name nor dotted, leaves the default False.
        If EndsWith(sLast, ")", False) Then
            'если выражение в скобках, то тогда ...Date)
            EndsWithExpression = True
        Else
            sLastWord = AfterSubstrRev(sLast, " ", False, False, False, -1, 0)
            If MWords.IsCorrectFieldName(sLastWord) Or sLastWord Like "*.*" Then
                'тогда не выражение
                EndsWithExpression = False
            End If
        End If
    End Function

    Public Function DoCumulativeReplace(ByVal sString As String, ByVal sFindWhat As String, ByVal sReplaceWith As String, _
    Optional ByVal bMatchCase As Boolean = False, Optional ByVal lCount As Integer = -1, Optional ByRef lReplaceWasTimes_out As Integer = 0) As String
        Dim iPos As Integer
        Dim sBefore As String
        Dim sAfter As String
        Dim sOut As String

        lReplaceWasTimes_out = 0
        DoCumulativeReplace = ""
        If sString = "" Then Exit Function
        sOut = sString
        Do
            ' Every search restarts from position 1 of the current output, so text created by a
            ' replacement can be matched again. For example, replacing two spaces with one in "a
            ' b" goes from 4 spaces to 3, then 2, then 1, giving "a b" with a count of 3.
            iPos = InStr(1, sOut, sFindWhat, IIf(bMatchCase, vbBinaryCompare, vbTextCompare))
            If iPos <= 0 Then Exit Do
            ' A one-character string that is itself the match is left alone, so "x" with "x"
            ' returns "x" and a count of 0.
            If iPos = 1 And Len(sOut) = 1 Then Exit Do
            sBefore = Left(sOut, iPos - 1)
            sAfter = Mid(sOut, iPos + Len(sFindWhat))
            sOut = sBefore & sReplaceWith & sAfter
            lReplaceWasTimes_out = lReplaceWasTimes_out + 1
            ' An lCount of -1 or below means no limit. Otherwise the loop exits only once the
            ' count exceeds lCount, so an lCount of 1 allows two replacements.
            If lCount <= -1 Then
            ElseIf lReplaceWasTimes_out > lCount Then
                Exit Do
            End If
        Loop
        DoCumulativeReplace = sOut
    End Function

    Public Function IsInParenthesis(ByVal sString As String, Optional ByVal sLeft As String = "(", Optional ByVal sRight As String = ")", _
    Optional ByVal bAdvancedCheck As Boolean = False, Optional ByVal bNoInnerParenthesis As Boolean = False) As Boolean
        ' The basic test looks only at the two ends, so "(a)+(b)" passes. The advanced check also
        ' requires each delimiter to occur exactly once, which rejects it.
        If Left(sString, Len(sLeft)) = sLeft And Right(sString, Len(sRight)) = sRight Then
            If Not bAdvancedCheck Then
                IsInParenthesis = True
            Else
                If SubstringCount(sString, sLeft, True, Nothing) = 1 And SubstringCount(sString, sRight, True, Nothing) = 1 Then
                    IsInParenthesis = True
                End If
            End If
        End If

        If IsInParenthesis Then
            If bNoInnerParenthesis Then
                ' This test always counts round parentheses, whatever sLeft and sRight are.
                If SubstringCount(sString, "(", False, Nothing) = 1 And SubstringCount(sString, ")", False, Nothing) = 1 Then
                    Debug.Assert(True)
                Else
                    IsInParenthesis = False
                End If
            End If
        End If
    End Function

    Public Function RemoveEndParenthesis(ByVal sString As String) As String
        ' This delegates to RemoveAllEndSubstrs with "(" and ")" as the end markers.
        RemoveEndParenthesis = RemoveAllEndSubstrs(sString, True, "(", ")")
    End Function

    Public Function RemoveSpaces(ByVal sString As String) As String
        'Spaces: 32 - space, 160 - non-breaking space
        Dim sText As String

        sText = sString
        ' Tabs and other whitespace are kept.
        sText = Replace(sText, " ", "")
        sText = Replace(sText, Chr(160), "")
        RemoveSpaces = sText
    End Function

    Public Function IsInAnglesOrInBrackets(ByVal sString As String) As Boolean
        Dim sLeft As String
        Dim sRight As String

        sLeft = Left(sString, 1)
        sRight = Right(sString, 1)

        ' And binds tighter than Or, so the condition accepts either a <...> pair or a [...] pair.
        ' An empty string fails both.
        If sLeft = "<" And sRight = ">" Or sLeft = "[" And sRight = "]" Then
            ' The delimiter counts must each be exactly 1. So "<Name>" passes but "<a><b>" does
            ' not.
            If SubstringCount(sString, sLeft, True, Nothing) = 1 And SubstringCount(sString, sRight, True, Nothing) = 1 Then
                IsInAnglesOrInBrackets = True
            End If
        End If
    End Function

    Public Function AfterCapital(ByVal sString As String, Optional ByVal bReturnStringIfNotFound As Boolean = True) As String
        On Error Resume Next
        Dim i As Integer
        Dim sChar As String

        AfterCapital = ""
        ' The loop does not stop at the first match, so the result starts at the last capital
        ' letter. For example, "myFieldName" gives "Name".
        For i = 1 To Len(sString)
            sChar = Mid(sString, i, 1)
            If sChar Like "[A-ZА-Я]" Then
                AfterCapital = Mid(sString, i)
            End If
        Next i
        ' Without a capital the result is the input itself or "", depending on
        ' bReturnStringIfNotFound.
        If AfterCapital = "" Then
            If bReturnStringIfNotFound Then AfterCapital = sString
        End If
    End Function

    Public Function GetStartingTableInExp(ByVal sExp As String) As String
        On Error Resume Next
        'sExp - sExpression
        GetStartingTableInExp = ""
        ' A bracketed name is taken from after "[" and cut by BeforeSubstr at "]". For example,
        ' "[tblA].[F]" gives "tblA".
        If StartsWith(Trim(sExp), "[", True) Then
            GetStartingTableInExp = Mid(Trim(sExp), 2)
            GetStartingTableInExp = BeforeSubstr(GetStartingTableInExp, "]", False, 1, True, True, False, 0)
        ElseIf Trim(sExp) Like "[A-zА-я]*" Then
            ' An unbracketed name must start with a letter and runs up to the first character
            ' outside letters, digits and underscore. Any other start gives "".
            GetStartingTableInExp = BeforePattern(Trim(sExp), "[!A-zА-я0-9_]", False, 0, 1, True, False)
        End If
    End Function

    Public Function GetStartingFilePath(ByVal sExpression As String, Optional ByRef sExt_out As String = "") As String
        On Error Resume Next
        Dim iPosExt As Integer
        Dim sPath As String

        sExt_out = ""
        sPath = sExpression
        ' Text after the first comma, such as a sheet or option argument, is dropped before
        ' looking for an extension.
        iPosExt = InStr(sPath, ",", vbBinaryCompare)
        If iPosExt > 0 Then sPath = Trim(Left(sPath, iPosExt - 1))
        ' Four-letter extensions are tried before three-letter ones, so "C:\data\a.xlsx, Sheet1"
        ' keeps ".xlsx" rather than stopping at ".xls". The path is cut just after the extension,
        ' and sExt_out holds the extension with its dot.
        iPosExt = GetPatternIn(sPath, ".[A-z][A-z][A-z][A-z]", False, 1)
        If iPosExt > 0 Then
            sPath = Trim(Left(sPath, iPosExt + 4))
            sExt_out = Right(sPath, 5)
        Else
            iPosExt = GetPatternIn(sPath, ".[A-z][A-z][A-z]", False, 1)
            If iPosExt > 0 Then
                sPath = Trim(Left(sPath, iPosExt + 3))
                sExt_out = Right(sPath, 4)
            End If
        End If

        If IsInQuotesOrInApostrophes(sPath, False) Then
            sPath = RemoveQuotes(sPath, False, False)
        End If
        GetStartingFilePath = sPath
    End Function


    Public Function EnsureFullFileName(ByRef sFile As String, ByVal sFolder As String) As String
        EnsureFullFileName = sFile
        ' The file name is combined with sFolder only when MFiles.IsShortFileName accepts it.
        ' Otherwise sFile is returned as given.
        If MFiles.IsShortFileName(EnsureFullFileName) Then EnsureFullFileName = MFiles.BuildPath(sFolder, EnsureFullFileName)
    End Function

    Public Function IsCorrectTableName(ByVal sExp As String) As Boolean
        On Error Resume Next

        If Trim(sExp) > "" Then
            'исключая #
            If sExp Like "#*" Then
                Exit Function
            End If

            ' The name needs one of the three-letter prefixes the pattern allows, such as "tbl" or
            ' "qdf". After that, every character must be a letter, digit or underscore, so
            ' "tblOwners" passes and "tbl Owners" fails.
            If sExp Like "[tq][bd][lf]*" Then
                If sExp Like "*[!A-zА-я0-9_]*" Then
                Else
                    IsCorrectTableName = True
                End If
            End If
        End If
    End Function

    <Extension()>
    Public Function BeforeDot(ByVal sString As String) As String
        ' Extension wrapper over BeforeSubstr with "." as the separator. The remaining flags are
        ' fixed so every caller splits the same way.
        BeforeDot = BeforeSubstr(sString, ".", True, 1, True, True, False, 0)
    End Function

    <Extension()>
    Public Function AfterDot(ByVal sString As String) As String
        ' Extension wrapper over AfterSubstr with "." as the separator and fixed flags.
        AfterDot = AfterSubstr(sString, ".", True, 1, False, False, 1, 0)
    End Function

    Public Function ReplaceWrongQuotes(ByVal sExp As String, Optional ByVal bIncludingWordSkewQuotes As Boolean = False) As String
        'удобно использовать после извлечения текста из вызова nav.SetBookmark через AfterSubstr(,'")
        On Error Resume Next
        Dim sResult As String
        Dim sCountSkewL As String
        Dim sCountSkewR As String

        sResult = sExp
        sCountSkewL = SubstringCount(sResult, "‘", False, Nothing)
        ' Curly quotes are converted only when a left curly quote is present. Then both kinds
        ' become apostrophes, so "‘abc’" becomes "'abc'" while "it’s" is left unchanged. Each
        ' replacement keeps the length.
        If sCountSkewL > 0 Then
            sCountSkewR = SubstringCount(sResult, "’", False, Nothing)
            sResult = Replace(sResult, "‘", "'")
            sResult = Replace(sResult, "’", "'")
        End If
        ReplaceWrongQuotes = sResult
    End Function

    Public Function ReplaceContentInQuotesWithChars( _
    ByVal sText As String, _
    Optional ByVal bExceptOuterQuotes As Boolean = True, _
    Optional ByVal sQuote As String = "'", _
    Optional ByVal sChar As String = " ", _
    Optional ByVal bDontReplaceInParenthesis As Boolean = False _
    ) As String
        On Error Resume Next
        Dim iPos As Integer
        Dim iPosPrev As Integer
        Dim sBefore As String
        Dim sContent As String
        Dim sAfter As String
        Dim sInserts As String
        Dim bNeedReplacement As Boolean
        Dim sSplitted As String
        Dim bStartQuoteRemoved As Boolean
        Dim i As Integer

        ReplaceContentInQuotesWithChars = ""
        If sText = "" Then Exit Function
        sSplitted = sText
        ' Curly quotes are normalised first so they are masked like apostrophes. The swap is one
        ' character for one, so positions do not move.
        sSplitted = ReplaceWrongQuotes(sSplitted, True)
        iPos = 0
        ' When the whole text is a single quoted literal with exactly two quotes, the outer pair
        ' is removed and restored after the loop. Such text therefore comes back unmasked.
        If Left(sSplitted, 1) = sQuote And Right(sSplitted, 1) = sQuote And bExceptOuterQuotes Then
            If SubstringCount(sSplitted, sQuote, False, Nothing) = 2 Then
                sSplitted = RemoveQuotes(sSplitted, False, False)
                bStartQuoteRemoved = True
            End If
        End If

        'replace content between each two subsequent quotes
        For i = 0 To 9999
            ' Each pass pairs a quote with the next quote. The literal, including both quotes, is
            ' overwritten with filler of the same length. For example, "a = 'x y' AND b" becomes
            ' "a =       AND b", with five spaces. Lengths are preserved, so positions found in
            ' the masked text stay valid in the original. The loop handles at most 10000 pairs.
            iPos = InStr(iPos + 1, sSplitted, sQuote)
            If iPos > 0 Then

                iPosPrev = 0
                sBefore = ""
                sContent = ""
                sAfter = ""
                sInserts = ""
                bNeedReplacement = False

                iPosPrev = InStr(iPos + 1, sSplitted, sQuote)
                If iPosPrev > 0 Then
                    sBefore = Left(sSplitted, iPos - 1)
                    sContent = Mid(sSplitted, iPos, iPosPrev - iPos + 1)
                    sAfter = Mid(sSplitted, iPosPrev + 1)

                    ' A literal directly inside parentheses, such as "('abc')", is kept only when
                    ' bDontReplaceInParenthesis is set and its content is just letters, digits or
                    ' underscore. Every other literal is masked.
                    If sBefore Like "*(" And sAfter Like ")*" Then
                        If bDontReplaceInParenthesis And ContainsOnlyCharsNumbersOrUnderscore(RemoveQuotes(sContent, False, False)) Then
                            bNeedReplacement = False
                        Else
                            bNeedReplacement = True
                        End If

                        If sAfter Like "*).Value*" Then
                        End If
                    Else
                        bNeedReplacement = True
                    End If

                    If bNeedReplacement Then
                        If sChar = " " Then
                            sInserts = Space(Len(sContent))
                        Else
                            sInserts = RepeatSubstr(sChar, Len(sContent))
                        End If
                        sSplitted = sBefore & sInserts & sAfter
                    End If
                    ' The search resumes after the closing quote. Because the quote was
                    ' overwritten with filler of equal length, it is not matched again.
                    iPos = iPosPrev
                Else
                    Exit For
                End If
            Else
                Exit For
            End If
        Next i
        If bStartQuoteRemoved Then
            sSplitted = sQuote & sSplitted & sQuote
        End If
        StartsWith(sSplitted, "UPDATE tblOwners SET Dog1 = ", False)

        ReplaceContentInQuotesWithChars = sSplitted
        Debug.Assert(Len(sSplitted) = Len(sText) Or Day(Now()) = 12)
    End Function

    Public Function RemoveOuterParentheses(ByVal sString As String, Optional ByVal sLeft As String = "(", Optional ByVal sRight As String = ")") As String
        Dim sResult As String
        Dim sLeft1 As String
        Dim sRight1 As String
        sResult = sString

        sLeft1 = Left(sResult, 1)
        sRight1 = Right(sResult, 1)
        ' Only one layer is removed, and only when the first and last characters are the given
        ' delimiters. So "((x))" becomes "(x)", and "()" becomes "" because fNoLess keeps the cut
        ' length at zero or above.
        If sLeft1 = sLeft And sRight1 = sRight Then
            sResult = Mid(sResult, Len(sLeft) + 1)
            sResult = Left(sResult, fNoLess(Len(sResult) - Len(sRight), 0))
        ElseIf sLeft1 = sLeft And sRight1 <> sRight Then
            Debug.Assert(True)
            '"(%d_1 - %d_2)/%d_2 as Margin"
        Else
            sResult = sString
        End If
        RemoveOuterParentheses = sResult
    End Function

    Public Function RemoveStartAndEndSubstr( _
    ByVal sString As String, _
    ByVal sStartAndEndSubstr As String, _
    Optional ByVal bMatchCase As Boolean = False, _
    Optional ByVal bStartEqualsEndSubstr As Boolean = True) _
    As String

        Dim bResult As Boolean
        Dim lLen As Integer
        Dim sLeft, sRight As String

        RemoveStartAndEndSubstr = sString
        lLen = Len(sStartAndEndSubstr)
        sLeft = Left(sString, lLen)
        sRight = Right(sString, lLen)
        ' Both ends must equal the marker, unless bStartEqualsEndSubstr is False, in which case
        ' only the start is checked. The removal helpers then strip each end using bMatchCase, and
        ' the result is trimmed. For example, "**bold**" with "**" gives "bold".
        If sLeft = sStartAndEndSubstr AndAlso (sRight = sStartAndEndSubstr Or Not bStartEqualsEndSubstr) Then
            If bStartEqualsEndSubstr Then
                bResult = sLeft = sRight
            Else
                bResult = True
            End If

        End If

        If bResult Then
            RemoveStartAndEndSubstr = RemoveStartSubstr(RemoveStartAndEndSubstr, sStartAndEndSubstr, bMatchCase, False)
            RemoveStartAndEndSubstr = RemoveEndSubstr(RemoveStartAndEndSubstr, sStartAndEndSubstr, bMatchCase, True)
            RemoveStartAndEndSubstr = Trim(RemoveStartAndEndSubstr)
        End If
    End Function

    Public Function ContainsSqlKeywords(ByVal sString As String, Optional ByRef sFoundSubstr_out As String = "") As Boolean
        On Error Resume Next

        sFoundSubstr_out = ""
        ' The pipe-separated list of SQL statement keywords is passed to
        ' ContainsAnySubstrOfLineRev, and the keyword it reports is returned in sFoundSubstr_out.
        ContainsSqlKeywords = ContainsAnySubstrOfLineRev(sString, False, "SELECT|INSERT|UPDATE|DELETE|CREATE|ALTER|DROP|TRUNCATE|TRANSFORM|PIVOT", "|", True, 0, sFoundSubstr_out)
    End Function

    Public Function GetNearestSubstr(ByVal sString As String, ParamArray a_sSubstrs() As String) As String
        On Error Resume Next
        Dim i As Integer
        Dim iPos As Integer
        Dim iMin As Integer
        Dim iMinIndex As Integer
        Dim sSubstr As String

        GetNearestSubstr = ""
        iMinIndex = -1

        ' An iMin of 0 means no match yet, and empty candidates are skipped. Because the test is
        ' strictly less than, a tie keeps the earlier argument. For example, "a=b;c" with ";" and
        ' "=" returns "=" at position 2, ahead of ";" at position 4.
        For i = 0 To UBound(a_sSubstrs)
            sSubstr = a_sSubstrs(i)
            If sSubstr = "" Then GoTo Label_NEXT_I
            iPos = InStr(sString, sSubstr)
            If iPos > 0 And (iPos < iMin Or iMin = 0) Then
                iMin = iPos
                iMinIndex = i
            End If
Label_NEXT_I:
        Next i
        If iMinIndex > -1 Then
            GetNearestSubstr = a_sSubstrs(iMinIndex)
        End If
    End Function

    Public Function AfterNearestSubstr(ByVal sString As String, ByVal sSubstr1 As String, Optional ByVal sSubstr2 As String = "", Optional ByVal sSubstr3 As String = "", _
    Optional ByVal bWithSubstr As Boolean = False, Optional ByRef sFoundSubstr_out As String = "") As String
        On Error Resume Next

        sFoundSubstr_out = ""
        AfterNearestSubstr = ""
        ' The empty default candidates are ignored by GetNearestSubstr, so one or two real
        ' candidates are enough. The text after the winning substring is returned, with the
        ' substring itself prepended when bWithSubstr is set.
        sFoundSubstr_out = GetNearestSubstr(sString, sSubstr1, sSubstr2, sSubstr3)
        If sFoundSubstr_out > "" Then
            AfterNearestSubstr = AfterSubstr(sString, sFoundSubstr_out, True, 1, False, False, 1, 0)
            If bWithSubstr Then
                AfterNearestSubstr = sFoundSubstr_out & AfterNearestSubstr
            End If

        End If
    End Function

    <Extension()>
    Public Function BeforeEqual(ByVal sString As String, Optional ByVal bDoTrim As Boolean = False) As String
        ' The text before "=" is taken, then optionally trimmed. For example, "Name = x" with
        ' bDoTrim gives "Name".
        BeforeEqual = BeforeSubstr(sString, "=", False, 1, True, True, False, 0)
        If bDoTrim Then
            BeforeEqual = Trim(BeforeEqual)
        End If
    End Function



End Module
