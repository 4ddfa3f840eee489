Option Compare Binary
Option Explicit On

Partial Public Module MStrings

#Region "Finding nearest substring"

    ''' <summary>
    ''' Scans every candidate from position 1 and keeps the smallest positive position, with
    ''' lNearestPos = 0 meaning nothing has been found yet, so the result is 0 when no candidate
    ''' occurs. For example, "a,b;c" with "," and ";" gives 2. When bMatchCase is set the comparison
    ''' is binary; otherwise it is text comparison and ignores case.
    ''' </summary>
    <Extension()>
    Public Function GetNearestSubstrIn(ByVal sString As String, _
                                     ByVal bMatchCase As Boolean, _
                                     ByVal ParamArray a_sSubstrs() As String) As Integer
        Dim i As Integer
        Dim lPos As Integer
        Dim lNearestPos As Integer

        For i = 0 To UBound(a_sSubstrs)
            lPos = InStr(1, sString, a_sSubstrs(i), IIf(bMatchCase, vbBinaryCompare, vbTextCompare))
            ' The "lNearestPos = 0" test lets the first hit be taken. After that, only an earlier
            ' position replaces it.
            If lPos > 0 And (lPos < lNearestPos Or lNearestPos = 0) Then lNearestPos = lPos
        Next


        GetNearestSubstrIn = lNearestPos
    End Function
    ''' <summary>
    ''' Each candidate is searched from the end with InStrRev (start -1 covers the whole string),
    ''' and the largest start position is kept, so the result is where the last-starting candidate
    ''' occurrence begins. For example, "a,b;c" with "," and ";" gives 4. The result is 0 when
    ''' nothing occurs.
    ''' </summary>
    Public Function GetNearestSubstrInRev(ByVal sString As String, _
                                     ByVal bMatchCase As Boolean, _
                                     ByVal ParamArray a_sSubstrs() As String) As Integer
        Dim i As Integer
        Dim lPos As Integer
        Dim lNearestPos As Integer

        For i = 0 To UBound(a_sSubstrs)
            lPos = InStrRev(sString, a_sSubstrs(i), -1, IIf(bMatchCase, vbBinaryCompare, vbTextCompare))
            If lPos > 0 And (lPos > lNearestPos Or lNearestPos = 0) Then lNearestPos = lPos
        Next


        GetNearestSubstrInRev = lNearestPos
    End Function
    ''' <summary>
    ''' Works like GetNearestSubstrIn but searches from lStart. The returned position still counts
    ''' from the start of sString, not from lStart: "a,b,c" with lStart 3 and "," gives 4.
    ''' </summary>
    Public Function GetNearestSubstrInEx(ByVal sString As String, _
                                         ByVal bMatchCase As Boolean, _
                                         ByVal lStart As Integer, _
                                         ByVal ParamArray a_sSubstrs() As String) As Integer
        ' A start of 0 is mapped to 1, the first valid InStr start.
        If lStart = 0 Then lStart = 1

        Dim i As Integer
        Dim lPos As Integer
        Dim lNearestPos As Integer

        For i = 0 To UBound(a_sSubstrs)
            lPos = InStr(lStart, sString, a_sSubstrs(i), IIf(bMatchCase, vbBinaryCompare, vbTextCompare))
            If lPos > 0 And (lPos < lNearestPos Or lNearestPos = 0) Then lNearestPos = lPos
        Next


        GetNearestSubstrInEx = lNearestPos
    End Function

#End Region

#Region "Replace (remove) all substrings (Array)"

    ''' <summary>
    ''' Each find string is applied in turn to the output of the previous replacement, so later
    ''' finds can match text that earlier replacements produced. For example, "ab" with replacement
    ''' "x" and finds "a","xb" becomes "xb" and then "x". With no find strings, UBound is -1, the
    ''' loop is skipped and sString is returned unchanged.
    ''' </summary>
    Public Function ReplaceAll(ByVal sString As String, _
                               ByVal sReplaceWith As String, _
                               ByVal bMatchCase As Boolean, _
                               ByVal ParamArray a_sFind() As String) As String
        '///  06.11.2009
        Dim i As Integer
        ReplaceAll = sString

        For i = 0 To UBound(a_sFind)
            ' With start and count omitted, Replace rewrites every occurrence of the current find
            ' string.
            ReplaceAll = Replace(ReplaceAll, a_sFind(i), sReplaceWith, , , IIf(bMatchCase, vbBinaryCompare, vbTextCompare))
        Next
    End Function

#End Region

