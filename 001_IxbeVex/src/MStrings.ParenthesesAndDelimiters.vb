' These text helpers work on delimited lists and on SQL-like field lists: they pull keys out of
' key=value lists, keep or drop columns and fields, find matching brackets, guess row and column
' delimiters, replace patterns and tidy the spacing around substrings. The functions share no
' state; each reads only its arguments and returns a new string or a position, and the bracket
' searches return 1-based positions with 0 for not found. Several build on each other:
' EnumByFullString splits with the delimiter from GetDelimSemicolonOrSpace, GetDelim falls back on
' GetColDelim, and GetExpInParenthesis and the angle and square bracket wrappers rely on
' GetClosingParenthesisIn. RemovePattern hands its work to ReplacePattern, and RemoveFieldFromEnum
' calls itself once for each alias it collects. Several functions run under On Error Resume Next,
' so a failing step is skipped and the value built so far is returned.
Imports IxbeVex.MNumbers

Partial Public Module MStrings

#If Not (MODULE_MStrings And PARTIAL_MODULE) Or _
PARTIAL_MODULE_MStrings And USE_UNSTABLE_REGION Then
   ''' <summary>
   ''' Lists the keys of a key=value list, optionally only those whose value CBoolPS reads as true,
   ''' joined by sDelim and without duplicates. Example with bOnlyVisible = False:
   ''' "Name=True;Age=False;Id=True" is split on ";" and gives "Name, Age, Id", and
   ''' sDelimSemicolonOrSpace_out becomes ";".
   ''' </summary>
   Public Function EnumByFullString( _
       ByVal sFullString As String, _
       Optional ByVal sDelim As String = ", ", _
       Optional ByVal bOnlyVisible As Boolean = True, _
       Optional ByRef sDelimSemicolonOrSpace_out As String = "") _
   As String
       Dim sFullStructure As String
       Dim asFullStructures As String()
       Dim lAt As Integer
       Dim asItems As String()

       Dim sItem As String
       Dim sFieldKey As String
       Dim bVisible As Boolean
       Dim bAddThis As Boolean

       ' The out value is cleared before the early return, so for empty input the caller gets ""
       ' in both the result and the out parameter.
       sFullStructure = ""
       sDelimSemicolonOrSpace_out = ""
       If sFullString = "" Then Return ""

       ' Input that contains ";" is split on ";", otherwise on spaces. Input made only of spaces
       ' gets the ";" default, because that is the value passed in here.
       sItem = GetDelimSemicolonOrSpace(sFullString, ";")
       asFullStructures = Split( _
           sFullString, sItem)
       For lAt = 0 To UBound(asFullStructures)
           sFieldKey = ""
           bVisible = False
           bAddThis = False
           ' A piece with no "=" is skipped completely, even when it holds text.
           If asFullStructures(lAt) Like "*=*" Then
               asItems = Split(asFullStructures(lAt), "=")
               sFieldKey = asItems(0)
               ' Only the text between the first and the second "=" is read as the flag, so in
               ' "a=True=x" the "=x" part is ignored.
               bVisible = CBoolPS(asItems(1))

               If bOnlyVisible Then
                   If bVisible Then bAddThis = True
               Else
                   bAddThis = True
               End If

               If bAddThis Then
                   ' A key that ContainsWholeWord already finds in the joined result is not added
                   ' again, so the first occurrence keeps its place.
                   If ContainsWholeWord(sFullStructure, sFieldKey, False, "[!A-zА-я0-9_]", 0, "", "") Then
                       Debug.Assert(True)
                   Else
                       sFullStructure = _
                           IIf(sFullStructure > "", sFullStructure & sDelim, "") & _
                           sFieldKey
                   End If
               End If
           End If
       Next
       ' An empty key, as in "=True", leaves a trailing delimiter such as "Name, ". Trimming gives
       ' "Name,", and the trimmed delimiter "," is then cut off to give "Name".
       sFullStructure = Trim(sFullStructure)
       If EndsWith(sFullStructure, Trim(sDelim), False) Then _
           sFullStructure = RemoveEndSubstr(sFullStructure, Trim(sDelim), False, True)
       ' The out parameter is set only here, so callers can split the same source again with the
       ' same delimiter.
       sDelimSemicolonOrSpace_out = sItem
       EnumByFullString = sFullStructure
   End Function
#End If

#If Not (MODULE_MStrings And PARTIAL_MODULE) Or _
PARTIAL_MODULE_MStrings And USE_UNSTABLE_REGION Then
   ''' <summary>
   ''' Keeps only the listed column indexes (0-based) of every row. Example: "a|b|c~d|e|f" with
   ''' "0,2" gives "a|c~d|f". Column order follows the source, not the order of the index list.
   ''' </summary>
   Public Function ReformFullString( _
           ByVal sFullString As String, _
           Optional ByVal sFieldIndexesToInclude As String = "0", _
           Optional ByVal sRowDelim As String = "~", _
           Optional ByVal sColDelim As String = "|")
       ' With no input or no indexes the result is "", not the rows with empty columns.
       If sFullString = "" Or sFieldIndexesToInclude = "" Then Return ""
       Dim asRows As String()
       Dim asCols As String()
       Dim lRow As Integer
       Dim lCol As Integer
       Dim sRow As String
       Dim bColAdded As Boolean

       Dim sResult As String
       sResult = ""
       asRows = Split(sFullString, sRowDelim)
       For lRow = 0 To UBound(asRows)
           sRow = "" : bColAdded = False
           asCols = Split(asRows(lRow), sColDelim)
           For lCol = 0 To UBound(asCols)
               ' Both sides are wrapped in commas so that index 1 does not match "10": ",0,2,"
               ' Like "*,2,*" is true, while "*,1,*" is false. The indexes must be separated by
               ' bare commas, because in "0, 2" the 2 is preceded by a space and never matches.
               If ("," & sFieldIndexesToInclude & ",") _
                       Like ("*," & lCol & ",*") Then
                   sRow = _
                       IIf(bColAdded, sRow & sColDelim, "") & _
                       asCols(lCol) : bColAdded = True
               End If
           Next
           ' Every row and chosen column keeps its delimiter, even when empty.
           sResult = _
               IIf(lRow > 0, sResult & sRowDelim, "") & _
               sRow
       Next
       ReformFullString = sResult
   End Function
