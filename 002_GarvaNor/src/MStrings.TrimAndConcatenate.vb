' String helpers for text processing: pulling digit runs from the start or end of text, trimming
' whitespace and chosen characters, blanking quoted or pattern-matched content, conditional
' concatenation, rough checks for email, phone and URL text, random strings, and per-character
' replacement. The functions are stateless and independent of each other, except that
' GetRandomString seeds VB's shared Rnd generator once, and GetRandomNumber and GetRandomCharOfAny
' draw from that same generator. Indexing follows VB's 1-based Mid and InStr, and matching uses
' the Like operator. RemoveLinesByPattern calls MyTrim on each line and again on its joined
' result.
Imports System.Web
Imports System.Web.HttpUtility
Imports System.Security.Cryptography

Partial Public Module MStrings

    ''' <summary>
    ''' Scans right to left, skipping non-digits until the first digit is found, then collects
    ''' digits plus the two exception characters until any other character stops it; e.g. "abc 1.5x"
    ''' with sException1 "." gives "1.5", since x is skipped, 5, "." and 1 are collected, and the
    ''' space stops the scan.
    ''' </summary>
    Function GetLastNumber(sString As String, Optional sException1 As String = "", Optional sException2 As String = "") As String

        Dim slet As String
        Dim sLastNumber As String = ""

        Dim i As Integer

        Dim bBadChar As Boolean
        For i = Len(sString) To 1 Step -1
            slet = Mid(sString, i, 1)

            If IsNumeric(slet) Then
                sLastNumber = slet & sLastNumber
            ElseIf sLastNumber > "" Then
                If slet = sException1 Or slet = sException2 Then
                    sLastNumber = slet & sLastNumber
                Else
                    Exit For
                End If
            End If

        Next

        Return sLastNumber
    End Function

    ''' <summary>
    ''' Same scan as GetLastNumber but left to right, with "." and "," as fixed separators; "Price
    ''' 12.50 rub" collects "12.50" and stops at the space after it.
    ''' </summary>
    Function GetFirstNumber(sString As String) As String

        Dim slet As String
        Dim sFirstNumber As String = ""

        Dim i As Integer

        Dim bBadChar As Boolean
        For i = 1 To Len(sString)

            slet = Mid(sString, i, 1)

            If IsNumeric(slet) Then
                sFirstNumber = sFirstNumber & slet
            ElseIf sFirstNumber > "" Then
                If slet = "." Or slet = "," Then
                    sFirstNumber = sFirstNumber & slet
                Else
                    Exit For
                End If
            End If

        Next

        ' A run can end in a separator picked up just before the stopping character, as in "12."
        ' from "12. apples", so the run is passed to RemoveAllEndSubstrs with ".", "," and ".00".
        sFirstNumber = RemoveAllEndSubstrs(sFirstNumber, True, ".", ",", ".00")

        Return sFirstNumber
    End Function


    ''' <summary>
    ''' Right-to-left scan in which a separator is kept only once a digit has already been collected
    ''' to its right; "v1,2.3" gives "1,2.3", and "x.5" collects ".5", which is then passed to
    ''' RemoveAllStartSubstrs.
    ''' </summary>
    Function GetEndNumber(sString As String) As String
        Dim slet As String
        Dim sEndNumber As String = ""
        Dim i As Integer

        For i = Len(sString) To 1 Step -1

            slet = Mid(sString, i, 1)

            If IsNumeric(slet) Or ((slet = "." Or slet = ",") And sEndNumber > "") Then
                sEndNumber = slet & sEndNumber
            ElseIf sEndNumber > "" Then
                Exit For
            End If

        Next

        sEndNumber = RemoveAllStartSubstrs(sEndNumber, True, ".", ",")

        Return sEndNumber
    End Function
    ''' <summary>
    ''' Returns the trimmed text after the last non-digit, or the whole trimmed text if every
    ''' character is a digit; text ending in a non-digit gives "". With bIgnoreSpace, "No 12 345"
    ''' gives "12 345", and without it gives "345".
    ''' </summary>
    Function GetEndingIntegerNumber(sString As String, Optional bIgnoreSpace As Boolean = False) As String

        Dim sTrimmedStr = Trim(sString)
        Dim slet As String

        Dim i As Integer
        For i = Len(sTrimmedStr) To 1 Step -1
            slet = Mid(sTrimmedStr, i, 1)
            If slet = " " And bIgnoreSpace Then
            ElseIf Not IsNumeric(slet) Then
                Return Trim(Mid(sTrimmedStr, i + 1))
            End If
        Next

        Return sTrimmedStr
    End Function


    Function IncreaseEndNumber(sString As String, Optional iPlusNumber As Integer = 1) As String

        Dim sResult As String = sString
        ' The number comes from MWords.GetEndingNumber, and its text is then cut from the end; if
        ' it yields 7 for "Item7", the result is "Item8".
        Dim i As Integer = MWords.GetEndingNumber(sResult, 0)
        sResult = RemoveEndSubstr(sResult, i, False, True)

        sResult += CStr(i + iPlusNumber)

        Return sResult
    End Function

    Function RemoveAllInQuotes(sString As String, Optional sQuote As String = "'") As String

        '=== Remove all in quotes ===
        Dim sResult As String
        sResult = sString

        Dim i As Integer = -1
        Dim j As Integer
        While True
            ' The search starts at i + 2 because an emptied pair leaves the closing quote at i +
            ' 1, which must not be read as a new opening quote; on the first pass i is -1, so the
            ' search starts at 1.
            i = InStr(i + 2, sResult, sQuote, CompareMethod.Binary)
            If i > 0 Then
                j = InStr(i + 1, sResult, sQuote, CompareMethod.Binary)
                If j > 0 Then
                    If j - i > 1 Then
                        ' Both quotes are kept and only their contents are dropped, so "x='ab'
                        ' y='c'" becomes "x='' y=''", and an already empty pair is left as it is.
                        sResult = Left(sResult, i) & Mid(sResult, j)
                    End If
                Else
                    'NOTE: Illegal line must be ignored, this brings troubles. Ex "Sub1(c(0), ")"
                    Exit While
                End If
            Else
                Exit While
            End If
        End While

        RemoveAllInQuotes = sResult
    End Function


    ''' <param name="sPattern">Pattern in VBA Like format, ex.: C:\some path\*.jpg</param>
    Function RemoveLinesByPattern(sString As String, sPattern As String, Optional bMatchCase As Boolean = False, Optional sDelim As String = vbCr, Optional iCount As Integer = -1) As String

        ' Errors are suppressed for the whole function, so a bad Like pattern leaves that line
        ' unmatched instead of raising an error.
        On Error Resume Next

        Dim vLines() As String
        vLines = Split(sString, sDelim)

        Dim i As Integer
        Dim j As Integer

        For i = 0 To UBound(vLines)

            ' Every line visited is trimmed, matched or not, so surviving lines come back trimmed;
            ' lines after the iCount cut-off are not visited and keep their spacing.
            vLines(i) = MyTrim(vLines(i), "")

            If vLines(i) Like sPattern Then
                vLines(i) = ""
                j += 1
            ElseIf Not bMatchCase And UCase(vLines(i)) Like UCase(sPattern) Then
                vLines(i) = ""
                j += 1
            End If

            If iCount > 0 Then
                If j >= iCount Then
                    Exit For
                End If
            End If

        Next

        RemoveLinesByPattern = Join(vLines, sDelim)

        ' Blanked lines leave doubled delimiters, which are collapsed for up to 1000 passes;
        ' original blank lines collapse too. "a" & vbCr & "b" & vbCr & "c" with pattern "b" ends
        ' as "a" & vbCr & "c".
        For i = 0 To 999
            If Contains(RemoveLinesByPattern, sDelim & sDelim, True, 0) Then
                RemoveLinesByPattern = Replace(RemoveLinesByPattern, sDelim & sDelim, sDelim)
            Else
                Exit For
            End If
        Next
        RemoveLinesByPattern = MyTrim(RemoveLinesByPattern, "")

    End Function

    Function RemoveEndPattern(sString As String, sPattern As String, Optional bMatchCase As Boolean = False) As String

        Dim sRemoved As String = ""
        Dim sLet As String
        Dim i As Integer

        Dim sResult As String = sString

        ' Only acts when some suffix can match; the loop then tries suffixes from shortest to
        ' longest and removes the first one that matches, so "file.txt" with ".t?t" tries "t",
        ' "xt" and "txt", then removes ".txt" to give "file".
        If LikesAny(sResult, bMatchCase, "*" & sPattern) Then
            For i = Len(sResult) To 1 Step -1

                sRemoved = Mid(sResult, i)

                If LikesAny(sRemoved, bMatchCase, sPattern) Then
                    Exit For
                End If

            Next
            sResult = Left(sResult, Len(sResult) - Len(sRemoved))
        End If

        RemoveEndPattern = sResult

    End Function

    ''' <summary>
    ''' Lengths from 1 to Len give Left; zero, negative or too-long lengths give the whole string by
    ''' default, or "" when bReturnStringIfOutOfBoundary is False.
    ''' </summary>
    Function MyLeft(sString As String, lLength As Integer, Optional bReturnStringIfOutOfBoundary As Boolean = True) As String

        On Error Resume Next

        MyLeft = ""
        If lLength > 0 And lLength <= Len(sString) Then
            MyLeft = Left(sString, lLength)
        ElseIf bReturnStringIfOutOfBoundary Then
            MyLeft = sString
        End If

    End Function

    Function LeftByPercent(sString As String, lPercent As Integer) As String
        ' The Double length is converted to Integer with banker's rounding, so 50% of a
        ' 5-character string takes 2 characters; percentages over 100 give the whole string
        ' because Left caps at its length.
        LeftByPercent = Left(sString, Len(sString) * lPercent / 100)
    End Function
    Function RightByPercent(sString As String, lPercent As Integer) As String
        RightByPercent = Right(sString, Len(sString) * lPercent / 100)
    End Function

    ''' <summary>
    ''' Strips line feeds, carriage returns, tabs, spaces, non-breaking spaces (Chr(160)) and the
    ''' optional extra character, first from the start and then from the end; vbTab &amp; " *a* "
    ''' with "*" gives "a".
    ''' </summary>
    Function MyTrim(sString As String, Optional sStartAndEndCharToDelete As String = "") As String
        On Error Resume Next

        If sString = "" Then
            Return ""
        End If

        Dim sReturn As String = sString
        Dim bEditing As Boolean = True
        While bEditing
            bEditing = False
            Select Case Left(sReturn, 1)
                Case vbLf, vbCr, vbTab, " ", sStartAndEndCharToDelete, Chr(160)
                    sReturn = Mid(sReturn, 2)
                    bEditing = True
            End Select
            If sReturn = "" Then
                Exit While
            End If
        End While

        While True
            Select Case Right(sReturn, 1)
                Case vbLf, vbCr, vbTab, " ", sStartAndEndCharToDelete, Chr(160)
                    ' Each pass drops one trailing character, and the loop ends at the first
                    ' character not in the set or when the text runs out.
                    sReturn = Left(sReturn, fNoLess(Len(sReturn) - 1, 0))
                Case Else
                    MyTrim = sReturn
                    Exit While
            End Select
            If sReturn = "" Then
                Exit While
            End If
        End While

        Return sReturn
    End Function

    ''' <summary>
    ''' Same trailing pass as MyTrim without the extra character, so leading whitespace stays.
    ''' </summary>
    Function MyRTrim(sString As String) As String
        On Error Resume Next

        If sString = "" Then
            Return ""
        End If

        Dim sReturn As String = sString

        While True
            Select Case Right(sReturn, 1)
                Case vbLf, vbCr, vbTab, " ", Chr(160)
                    sReturn = Left(sReturn, fNoLess(Len(sReturn) - 1, 0))
                Case Else
                    MyRTrim = sReturn
                    Exit While
            End Select
            If sReturn = "" Then
                Exit While
            End If
        End While

        Return sReturn
    End Function

    ''' <summary>
    ''' Concatenate strings
    ''' </summary>
    Function Concatenate(sTextTo As String, ParamArray a_sStrings() As String) As String

        Dim sResult As String = ""
        Dim i As Integer

        ' Pieces are appended only to a non-empty base: ("5", " kg") gives "5 kg", while ("", "
        ' kg") gives "". Trim then removes only spaces at the ends.
        If sTextTo > "" Then
            sResult = sTextTo
            For i = 0 To UBound(a_sStrings)
                sResult &= a_sStrings(i)
            Next
        End If

        Return Trim(sResult)

    End Function
    ''' <summary>
    ''' Like Concatenate, but any empty piece empties the whole result, so ("5", "", " kg") gives
    ''' "".
    ''' </summary>
    Function ConcatenateEx(sTextTo As String, ParamArray a_sStrings() As String) As String

        Dim sResult As String = ""
        Dim i As Integer

        If sTextTo > "" Then
            sResult = sTextTo
            For i = 0 To UBound(a_sStrings)
                If a_sStrings(i) = "" Then
                    sResult = ""
                    Exit For
                End If
                sResult &= a_sStrings(i)
            Next
        End If

        Return Trim(sResult)

    End Function
    Function AddBeforeString(sTextTo As String, sString As String) As String
        ' The key is the trimmed text that BeforeSubstr returns for "|" in sString; when sTextTo
        ' does not contain it, the full sString, including any "|" part, is prepended.
        If Not Contains(sTextTo, Trim(BeforeSubstr(sString, "|", False, 1, True, True, False, 0)), False, 0) Then
            AddBeforeString = sString & sTextTo
        Else
            Return sTextTo
        End If
    End Function


