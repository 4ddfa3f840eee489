' Provides string helpers for a larger program: splitting around delimiters, stripping quotes,
' checking parenthesis balance, spotting SQL statements, filling bookmarks in URLs and swapping
' digits with look-alike letters. OpenCloseParenthesisEqualOne delegates its counting to
' OpenCloseParenthesisEqual, and the Before/After helpers for tilde, pipe and underscore locate
' the n-th delimiter through MyInStr. GetNumberInLetters and GetNumberByLetters use mirrored
' tables, so each undoes the other for pure digit strings. Most functions run under On Error
' Resume Next, so a failing step is skipped rather than raised, and blank input usually returns an
' empty string.
Partial Public Module MStrings

#Region "SplitDo"
    Public Function AfterEqual(sString As String, Optional ByVal bDoTrim As Boolean = False) As String
        ' The split itself is done by AfterSubstr with "=" as the separator; trimming is optional
        ' and applied afterwards.
        AfterEqual = AfterSubstr(sString, "=", False, 1, False, False, 1, 0)
        If bDoTrim Then
            AfterEqual = Trim(AfterEqual)
        End If
    End Function

#End Region 'SplitDo

#Region "StartsEndsDo"
    ''' <summary>
    ''' Trims first, then removes one double quote from each end only when both ends are double
    ''' quotes, so "  ""abc""  " gives abc, while an unquoted or one-sided value comes back trimmed
    ''' but otherwise unchanged.
    ''' </summary>
    Public Function RemoveOuterQuotes(sExp As String) As String
        On Error Resume Next

        If Trim(sExp) = "" Then
            RemoveOuterQuotes = ""
            Exit Function
        End If

        Dim sOK As String
        Dim sLeft1 As String
        Dim sRight1 As String
        sOK = Trim(sExp)

        sLeft1 = Left(sOK, 1)
        sRight1 = Right(sOK, 1)

        If sLeft1 = sRight1 Then
            If sLeft1 = """" Then
                sOK = Mid(sOK, 2)
                sOK = Left(sOK, Len(sOK) - 1)
            End If
        End If
        RemoveOuterQuotes = sOK

    End Function

#End Region 'StartsEndsDo

#Region "OpenCloseParenthesis"

    ''' <summary>
    ''' The count parameters are ByVal, so the counts filled in by the inner call stay local here
    ''' and serve only the test below. The result is True only when the inner check passes and the
    ''' raw text holds exactly one "(" and one ")".
    ''' </summary>
    Function OpenCloseParenthesisEqualOne(sExpression As String, Optional ByVal iLeftParCount_out As Integer = 0, _
                                          Optional ByVal iRightParCount_out As Integer = 0, _
                                          Optional ByVal bShowMessage As Boolean = False) As Boolean
        On Error Resume Next

        OpenCloseParenthesisEqualOne = OpenCloseParenthesisEqual(sExpression, _
                                          iLeftParCount_out, iRightParCount_out, bShowMessage, "", True)
        If OpenCloseParenthesisEqualOne Then
            If iLeftParCount_out = 1 And iRightParCount_out = 1 Then
                OpenCloseParenthesisEqualOne = True
            Else : OpenCloseParenthesisEqualOne = False
            End If

        End If
    End Function

    ''' <summary>
    ''' Returns True when the raw counts of "(" and ")" match, or, failing that, when they match in
    ''' the text returned by ReplaceContentInQuotesWithChars (called with a single quote and a
    ''' space), so brackets inside quotes, as in Build('('), can be left out. Otherwise the result
    ''' stays at its default False.
    ''' </summary>
    Function OpenCloseParenthesisEqual(sExpression As String, Optional ByRef iLeftParCount_out As Integer = 0, _
                                            Optional ByRef iRightParCount_out As Integer = 0, _
                                            Optional ByVal bShowMessage As Boolean = False, _
                                            Optional ByVal sMessageTitle As String = "", _
                                            Optional ByVal bDoReplaceContentInQuotes As Boolean = True) As Boolean
        On Error Resume Next
        Dim iLeftPar As Integer, iRightPar As Integer
        ' The ByRef outputs are reset first and, further down, always receive the raw counts, even
        ' when only the quote-aware recount made the result True.
        iLeftParCount_out = 0 : iRightParCount_out = 0

        If sMessageTitle = "" Then sMessageTitle = "Aalysis"

        iLeftPar = SubstringCount(sExpression, "(", False, Nothing)
        iRightPar = SubstringCount(sExpression, ")", False, Nothing)

        If iLeftPar = iRightPar And iRightPar = 1 Then
            ' Checks in debug builds that a single pair is not written with ")" before "(".
            Debug.Assert(Not sExpression Like "*)*(*" Or Day(Now) = 13) 'ignore, if day=13
        End If

        If iLeftPar = iRightPar Then
            OpenCloseParenthesisEqual = True

            Debug.Assert(True)
        Else
            If bDoReplaceContentInQuotes Then 'ex.: Build(']')
                Dim sReplacedContentInQuotes As String
                Dim iLeftP As Integer, iRightP As Integer
                sReplacedContentInQuotes = ReplaceContentInQuotesWithChars(sExpression, True, "'", " ", False)

                iLeftP = SubstringCount(sReplacedContentInQuotes, "(", False, Nothing)
                iRightP = SubstringCount(sReplacedContentInQuotes, ")", False, Nothing)
                If iLeftP = iRightP Then
                    OpenCloseParenthesisEqual = True
                End If

            End If

        End If
        iLeftParCount_out = iLeftPar
        iRightParCount_out = iRightPar

        ' The message depends on the raw counts, so it can appear even when the function returns
        ' True because of the quote-aware recount.
        If bShowMessage Then
            If iLeftParCount_out <> iRightParCount_out Then
                Dim sMessage As String
                sMessage = "The number of opening and closing brackets should be the same." & CR & _
                "In this case," & " the opening brackets " & CStr(iLeftParCount_out) & _
                ", closing " & CStr(iRightParCount_out) & "." & CR
                sMessage = sMessage & _
                "Check your expression:" & CR & CR & _
                sExpression
                MsgBox(sMessage, vbExclamation, sMessageTitle)

                Exit Function
            End If
        End If

    End Function

