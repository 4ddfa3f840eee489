' Adds, detects and strips enclosing delimiters (square brackets, angle brackets, parentheses,
' apostrophes and double quotes) on strings, largely for assembling SQL text. The wrapping
' functions add delimiters only when the string does not already start and end with them. The
' removing functions take off one layer under the same end test, while RemoveAllQuotes and
' RemoveAnyBrackets strip every occurrence. Quotes is the central quoting routine: DblQuotes,
' QuotesDbl and QuotesIfHasSpaces all pass through it, and it uses IsInQuotes to tell whether a
' value already looks quoted. Delimiter counts come from SubstringCount, Debug's members are
' imported so Assert is called unqualified, and no module-level state is used.
Imports System.Diagnostics.Debug

Partial Public Module MStrings

    Public Function ReplaceAllNumbersAndLetters(sString as string, sReplaceWithChar as string) as string
        On Error Resume Next
        ' Letters are replaced first and the numbers pass then runs on that result, so both kinds
        ' end up as sReplaceWithChar; what counts as a letter or a number is decided by
        ' ReplaceAllLetters and ReplaceAllNumers.
        Return ReplaceAllNumers(ReplaceAllLetters (sString, sReplaceWithChar), sReplaceWithChar)
    End Function
    
    'form=m.BeforeAfterSubstr&proc=AllSubstrsToLCase
    Public Function AllSubstrsToLCase(sString As String, ParamArray a_sSubstrs() As String) As String
        On Error Resume Next
        Dim lI As Integer
        Dim sResult As String
        'Purpose : Returns from a string all substrings, each converted to lower case.
        '          This is useful for replacing reserved values like time, date, datetime, count, name.

        If sString = "" Then AllSubstrsToLCase = "" : Exit Function

        sResult = sString
        ' With no substrings passed the ParamArray is empty, UBound is -1 and the loop is skipped,
        ' so the input comes back unchanged. Replace compares binary here, so only exact-case hits
        ' are lowered: AllSubstrsToLCase("Date, Time", "Date") gives "date, Time", and "DATE"
        ' would stay as it is.
        For lI = 0 To UBound(a_sSubstrs)
            sResult = Replace(sResult, a_sSubstrs(lI), LCase(a_sSubstrs(lI)))
        Next lI
        AllSubstrsToLCase = sResult
    End Function

    ''' <summary>
    ''' Repeats sChar lNumber times by concatenation. A zero or negative count returns "", and a
    ''' multi-character sChar is repeated whole, so GetChars("ab", 3) is "ababab".
    ''' </summary>
    Public Function GetChars(sChar As String, lNumber As Integer) As String
        Dim lI As Integer
        Dim sResult As String
        sResult = ""
        For lI = 1 To lNumber
            sResult = sResult & sChar
        Next lI
        GetChars = sResult
    End Function

    ''' <summary>
    ''' Wraps only when the string does not already start with sLeft and end with sRight: "Order"
    ''' becomes "[Order]", "[Order]" is returned as is, and "" becomes "[]". Only the ends are
    ''' looked at, so "[a] x [b]" is also left alone.
    ''' </summary>
    Public Function Brackets(sString As String, Optional sLeft As String = "[", Optional sRight As String = "]") As String
        If Left(sString, Len(sLeft)) = sLeft And Right(sString, Len(sRight)) = sRight Then
            Brackets = sString
        Else
            Brackets = sLeft & sString & sRight
        End If
    End Function

    ''' <summary>
    ''' With bNoInner (the default) the string must hold exactly one sLeft and one sRight, so "[a]"
    ''' is True while "[a].[b]" is False; with bNoInner False only the two ends are checked. Any
    ''' path that assigns nothing returns False.
    ''' </summary>
    Public Function IsInBrackets(sString As String, Optional sLeft As String = "[", Optional sRight As String = "]", Optional bNoInner As Boolean = True) As Boolean
        If Left(sString, Len(sLeft)) = sLeft And Right(sString, Len(sRight)) = sRight Then
            If Not bNoInner Then
                IsInBrackets = True
            ElseIf SubstringCount(sString, sLeft, True, Nothing) = 1 And SubstringCount(sString, sRight, True, Nothing) = 1 Then
                IsInBrackets = True
            End If
        End If
    End Function

    ''' <summary>
    ''' Brackets a listed word only in three spots: between a space and ", ", after "." and before
    ''' ",", or after "." and before a space. Matching ignores case, but the bracketed word is
    ''' written in the list's case, so "SELECT date, t.Count FROM t" becomes "SELECT [Date],
    ''' t.[Count] FROM t". A word at the very start or end of the string, or beside other
    ''' punctuation, stays unbracketed.
    ''' </summary>
    Public Function BracketsServiceWords(sSql As String) As String
        On Error Resume Next
        Dim asSrv() As String
        Dim sSrv As String
        Dim lI As Integer
        Dim sResult As String = sSql

        Dim sServiceWords As String = ("Date,Time,DateTime,Type,Count,Number,Order,Yes,No")
        asSrv = Split(sServiceWords, ",")
        For lI = 0 To UBound(asSrv)
            sSrv = asSrv(lI)
            sResult = Replace(sResult, " " & sSrv & ", ", " [" & sSrv & "], ", , , vbTextCompare)
            sResult = Replace(sResult, "." & sSrv & ",", ".[" & sSrv & "],", , , vbTextCompare)
            sResult = Replace(sResult, "." & sSrv & " ", ".[" & sSrv & "] ", , , vbTextCompare)
        Next

        Return sResult
    End Function

    ''' <summary>
    ''' Same test as IsInBrackets for "&lt;" and "&gt;", but bNoInner defaults to False here, so
    ''' "&lt;a&gt;&lt;b&gt;" counts as enclosed unless the caller asks for the single-pair check.
    ''' </summary>
    Public Function IsInAngles(sString As String, Optional sLeft As String = "<", Optional sRight As String = ">", Optional bNoInner As Boolean = False) As Boolean
        If Left(sString, Len(sLeft)) = sLeft And Right(sString, Len(sRight)) = sRight Then
            If Not bNoInner Then
                IsInAngles = True
            ElseIf SubstringCount(sString, sLeft, True, Nothing) = 1 And SubstringCount(sString, sRight, True, Nothing) = 1 Then
                IsInAngles = True
            End If
        End If
    End Function

    ''' <summary>
    ''' Apostrophes are tested first and win; double quotes are considered only when
    ''' bIncludeDblQuotes is set. With bNoInnerQuotes the quote character must occur exactly twice,
    ''' so 'a'b' fails. A lone apostrophe passes the end test and is True unless bNoInnerQuotes is
    ''' set.
    ''' </summary>
    Public Function IsInQuotes(sString As String, Optional bIncludeDblQuotes as Boolean = false, Optional bNoInnerQuotes As Boolean = False) As Boolean
        Dim sLeftChar As String = Left(sString, 1)
        Dim sRightChar As String = Right(sString, 1)

        If sLeftChar = "'" And sRightChar = "'" Then
            IsInQuotes = True
            If bNoInnerQuotes Then
                IsInQuotes = SubstringCount(sString, "'", False, Nothing) = 2
            End If
        ElseIf bIncludeDblQuotes Then
            If sLeftChar = """" And sRightChar = """" Then
                IsInQuotes = True
            End If
            ' In debug builds this inner check also asserts that a double-quoted value holds no
            ' apostrophe.
            If bNoInnerQuotes And sLeftChar = """" And sRightChar = """" Then
                IsInQuotes = SubstringCount(sString, """", False, Nothing) = 2
                Assert(SubstringCount(sString, "'", False, Nothing) = 0)
            End If
        End If
    End Function
    
    ''' <summary>
    ''' Unlike IsInQuotes, the inner check is on by default: ab wrapped in double quotes is True,
    ''' while a"b wrapped in double quotes holds three and is False unless bNoInnerQuotes is False.
    ''' </summary>
    Public Function IsInDblQuotes(sString as string, Optional bNoInnerQuotes as boolean = true) as Boolean
        Dim sLeftChar As String = Left(sString, 1)
        Dim sRightChar As String = Right(sString, 1)
        Dim lCount as integer
        
        If sLeftChar = """" And sRightChar = """" Then
            If bNoInnerQuotes Then
                lCount = SubstringCount(sString, """", False, Nothing)
                IsInDblQuotes = lCount = 2
            Else
                IsInDblQuotes = True
            End If
        End If
    End Function

    ''' <summary>
    ''' The apostrophe counterpart of IsInDblQuotes: 'ab' is True, and 'a'b', with three
    ''' apostrophes, is False unless bNoInnerApostrophe is False. A string not starting and ending
    ''' with an apostrophe returns False.
    ''' </summary>
    Public Function IsInApostrophe(sString as string, Optional bNoInnerApostrophe as boolean = true) as Boolean
        Dim sLeftChar As String = Left(sString, 1)
        Dim sRightChar As String = Right(sString, 1)
        Dim lCount as integer

        If sLeftChar = "'" And sRightChar = "'" Then
            If bNoInnerApostrophe Then
                lCount = SubstringCount(sString, "'", False, Nothing)
                IsInApostrophe = lCount = 2
            Else
                IsInApostrophe = True
            End If
        End If
    End Function

    Public Function Parentheses(sString as string, Optional sLeft as string = "(", Optional sRight as string = ")", Optional bDoTrim as boolean = True) as string
        'Purpose: Enclose the string in sLeft and sRight
        Dim sResult As String = sString
        ' Trimming happens before the end test, so "  x " and " (x) " both become "(x)". With
        ' bDoTrim False, padded text fails the end test and is wrapped with its spaces. Only the
        ' two ends are checked, so "(a) or (b)" is returned unwrapped.
        If bDoTrim Then sResult = Trim(sResult)
        If Not(Left(sResult, Len(sLeft)) = sLeft And Right(sResult, Len(sRight)) = sRight) Then
            sResult = sLeft & sResult & sRight
        End If
        Return sResult
    End Function

    Public Function ExtractFromParentheses(sString As String) As String
        'Purpose: Extracts the text between the first "(" and the next ")".
        Return BeforeSubstr(AfterSubstr(sString, "(", True, 1, True, False, 1, 0), ")", True, 1, True, True, False, 0)
    End Function

    Public Function RemoveBrackets(sString As String, Optional sLeft As String = "[", Optional sRight As String = "]") As String
        Dim sResult As String = sString
        ' A wrapped string loses one layer only, so "[[a]]" gives "[a]". Otherwise, if the counts
        ' of sLeft and sRight differ, every occurrence of both is removed, so "a]b" gives "ab";
        ' balanced but unwrapped text such as "x[a]y" is returned unchanged.
        If Left(sResult, Len(sLeft)) = sLeft And Right(sResult, Len(sRight)) = sRight Then
            sResult = Mid(sResult, Len(sLeft) + 1)
            sResult = Left(sResult, Len(sResult) - Len(sRight))
        ElseIf SubstringCount(sResult, sLeft, True, Nothing) <> SubstringCount(sResult, sRight, True, Nothing) Then
            sResult = Replace(sResult, sLeft, "")
            sResult = Replace(sResult, sRight, "")
        End If

        Return sResult
    End Function

    Public Function RemoveAngles(sString As String, Optional sLeft As String = "<", Optional sRight As String = ">") As String
        Dim sResult As String = sString
        ' Mirrors RemoveBrackets for the angle pair: "<tag>" gives "tag", the unbalanced "a>b"
        ' gives "ab", and the balanced but unwrapped "x<a>y" is returned unchanged.
        If Left(sResult, Len(sLeft)) = sLeft And Right(sResult, Len(sRight)) = sRight Then
            sResult = Mid(sResult, 2)
            sResult = Left(sResult, Len(sResult) - Len(sRight))
        ElseIf SubstringCount(sResult, sLeft, True, Nothing) <> SubstringCount(sResult, sRight, True, Nothing) Then
            sResult = Replace(sResult, sLeft, "")
            sResult = Replace(sResult, sRight, "")
        End If
        Return sResult
    End Function

    Public Function RemoveAllBrackets(sString As String) As String
        Dim sResult As String = sString
        ' Spaces are put around an equals sign next to a bracket before RemoveSubstrs runs, so
        ' "x=[y]" reaches it as "x = [y]".
        sResult = Replace(sResult, "=[", " = [")
        sResult = Replace(sResult, "]=", "] = ")
        sResult = RemoveSubstrs(sResult, True, "[", "]")
        Return sResult
    End Function

    ''' <summary>
    ''' Every occurrence is removed, not only the outer ones; with apostrophes removed, "O'Brien"
    ''' becomes "OBrien". Each flag switches one quote kind.
    ''' </summary>
    Public Function RemoveAllQuotes(sString As String, Optional bRemoveQuotes As Boolean = True, Optional bRemoveApostrophe As Boolean = True) As String
        Dim sResult As String = sString
        If bRemoveQuotes Then
            sResult = Replace(sResult, """", "")
        End If
        If bRemoveApostrophe Then
            sResult = Replace(sResult, "'", "")
        End If
        Return sResult
    End Function

    Public Function RemoveOuterDblQuotes(sExp As String) As String
        On Error Resume Next
        'Purpose - Remove quotes from around the string but only if the first and last chars are quotes
        Dim sResult As String
        Dim sLeft As String
        Dim sRight As String
        
        ' Blank or whitespace-only input returns "". The end test runs on the trimmed text, so
        ' padded input loses its padding even when no quotes come off.
        If Trim(sExp) = "" Then RemoveOuterDblQuotes = "" : Exit Function
        sResult = Trim(sExp)
        sLeft = Left(sResult, 1)
        sRight = Right(sResult, 1)
        ' One layer of double quotes comes off, and only when both ends are double quotes. For a
        ' lone double quote, Mid leaves nothing, and the negative length given to Left raises an
        ' error that On Error Resume Next passes over, so the result is "".
        If sLeft = sRight Then
            If sLeft = """" Then
                sResult = Mid(sResult, 2)
                sResult = Left(sResult, Len(sResult) - 1)
                ' The inner-quote check feeds only debug assertions; the stripped string is
                ' returned whatever it finds.
                If InStr(1, sResult, """") <> 0 Then
                    If Not Contains(ReplaceContentInQuotesWithChars(sResult, True, "'", "X", False), """", False, 0) Then
                        Assert(True)
                    Else
                        Assert(Day(Now) = 12)
                    End If
                End If
            End If
        End If
        RemoveOuterDblQuotes = sResult
    End Function

    Public Function RemoveAllParentheses(sString As String) As String
        Dim sResult As String = sString
        sResult = RemoveSubstrs(sResult, True, "(", ")")
        Return sResult
    End Function

    Public Function RemoveParentheses(sString As String, Optional sLeft As String = "(", Optional sRight As String = ")") As String
        'Purpose: Removes a leading sLeft and, if the string also ends with it, the trailing sRight
        Dim sResult As String = sString
        Dim sFirstChar As String
        Dim sLastChar As String


        sFirstChar = Left(sResult, 1)
        sLastChar = Right(sResult, 1)
        ' The first and last single characters are compared with sLeft and sRight, so only
        ' single-character delimiters can match. "(a)" gives "a", "(a" gives "a", "a)" is returned
        ' unchanged, and "()" gives "".
        If sFirstChar = sLeft And sLastChar = sRight Then
            sResult = Mid(sResult, Len(sLeft) + 1)
            sResult = Left(sResult, fNoLess(Len(sResult) - Len(sRight), 0))
        ElseIf sFirstChar = sLeft And sLastChar <> sRight Then
            sResult = Mid(sResult, Len(sLeft) + 1)
        Else
            sResult = sString
        End If
        Return sResult
    End Function

    ''' <summary>
    ''' Removes every occurrence anywhere in the string, not just enclosing pairs, so with all flags
    ''' on "f(a[1])&lt;b&gt;" gives "fa1b".
    ''' </summary>
    Public Function RemoveAnyBrackets(sString As String, Optional bRemoveParentheses As Boolean = True, Optional bRemoveBrackets As Boolean = True, Optional bRemoveAngleBrackets As Boolean = True) As String
        Dim sResult As String = sString
        If bRemoveParentheses Then
            sResult = Replace(sResult, "(", "")
            sResult = Replace(sResult, ")", "")
        End If
        If bRemoveBrackets Then
            sResult = Replace(sResult, "[", "")
            sResult = Replace(sResult, "]", "")
        End If
        If bRemoveAngleBrackets Then
            sResult = Replace(sResult, "<", "")
            sResult = Replace(sResult, ">", "")
        End If

        Return sResult
    End Function

    Public Function RemoveSurround(sString As String, Optional sChar1 As String = """", Optional sChar2 As String = "'", Optional sChar3 As String = "#") As String
        Dim sResult As String
        Dim sLeft As String = Left(sString, 1)
        Dim sRight As String = Right(sString, 1)

        ' One layer comes off only when both ends are the same character and it is one of the
        ' three given: 'abc' gives abc and #x# gives x. Text whose ends differ is returned
        ' unchanged, as is "", whose empty ends match none of the defaults.
        If sLeft = sRight And (sLeft = sChar1 Or sLeft = sChar2 Or sLeft = sChar3) Then
            sResult = Mid(sString, 2, fNoLess(Len(sString) - 2, 0))
        Else
            sResult = sString
        End If
        Return sResult
    End Function
    
    ' form=m.BeforeAfterSubstr&proc=Quotes&Title=Quotes Variations
    Public Function Quotes(vValue As Object, Optional sSurrChar As String = "'", Optional bDoNotSurroundEmptyString As Boolean = False, Optional bDoDoubleQuotesInside As Boolean = True, Optional ByVal sCalledFrom As String = "", Optional bDuplicateInner As Boolean = False) As String
        Dim bLooksLikeSVBCmd As Boolean
        Dim sValue As String
        Dim sAlternateSurr As String

        ' DBNull is treated as an empty string, so it comes back as two surround characters ('' by
        ' default), or as "" with bDoNotSurroundEmptyString.
        If IsDBNull(vValue) Then vValue = ""
        sValue = CStr(vValue)
        If sValue > "" Then
            ' The exact text NULL is returned bare, without surround characters.
            If sValue = "NULL" Then Quotes = sValue : Exit Function
            If sCalledFrom = "VBScript" Then
                Assert(True)
            Else
                If InStr(sValue, Chr(145)) > 0 Then   '145=Open Q. no backets, unicode inserted by Word (as for Valentine ’s Day, or key1 = ‘Name/Type’)
                    sValue = Replace(sValue, Chr(145), "'")
                End If
                If InStr(sValue, Chr(146)) > 0 Then  '[146=Close Q. no backets, unicode inserted by Word]
                    Assert(Day(Now) = 10)
                    sValue = Replace(sValue, Chr(146), "'")
                End If
            End If

            ' IsInQuotes is asked about apostrophes only, so a value counts as already quoted just
            ' when it starts and ends with an apostrophe; double-quoted input falls through to the
            ' next branch.
            bLooksLikeSVBCmd = IsInQuotes(sValue, False, False)
            If bLooksLikeSVBCmd Then
                '1. this seems like a quoted string that may have inner quotes but no consecutive of single quotes
                If sValue Like "*'*" = False Then
                    sValue = sSurrChar & sValue & sSurrChar   'Is in Quotes and inner quotes are not consecutive
                Else
                    ' With the default apostrophe, 'abc', holding two apostrophes, comes back
                    ' unchanged. A value like 'a'b' holds more, so it is wrapped in double quotes
                    ' instead. When sSurrChar is a double quote, an apostrophe-wrapped value is
                    ' simply wrapped again.
                    If Left(sValue, 1) = sSurrChar And Right(sValue, 1) = sSurrChar Then
                        If SubstringCount(sValue, sSurrChar, False, Nothing) = 2 Then
                            'Already surrounded by sSurrChar; leave as is
                        Else
                            sValue = """" & sValue & """"
                        End If
                    Else
                        sValue = sSurrChar & sValue & sSurrChar
                    End If
                End If
            ElseIf bDoDoubleQuotesInside Then
                '2. Value is a double or single quoted string that may have internal quotes but is not surrounded by quotes
                If InStr(sValue, sSurrChar) = 0 Then
                    ' A value with no sSurrChar inside is wrapped as is, so abc gives 'abc'.
                    sValue = sSurrChar & sValue & sSurrChar  'Not in quotes
                Else
                    Assert(MSql.IsSqlCommand(sValue, True, "") Or sValue Like "* *" = False Or Day(Now) >= 1)
                    ' For the apostrophe, inner apostrophes are doubled in SQL style before
                    ' wrapping, so O'Brien gives 'O''Brien'.
                    If sSurrChar = "'" Then
                        sAlternateSurr = """"
                        sValue = Replace(sValue, sSurrChar, sSurrChar & sSurrChar)
                        sValue = sSurrChar & sValue & sSurrChar
                    ElseIf sSurrChar = """" Then
                        ' For a double-quote surround, inner double quotes are doubled when the
                        ' value also holds an apostrophe or bDuplicateInner is set. Otherwise they
                        ' turn into apostrophes and the value is wrapped in apostrophes, so a "b"
                        ' gives 'a 'b''.
                        sAlternateSurr = "'"
                        If InStr(sValue, sAlternateSurr) > 0 Then  'If contains alternate Surr then duplicate inner
                            sValue = Replace(sValue, sSurrChar, sSurrChar & sSurrChar)
                            sValue = sSurrChar & sValue & sSurrChar
                        ElseIf bDuplicateInner Then
                            sValue = Replace(sValue, sSurrChar, sSurrChar & sSurrChar)
                            sValue = sSurrChar & sValue & sSurrChar
                        Else
                            sValue = Replace(sValue, """", "'")
                            sValue = sAlternateSurr & sValue & sAlternateSurr
                        End If
                    Else
                        ' Any other surround character is escaped by doubling it inside, then
                        ' wrapped.
                        sValue = Replace(sValue, sSurrChar, sSurrChar & sSurrChar)
                        sValue = sSurrChar & sValue & sSurrChar
                    End If
                End If
            Else
                '3. Value is neither quote nor double quoted. Add Single Quotes.
                sValue = sSurrChar & sValue & sSurrChar
            End If
        ElseIf bDoNotSurroundEmptyString = False Then
            sValue = sSurrChar & sSurrChar
        End If
        Quotes = sValue
    End Function

    Public Function DblQuotes(vValue As Object, Optional sSurrChar As String = """", Optional bDoNotSurroundEmptyString As Boolean = False, Optional bDuplicateInner As Boolean = False) As String
        Dim sValue As String
        sValue = CStr(vValue)
        ' With its default inner check, IsInDblQuotes passes a value holding exactly two double
        ' quotes, both at the ends, and that value comes back unchanged. Anything else goes to
        ' Quotes with bDoDoubleQuotesInside on, so abc becomes "abc" and a value with three double
        ' quotes is re-quoted by Quotes' rules.
        If Not IsInDblQuotes(sValue) Then
            sValue = Quotes(sValue, sSurrChar, bDoNotSurroundEmptyString, True, , bDuplicateInner)
        End If
        DblQuotes = sValue
    End Function

    Public Function QuotesIfHasSpaces(vValue As Object, Optional sSurrChar As String = "'", Optional bDoNotSurroundEmptyString As Boolean = False) As String
        Dim sValue As String
        sValue = CStr(vValue)
        ' Like "* *" matches any value containing a space character, so "a b" gives 'a b', while
        ' "ab" or a tab-separated value is returned untouched.
        If sValue Like "* *" Then
            sValue = Quotes(sValue, sSurrChar, bDoNotSurroundEmptyString)
        End If
        QuotesIfHasSpaces = sValue
    End Function

    Public Function QuotesDbl(vValue As Object, Optional sSurrChar As String = """", Optional bDoNotSurroundEmptyString As Boolean = False) As String
        ' Unlike DblQuotes there is no already-quoted check and bDuplicateInner stays False, so a
        ' value such as a "b" comes back as 'a 'b'' from the double-quote branch of Quotes.
        QuotesDbl = Quotes(vValue, sSurrChar, bDoNotSurroundEmptyString)
    End Function

    Public Function RemoveQuotes(sString as string, Optional bOnlyIfNoSpaces as boolean = false, Optional bDoReplaceDoubleQuotesForSingle as Boolean = false) as string
        On Error Resume Next

        ' Empty input returns "" at once; a string whose first and last characters differ is
        ' returned unchanged further down.
        If sString = "" Then RemoveQuotes = "" : Exit Function
        Dim sFinal As String = sString
        Dim sLeftChar As String = Left(sFinal, 1)
        Dim sRightChar As String = Right(sFinal, 1)
        Dim sNewLeftChar As String
        Dim sNewRightChar As String
        Dim bLeftQMatch As Boolean
        Dim bRightQMatch As Boolean
        bRightQMatch = False
        Dim bOK as boolean
        Dim lCountSingle as integer
        Dim lCountDbl as integer
        Dim sSubstr as string
        Dim sMatch as string
        

        'First remove as many matching surrounding quotes as exist in string
        If sLeftChar = """ And sRightChar = """ Then
            sFinal = Mid(sFinal, 2, Len(sFinal) - 2)
        ElseIf sLeftChar = sRightChar Then
            'If this is a quotes and left is part of sRight then remove inner single quotes
            If sLeftChar = sRightChar And sLeftChar = "'" Then
                ' Apostrophe ends count as a removable pair only when no apostrophe is inside, so
                ' 'abc' qualifies and 'a'b' does not and is returned as is.
                sSubstr = Mid(sFinal, 2, fNoLess(Len(sFinal) - 2, 0))
                bRightQMatch = Contains(sSubstr, "'", False, 0)
                If bRightQMatch Then
                    bRightQMatch = False
                Else
                    bRightQMatch = True    'This can be a normal quote
                End If
            ElseIf sLeftChar = sRightChar And sLeftChar = "‘" Then
                sSubstr = Mid(sFinal, 2, fNoLess(Len(sFinal) - 2, 0))
                bRightQMatch = Contains(sSubstr, "'", False, 0)
                If bRightQMatch Then
                    bRightQMatch = False
                Else
                    bRightQMatch = True    'This can be a normal quote
                End If
            ElseIf sLeftChar = sRightChar And sLeftChar = Chr(34) Then
                ' Double-quote ends follow the same rule: the inner part must hold no double
                ' quote.
                sSubstr = Mid(sFinal, 2, Len(sFinal) - 2)
                bRightQMatch = Contains(sSubstr, Chr(34), False, 0)
                If bRightQMatch Then
                    bRightQMatch = False
                Else
                    bRightQMatch = True    'This can be a normal quote
                End If
            ElseIf sLeftChar = """ And sRightChar = """ Then
                bRightQMatch = True
            End If
            ' Equal end characters that are not quotes, as in xabx, leave bRightQMatch False, so
            ' nothing is removed.
            sMatch = sLeftChar
        Else
            Return sFinal
        End If
        If bRightQMatch Then
            ' With bOnlyIfNoSpaces, a quoted value containing spaces, such as 'a b', keeps its
            ' quotes.
            If bOnlyIfNoSpaces Then
                bOK = Not(ContainsSpaces(sFinal))
            Else
                bOK = True
            End If

            If bOK Then
                ' The counts cover the whole string, ends included, so a pair with none of its own
                ' kind inside counts 2, which keeps bOK True.
                lCountSingle = SubstringCount(sFinal, "'", False, Nothing)
                lCountDbl = SubstringCount(sFinal, Chr(34), False, Nothing)
                If sLeftChar = "'" Then
                    If lCountSingle = 2 Then
                        bOK = True
                    Else
                        Assert(InStr(sFinal, Chr(34)) = 0 or Day(Now) = 6)
                        If lCountSingle = 4 Then
                            bOK = False
                            If MSql.IsSqlCommand(RemoveStartAndEndSubstr(sFinal, "'", False, True), True, "") Then
                                ''First and last are ''
                                bOK = True
                            End If
                        ElseIf lCountSingle = 6 Then
                            Assert(Day(Now) = 4)
                        Else
                            Assert(True)
                            If lCountSingle Mod 2 = 0 Then
                                bOK = False
                            Else
                                bOK = False
                            End If
                        End If
                    End If
                ElseIf sLeftChar = Chr(34) Then
                    bOK = True
                    If lCountDbl = 2 Then
                        bOK = True
                    ElseIf lCountDbl = 4 Then
                        'remove only of starting and ending middle chars are not same char
                        sNewLeftChar = Mid(sFinal, 2, 1)
                        sNewRightChar = Mid(sFinal, Len(sFinal) - 1, 1)
                        If sNewLeftChar = sNewRightChar And sNewLeftChar = sLeftChar Then
                            'Skip first and last Char
                            bOK = False
                        Else
                            bOK = True
                        End If
                    ElseIf lCountDbl = 6 Then
                        bOK = True
                    Else
                        Assert(True)
                        If lCountDbl Mod 2 = 0 Then
                            bOK = False
                        Else
                            bOK = False
                        End If
                    End If
                ElseIf sLeftChar = """ Then" Then
                    bOK = True
                End If
            End If
            If bOK Then
                'so asume that you can remove the end quotes
                If Len(sFinal) > 1 Then
                    sFinal = Mid(sFinal, 2, Len(sFinal) - 2)
                End If
                ' Doubled double quotes are collapsed only after the ends come off: 'say ""hi""'
                ' gives say "hi".
                If bDoReplaceDoubleQuotesForSingle Then
                    sFinal = Replace(sFinal, """""", """")
                End If
            End If
        End If
        RemoveQuotes = sFinal
    End Function

    Public Function RemoveQuotation(sString as string) as string
        ' Calls RemoveQuotes with its defaults, so there is no space check and no collapsing of
        ' doubled quotes.
        RemoveQuotation = RemoveQuotes(sString)
    End Function

    Public Function ReplaceSingleQuotes(sValue as string) as string
        ' Doubles each apostrophe, the same escaping Quotes applies, but adds no surround
        ' characters: O'Brien gives O''Brien.
        ReplaceSingleQuotes = Replace(sValue, "'", "''")
    End Function

    Public Function QuotesIfWithSpace(sValue as string) as string
        Dim sResult as String = sValue
        ' Unlike QuotesIfHasSpaces, this always uses double quotes and never checks for existing
        ' ones, so a spaced value already in double quotes gets a second pair.
        If sValue Like "* *" Then 
            sResult = """" & sResult & """" 
        End If
        Return sResult
    End Function

End Module