#Region "Replace substrings"

    ''' <summary>
    ''' Replaces one occurrence per pass, for up to iTimes passes, and stops early once the
    ''' substring no longer occurs. Each pass searches the already changed string from the start, so
    ''' text inserted by a replacement can be matched again. For example, "aaa" with "a" replaced by
    ''' "b" and iTimes 2 gives "bba".
    ''' </summary>
    Public Function ReplaceAllSubstr(ByVal sString As String, _
                                     ByVal sSubstr As String, _
                                     ByVal sReplaceWith As String, _
                                     Optional ByVal bMatchCase As Boolean = False, _
                                     Optional ByVal iTimes As Integer = -1) As String
        '///  16.12.2008
        On Error Resume Next

        ' -1 means no caller limit; 32766 passes then act as the ceiling.
        If iTimes = -1 Then iTimes = 32766

        Dim i As Integer
        ReplaceAllSubstr = sString

        For i = 1 To iTimes
            ' A nonzero InStr position converts to True, so a found substring runs the
            ' replacement.
            If InStr(1, ReplaceAllSubstr, sSubstr, IIf(bMatchCase, vbBinaryCompare, vbTextCompare)) Then
                ' A count of 1 makes Replace change only the first occurrence. With start left at
                ' its default, the whole string comes back.
                ReplaceAllSubstr = Replace(ReplaceAllSubstr, sSubstr, sReplaceWith, , 1, IIf(bMatchCase, vbBinaryCompare, vbTextCompare))
            Else
                Exit For
            End If
        Next

    End Function

#End Region

#Region "Removing (replacing) any content between parenthesis"

    ''' <summary>
    ''' Repeatedly finds an opening parenthesis and scans forward for its matching close with a
    ''' depth counter. It then either keeps "(" and ")" and empties what lies between them, or drops
    ''' the whole group when bWithParenthesis is set. For example, "f(a(b))x" gives "f()x", or "fx"
    ''' with bWithParenthesis. At most 1000 groups are processed.
    ''' </summary>
    Public Function RemoveContentInParenthesis(ByVal sString As String, _
                                               Optional ByVal bWithParenthesis As Boolean = False) As String
        Dim i As Integer
        Dim k As Integer
        Dim lPosParEnd As Integer
        Dim lPosParStart As Integer
        Dim lInnerParentheses As Integer
        Dim curLetter As String
        Dim allInParen As String

        RemoveContentInParenthesis = sString

        For i = 0 To 999
            lPosParEnd = 0
            ' On the first pass the search starts at 1. When the parentheses are kept, the
            ' remaining "()" fills start and start+1, so the search resumes at start+2. When the
            ' group is dropped, the text after it moves into the start position, so the search
            ' resumes there.
            lPosParStart = InStr(If(lPosParStart = 0, 1, If(bWithParenthesis, lPosParStart, lPosParStart + 2)), RemoveContentInParenthesis, "(")

            If lPosParStart <= 0 Then Exit For

            ' The scan stops one short of the last character, so a closing parenthesis in the
            ' final position is never seen here. That case, like an unclosed group, is handled by
            ' the fallback below.
            For k = lPosParStart + 1 To Len(RemoveContentInParenthesis) - 1
                curLetter = Mid(RemoveContentInParenthesis, k, 1)
                If curLetter = ")" And lInnerParentheses = 0 Then
                    lPosParEnd = k
                    Exit For
                ElseIf curLetter = "(" Then
                    lInnerParentheses = lInnerParentheses + 1
                ElseIf curLetter = ")" Then
                    lInnerParentheses = lInnerParentheses - 1
                End If
            Next

            ' Without a match, the group runs to the end of the string. For example, "a(b)" scans
            ' only position 3 and ends at 4, and "a(b" also takes everything from the "(" onward.
            If lPosParEnd = 0 Then lPosParEnd = Len(RemoveContentInParenthesis)

            ' allInParen holds the group text with both ends and is read only by the debug check.
            allInParen = Mid(RemoveContentInParenthesis, lPosParStart, lPosParEnd - lPosParStart + 1)
            Debug.Assert((allInParen Like "(*)") Or Day(Now) = 20)

            If bWithParenthesis Then
                RemoveContentInParenthesis = Left(RemoveContentInParenthesis, lPosParStart - 1) & _
                                             Mid(RemoveContentInParenthesis, lPosParEnd + 1)
            Else
                ' Keeping Left up to and including "(" and Mid from the closing position leaves
                ' "()" in place of the group.
                RemoveContentInParenthesis = Left(RemoveContentInParenthesis, lPosParStart) & _
                                             Mid(RemoveContentInParenthesis, lPosParEnd)
            End If

        Next

    End Function

#End Region