#End If

#If Not (MODULE_MStrings And PARTIAL_MODULE) Or _
PARTIAL_MODULE_MStrings And USE_UNSTABLE_REGION Then
   ''' <summary>
   ''' Scans rightwards from the given opening character and returns the position of its matching
   ''' closer, or 0 when none is found. Each position is compared as a single character, so sLeftPar
   ''' and sRightPar only match when they are one character long.
   ''' </summary>
   Public Function GetClosingParenthesisIn( _
           ByVal sString As String, _
           ByVal lLeftParenthesisIn As Integer, _
           Optional ByVal sLeftPar As String = "(", _
           Optional ByVal sRightPar As String = ")") _
       As Integer
       ' Errors are ignored here. For example, a start position of 0 makes the Mid in the
       ' assertion fail, and the scan then simply starts at position 1.
       On Error Resume Next
       Dim lAt As Integer
       Dim sCurrentParenthesis As String
       Dim lNestedLeftParenthesisNumber As Integer
       Dim lResult As Integer

       Debug.Assert( _
           Mid(sString, lLeftParenthesisIn, 1) = sLeftPar Or _
           Day(Now) = 6)

       ' Leaving early returns the function's default value of 0.
       If sString = "" Then Exit Function
       ' Example: in "f(a(b)c)d" with the opening bracket at 2, the "(" at 4 raises the depth to
       ' 1, the ")" at 6 lowers it to 0, and the ")" at 8 is returned.
       For lAt = lLeftParenthesisIn + 1 To Len(sString)
           sCurrentParenthesis = Mid(sString, lAt, 1)
           If sCurrentParenthesis = sLeftPar Then
               lNestedLeftParenthesisNumber = _
                   lNestedLeftParenthesisNumber + 1
           ElseIf sCurrentParenthesis = sRightPar Then
               ' A closer counts as the match only when every nested opener seen since the start
               ' has been closed.
               If lNestedLeftParenthesisNumber = 0 Then
                   lResult = lAt
                   Exit For
               Else
                   lNestedLeftParenthesisNumber = _
                       lNestedLeftParenthesisNumber - 1
               End If
           End If
       Next
       GetClosingParenthesisIn = lResult
   End Function
#End If

#If Not (MODULE_MStrings And PARTIAL_MODULE) Or _
PARTIAL_MODULE_MStrings And USE_UNSTABLE_REGION Then
   'In GetClosingParenthesisIn above, the search is rightwards the left parenthesis is assumed to be in sString,
   'while here the search is leftwards and the right parenthesis is assumed to be in sString
   Public Function GetOpenParenthesisIn( _
           ByVal sString As String, _
           ByVal lRightParenthesisIn As Integer, _
           Optional ByVal sLeft As String = "(", _
           Optional ByVal sRight As String = ")") _
       As Integer
       On Error Resume Next
       Debug.Assert( _
           Mid(sString, lRightParenthesisIn, 1) = sRight)
       Dim lAt As Integer
       Dim sCurrentParenthesis As String
       Dim lNestedRightParenthesisNumber As Integer
       Dim lResult As Integer
       If sString = "" Then Exit Function
       ' Example: in "x(a(b)c)" with the closer at 8, the ")" at 6 raises the depth to 1, the "("
       ' at 4 lowers it to 0, and the "(" at 2 is returned.
       For lAt = lRightParenthesisIn - 1 To 1 Step -1
           sCurrentParenthesis = Mid(sString, lAt, 1)
           ' When the opener and closer are the same character, as with quotes, the depth is never
           ' raised, so the nearest such character to the left is returned.
           If sLeft = sRight Then
               'if the opening and closing substrings are the same
               If sCurrentParenthesis = sLeft Then
                   If lNestedRightParenthesisNumber = 0 Then
                       lResult = lAt
                       Exit For
                   Else
                       lNestedRightParenthesisNumber = _
                           lNestedRightParenthesisNumber - 1
                   End If
               End If
           Else
               ' A closer met on the way left opens one more nesting level that an opener has to
               ' cancel before a match can be accepted.
               If sCurrentParenthesis = sRight Then
                   lNestedRightParenthesisNumber = _
                       lNestedRightParenthesisNumber + 1
               ElseIf sCurrentParenthesis = sLeft Then
                   If lNestedRightParenthesisNumber = 0 Then
                       lResult = lAt
                       Exit For
                   Else
                       lNestedRightParenthesisNumber = _
                           lNestedRightParenthesisNumber - 1
                   End If
               End If
           End If
       Next
       GetOpenParenthesisIn = lResult
   End Function
#End If

#If Not (MODULE_MStrings And PARTIAL_MODULE) Or _
PARTIAL_MODULE_MStrings And USE_UNSTABLE_REGION Then
   ''' <summary>
   ''' Finds the "&gt;" matching the "&lt;" at lLeftAngleIn by reusing the bracket scan; it returns
   ''' 0 when there is none.
   ''' </summary>
   Public Function GetClosingAnglesIn( _
           ByVal sString As String, _
           ByVal lLeftAngleIn As Integer) _
       As Integer
       On Error Resume Next
       GetClosingAnglesIn = GetClosingParenthesisIn( _
           sString, lLeftAngleIn, "<", ">")
   End Function
#End If

#If Not (MODULE_MStrings And PARTIAL_MODULE) Or _
PARTIAL_MODULE_MStrings And USE_UNSTABLE_REGION Then
   ''' <summary>
   ''' Same as the angle variant but for square brackets, returning the position of the matching "]"
   ''' or 0.
   ''' </summary>
   Public Function GetClosingBracketsIn( _
           ByVal sString As String, _
           ByVal lLeftBracketIn As Integer) _
       As Integer
       On Error Resume Next
       GetClosingBracketsIn = _
           GetClosingParenthesisIn( _
               sString, lLeftBracketIn, "[", "]")
   End Function
#End If

#If Not (MODULE_MStrings And PARTIAL_MODULE) Or _
PARTIAL_MODULE_MStrings And USE_UNSTABLE_REGION Then
   ''' <summary>
   ''' Empties the text between each pair of quotes and keeps the quote characters. Example: "a 'xy'
   ''' b 'z'" becomes "a '' b ''". An unpaired last quote stops the loop and leaves its tail
   ''' untouched.
   ''' </summary>
   Public Function RemoveContentInQuotes( _
           ByVal sString As String, _
           Optional ByVal sQuote As String = "'") _
       As String
       Dim lLeftSingleQuoteIn As Integer
       Dim lRightSingleQuoteIn As Integer
       Dim sResult As String
       sResult = sString
       ' Starting at -1 makes the first search begin at position 1, because each search starts at
       ' the previous opening position + 2.
       lLeftSingleQuoteIn = -1
       Do
           ' After a pair is emptied, the closing quote sits at the opening position + 1, so
           ' starting at the opening position + 2 continues just after that pair. In the example,
           ' the second search starts at 5 in "a '' b 'z'".
           lLeftSingleQuoteIn = InStr( _
               lLeftSingleQuoteIn + 2, sResult, sQuote)
           If lLeftSingleQuoteIn <= 0 Then Exit Do
           lRightSingleQuoteIn = InStr( _
               lLeftSingleQuoteIn + 1, sResult, sQuote)
           If lRightSingleQuoteIn <= 0 Then Exit Do
           ' Adjacent quotes already have nothing between them and are left as they are.
           If lRightSingleQuoteIn - lLeftSingleQuoteIn > 1 Then
               sResult = _
                   Left(sResult, lLeftSingleQuoteIn) & _
                   Mid(sResult, lRightSingleQuoteIn)
           End If
       Loop
       RemoveContentInQuotes = sResult
   End Function
