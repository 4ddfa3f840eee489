Partial Public Module MStrings

Public Function IsInApostrophe(sString As String, Optional bNoInnerApostrophe As Boolean = True) As Boolean

Dim bIsInApostrophe As Boolean
Dim lCount As Integer
    
    ' A lone apostrophe passes both end tests. With bNoInnerApostrophe its count is 1, so the
    ' result is False.
    If Left(sString, 1) = "'" And Right(sString, 1) = "'" Then
        If bNoInnerApostrophe Then
            lCount = SubstringCount(sString, "'", False, Nothing)
            bIsInApostrophe = (lCount = 2)
        Else
            bIsInApostrophe = True
        End If
    End If
    
    IsInApostrophe = bIsInApostrophe
    
End Function

Public Function Parentheses(sString As String, _
                   Optional sLeft As String = "(", Optional sRight As String = ")", Optional bDoTrim As Boolean = True) As String
'Puts parentheses to all sString (Adds sLeft or sRight to sString when they are not yet present)
'
    Dim sResult As String

    sResult = sString
    If bDoTrim Then sResult = Trim(sResult)
    ' Both delimiters are added unless both are already present: "a" becomes "(a)", and "(a"
    ' becomes "((a)".
    If Not (Left(sResult, Len(sLeft)) = sLeft And Right(sResult, Len(sRight)) = sRight) Then sResult = sLeft & sResult & sRight

    Parentheses = sResult

End Function
Public Function ExtractFromParentheses(sString As String) As String

    ExtractFromParentheses = BeforeSubstr(AfterSubstr(sString, "(", True, 1, True, False, 1, 0), ")", True, 1, True, True, False, 0)

End Function
Public Function RemoveBrackets(sString As String, _
                      Optional sLeft As String = "[", Optional sRight As String = "]") As String

Dim sResult As String

    sResult = sString
    If Left(sResult, Len(sLeft)) = sLeft And Right(sResult, Len(sRight)) = sRight Then
        ' Len(sLeft) characters are dropped at the start and Len(sRight) at the end.
        sResult = Mid(sResult, Len(sLeft) + 1)
        sResult = Left(sResult, Len(sResult) - Len(sRight))

    ElseIf Not SubstringCount(sResult, sLeft, True, Nothing) = SubstringCount(sResult, sRight, True, Nothing) Then
        sResult = Replace(sResult, sLeft, "")
        sResult = Replace(sResult, sRight, "")
    End If

    RemoveBrackets = sResult


End Function
Public Function RemoveAngles(sString As String, _
                      Optional sLeft As String = "<", Optional sRight As String = ">") As String

Dim sResult As String

    sResult = sString
    If Left(sResult, Len(sLeft)) = sLeft And Right(sResult, Len(sRight)) = sRight Then
        sResult = Mid(sResult, 2)
        sResult = Left(sResult, Len(sResult) - Len(sRight))

    ElseIf Not SubstringCount(sResult, sLeft, True, Nothing) = SubstringCount(sResult, sRight, True, Nothing) Then
        sResult = Replace(sResult, sLeft, "")
        sResult = Replace(sResult, sRight, "")
    End If

    RemoveAngles = sResult


End Function

Public Function RemoveAllBrackets(sString As String) As String

Dim sResult As String

    sResult = sString 'like #[[Field1]]#
    '
    sResult = Replace(sResult, "=[", " = [")      '=[c];
    sResult = Replace(sResult, "]=", "] = ")      'AgeHouses]=2;
                                                  'May cause problem when there is an expression immediately after a square bracket,
                                                  '   in a parenthesis, for example:     AND([REF_Merchant_Size]=1,[REF_Merchant_Size]=2)
                                                  '                result:                ANDREF_Merchant_Size = 1REF_Merchant_Size = 2
                                                  '   However, the problem doesn't arrive at with "=1," and "=[R1];"
                                                  '
    sResult = RemoveSubstrs(sResult, True, "[", "]")
    RemoveAllBrackets = sResult

End Function
Public Function RemoveAllQuotes(sString As String, _
                          Optional bRemoveQuotes As Boolean = True, Optional bRemoveApostrophe As Boolean = True) As String