#Region "Checks for containing the field in the expression"

    ''' <summary>
    ''' Splits the expression into words made of letters, digits and underscore and compares each
    ''' word with sField, ignoring case, stopping at the first match. A digit cannot start a word,
    ''' so in "2x" the word is "x". For example, "Qty*2" with "qty" matches when "*" ends the word
    ''' "Qty". An empty expression or field gives False.
    ''' </summary>
    Public Function ExpressionContainsField(ByVal sExp As String, ByVal sField As String) As Boolean
        Dim i As Integer
        Dim curSymb As String
        Dim curWord As String
        Dim res As String
        Dim isWordChar As Boolean

        On Error Resume Next

        ExpressionContainsField = False

        If sExp = "" Or sField = "" Then Exit Function

        res = ""
        curWord = ""

        For i = 1 To Len(sExp)
            curSymb = ""
            isWordChar = False
            curSymb = Mid(sExp, i, 1)
            ' Under Option Compare Binary the range A-z runs by character code, so it also
            ' includes the six characters between "Z" and "a".
            isWordChar = curSymb Like "[A-z0-9_]"

            If isWordChar Then
                ' Digits are appended only once a word has begun. Leading digits are dropped.
                If IsNumeric(curSymb) Then
                    If curWord > "" Then
                        curWord = curWord & curSymb
                    End If
                Else
                    curWord = curWord & curSymb
                End If
            Else
                ' Any character outside the word set ends the current word, which is compared at
                ' that point and cleared if it does not match.
                If UCase(curWord) = UCase(sField) Then
                    res = "1"
                    Exit For
                Else
                    curWord = ""
                End If
            End If
        Next

        ' The last word has no following separator, so it is compared here after the loop.
        If res = "" Then
            If UCase(curWord) = UCase(sField) Then
                res = "1"
            End If
        End If

        ' res is "1" after a match and empty otherwise; that text goes through CBoolPS to form the
        ' result.
        ExpressionContainsField = CBoolPS(res)

    End Function

    ''' <summary>
    ''' Splits sFields on sDelim and returns True at the first field found by
    ''' ExpressionContainsField. For example, "a+b" with "x;b" is True on the second field. An empty
    ''' entry, such as one left by a trailing ";", never matches because of that function's empty
    ''' check.
    ''' </summary>
    Public Function ExpressionContainsAnyField(ByVal sExp As String, ByVal sFields As String, _
                                               Optional ByVal sDelim As String = ";") As Boolean
        '///  25.11.2009
        Dim i As Integer
        Dim a_sFields() As String
        Dim sField As String

        On Error Resume Next

        ExpressionContainsAnyField = False

        a_sFields = Split(sFields, sDelim)
        For i = 0 To UBound(a_sFields)
            sField = a_sFields(i)
            If ExpressionContainsField(sExp, sField) Then
                ExpressionContainsAnyField = True
                Exit For
            End If
        Next

    End Function

#End Region