#End If

#If Not (MODULE_MStrings And PARTIAL_MODULE) Or _
PARTIAL_MODULE_MStrings And USE_UNSTABLE_REGION Then
   ''' <summary>
   ''' Picks the row delimiter that occurs most often among vbCrLf, vbCr and "~". Ties go to the
   ''' earlier branch: vbCrLf, then vbCr, then "~".
   ''' </summary>
   Public Function GetDelim( _
           ByVal sString As String, _
           Optional ByVal sDefaultRowDelim As String = "~") _
       As String
       'Purpose: Finds the kind of row delimetrs in sString
       On Error Resume Next
       Dim lCount(2) As Integer
       Dim sResult As String
       sResult = ""

       ' If SubstringCount counts every occurrence, each vbCrLf is also counted as a vbCr. Then
       ' "a" & vbCrLf & "b" gives a 1:1 tie won by vbCrLf, while an extra lone vbCr makes vbCr
       ' win.
       lCount(0) = SubstringCount(sString, vbCrLf, True, Nothing)
       lCount(1) = SubstringCount(sString, vbCr, True, Nothing)
       lCount(2) = SubstringCount(sString, "~", True, Nothing)

       ' With no row delimiter present, a column delimiter found by GetColDelim is returned
       ' instead. sDefaultRowDelim is used only when there is neither ";" nor ",".
       If lCount(0) = 0 And lCount(1) = 0 And lCount(2) = 0 Then
           sResult = GetColDelim(sString, "")
           If sResult = "" Then
               sResult = sDefaultRowDelim
           End If
       ElseIf lCount(0) >= lCount(1) And lCount(0) >= lCount(2) Then
           sResult = vbCrLf
       ElseIf lCount(1) >= lCount(0) And lCount(1) >= lCount(2) Then
           sResult = vbCr
       ElseIf lCount(2) >= lCount(0) And lCount(2) >= lCount(1) Then
           sResult = "~"
       End If
       GetDelim = sResult
   End Function
#End If

