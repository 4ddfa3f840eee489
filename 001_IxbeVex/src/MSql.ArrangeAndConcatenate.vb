Partial Public Module MSql

  Private a As String

  Public Function TranslateOperator(sOp As String) As String

    Select Case UCase(Trim(sOp))
      ' The contains, starts-with and ends-with forms all map to the same LIKE, so the wildcard
      ' placement has to be carried by the value.
      Case "СОДЕРЖИТ"
        TranslateOperator = " LIKE "
      Case "НЕ СОДЕРЖИТ"
        TranslateOperator = " NOT LIKE "
      Case "НАЧИНАЕТСЯ С"
        TranslateOperator = " LIKE "
      Case "НЕ НАЧИНАЕТСЯ С"
        TranslateOperator = " NOT LIKE "
      Case "КОНЧАЕТСЯ НА"
        TranslateOperator = " LIKE "
      Case "НЕ КОНЧАЕТСЯ НА"
        TranslateOperator = " NOT LIKE "
      ' Standard operators are padded as given, untrimmed and in their original case.
      Case "=", "<>", ">", "<", ">=", "<=", "LIKE", "NOT LIKE"
        TranslateOperator = " " & sOp & " "
      ' Unknown operators come back unchanged, without padding.
      Case Else
        TranslateOperator = sOp
    End Select

  End Function

  Public Function TranslateGroupOperation(sGroupOperation As String) As String

    Dim sRes As String

    ' Names not in the list are returned exactly as passed, spacing included.
    sRes = sGroupOperation
    Select Case UCase(Trim(sRes))

      Case "SUM"
        sRes = "Сумма"

      Case "AVG"
        sRes = "Среднее арифметическое"

      Case "MIN"
        sRes = "Минимальное значение"

      Case "MAX"
        sRes = "Максимальное значение"

      Case "COUNT"
        sRes = "Общее количество"

    End Select

    TranslateGroupOperation = sRes

  End Function

  Public Function CleanSql(sSql As String) As String

    Dim sRes As String, sTrimmed As String

    sRes = sSql

    sTrimmed = Trim(MStrings.ReplaceCRs(sSql, " ", True))
    ' Trailing semicolons are removed so the text can be embedded or extended.
    sRes = MStrings.MyTrim(MStrings.RemoveEndSubstrs(sTrimmed, True, ";"), "")

    ' Example: "SELECT* FROM t" becomes "SELECT * FROM t". Mid from 9 keeps everything after the
    ' first 8 characters.
    If Left(sRes, 8) = "SELECT* " Then sRes = "SELECT * " & Mid(sRes, 9)

    CleanSql = sRes

  End Function

  Public Function ArrangeSql( _
                        sSql As String, _
                        Optional bDoPrepareForLike As Boolean = False, _
                        Optional bDoReplaceCRs As Boolean = True, _
                        Optional bDoArrangeQuotes As Boolean = True, _
                        Optional sDbms As String = "", _
                        Optional sCalledFrom As String = "", _
                        Optional ByRef sFirstWord_out As String = "") As String

    ArrangeSql = CleanSql(sSql)

  End Function

  Public Function IsReplicaField(sFieldName As String) As Boolean

    ' In Like, "_" is literal, so these are prefixes "s_" and "Gen_".
    IsReplicaField = _
        sFieldName Like "s_*" Or _
        sFieldName Like "Gen_*"

  End Function ' IsReplicaField

  '**************************************************************
  ' Abstract: extracts from Sql all tables used in sFromExp clause;
  '           both parameters have the same format: "FROM DictObjAttribs LEFT JOIN..."
  ' In:       sSql - all query text (used if sFromExp is not set);
  '             for example: "SELECT Objects.strObjId FROM Objects JOIN ObjDictAttribs ON..."
  '           sFromExp - a substring starting from FROM clause at the query;
  '             for example, above for the query: "FROM Objects JOIN"
  '           sDelim - delimiter between table names (semicolon is default);
  '           bRemoveTableAliases - whether to strip aliases that follow tables names
  '           bUniqueSet - clean repetitive DbTables
  ' Out:      sFirstFromClauseTable_out - name of first table in the clause
  '**************************************************************
  Public Function GetFromClauseTables( _
      Optional sSql As String = "", _
      Optional sFromExp As String = "", _
      Optional sDelim As String = ";", _
      Optional bRemoveTableAliases As Boolean = True, _
      Optional bUniqueSet As Boolean = False, _
      Optional ByRef sFirstFromClauseTable_out As String = "") As String

    ' Errors in any step are skipped and execution goes on with whatever values were already set.
    On Error Resume Next

    Dim i As Integer, lFromClauseStart As Integer, asUnionParts() As String
    Dim sDbTable As String, sSelectPart As String, sRes As String
    Dim sFromExpPrepared As String, sFromExpCaption As String

    sFirstFromClauseTable_out = ""

    If (Trim(sSql) = "") And (Trim(sFromExp) = "") Then
      GetFromClauseTables = ""
      Exit Function
    End If

    ' Text without a leading "SELECT " (case-insensitive, no leading spaces) is handed to
    ' GetFromClauseTable instead.
    If (sSql > "") And Not (UCase(sSql) Like "SELECT *") Then

      GetFromClauseTables = GetFromClauseTable(sSql, True)
      Exit Function
    End If

    sSelectPart = "" : sRes = ""
    
    If sFromExp = "" Then
      lFromClauseStart = GetFromClauseIn(sSql)
      If lFromClauseStart > 0 Then
        sFromExp = Mid(sSql, lFromClauseStart)
      Else
        Debug.Assert(True)
      End If
    End If
    
    sFromExpCaption = Trim(sFromExp)
    sFromExpPrepared = Trim(MStrings.RemoveStartSubstr(sFromExpCaption, "FROM ", False, False))

    ' Shortcut - try subsql
    If MStrings.StartsWithAny(LCase(sFromExpPrepared), "(select ", "[select ") Then

      ' The opening "(" or "[" is dropped so the recursive call sees text that starts with
      ' "select".
      sFromExpPrepared = Mid(sFromExpPrepared, 2)
      sRes = GetFromClauseTables(sFromExpPrepared, "", sDelim, True, False, "")
    End If

    If MStrings.ContainsWholeWord(sSql, "UNION", False, "[!A-zА-я0-9_]", 0, "", "") Then

      ' Second priority: analyse UNION subqueries
      sSql = MWords.ReplaceWholeWord(sSql, "UNION", "UNION", False, False, 50, "[!A-zА-я0-9_]")
      ' Split compares case-sensitively by default, so every whole-word UNION has to be in upper
      ' case before this line.
      asUnionParts = Split(sSql, "UNION")
      Debug.Assert(UBound(asUnionParts) > 0)
      For i = 0 To UBound(asUnionParts)
        sFromExpCaption = MStrings.MyTrim(asUnionParts(i), "")
        ' Parts after "UNION ALL" start with "ALL ", which is stripped so the SELECT test below
        ' can match.
        sFromExpPrepared = Trim(MStrings.RemoveStartSubstr(sFromExpCaption, "ALL ", False, False))
        If MStrings.StartsWith(sFromExpPrepared, "SELECT", False) Then
          
          sDbTable = GetFromClauseTables(sFromExpPrepared, "", sDelim, bRemoveTableAliases, False, "")
          
          If Not MStrings.ContainsWholeWord(sRes, sDbTable, False, "[!A-zА-я0-9_]", 0, "", "") Then
          
            sRes = IIf(sRes > "", sRes & sDelim, "") & sDbTable
          End If
          
        End If
      Next
      ' The UNION branch returns here, so bUniqueSet is not applied and sFirstFromClauseTable_out
      ' stays empty.
      GetFromClauseTables = sRes

      Exit Function '//////////////////////////////////////////////////////////////
    End If

    
    If sFromExp > "" Then
      
      sFromExpPrepared = MStrings.RemoveAllStartSubstrs(Trim(sFromExp), False, "FROM ", "dbo.")
      sFromExpPrepared = MStrings.RemoveAllBrackets(sFromExpPrepared)

      ' A FROM text with no spaces is one table name and is returned as is.
      If Not MStrings.ContainsSpaces(sFromExpPrepared) And sFromExpPrepared > "" Then

        GetFromClauseTables = sFromExpPrepared

        Exit Function '//////////////////////////////////////////////////////////////
      End If
      
    ElseIf sSql > "" Then
    
      ParseSql(sSql, sSelectPart, _
        sFromExpPrepared, "", "", "", "", "", 0, True)
      Debug.Assert(Not MStrings.ContainsBrackets(sFromExpPrepared, "[", "]"))

      sFromExpPrepared = MStrings.RemoveAllBrackets(sFromExpPrepared)
    End If
    sFromExpPrepared = MStrings.RemoveAllParentheses(sFromExpPrepared)
    ' Replace is case-sensitive, so only upper-case " AS " is removed, letting the alias follow
    ' the table name directly.
    sFromExpPrepared = Replace(sFromExpPrepared, " AS ", " ")

    If sFromExpPrepared = "" Then

      If Not MStrings.ContainsWholeWord(sSql, "JOIN", False, "[!A-zА-я0-9_]", 0, "", "") Then

        GetFromClauseTables = MStrings.GetStartingTableInExp(sFromExpPrepared)
        sFirstFromClauseTable_out = GetFromClauseTables

        Exit Function '//////////////////////////////////////////////////////////////
      End If
    End If
    
    ' The " JOIN " prefix makes the first pass land on the first table. Example: "A x LEFT JOIN B
    ' ON ..." yields "A x LEFT JOIN B ON ...", then "B ON ...", then "", which ends the loop. At
    ' most 100 tables are read.
    sFromExpPrepared = " JOIN " & sFromExpPrepared
    For i = 0 To 99
      sFromExpPrepared = Trim(MStrings.AfterSubstr(sFromExpPrepared, " JOIN ", False, 1, False, False, 1, 0))
      If sFromExpPrepared > "" Then

        sDbTable = MWords.GetStartingDbTableInExp(sFromExpPrepared, False)

        ' The word after the table counts as an alias only when it is exactly one character
        ' matching [a-z]. Only such aliases are kept when bRemoveTableAliases is False.
        If MStrings.AfterAndBeforeSubstr(sFromExpPrepared, sDbTable & " ", " ", True, False, False, True, 1, "") Like "[a-z]" Then
          
          If Not bRemoveTableAliases Then
            sDbTable = sDbTable & " " & MStrings.AfterAndBeforeSubstr(sFromExpPrepared, sDbTable & " ", " ", _
              True, False, False, True, 1, "")
          End If

        End If

        ' Bracketed or inline subqueries are not table names and are not listed.
        If MStrings.LikesAny(sDbTable, False, "[[]select*[]]", "SELECT") Then

          Debug.Assert(True)

        Else
          If Not MStrings.ContainsWholeWord(sRes, sDbTable, False, "[!A-zА-я0-9_]", 0, "", "") Then
          
            sRes = IIf(sRes > "", sRes & sDelim, "") & sDbTable
          End If
        End If
        
      Else

        Exit For '///////////////////////////////////////////////////////////////////
      End If
    Next

    If bUniqueSet Then sRes = MArraysAndCollections.GetUniqueItems(sRes, ";")

    sFirstFromClauseTable_out = MStrings.BeforeSubstr(sRes, sDelim, False, 1, True, True, False, 0)
    If UCase(Trim(sRes)) = "FROM" Then sRes = ""
    GetFromClauseTables = sRes

  End Function

  ' Template function to parse conditions in filter user controls
  Public Sub FillFilterParams(sFilterLine As String, _
      Optional ByRef sTurnOn_out As String = "", _
      Optional ByRef sConj_out As String = "", _
      Optional ByRef sLeftBracket_out As String = "", _
      Optional ByRef sFieldCaption_out As String = "", _
      Optional ByRef sOp_out As String = "", _
      Optional ByRef sValue_out As String = "", _
      Optional ByRef sRightBracket_out As String = "")

    Dim asParts() As String

    sTurnOn_out = "" : sConj_out = "" : sLeftBracket_out = ""
    sFieldCaption_out = "" : sOp_out = "" : sValue_out = ""
    sRightBracket_out = ""

    Const kFIELD_SEP = "|"

    ' The line must split into exactly 3, 5 or 7 fields. Any other count, such as a value that
    ' itself contains "|", leaves every output empty.
    asParts = Split(sFilterLine, kFIELD_SEP)

    Select Case UBound(asParts)

      ' Old three-field form: caption|operator|value. It is always on and joined with AND.
      Case 2
        ' pre-1.0.0.47:
        ' Line is a string: sFieldCaption
        ' sTurnOn flage may be missed
        ' sConj is not returned (means AND)
        sTurnOn_out = "1"

        sConj_out = "AND"
        sFieldCaption_out = asParts(0)
        sOp_out = asParts(1)
        If sOp_out = "" Then sOp_out = "="
        sValue_out = asParts(2)

      Case 4
        ' after 1.0.0.47:
        ' Line includes conjunction and turned on flag
        ' sLeftBracket may be empty
        sTurnOn_out = asParts(0)
        If sTurnOn_out = "" Then sTurnOn_out = "1"
        ' Special logic for embedded logic in Filter records: treat "" as "AND"
        sConj_out = MLocalization.TranslateConjInEng(IIf(asParts(1) = "", "AND", asParts(1)))
        sFieldCaption_out = asParts(2)
        sOp_out = asParts(3)
        If sOp_out = "" Then sOp_out = "="
        sValue_out = asParts(4)

      ' Seven-field form: on|conj|(|caption|operator|value|).
      Case 6
        sTurnOn_out = asParts(0)
        If sTurnOn_out = "" Then sTurnOn_out = "1"
        ' Special logic for embedded logic in Filter records: treat "" as "AND"
        sConj_out = MLocalization.TranslateConjInEng(IIf(asParts(1) = "", "AND", asParts(1)))
        sLeftBracket_out = asParts(2)
        sFieldCaption_out = asParts(3)
        sOp_out = asParts(4)
        If sOp_out = "" Then sOp_out = "="
        sValue_out = asParts(5)
        sRightBracket_out = asParts(6)

    End Select

  End Sub

  ' Returns concatenation of two sql expressions
  Public Function ConcatenateTwoExp( _
      ByVal sExp1 As String, _
      ByVal sExp2 As String, _
      Optional ByVal sJoiner As String = " AND ") As String

    On Error Resume Next

    ' Both sides are trimmed but the joiner is not. Example: "a " and " b" give "a AND b".
    If Trim(sExp1) > "" And Trim(sExp2) > "" Then

      ConcatenateTwoExp = Trim(sExp1) & sJoiner & Trim(sExp2)

    ElseIf Trim(sExp1) > "" And Trim(sExp2) = "" Then

      ConcatenateTwoExp = Trim(sExp1)

    ElseIf Trim(sExp1) = "" And Trim(sExp2) > "" Then

      ConcatenateTwoExp = Trim(sExp2)

    ElseIf Trim(sExp1) = "" And Trim(sExp2) = "" Then

      ConcatenateTwoExp = ""

    Else

      ConcatenateTwoExp = Trim(sExp1)

    End If
  End Function

  ' Returns concutenation of sql expressions array; if any contains OR operator,
  ' then it's considered as ready to add and no parentheses are added
  Public Function ConcatenateExpressions( _
      ByVal sExp1 As String, _
      ByVal sExp2 As String, _
      Optional ByVal sExp3 As String = "", _
      Optional ByVal sExp4 As String = "", _
      Optional ByVal sExp5 As String = "", _
      Optional ByVal sJoiner As String = " AND ", _
      Optional ByVal bParenthesisIfContainsOR As Boolean = True) As String

    Dim sRes As String

    sRes = ""
    If sExp1 > "" Then
      ' An expression with " OR " outside parentheses is wrapped so the joiner cannot bind into
      ' it; one already in a pair of parentheses is left alone. Example: "a=1 OR b IN (1,2)" and
      ' "c=3" give "(a=1 OR b IN (1,2)) AND c=3".
      If MStrings.Contains(ReplaceContentInParenthesesWithSpaces(sExp1, False, "~"), " OR ", False, 0) And bParenthesisIfContainsOR Then
        sRes = "(" & Trim(sExp1) & ")"
      Else
        sRes = sExp1
      End If
    End If

    If sExp2 > "" Then
      If MStrings.Contains(ReplaceContentInParenthesesWithSpaces(sExp2, False, "~"), " OR ", False, 0) And bParenthesisIfContainsOR Then
        sRes = ConcatenateTwoExp(sRes, "(" & Trim(sExp2) & ")", sJoiner)
      Else
        sRes = ConcatenateTwoExp(sRes, sExp2, sJoiner)
      End If
    End If

    If sExp3 > "" Then
      If MStrings.Contains(ReplaceContentInParenthesesWithSpaces(sExp3, False, "~"), " OR ", False, 0) And bParenthesisIfContainsOR Then
        sRes = ConcatenateTwoExp(sRes, "(" & Trim(sExp3) & ")", sJoiner)
      Else
        sRes = ConcatenateTwoExp(sRes, sExp3, sJoiner)
      End If
    End If

    If sExp4 > "" Then
      If MStrings.Contains(ReplaceContentInParenthesesWithSpaces(sExp4, False, "~"), " OR ", False, 0) And bParenthesisIfContainsOR Then
        sRes = ConcatenateTwoExp(sRes, "(" & Trim(sExp4) & ")", sJoiner)
      Else
        sRes = ConcatenateTwoExp(sRes, sExp4, sJoiner)
      End If
    End If

    If sExp5 > "" Then
      If MStrings.Contains(ReplaceContentInParenthesesWithSpaces(sExp5, False, "~"), " OR ", False, 0) And bParenthesisIfContainsOR Then
        sRes = ConcatenateTwoExp(sRes, "(" & Trim(sExp5) & ")", sJoiner)
      Else
        sRes = ConcatenateTwoExp(sRes, sExp5, sJoiner)
      End If
    End If

    ConcatenateExpressions = sRes

  End Function

  Public Function AddExpToWhere(sSql As String, sWhere As String) As String

    Dim bAlreadyInWhere As Boolean
    Dim sSqlCleared As String, sFromToGroupByPart As String
    Dim sBeforeFromToOrderBy As String, sSqlClearedNoSubqueries As String, sOldWhere As String
    Dim lPos As Integer

    ' Empty SQL gives an empty result rather than a bare WHERE.
    If sSql = "" Then

      AddExpToWhere = ""
      Exit Function

    End If

    ' A condition given without the keyword gets " WHERE " prepended, so both forms are accepted.
    If Not MStrings.StartsWith(Trim(sWhere), "WHERE ", False) Then
      sWhere = " WHERE " & Trim(sWhere)
    End If

    sSqlCleared = CleanSql(sSql)
    ' Subqueries are removed before searching, so a FROM or WHERE inside parentheses is not taken
    ' for the outer one.
    sSqlClearedNoSubqueries = RemoveSubqueriesInParentheses(sSqlCleared, False)
    
    sFromToGroupByPart = MStrings.AfterSubstrRev(sSqlClearedNoSubqueries, " FROM ", False, False, True, -1, 0)
    sBeforeFromToOrderBy = MStrings.BeforeSubstrRev(sSqlCleared, sFromToGroupByPart, False, False)
    lPos = FindOuterSubstr(sSqlCleared, " FROM ", True)
    If lPos > 0 Then
      sBeforeFromToOrderBy = Left(sSqlCleared, lPos + Len(" FROM ") - 1)
      sFromToGroupByPart = Mid(sSqlCleared, lPos + Len(" FROM "))
    End If
    
    bAlreadyInWhere = MStrings.Contains(sSqlClearedNoSubqueries, " WHERE ", False, 0)
    If bAlreadyInWhere Then
    
      ' If the same WHERE text is already present, the query comes back unchanged, so repeated
      ' calls do not stack the condition.
      If Not MStrings.Contains(sFromToGroupByPart, sWhere, False, 0) Then

        ' The new condition goes first. Example: "... FROM t WHERE a=1" plus "b=2" gives "... FROM
        ' t WHERE b=2 AND a=1". An existing condition with OR is put in parentheses first.
        sOldWhere = GetWhereClauseBySql(sFromToGroupByPart)
        sFromToGroupByPart = Replace(sFromToGroupByPart, sOldWhere, ConcatenateExpressions(sOldWhere, ""), 1, 1)
        lPos = FindOuterSubstr(sFromToGroupByPart, " WHERE ", False)
        If lPos > 0 Then sFromToGroupByPart = Left(sFromToGroupByPart, lPos - 1) & " " & Trim(sWhere) & " AND " & Mid(sFromToGroupByPart, lPos + Len(" WHERE "))
      End If
      
    Else
      
      ' A new WHERE must come before GROUP BY, and before ORDER BY when there is no GROUP BY.
      ' Otherwise it is appended at the end.
      lPos = FindOuterSubstr(sFromToGroupByPart, " GROUP BY ", False)
      If lPos = 0 Then lPos = FindOuterSubstr(sFromToGroupByPart, " ORDER BY ", False)
      If lPos > 0 Then
      
        sFromToGroupByPart = Left(sFromToGroupByPart, lPos - 1) & " " & Trim(sWhere) & Mid(sFromToGroupByPart, lPos)
        
      Else
        ' Default: parts are concatenated, sWhere at end
        sFromToGroupByPart = sFromToGroupByPart & " " & Trim(sWhere)
      End If

    End If
    
    sSqlCleared = sBeforeFromToOrderBy & sFromToGroupByPart

    AddExpToWhere = sSqlCleared

  End Function

  ' Returns the position of sSub in sText outside any parentheses, ignoring case; the last such
  ' position when bLast is True, else the first; 0 when there is none.
  Private Function FindOuterSubstr(sText As String, sSub As String, bLast As Boolean) As Integer

    ' Parenthesised groups are blanked with "~" of the same length, so positions match sText and
    ' a group never stands in for a space of sSub.
    Dim sOuter As String = ReplaceContentInParenthesesWithSpaces(sText, False, "~")

    If bLast Then
      FindOuterSubstr = InStrRev(sOuter, sSub, , vbTextCompare)
    Else
      FindOuterSubstr = InStr(1, sOuter, sSub, vbTextCompare)
    End If

  End Function

  ' Searches for initial space before sString to lEndIn that is not belong
  ' to a sub-expression in parentheses; currently used to restart LookupSubsql
  ' through research of starting field name - restart is needed when the item was
  ' already mentiond in outer part of sql as table or field
  Public Function GetStartFieldExpIn(sString As String, lEndIn As Integer) As Integer

    Dim i As Integer, iLevel As Integer
    Dim sCur As String
    Dim lRes As Integer

    ' Returns 1 when no separator is found at level 0.
    lRes = 1
    For i = lEndIn To 1 Step -1

      sCur = Mid(sString, i, 1)

      ' The "SELECT " pattern has no wildcard, so it matches only when the whole prefix is exactly
      ' "SELECT ". Example: "SELECT a, b" with lEndIn 11 stops at i = 10 and returns 11, the
      ' position of "b".
      If MStrings.LikesAny(Left(sString, i), False, "*, ", "SELECT ") And iLevel = 0 Then

        lRes = i + 1
        Exit For
      End If

      ' Scanning backwards, ")" opens a nested level and "(" closes it. Level 0 means outside any
      ' parentheses around lEndIn.
      If sCur = ")" Then
        iLevel = iLevel + 1

      ElseIf sCur = "(" Then
        iLevel = iLevel - 1

      End If

    Next

    GetStartFieldExpIn = lRes

  End Function

  Public Function IsDbTable(sString As String) As Boolean

    Dim bRes As Boolean
    Dim sBracketed As String

    ' Names must start with tbl or qdf and contain no space, dot or arithmetic sign. Example:
    ' "[tblOrders]" is True and "tblA.x" is False.
    sBracketed = MStrings.RemoveBrackets(sString, "[", "]")
    If MStrings.LikesAny(sBracketed, True, "tbl*", "qdf*") Then

      If Not MStrings.ContainsAny(sBracketed, True, " ", ".", " - ", "+", "*", "/") Then
        bRes = True
      End If
    End If

    IsDbTable = bRes
  End Function

End Module