#Region "Checking the containing substring (incl. parenthesis, brackets)"

    ''' <summary>
    ''' Returns True when either the left or the right marker occurs; both are not needed, so "a]"
    ''' gives True. Without an explicit compare argument, InStr follows Option Compare Binary and is
    ''' case-sensitive. An empty string gives False, as does a string with neither marker, through
    ''' the default Boolean value.
    ''' </summary>
    Public Function ContainsBrackets(ByVal sString As String, _
                                     Optional ByVal sLeft As String = "[", _
                                     Optional ByVal sRight As String = "]") As Boolean
        '///  03.08.2009
        Dim nLeft As Integer
        Dim nRight As Integer

        If sString = "" Then
            ContainsBrackets = False
            Exit Function
        End If

        nLeft = InStr(sString, sLeft)
        nRight = InStr(sString, sRight)
        If nLeft > 0 Then
            ContainsBrackets = True
        ElseIf nRight > 0 Then
            ContainsBrackets = True
        End If
    End Function

    ''' <summary>
    ''' A literal search for a plain space. An empty string gives False.
    ''' </summary>
    Public Function ContainsSpaces(ByVal sString As String) As Boolean
        ContainsSpaces = InStr(1, sString, " ") > 0
    End Function
    Public Function ContainsSharps(ByVal sString As String) As Boolean
        ContainsSharps = InStr(1, sString, "#") > 0
    End Function

    ''' <summary>
    ''' Same rule as ContainsBrackets: one marker alone is enough, and the search is binary under
    ''' Option Compare Binary.
    ''' </summary>
    Public Function ContainsParenthesis(ByVal sString As String, _
                                        Optional ByVal sLeft As String = "(", _
                                        Optional ByVal sRight As String = ")") As Boolean
        '///  accepts binary compare
        Dim nLeft As Integer
        Dim nRight As Integer

        If sString = "" Then
            ContainsParenthesis = False
            Exit Function
        End If

        nLeft = InStr(sString, sLeft)
        nRight = InStr(sString, sRight)

        If nLeft > 0 Then
            ContainsParenthesis = True
        ElseIf nRight > 0 Then
            ContainsParenthesis = True
        End If
    End Function

    Public Function ContainsAngles(ByVal sString As String, _
                                   Optional ByVal sLeft As String = "<", _
                                   Optional ByVal sRight As String = ">") As Boolean
        '///  24.02.2010
        On Error Resume Next

        If sString = "" Then
            ContainsAngles = False
            Exit Function
        End If

        Dim nLeft As Integer
        Dim nRight As Integer

        nLeft = InStr(sString, sLeft)
        nRight = InStr(sString, sRight)

        ' True converts to -1, and -1 And nRight gives nRight, while False And nRight gives 0. So
        ' the result is True only when both markers occur: "<a>" gives -1 And 3, which is True,
        ' and "<a" gives 0, which is False.
        ContainsAngles = (nLeft > 0) And nRight
    End Function

#End Region

#Region "Reading Attributes"

    ''' <summary>
    ''' Reads the value for sAttributeName from a line laid out as name, column delimiter and value,
    ''' with entries separated by sRowDelim. The line and the marker are built so the first entry
    ''' has the same shape as the others. The result of AfterSubstr is then passed to BeforeSubstr
    ''' with the row delimiter.
    ''' </summary>
    Public Function ReadAttribute(ByVal sLine As String, ByVal sAttributeName As String, _
                                  Optional ByVal sRowDelim As String = "~", _
                                  Optional ByVal sColDelim As String = "|") As String
        Dim sAttrBegin As String
        Dim lIn As Integer

        On Error Resume Next

        ' Prefixing the row delimiter puts a "~" before the first entry as well, so "~name|" can
        ' match at the very start of the line.
        sLine = sRowDelim & sLine
        ' Including both delimiters in the marker means a name cannot match the tail of a longer
        ' name: "~id|" does not match inside "~uid|".
        sAttrBegin = sRowDelim & sAttributeName & sColDelim
        ReadAttribute = AfterSubstr(sLine, sAttrBegin, _
                                    False, _
                                    1, _
                                    False, _
                                    False, _
                                    1, _
                                    lIn)
        ' The second step runs only when the first produced text.
        If ReadAttribute > "" Then
            ReadAttribute = BeforeSubstr(ReadAttribute, sRowDelim, _
                                         False, _
                                         1, _
                                         True, _
                                         True, _
                                         False, _
                                         0)
        End If
    End Function

#End Region

#Region "Encoding the string with some algorithm"

    ''' <summary>
    ''' Adds iOffset to each character code and wraps codes above 255 back by 223, so 256 becomes
    ''' 33. For example, "A" (65) becomes 81, and code 250 becomes 266 and then 43. sAddPrefix is
    ''' put in front unless the result already starts with it.
    ''' </summary>
    Public Function Encode(ByVal sText As String, Optional ByVal iOffset As Integer = 16, Optional ByVal sAddPrefix As String = "") As String
        Dim i As Long
        Dim iChar As Integer
        Dim curSymb As String
        On Error Resume Next

        'iOffset=6 was good letters
        'iOffset=16 was good symbols

        Encode = ""
        iChar = 0

        For i = 1 To Len(sText)
            curSymb = ""
            iChar = 0
            curSymb = Mid(sText, i, 1)
            iChar = Asc(curSymb)

            iChar = iChar + iOffset
            ' Wrapping by 223 keeps output codes between 33 and 255 for inputs whose shifted code
            ' is at least 33.
            If iChar > 255 Then iChar = iChar - 223
            Encode = Encode & Chr(iChar)

        Next

        If sAddPrefix > "" Then
            If Not StartsWith(Encode, sAddPrefix, False) Then
                Encode = sAddPrefix & Encode
            End If
        End If

    End Function

    ''' <summary>
    ''' Subtracts iOffset from each code and adds 223 when the result is 32 or less. With offset 16
    ''' this reverses Encode for codes 33 to 255: 81 gives 65 back, and 43 gives 27 and then 250.
    ''' </summary>
    Public Function Decode(ByVal sCode As String, _
                               Optional ByVal iOffset As Integer = 16) As String
        Dim i As Long
        Dim iChar As Integer
        Dim curSymb As String
        On Error Resume Next

        Debug.Assert(Not (sCode = "MsSqlPassword"))

        For i = 1 To Len(sCode)
            curSymb = ""
            iChar = 0
            curSymb = Mid(sCode, i, 1)
            iChar = Asc(curSymb)

            iChar = iChar - iOffset
            If iChar <= 32 Then iChar = iChar + 223
            Decode = Decode & Chr(iChar)

        Next

    End Function

    ''' <summary>
    ''' When sCode starts with sPrefix, the prefix is removed and the rest decoded. Otherwise, when
    ''' it ends with sPrefix, that tail is removed through RemoveEndSubstr, ignoring case and
    ''' trimming, and the rest decoded. A string with the prefix at neither end is returned
    ''' unchanged. The start is checked first.
    ''' </summary>
    Public Function DecodeWithPrefix(ByVal sCode As String, ByVal sPrefix As String, _
                                   Optional ByVal iOffset As Integer = 16) As String
        '///  17.06.2008
        On Error Resume Next

        If StartsWith(sCode, sPrefix, False) Then
            DecodeWithPrefix = RemoveStartSubstr(sCode, sPrefix, False, False)
            DecodeWithPrefix = Decode(DecodeWithPrefix, iOffset)
            Exit Function

        ElseIf EndsWith(sCode, sPrefix, False) Then
            DecodeWithPrefix = RemoveEndSubstr(sCode, sPrefix, False, True)
            DecodeWithPrefix = Decode(DecodeWithPrefix, iOffset)
            Exit Function
        End If

        DecodeWithPrefix = sCode

    End Function