#If Not (MODULE_MStrings And PARTIAL_MODULE) Or _
PARTIAL_MODULE_MStrings And USE_UNSTABLE_REGION Then
   ''' <summary>
   ''' Picks ";" or a comma form as the column delimiter; ";" wins ties, and sDefaultColDelim is
   ''' returned when neither occurs.
   ''' </summary>
   Public Function GetColDelim( _
           ByVal sString As String, _
           Optional sDefaultColDelim As String = ";") _
       As String
       'Purpose: Finds the kind of col delimetrs in sString
       On Error Resume Next
       Dim lCount(1) As Integer
       Dim sResult As String
       sResult = ""

       lCount(0) = SubstringCount(sString, ";", True, Nothing)
       lCount(1) = SubstringCount(sString, ",", True, Nothing)

       If lCount(0) = 0 And lCount(1) = 0 Then
           sResult = sDefaultColDelim
       ElseIf lCount(0) >= lCount(1) Then
           sResult = ";"
       ElseIf lCount(1) >= lCount(0) Then
           ' ", " is chosen only when every comma is followed by a space. For example, "a, b, c"
           ' gives ", ", while "a,b, c" gives ",".
           If SubstringCount(sString, ", ", True, Nothing) = SubstringCount(sString, ",", True, Nothing) Then
               sResult = ", "
           Else
               sResult = ","
           End If
       End If
       GetColDelim = sResult
   End Function
#End If

#If Not (MODULE_MStrings And PARTIAL_MODULE) Or _
PARTIAL_MODULE_MStrings And USE_UNSTABLE_REGION Then
   ''' <summary>
   ''' Unlike GetDelim, nothing is counted: the first delimiter present in a fixed order of
   ''' preference is returned, so a single "~" beats any number of line breaks.
   ''' </summary>
   Public Function GetRowDelim( _
           ByVal sString As String, _
           Optional ByVal sDefaultRowDelim As String = "~") _
       As String
       Dim sRowDelim As String
       If sString Like "*~*" Then
           sRowDelim = "~"
       ElseIf InStr(sString, vbCrLf) > 0 Then
           sRowDelim = vbCrLf
       ElseIf InStr(sString, vbCr) > 0 Then
           sRowDelim = vbCr
       ElseIf InStr(sString, vbLf) > 0 Then
           sRowDelim = vbLf
       Else
           sRowDelim = sDefaultRowDelim
       End If
       GetRowDelim = sRowDelim
   End Function
#End If

#If Not (MODULE_MStrings And PARTIAL_MODULE) Or _
PARTIAL_MODULE_MStrings And USE_UNSTABLE_REGION Then
   ''' <summary>
   ''' Returns the first candidate delimiter that occurs in sString, or sPossibleDelim1 when none of
   ''' them do.
   ''' </summary>
   Public Function GetPossibleDelim( _
           ByVal sString As String, _
           Optional ByVal sPossibleDelim1 As String = "~", _
           Optional ByVal sPossibleDelim2 As String = "|", _
           Optional ByVal sPossibleDelim3 As String = "") _
       As String
       On Error Resume Next
       Dim sRes As String
       If InStr(sString, sPossibleDelim1) > 0 Then
           sRes = sPossibleDelim1
       ElseIf InStr(sString, sPossibleDelim2) > 0 Then
           sRes = sPossibleDelim2
       ElseIf sPossibleDelim3 > "" And InStr(sString, sPossibleDelim3) > 0 Then
           sRes = sPossibleDelim3
       Else
           ' The fallback is the first candidate even though it does not occur in the text, so
           ' splitting on it gives a single item.
           sRes = sPossibleDelim1
       End If
       GetPossibleDelim = sRes
   End Function
#End If

#If Not (MODULE_MStrings And PARTIAL_MODULE) Or _
PARTIAL_MODULE_MStrings And USE_UNSTABLE_REGION Then
   ''' <summary>
   ''' Chooses ";" when the text contains one and a space otherwise; text that is empty or only
   ''' spaces gets sDefault.
   ''' </summary>
   Public Function GetDelimSemicolonOrSpace( _
           ByVal sString As String, _
           Optional ByVal sDefault As String = ";") _
       As String
       On Error Resume Next
       Dim lSemicolonCount As Integer
       Dim lSpaceCount As Integer
       Dim sRes As String

       If Trim(sString) = "" Then
           sRes = sDefault
       Else
           If InStr(1, sString, ";") > 0 Then
               sRes = ";"
           Else
               sRes = " "
           End If
       End If

       lSemicolonCount = SubstringCount(sRes, ";", False, Nothing)
       lSpaceCount = SubstringCount(sRes, " ", False, Nothing)
       If lSemicolonCount > 0 And lSpaceCount > 0 Then
           Debug.Assert(True)
       End If
       GetDelimSemicolonOrSpace = sRes
   End Function
#End If

