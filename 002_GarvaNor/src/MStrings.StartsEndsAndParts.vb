' Helpers for matching, cutting and reshaping text, mostly SQL-like expressions, file paths and
' delimited value lists. Most searches split a delimited line into candidates, test them in line
' order and stop at the first hit. They report that hit through ByRef "_out" parameters, which are
' reset on entry. Word boundaries come from Like patterns whose class A-z plus А-я, digits and
' underscore covers Latin and Cyrillic word characters. Functions that start with On Error Resume
' Next skip failing statements and return whatever the result held at that point.
Imports GarvaNor.MChars
Imports GarvaNor.MCounters
Imports GarvaNor.MFiles
Imports GarvaNor.MQuotes
Imports GarvaNor.MSql
Imports GarvaNor.MWords

Partial Public Module MStrings

    ''' <summary>
    ''' Returns True when sString contains any piece of sLine split by sDelim. lIn_out gets the
    ''' 1-based position and sFoundSubstr_out gets the piece. Example: sString "SELECT a FROM b",
    ''' sLine "from;where", bMatchCase False gives True, position 10, piece "from". A trailing
    ''' delimiter yields an empty piece, and InStr finds an empty string at position 1.
    ''' </summary>
    Function ContainsAnySubstrOfLine(ByVal sString As String, ByVal bMatchCase As Boolean, ByVal sLine As String, _
        Optional ByVal sDelim As String = ";", Optional ByVal bWholeWord As Boolean = False, _
        Optional ByRef lIn_out As Integer = 0, Optional ByRef sFoundSubstr_out As String = "") As Boolean

        On Error Resume Next
        ' Outputs are cleared first, so a False result from the empty-string exit leaves them at 0
        ' and "".
        lIn_out = 0
        sFoundSubstr_out = ""
        If sString = "" Then
            ContainsAnySubstrOfLine = False
            Exit Function
        End If

        Dim asLine() As String, i As Integer
        Dim sCell As String
        Dim bOk As Boolean
        asLine = Split(sLine, sDelim)
        For i = 0 To UBound(asLine)
            sCell = asLine(i)
            If Not bWholeWord Then
                ' Binary comparison is case-sensitive; Text comparison ignores case.
                lIn_out = InStr(1, sString, sCell, IIf(bMatchCase, CompareMethod.Binary, CompareMethod.Text))
                If lIn_out > 0 Then
                    bOk = True
                    sFoundSubstr_out = sCell
                    Exit For
                End If
            Else
                ' The negated class marks the characters that may stand next to the piece for it
                ' to count as a whole word.
                If ContainsWholeWord(sString, sCell, bMatchCase, "[!A-zА-я0-9_]", lIn_out, "", "") Then
                    bOk = True
                    sFoundSubstr_out = sCell
                    Exit For
                End If
            End If
        Next

        ' On failure in the substring branch lIn_out ends as 0, the value from the last piece
        ' tried.
        Return bOk

    End Function


    ''' <summary>
    ''' Same contract as ContainsAnySubstrOfLine, but each piece is found by InStrRev, so lIn_out is
    ''' its last occurrence. In whole-word mode only that last occurrence is tested. If it is
    ''' embedded in a longer word, the piece is rejected even when an earlier occurrence stands
    ''' alone.
    ''' </summary>
    Function ContainsAnySubstrOfLineRev(ByVal sString As String, ByVal bMatchCase As Boolean, ByVal sLine As String, _
        Optional ByVal sDelim As String = ";", Optional ByVal bWholeWord As Boolean = False, _
        Optional ByRef lIn_out As Integer = 0, Optional ByRef sFoundSubstr_out As String = "") As Boolean

        On Error Resume Next
        lIn_out = 0
        sFoundSubstr_out = ""
        If sString = "" Then
            ContainsAnySubstrOfLineRev = False
            Exit Function
        End If

        Dim asLine() As String, i As Integer
        Dim sLeftPart As String, sRightPart As String
        Dim sCell As String
        Dim bOk As Boolean
        asLine = Split(sLine, sDelim)
        For i = 0 To UBound(asLine)
            sCell = asLine(i)
            lIn_out = InStrRev(sString, sCell, , IIf(bMatchCase, CompareMethod.Binary, CompareMethod.Text))
            If lIn_out > 0 Then
                If Not bWholeWord Then
                    bOk = True
                    sFoundSubstr_out = sCell
                    Exit For
                Else
                    ' Example: sString "a.id, id", piece "id": InStrRev gives 7, the left part
                    ' "a.id, " ends in a space and the right part is empty, so it counts as a
                    ' whole word.
                    sLeftPart = Left(sString, lIn_out - 1)
                    sRightPart = Mid(sString, lIn_out + Len(sCell))
                    If sLeftPart Like "*[!A-zА-я0-9_]" Or sLeftPart = "" Then
                        If sRightPart Like "[!A-zА-я0-9_]*" Or sRightPart = "" Then
                            bOk = True
                            sFoundSubstr_out = sCell
                            Exit For
                        End If
                    End If
                End If
            End If
        Next

        ' When a whole-word test fails, lIn_out keeps the nonzero InStrRev position of the last
        ' piece tried, even though the result is False.
        Return bOk

    End Function


    ''' <summary>
    ''' Each comma-separated entry is a Like pattern, and the first one that matches returns True.
    ''' Example: "tblOrders" against "tbl*,qry*" matches the first pattern.
    ''' </summary>
    Function LikesAnySubstring(ByVal sString As String, ByVal bMatchCase As Boolean, ByVal sValsLine As String, _
        Optional ByVal sDelim As String = ",") As Boolean

        Dim asLine() As String, i As Integer
        Dim bLikes As Boolean, bOk As Boolean

        asLine = Split(sValsLine, sDelim)

        For i = 0 To UBound(asLine)
            If bMatchCase Then
                bLikes = sString Like asLine(i)
                If bLikes Then
                    bOk = True
                    Exit For
                End If
            Else
                ' Case is ignored by upper-casing both the text and the pattern, which also
                ' upper-cases ranges inside the pattern.
                bLikes = UCase(sString) Like UCase(asLine(i))
                If bLikes Then
                    bOk = True
                    Exit For
                End If
            End If
        Next

        Return bOk
    End Function


    ''' <summary>
    ''' Removes a number written with either decimal separator. Example: sNumber "1,5" removes both
    ''' "1,5" and "1.5", so "x 1.5 y" becomes "x  y". The third Replace then finds nothing more.
    ''' </summary>
    Function MyReplaceDouble(ByVal sString As String, ByVal sNumber As String, _
        Optional ByVal sReplaceWith As String = "") As String

        Dim sRet As String
        sRet = sString
        sRet = Replace(sRet, sNumber, sReplaceWith)
        sRet = Replace(sRet, Replace(sNumber, ",", "."), sReplaceWith)
        sRet = Replace(sRet, Replace(sNumber, ".", ","), sReplaceWith)
        '~~> the end

        Return sRet
    End Function


    ''' <summary>
    ''' Strips ordinary spaces and Chr(160), the non-breaking space, leaving other whitespace such
    ''' as tabs.
    ''' </summary>
    Function MyReplaceSpaces(ByVal sString As String) As String
        Dim sRet As String
        sRet = sString
        sRet = Replace(sRet, " ", "")
        sRet = Replace(sRet, Chr(160), "")
        '~~> the end

        Return sRet
    End Function


    ''' <summary>
    ''' iCount -1 replaces every occurrence. InStr runs first so bReplaceWas_out tells whether
    ''' anything matched. Without a match, sString comes back unchanged.
    ''' </summary>
    Function MyReplace(ByVal sString As String, ByVal sFindWhat As String, ByVal sReplaceWith As String, _
        Optional ByVal bMatchCase As Boolean = False, Optional ByVal iCount As Integer = -1, _
        Optional ByRef bReplaceWas_out As Boolean = False) As String

        Dim lPos As Integer
        Dim sRes As String

        bReplaceWas_out = False
        sRes = sString
        lPos = InStr(1, sString, sFindWhat, IIf(bMatchCase, CompareMethod.Binary, CompareMethod.Text))
        If lPos > 0 Then
            ' Start is omitted, so Replace keeps the whole string instead of cutting off a leading
            ' part.
            sRes = Replace(sString, sFindWhat, sReplaceWith, , iCount, IIf(bMatchCase, CompareMethod.Binary, CompareMethod.Text))
            bReplaceWas_out = True
        End If

        Return sRes

    End Function


    ''' <summary>
    ''' Each comma-separated part is trimmed and passed to Quotes with an apostrophe. The parts are
    ''' then rejoined with bare commas, so spaces around the commas are dropped.
    ''' </summary>
    Function QuotesPartsForIN(ByVal sStringWithCommas As String) As String
        Dim i As Integer
        Dim as_Parts() As String
        Dim sResult As String
        as_Parts = Split(sStringWithCommas, ",")
        For i = 0 To UBound(as_Parts)
            as_Parts(i) = Quotes(Trim(as_Parts(i)), "'", False, True, "", False)
        Next i
        sResult = Join(as_Parts, ",")
        QuotesPartsForIN = sResult
    End Function


    Function RemoveAllBracketsAndParentheses(ByVal sString As String) As String
        Dim sRes As String

        sRes = sString
        'As ')' because brackets with parenthesis
        '  are forbidden in table or field names!
        sRes = RemoveAllBrackets(sRes)
        ' The order is fixed: bracket removal runs before parenthesis removal.
        sRes = RemoveAllParentheses(sRes)

        Return sRes
    End Function


    ''' <summary>
    ''' Drops an all-zero fraction. The last "." is the separator, or the last "," when there is no
    ''' dot. Examples: "12.000" gives "12", "12.50" stays as is because Val("50") is 50, and "12."
    ''' stays because an empty fraction is not numeric.
    ''' </summary>
    Function RemoveEndingZeros(ByVal sNumber As String) As String
        On Error Resume Next

        Dim sSplitter As String, lSplitterPos As Integer
        Dim sDecimal As String
        Dim bRight As Boolean

        ' The function name serves as its working variable, so any exit returns the input unless
        ' the zero test succeeded.
        RemoveEndingZeros = sNumber
        lSplitterPos = InStrRev(RemoveEndingZeros, ".")
        If lSplitterPos = 0 Then
            lSplitterPos = InStrRev(RemoveEndingZeros, ",")
        End If

        If lSplitterPos > 0 Then
            sDecimal = Mid(RemoveEndingZeros, lSplitterPos + 1)
            If IsNumeric(sDecimal) Then
                bRight = (Val(sDecimal) = 0)
            Else
            End If
        End If
        If bRight Then
            RemoveEndingZeros = Left(RemoveEndingZeros, lSplitterPos - 1)
        End If

    End Function


    ''' <summary>
    ''' The double quote is tested before the apostrophe; sQuoteChar_out tells the caller which one
    ''' matched.
    ''' </summary>
    Function StartsWithQuote(ByVal sExpression As String, _
        Optional ByRef sQuoteChar_out As String = "") As Boolean

        On Error Resume Next
        sQuoteChar_out = ""

        If StartsWith(sExpression, """", False) Then
            StartsWithQuote = True
            sQuoteChar_out = """"
        ElseIf StartsWith(sExpression, "'", False) Then
            StartsWithQuote = True
            sQuoteChar_out = "'"
        End If

    End Function


    ''' <summary>
    ''' Mirror of StartsWithQuote for the last character.
    ''' </summary>
    Function EndsWithQuote(ByVal sExpression As String, _
        Optional ByRef sQuoteChar_out As String = "") As Boolean

        On Error Resume Next
        sQuoteChar_out = ""

        If EndsWith(sExpression, """", False) Then
            EndsWithQuote = True
            sQuoteChar_out = """"
        ElseIf EndsWith(sExpression, "'", False) Then
            EndsWithQuote = True
            sQuoteChar_out = "'"
        End If

    End Function


    ''' <summary>
    ''' The result keeps its default False unless the test succeeds.
    ''' </summary>
    Function StartsWithApostrophe(ByVal sExpression As String) As Boolean
        On Error Resume Next

        If StartsWith(sExpression, "'", False) Then
            StartsWithApostrophe = True
        End If

    End Function


    ''' <summary>
    ''' Returns the text after the first sLeftPar up to its matching sRightPar, tracking nesting.
    ''' Example: "f(a(b)c)d" gives "a(b)c". Without a matching close, everything after the first
    ''' opener is returned. The loop compares one character at a time, so the markers are expected
    ''' to be single characters.
    ''' </summary>
    Function GetContentInParenthesis(ByVal sString As String, Optional ByVal sLeftPar As String = "(", _
        Optional ByVal sRightPar As String = ")", Optional ByVal bWithParenthesis As Boolean = False) As String
        On Error Resume Next

        Dim i As Integer, lNesting As Integer, lPos As Integer
        Dim sContent As String, sCurChar As String

        sContent = ""
        lPos = InStr(sString, sLeftPar)
        If lPos > 0 Then
            sContent = Mid(sString, lPos + 1)
            For i = 1 To Len(sContent)
                sCurChar = Mid(sContent, i, 1)
                If sCurChar = sLeftPar Then
                    lNesting = lNesting + 1
                ElseIf sCurChar = sRightPar Then
                    If lNesting > 0 Then
                        lNesting = lNesting - 1
                    Else
                        sContent = Left(sContent, i - 1)
                        Exit For
                    End If
                Else
                    Debug.Assert(True)
                End If
            Next
        End If

        ' Wrapping happens only for non-empty content, so "f()" gives "" even with
        ' bWithParenthesis.
        If bWithParenthesis And sContent > "" Then sContent = sLeftPar & sContent & sRightPar
        GetContentInParenthesis = sContent

    End Function


    ''' <summary>
    ''' Looks for a bookmark such as &lt;Client_ID&gt;: an opener, then a closer, with only word
    ''' characters between them. Example: "x &lt;&gt; 1 and &lt;Client_ID&gt;" skips the "&lt;&gt;"
    ''' and then finds "Client_ID", giving True.
    ''' </summary>
    Function BookmarksInAnglesExist(ByVal sExpression As String, Optional sLeftChar As String = "<", _
        Optional ByVal sRightChar As String = ">", Optional bIgnoreGlobalConstants As Boolean = False) As Boolean
        On Error Resume Next
        Dim lLeftCharPos As Integer, lRightCharPos As Integer
        Dim sBookmark As String

        If sExpression = "" Then BookmarksInAnglesExist = False : Exit Function

        Dim sExpr As String
        sExpr = sExpression
        ' Spaced comparison operators are removed first so "a < b" is not read as an opening
        ' marker.
        sExpr = Replace(sExpr, " > ", "")
        sExpr = Replace(sExpr, " < ", "")

        Do
            ' Each pass searches from just after the previous opener.
            lLeftCharPos = InStr(lLeftCharPos + 1, sExpr, sLeftChar)
            If lLeftCharPos > 0 Then
                'not "<" in exps with '<=','<>'
                If Not EqualsAny(Mid(sExpr, lLeftCharPos + 1, 1), New String() {"=", ">"}) Then
                    lRightCharPos = InStr(lLeftCharPos + 1, sExpr, sRightChar)
                    If lRightCharPos > 0 Then
                        sBookmark = Mid(sExpr, lLeftCharPos + 1, lRightCharPos - lLeftCharPos - 1)
                        ' Inner text containing a space is not a bookmark; the loop moves on to
                        ' the next opener.
                        If Contains(sBookmark, " ", False, 0) Then
                            Debug.Assert(True)
                        Else
                            Debug.Assert(Len(sBookmark) <= 75 Or Day(Now) = 20)
                            If sBookmark > "" Then
                                ' A non-word character rejects only this candidate; later openers
                                ' are still tried.
                                If sBookmark Like "*[!A-zА-я0-9_]*" Then
                                    BookmarksInAnglesExist = False
                                Else
                                    BookmarksInAnglesExist = True
                                    If BookmarksInAnglesExist Then Exit Do
                                End If
                            End If
                        End If
                    Else
                        ' No closer after this opener means no later opener can have one either,
                        ' so the search ends.
                        Exit Do
                    End If
                End If
            Else
                Exit Do
            End If
        Loop

    End Function


    Function BookmarksInBracketsExist(ByVal sExpression As String, Optional bIgnoreGlobalConstants As Boolean = False) As Boolean
        ' Same search with square brackets, so "[Amount]" counts as a bookmark.
        BookmarksInBracketsExist = BookmarksInAnglesExist(sExpression, "[", "]", bIgnoreGlobalConstants)
    End Function


    ''' <summary>
    ''' Collects the leading run of characters that are numeric or accepted by IsChar (with "_"
    ''' passed as an extra character) and stops at the first other character. Leading spaces are
    ''' trimmed first.
    ''' </summary>
    Function GetStartingNumberOrWordWithNumber(ByVal sString As String) As String
        Dim i As Integer
        Dim sChar As String
        Dim sRet As String

        GetStartingNumberOrWordWithNumber = ""
        sRet = ""
        sString = Trim(sString)

        For i = 1 To Len(sString)
            sChar = Mid(sString, i, 1)
            If IsNumeric(sChar) Then
                sRet = sRet & sChar
            ElseIf IsChar(sChar, True, "_", "", "") Then
                sRet = sRet & sChar
            Else
                Exit For
            End If
        Next

        GetStartingNumberOrWordWithNumber = sRet
    End Function


    ''' <summary>
    ''' Mirror of the starting version: scans from the end and prepends each character to keep the
    ''' original order.
    ''' </summary>
    Function GetEndingNumberOrWordWithNumber(ByVal sString As String) As String
        Dim i As Integer
        Dim sChar As String
        Dim sRet As String

        GetEndingNumberOrWordWithNumber = ""
        sRet = ""
        sString = Trim(sString)

        For i = Len(sString) To 1 Step -1
            sChar = Mid(sString, i, 1)
            If IsNumeric(sChar) Then
                sRet = sChar & sRet
            ElseIf IsChar(sChar, True, "_", "", "") Then
                sRet = sChar & sRet
            Else
                Exit For
            End If
        Next

        GetEndingNumberOrWordWithNumber = sRet
    End Function


    ''' <summary>
    ''' Case-insensitive prefix test over pieces split by sDelim, where the first piece in line
    ''' order wins. List longer prefixes before shorter ones they contain. Example: "LEFT JOIN x"
    ''' with "LEFT JOIN|LEFT" gives "LEFT JOIN" and rest " x". An empty piece matches anything and
    ''' leaves the whole string as the rest.
    ''' </summary>
    Function StartsWithAnySubstrOfLine(ByVal sString As String, ByVal sLine As String, _
        Optional ByVal sDelim As String = "|", _
        Optional ByRef sSubstr_out As String = "", Optional ByRef sRest_out As String = "") As Boolean

        Dim asLine() As String, i As Integer
        Dim sCell As String
        Dim bOk As Boolean
        Dim lLen As Integer

        ' Empty input returns before the outputs are cleared, so they keep the caller's values.
        If sString = "" Then
            StartsWithAnySubstrOfLine = False
            Exit Function
        Else
            sSubstr_out = ""
            sRest_out = ""

            asLine = Split(sLine, sDelim)
            For i = 0 To UBound(asLine)
                sCell = asLine(i)
                lLen = Len(sCell)
                If UCase(Left(sString, lLen)) = UCase(sCell) Then
                    bOk = True
                    sSubstr_out = sCell
                    sRest_out = Mid(sString, lLen + 1)
                    Exit For
                End If
            Next

            StartsWithAnySubstrOfLine = bOk
        End If

    End Function


    ''' <summary>
    ''' Trims the text and strips a trailing operator with RemoveEndingOperator. The result is True
    ''' only when what remains ends with ")"; every other path leaves the default False.
    ''' </summary>
    Function EndsWithExpression(ByVal sSqlPart As String) As Boolean
        On Error Resume Next

        Dim sLastWord As String
        If Trim(sSqlPart) = "" Then EndsWithExpression = False : Exit Function

        Dim sLastPart As String
        sLastPart = Trim(sSqlPart)
        sLastPart = RemoveEndingOperator(sLastPart)
        If EndsWith(sLastPart, ")", False) Then 'as in case " (chldr.Name2 like ""BAD LIKE*"")"
            EndsWithExpression = True
        Else
            sLastWord = AfterSubstrRev(sLastPart, " ", False, False, False, -1, 0)
            If IsCorrectFieldName(sLastWord) Or sLastWord Like "*.*" Then
                EndsWithExpression = False
            End If
        End If

    End Function


    ''' <summary>
    ''' Replaces the first match and searches again from the start, so replaced text can form new
    ''' matches. Example: "aaaa" with find "aa" and replace "a" goes "aaa", "aa", "a", for 3
    ''' replacements. lReplaceWasTimes_out counts them.
    ''' </summary>
    Function DoCumulativeReplace(ByVal sString As String, ByVal sFindWhat As String, ByVal sReplaceWith As String, _
        Optional ByVal bMatchCase As Boolean = False, Optional ByVal lCount As Integer = -1, _
        Optional ByRef lReplaceWasTimes_out As Integer = 0) As String

        Dim sRemember As String, lLen As Integer
        Dim sLeft As String, sRight As String

        lReplaceWasTimes_out = 0
        If sString = "" Then DoCumulativeReplace = "" : Exit Function
        Dim sRes As String
        sRes = sString
        Do
            lLen = InStr(1, sRes, sFindWhat, IIf(bMatchCase, CompareMethod.Binary, CompareMethod.Text))
            If lLen > 0 Then
                ' A match at position 1 in a one-character string stops the loop, so replacing a
                ' character with itself cannot repeat forever.
                If lLen = 1 Then
                    If Len(sRes) = 1 Then Exit Do
                End If
                sLeft = Left(sRes, lLen - 1)
                sRight = Mid(sRes, lLen + Len(sFindWhat))
                sRes = sLeft & sReplaceWith & sRight
                lReplaceWasTimes_out = lReplaceWasTimes_out + 1
                If lCount > -1 Then
                    If lReplaceWasTimes_out > lCount Then Exit Do
                End If
            Else
                Exit Do
            End If
        Loop
        DoCumulativeReplace = sRes

    End Function


    ''' <summary>
    ''' Requires sString to start with sLeft and end with sRight, compared case-sensitively.
    ''' bAdvancedCheck also demands exactly one of each marker, so "(a)(b)" passes only the basic
    ''' test.
    ''' </summary>
    Function IsInParenthesis(ByVal sString As String, Optional sLeft As String = "(", _
        Optional sRight As String = ")", Optional bAdvancedCheck As Boolean = False, _
        Optional bNoInnerParenthesis As Boolean = False) As Boolean
        Dim bRet As Boolean
        Dim lLen1 As Integer, lLen2 As Integer

        If Left(sString, Len(sLeft)) = sLeft And Right(sString, Len(sRight)) = sRight Then
            If Not bAdvancedCheck Then
                bRet = True
            ElseIf SubstringCount(sString, sLeft, True, Nothing) = 1 And SubstringCount(sString, sRight, True, Nothing) = 1 Then
                bRet = True
            End If
        End If
        If bRet = True Then
            ' This count always uses literal "(" and ")", whatever markers were passed.
            If bNoInnerParenthesis Then
                lLen1 = SubstringCount(sString, "(", False, Nothing)
                lLen2 = SubstringCount(sString, ")", False, Nothing)
                If lLen1 = 1 And lLen2 = 1 Then
                    Debug.Assert(True)
                Else
                    bRet = False
                End If
            End If
        End If

        IsInParenthesis = bRet

    End Function


    Function RemoveEndParenthesis(ByVal sString As String) As String
        ' Removal is delegated to RemoveAllEndSubstrs with round parentheses.
        RemoveEndParenthesis = RemoveAllEndSubstrs(sString, True, "(", ")")
    End Function


    Function RemoveSpaces(ByVal sString As String) As String
        Dim sRes As String

        sRes = sString
        sRes = Replace(sRes, " ", "")
        sRes = Replace(sRes, Chr(160), "")

        Return sRes
    End Function


    ''' <summary>
    ''' True for "&lt;...&gt;" or "[...]" whose marker pair occurs exactly once. Example:
    ''' "&lt;Name&gt;" gives True and "[a][b]" gives False; an empty string gives False.
    ''' </summary>
    Function IsInAnglesOrInBrackets(ByVal sString As String) As Boolean
        Dim bRes As Boolean
        Dim sLeftChar As String, sRightChar As String


        sLeftChar = Left(sString, 1)
        sRightChar = Right(sString, 1)
        ' And binds tighter than Or, so each opener is paired with its own closer.
        If sLeftChar = "<" And sRightChar = ">" Or sLeftChar = "[" And sRightChar = "]" Then
            If SubstringCount(sString, sLeftChar, True, Nothing) = 1 And SubstringCount(sString, sRightChar, True, Nothing) = 1 Then
                bRes = True
            End If
        End If

        IsInAnglesOrInBrackets = bRes
    End Function


    ''' <summary>
    ''' The loop never exits early, so the last capital letter wins. Example: "myFieldName" gives
    ''' "Name". Without any capital, the function returns the input or "", depending on
    ''' bReturnStringIfNotFound.
    ''' </summary>
    Function AfterCapital(ByVal sString As String, _
        Optional ByVal bReturnStringIfNotFound As Boolean = True) As String
        On Error Resume Next

        Dim sChar As String, lPos As Integer
        Dim sRet As String

        sRet = ""
        For lPos = 1 To Len(sString)
            sChar = Mid(sString, lPos, 1)
            If sChar Like "[A-ZА-Я]" Then
                sRet = Mid(sString, lPos)
            End If
        Next
        If sRet = "" Then
            If bReturnStringIfNotFound Then sRet = sString
        End If

        AfterCapital = sRet
    End Function


    ''' <summary>
    ''' A leading "[" means the name runs up to the closing bracket, taken with BeforeSubstr. A
    ''' leading letter means the name runs up to the first non-word character, taken with
    ''' BeforePattern. Any other start gives "".
    ''' </summary>
    Function GetStartingTableInExp(ByVal sExp As String) As String
        On Error Resume Next

        Dim sTable As String

        GetStartingTableInExp = ""
        sTable = ""
        If StartsWith(Trim(sExp), "[", True) Then
            sTable = Mid(Trim(sExp), 2)
            sTable = BeforeSubstr(sTable, "]", False, 1, True, True, False, 0)
        ElseIf Trim(sExp) Like "[A-zА-я]*" Then
            sTable = BeforePattern(Trim(sExp), "[!A-zА-я0-9_]", False, 0, 1, True, False)
        End If

        GetStartingTableInExp = sTable

    End Function


    ''' <summary>
    ''' Keeps the text before the first comma and cuts it after the first dot followed by four
    ''' letters, else three letters. Example: "C:\data\report.xlsx, 3" gives "C:\data\report.xlsx"
    ''' and extension ".xlsx". Testing four letters first keeps ".xlsx" from being cut to ".xls".
    ''' </summary>
    Function GetStartingFilePath(ByVal sExpression As String, _
        Optional ByRef sExt_out As String = "") As String
        On Error Resume Next

        Dim lPos As Integer
        Dim sFile As String

        sExt_out = ""
        sFile = sExpression
        lPos = InStr(sFile, ",")
        If lPos > 0 Then
            sFile = Trim(Left(sFile, lPos - 1))
        End If
        lPos = GetPatternIn(sFile, ".[A-z][A-z][A-z][A-z]", False, 1)
        If lPos > 0 Then
            sFile = Trim(Left(sFile, lPos + 4))
            sExt_out = Right(sFile, 5)
        Else
            lPos = GetPatternIn(sFile, ".[A-z][A-z][A-z]", False, 1)
            If lPos > 0 Then
                sFile = Trim(Left(sFile, lPos + 3))
                sExt_out = Right(sFile, 4)
            End If
        End If
        ' Surrounding quotes or apostrophes are removed only after the cut.
        If IsInQuotesOrInApostrophes(sFile, False) Then
            sFile = RemoveQuotes(sFile, False, False)
        End If

        GetStartingFilePath = sFile
    End Function


    ''' <summary>
    ''' A short name gets sFolder prepended through BuildPath; sFile itself is left unchanged.
    ''' </summary>
    Function EnsureFullFileName(ByRef sFile As String, ByVal sFolder As String) As String
        Dim sRet As String
        sRet = sFile
        If IsShortFileName(sRet) Then
            sRet = BuildPath(sFolder, sRet)
        End If

        EnsureFullFileName = sRet
    End Function


    ''' <summary>
    ''' Accepts a name that starts with one letter from each of [tq], [bd] and [lf], such as
    ''' "tblClients" or "qdfReport". The name must also hold only word characters.
    ''' </summary>
    Function IsCorrectTableName(ByVal sExp As String) As Boolean
        On Error Resume Next

        Dim bIs As Boolean

        If Trim(sExp) > "" Then
            If Not sExp Like "#*" Then
                If sExp Like "[tq][bd][lf]*" Then
                    If Not sExp Like "*[!A-zА-я0-9_]*" Then
                        bIs = True
                    End If
                End If
            End If
        End If

        IsCorrectTableName = bIs
    End Function


    Function BeforeDot(ByVal sString As String) As String

        ' Delegates to BeforeSubstr with a dot and the flags shown.
        BeforeDot = BeforeSubstr(sString, ".", True, 1, True, True, False, 0)

    End Function


    Function AfterDot(ByVal sString As String) As String

        ' Delegates to AfterSubstr with a dot and the flags shown.
        AfterDot = AfterSubstr(sString, ".", True, 1, False, False, 1, 0)

    End Function


    Function ReplaceWrongQuotes(ByVal sExp As String, _
        Optional ByVal bIncludingWordSkewQuotes As Boolean = False) As String
        On Error Resume Next

        Dim lLeft As Integer, lRight As Integer

        Dim sRet As String
        sRet = sExp
        lLeft = SubstringCount(sRet, "‘", False, Nothing)
        ' Typographic single quotes become apostrophes only when an opening ‘ is present, so a
        ' lone ’ stays unchanged.
        If lLeft > 0 Then
            lRight = SubstringCount(sRet, "’", False, Nothing)
            sRet = Replace(sRet, "‘", "'")
            sRet = Replace(sRet, "’", "'")
        End If

        ReplaceWrongQuotes = sRet
    End Function

End Module