#Region "Additional Encoding and decoding"

    ''' <summary>
    ''' Wraps the text as a random lead, "|$", the text, "~%" and a random tail, then lowers each
    ''' character code by an amount between 0 and 4 chosen by position. One random digit picks the
    ''' offset pattern and is appended unshifted at the end so DecodeEx can replay it. The lengths
    ''' of both random parts are derived from 20% and 30% of the input length, passed through
    ''' fNoMoreLess.
    ''' </summary>
    Public Function EncodeEx(ByVal sText As String) As String
        Dim i As Integer
        Dim iChar As Integer
        Dim lRandMin As Integer
        Dim lRandMax As Integer
        Dim lStartOffset As Integer
        Dim lLetParam As Integer
        Dim sLetParam As String
        Dim sRandomChar As String
        Dim sLetKey As String
        Dim curSymb As String
        On Error Resume Next

        EncodeEx = sText

        lRandMin = fNoMoreLess(Len(sText) * 0.2, 6, 12)
        lRandMax = fNoMoreLess(Len(sText) * 0.3, 9, 33)
        sRandomChar = GetRandomString(lRandMin, lRandMax, True, True, False)
        sLetKey = GetRandomString(lRandMin, lRandMax, True, True, False)
        ' Rnd is in [0,1), so the value is a single digit from 0 to 9, stored as text.
        sLetParam = Int(10 * Rnd + 0)

        EncodeEx = sRandomChar & "|$" & EncodeEx & _
                   "~%" & sLetKey

        ' Digits 0 to 2 select pattern 1, digits 3 to 5 select pattern 2, and digits 6 to 9 select
        ' pattern 3.
        If Val(sLetParam) < 3 Then
            lLetParam = 1
        ElseIf Val(sLetParam) < 6 Then
            lLetParam = 2
        Else
            lLetParam = 3
        End If

        lStartOffset = -5

        For i = 1 To Len(EncodeEx)

            curSymb = Mid(EncodeEx, i, 1)
            iChar = Asc(curSymb)

            ' Pattern 1 steps from -5 by 1 and resets to -4 above 0, giving offsets -4,-3,-2,-1,0
            ' and then repeating. Pattern 2 steps by 2, giving -3,-1,-4,-2,0 and then -4,-2,0
            ' repeating.
            If lLetParam = 1 Then
                lStartOffset = lStartOffset + 1
                If lStartOffset > 0 Then lStartOffset = -4
            ElseIf lLetParam = 2 Then
                lStartOffset = lStartOffset + 2
                If lStartOffset > 0 Then lStartOffset = -4
            Else
                ' Pattern 3 uses the last decimal digit of the position: 0 to 2 give -4, 3 to 5
                ' give -1, 6 and 7 give -2, and 8 and 9 give -3.
                If Val(Right(i, 1)) < 3 Then
                    lStartOffset = -4
                ElseIf Val(Right(i, 1)) < 6 Then
                    lStartOffset = -1
                ElseIf Val(Right(i, 1)) < 8 Then
                    lStartOffset = -2
                Else
                    lStartOffset = -3
                End If
            End If

            ' The Mid statement overwrites one character in place, so the length never changes and
            ' later positions stay aligned with DecodeEx.
            Mid(EncodeEx, i, 1) = Chr(iChar + lStartOffset)

        Next

        ' The key digit is appended after shifting, so it is the one character left unchanged.
        EncodeEx = EncodeEx & sLetParam

        Debug.Assert(EncodeEx > "")
    End Function

    ''' <summary>
    ''' Reads the last character as the pattern digit, replays the same offset sequence over every
    ''' position and adds the offsets back. It then keeps only the text between the first "|$" and
    ''' the last "~%". If either marker is missing after decoding, the result is empty.
    ''' </summary>
    Public Function DecodeEx(ByVal sCode As String) As String
        Dim i As Integer
        Dim iChar As Integer
        Dim lStartOffset As Integer
        Dim lLetParam As Integer
        Dim sLetParam As String
        Dim curSymb As String
        Dim lPos As Integer
        Dim lPos2 As Integer
        On Error Resume Next

        If sCode = "" Then
            DecodeEx = ""
            Exit Function
        End If

        DecodeEx = sCode

        ' The key digit lies after the "~%" marker, so its own shifting in the loop below does not
        ' reach the returned text.
        sLetParam = Right(DecodeEx, 1)

        If Val(sLetParam) < 3 Then
            lLetParam = 1
        ElseIf Val(sLetParam) < 6 Then
            lLetParam = 2
        Else
            lLetParam = 3
        End If

        lStartOffset = -5

        For i = 1 To Len(DecodeEx)

            curSymb = Mid(DecodeEx, i, 1)
            iChar = Asc(curSymb)

            If lLetParam = 1 Then
                lStartOffset = lStartOffset + 1
                If lStartOffset > 0 Then lStartOffset = -4
            ElseIf lLetParam = 2 Then
                lStartOffset = lStartOffset + 2
                If lStartOffset > 0 Then lStartOffset = -4
            Else
                If Val(Right(i, 1)) < 3 Then
                    lStartOffset = -4
                ElseIf Val(Right(i, 1)) < 6 Then
                    lStartOffset = -1
                ElseIf Val(Right(i, 1)) < 8 Then
                    lStartOffset = -2
                Else
                    lStartOffset = -3
                End If
            End If

            ' Subtracting the negative offset restores the code that EncodeEx lowered at the same
            ' position.
            Mid(DecodeEx, i, 1) = Chr(iChar - lStartOffset)

        Next

        lPos = InStr(DecodeEx, "|$")
        If lPos > 0 Then
            DecodeEx = Mid(DecodeEx, lPos + 2)
        Else
            DecodeEx = ""
            Exit Function
        End If

        ' Searching from the end means a "~%" inside the original text is kept, provided the
        ' random tail holds none.
        lPos2 = InStrRev(DecodeEx, "~%")
        If lPos2 > 0 Then
            DecodeEx = Left(DecodeEx, lPos2 - 1)
        Else
            DecodeEx = ""
            Exit Function
        End If

        Debug.Assert(DecodeEx > "")
    End Function