#If Not (MODULE_MStrings And PARTIAL_MODULE) Or _
PARTIAL_MODULE_MStrings And USE_UNSTABLE_REGION Then
   ''' <summary>
   ''' Replaces matches of the Like pattern sPattern. GetPatternIn finds where each match starts,
   ''' and the shortest prefix from there that is Like sPattern marks where it ends. The first
   ''' iRightIndent characters of each match are kept, and iCount limits the number of replacements
   ''' (-1 means no limit).
   ''' </summary>
   Public Function ReplacePattern( _
           ByVal sString As String, _
           ByVal bMatchCase As Boolean, _
           ByVal sPattern As String, _
           Optional ByVal sReplaceWith As String = "", _
           Optional ByVal iRightIndent As Integer = 0, _
           Optional ByVal iCount As Integer = -1) _
       As String
       Dim lAt As Integer
       Dim lCount As Integer
       Dim lLength As Integer
       Dim sTest As String
       Dim lPositionIn As Integer
       Dim lMinLenghtOfSubstring As Integer
       Dim sResult As String

       sResult = sString
       lLength = Len(sString)
       ' At most Len(sString) replacements happen, so the loop ends even if sReplaceWith
       ' recreates the pattern. GetPatternIn is given the position after the inserted text in the
       ' changed text.
       For lAt = 1 To lLength
           ' lPositionIn starts at 0, so the first search begins at position 1.
           lPositionIn = GetPatternIn(sResult, sPattern, bMatchCase, lPositionIn + 1)
           If lPositionIn <= 0 Then Exit For
           sTest = Mid(sResult, lPositionIn)
           ' The counter stops at the shortest matching length. If no prefix matches, the loop
           ' leaves it at Len(sTest) + 1, and then everything from the match position to the end
           ' is replaced.
           For lMinLenghtOfSubstring = 1 To Len(sTest)
               If Left(sTest, lMinLenghtOfSubstring) Like sPattern Then
                   Exit For
               End If
           Next
           ' Example: "ab1cd" with pattern "[0-9]c", match at 3, iRightIndent 1 and sReplaceWith
           ' "X". sTest is "1cd", the shortest match is "1c" (length 2), and the result is "ab1" &
           ' "X" & "d" = "ab1Xd". In that result the X is at 4, so the next search starts at 5.
           sResult = Left(sResult, lPositionIn - 1 + iRightIndent) & _
               sReplaceWith & _
               Mid(sTest, lMinLenghtOfSubstring + 1)
           lPositionIn = lPositionIn - 1 + iRightIndent + Len(sReplaceWith)
           lCount = lCount + 1
           ' iCount 0 still allows one replacement, because the count is checked only after each
           ' replacement.
           If iCount > -1 Then
               If lCount >= iCount Then Exit For
           End If

       Next lAt
       ReplacePattern = sResult
   End Function
#End If

#If Not (MODULE_MStrings And PARTIAL_MODULE) Or _
PARTIAL_MODULE_MStrings And USE_UNSTABLE_REGION Then
   ''' <summary>
   ''' Gives the same result as ReplacePattern for the same arguments; the default empty
   ''' sReplaceWith makes it delete each match.
   ''' </summary>
   Public Function RemovePattern( _
           ByVal sString As String, _
           ByVal bMatchCase As Boolean, _
           ByVal sPattern As String, _
           Optional ByVal sReplaceWith As String = "", _
           Optional ByVal iRightIndent As Integer = 0, _
           Optional ByVal iCount As Integer = -1 _
           ) _
       As String
       'Purpose: same as above
       RemovePattern = _
           ReplacePattern(sString, bMatchCase, sPattern, sReplaceWith, iRightIndent, iCount)
   End Function
#End If

