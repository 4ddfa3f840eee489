' Helpers for parsing expression and SQL text: masking quoted literals, checking bracket balance,
' stripping outer quotes, brackets or markers, finding the nearest or first matching delimiter,
' and cutting text at "=", "|", "~", "_" or a space. OpenCloseParenthesisEqual falls back on
' ReplaceContentInQuotesWithChars, so brackets inside single-quoted literals are not counted, and
' OpenCloseParenthesisEqualOne builds on that check. AfterNearestSubstr relies on
' GetNearestSubstr. BeforeTilde, BeforeBeam, AfterBeam and BeforeUnderscore find the n-th
' delimiter through MyInStr. Many functions use On Error Resume Next, so a failing step is skipped
' and the value built so far is returned.
#Region "Imports"

#End Region 'Imports

Partial Public Module MStrings


  ''' <summary>
  ''' Overwrites each sQuote-delimited segment, quote characters included, with repeated sChar, so
  ''' other characters such as brackets keep their positions. For example, "f('a(b')" becomes "f(
  ''' )": the five characters "'a(b'" turn into five spaces, and only the real brackets are left to
  ''' count.
  ''' </summary>
  Function ReplaceContentInQuotesWithChars(ByVal sText As String, _
                                           Optional ByVal bExceptOuterQuotes As Boolean = True, _
                                           Optional ByVal sQuote As String = "'", _
                                           Optional ByVal sChar As String = " ", _
                                           Optional ByVal bDontReplaceInParenthesis As Boolean = False) As String
    ' Any runtime error skips the failing line, and the function keeps the text built up to that
    ' point.
    On Error Resume Next
    ' 07-09-2013 08:56

    Dim bRemovedOuterQuotes As Boolean
    Dim bReplace As Boolean
    Dim i As Integer
    Dim iSecondQuote As Integer
    Dim iQuote As Integer
    Dim sLeft, sBetweenQuotes, sRight As String
    Dim sRepeatedChar As String

    ' Empty input returns empty at once, before any scanning.
    If sText = "" Then Return ""

    ReplaceContentInQuotesWithChars = sText

    ' The text passes through ReplaceWrongQuotes before scanning, so every position found below
    ' refers to that output.
    ReplaceContentInQuotesWithChars = ReplaceWrongQuotes(ReplaceContentInQuotesWithChars, True)

    iQuote = 0
    ' When bExceptOuterQuotes is set and the whole text is one literal wrapped in sQuote, with
    ' exactly two quotes, the outer pair is removed so that literal is not masked. For example,
    ' "'abc'" comes back unchanged. With more than two quotes, the outer ones are masked like any
    ' other pair.
    If Left(ReplaceContentInQuotesWithChars, 1) = sQuote And _
       Right(ReplaceContentInQuotesWithChars, 1) = sQuote And _
       bExceptOuterQuotes Then
      If SubstringCount(ReplaceContentInQuotesWithChars, sQuote, False, Nothing) = 2 Then
        ReplaceContentInQuotesWithChars = RemoveQuotes(ReplaceContentInQuotesWithChars, False, False)
        bRemovedOuterQuotes = True
      End If
    End If

    ' Each pass handles one opening/closing pair, and the loop is capped at 10000 pairs. It ends
    ' as soon as no opening quote or no closing quote remains, so a last unmatched quote and the
    ' text after it stay as they are.
    For i = 0 To 9999
      iQuote = InStr(iQuote + 1, ReplaceContentInQuotesWithChars, sQuote)
      If iQuote > 0 Then
        iSecondQuote = 0
        sLeft = ""
        sBetweenQuotes = ""
        sRepeatedChar = ""
        sRight = ""
        bReplace = False

        iSecondQuote = InStr(iQuote + 1, ReplaceContentInQuotesWithChars, sQuote)
        If iSecondQuote > 0 Then
          sLeft = Left(ReplaceContentInQuotesWithChars, iQuote - 1)
          ' The segment includes both quote characters, so the mask replaces them too.
          sBetweenQuotes = Mid(ReplaceContentInQuotesWithChars, iQuote, iSecondQuote - iQuote + 1)
          sRight = Mid(ReplaceContentInQuotesWithChars, iSecondQuote + 1)
          ' This tests whether the literal sits directly between "(" and ")", as an argument
          ' would. Such a literal is kept only when bDontReplaceInParenthesis is set and its
          ' unquoted content passes ContainsOnlyCharsNumbersOrUnderscore. Every other literal is
          ' masked.
          If sLeft Like "*(" And sRight Like ")*" Then ' Наверное, проверяемая подстрока находится в функции (в функциях).
            ' 07-09-2013 08:55
            ' Это нужно, чтобы не удалять кавычки в join(array("0", "0", "0"), "").
            If bDontReplaceInParenthesis And _
               ContainsOnlyCharsNumbersOrUnderscore(RemoveQuotes(sBetweenQuotes, False, False)) Then
              bReplace = False
            Else
              bReplace = True
            End If
          Else
            bReplace = True
          End If

          If bReplace Then
            ' With the default space, Space builds a mask exactly as long as the segment. Other
            ' characters are repeated through RepeatSubstr.
            If sChar = " " Then
              sRepeatedChar = Space(Len(sBetweenQuotes))
            Else
              sRepeatedChar = RepeatSubstr(sChar, Len(sBetweenQuotes))
            End If
            ReplaceContentInQuotesWithChars = sLeft & _
                                              sRepeatedChar & _
                                              sRight
          End If
          ' The next search starts after the closing quote. With the default space mask the text
          ' length does not change, so the positions stay valid.
          iQuote = iSecondQuote
        Else
          Exit For
        End If
      Else
        Exit For
      End If
    Next i

    ' Puts back the outer quotes that were removed at the start, so the caller gets the wrapping
    ' literal intact.
    If bRemovedOuterQuotes Then ReplaceContentInQuotesWithChars = sQuote & ReplaceContentInQuotesWithChars & sQuote

    Debug.Assert(Len(ReplaceContentInQuotesWithChars) = Len(sText) Or Now.Day = 12) ' 07-09-2013 09:00


  End Function 'ReplaceContentInQuotesWithChars


  ''' <summary>
  ''' Removes one leading sLeft and one trailing sRight, but only when both are present, for example
  ''' "(a+b)" becomes "a+b". Only the first and last single characters are compared with sLeft and
  ''' sRight. Otherwise the input comes back unchanged.
  ''' </summary>
  Function RemoveOuterParentheses(ByVal sString As String, _
                                  Optional ByVal sLeft As String = "(", _
                                  Optional ByVal sRight As String = ")") As String


    RemoveOuterParentheses = sString

    ' These are single characters, taken from the two ends of the text.
    Dim sOpening As String: sOpening = Left(RemoveOuterParentheses, 1)
    Dim sClosing As String: sClosing = Right(RemoveOuterParentheses, 1)

    Dim bRemove As Boolean

    bRemove = sOpening = sLeft And sClosing = sRight

    If bRemove Then

      ' Удаляем открывающую скобку.
      RemoveOuterParentheses = Mid(RemoveOuterParentheses, Len(sLeft) + 1)
      ' Удаляем закрывающую скобку.
      RemoveOuterParentheses = Left(RemoveOuterParentheses, _
                                               fNoLess(Len(RemoveOuterParentheses) - Len(sRight), 0))

    Else

      ' Both branches leave the result equal to the input, which was already assigned at the top.
      If sOpening = sLeft And sClosing <> sRight Then
        Debug.Assert(True)
      Else
        RemoveOuterParentheses = sString
      End If

    End If


  End Function 'RemoveOuterParentheses


  '##############################################################################
  Function RemoveStartAndEndSubstr(ByVal sString As String, _
                                   ByVal sStartAndEndSubstr As String, _
                                   Optional ByVal bMatchCase As Boolean = False, _
                                   Optional ByVal bStartEqualsEndSubstr As Boolean = True) As String
  ' Удаляет подстроку вначале строки и в конце ее.
  ' Что удаляется, задется во второй подстроке.
  ' bStartEqualsEndSubstr - если правда, то обрежется начало и конец, если и то, и другое = iEndSubstr и MaCase совпадают.
  ' Если ложь, то обрезается и начало, и конец как указано.
  ' 10-03-2013 21:06


    RemoveStartAndEndSubstr = sString

    ' Start and end are cut to the marker's length and compared with plain "=", so case follows
    ' the module's compare setting.
    Dim l As Integer: l = Len(sStartAndEndSubstr)

    Dim sStart As String: sStart = Left(sString, l)
    Dim sEnd As String: sEnd = Right(sString, l)

    Dim bTrimmed As Boolean

    ' With bStartEqualsEndSubstr on, trimming needs the marker at both ends, for example "'abc'"
    ' with "'" gives "abc". With it off, a match at the start alone is enough, and removing the
    ' end is left to RemoveEndSubstr.
    If sStart = sStartAndEndSubstr Then
      If sEnd = sStartAndEndSubstr Or Not bStartEqualsEndSubstr Then
        If bStartEqualsEndSubstr Then bTrimmed = sStart = sEnd Else bTrimmed = True
      End If
    End If

    If bTrimmed Then
      RemoveStartAndEndSubstr = RemoveStartSubstr(RemoveStartAndEndSubstr, sStartAndEndSubstr, bMatchCase, False)
      RemoveStartAndEndSubstr = RemoveEndSubstr(RemoveStartAndEndSubstr, sStartAndEndSubstr, bMatchCase, True)
      ' A final Trim drops the spaces that were inside the markers, so "' abc '" becomes "abc".
      RemoveStartAndEndSubstr = Trim(RemoveStartAndEndSubstr)
    End If


  End Function 'RemoveStartAndEndSubstr


  ''' <summary>
  ''' Reports whether the text contains any of ten SQL statement keywords, and returns the matched
  ''' keyword through sFoundSubstr_out. The search itself is done by ContainsAnySubstrOfLineRev over
  ''' a "|"-delimited list.
  ''' </summary>
  Function ContainsSqlKeywords(ByVal sString As String, _
                               Optional ByRef sFoundSubstr_out As String = "") As Boolean
    On Error Resume Next
    ' 02-08-2013 16:18

    sFoundSubstr_out = ""

    ContainsSqlKeywords = ContainsAnySubstrOfLineRev(sString, False, _
                                                     "SELECT" & "|" & _
                                                     "INSERT" & "|" & _
                                                     "UPDATE" & "|" & _
                                                     "DELETE" & "|" & _
                                                     "CREATE" & "|" & _
                                                     "ALTER" & "|" & _
                                                     "DROP" & "|" & _
                                                     "TRUNCATE" & "|" & _
                                                     "TRANSFORM" & "|" & _
                                                     "PIVOT", _
                                                     "|", True, 0, sFoundSubstr_out)

  End Function 'ContainsSqlKeywords


  ''' <summary>
  ''' Returns the candidate whose first occurrence lies furthest left in sString, or "" when none
  ''' occurs. For example, in "a=b;c" with ";" and "=", "=" at position 2 beats ";" at position 4.
  ''' On a tie the earlier argument wins, because the comparison is a strict less-than.
  ''' </summary>
  Function GetNearestSubstr(ByVal sString As String, _
                            ParamArray a_sSubstrs() As String) As String
    On Error Resume Next
    '  30-11-2011 13:11

    Dim i As Integer
    Dim iNearestNumber As Integer: iNearestNumber = -1
    Dim iPos As Integer
    ' A value of 0 means no match has been recorded yet. InStr positions start at 1, so 0 never
    ' clashes with a real match.
    Dim iPosMin As Integer
    Dim sSubstr As String

    GetNearestSubstr = ""

    For i = 0 To UBound(a_sSubstrs)
      sSubstr = a_sSubstrs(i)
      ' Empty candidates are skipped, so unused optional arguments passed as "" can never win.
      If sSubstr = "" Then Continue For
      iPos = InStr(sString, sSubstr) ' "#The procedure || was not found in"
      If iPos > 0 And (iPos < iPosMin Or iPosMin = 0) Then
        iPosMin = iPos
        iNearestNumber = i
      End If
    Next i

    If iNearestNumber > -1 Then
      GetNearestSubstr = a_sSubstrs(iNearestNumber)
    End If

  End Function 'GetNearestSubstr


  ''' <summary>
  ''' Returns the text after whichever of up to three delimiters occurs first, optionally with that
  ''' delimiter prefixed. The delimiter found is reported through sFoundSubstr_out.
  ''' </summary>
  Function AfterNearestSubstr(ByVal sString As String, _
                              ByVal sSubstr1 As String, _
                              Optional ByVal sSubstr2 As String = "", _
                              Optional ByVal sSubstr3 As String = "", _
                              Optional ByVal bWithSubstr As Boolean = False, _
                              Optional ByRef sFoundSubstr_out As String = "") As String
    On Error Resume Next
    '  30-11-2011 12:47

    sFoundSubstr_out = ""

    AfterNearestSubstr = ""

    ' Empty sSubstr2 and sSubstr3 are ignored by GetNearestSubstr, so one delimiter alone works.
    sFoundSubstr_out = GetNearestSubstr(sString, _
                                        sSubstr1, sSubstr2, sSubstr3)

    ' For strings, > "" holds for any non-empty value, so this simply tests whether a delimiter
    ' was found.
    If sFoundSubstr_out > "" Then
      AfterNearestSubstr = AfterSubstr(sString, sFoundSubstr_out, True, 1, False, False, 1, 0)
      If bWithSubstr Then
        ' Puts the found delimiter back in front when bWithSubstr is set.
        AfterNearestSubstr = sFoundSubstr_out & AfterNearestSubstr
      End If
    End If

  End Function 'AfterNearestSubstr


  ''' <summary>
  ''' Left-hand side of an assignment-like "name=value" pair, as BeforeSubstr cuts it at "=".
  ''' Optional trimming follows.
  ''' </summary>
  Function BeforeEqual(ByVal sString As String, Optional ByVal bDoTrim As Boolean = False) As String
    ' Возвращает подстроку перед равно.
    ' 08-07-2011 13:29

    BeforeEqual = BeforeSubstr(sString, "=", False, 1, True, True, False, 0)

    If bDoTrim Then BeforeEqual = Trim(BeforeEqual)

  End Function 'BeforeEqual


  ''' <summary>
  ''' Right-hand side of a "name=value" pair, taken by AfterSubstr at "=". Optional trimming
  ''' follows.
  ''' </summary>
  Function AfterEqual(ByVal sString As String, Optional ByVal bDoTrim As Boolean = False) As String
    ' Возвращает подстроку после равно.
    ' 08-07-2011 13:28

    AfterEqual = AfterSubstr(sString, "=", False, 1, False, False, 1, 0)

    If bDoTrim Then AfterEqual = Trim(AfterEqual)

  End Function 'AfterEqual


  Function RemoveOuterQuotes(ByVal sExp As String) As String
    On Error Resume Next
    ' Если строка начинается и заканчивается кавычкой вида " (код 34),
    ' эти кавычки удаляет c начала и с конца строки.
    ' 09-01-2012 19:37

    Dim sQuote As String

    If Trim(sExp) = "" Then Return ""

    ' The text is trimmed first, so spaces outside the quotes do not stop the match, and the
    ' result comes back trimmed.
    RemoveOuterQuotes = Trim(sExp)

    sQuote = Left(RemoveOuterQuotes, 1)
    If sQuote = Right(RemoveOuterQuotes, 1) Then
      ' Only double quotes are removed; text wrapped in single quotes or any other matching pair
      ' of characters is returned just trimmed.
      Select Case sQuote
        Case Chr(34)
          RemoveOuterQuotes = Mid(RemoveOuterQuotes, 2)
          RemoveOuterQuotes = Left(RemoveOuterQuotes, Len(RemoveOuterQuotes) - 1)
      End Select

    End If

  End Function 'RemoveOuterQuotes


  Function OpenCloseParenthesisEqualOne(ByVal sExpression As String, _
                                        Optional ByVal iLeftParCount_out As Integer = 0, _
                                        Optional ByVal iRightParCount_out As Integer = 0, _
                                        Optional ByVal bShowMessage As Boolean = False) As Boolean
    On Error Resume Next
    ' 27-03-2013 18:31


    OpenCloseParenthesisEqualOne = _
      OpenCloseParenthesisEqual(sExpression, _
                                iLeftParCount_out, _
                                iRightParCount_out, _
                                bShowMessage, _
                                "", _
                                True)
    ' The counts here are raw counts with no masking, so a bracket inside a quoted literal makes
    ' the result False.
    iLeftParCount_out = SubstringCount(sExpression, "(", False, Nothing)
    iRightParCount_out = SubstringCount(sExpression, ")", False, Nothing)
    If OpenCloseParenthesisEqualOne Then
      If iLeftParCount_out = 1 And iRightParCount_out = 1 Then
        OpenCloseParenthesisEqualOne = True
      Else
        OpenCloseParenthesisEqualOne = False
      End If
    End If

  End Function 'OpenCloseParenthesisEqualOne


  ''' <summary>
  ''' True when "(" and ")" occur equally often, either in the raw text or, as a fallback, after
  ''' single-quoted literals are masked. The raw counts are returned through the ByRef outputs, and
  ''' a message box can warn when they differ.
  ''' </summary>
  Function OpenCloseParenthesisEqual(ByVal sExpression As String, _
                                     Optional ByRef iLeftParCount_out As Integer = 0, _
                                     Optional ByRef iRightParCount_out As Integer = 0, _
                                     Optional ByVal bShowMessage As Boolean = False, _
                                     Optional ByVal sMessageTitle As String = "", _
                                     Optional ByVal bDoReplaceContentInQuotes As Boolean = True) As Boolean
  On Error Resume Next
  ' Проверяет условие, что скобок в sExpression открывающих и закрывающих должно быть одинаковое количество.
  ' 07-09-2013 11:22

  Dim iLeftParCount As Integer
  Dim iRightParCount As Integer
  Dim sMessage As String

    ' The outputs are reset first, so they hold zeros if an error hits before they are assigned.
    iLeftParCount_out = 0
    iRightParCount_out = 0

    ' A default caption is supplied for the warning box when none is given.
    If sMessageTitle = "" Then sMessageTitle = "Aalysis"

    iLeftParCount = SubstringCount(sExpression, "(", False, Nothing)
    iRightParCount = SubstringCount(sExpression, ")", False, Nothing)

    If iLeftParCount = iRightParCount And _
       iRightParCount = 1 Then
      Debug.Assert(Not sExpression Like "*)*(*" Or Now.Day = 13) ' 07-09-2013 11:12
    End If

    OpenCloseParenthesisEqual = iLeftParCount = iRightParCount

    If OpenCloseParenthesisEqual Then
      Debug.Assert(True)
    Else
      ' Fallback for brackets inside literals. For example, "f(')')" has 1 "(" and 2 ")" raw, but
      ' masks to "f(   )", which is balanced, so the result becomes True.
      If bDoReplaceContentInQuotes Then
        Dim s As String
        s = ReplaceContentInQuotesWithChars(sExpression, True, "'", " ", False)
        If SubstringCount(s, "(", False, Nothing) = SubstringCount(s, ")", False, Nothing) Then
          OpenCloseParenthesisEqual = True
        End If
      End If
    End If

    ' The outputs carry the raw counts, not the counts taken after masking.
    iLeftParCount_out = iLeftParCount
    iRightParCount_out = iRightParCount

    If bShowMessage Then
      ' The warning compares raw counts, so it appears whenever they differ, including when the
      ' masking fallback made the result True.
      If iLeftParCount_out <> iRightParCount_out Then

        sMessage = "The number of opening and closing brackets should be the same." + vbCr
        sMessage = sMessage & "In this case, the opening brackets " & iLeftParCount_out & ", closing " & iRightParCount_out & "." + vbCr
        sMessage = sMessage & "Check your expression:" + vbCr + vbCr & _
                               sExpression
        MsgBox(sMessage, vbExclamation, sMessageTitle) ' 13-03-2013 22:59

      End If
    End If

  End Function 'OpenCloseParenthesisEqual


  Function StartsWithSqlKeyword(ByVal sString As String) As Boolean
    On Error Resume Next
    '  02-09-2012 21:12

    Dim sSql As String

    ' After MyTrim, one leading "(" is removed, so a parenthesised statement such as "(SELECT
    ' ...)" still counts as starting with a keyword.
    sSql = MyTrim(sString, "")

    sSql = RemoveStartSubstr(sSql, "(", True, False)

    ' The same ten keywords as ContainsSqlKeywords, here matched only at the start of the text.
    If StartsWithAnySubstrOfLine(sSql, _
                               "SELECT" & "|" & _
                               "INSERT" & "|" & _
                               "UPDATE" & "|" & _
                               "DELETE" & "|" & _
                               "CREATE" & "|" & _
                               "ALTER" & "|" & _
                               "DROP" & "|" & _
                               "TRUNCATE" & "|" & _
                               "TRANSFORM" & "|" & _
                               "PIVOT", _
                               "|", "", "") Then
      StartsWithSqlKeyword = True
    End If

  End Function 'StartsWithSqlKeyword


  ' Заодно проверяет, что слева и справа char-ы вообще имеется, а то вернет пусто.
  Function LeftAndRightCharEqualTo(ByVal sString As String, ByVal sEqualsTo As String) As Boolean
    ' 09-04-2012 20:48

    Dim sL As String
    Dim sR As String

    ' Empty text gives False at once, before Left and Right are taken.
    If sString = "" Then
      LeftAndRightCharEqualTo = False
      Exit Function
    End If

    sL = Left(sString, 1)
    sR = Right(sString, 1)

    ' Both ends must be the same character and equal sEqualsTo, so "'a'" with "'" gives True. A
    ' one-character string is compared against itself.
    If sL = sR Then
      If sL = sEqualsTo Then
        LeftAndRightCharEqualTo = True
      End If
    End If


  End Function 'LeftAndRightCharEqualTo


  ''' <summary>
  ''' Returns the position of the first entry in the delimited list, taken in list order rather than
  ''' by position in the text, that occurs in sString, or 0 if none does. The matched entry goes to
  ''' sFoundSubstr_out.
  ''' </summary>
  Function GetAnySubstrIn(ByVal sString As String, _
                          ByVal sFullLineOfSubstrs As String, _
                          Optional ByVal sDelim As String = "|", _
                          Optional ByVal bMatchCase As Boolean = False, _
                          Optional ByRef sFoundSubstr_out As String = "") As Integer
    On Error Resume Next
    ' 09-10-2008 10:16

    Dim a_sSubstrs() As String
    Dim i As Integer
    Dim lPos As Integer
    Dim sSubstr As String

    sFoundSubstr_out = ""

    a_sSubstrs = Split(sFullLineOfSubstrs, sDelim)

    For i = 0 To UBound(a_sSubstrs)
      sSubstr = a_sSubstrs(i)
      ' The compare mode follows bMatchCase. An empty entry, for example from a trailing
      ' delimiter, matches at position 1, since InStr returns the start position for an empty
      ' search string.
      lPos = InStr(1, sString, sSubstr, IIf(bMatchCase, vbBinaryCompare, vbTextCompare))
      If lPos > 0 Then
        GetAnySubstrIn = lPos
        sFoundSubstr_out = sSubstr
        Exit For
      End If
    Next i

    ' After Exit For, lPos holds the match. If the loop ran to the end, it holds the 0 from the
    ' last search.
    GetAnySubstrIn = lPos


  End Function 'GetAnySubstrIn


  ''' <summary>
  ''' Extracts the first quoted literal, with or without its quotes. For example, "x='ab'" gives
  ''' "'ab'", or "ab" when bWithQuotes is False.
  ''' </summary>
  Function GetContentInQuotes(ByVal sString As String, _
                              Optional ByVal sQuote As String = "'", _
                              Optional ByVal bWithQuotes As Boolean = True) As String

    Dim i2 As Integer
    Dim iQuote As Integer

    GetContentInQuotes = ""
    iQuote = InStr(1, sString, sQuote)
    If iQuote > 0 Then
      i2 = InStr(iQuote + 1, sString, sQuote)
      If i2 > 0 Then
        ' An empty pair such as "''" yields "", because at least one character must lie between
        ' the quotes.
        If i2 - iQuote > 1 Then
          If bWithQuotes Then
            GetContentInQuotes = Mid(sString, iQuote, i2 - iQuote + 1)
          Else
            GetContentInQuotes = Mid(sString, iQuote + 1, i2 - iQuote - 1)
          End If
        End If
      End If
    End If

  End Function 'GetContentInQuotes


  '##############################################################################
  Function ReplaceBookmarksInUrl(ByVal sUrl As String, _
                                 Optional ByRef dtA As DataTable = Nothing, _
                                 Optional ByVal bReplaceSpaceForPercent20 As Boolean = True) As String
    On Error Resume Next
    ' 30-05-2015 22:25 - bReplaceSpaceForPercent20.
    ' 27-03-2013 14:24

  Dim bIsUrlOrExpression As Boolean
  Dim iPos As Integer

    ' Whitespace-only input returns "". Otherwise the URL is trimmed before any further work.
    If Trim(sUrl) = "" Then Return ""

    ReplaceBookmarksInUrl = Trim(sUrl)

    ' Everything up to and including "Url:=" is dropped; iPos + 5 skips those five characters.
    If Contains(ReplaceBookmarksInUrl, "Url:=", False, iPos) Then ReplaceBookmarksInUrl = Mid(ReplaceBookmarksInUrl, iPos + 5)

    ' The hyphen, colon and slash are removed only from the copy used for the expression test. The
    ' returned URL keeps them.
    Dim sVal As String: sVal = RemoveSubstrs(ReplaceBookmarksInUrl, True, "-", ":", "/")

    ' Any one of three tests marks the text for replacement: it is an expression, it holds
    ' bookmarks in angle brackets, or it contains square brackets. If none holds, the trimmed URL
    ' is returned untouched.
    If MSql.IsExpression(sVal, False, "", "", "") Then
      bIsUrlOrExpression = True
    Else
      If MSql.ContainsBookmarksInAngles(ReplaceBookmarksInUrl, "<", ">", False, True) Then
        bIsUrlOrExpression = True
      Else
        If ContainsBrackets(ReplaceBookmarksInUrl, "[", "]") Then
          bIsUrlOrExpression = True
        End If
      End If
    End If

    ' Применительно к Access выражения.
    If bIsUrlOrExpression Then
      ' Bookmarks are filled from dtA through MDatasets.ReplaceSomethingInAngles, and spaces
      ' become %20 only after that step.
      ReplaceBookmarksInUrl = MDatasets.ReplaceSomethingInAngles(ReplaceBookmarksInUrl, dtA, "NULL", "", "0")

      If bReplaceSpaceForPercent20 Then
        If Contains(ReplaceBookmarksInUrl, " ", False, 0) Then
          ReplaceBookmarksInUrl = Replace(ReplaceBookmarksInUrl, " ", "%20")
        End If
      End If

    End If


  End Function 'ReplaceBookmarksInUrl


  ''' <summary>
  ''' Converts square-bracket bookmarks to angle brackets, for example "[Id]=5" becomes
  ''' "&lt;Id&gt;=5". Text that already holds angle-bracket bookmarks is returned unchanged, so the
  ''' two forms are never mixed.
  ''' </summary>
  Function ReplaceBracketsForAngles(ByVal sSqlOrExp As String) As String
    On Error Resume Next
    ' 27-03-2013 13:58

    Dim bExpression As Boolean

    If Trim(sSqlOrExp) = "" Then Return ""

    ReplaceBracketsForAngles = sSqlOrExp

    bExpression = MSql.ContainsBookmarksInAngles(ReplaceBracketsForAngles, "<", ">", False, True)
    If bExpression Then
      ' Ничего не делаем.
      Debug.Assert(True)
    Else
      ReplaceBracketsForAngles = Replace(ReplaceBracketsForAngles, "[", "<")
      ReplaceBracketsForAngles = Replace(ReplaceBracketsForAngles, "]", ">")
    End If

    Debug.Assert(Not ContainsAny(sSqlOrExp, False, _
                                 "[A-", _
                                 "[А-"))

  End Function 'ReplaceBracketsForAngles


  ''' <summary>
  ''' Maps each digit to a fixed letter, and every other character passes through as it is. For
  ''' example, "2017" becomes "ZOIJ", and GetNumberByLetters reverses the mapping.
  ''' </summary>
  Function GetNumberInLetters(ByVal sNumber As String) As String
    On Error Resume Next
    '  11-10-2011 19:28

    Dim i As Integer
    Dim s As String

    If Trim(sNumber) = "" Then Return ""

    GetNumberInLetters = ""

    For i = 1 To Len(sNumber)
      s = Mid(sNumber, i, 1)
      If s = "0" Then
        s = "O"
      ElseIf s = "1" Then
        s = "I"
      ElseIf s = "2" Then
        s = "Z"
      ElseIf s = "3" Then
        s = "E"
      ElseIf s = "4" Then
        s = "F"
      ElseIf s = "5" Then
        s = "S"
      ElseIf s = "6" Then
        s = "G"
      ElseIf s = "7" Then
        s = "J"
      ElseIf s = "8" Then
        s = "B"
      ElseIf s = "9" Then
        s = "D"
      End If
      GetNumberInLetters = GetNumberInLetters & s
    Next i

  End Function 'GetNumberInLetters


  ''' <summary>
  ''' Inverse of GetNumberInLetters: "ZOIJ" gives "2017". Any of the ten letters in the input is
  ''' turned into a digit, even if it was not produced by the encoder. Other characters pass through
  ''' as they are.
  ''' </summary>
  Function GetNumberByLetters(ByVal sLetters As String) As String
    On Error Resume Next
    '  11-10-2011 19:28

    Dim i As Integer
    Dim s As String

    If Trim(sLetters) = "" Then Return ""

    GetNumberByLetters = ""

    For i = 1 To Len(sLetters)
      s = Mid(sLetters, i, 1)
      If s = "O" Then
        s = "0"
      ElseIf s = "I" Then
        s = "1"
      ElseIf s = "Z" Then
        s = "2"
      ElseIf s = "E" Then
        s = "3"
      ElseIf s = "F" Then
        s = "4"
      ElseIf s = "S" Then
        s = "5"
      ElseIf s = "G" Then
        s = "6"
      ElseIf s = "J" Then
        s = "7"
      ElseIf s = "B" Then
        s = "8"
      ElseIf s = "D" Then
        s = "9"
      End If
      GetNumberByLetters = GetNumberByLetters & s
    Next i

  End Function 'GetNumberByLetters


  Function BeforeSpace(ByVal sString As String) As String
    ' Оставляет только то, что перед пробелом.
    '  23-07-2011 09:21

  Dim iPos As Integer

    BeforeSpace = sString

    ' The cut is at the first space; text with no space comes back whole.
    iPos = InStr(BeforeSpace, " ")
    If iPos > 0 Then BeforeSpace = Left(BeforeSpace, iPos - 1)


  End Function 'BeforeSpace


  Function BeforeTilde(ByVal sString As String, _
                       Optional ByVal iTime As Integer = 1) As String
    ' Оставляет только то, что перед ~.
    '  23-09-2010 18:07

  Dim iPos As Integer

    BeforeTilde = sString

    ' MyInStr gives the position of the iTime-th "~". For example, "a~b~c" with iTime 2 gives
    ' "a~b".
    iPos = MyInStr(1, BeforeTilde, "~", False, iTime)
    If iPos > 0 Then BeforeTilde = Left(BeforeTilde, iPos - 1)


  End Function 'BeforeTilde


  Function BeforeBeam(ByVal sString As String, _
                      Optional ByVal iTime As Integer = 1) As String
    ' Оставляет только то, что перед |.
    '  23-09-2010 18:07

  Dim iPos As Integer

    BeforeBeam = sString

    ' For example, "a|b|c" with iTime 2 cuts at position 4 and gives "a|b".
    iPos = MyInStr(1, BeforeBeam, "|", False, iTime)
    If iPos > 0 Then BeforeBeam = Left(BeforeBeam, iPos - 1)


  End Function 'BeforeBeam


  Function AfterBeam(ByVal sString As String, _
                     Optional ByVal iTime As Integer = 1) As String
    ' Оставляет только то, что после |.
    '  23-09-2010 18:07

    Dim iPos As Integer

    AfterBeam = sString

    iPos = MyInStr(1, AfterBeam, "|", False, iTime)
    ' Everything after the iTime-th "|" is kept, so "a|b|c" with iTime 2 gives "c". If no "|" is
    ' found, the text comes back whole.
    If iPos > 0 Then AfterBeam = Mid(AfterBeam, iPos + 1)


  End Function 'AfterBeam


  Function BeforeUnderscore(ByVal sString As String, _
                            Optional ByVal iTime As Integer = 1) As String
    ' Оставляет только то, что перед _.
    '  23-09-2010 18:07

  Dim iPos As Integer

    BeforeUnderscore = sString

    ' Same cut as BeforeTilde, here at the iTime-th underscore.
    iPos = MyInStr(1, BeforeUnderscore, "_", False, iTime)
    If iPos > 0 Then BeforeUnderscore = Left(BeforeUnderscore, iPos - 1)


  End Function 'BeforeUnderscore


  ''' <summary>
  ''' Finds the iTime-th occurrence of sSubstr, case-insensitive unless bMatchCase is set. For
  ''' example, "a|b|c" with "|" and iTime 2 gives 4.
  ''' </summary>
  Function MyInStr(ByVal lStart As Integer, _
                   ByVal sString As String, _
                   ByVal sSubstr As String, _
                   Optional ByVal bMatchCase As Boolean = False, _
                   Optional ByVal iTime As Integer = 1) As String
    ' Находит совпадения указанной подстроки.
    '   23-09-2010 18:06

  Dim iPos As Integer
  Dim i As Integer

    On Error Resume Next

    ' Each pass searches one character past the previous match. The loop stops on the pass whose
    ' number equals iTime, with at most 99 passes.
    For i = 1 To 99
      If i > 1 Then lStart = iPos + 1
      iPos = InStr(lStart, sString, sSubstr, IIf(bMatchCase, vbBinaryCompare, vbTextCompare))
      If i = iTime Then Exit For
    Next i

    ' The position is returned converted to a string. Callers compare it with 0 through implicit
    ' conversion.
    MyInStr = iPos

  End Function 'MyInStr

End Module 'MStrings