#End Region

#Region "Encoding IP Address"

    ''' <summary>
    ''' Writes each character as its code plus iOffset in three digits, with Right("0" &amp; n, 3)
    ''' padding the number with one zero. The width stays exactly three only while the shifted code
    ''' lies between 10 and 999. For example, "10." at offset 16 becomes "065064062".
    ''' </summary>
    Public Function EncodeMirror(ByVal sText As String, _
                               Optional ByVal iOffset As Integer = 16, _
                               Optional ByVal sAddPrefix As String = "") As String
        Dim i As Integer
        Dim iChar As Integer
        Dim curSymb As String
        Dim sCharCode As String
        On Error Resume Next

        'iOffset=6 was good letters
        'iOffset=16 was good symbols

        EncodeMirror = ""
        iChar = 0

        For i = 1 To Len(sText)
            curSymb = ""
            iChar = 0
            curSymb = Mid(sText, i, 1)
            iChar = Asc(curSymb) + iOffset
            sCharCode = Right("0" & iChar, 3)
            EncodeMirror = EncodeMirror & sCharCode
        Next

        If sAddPrefix > "" Then
            If Not StartsWith(EncodeMirror, sAddPrefix, False) Then
                EncodeMirror = sAddPrefix & EncodeMirror
            End If
        End If

    End Function

    ''' <summary>
    ''' Reads the code in groups of three digits, strips a leading zero with RemoveStartSubstr,
    ''' converts the group with CInt, subtracts iOffset and appends that character. For example,
    ''' "065" gives 49, which is "1".
    ''' </summary>
    Public Function DecodeMirror(ByVal sCode As String, _
                               Optional ByVal iOffset As Integer = 16) As String
        Dim i As Integer
        Dim iChar As Integer
        Dim curSymb As String
        Dim sCharCode As String
        On Error Resume Next

        'iOffset=6 was good letters
        'iOffset=16 was good symbols

        DecodeMirror = ""

        For i = 1 To Len(sCode) Step 3
            sCharCode = Mid(sCode, i, 3)
            sCharCode = RemoveStartSubstr(sCharCode, "0", False, False)
            iChar = CInt(sCharCode)
            iChar = iChar - iOffset
            curSymb = Chr(iChar)
            DecodeMirror = DecodeMirror & curSymb
        Next

    End Function