#If Not (MODULE_MStrings And PARTIAL_MODULE) Or _
PARTIAL_MODULE_MStrings And USE_UNSTABLE_REGION Then
   'sFields = [Table1].[field1] AS aaa, [Table1].[field2] & [Table1].[field3] AS bbb
   Public Function RemoveFieldFromEnum( _
           ByVal sFields As String, _
           ByVal sDelim As String, _
           ByVal sDeletedField As String) _
       As String
       '----------------------------------------------------------------------
       'Purpose: to use for deleting fields in queries without worrying that
       '  sDeletedField might be a substrings of some of the other fields,
       'for example sFields = "[ACT_PK], [PROC_PK]", sDeletedField = "PK"
       '----------------------------------------------------------------------
       Dim asFields() As String
       Dim i As Integer
       Dim sField As String
       Dim bHasSep As Boolean  'True if the commas in bracketed substrings were replaced by semicolons
       ' Despite its name, this flag is True for fields that stay in the result and False for
       ' fields that are dropped.
       Dim bDeleteThisField As Boolean
       Dim sResult As String
       Dim sCalcFields As String
       Dim lAt1stDeleteThisField As Integer
       Dim sFieldName As String

       sResult = ""
       sCalcFields = ""

       ' Splitting on "," would cut function calls such as "Nz(a, 0) AS b" apart. So commas inside
       ' brackets are first turned into ";", and bHasSep records that they must be turned back in
       ' the fields that are kept.
       If sFields Like "* AS *" AndAlso sFields Like "*,*" Then
           'replace commas in all bracketed substrings
           sFields = ReplaceAllSubstrsInBrackets(sFields, ",", ";", True, "(", " AS ")
           bHasSep = True
       End If
       ' Kept fields are rejoined with ", ", and their square brackets are gone, because each
       ' field is stored in its stripped form.
       asFields = Split(sFields, ",")
       For i = 0 To UBound(asFields)
           sField = RemoveSubstrs(Trim(asFields(i)), True, New String() {"[", "]"})
           ' Four forms are dropped outright: the bare name, a qualified "T.name" with no spaces,
           ' anything aliased "AS name", and "T.name AS nameCalc".
           If sField = sDeletedField Then
               bDeleteThisField = False
           ElseIf sField Like ("*." & sDeletedField) And _
                   Not Contains(sField, " ", False, 0) Then
               bDeleteThisField = False
           ElseIf sField Like "* AS " & sDeletedField Then
               bDeleteThisField = False
           ElseIf sField Like "*." & sDeletedField & " AS " & sDeletedField & "Calc" Then
               bDeleteThisField = False
           ElseIf ContainsWholeWord(sField, sDeletedField, False, "[!A-zА-я0-9_]", 0, "", "") Then
               ' Each pass removes one " & name " or " name & ", so the loop allows at most 1000
               ' removals. Any other use of the name drops the whole field.
               For lAt1stDeleteThisField = 0 To 999
                   If sField Like "* & " & sDeletedField & " *" Then
                       sField = Replace(sField, _
                           " & " & sDeletedField & " ", " ")
                       bDeleteThisField = True
                       If Not ContainsWholeWord(sField, sDeletedField, False, "[!A-zА-я0-9_]", 0, "", "") Then
                           Exit For
                       End If
                   ElseIf sField Like "* " & sDeletedField & " & *" Then
                       sField = Replace(sField, _
                           " " & sDeletedField & " & ", " ")
                       bDeleteThisField = True
                       If Not ContainsWholeWord(sField, sDeletedField, False, "[!A-zА-я0-9_]", 0, "", "") Then
                           Exit For
                       End If
                   Else
                       bDeleteThisField = False
                       Exit For
                   End If
               Next
               ' A dropped expression with an alias has that alias collected, because other fields
               ' may refer to the removed value by its alias.
               If Not bDeleteThisField Then
                   If UCase(sField) Like "* AS *" Then
                       sCalcFields = _
                           IIf(sCalcFields > "", sCalcFields & ", ", "") & _
                           AfterSubstr(sField, " AS ", False, 1, False, False, 1, 0)
                   End If
               End If
           Else
               bDeleteThisField = True
           End If
           ' Only kept fields reach the result, and the ";" placeholders inside them are turned
           ' back into commas first.
           If bDeleteThisField Then
               If bHasSep And sField Like "*;*" Then
                   sField = Replace(sField, ";", ",")
               End If
               sResult = IIf(sResult > "", sResult & ", ", "") & sField
           Else
               If sField Like "*.*" And _
                       Not ContainsAny(sField, False, New String() {"(", ")", "select"}) Then
                   sFieldName = AfterSubstrRev(BeforeSubstr(sField, ".", False, 1, True, True, False, 0), " ", False, True, False, -1, 0)
               End If
           End If
       Next
       ' Each collected alias is removed with a further full pass over the result, so fields built
       ' on a dropped expression go as well.
       If sCalcFields > "" Then
           'remove also the fields named by the collected aliases
           asFields = Split(sCalcFields, ",")
           For i = 0 To UBound(asFields)
               sField = RemoveSubstrs(Trim(asFields(i)), True, New String() {"[", "]"})
               sResult = RemoveFieldFromEnum(sResult, ", ", sField)
           Next
       End If
       RemoveFieldFromEnum = sResult
   End Function
#End If

#If Not (MODULE_MStrings And PARTIAL_MODULE) Or _
PARTIAL_MODULE_MStrings And USE_UNSTABLE_REGION Then
   ''' <summary>
   ''' Concatenates sSubstr iTimes times. For example, "ab" with 3 gives "ababab", and zero or a
   ''' negative count gives "".
   ''' </summary>
   Public Function RepeatSubstr( _
           ByVal sSubstr As String, ByVal iTimes As Integer) _
       As String
       On Error Resume Next
       Dim lAt As Integer
       Dim sResult As String
       sResult = ""
       For lAt = 1 To iTimes
           sResult = sResult & sSubstr
       Next
       RepeatSubstr = sResult
   End Function
#End If

#If Not (MODULE_MStrings And PARTIAL_MODULE) Or _
PARTIAL_MODULE_MStrings And USE_UNSTABLE_REGION Then
   ''' <summary>
   ''' Returns False at the first character outside Latin letters, Cyrillic А–я, digits and "_". An
   ''' empty string returns True, because the loop never runs.
   ''' </summary>
   Public Function ContainsOnlyCharsNumbersOrUnderscore( _
           ByVal sString As String) _
       As Boolean
       'Purpose: e.g. in order to use as MS Access identifier
       Dim lAt As Integer
       Dim sChar As String
       For lAt = 1 To Len(sString)
           sChar = Mid(sString, lAt, 1)
           If sChar Like "[A-Za-zА-я0-9_]" Then
               'do nothing, wait until the cycle is complete
           Else
               ContainsOnlyCharsNumbersOrUnderscore = False
               Exit Function
           End If
       Next
       ContainsOnlyCharsNumbersOrUnderscore = True
   End Function
#End If

#If Not (MODULE_MStrings And PARTIAL_MODULE) Or _
PARTIAL_MODULE_MStrings And USE_UNSTABLE_REGION Then
   ''' <summary>
   ''' True when the text starts and ends with the same quote kind, ' or ". A one-character string
   ''' such as "'" also passes, because its first and last characters are the same character.
   ''' </summary>
   Public Function IsInQuotesOrInApostrophes( _
           ByVal sString As String, _
           Optional bNoInnerQuotes As Boolean = False) _
       As Boolean
       On Error Resume Next
       Dim sFirstChar As String
       Dim sLastChar As String
       Dim lCount As Integer

       sFirstChar = Left(sString, 1)
       sLastChar = Right(sString, 1)
       If sFirstChar = "'" And sLastChar = "'" Then
           IsInQuotesOrInApostrophes = True
       ElseIf sFirstChar = Chr(34) And sLastChar = Chr(34) Then
           IsInQuotesOrInApostrophes = True
       End If

       If IsInQuotesOrInApostrophes Then
           ' With bNoInnerQuotes, the quote character must occur exactly twice, so "'a'b'" (three
           ' quotes) and a lone "'" both fail.
           If bNoInnerQuotes Then
               lCount = SubstringCount(sString, sFirstChar, False, Nothing)
               IsInQuotesOrInApostrophes = (lCount = 2)
           End If
       End If
   End Function