#End Region 'OpenCloseParenthesis


    ''' <summary>
    ''' Trims the text with MyTrim and removes a leading "(" through RemoveStartSubstr, so "(SELECT
    ''' ...)" is recognised, then tests the start against the pipe-separated keyword list. Any other
    ''' input leaves the default False.
    ''' </summary>
    Public Function StartsWithSqlKeyword(sString As String) As Boolean
        On Error Resume Next
        Const constKeywords As String = "SELECT|INSERT|UPDATE|DELETE|CREATE|ALTER|DROP|TRUNCATE" & _
        "|TRANSFORM|PIVOT"
        Dim sCheck As String
        sCheck = RemoveStartSubstr(MyTrim(sString, ""), "(", True, False)
        If StartsWithAnySubstrOfLine(sCheck, constKeywords, "|", "", "") Then StartsWithSqlKeyword = True
    End Function

    ''' <summary>
    ''' Empty input returns False. A one-character string counts as both ends, so "'" with sEqualsTo
    ''' "'" is True. Because only single characters are compared, a longer sEqualsTo never matches.
    ''' </summary>
    Function LeftAndRightCharEqualTo(sString As String, sEqualsTo As String) As Boolean
        If sString = "" Then Exit Function

        Dim sLeft1, sRight1 As String
        sLeft1 = Left(sString, 1)
        sRight1 = Right(sString, 1)

        If sLeft1 = sRight1 Then
            If sLeft1 = sEqualsTo Then
                LeftAndRightCharEqualTo = True
            End If
        End If

    End Function

    ''' <summary>
    ''' Tries the entries in list order, not by earliest position, and returns the 1-based position
    ''' of the first entry found, with that entry in sFoundSubstr_out. With "b|a" and "xab", "b" is
    ''' tried first and 3 is returned, even though "a" sits at 2.
    ''' </summary>
    Public Function GetAnySubstrIn(sString As String, _
                                        sFullLineOfSubstrs As String, _
         Optional ByVal sDelim As String = "|", _
         Optional ByVal bMatchCase As Boolean = False, _
         Optional ByRef sFoundSubstr_out As String = "") As Integer

        On Error Resume Next
        Dim asSubstrs() As String, sSubstr As String

        Dim lRes As Integer, lResL As Integer
        sFoundSubstr_out = ""
        ' An empty entry, from an empty list or a doubled delimiter, reaches InStr as an empty
        ' search string, which returns the start position 1, so it counts as found.
        asSubstrs = Split(sFullLineOfSubstrs, sDelim)
        For Each sSubstr In asSubstrs
            lResL = InStr(1, sString, sSubstr, IIf(bMatchCase, vbBinaryCompare, vbTextCompare))

            If lResL > 0 Then
                lRes = lResL
                sFoundSubstr_out = sSubstr
                GetAnySubstrIn = lRes
                Exit Function
            End If
        Next
        ' Reached only when no entry matched, so the last InStr result here is 0.
        GetAnySubstrIn = lResL
        Exit Function
    End Function