Dim sResult As String

    sResult = sString
    
    If bRemoveQuotes Then sResult = Replace(sResult, """", "")
    If bRemoveApostrophe Then sResult = Replace(sResult, "'", "")

    RemoveAllQuotes = sResult
    
End Function

Public Function RemoveOuterDblQuotes(sExp As String) As String
On Error Resume Next
Dim sResult As String
    
    If Trim(sExp) = "" Then
        RemoveOuterDblQuotes = ""
    
    Else
    
        ' The result is trimmed even when no outer quotes are removed.
        sResult = Trim(sExp)
        
        Dim cL As String, cR As String
        cL = Left(sResult, 1)
        cR = Right(sResult, 1)
        
        If cL = cR Then
            If cL = """" Then
                ' Only one outer pair is stripped. Inner double quotes are left in place.
                sResult = Mid(sResult, 2)
                sResult = Left(sResult, Len(sResult) - 1)
                If InStr(1, sResult, """") Then
                    Dim s As String
                    s = ReplaceContentInQuotesWithChars(sResult, True, "'", "X", False)
                    If Not Contains(s, """", False, 0) Then
                        Debug.Assert(True)
                    Else
                        Debug.Assert(Day(Now()) = 12)    'Fast
                    End If
                End If
            End If
        End If
    
        RemoveOuterDblQuotes = sResult
    
    End If
    
End Function

Public Function RemoveAllParentheses(sString As String) As String

    RemoveAllParentheses = RemoveSubstrs(sString, True, "(", ")")
    
End Function

Public Function RemoveParentheses(sString As String, _
                       Optional sLeft As String = "(", Optional sRight As String = ")") As String
Dim sResult As String, cL As String, cR As String

    sResult = sString
    cL = Left(sResult, 1)
    cR = Right(sResult, 1)
    
    If cL = sLeft And cR = sRight Then
        ' fNoLess stops a negative length, so "()" gives "".
        sResult = Mid(sResult, Len(sLeft) + 1)
        sResult = Left(sResult, fNoLess(Len(sResult) - Len(sRight)))

    ElseIf cL = sLeft And Not cR = sRight Then
        sResult = Mid(sResult, Len(sLeft) + 1)

    Else
        sResult = sString

    End If

    RemoveParentheses = sResult

End Function
Public Function RemoveAnyBrackets(sString As String, _
                 Optional bRemoveParentheses As Boolean = True, _
                 Optional bRemoveBrackets As Boolean = True, Optional bRemoveAngleBrackets As Boolean = True) As String

Dim sResult As String

    sResult = sString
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
        
    RemoveAnyBrackets = sResult
    
End Function


Public Function RemoveSurround(sString As String, _
    Optional sChar1 As String = """", Optional sChar2 As String = "'", Optional sChar3 As String = "#") As String
'Removes the opening nd the trailing simbol if it match quote, if it is one of parameters

Dim cL As String, cR As String, sResult As String

    cL = Left(sString, 1)
    cR = Right(sString, 1)
    If cL = cR And (cL = sChar1 Or cL = sChar2 Or cL = sChar3) Then
        ' fNoLess lets a lone quote character such as "'" yield "". "'ab'" becomes "ab".
        sResult = Mid(sString, 2, fNoLess(Len(sString) - 2))
    Else
        sResult = sString
    End If
    
    RemoveSurround = sResult
    
End Function

Public Function Quotes(ByVal vValue As Object, Optional sSurrChar As String = "'", Optional bDoNotSurroundEmptyString As Boolean = False, _
                      Optional bDoDoubleQuotesInside As Boolean = True, Optional sCalledFrom As String = "", Optional bDuplicateInner As Boolean = False) As String
'Surrounds vValue likewise core Quotes() by  Single quotes (by default, when sSurrChar='='')
'If vValue is empty string, and  bDoNotSurroundEmptyString = False then the function returns "''" [sSurrChar & sSurrChar]
'If it is False, the function returns ""

'If  sSurrChar="'" We do single quotes outside (and do double quotes inside), if the string not InQuotes
'If sSurrChar='"' We do double quotes outside (and do single quotes inside), if the string not InQuotes (by  bDoDoubleQuotesInside parameter)

Dim sResult As String, cL As String, cR As String, ch2 As String

    ' DBNull quotes as an empty string, so it gets the empty-string handling below.
    If IsDBNull(vValue) Then vValue = ""
    sResult = vValue
    
    If sResult > "" Then
        ' NULL is returned bare so it stays a keyword and not a string literal.
        If sResult = "NULL" Then
            Quotes = sResult
            Exit Function
        End If
    
        If sCalledFrom = "VBScript" Then
            Debug.Assert(True)
        Else
            ' Chr(145) and Chr(146) are turned into plain apostrophes first so the escaping below
            ' also covers them. VBScript callers skip this step.
            If InStr(sResult, Chr(145)) > 0 Then
                sResult = Replace(sResult, Chr(145), "'")
            End If
            If InStr(sResult, Chr(146)) > 0 Then   'Right Single Quote
                Debug.Assert(Day(Now()) = 10) 'Fast
                sResult = Replace(sResult, Chr(146), "'")
            End If
        End If
        
        If IsInQuotes(sResult, False, False) Then
            If Not sResult Like "*'*" Then
                sResult = sSurrChar & sResult & sSurrChar
            Else
                cL = Left(sResult, 1) : cR = Right(sResult, 1)
                If cL = sSurrChar And cR = sSurrChar Then
                    ' The value already starts and ends with sSurrChar but holds more of them
                    ' inside, so it is wrapped in double quotes instead.
                    If SubstringCount(sResult, sSurrChar, False, Nothing) <> 2 Then
                        sResult = """" & sResult & """"
                    End If
                Else
                    sResult = sSurrChar & sResult & sSurrChar
                End If
            End If
        
        ElseIf bDoDoubleQuotesInside Then

            If InStr(sResult, sSurrChar) = 0 Then
                'Not substrings cases
                sResult = sSurrChar & sResult & sSurrChar
            
            Else
                Debug.Assert(MSql.IsSqlCommand(sResult, True, "") Or (Not sResult Like "* *") Or Day(Now()) >= 1)         'sResult is not SQL
                
                'If we need the parameter, this is  a situation of replacing the content in quotes -  ReplaceContentInQuotesWithChars()
                
                If sSurrChar = "'" Then     'We look whether sResult has inside any double quotes ("")
                   ch2 = """"
                   
                   ' Inner apostrophes are doubled, as in an SQL literal: O'Brien becomes
                   ' 'O''Brien'.
                   sResult = Replace(sResult, sSurrChar, sSurrChar & sSurrChar)
                   sResult = sSurrChar & sResult & sSurrChar  'sSurrChar=sDblQuote
                
                ElseIf sSurrChar = """" Then  'We look whether sResult has inside any single quotes, except outer ones ('')
                    ch2 = "'"
                    If InStr(sResult, ch2) > 0 Then     'We have inside single ''
                        ' The result keeps double quotes outside, so inner double quotes are
                        ' doubled: a"b'c becomes "a""b'c".
                        sResult = Replace(sResult, sSurrChar, sSurrChar & sSurrChar)    '""->""""
                        sResult = sSurrChar & sResult & sSurrChar   'sSurrChar=sDblQuote
                    Else
                        If bDuplicateInner Then
                            sResult = Replace(sResult, sSurrChar, sSurrChar & sSurrChar)
                            sResult = sSurrChar & sResult & sSurrChar   'sSurrChar=sDblQuote
                        Else
                            ' Without bDuplicateInner the value ends up wrapped in apostrophes
                            ' rather than sSurrChar: a"b becomes 'a'b'.
                            sResult = Replace(sResult, """", "'")
                            sResult = ch2 & sResult & ch2
                        End If
                    End If
                 Else
                    ' Any other surround character is escaped by doubling too: with "#", a#b
                    ' becomes #a##b#.
                    sResult = Replace(sResult, sSurrChar, sSurrChar & sSurrChar)    '' if sSurrChar is not ' or ", then <> Chr() and ChrW() like Chr, ")"
                    sResult = sSurrChar & sResult & sSurrChar   'sSurrChar=sDblQuote
                End If
            End If
        Else
            ' With bDoDoubleQuotesInside off, the value is wrapped with no escaping of inner
            ' sSurrChar.
            sResult = sSurrChar & sResult & sSurrChar
        End If
        
    ElseIf Not bDoNotSurroundEmptyString Then
        ' An empty value becomes two surround characters, such as '', unless
        ' bDoNotSurroundEmptyString is set.
        sResult = sSurrChar & sSurrChar
    End If
    
    Quotes = sResult

End Function

Public Function DblQuotes(ByVal vValue As Object, Optional sSurrChar As String = """", _
        Optional bDoNotSurroundEmptyString As Boolean = False, Optional bDuplicateInner As Boolean = False) As String
'Quotes string vValue to double quotes  " (by default, or appropriate parameter) if it is not
Dim sResult As String

    sResult = vValue
    
    ' A value already in double quotes is returned unchanged and never quoted twice.
    If Not IsInDblQuotes(sResult, True) Then
        sResult = Quotes(sResult, sSurrChar, bDoNotSurroundEmptyString, True, , bDuplicateInner)
    End If

    DblQuotes = sResult

End Function
Public Function QuotesIfHasSpaces(ByVal vValue As Object, Optional sSurrChar As String = "'", Optional bDoNotSurroundEmptyString As Boolean = False) As String
'Quotes string vValue to single quotes ' (by default, or appropriate parameter) if only it has spaces inside (''' do not put to strings without spaces)
Dim sResult As String

    sResult = vValue
    ' Like "* *" matches only the space character, not tabs or line breaks.
    If sResult Like "* *" Then sResult = Quotes(sResult, sSurrChar, bDoNotSurroundEmptyString)
    QuotesIfHasSpaces = sResult

End Function

Public Function QuotesDbl(ByVal vValue As Object, Optional sSurrChar As String = """", Optional bDoNotSurroundEmptyString As Boolean = False) As String
'Quotes string vValue to double quotes  " (#by default#, or appropriate parameter) if it is not

    QuotesDbl = Quotes(vValue, sSurrChar, bDoNotSurroundEmptyString, True)
    
End Function

Public Function RemoveQuotes(ByVal sString As String, _
                               Optional bOnlyIfNoSpaces As Boolean = False, Optional bDoReplaceDoubleQuotesForSingle As Boolean = False) As String
'Non-core Quotes() wraps sString such as:
'
'     sString          | Is Wraped with Quotes() as |  RemoveQuotes(sString)  |
' ----------------------------------------------------------------
' ""subjects""         | ""subjects""               |  ""subjects         |
' "subjects"           | "subjects"                 |                     |
' "subjects"           |   subjects"                |  "subjects          |
'This makes the behavior of RemoveQuotes() symmetric to Quotes() conversning with dublicated  quote inside sString
'
'Also removes opening and trailing quotes and apostrophe from sString, if they are present.
'Will always remove only if first and last characters are quotes and the same.

    On Error Resume Next
    
    If sString = "" Then RemoveQuotes = "": Exit Function
    
Dim sResult As String
Dim b As Boolean, bContains As Boolean, bIsNoInnerSingleQuotes As Boolean
Dim lS As Integer, lD As Integer
Dim ch1 As String, chSub As String, cL As String, cR As String

    sResult = sString

    cL = Left(sResult, 1)
    cR = Right(sResult, 1)
    If cL = """ And sRightChar = """ Then
        sResult = Mid(sResult, 2, Len(sResult) - 2)
    ElseIf cL = cR Then
        If cL = cR And cL = "'" Then
            ' fNoLess keeps the length at 0 or more, so a lone apostrophe gives an empty inner
            ' part.
            chSub = Mid(sResult, 2, fNoLess(Len(sResult) - 2))
            bContains = Contains(chSub, "'", False, 0)
            If bContains Then
                bIsNoInnerSingleQuotes = False
            Else
                bIsNoInnerSingleQuotes = True
            End If
        ElseIf cL = cR And cL = "‘" Then
            chSub = Mid(sResult, 2, fNoLess(Len(sResult) - 2))
            bContains = Contains(chSub, "'", False, 0)
            If bContains Then
                bIsNoInnerSingleQuotes = False
            Else
                bIsNoInnerSingleQuotes = True
            End If
        ElseIf cL = cR And cL = """" Then
            chSub = Mid(sResult, 2, Len(sResult) - 2)
            bContains = Contains(chSub, """", False, 0)
            If bContains Then
                bIsNoInnerSingleQuotes = False
            Else
                bIsNoInnerSingleQuotes = True
            End If
        ElseIf cL = """ And sRightChar = """ Then
            bIsNoInnerSingleQuotes = True
        End If
    
        ' ch1 records which outer quote character decides the unwrap rules below.
        ch1 = cL
    Else
        RemoveQuotes = sString
        Exit Function
    End If
    
    If bIsNoInnerSingleQuotes Then
        Dim sSub As String
        
        If bOnlyIfNoSpaces Then     'if bOnlyIfNoSpaces, only remove quotes if there is no spaces inside
            If ContainsSpaces(sResult) Then     'Possibly optimize here
                b = False
            Else
                b = True
            End If
        Else
            b = True                'Otherwise remove (unwrap) always, if it is wrapped with quotes
        End If
        
        If b Then
            lS = SubstringCount(sResult, "'", False, Nothing)
            lD = SubstringCount(sResult, """", False, Nothing)
            
            If ch1 = "'" Then
                ' Exactly the two outer apostrophes means a plain 'x' literal, which is unwrapped.
                If lS = 2 Then       'Quotes-14_t3dett9un
                    b = True        'Quotes-5_55nu4n46uwef
                Else
                    Debug.Assert(InStr(sResult, """") = 0 Or Day(Now()) = 6) 'Slow
                    
                    If lS = 4 Then  'Quotes-38e46_uN_tytr
                        b = False
                        sSub = RemoveStartAndEndSubstr(sResult, "'", False, True)
                        If MSql.IsSqlCommand(sSub, True, "") Then b = True
                    
                    ElseIf lS = 6 Then
                        Debug.Assert(Day(Now) = 4) 'Slow
                    
                    Else
                        Debug.Assert(True)
                        If lS Mod 2 = 0 Then
                            b = False
                        Else
                            b = False
                        End If
                    End If
                End If
            ElseIf ch1 = """" Then
                b = True
                If lD = 2 Then
                    b = True
                ElseIf lD = 4 Then
                    sSub = Mid(sResult, 2, 1)
                    cL = Mid(sResult, Len(sResult) - 1, 1)
                    If sSub = cL And sSub = ch1 Then
                        b = False
                    Else
                        b = True
                    End If
                ElseIf lD = 6 Then
                    b = True
                Else
                    Debug.Assert(True)
                    If lD Mod 2 = 0 Then
                        b = False
                    Else
                        b = False
                    End If
                End If
            ElseIf ch1 = """ Then" Then
                b = True
            End If
        End If
        
        If b Then
            If Len(sResult) > 1 Then
                ' A single-character string has nothing between its outer characters, so it is
                ' left as it is.
                sResult = Mid(sResult, 2, Len(sResult) - 2)
            End If
            ' Doubled double quotes collapse to one: a""b becomes a"b.
            If bDoReplaceDoubleQuotesForSingle Then sResult = Replace(sResult, """""", """")
            
        End If
    End If
    
    RemoveQuotes = sResult

End Function
Public Function RemoveQuotation(ByVal sString As String) As String

    RemoveQuotation = RemoveQuotes(sString, False, False)
    
End Function
Public Function ReplaceSingleQuotes(ByVal sValue As String) As String

    ReplaceSingleQuotes = Replace(sValue, "'", "''")
    
End Function

Public Function QuotesIfWithSpace(ByVal sValue As String) As String
'Wraps sValue in double quotes if it contains any space

Dim sResult As String

    sResult = sValue
    
    If sValue Like "* *" Then
        sResult = """" & sResult & """"
    End If
    
    QuotesIfWithSpace = sResult
    
End Function
Public Function MyMid(ByVal sString As String, ByVal lStartIndex As Integer, ByVal lEndIndex As Integer, _
   Optional bWithoutOuterChars As Boolean = False) As String
'Returns null sting if other params contradicts to sString length

On Error Resume Next
    
    If sString = "" Then MyMid = "": Exit Function
    
Dim sResult As String

    Debug.Assert(lEndIndex >= lStartIndex Or Day(Now) = 11)
    sResult = sString
    
    ' A start index of 0 or less returns the whole string.
    If lStartIndex > 0 Then
        If lEndIndex <= 0 Then
            lEndIndex = Len(sResult)
        End If

        If Not bWithoutOuterChars Then
            ' Indices are 1-based and inclusive: MyMid("abcdef", 2, 4) gives "bcd". With
            ' bWithoutOuterChars it gives "c". An lEndIndex of 0 or less means the end of the
            ' string.
            sResult = Mid(sResult, lStartIndex, fNoLess(lEndIndex - lStartIndex + 1))
        Else
            sResult = Mid(sResult, lStartIndex + 1, fNoLess(lEndIndex - lStartIndex - 1))
        End If
    End If
            
    MyMid = sResult
    
End Function

Public Function RemoveRight(ByVal sString As String, ByVal lEndingCharsCount As Integer) As String
'Returns null sting if lEndingCharsCount contradicts to sString length

On Error Resume Next
    
    If sString = "" Then RemoveRight = "": Exit Function

    ' RemoveRight("abc", 1) gives "ab". A count larger than the length makes Left fail, and the
    ' error is swallowed.
    RemoveRight = Left(sString, Len(sString) - lEndingCharsCount)

End Function


Public Function fNoLess(lValue As Integer, Optional lNoLessThan As Integer = 0) As Integer
    If lValue < lNoLessThan Then
        fNoLess = lNoLessThan
    Else
        fNoLess = lValue
    End If
End Function
''' <summary>
''' The default upper bound is 1.
''' </summary>
Public Function fNoMore(lValue As Integer, Optional lNoMoreThan As Integer = 1) As Integer
    If lValue > lNoMoreThan Then
        fNoMore = lNoMoreThan
    Else
        fNoMore = lValue
    End If
End Function
Public Function fNoMoreLess(lValue As Integer, Optional lNoLessThan As Integer = 0, Optional lNoMoreThan As Double = 1) As Integer
    
    ' The lower bound is applied first, so when the bounds cross the upper one wins:
    ' fNoMoreLess(5, 3, 2) gives 2. CInt rounds half to even, so an upper bound of 2.5 acts as 2.
    fNoMoreLess = fNoMore(fNoLess(lValue, lNoLessThan), CInt(lNoMoreThan))
    
End Function
Public Function MyCStr(vExp) As String
On Error Resume Next

    Dim sResult As String
    
    ' DBNull leaves the result unassigned, so it comes back as Nothing. A failed conversion is
    ' swallowed with the same outcome.
    If Not IsDBNull(vExp) Then sResult = vExp
    
    MyCStr = sResult
    
End Function


<Extension()>
Public Function ContainsWholeWord(sString As String, sWholeWord As String, Optional bMatchCase As Boolean = False, _
    Optional sNotWordChar As String = "[!A-zА-я0-9_]", _
    Optional ByRef lIn_out As Integer = 0, Optional ByRef sLeftChar_out As String = "", Optional ByRef sRightChar_out As String = "") As Boolean
'Finds sWholeWord in sString, and checks if the characters before and after sWholeWord doesn't match sNotWordChar
'     (the characters are extracted to sLeftChar_out and sRightChar_out)
'Call remained were used in Replace phase, instead these are used in Contains phase
'These 3 "-out"-parameters are initially set to '', and then (after Replace); either sRightChar or sLeftChar can remain '', but not both
On Error Resume Next

Dim lIn As Integer, sLeft As String, sRight As String
    
    ' The outputs are reset before the empty-input exit so callers never see values from an
    ' earlier call.
    lIn_out = 0
    sLeftChar_out = "": sRightChar_out = ""
    
    If sString = "" Or sWholeWord = "" Then
        ContainsWholeWord = False
        Exit Function
    End If
    
    Do
        ' The search restarts one character past the previous hit, so overlapping candidates are
        ' each tested. vbTextCompare makes the match case-insensitive unless bMatchCase is set.
        lIn = InStr(lIn + 1, sString, sWholeWord, IIf(bMatchCase, vbBinaryCompare, vbTextCompare))
        
        If lIn > 0 Then
            sLeft = Left(sString, lIn - 1)
            sRight = Mid(sString, lIn + Len(sWholeWord))
            sLeftChar_out = Right(sLeft, 1)
            sRightChar_out = Left(sRight, 1)
            ' An empty neighbour means the hit touches the start or end of sString, which counts
            ' as a word break.
            If sLeftChar_out Like sNotWordChar Or SpecialCharPresent(sLeftChar_out) Or sLeftChar_out = "" Then
                
                If sRightChar_out Like sNotWordChar Or SpecialCharPresent(sRightChar_out) Or sRightChar_out = "" Then
                    ContainsWholeWord = True
                    Exit Do
                End If
            End If
        Else
            Exit Do
        End If
        
    Loop
    
    ' This is the position of the accepted match, or 0 when none passed. On a False result the two
    ' char outputs still hold the neighbours of the last rejected hit.
    lIn_out = lIn
    
End Function
Public Function ReplaceAllBracketsForAngles(sString As String) As String
'Converts  ChooseSubjectPattern(Index,[a],b) to  ChooseSubjectPattern(Index,<a>,b)

Dim sResult As String

    sResult = sString
    
    ' This pairs with ReplaceAllAnglesForBrackets. Text that already held < or > does not come
    ' back unchanged after the round trip.
    sResult = Replace(sResult, "[", "<")
    sResult = Replace(sResult, "]", ">")
    
    ReplaceAllBracketsForAngles = sResult

End Function
Public Function ReplaceAllAnglesForBrackets(sString As String) As String

Dim sResult As String

    sResult = sString
    
    sResult = Replace(sResult, "<", "[")
    sResult = Replace(sResult, ">", "]")
    
    ReplaceAllAnglesForBrackets = sResult

End Function

End Module