#End If

#If Not (MODULE_MStrings And PARTIAL_MODULE) Or _
PARTIAL_MODULE_MStrings And USE_UNSTABLE_REGION Then
   ''' <summary>
   ''' True when the first and last characters are both "#". As with the quote check, "#" alone
   ''' qualifies, and an empty string does not.
   ''' </summary>
   Public Function IsInSharps(ByVal sString As String _
           ) As Boolean
       Dim bIsInSharps As Boolean
       Dim sFirstChar As String
       Dim sLastChar As String

       sFirstChar = Left(sString, 1)
       sLastChar = Right(sString, 1)
       If sFirstChar = "#" And sLastChar = "#" Then
           bIsInSharps = True
       End If
       IsInSharps = bIsInSharps
   End Function
#End If

#If Not (MODULE_MStrings And PARTIAL_MODULE) Or _
PARTIAL_MODULE_MStrings And USE_UNSTABLE_REGION Then
   ''' <summary>
   ''' Strips one "#" from each end when both ends have one. For example, "#abc#" gives "abc".
   ''' </summary>
   Public Function RemoveSharps( _
           ByVal sString As String _
           ) _
       As String
       Dim sResult As String
       Dim sFirstChar As String
       Dim sLastChar As String

       sResult = sString
       sFirstChar = Left(sResult, 1)
       sLastChar = Right(sResult, 1)
       ' The length check keeps a lone "#" unchanged, whereas "##" becomes "".
       If sFirstChar = sLastChar And sFirstChar = "#" And Len(sResult) > 1 Then
           sResult = Mid(sResult, 2, Len(sResult) - 2)
       End If
       RemoveSharps = sResult
   End Function
#End If

#If Not (MODULE_MStrings And PARTIAL_MODULE) Or _
PARTIAL_MODULE_MStrings And USE_UNSTABLE_REGION Then
   ''' <summary>
   ''' Removes sSubstr repeatedly from the start, trimming after each removal, so "## ##x" with "##"
   ''' gives "x". Text outside the prefix is left as it is.
   ''' </summary>
   Public Function RemoveAllStartSubstr( _
           ByVal sString As String, _
           ByVal sSubstr As String, _
           Optional ByVal bMatchCase As Boolean = False _
       ) As String
       '----------------------------------------------------------------------------------------
       'Purpose: when sString = "###xxxx###", "###" => "xxxx###"
       '----------------------------------------------------------------------------------------
       Dim lAt As Integer
       Dim sResult As String
       sResult = MyTrim(sString, "")
       If sResult > "" Then
           ' At most 1000 prefixes are removed.
           For lAt = 0 To 999
               If StartsWith(sResult, sSubstr, bMatchCase) Then
                   sResult = Mid(sResult, Len(sSubstr) + 1)
                   sResult = Trim(sResult)
               Else
                   Exit For
               End If
           Next
       End If
       RemoveAllStartSubstr = MyTrim(sResult, "")
   End Function
#End If

#If Not (MODULE_MStrings And PARTIAL_MODULE) Or _
PARTIAL_MODULE_MStrings And USE_UNSTABLE_REGION Then
   ''' <summary>
   ''' Returns the text between an opening character and its matching closer, with or without the
   ''' brackets. Example: "f(a(b)c)" gives "a(b)c", or "(a(b)c)" with bWithParenthesis.
   ''' </summary>
   Public Function GetExpInParenthesis( _
           ByVal sString As String, _
           Optional ByVal lLeftParenthesisIn As Integer = 0, _
           Optional ByVal bWithParenthesis As Boolean = False, _
           Optional ByVal sLeft As String = "(", _
           Optional ByVal sRight As String = ")") _
       As String
       On Error Resume Next
       Dim lRightParenthesisIn As Integer
       Dim sResult As String
       sResult = ""
       ' A position of 0 means the first sLeft in the string is used.
       If lLeftParenthesisIn = 0 Then
           lLeftParenthesisIn = InStr(sString, sLeft)
       End If
       lRightParenthesisIn = GetClosingParenthesisIn(sString, _
           lLeftParenthesisIn, _
           sLeft, _
           sRight)
       ' An unmatched opener gives position 0, which fails this test and returns "".
       If lRightParenthesisIn > lLeftParenthesisIn Then
           If bWithParenthesis Then
               sResult = Mid(sString, lLeftParenthesisIn, _
                   lRightParenthesisIn - lLeftParenthesisIn + 1)
           Else
               sResult = Mid(sString, lLeftParenthesisIn + 1, _
                   lRightParenthesisIn - lLeftParenthesisIn - 1)
           End If
       End If
       GetExpInParenthesis = sResult
   End Function
#End If

#If Not (MODULE_MStrings And PARTIAL_MODULE) Or _
PARTIAL_MODULE_MStrings And USE_UNSTABLE_REGION Then
   ''' <summary>
   ''' Replaces sFind with sReplaceWith only in the text after the first occurrence of sAfterSubstr.
   ''' </summary>
   Public Function ReplaceAfterSubstrs( _
           ByVal sString As String, _
           ByVal sFind As String, _
           ByVal sReplaceWith As String, _
           ByVal sAfterSubstr As String, _
           Optional ByVal bMatchCase As Boolean = False) _
       As String
       Dim lLeftBracketIn As Integer
       Dim sLeft As String
       Dim sRight As String
       Dim sResult As String
       sResult = sString
       ' bMatchCase chooses binary or text comparison, both for finding sAfterSubstr and for the
       ' replacement that follows.
       lLeftBracketIn = InStr(1, sResult, sAfterSubstr, IIf(bMatchCase, CompareMethod.Binary, CompareMethod.Text))
       ' Only text after the first occurrence of sAfterSubstr changes; sAfterSubstr itself is kept.
       ' Example: replacing "," with ";" after "(" in "a,b(c,d)" gives "a,b(c;d)".
       If lLeftBracketIn > 0 Then
           sLeft = Left(sResult, lLeftBracketIn + Len(sAfterSubstr) - 1)
           sRight = Mid(sResult, lLeftBracketIn + Len(sAfterSubstr))
           ' An empty sAfterSubstr is found at position 1, so the replacement then covers the
           ' whole string.
           sRight = Replace(sRight, sFind, sReplaceWith, , -1, _
               IIf(bMatchCase, CompareMethod.Binary, CompareMethod.Text))
           sResult = sLeft & sRight
       End If
       ReplaceAfterSubstrs = sResult
   End Function
