' Provides string helpers used across the program: trimming whitespace and delimiter runs,
' dropping lines or endings that match a Like pattern, joining and prefixing text, testing text as
' an e-mail, phone number or URL, building random strings, and checking brackets and quotes. The
' functions take and return plain strings and keep no shared state except the Static seed flag in
' GetRandomString. GetRandomNumber, and through it GetRandomCharOfAny, draw from Rnd without
' calling Randomize, so their sequence depends on whether GetRandomString has already run. MyTrim
' is the cleanup step RemoveLinesByPattern applies to every line it scans and to its result.
' Several functions hand the matching itself to helpers such as Contains, LikesAny, StartsWith,
' SubstringCount, BeforeSubstr and AfterSubstr.
Partial Public Module MStrings

    ''' <summary>
    ''' Returns string without part of lines matched by LIKE pattern
    ''' </summary>
    ''' <param name="sString"></param>
    ''' <param name="sPattern"></param>
    ''' <param name="bMatchCase"></param>
    ''' <param name="sDelim"></param>
    ''' <param name="iCount">Number of lines to delete</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RemoveLinesByPattern(ByVal sString As String, ByVal sPattern As String, Optional ByVal bMatchCase As Boolean = False, Optional ByVal sDelim As String = vbCr, Optional ByVal iCount As Integer = -1) As String
        Dim arr() As String
        Dim iLine As Integer
        Dim iLines As Integer
        Dim sResult As String

        ' Runtime errors in the steps below are suppressed and execution continues, so the caller
        ' never sees an exception from this function.
        On Error Resume Next

        ' With the default vbCr delimiter, CrLf text leaves a vbLf at the start of each following
        ' piece; MyTrim strips it below.
        arr = Split(sString, sDelim)
        For iLine = 0 To UBound(arr)
            ' Each line is trimmed before matching, and the trimmed form is what gets rejoined, so
            ' surviving lines also lose their edge whitespace.
            arr(iLine) = MyTrim(arr(iLine))
            ' Like follows the module's Option Compare setting; the ElseIf retries with both sides
            ' upper-cased only when bMatchCase is False.
            If arr(iLine) Like sPattern Then
                ' Matched lines are blanked rather than removed, leaving empty slots that turn
                ' into doubled delimiters after Join.
                arr(iLine) = ""
                iLines = iLines + 1
            ElseIf Not bMatchCase And UCase(arr(iLine)) Like UCase(sPattern) Then
                arr(iLine) = ""
                iLines = iLines + 1
            End If

            ' An iCount of zero or below means no limit. A positive value stops the scan once that
            ' many lines were blanked, and lines after that point are rejoined untrimmed.
            If iCount > 0 Then
                If iLines >= iCount Then
                    Exit For
                End If
            End If
        Next
        sResult = Join(arr, sDelim)

        'del immediate reduplications
        For iLine = 0 To 999
            ' Each pass collapses non-overlapping delimiter pairs, so four delimiters become two,
            ' then one, after which Contains fails and the loop ends; the 1000-pass cap bounds the
            ' loop.
            If Contains(sResult, sDelim & sDelim, True, 0) Then
                sResult = Replace(sResult, sDelim & sDelim, sDelim)
            Else
                Exit For
            End If
        Next

        ' The final trim drops a leading or trailing delimiter left by a blanked first or last
        ' line, but only when sDelim is one of the characters MyTrim strips.
        RemoveLinesByPattern = MyTrim(sResult)
    End Function

    Public Function RemoveEndPattern(ByVal sString As String, ByVal sPattern As String, Optional ByVal bMatchCase As Boolean = False) As String
        Dim iPos As Integer
        Dim sTemp As String
        Dim sResult As String

        sTemp = ""
        sResult = sString
        ' Prefixing the pattern with "*" tests whether any suffix matches; if none does, the
        ' string is returned unchanged.
        If LikesAny(sResult, bMatchCase, "*" & sPattern) Then
            ' Suffixes are tried from shortest to longest: for a 10-character string, position 10
            ' gives the last character and position 1 the whole string. The first accepted suffix
            ' is cut, so the shortest matching tail is removed.
            For iPos = Len(sResult) To 1 Step -1
                sTemp = Mid(sResult, iPos)
                If LikesAny(sTemp, bMatchCase, sPattern) Then Exit For
            Next
            ' If the loop finishes without a match, sTemp holds the whole string and the result
            ' becomes empty.
            sResult = Left(sResult, Len(sResult) - Len(sTemp))
        End If

        RemoveEndPattern = sResult
    End Function

    Public Function MyLeft(ByVal sString As String, ByVal lLength As Integer, Optional ByVal bReturnStringIfOutOfBoundary As Boolean = True) As String
        On Error Resume Next
        MyLeft = ""
        ' Only a length from 1 to Len(sString) gives a true prefix. Zero, negative or too large
        ' lengths return the whole string by default, or empty when bReturnStringIfOutOfBoundary
        ' is False; e.g. MyLeft("abc", 5) returns "abc".
        If lLength > 0 And lLength <= Len(sString) Then
            MyLeft = Left(sString, lLength)
        ElseIf bReturnStringIfOutOfBoundary Then
            MyLeft = sString
        End If
    End Function

    Public Function LeftByPercent(ByVal sString As String, ByVal lPercent As Integer) As String
        ' CInt rounds halves to even: a 5-character string at 50% gives 2.5, which becomes 2, so
        ' two characters are returned. Percentages over 100 return the whole string because Left
        ' clamps the length.
        LeftByPercent = Left(sString, CInt(Len(sString) * lPercent / 100))
    End Function

    Public Function RightByPercent(ByVal sString As String, ByVal lPercent As Integer) As String
        ' Same rounding as LeftByPercent, counted from the end; e.g. 7 characters at 50% gives
        ' 3.5, which rounds to 4.
        RightByPercent = Right(sString, CInt(Len(sString) * lPercent / 100))
    End Function

    ''' <summary>
    ''' Strips line feeds, carriage returns, tabs, spaces, Chr(160) and the optional extra character
    ''' from both ends, one character per pass. The Extension attribute also allows the call form
    ''' s.MyTrim().
    ''' </summary>
    <Extension()>
    Public Function MyTrim(ByVal sString As String, Optional ByVal sStartAndEndCharToDelete As String = "") As String
        'del spaces, tabs and n rows
        Dim sResult As String

        On Error Resume Next
        MyTrim = ""
        If sString = "" Then Exit Function
        sResult = sString

        Do
            Select Case Left(sResult, 1)
                ' An empty or multi-character sStartAndEndCharToDelete never matches a
                ' one-character Left result, so by default only the fixed whitespace set is
                ' removed.
                Case vbLf, vbCr, vbTab, " ", sStartAndEndCharToDelete, Chr(160)
                Case Else
                    Exit Do
            End Select
            sResult = Mid(sResult, 2)
            ' This exit is needed: Left of an empty string is empty, which would match the default
            ' empty extra character and loop forever.
            If sResult = "" Then Exit Do
        Loop

        Do
            Select Case Right(sResult, 1)
                Case vbLf, vbCr, vbTab, " ", sStartAndEndCharToDelete, Chr(160)
                Case Else
                    Exit Do
            End Select
            sResult = Left(sResult, fNoLess(Len(sResult) - 1, 0))
            If sResult = "" Then Exit Do
        Loop

        MyTrim = sResult
    End Function

    ''' <summary>
    ''' Trailing-only counterpart of MyTrim with the fixed whitespace set and no extra character, so
    ''' leading whitespace is kept.
    ''' </summary>
    Public Function MyRTrim(ByVal sString As String) As String
        'del spaces, tabs and n rows
        Dim sResult As String

        On Error Resume Next
        MyRTrim = ""
        If sString = "" Then Exit Function
        sResult = sString

        Do
            Select Case Right(sResult, 1)
                Case vbLf, vbCr, vbTab, " ", Chr(160)
                Case Else
                    Exit Do
            End Select
            sResult = Left(sResult, fNoLess(Len(sResult) - 1, 0))
            ' Same guard as in MyTrim, ending the loop once a string made only of whitespace has
            ' been emptied.
            If sResult = "" Then Exit Do
        Loop

        MyRTrim = sResult
    End Function

    ''' <summary>
    ''' Concatenates string with a set of another strings
    ''' </summary>
    ''' <param name="sTextTo"></param>
    ''' <param name="a_sStrings">string.array</param>
    ''' <returns></returns>
    ''' <remarks>No IsEmpty() vs optional parRA_ARRAY_NOTHING! Use Concatenate(sTextTo, "") instead</remarks>
    Public Function Concatenate(ByVal sTextTo As String, ParamArray a_sStrings() As String) As String
        Dim iStr As Integer
        Dim sResult As String

        sResult = ""
        ' An empty sTextTo suppresses the whole result even when the other parts are non-empty.
        ' Nothing compares equal to "" here, so it is treated as empty too.
        If sTextTo > "" Then
            sResult = sTextTo
            For iStr = 0 To UBound(a_sStrings)
                sResult = sResult & a_sStrings(iStr)
            Next
        End If
        ' Trim removes only spaces from both ends, not the tabs or line breaks that MyTrim would
        ' strip.
        Concatenate = Trim(sResult)
    End Function

    ''' <summary>
    ''' Concatenates string with a set of another strings if all of child strings are not empty strings
    ''' </summary>
    ''' <param name="sTextTo"></param>
    ''' <param name="a_sStrings">string.array</param>
    ''' <returns></returns>
    ''' <remarks>No IsEmpty() vs optional parRA_ARRAY_NOTHING! Use Concatenate(sTextTo, "") instead</remarks>
    Public Function ConcatenateEx(ByVal sTextTo As String, ParamArray a_sStrings() As String) As String
        Dim iStr As Integer
        Dim sResult As String

        sResult = ""
        If sTextTo > "" Then
            sResult = sTextTo
            For iStr = 0 To UBound(a_sStrings)
                ' Any empty part discards everything built so far, so the result is all or
                ' nothing; e.g. ("Tel: ", "123", "") returns empty while ("Tel: ", "123") returns
                ' "Tel: 123".
                If a_sStrings(iStr) = "" Then
                    sResult = ""
                    Exit For
                End If
                sResult = sResult & a_sStrings(iStr)
            Next
        End If
        ConcatenateEx = Trim(sResult)
    End Function

    ''' <summary>
    ''' Add string before string
    ''' </summary>
    ''' <param name="sTextTo"></param>
    ''' <param name="sString">Concatenate if not exists in text</param>
    ''' <returns></returns>
    ''' <remarks>Possibly old redundant function</remarks>
    Public Function AddBeforeString(ByVal sTextTo As String, ByVal sString As String) As String
        ' The part of sString that BeforeSubstr takes before "|" is trimmed and searched for in
        ' sTextTo. When found, the text is returned unchanged; otherwise the whole sString, "|"
        ' part included, is placed in front.
        If Not Contains(sTextTo, Trim(BeforeSubstr(sString, "|", False, 1, True, True, False, 0)), False, 0) Then
            AddBeforeString = sString & sTextTo
        Else
            AddBeforeString = sTextTo
        End If
    End Function

    Public Function AddPrefix(ByVal sTextTo As String, ByVal sPrefix As String) As String
        ' The prefix is added only when absent, so applying the function twice gives the same
        ' result as applying it once.
        If Not StartsWith(sTextTo, sPrefix, False) Then
            AddPrefix = sPrefix & sTextTo
        Else
            AddPrefix = sTextTo
        End If
    End Function

    Public Function AddEnding(ByVal sTextTo As String, ByVal sEnding As String) As String
        ' Same idempotent rule as AddPrefix, applied to the end of the text.
        If Not EndsWith(sTextTo, sEnding, False) Then
            AddEnding = sTextTo & sEnding
        Else
            AddEnding = sTextTo
        End If
    End Function

    Public Function AppendSubstr(sString As String, sSubstr As String) As String
        AppendSubstr = AddEnding(sString, sSubstr)
    End Function

    Public Function GetLongest(ParamArray a_sStrings() As String) As String
        Dim iStr As Integer
        Dim sResult As String

        sResult = ""
        For iStr = 0 To UBound(a_sStrings)
            ' The first element is always taken, so an all-empty list still returns its first
            ' item. Later elements replace it only when strictly longer, so ties keep the earlier
            ' string. With no arguments UBound is -1 and the result is empty.
            If iStr = 0 Or Len(a_sStrings(iStr)) > Len(sResult) Then
                sResult = a_sStrings(iStr)
            End If
        Next
        GetLongest = sResult
    End Function

    Public Function IsEmail(ByVal sText As String) As Boolean
        If sText > "" Then
            If sText Like "?*@*.??" Or sText Like "?*@*.???" Or sText Like "?*@*.????" Then
                IsEmail = True
                ' The assertion runs only in debug builds, flags text with more than one space and
                ' does not change the result.
                Debug.Assert(SubstringCount(sText, " ", True, Nothing) <= 1)
            End If
        End If
    End Function

    ''' <summary>
    ''' Check if string is phone number as only digits
    ''' </summary>
    ''' <param name="sText"></param>
    ''' <returns></returns>
    ''' <remarks>Digits only. No +.() or minus spaces. No templates currently.</remarks>
    Public Function IsPhoneNumber(ByVal sText As String) As Boolean
        If sText > "" Then
            ' Any non-digit character, including "+", spaces or dashes, rejects the text; a run of
            ' digits then passes, e.g. "79001234567" or "123".
            If Not sText Like "*[!0-9]*" Then
                If sText Like "7##########*" Then
                    IsPhoneNumber = True
                ElseIf sText Like "#*" Then
                    IsPhoneNumber = True
                End If
            End If
        End If
    End Function

    Public Function IsUrl(ByVal sText As String, Optional ByVal bIncludeMailto As Boolean = False, Optional ByVal bOrOtherTypeOfLink As Boolean = False) As Boolean
        ' Empty text is never a URL. A bare "http" prefix accepts both http and https addresses
        ' before the scheme list is consulted.
        If sText > "" Then
            'http://www.ietf.org/rfc/rfc1738.txt

            If StartsWith(sText, "http", False) Then
                IsUrl = True
            ElseIf StartsWithAny(sText, "http://", "https://", "www.", "ftp:", "ldap://", "news:", "telnet://", "tel:", "urn:") Then
                IsUrl = True
            ElseIf bIncludeMailto And StartsWith(sText, "mailto:", False) Then
                IsUrl = True
            End If

            ' Looser forms count only when no scheme matched and bOrOtherTypeOfLink is set: UNC
            ' paths starting with "\\", any text containing a dot such as "file.txt", or a slash
            ' with characters on both sides such as "a/b".
            If Not IsUrl And bOrOtherTypeOfLink Then
                If StartsWith(sText, "\\", False) Then
                    IsUrl = True
                ElseIf sText Like "*.*" Then
                    IsUrl = True
                ElseIf sText Like "*?/?*" Then
                    IsUrl = True
                End If
            End If
        End If
    End Function

    Public Function IsIpUrl(ByVal sText As String) As Boolean
        IsIpUrl = LikesAny(sText, False, "http://#.#*", "http://##.#*", "http://###.#*")
    End Function

    Public Function IsStartPage(ByVal sUrl As String) As Boolean
        Dim sTemp As String

        sTemp = sUrl
        ' The trailing "/" is stripped by RemoveEndSubstrs first, so "site.info/" is judged like
        ' "site.info".
        sTemp = RemoveEndSubstrs(sTemp, True, "/")
        sTemp = Right(sTemp, 5)
        If sTemp Like "*.??" Then
            IsStartPage = True
        ElseIf sTemp Like "*.???" Then
            IsStartPage = True
        ElseIf sTemp Like "*.info" Then
            IsStartPage = True
        ElseIf sTemp Like "*.????" And Not LikesAny(sTemp, False, "*.html", "*.aspx") Then
            IsStartPage = True
        End If
    End Function

    Public Function Reverse(ByVal sString As String) As String
        Dim iPos As Integer
        Dim sResult As String

        sResult = ""
        ' Appends characters from last to first; an empty string gives an empty result.
        For iPos = Len(sString) To 1 Step -1
            sResult = sResult & Mid(sString, iPos, 1)
        Next
        Reverse = sResult
    End Function

    Public Function GetRandomString(Optional ByVal iMinLength As Integer = 8, Optional ByVal iMaxLength As Integer = 8, Optional ByVal bLetters As Boolean = True, Optional ByVal bNumbers As Boolean = False, Optional ByVal bNoRusNamesakeChars As Boolean = False) As String
        Dim lChrCode As Integer
        Dim iRandomLength As Integer
        Dim sChar As String

        GetRandomString = ""
        ' Static keeps bSeeded for the program's lifetime, so Randomize runs only on the first
        ' call and later calls continue the same Rnd sequence.
        Static bSeeded As Boolean
        If Not bSeeded Then
            Randomize()
            bSeeded = True
        End If
        ' Rnd lies in [0, 1), so with 8 and 12 the expression spans [8, 13) and Int yields a whole
        ' number from 8 to 12, each equally likely.
        iRandomLength = CInt(Int((iMaxLength - iMinLength + 1) * Rnd() + iMinLength))

        ' The loop tests the built length, not a count of draws, so any character dropped by the
        ' filter below is replaced by a fresh draw.
        Do While Len(GetRandomString) < iRandomLength
            If bLetters And Not bNumbers Then
                ' Codes 97 to 122 are the lowercase letters a to z, and 48 to 57 the digits 0 to
                ' 9.
                lChrCode = CInt(Int((122 - 97 + 1) * Rnd() + 97))
            ElseIf Not bLetters And bNumbers Then
                lChrCode = CInt(Int((57 - 48 + 1) * Rnd() + 48))
            Else
                ' When both flags or neither are set, each character is a coin flip: Int of 2 *
                ' Rnd is 0 or 1.
                If CInt(Int((1 - 0 + 1) * Rnd() + 0)) = 1 Then   'letters if 1, numbers if 0
                    lChrCode = CInt(Int((122 - 97 + 1) * Rnd() + 97))
                Else
                    lChrCode = CInt(Int((57 - 48 + 1) * Rnd() + 48))
                End If
            End If
            sChar = Chr(lChrCode)
            If bNoRusNamesakeChars Then
                If LikesAny(sChar, False, "A", "B", "C", "E", "H", "K", "M", "O", "P", "T", "X") Then sChar = ""
            End If
            GetRandomString = GetRandomString & sChar
        Loop
    End Function

    Public Function GetRandomCharOfAny(ParamArray a_sSubstrs() As String) As String
        Dim lIndex As Integer

        On Error Resume Next
        ' Picks an index from 0 to UBound with equal chance, so any argument string, not only a
        ' single character, can come back. With no arguments the lookup fails, the error is
        ' skipped and the result stays unassigned.
        lIndex = GetRandomNumber(0, UBound(a_sSubstrs))
        GetRandomCharOfAny = a_sSubstrs(lIndex)
    End Function

    Public Function GetRandomNumber(Optional ByVal lMinNumber As Integer = 1, Optional ByVal lMaxNumber As Integer = 3) As Integer
        ' Same formula as the length in GetRandomString: the defaults 1 and 3 yield 1, 2 or 3 with
        ' equal chance.
        GetRandomNumber = CLng(Int((lMaxNumber - lMinNumber + 1) * Rnd() + lMinNumber))
    End Function

    Public Function GetLine(ByVal sFullString As String, ByVal sLineStart As String, Optional ByVal sEndLineChar As String = vbCr) As String
        Dim sLine As String

        ' Takes the text after sLineStart and cuts it at the next sEndLineChar, so the start
        ' marker itself is not part of the returned line.
        sLine = AfterSubstr(sFullString, sLineStart, True, 1, False, False, 1, 0)
        GetLine = BeforeSubstr(sLine, sEndLineChar, True, 1, True, True, False, 0)
    End Function

    Public Function GetLineByPattern(ByVal sFullString As String, ByVal sLinePattern As String, Optional ByVal sEndLineChar As String = vbCrLf, Optional ByVal bReverseOrder As Boolean = False) As String
        Dim a_sLines() As String
        Dim iPos As Integer
        Dim sResult As String

        sResult = ""
        ' The default separator here is vbCrLf, unlike the vbCr default of RemoveLinesByPattern
        ' and GetLine.
        a_sLines = Split(sFullString, sEndLineChar)
        If Not bReverseOrder Then
            For iPos = 0 To UBound(a_sLines)
                ' Lines are trimmed of spaces only for the match, and the first hit in scan order
                ' wins; bReverseOrder finds the last matching line instead. No match returns
                ' empty.
                If Trim(a_sLines(iPos)) Like sLinePattern Then
                    sResult = a_sLines(iPos)
                    Exit For
                End If
            Next
        Else
            For iPos = UBound(a_sLines) To 0 Step -1
                If Trim(a_sLines(iPos)) Like sLinePattern Then
                    sResult = a_sLines(iPos)
                    Exit For
                End If
            Next
        End If
        GetLineByPattern = Trim(sResult)
    End Function

    Public Function GetChrsByString(ByVal sString As String, Optional ByVal sInsertChar As String = "") As String
        Dim iPos As Integer
        Dim sResult As String

        sResult = ""
        ' Builds VB source text that rebuilds the string: "ab" becomes Chr(97) & Chr(98), and with
        ' sInsertChar "-" it becomes Chr(97) & "-" & Chr(98).
        For iPos = 1 To Len(sString)
            If sResult > "" Then sResult = sResult & " & "
            If sInsertChar > "" And sResult > "" Then sResult = sResult & """" & sInsertChar & """" & " & "
            sResult = sResult & "Chr(" & Asc(Mid$(sString, iPos, 1)) & ")"
        Next
        GetChrsByString = sResult
    End Function

    Public Function MultiplyString(ByVal sString As String, ByVal iNumber As Integer) As String
        Dim iIndex As Integer
        Dim sResult As String

        sResult = ""
        ' A count of zero or below runs no iterations and returns empty; e.g. ("ab", 3) gives
        ' "ababab".
        For iIndex = 1 To iNumber
            sResult = sResult & sString
        Next
        MultiplyString = sResult
    End Function

    Public Function ReplaceAllSubstrsInBrackets(ByVal sString As String, ByVal sCharToReplace As String, ByVal sReplaceWith As String, Optional ByVal bMatchCase As Boolean = False, Optional ByVal sLeftBracket As String = "(", Optional ByVal sRightBracket As String = ")") As String
        Dim iLeft As Integer
        Dim iRight As Integer
        Dim sSubstr As String
        Dim sResult As String

        On Error Resume Next

        sResult = sString
        Do
            ' The search restarts one past the previous opening bracket, so each one is visited
            ' once; iLeft starts at 0 because Integer locals start at zero.
            iLeft = InStr(iLeft + 1, sResult, sLeftBracket)
            If iLeft > 0 Then
                iRight = InStr(iLeft + 1, sResult, sRightBracket)
                If iRight > 0 Then
                    ' The span runs from the opening bracket to the first closing bracket after
                    ' it, brackets included; e.g. replacing " " with "_" turns "f(a b) g(c d)"
                    ' into "f(a_b) g(c_d)".
                    sSubstr = Mid(sResult, iLeft, iRight - iLeft + 1)
                    ' bMatchCase picks the compare mode: binary when True, case-insensitive text
                    ' comparison when False.
                    sSubstr = Replace(sSubstr, sCharToReplace, sReplaceWith, , , IIf(bMatchCase, vbBinaryCompare, vbTextCompare))
                    sResult = Left(sResult, iLeft - 1) & sSubstr & Mid(sResult, iRight + 1)
                Else
                    Exit Do
                End If
            Else
                Exit Do
            End If
        Loop
        ReplaceAllSubstrsInBrackets = sResult
    End Function

    Public Function ReplaceAllNumers(ByVal sString As String, ByVal sReplaceWithChar As String) As String
        Dim iCh As Integer
        Dim sCh As String
        Dim sResult As String

        On Error Resume Next
        Debug.Assert(Len(sReplaceWithChar) <= 1)
        sResult = ""
        For iCh = 1 To Len(sString)
            sCh = Mid(sString, iCh, 1)
            ' Each character is tested on its own, so every digit is replaced separately; e.g.
            ' ("a1b22", "#") gives "a#b##".
            If IsNumeric(sCh) Then
                sCh = sReplaceWithChar
            End If
            sResult = sResult & sCh
        Next
        ReplaceAllNumers = sResult
    End Function

    Public Function ReplaceAllLetters(ByVal sString As String, ByVal sReplaceWithChar As String) As String
        Dim iCh As Integer
        Dim sCh As String
        Dim sResult As String

        On Error Resume Next
        Debug.Assert(Len(sReplaceWithChar) <= 1)
        sResult = ""
        For iCh = 1 To Len(sString)
            sCh = Mid(sString, iCh, 1)
            If IsChar(sCh, True, "", "", "") Then
                sCh = sReplaceWithChar
            End If
            sResult = sResult & sCh
        Next
        ReplaceAllLetters = sResult
    End Function

    Public Function ReplaceAllNumbersAndLetters(ByVal sString As String, ByVal sReplaceWithChar As String) As String
        On Error Resume Next
        ' Letters are replaced first, and that output then goes through ReplaceAllNumers, so both
        ' kinds end up as sReplaceWithChar.
        ReplaceAllNumbersAndLetters = ReplaceAllNumers(ReplaceAllLetters(sString, sReplaceWithChar), sReplaceWithChar)
    End Function

    Public Function AllSubstrsToLCase(ByVal sString As String, ParamArray a_sSubstrs() As String) As String
        Dim iSubstr As Integer
        Dim sResult As String

        On Error Resume Next
        If sString = "" Then
            AllSubstrsToLCase = ""
            Exit Function
        End If
        sResult = sString
        For iSubstr = 0 To UBound(a_sSubstrs)
            ' Replace without a compare argument is case-sensitive, so only exact-case occurrences
            ' are lowered; e.g. ("SELECT Id", "Id") gives "SELECT id" but leaves "ID" untouched.
            sResult = Replace(sResult, a_sSubstrs(iSubstr), LCase(a_sSubstrs(iSubstr)))
        Next
        AllSubstrsToLCase = sResult
    End Function

    Public Function GetChars(ByVal sChar As String, ByVal lNumber As Integer) As String
        Dim i As Integer
        Dim sResult As String

        sResult = ""
        ' Same loop as MultiplyString; sChar may hold more than one character.
        For i = 1 To lNumber
            sResult = sResult & sChar
        Next
        GetChars = sResult
    End Function

    ''' <summary>
    ''' Surrounds source string with left and right substring if it is not so
    ''' </summary>
    ''' <param name="sString"></param>
    ''' <param name="sLeft"></param>
    ''' <param name="sRight"></param>
    ''' <returns></returns>
    ''' <remarks>Can add brackets to string "relations(id_relation [Bigint,Null], date_fk [Datetime,Null])" if string contains none of its</remarks>
    <Extension()>
    Public Function Brackets(ByVal sString As String, Optional ByVal sLeft As String = "[", Optional ByVal sRight As String = "]") As String
        ' Wraps unless the string already starts with sLeft and ends with sRight; e.g. "name"
        ' becomes "[name]" while "[name]" is kept. "[a] and [b]" also passes the end test and is
        ' returned unchanged.
        If Left(sString, Len(sLeft)) = sLeft And Right(sString, Len(sRight)) = sRight Then
            Brackets = sString
        Else
            Brackets = sLeft & sString & sRight
        End If
    End Function

    <Extension()>
    Public Function IsInBrackets(ByVal sString As String, Optional ByVal sLeft As String = "[", Optional ByVal sRight As String = "]", Optional ByVal bNoInner As Boolean = True) As Boolean
        ' With bNoInner, the default, the string must also hold exactly one sLeft and one sRight,
        ' so "[a]" passes and "[a] [b]" fails; when it is False, only the two ends are checked.
        If Left(sString, Len(sLeft)) = sLeft And Right(sString, Len(sRight)) = sRight Then
            If Not bNoInner Then
                IsInBrackets = True
            ElseIf SubstringCount(sString, sLeft, True, Nothing) = 1 And SubstringCount(sString, sRight, True, Nothing) = 1 Then
                IsInBrackets = True
            End If
        End If
    End Function

    ''' <summary>
    ''' Puts service words of SQL text (Date, Count, Order...) in brackets
    ''' </summary>
    ''' <param name="sSql"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function BracketsServiceWords(ByVal sSql As String) As String
        Dim i As Integer
        Dim sWord As String
        Dim a_sWords() As String
        Dim sWords As String

        On Error Resume Next
        BracketsServiceWords = sSql
        ' Only these words are handled, in three contexts: after a space and before ", ", after
        ' "." and before ",", or after "." and before a space; e.g. "SELECT t.Date, Count, x"
        ' becomes "SELECT t.[Date], [Count], x".
        sWords = "Date,Time,DateTime,Type,Count,Number,Order,Yes,No"
        a_sWords = Split(sWords, ",")
        For i = 0 To UBound(a_sWords)
            sWord = a_sWords(i)
            ' vbTextCompare matches any casing, but the list's spelling is written back, so "date"
            ' becomes "[Date]".
            BracketsServiceWords = Replace(BracketsServiceWords, " " & sWord & ", ", " [" & sWord & "], ", , , vbTextCompare)
            BracketsServiceWords = Replace(BracketsServiceWords, "." & sWord & ",", ".[" & sWord & "],", , , vbTextCompare)
            BracketsServiceWords = Replace(BracketsServiceWords, "." & sWord & " ", ".[" & sWord & "] ", , , vbTextCompare)
        Next
    End Function

    Public Function IsInAngles(ByVal sString As String, Optional ByVal sLeft As String = "<", _
            Optional ByVal sRight As String = ">", Optional ByVal bNoInner As Boolean = False) As Boolean
        ' Same test as IsInBrackets with "<" and ">", but bNoInner defaults to False here, so
        ' "<a><b>" passes unless it is set.
        If Left(sString, Len(sLeft)) = sLeft And Right(sString, Len(sRight)) = sRight Then
            If Not bNoInner Then
                IsInAngles = True
            ElseIf SubstringCount(sString, sLeft, True, Nothing) = 1 And SubstringCount(sString, sRight, True, Nothing) = 1 Then
                IsInAngles = True
            End If
        End If
    End Function

    Public Function IsInQuotes(ByVal sString As String, Optional ByVal bIncludeDblQuotes As Boolean = False, Optional ByVal bNoInnerQuotes As Boolean = False) As Boolean
        ' Single quotes are tried first; double quotes count only when bIncludeDblQuotes is set
        ' and the text is not single-quoted. With bNoInnerQuotes the quote must occur exactly
        ' twice, so "'it''s'" fails.
        If Left(sString, 1) = "'" And Right(sString, 1) = "'" Then
            IsInQuotes = True
            If bNoInnerQuotes Then
                IsInQuotes = (SubstringCount(sString, "'", False, Nothing) = 2)
            End If
        ElseIf bIncludeDblQuotes Then
            If Left(sString, 1) = """" And Right(sString, 1) = """" Then
                IsInQuotes = True
            End If
            If bNoInnerQuotes Then
                IsInQuotes = IsInQuotes And (SubstringCount(sString, """", False, Nothing) = 2)
                ' Debug-only check that a double-quoted string holds no single quotes; it does not
                ' change the result.
                Debug.Assert(SubstringCount(sString, "'", False, Nothing) = 0)
            End If
        End If
    End Function

    Public Function IsInDblQuotes(ByVal sString As String, Optional ByVal bNoInnerQuotes As Boolean = True) As Boolean
        ' bNoInnerQuotes defaults to True here, unlike IsInQuotes: "a" in double quotes passes,
        ' while two quoted parts side by side fail unless it is False. A lone double quote has
        ' matching ends but only one quote, so it fails the strict count.
        If Left(sString, 1) = """" And Right(sString, 1) = """" Then
            If bNoInnerQuotes Then
                Dim iCount As Integer = SubstringCount(sString, """", False, Nothing)
                IsInDblQuotes = (iCount = 2)
            Else
                IsInDblQuotes = True
            End If
        End If
    End Function
End Module