#Region "GetContentIn"

    ''' <summary>
    ''' Uses the first two occurrences of sQuote and needs at least one character between them. For
    ''' "a 'bc' d", the quotes sit at 3 and 6, giving "'bc'" with quotes or "bc" without. Adjacent
    ''' quotes, a single quote or none give "".
    ''' </summary>
    Function GetContentInQuotes(sString As String, Optional ByVal sQuote As String = "'", Optional ByVal bWithQuotes As Boolean = True) As String

        GetContentInQuotes = ""
        Dim lFirstQ As Integer, lSecondQ As Integer

        lFirstQ = InStr(1, sString, sQuote)
        If lFirstQ > 0 Then
            lSecondQ = InStr(lFirstQ + 1, sString, sQuote)
            If lSecondQ > 0 Then
                If lSecondQ - lFirstQ > 1 Then
                    If bWithQuotes Then
                        GetContentInQuotes = Mid(sString, lFirstQ, lSecondQ - lFirstQ + 1)
                    Else : GetContentInQuotes = Mid(sString, lFirstQ + 1, lSecondQ - lFirstQ - 1)

                    End If
                Else
                    GoTo NoQuotes
                End If

            Else
NoQuotes:
                GetContentInQuotes = ""
            End If
        End If

    End Function


#End Region 'GetContentIn

    ''' <summary>
    ''' After an optional "Url:=" prefix is removed, placeholders are filled only if the rest looks
    ''' like an expression once "-", ":" and "/" are removed, holds angle-bracket bookmarks, or
    ''' holds square brackets. Text that passes none of these tests comes back trimmed, with its
    ''' spaces kept as they are.
    ''' </summary>
    Function ReplaceBookmarksInUrl(sUrl As String, Optional ByRef dtA As DataTable = Nothing, Optional ByVal bReplaceSpaceForPercent20 As Boolean = True) As String

        On Error Resume Next
        If Trim(sUrl) = "" Then
            ReplaceBookmarksInUrl = ""
            Exit Function
        End If

        Dim b As Boolean, lURL As Integer
        Dim sOK As String
        sOK = Trim(sUrl)
        If Contains(sOK, "Url:=", False, lURL) Then
            ' Skips the five characters of the "Url:=" marker, using the position that Contains
            ' reports.
            sOK = Mid(sOK, lURL + 5)
        End If
        If MSql.IsExpression(RemoveSubstrs(sOK, True, "-", ":", "/"), False, "", "", "") Then
            b = True
        ElseIf MSql.ContainsBookmarksInAngles(sOK, "<", ">", False, True) Then
            b = True
        Else
            If ContainsBrackets(sOK, "[", "]") Then
                b = True
            End If
        End If
        If b Then
            sOK = ReplaceSomethingInAngles(sOK, dtA, "NULL", "", "0")
            ' Spaces are encoded as %20 only after the placeholders have been replaced.
            If bReplaceSpaceForPercent20 Then
                If Contains(sOK, " ", False, 0) Then
                    sOK = Replace(sOK, " ", "%20")
                End If
            End If
        End If

        ReplaceBookmarksInUrl = sOK

    End Function

#Region "ReplaceBrackets"
    ''' <summary>
    ''' Text that already contains angle-bracket bookmarks is returned unchanged. Otherwise every
    ''' "[" becomes "&lt;" and every "]" becomes "&gt;", so "[Id]" becomes "&lt;Id&gt;" and the two
    ''' bracket styles are never mixed.
    ''' </summary>
    Public Function ReplaceBracketsForAngles(sSqlOrExp As String) As String
        On Error Resume Next

        If Trim(sSqlOrExp) = "" Then
            ReplaceBracketsForAngles = ""
            Exit Function
        End If

        Dim bAng As Boolean
        Dim sOK As String

        sOK = sSqlOrExp
        bAng = MSql.ContainsBookmarksInAngles(sOK, "<", ">", False, True)
        If bAng Then
            Debug.Assert(True)

            GoTo GoNextU
        Else
            sOK = Replace(sOK, "[", "<")
            sOK = Replace(sOK, "]", ">")
        End If