#End Region

#End Region

#Region "Removing the end substring from the string if it ends with it"

    ''' <summary>
    ''' Compares the tail of sString, of the same length as sEndSubstr, and removes it once when
    ''' equal. Case is ignored through UCase unless bMatchCase is set. Trim runs whether or not
    ''' anything was removed. For example, "Name.txt" with ".TXT" gives "Name". An empty sEndSubstr
    ''' matches and removes nothing.
    ''' </summary>
    Public Function RemoveEndSubstr(ByVal sString As String, ByVal sEndSubstr As String, _
                                    Optional ByVal bMatchCase As Boolean = False, _
                                    Optional ByVal bDoTrim As Boolean = True) As String
        Dim sComparisonString As String
        Dim sSubstring As String

        RemoveEndSubstr = sString
        sComparisonString = Right(RemoveEndSubstr, Len(sEndSubstr))

        If Not bMatchCase Then
            sComparisonString = UCase(sComparisonString)
            sSubstring = UCase(sEndSubstr)
        Else
            sSubstring = sEndSubstr
        End If

        If sComparisonString = sSubstring Then
            RemoveEndSubstr = Left(RemoveEndSubstr, Len(RemoveEndSubstr) - Len(sSubstring))
        End If

        If bDoTrim Then
            RemoveEndSubstr = Trim(RemoveEndSubstr)
        End If

    End Function

#End Region

#Region "Checking substrings of Line for contained in the given string"

    ''' <summary>
    ''' Splits sLine on sDelim and tries each entry in order; the first entry found wins and is
    ''' returned in sFoundSubstr_out, with its position in lIn_out. In plain mode an empty entry,
    ''' such as one from a trailing ";", is found at position 1. The outputs are reset first, so an
    ''' empty sString returns False, 0 and "".
    ''' </summary>
    Public Function ContainsAnySubstrOfLine(ByVal sString As String, _
                                            ByVal bMatchCase As Boolean, _
                                            ByVal sLine As String, _
                                            Optional ByVal sDelim As String = ";", _
                                            Optional ByVal bWholeWord As Boolean = False, _
                                            Optional ByRef lIn_out As Integer = 0, _
                                            Optional ByRef sFoundSubstr_out As String = "") As Boolean
        Dim i As Integer
        Dim a_sSubstrs() As String
        Dim sCurrentSubstr As String

        On Error Resume Next

        lIn_out = 0
        sFoundSubstr_out = ""
        ContainsAnySubstrOfLine = False

        If sString = "" Then Exit Function

        a_sSubstrs = Split(sLine, sDelim)

        For i = 0 To UBound(a_sSubstrs)
            sCurrentSubstr = a_sSubstrs(i)

            If bWholeWord = False Then
                lIn_out = InStr(1, sString, sCurrentSubstr, IIf(bMatchCase, vbBinaryCompare, vbTextCompare))
                If lIn_out > 0 Then
                    ContainsAnySubstrOfLine = True
                    sFoundSubstr_out = sCurrentSubstr
                    Exit For
                End If
            Else
                ' In whole-word mode the test is left to ContainsWholeWord, with a pattern for
                ' characters other than Latin and Cyrillic letters, digits and underscore.
                If ContainsWholeWord(sString, sCurrentSubstr, bMatchCase, "[!A-zА-я0-9_]", lIn_out, "", "") Then
                    ContainsAnySubstrOfLine = True
                    sFoundSubstr_out = sCurrentSubstr
                    Exit For
                End If
            End If
        Next

    End Function

    ''' <summary>
    ''' Like ContainsAnySubstrOfLine, but each entry is looked up at its last occurrence. Entries
    ''' are still tried in list order, so the first entry with a hit wins even if another entry
    ''' occurs further right. In whole-word mode only that last occurrence is checked for word
    ''' boundaries.
    ''' </summary>
    Public Function ContainsAnySubstrOfLineRev(ByVal sString As String, _
                                               ByVal bMatchCase As Boolean, _
                                               ByVal sLine As String, _
                                               Optional ByVal sDelim As String = ";", _
                                               Optional ByVal bWholeWord As Boolean = False, _
                                               Optional ByRef lIn_out As Integer = 0, _
                                               Optional ByRef sFoundSubstr_out As String = "") As Boolean
        '///  29.01.2009
        Dim i As Integer
        Dim a_sSubstrs() As String
        Dim sCurrentSubstr As String
        Dim sBefore As String
        Dim sAfter As String

        On Error Resume Next

        lIn_out = 0
        sFoundSubstr_out = ""
        ContainsAnySubstrOfLineRev = False

        If sString = "" Then Exit Function

        a_sSubstrs = Split(sLine, sDelim)

        For i = 0 To UBound(a_sSubstrs)
            sCurrentSubstr = a_sSubstrs(i)

            lIn_out = InStrRev(sString, sCurrentSubstr, , IIf(bMatchCase, vbBinaryCompare, vbTextCompare))
            If lIn_out > 0 Then

                If bWholeWord = False Then
                    ContainsAnySubstrOfLineRev = True
                    sFoundSubstr_out = sCurrentSubstr
                    Exit For
                Else
                    sBefore = Left(sString, lIn_out - 1)
                    sAfter = Mid(sString, lIn_out + Len(sCurrentSubstr))

                    ' The boundaries count when the text before the match ends with a non-word
                    ' character, or is empty, and the text after it starts with one, or is empty.
                    ' For example, "a cat" with "cat" has "a " before and "" after, so it matches.
                    If (sBefore Like "*[!A-zА-я0-9_]" Or sBefore = "") Then
                        If (sAfter Like "[!A-zА-я0-9_]*" Or sAfter = "") Then
                            ContainsAnySubstrOfLineRev = True
                            sFoundSubstr_out = sCurrentSubstr
                            Exit For
                        End If
                    End If
                End If
            End If
        Next

    End Function