''' <summary>
''' Adds prefix at the start of sTextTo if it isn't EXACTLY there.
''' </summary>
    Function AddPrefix(sTextTo As String, sPrefix As String) As String
        If Not StartsWith(sTextTo, sPrefix, False) Then
            AddPrefix = sPrefix & sTextTo
        Else
            Return sTextTo
        End If
    End Function
    ''' <summary>
    ''' Adds ending at the end of sTextTo if it isn't EXACTLY there.
    ''' </summary>
    Function AddEnding(sTextTo As String, sEnding As String) As String
        If Not EndsWith(sTextTo, sEnding, False) Then
            AddEnding = sTextTo & sEnding
        Else
            Return sTextTo
        End If
    End Function
    ''' <summary>
    ''' Same as AddEnding, so the substring is not doubled when the text already ends with it.
    ''' </summary>
    Function AppendSubstr(sString As String, sSubstr As String) As String
        Return AddEnding(sString, sSubstr)
    End Function

    Function GetLongest(ParamArray a_sStrings() As String) As String
        Dim sLongest As String = ""
        Dim i As Integer
        For i = 0 To UBound(a_sStrings)
            ' The first element is always taken, and later ones replace it only when strictly
            ' longer, so ties keep the earliest; an empty list returns "".
            If i = 0 Or Len(a_sStrings(i)) > Len(sLongest) Then
                sLongest = a_sStrings(i)
            End If
        Next

        Return sLongest
    End Function

    ''' <summary>
    ''' Very approximately determines type of text
    ''' </summary>
    Function IsEmail(sText As String) As Boolean
        If sText > "" Then
            If sText Like "?*@*.??" Or sText Like "?*@*.???" Or sText Like "?*@*.????" Then
                IsEmail = True
                Debug.Assert(SubstringCount(sText, " ", True, Nothing) <= 1)
            End If
        End If
    End Function


    ''' <summary>
    ''' Only Russian standing phone numbers, there are many ways to write phone numbers with spaces and digits
    ''' </summary>
    Function IsPhoneNumber(sText As String) As Boolean
        If sText > "" Then
            ' Any character outside 0-9, such as "+", "-" or a space, rejects the text; after that
            ' the "#*" branch accepts every non-empty digit string, so "123" also returns True.
            If Not sText Like "*[!0-9]*" Then
                If sText Like "7##########*" Then
                    IsPhoneNumber = True
                ElseIf sText Like "#*" Then
                    IsPhoneNumber = True
                End If
            End If
        End If
    End Function



    ''' <summary>
    ''' Very approximately determines type of text
    ''' </summary>
    Function IsUrl(sText As String, Optional bIncludeMailto As Boolean = False, Optional bOrOtherTypeOfLink As Boolean = False) As Boolean
        ' Empty text, or text matching none of the branches, leaves the Boolean result at its
        ' default False.
        If sText > "" Then
            If StartsWith(sText, "http", False) Then
                IsUrl = True
            ElseIf StartsWithAny(sText, "http://", "https://", "www.", "ftp:", "ldap://", "news:", "telnet://", "tel:", "urn:") Then
                IsUrl = True
            ElseIf bIncludeMailto And StartsWith(sText, "mailto:", False) Then
                IsUrl = True
            End If

            ' The looser checks apply only when asked: UNC paths, any text with a dot such as
            ' "example.org", or a slash with characters on both sides.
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
    Function IsIpUrl(sText As String) As Boolean
        Return LikesAny(sText, False, "http://#.#*", "http://##.#*", "http://###.#*")
    End Function
    Function IsStartPage(sUrl As String) As Boolean
        Dim sRight = RemoveEndSubstrs(sUrl, True, "/")
        sRight = Right(sRight, 5)
        If sRight Like "*.??" Then
            IsStartPage = True
        ElseIf sRight Like "*.???" Then
            IsStartPage = True
        ElseIf sRight Like "*.info" Then
            IsStartPage = True
        ElseIf sRight Like "*.????" And Not LikesAny(sRight, False, "*.html", "*.aspx") Then
            IsStartPage = True
        End If
    End Function

    Function Reverse(sString As String) As String
        Dim sReverse As String = ""
        Dim i As Integer
        For i = Len(sString) To 1 Step -1
            sReverse = sReverse & Mid(sString, i, 1)
        Next
        Return sReverse
    End Function

    ''' <summary>
    ''' Returns random string of letters and/or numbers
    ''' </summary>
    Function GetRandomString(Optional iMinLength As Integer = 8, Optional iMaxLength As Integer = 8, Optional bLetters As Boolean = True, Optional bNumbers As Boolean = False, Optional bNoRusNamesakeChars As Boolean = False) As String
        Dim sReturn As String = ""

        Dim sChar As String

        Dim iResult As Integer

        Dim iLength As Integer
        ' The Static flag makes Randomize run once, on the first call in the process, which also
        ' seeds Rnd for GetRandomNumber.
        Static bSeeded As Boolean
        If Not bSeeded Then
            Randomize()
            bSeeded = True
        End If
        ' Gives a uniform length from min to max inclusive: with 6 and 10, 5 * Rnd() lies in [0,
        ' 5), plus 6 gives [6, 11), and Int gives 6 to 10.
        iLength = Int((iMaxLength - iMinLength + 1) * Rnd() + iMinLength)
        While Len(sReturn) < iLength
            If bLetters And Not bNumbers Then
                ' Codes 97 to 122 are lowercase ASCII letters and 48 to 57 are digits; when both
                ' flags match, including both False, each character is picked by a coin flip.
                iResult = Int(26 * Rnd() + 97)
            ElseIf Not bLetters And bNumbers Then
                iResult = Int(10 * Rnd() + 48)
            Else
                If CInt(Int(2 * Rnd() + 0)) = 1 Then
                    iResult = Int(26 * Rnd() + 97)
                Else
                    iResult = Int(10 * Rnd() + 48)
                End If
            End If
            sChar = Chr(iResult)

            If bNoRusNamesakeChars Then
                If LikesAny(sChar, False, "A", "B", "C", "E", "H", "K", "M", "O", "P", "T", "X") Then
                    ' A dropped character adds nothing to the length, so the loop simply draws
                    ' again until the length is reached.
                    sChar = ""
                End If
            End If
            sReturn &= sChar

        End While

        Return sReturn
    End Function

    Function GetRandomCharOfAny(ParamArray a_sSubstrs() As String) As String
        ' For an empty list the index comes out as 0, the array access fails, and the suppressed
        ' error leaves the result Nothing.
        On Error Resume Next

        Dim iRandomIndex As Integer
        iRandomIndex = GetRandomNumber(0, UBound(a_sSubstrs))

        GetRandomCharOfAny = a_sSubstrs(iRandomIndex)
    End Function


    Function GetRandomNumber(Optional lMinNumber As Integer = 1, Optional lMaxNumber As Integer = 3) As Integer
        ' Inclusive on both ends: the defaults give 3 * Rnd() in [0, 3), plus 1, then Int gives 1
        ' to 3. Randomize is not called here, only in GetRandomString.
        GetRandomNumber = Int((lMaxNumber - lMinNumber + 1) * Rnd() + lMinNumber)
    End Function

    Function GetLine(sFullString As String, sLineStart As String, Optional sEndLineChar As String = vbCr) As String
        ' Chains AfterSubstr on sLineStart with BeforeSubstr on sEndLineChar, whose default vbCr
        ' differs from GetLineByPattern's vbCrLf.
        GetLine = BeforeSubstr(AfterSubstr(sFullString, sLineStart, True, 1, False, False, 1, 0), sEndLineChar, True, 1, True, True, False, 0)
    End Function
    ''' <summary>
    ''' Returns first finding
    ''' </summary>
    Function GetLineByPattern(sFullString As String, sLinePattern As String, Optional sEndLineChar As String = vbCrLf, Optional bReverseOrder As Boolean = False) As String
        GetLineByPattern = ""
        Dim v() As String
        v = Split(sFullString, sEndLineChar)

        Dim i As Integer
        Dim bMatched As Boolean
        If Not bReverseOrder Then
            For i = 0 To UBound(v)
                ' Lines are trimmed before matching, so the pattern need not allow for
                ' indentation; the first match, or the last with bReverseOrder, is returned
                ' trimmed, and "" if nothing matches.
                bMatched = Trim(v(i)) Like sLinePattern
                If bMatched Then
                    GetLineByPattern = v(i)
                    Exit For
                End If
            Next
        Else
            For i = UBound(v) To 0 Step -1
                bMatched = Trim(v(i)) Like sLinePattern
                If bMatched Then
                    GetLineByPattern = v(i)
                    Exit For
                End If
            Next
        End If

        Return Trim(GetLineByPattern)
    End Function

    ''' <summary>
    ''' Builds VB source text: "ab" gives Chr(97) &amp; Chr(98), and with sInsertChar "-" gives
    ''' Chr(97) &amp; "-" &amp; Chr(98); the inserted piece goes only between characters.
    ''' </summary>
    Function GetChrsByString(sString As String, Optional sInsertChar As String = "") As String
        Dim i As Integer
        Dim sReturn As String = ""
        For i = 1 To Len(sString)
            If sReturn > "" Then
                sReturn &= " & "
            End If
            If sInsertChar > "" And sReturn > "" Then
                sReturn &= """" & sInsertChar & """ & "
            End If
            sReturn &= "Chr(" & Asc(Mid(sString, i, 1)) & ")"
        Next
        Return sReturn
    End Function

    Function MultiplyString(sString As String, iNumber As Integer) As String
        Dim i As Integer
        MultiplyString = ""
        ' A zero or negative count leaves the result "".
        For i = 1 To iNumber
            MultiplyString &= sString
        Next
    End Function

    ''' <summary>
    ''' Replaces all sCharToReplace by sReplaceWith in all substrings which are surrounded by sLeftBracket and sRightBracket.
    ''' </summary>
    Function ReplaceAllSubstrsInBrackets(sString As String, sCharToReplace As String, sReplaceWith As String, Optional bMatchCase As Boolean = False, Optional sLeftBracket As String = "(", Optional sRightBracket As String = ")") As String

        On Error Resume Next
        Dim i As Integer
        Dim j As Integer
        Dim sLastEdited As String

        Dim sResult As String = sString
        While True
            ' Each left bracket is paired with the next right bracket after it, and only that
            ' span, brackets included, is edited: "f(a,b), g(c,d)" with "," to ";" gives "f(a;b),
            ' g(c;d)".
            i = InStr(i + 1, sResult, sLeftBracket)
            If i > 0 Then
                j = InStr(i + 1, sResult, sRightBracket)
                If j > 0 Then
                    sLastEdited = Mid(sResult, i, j - i + 1)
                    ' Text comparison is used unless bMatchCase is set, so letters are replaced
                    ' regardless of case by default.
                    sLastEdited = Replace(sLastEdited, sCharToReplace, sReplaceWith, , , IIf(bMatchCase, CompareMethod.Binary, CompareMethod.Text))
                    sResult = Left(sResult, i - 1) & sLastEdited & Mid(sResult, j + 1)
                Else
                    Exit While
                End If
            Else
                Exit While
            End If
        End While

        ReplaceAllSubstrsInBrackets = sResult
    End Function

    Function ReplaceAllNumers(sString As String, sReplaceWithChar As String) As String

        On Error Resume Next
        Debug.Assert(Len(sReplaceWithChar) <= 1)

        Dim i As Integer
        Dim slet As String

        ReplaceAllNumers = ""
        For i = 1 To Len(sString)

            slet = Mid(sString, i, 1)

            ' Each digit character is replaced on its own, so "a1b22" with "#" gives "a#b##"; the
            ' length assert is checked only in debug builds.
            If IsNumeric(slet) Then
                slet = sReplaceWithChar
            End If

            ReplaceAllNumers &= slet

        Next

    End Function

    Function ReplaceAllLetters(sString As String, sReplaceWithChar As String) As String

        On Error Resume Next
        Debug.Assert(Len(sReplaceWithChar) <= 1)

        Dim i As Integer
        Dim slet As String

        ReplaceAllLetters = ""
        For i = 1 To Len(sString)

            slet = Mid(sString, i, 1)

            ' Replacement follows IsChar's verdict with these arguments, one character at a time.
            If IsChar(slet, True, "", "", "") Then
                slet = sReplaceWithChar
            End If

            ReplaceAllLetters &= slet

        Next

    End Function


End Module