GoNextU:
        ReplaceBracketsForAngles = sOK
        ' Flags in debug builds any input that holds a range such as "[A-", whose brackets would
        ' also have been turned into angles.
        Debug.Assert(Not ContainsAny(sSqlOrExp, False, "[A-", "[А-"))

    End Function
#End Region 'ReplaceBrackets

#Region "NumberLetter"
    ''' <summary>
    ''' Maps each digit to a letter that looks like it and copies every other character unchanged,
    ''' so "2024" becomes "ZOZF".
    ''' </summary>
    Function GetNumberInLetters(sNumber As String) As String
        On Error Resume Next
        If Trim(sNumber) = "" Then
            GetNumberInLetters = ""
            Exit Function
        End If
        Dim i As Integer, sChar As String, sOK As String
        sOK = ""
        For i = 1 To Len(sNumber)
            sChar = Mid(sNumber, i, 1)

            If sChar = "0" Then
                sChar = "O"
            ElseIf sChar = "1" Then
                sChar = "I"
            ElseIf sChar = "2" Then
                sChar = "Z"
            ElseIf sChar = "3" Then
                sChar = "E"
            ElseIf sChar = "4" Then
                sChar = "F"
            ElseIf sChar = "5" Then
                sChar = "S"
            ElseIf sChar = "6" Then
                sChar = "G"
            ElseIf sChar = "7" Then
                sChar = "J"
            ElseIf sChar = "8" Then
                sChar = "B"
            ElseIf sChar = "9" Then
                sChar = "D"
            End If
            sOK = sOK & sChar
        Next
        GetNumberInLetters = sOK
    End Function

    ''' <summary>
    ''' Reverses the digit-to-letter table. Letters that were already in the original text are
    ''' converted too, so "A1B" turns into "AIB" and back into "A18", not the original.
    ''' </summary>
    Function GetNumberByLetters(sLetters As String) As String
        On Error Resume Next
        If Trim(sLetters) = "" Then
            GetNumberByLetters = ""
            Exit Function
        End If
        Dim i As Integer, sChar As String, sOK As String
        sOK = ""
        For i = 1 To Len(sLetters)
            sChar = Mid(sLetters, i, 1)

            If sChar = "O" Then
                sChar = "0"
            ElseIf sChar = "I" Then
                sChar = "1"
            ElseIf sChar = "Z" Then
                sChar = "2"
            ElseIf sChar = "E" Then
                sChar = "3"
            ElseIf sChar = "F" Then
                sChar = "4"
            ElseIf sChar = "S" Then
                sChar = "5"
            ElseIf sChar = "G" Then
                sChar = "6"
            ElseIf sChar = "J" Then
                sChar = "7"
            ElseIf sChar = "B" Then
                sChar = "8"
            ElseIf sChar = "D" Then
                sChar = "9"
            End If
            sOK = sOK & sChar
        Next
        GetNumberByLetters = sOK
    End Function