#End If

#If Not (MODULE_MStrings And PARTIAL_MODULE) Or _
PARTIAL_MODULE_MStrings And USE_UNSTABLE_REGION Then
   ''' <summary>
   ''' Wherever a space comes right before sSubstr, sets the spacing before it to exactly
   ''' iMustBeSpaces spaces. Example with "=": "a   = b" becomes "a = b".
   ''' </summary>
   Public Function CutSpacesBeforeSubstr( _
       ByVal sText As String, ByVal sSubstr As String, _
           Optional ByVal iMustBeSpaces As Integer = 1, _
           Optional ByVal bMatchCase As Boolean = False _
           ) As String
       On Error Resume Next
       Dim i As Integer
       Dim lIn As Integer
       Dim sFirst As String
       Dim sLast As String
       Dim sNums As String
       Dim sResult As String

       sResult = sText
       ' Up to 1000 occurrences are handled. The Trim calls also remove leading and trailing
       ' spaces from the whole text whenever a change is made.
       For i = 0 To 999
           lIn = InStr(lIn + 1, sResult, sSubstr, IIf(bMatchCase, CompareMethod.Binary, CompareMethod.Text))
           If lIn > 0 Then
               sFirst = Left(sResult, lIn - 1)
               sLast = Mid(sResult, lIn)
               sNums = Right(sFirst, 1)
               ' Occurrences with no space before them are left alone, and the next search starts
               ' just after them.
               If sNums = Space(1) Then
                   sResult = Trim(sFirst) & Space(iMustBeSpaces) & Trim(sLast)
                   ' This is the new position of sSubstr in the rebuilt text, so the next search
                   ' starts after it. In the example, Len("a") + 1 + 1 = 3, which is where "=" now
                   ' sits in "a = b".
                   lIn = Len(Trim(sFirst)) + 1 + iMustBeSpaces
               End If
           Else
               Exit For
           End If
       Next
       Debug.Assert(i < 999)
       CutSpacesBeforeSubstr = sResult
   End Function
#End If

#If Not (MODULE_MStrings And PARTIAL_MODULE) Or _
PARTIAL_MODULE_MStrings And USE_UNSTABLE_REGION Then
   ''' <summary>
   ''' The mirror of CutSpacesBeforeSubstr: wherever a space comes right after sSubstr, sets that
   ''' spacing to exactly iMustBeSpaces spaces. Example: "a=   b" becomes "a= b".
   ''' </summary>
   Public Function CutSpacesAfterSubstr( _
           ByVal sText As String, _
           ByVal sSubstr As String, _
           Optional ByVal iMustBeSpaces As Integer = 1, _
           Optional ByVal bMatchCase As Boolean = False _
           ) As String
       On Error Resume Next
       Dim i As Integer
       Dim lIn As Integer
       Dim sFirst As String
       Dim sLast As String
       Dim sNums As String
       Dim sResult As String

       sResult = sText
       For i = 0 To 999
           lIn = InStr(lIn + 1, sResult, sSubstr, IIf(bMatchCase, CompareMethod.Binary, CompareMethod.Text))
           If lIn > 0 Then
               ' sFirst ends with sSubstr itself, so the character checked below is the first one
               ' after the match.
               sFirst = Left(sResult, lIn + Len(sSubstr) - 1)
               sLast = Mid(sResult, lIn + Len(sSubstr))
               sNums = Left(sLast, 1)
               If sNums = Space(1) Then
                   sResult = Trim(sFirst) & Space(iMustBeSpaces) & Trim(sLast)
                   ' This points at the first character after the new spaces, so the next search
                   ' continues from just past it. In the example, Len("a=") + 1 + 1 = 4, which is
                   ' the "b" in "a= b".
                   lIn = Len(Trim(sFirst)) + 1 + iMustBeSpaces
               End If
           Else
               Exit For
           End If
       Next
       Debug.Assert(i < 999)
       CutSpacesAfterSubstr = sResult
   End Function
#End If

End Module