#End Region

#Region "Checking for Line consists of substrings"

    ''' <summary>
    ''' Treats each entry of sValsLine as a Like pattern that must match the whole string. Without
    ''' bMatchCase both sides are upper-cased, which also changes letters inside character ranges.
    ''' For example, "report.txt" against "*.doc,*.TXT" is True on the second entry.
    ''' </summary>
    Public Function LikesAnySubstring(ByVal sString As String, ByVal bMatchCase As Boolean, ByVal sValsLine As String, _
                                      Optional ByVal sDelim As String = ",") As Boolean
        Dim i As Integer
        Dim a_sVals() As String
        a_sVals = Split(sValsLine, sDelim)
        LikesAnySubstring = False

        For i = 0 To UBound(a_sVals)
            If bMatchCase Then
                If sString Like a_sVals(i) Then
                    LikesAnySubstring = True
                    Exit For
                End If
            ElseIf UCase(sString) Like UCase(a_sVals(i)) Then
                LikesAnySubstring = True
                Exit For
            End If
        Next
    End Function

#End Region

#Region "Fix of original comma/dot"

    ''' <summary>
    ''' Removes sNumber in three forms: as given, with commas turned to dots, and with dots turned
    ''' to commas. For example, "1,5 and 1.5" with "1,5" loses both numbers. For "1,000.5" the extra
    ''' forms are "1.000.5" and "1,000,5".
    ''' </summary>
    Public Function MyReplaceDouble(ByVal sString As String, ByVal sNumber As String, _
                                    Optional ByVal sReplaceWith As String = "") As String
        '///  21.09.2009
        MyReplaceDouble = sString

        MyReplaceDouble = Replace(MyReplaceDouble, sNumber, sReplaceWith)
        MyReplaceDouble = Replace(MyReplaceDouble, Replace(sNumber, ",", "."), sReplaceWith)
        MyReplaceDouble = Replace(MyReplaceDouble, Replace(sNumber, ".", ","), sReplaceWith)

    End Function

    ''' <summary>
    ''' Removes ordinary spaces and the no-break space Chr(160), which Trim and the first Replace
    ''' leave in place.
    ''' </summary>
    Public Function MyReplaceSpaces(ByVal sString As String) As String
        '///   05.12.2011
        MyReplaceSpaces = sString

        MyReplaceSpaces = Replace(MyReplaceSpaces, " ", "")
        MyReplaceSpaces = Replace(MyReplaceSpaces, Chr(160), "")

    End Function

#End Region

End Module