#End Region 'NumberLetter

#Region "InStr"

    <Extension()>
    Function BeforeSpace(sString As String) As String
        Dim sOK As String, lSp As Integer
        sOK = sString
        lSp = InStr(sOK, " ")
        If lSp > 0 Then
            sOK = Left(sOK, lSp - 1)
        End If
        BeforeSpace = sOK
    End Function

    ''' <summary>
    ''' Cuts before the iTime-th tilde and returns the whole string when there are fewer tildes. For
    ''' "a~b~c" with iTime 2, MyInStr gives 4, so the result is "a~b".
    ''' </summary>
    Function BeforeTilde(sString As String, Optional ByVal iTime As Integer = 1) As String
        Dim sOK As String, lSp As Integer

        sOK = sString
        lSp = MyInStr(1, sOK, "~", False, iTime)
        If lSp > 0 Then
            sOK = Left(sOK, lSp - 1)
        End If
        BeforeTilde = sOK
    End Function

    Function BeforeBeam(sString As String, Optional ByVal iTime As Integer = 1) As String
        Dim sOK As String, lSp As Integer
        sOK = sString
        lSp = MyInStr(1, sOK, "|", False, iTime)
        If lSp > 0 Then
            sOK = Left(sOK, lSp - 1)
        End If
        BeforeBeam = sOK
    End Function

    ''' <summary>
    ''' Returns the text after the iTime-th pipe and the whole string when there are fewer pipes.
    ''' For "x|y|z" with iTime 1 the result is "y|z".
    ''' </summary>
    Function AfterBeam(sString As String, Optional ByVal iTime As Integer = 1) As String
        Dim sOK As String, lSp As Integer
        sOK = sString
        lSp = MyInStr(1, sOK, "|", False, iTime)
        If lSp > 0 Then
            sOK = Mid(sOK, lSp + 1)
        End If
        AfterBeam = sOK
    End Function


    Function BeforeUnderscore(sString As String, Optional ByVal iTime As Integer = 1) As String

        Dim sOK As String, lSp As Integer
        sOK = sString
        lSp = MyInStr(1, sOK, "_", False, iTime)
        If lSp > 0 Then
            sOK = Left(sOK, lSp - 1)
        End If
        BeforeUnderscore = sOK
    End Function

    ''' <summary>
    ''' Finds the iTime-th occurrence by starting each new search one character past the previous
    ''' hit, so overlapping hits count: "aa" in "aaa" is found at 1 and then at 2. The position
    ''' comes back as a string; the callers above store it in an Integer.
    ''' </summary>
    Function MyInStr(lStart As Integer, sString As String, _
       sSubstr As String, Optional ByVal bMatchCase As Boolean = False, _
       Optional ByVal iTime As Integer = 1) As String

        On Error Resume Next
        Dim lFound As Integer, i As Integer
        ' The loop is capped at 99 passes. It stops when a search fails, giving "0", or when the
        ' count reaches iTime. An iTime of zero or below never matches, so the loop runs until a
        ' search fails or the cap is reached.
        For i = 1 To 99
            If i > 1 Then lStart = lFound + 1
            lFound = InStr(lStart, sString, sSubstr, IIf(bMatchCase, vbBinaryCompare, vbTextCompare))
            If i = iTime Then Exit For
            If lFound = 0 Then Exit For
        Next
        MyInStr = CStr(lFound)
    End Function

#End Region 'InStr

End Module
