' Text-level helpers for SQL strings and filter expressions: they locate FROM and WHERE, extract
' or cut around the WHERE clause, list tbl- and qdf-prefixed table names, split comparisons into
' left part, operator and right part, and detect bookmarks written in angle or curly brackets.
' Positions are found on masked copies of the text, where parenthesised or angle-bracketed content
' is overwritten with filler of equal length, and then applied to the original string, so keywords
' and operators inside subqueries or bookmarks are ignored. GetWhereIn and BeforeWhereClause reuse
' GetWhereClauseFromSql for its position outputs, and ParseExpression, BeforeOperator and
' AfterOperator build on ContainsOperator. Most functions use On Error Resume Next, so a failing
' step is skipped and whatever result was assigned so far is returned.
Partial Public Module MSql

    ''' <summary>
    ''' Returns the WHERE condition of sSql and reports through the ByRef arguments where FROM and
    ''' WHERE start. Example: "SELECT a FROM t WHERE (x=1) AND y=2 ORDER BY a" gives lFromIn_out = 9
    ''' and lWhereIn_out = 16 (both at the space before the keyword) and returns "(x=1) AND y=2".
    ''' With no WHERE it returns an empty string and lWhereIn_out stays 0.
    ''' </summary>
    Public Function GetWhereClauseFromSql(sSql As String, Optional ByRef lFromIn_out As Integer = 0,
                          Optional ByRef lWhereIn_out As Integer = 0, Optional bWithWhereWord As Boolean = False) As String
        'aim: The editor gets a where clause to edit in grid. Ends always with one sign of the source Sql, without semicolon. Can contain Order by and Having
        'param: bWithWhereWord: only if not  Order By or Group by (not later validated, so put always from outer condition of user)
        Dim sWhereClause As String, sSearchedSql As String, sSurroundedSql As String

        On Error Resume Next
        ' The outputs are reset first, so a keyword that is not found is reported as 0.
        lFromIn_out = 0
        lWhereIn_out = 0

        ' Trailing semicolons are removed only from this local copy; the caller's string keeps
        ' them, and positions before the end are the same in both.
        sSql = RemoveEndSubstrs(sSql, True, ";")

        sWhereClause = sSql
        sSearchedSql = sSql
        ' Masking blanks out every parenthesised part, so a FROM or WHERE inside a subquery or
        ' function call is not found, while positions still match sSql.
        sSurroundedSql = ReplaceContentInParenthesesWithChars(sSearchedSql, True, " ")
        'the following are implicitely assured by ReplaceContentInParenthesis
        Debug.Assert(Len(sSurroundedSql) = Len(sSql))

        ' FROM is taken from the right and WHERE from the left, both on the masked copy; the
        ' unpadded fallback catches a FROM with no space before it, such as at the start of the
        ' text.
        lFromIn_out = InStrRev(sSurroundedSql, " FROM ", , vbTextCompare)
        If lFromIn_out = 0 Then
            lFromIn_out = InStrRev(sSurroundedSql, "FROM ", , vbTextCompare)
        End If

        ' Three patterns are tried in turn: padded on both sides, then without the leading space
        ' (WHERE at the start of the text), then without the trailing space (WHERE followed by a
        ' line break or at the end).
        lWhereIn_out = InStr(1, sSurroundedSql, " WHERE ", vbTextCompare)
        If lWhereIn_out = 0 Then
            lWhereIn_out = InStr(1, sSurroundedSql, "WHERE ", vbTextCompare)
        End If
        If lWhereIn_out = 0 Then
            lWhereIn_out = InStr(1, sSurroundedSql, " WHERE", vbTextCompare)
        End If
        If lWhereIn_out > 0 Then
            ' The cut is made on the unmasked text at the masked position, so the parenthesised
            ' content reappears in the result.
            sWhereClause = MyTrim(Mid(sWhereClause, lWhereIn_out), "")
            sWhereClause = MyTrim(RemoveStartSubstr(sWhereClause, "WHERE", False, False), "")
            ' The condition ends at whichever of ORDER BY, GROUP BY or HAVING comes first.
            sWhereClause = BeforeNearestSubstr(sWhereClause, False, " ORDER BY ", " GROUP BY ", " HAVING ")
            If bWithWhereWord And sWhereClause > "" Then sWhereClause = " WHERE " & sWhereClause
        Else
            sWhereClause = ""
        End If

        ' When the whole statement was wrapped in parentheses, the clause keeps the outer closing
        ' one: "(SELECT a FROM t WHERE x=1)" yields "x=1)", which is unbalanced, so one trailing
        ' ")" is dropped to give "x=1". A balanced "(x=1)" is left as it is.
        If EndsWith(sWhereClause, ")", False) Then
            '1 expression in parenthesis
            If Not OpenCloseParenthesisEqual(sWhereClause, 0, 0, False, "", True) Then
                sWhereClause = RemoveEndSubstr(sWhereClause, ")", False, True)
            End If
        End If

        GetWhereClauseFromSql = sWhereClause
    End Function

    ''' <summary>
    ''' Returns sText with each top-level parenthesised group, parentheses included, overwritten by
    ''' sChar to the same length, so "a IN (SELECT b FROM c) AND d" becomes "a IN " plus 17 spaces
    ''' plus " AND d". When bExceptOuterParenthesis is set and the whole text is one parenthesised
    ''' group, that outer pair is kept and only its inside is masked.
    ''' </summary>
    Public Function ReplaceContentInParenthesesWithChars(ByVal sText As String,
                    Optional ByVal bExceptOuterParenthesis As Boolean = True,
                         Optional ByVal sChar As String = " ") As String
        'aim: Is used primary to find FROM and WHERE in a sql statement searchedSurrounded Sql (has the same positions as the source sql)
        Dim lStart As Integer, lEnd As Integer, bHasOuterParenthesis As Boolean
        Dim sContentExceptOuterParenthesis As String, sContent As String
        Dim sBeforeContent As String, sAfterContent As String, sSurroundWith As String
        Dim lFound As Integer
        On Error Resume Next
        If sText = "" Then ReplaceContentInParenthesesWithChars = "" : Exit Function
        sContentExceptOuterParenthesis = sText
        If IsInParenthesis(sContentExceptOuterParenthesis, "(", ")", False, False) And bExceptOuterParenthesis Then
            sContentExceptOuterParenthesis = RemoveParentheses(sContentExceptOuterParenthesis, "(", ")")
            bHasOuterParenthesis = True
        End If
        lEnd = 0
        Do
            ' The search resumes one character after the last opening parenthesis; when sChar is a
            ' space the group just masked holds no "(" any more, so nested groups are skipped and
            ' the next hit is the next top-level group.
            lStart = InStr(lStart + 1, sContentExceptOuterParenthesis, "(")
            If lStart > 0 Then
                lFound = 0
                sBeforeContent = "" : sContent = "" : sAfterContent = "" : sSurroundWith = ""
                lFound = GetClosingParenthesisIn(sContentExceptOuterParenthesis, lStart, "(", ")")
                ' An opening parenthesis without a match is left unchanged and the scan moves past
                ' it.
                If lFound > 0 Then
                    sBeforeContent = Left(sContentExceptOuterParenthesis, lStart - 1)
                    sContent = Mid(sContentExceptOuterParenthesis, lStart, lFound - lStart + 1)
                    sAfterContent = Mid$(sContentExceptOuterParenthesis, lFound + 1)
                    If sChar = " " Then 'because len(vbCrLf) = 2
                        sSurroundWith = Space(Len(sContent))
                    Else
                        sSurroundWith = RepeatSubstr(sChar, Len(sContent))
                    End If
                    sContentExceptOuterParenthesis = sBeforeContent & sSurroundWith & sAfterContent
                End If
            Else
                Exit Do
            End If
            ' lEnd only counts passes; the loop stops after 10000 of them even if opening
            ' parentheses remain.
            lEnd += 1
        Loop Until lEnd > 9999
        ' Putting the outer pair back lets the result line up with sText position by position, as
        ' GetWhereClauseFromSql asserts.
        If bHasOuterParenthesis Then
            sContentExceptOuterParenthesis = "(" & sContentExceptOuterParenthesis & ")"
        End If
        ReplaceContentInParenthesesWithChars = sContentExceptOuterParenthesis
        Debug.Assert(lEnd < 9999)
    End Function

    ''' <summary>
    ''' Lists, without repeats and joined by sDelim, the names starting with "tbl" and then those
    ''' starting with "qdf" that IsDbTable accepts. A prefix counts only at the start of the text or
    ''' after a character outside letters, digits and underscore, so "mytblX" is ignored, and the
    ''' name ends at the nearest space, dot or parenthesis. Example: "SELECT tblA.x FROM tblA INNER
    ''' JOIN qdfB ON tblA.id = qdfB.id" gives "tblA;qdfB", or "A;B" with bRemoveTblQdfPrefixes,
    ''' provided IsDbTable accepts both.
    ''' </summary>
    Public Function GetAllDbTablesInSql(ByVal sSqlOrExp As String, Optional ByVal sDelim As String = ";", Optional ByVal bRemoveTblQdfPrefixes As Boolean = False) As String
        'it lists the underlying db tables
        Dim sReturned As String = "", sTableOrQueryInSql As String, sBefore As String, sAfter As String, sSearched As String
        Dim lIn As Integer

        On Error Resume Next
        If Trim(sSqlOrExp) = "" Then GetAllDbTablesInSql = "" : Exit Function
        sSearched = sSqlOrExp
        ' Brackets are removed first; the name end below stops only at a space, dot or
        ' parenthesis, so a closing bracket would otherwise stay in the name.
        sSearched = RemoveAllBrackets(sSearched)
        Do
            ' The match is case-sensitive, so "TBLX" or "Tbl" is not picked up.
            lIn = InStr(lIn + 1, sSearched, "tbl", vbBinaryCompare)
            If lIn > 0 Then
                sBefore = Left(sSearched, lIn - 1)
                sAfter = Mid(sSearched, lIn)
                If sBefore Like "*[!A-zА-я0-9_]" Or sBefore = "" Then
                    'comment: it is unique. The tblName starts after the last special character BeforeLeft tbl. The lastIn is already the in of the tbl.
                    sTableOrQueryInSql = BeforeNearestSubstr(sAfter, True, " ", ".", "(", ")")
                    If IsDbTable(sTableOrQueryInSql) Then
                        If bRemoveTblQdfPrefixes Then sTableOrQueryInSql = RemoveStartSubstrs(sTableOrQueryInSql, True, "tbl", "qdf") 'has tbl and qdf prefix
                        ' Duplicates are checked as whole words in the list built so far, so a
                        ' name is added once however often it appears.
                        If Not ContainsWholeWord(sReturned, sTableOrQueryInSql, False, "[!A-zА-я0-9_]", 0, "", "") Then
                            sReturned = IIf(sReturned > "", sReturned & sDelim, "") & sTableOrQueryInSql
                        End If
                    End If
                End If
            Else
                Exit Do
            End If
        Loop
        '----------- qdf only
        'comment: it may occur also for a SELECT expression field
        lIn = 0
        Do
            lIn = InStr(lIn + 1, sSearched, "qdf", vbBinaryCompare)
            If lIn > 0 Then
                sBefore = Left(sSearched, lIn - 1)
                sAfter = Mid(sSearched, lIn)
                If sBefore Like "*[!A-zА-я0-9_]" Or sBefore = "" Then
                    'comment: it is unique. The tblName starts after the lastIn of the tbl. The last In is already the In of the tbl.
                    sTableOrQueryInSql = BeforeNearestSubstr(sAfter, True, " ", ".", "(", ")")
                    If IsDbTable(sTableOrQueryInSql) Then
                        If bRemoveTblQdfPrefixes Then sTableOrQueryInSql = RemoveStartSubstrs(sTableOrQueryInSql, True, "tbl", "qdf") 'has tbl and qdf prefix
                        If Not ContainsWholeWord(sReturned, sTableOrQueryInSql, False, "[!A-zА-я0-9_]", 0, "", "") Then
                            sReturned = IIf(sReturned > "", sReturned & sDelim, "") & sTableOrQueryInSql
                        End If
                    End If
                End If
            Else
                Exit Do
            End If
        Loop
        GetAllDbTablesInSql = sReturned
    End Function


    ''' <summary>
    ''' Finds the first comparison operator of a fixed list and splits sText around it. Operators
    ''' are tried in the order &lt;&gt;, &gt;=, &lt;=, &lt;, &gt;, = (then LIKE if asked), and the
    ''' first one present wins regardless of where it stands, so two-character operators are matched
    ''' before their one-character parts. Without bSearchForTrimmedOp each must be space-padded: "a
    ''' &gt;= 5" gives "&gt;=" at position 3, sLeft_out "a " and sRight_out " 5", untrimmed. IS is
    ''' tried only when nothing else matched and bIncludeIS is set.
    ''' </summary>
    Public Function ContainsOperator(sText As String, Optional bSearchForTrimmedOp As Boolean = False,
                    Optional bIncludeLIKE As Boolean = False, Optional bIncludeIS As Boolean = False,
                    Optional ByRef sOperator_out As String = "", Optional ByRef lOperatorIn_out As Integer = 0,
                                     Optional ByRef sLeft_out As String = "",
                                     Optional ByRef sRight_out As String = "") As Boolean

        Dim bFoundOperator As Boolean, iterOperator As Integer
        Dim vArray() As String, sOperator As String
        'comment: bSearchForTrimmedOp: in Expressions...they are padded with space. In sqls there are also the words LIKE, Is, Not Like..which must be searched with space...
        On Error Resume Next

        sOperator_out = "" : lOperatorIn_out = 0 : sLeft_out = "" : sRight_out = ""
        vArray = Split("<>|>=|<=|<|>|=" & IIf(bIncludeLIKE, "| LIKE ", ""), "|")
        For iterOperator = 0 To UBound(vArray)
            sOperator = vArray(iterOperator)
            If bSearchForTrimmedOp Then
                If Contains(sText, sOperator, True, lOperatorIn_out) Then
                    bFoundOperator = True : sOperator_out = Trim(sOperator)
                    Exit For
                Else
                    GoTo Cont
                End If
            Else
                If Contains(sText, " " & Trim(sOperator) & " ", True, lOperatorIn_out) Then
                    ' The padded match starts at the space, so 1 is added to point at the operator
                    ' itself.
                    bFoundOperator = True : sOperator_out = Trim(sOperator) : lOperatorIn_out += 1
                    Exit For
                End If
            End If
Cont:
        Next
        If lOperatorIn_out = 0 Then
            If bIncludeIS Then
                sOperator = "IS"
                If Contains(sText, " " & sOperator & " ", True, lOperatorIn_out) Then
                    bFoundOperator = True : sOperator_out = sOperator : lOperatorIn_out += 1
                End If
            End If
        End If
        ' Left and right parts are cut only when a position was found; otherwise both stay empty.
        If lOperatorIn_out > 0 Then
            sLeft_out = Left(sText, lOperatorIn_out - 1)
            sRight_out = Mid(sText, lOperatorIn_out + Len(sOperator_out))
        End If

        ContainsOperator = bFoundOperator
    End Function

    ''' <summary>
    ''' Splits one condition line into its leading conjunction, left operand, operator and right
    ''' operand, all trimmed. The operator must be space-padded, and LIKE and IS are not searched,
    ''' so for "AND x = 1", provided GetStartingConjunction reports AND, the outputs are "AND", "x",
    ''' "=", "1", while "x=1" leaves all three parts empty.
    ''' </summary>
    Public Sub ParseExpression _
         (sExpression As String, ByRef sConjunction_out As String,
          ByRef sLeftPart_out As String, ByRef sRightPart_out As String, ByRef sOperator_out As String)
        Dim sSearched As String, lStartOfOperator As Integer
        On Error Resume Next
        sLeftPart_out = "" : sRightPart_out = "" : sOperator_out = ""
        sSearched = sExpression
        sConjunction_out = GetStartingConjunction(sSearched)
        If sConjunction_out > "" Then
            sSearched = Trim(AfterSubstr(sSearched, sConjunction_out, False, 1, False, False, 1, 0))
        End If
        If ContainsOperator(sSearched, False, False, False, sOperator_out, lStartOfOperator, "", "") Then
            sLeftPart_out = Trim(Left(sSearched, lStartOfOperator - 1))
            sRightPart_out = Trim(Mid(sSearched, lStartOfOperator + Len(sOperator_out)))
        End If
    End Sub

    ''' <summary>
    ''' Deletes every comparison symbol wherever it stands, e.g. "a&gt;=5" becomes "a5"; LIKE and IS
    ''' are kept.
    ''' </summary>
    Public Function RemoveAllOperators(sExp As String) As String
        'see also SearchForOperator
        Dim vArray() As String, iter As Integer, sElement As String
        On Error Resume Next
        RemoveAllOperators = sExp
        vArray = Split("<>|>=|<=|<|>|=", "|")
        For iter = 0 To UBound(vArray)
            sElement = vArray(iter)
            RemoveAllOperators = Replace(RemoveAllOperators, sElement, "", , True)
        Next
    End Function

    ''' <summary>
    ''' Returns the untrimmed text before the first space-padded operator, e.g. "a = 1" gives "a ",
    ''' and an empty string when none is found.
    ''' </summary>
    Public Function BeforeOperator(sText As String, _
            Optional ByRef sOperator_out As String = "", Optional ByRef lOperatorIn_out As Integer = 0) As String
        On Error Resume Next
        BeforeOperator = ""
        If ContainsOperator(sText, False, False, False, sOperator_out, lOperatorIn_out, "", "") Then
            BeforeOperator = Left(sText, lOperatorIn_out - 1)
        End If
    End Function

    ''' <summary>
    ''' Returns the trimmed operand after the first operator: the text is taken from the operator's
    ''' position and RemoveStartingOperator then cuts the operator off, so "a &gt;= 5" gives "5".
    ''' Without a match the result is empty.
    ''' </summary>
    Public Function AfterOperator(sText As String, Optional bTrimmed As Boolean = True, Optional bIncludeLIKE As Boolean = False,
    Optional ByRef sOperator_out As String = "", Optional ByRef lOperatorIn_out As Integer = 0) As String

        On Error Resume Next
        sOperator_out = "" : lOperatorIn_out = 0 : AfterOperator = ""

        ' LIKE is included when bIncludeLIKE is set. bTrimmed decides whether operators must be space-padded.
        If ContainsOperator(sText, bTrimmed, bIncludeLIKE, False, sOperator_out, lOperatorIn_out, "", "") Then
            AfterOperator = Trim(Mid(sText, lOperatorIn_out))
            AfterOperator = Trim$(RemoveStartingOperator(AfterOperator))
        End If
    End Function

    ''' <summary>
    ''' Strips leading FORMULA, ФОРМУЛА or SQL words, then a colon, then one enclosing pair of
    ''' parentheses when IsInParenthesis reports one, trimming between steps: "FORMULA: (a+b)"
    ''' becomes "a+b". Empty or blank input returns an empty string.
    ''' </summary>
    Public Function RemoveFormulaWord(sExp As String) As String
        On Error Resume Next
        If Trim(sExp) = "" Then RemoveFormulaWord = "" : Exit Function
        RemoveFormulaWord = Trim(sExp)
        RemoveFormulaWord = Trim(RemoveAllStartSubstrs(RemoveFormulaWord, False, "FORMULA", "ФОРМУЛА", "SQL"))
        RemoveFormulaWord = Trim$(RemoveStartSubstr(RemoveFormulaWord, ":", False, False))
        If IsInParenthesis(RemoveFormulaWord, "(", ")", True, False) Then 'the to part of a SELECT field can be also 1 <Subquery>
            RemoveFormulaWord = Trim$(RemoveParentheses(RemoveFormulaWord, "(", ")"))
        End If
        RemoveFormulaWord = Trim$(RemoveFormulaWord)
    End Function

    ''' <summary>
    ''' Forces a TOP lTop limit into a statement beginning with SELECT: an existing TOP count is
    ''' replaced, otherwise one is inserted, so with lTop = 5 both "SELECT TOP 10 a FROM t" and
    ''' "SELECT a FROM t" become "SELECT TOP 5 a FROM t". Any other statement, TRANSFORM included,
    ''' is returned unchanged.
    ''' </summary>
    Public Function AddTopIntoSelect(ByVal sSql As String, ByVal lTop As Integer) As String
        Dim sRemainingSqlAfterTopX As String, sTopX As String

        If StartsWith(sSql, "SELECT ", False) Then
            sSql = Trim(RemoveStartSubstr(sSql, "SELECT ", False, False))
            If StartsWith(sSql, "TOP ", False) Then
                ' Mid from 5 skips the four characters of "TOP "; the number read next is removed
                ' from the remainder before the new count is put in.
                sRemainingSqlAfterTopX = Trim(Mid(sSql, 5))
                sTopX = GetStartingIntegerNumber(sRemainingSqlAfterTopX)
                Debug.Assert(Val(sTopX) > 0)
                sRemainingSqlAfterTopX = Trim(RemoveStartSubstr(sRemainingSqlAfterTopX, sTopX, False, False))
                sSql = "SELECT TOP " & lTop & " " & sRemainingSqlAfterTopX
            Else
                sSql = "SELECT TOP " & lTop & " " & sSql
            End If
        ElseIf StartsWith(sSql, "TRANSFORM ", False) Then
            Debug.Assert(True)
        End If
        AddTopIntoSelect = sSql
    End Function

    ''' <summary>
    ''' Returns True when sExpression holds at least one bookmark: text between sLeftChar and the
    ''' next sRightChar that is non-empty, has no spaces, does not start with txt, and consists of
    ''' letters, digits and underscores or ends with "!". Example: "=&lt;Amount&gt;*2" is True,
    ''' while "a &lt;= b" is not, because a left char followed by "=" or "&gt;" is an operator. If
    ''' nothing is found in angles, the same test runs once more with curly brackets.
    ''' </summary>
    Public Function ContainsBookmarksInAngles(ByVal sExpression As String, Optional sLeftChar As String = "<", Optional sRightChar As String = ">",
       Optional bIgnoreGlobalConstants As Boolean = False, Optional bIncludeFigureBrackets As Boolean = True) As Boolean
        'in cOBJECT_DEF(lis) the definitions can include '< >' instruction
        'comment: < is a left char, but not left < is a right char. The standard is: no left <.
        Dim bContainsDnrAndName As Boolean, lFirstDnr As Integer, lLastDnr As Integer
        Dim sBookmark As String
        ' Static, so it survives across calls; it is set to "1" during the curly-bracket retry so
        ' the nested call does not retry again, and cleared afterwards.
        Static sBookmarkInFigureBrackets As String

        On Error Resume Next
        If sExpression = "" Then ContainsBookmarksInAngles = False : Exit Function

        Dim sWithoutFunctionArg As String : sWithoutFunctionArg = sExpression 'caution: does not start with '='
        ' Comparison operators with spaces on both sides are removed first, so "a < b AND c > d"
        ' is not read as a bookmark.
        sWithoutFunctionArg = Replace(sWithoutFunctionArg, " > ", "") 'may be in function arguments
        sWithoutFunctionArg = Replace(sWithoutFunctionArg, " < ", "")

        'comment: Inner bookmarks (subbookmarks: beginnig with number) are possible and one bookmarkAppl of the outer bookmark can be inside.
        'like  delimiter. Have no < (or >) like before or after, because if > stands alone it is a left bookmark.
        '< can have spaces
        '> can have spaces
        Do
            lFirstDnr = InStr(lFirstDnr + 1, sWithoutFunctionArg, sLeftChar)
            If lFirstDnr > 0 Then
                If Not EqualsAny(Mid(sWithoutFunctionArg, lFirstDnr + 1, 1), "=", ">") Then
                    lLastDnr = InStr(lFirstDnr + 1, sWithoutFunctionArg, sRightChar)
                    ' With no closing character after this left char, none can follow a later one
                    ' either, so the scan stops.
                    If lLastDnr > 0 Then
                        sBookmark = (Mid(sWithoutFunctionArg, lFirstDnr + 1, lLastDnr - lFirstDnr - 1))
                        ' Text with a space, or starting with txt, is skipped and the scan goes on
                        ' at the next left char.
                        If Contains(sBookmark, " ", False, 0) Then
                            Debug.Assert(True)
                        ElseIf Likes(sBookmark, "txt*", False) Then
                            'txt can contain < > for presents
                            Debug.Assert(True)
                        Else
                            'comment: text realization
                            Debug.Assert(Len(sBookmark) <= 75 Or Day(Now) = 20)
                            If sBookmark > "" Then
                                If sBookmark Like "*[!A-zА-я0-9_]*" And (Not EndsWith(sBookmark, "!", False)) Then
                                    'error: it is not a name: after < character
                                    bContainsDnrAndName = False
                                Else
                                    If bIgnoreGlobalConstants Then
                                        'DatabaseName and FormName In bookmark have right part of underscore:
                                        bContainsDnrAndName = True
                                    Else
                                        bContainsDnrAndName = True
                                    End If
                                    If bContainsDnrAndName Then Exit Do
                                End If
                            End If
                        End If
                    Else
                        Exit Do
                    End If
                End If
            Else
                Exit Do
            End If
        Loop
        ' The retry runs only when angles gave no bookmark and this call is not itself a retry.
        If bIncludeFigureBrackets Then
            If Not bContainsDnrAndName And sBookmarkInFigureBrackets = "" Then
                sBookmarkInFigureBrackets = "1"
                If ContainsBookmarksInAngles(sExpression, "{", "}",
                                         False, True) _
                                         Then
                    bContainsDnrAndName = True
                End If
                sBookmarkInFigureBrackets = ""
            End If
        End If
        ContainsBookmarksInAngles = bContainsDnrAndName
    End Function

    ''' <summary>
    ''' Returns sSql unchanged; sDbms is not read.
    ''' </summary>
    Public Function ArrangeSqlByDbms(ByVal sSql As String, _
                 ByVal sDbms As String) As String
        ArrangeSqlByDbms = sSql
    End Function


    ''' <summary>
    ''' Swaps a leading "tbl" for "qdf" or the reverse, keeping the rest: "tblOrders" becomes
    ''' "qdfOrders" and "qdfOrders" becomes "tblOrders"; any other name comes back unchanged.
    ''' </summary>
    Public Function ReplaceTblWithQdfAndViceVersa(sTableName As String) As String
        'comment: tbl and qdf may be equal
        On Error Resume Next
        ReplaceTblWithQdfAndViceVersa = sTableName
        If Left(ReplaceTblWithQdfAndViceVersa, 3) = "tbl" Then
            ReplaceTblWithQdfAndViceVersa = "qdf" & Mid(ReplaceTblWithQdfAndViceVersa, 4)
        ElseIf Left(ReplaceTblWithQdfAndViceVersa, 3) = "qdf" Then
            ReplaceTblWithQdfAndViceVersa = "tbl" & Mid(ReplaceTblWithQdfAndViceVersa, 4)
        Else
            Debug.Assert(True)
        End If
    End Function

    ''' <summary>
    ''' Returns the WHERE position that GetWhereClauseFromSql finds on the masked SQL, or 0 if none;
    ''' when the padded form matched, it points at the space before WHERE.
    ''' </summary>
    Public Function GetWhereIn(sSql As String) As Integer
        Dim lFromIn As Integer, lWhereIn As Integer
        On Error Resume Next
        GetWhereClauseFromSql(sSql, lFromIn, lWhereIn, False)
        GetWhereIn = lWhereIn
    End Function

    ''' <summary>
    ''' Returns the trimmed text before the WHERE keyword, or the whole trimmed SQL when there is
    ''' none: "SELECT a FROM t WHERE x=1" gives "SELECT a FROM t".
    ''' </summary>
    Public Function BeforeWhereClause(sSql As String) As String
        Dim lFromIn As Integer, lWhereIn As Integer
        On Error Resume Next
        GetWhereClauseFromSql(sSql, lFromIn, lWhereIn, False)
        ' Len + 1 makes Left keep every character when no WHERE exists.
        If lWhereIn = 0 Then lWhereIn = Len(sSql) + 1
        BeforeWhereClause = Trim(Left(sSql, lWhereIn - 1))
    End Function

    ''' <summary>
    ''' Detects two markers and strips them from sSql, which is changed in place. For '"SELECT ...",
    ''' bNonexistent:=True' it returns CBoolPS of the text after ":=" and leaves SELECT ... without
    ''' the trailing comma and the quotes; for "INSERT NONEXISTENT INTO x" it returns True and
    ''' leaves "INSERT INTO x". Without either marker it returns False and sSql is unchanged.
    ''' </summary>
    Public Function SeeNonexistent(ByRef sSql As String) As Boolean
        'aim: some sqls does not need to exists, they are created when needed by the Sql Engine Server.
        Dim lIn As Integer
        On Error Resume Next
        If Contains(sSql, "bNonexistent:=", False, lIn) Then
            ' 14 is the length of "bNonexistent:=", so the value is read right after it.
            SeeNonexistent = CBoolPS(Trim(Mid(sSql, lIn + 14)))
            sSql = RemoveEndSubstr(Trim(Left(sSql, lIn - 1)), ",", False, True)
            If IsInQuotesOrInApostrophes(sSql, False) Then sSql = RemoveStartAndEndSubstrs(sSql, """", """", False)
        ElseIf Contains(sSql, "INSERT NONEXISTENT INTO", False, lIn) Then
            SeeNonexistent = True
            sSql = Replace(sSql, " NONEXISTENT ", " ")
        End If
    End Function


    ''' <summary>
    ''' Reports the first of AND, OR, XOR, EQV, IMP, NOT that appears with a space on both sides, in
    ''' that list order rather than the earliest in the text: "x OR y AND z" gives AND. A word at
    ''' the very start has no space before it and is missed. lIn_out is the position of the space
    ''' before the word.
    ''' </summary>
    Public Function ContainsLogicalOperators(sText As String, Optional ByRef sOp_out As String = "", Optional ByRef lIn_out As Integer = 0) As Boolean
        'aim: case not sensitive
        Dim vArray() As String, iter As Integer, sOperator As String
        On Error Resume Next

        sOp_out = "" : lIn_out = 0
        vArray = Split("AND|OR|XOR|EQV|IMP|NOT", "|")
        For iter = 0 To UBound(vArray)
            sOperator = vArray(iter)
            lIn_out = InStr(1, sText, " " & sOperator & " ", vbTextCompare)
            If lIn_out > 0 Then
                ContainsLogicalOperators = True : sOp_out = sOperator
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Angle-bracket counterpart of ReplaceContentInParenthesesWithChars, done by the shared
    ''' ReplaceContentInBracketsWithChars with "&lt;" and "&gt;".
    ''' </summary>
    Public Function ReplaceContentInAnglesWithChars(ByVal sText As String,
                    Optional ByVal bExceptOuterBeackets As Boolean = True,
                           Optional ByVal sChar As String = " ") As String
        ReplaceContentInAnglesWithChars = ReplaceContentInBracketsWithChars(sText, bExceptOuterBeackets,
                                                                                sChar, "<", ">")
    End Function


    ''' <summary>
    ''' Splits sExp around a comparison operator; unlike ContainsOperator, symbols need no padding,
    ''' while LIKE still needs spaces. Only the first hit of each operator is recorded, and
    ''' GetArrayElementIndexWithMinNumber picks among these positions. Example: "a&gt;=1" records
    ''' "&gt;=" at 2, "&gt;" at 2 but cleared because "=" follows, and "=" at 3; if the smallest
    ''' non-zero entry is picked, "&gt;=" is returned with left "a" and right "1".
    ''' </summary>
    Public Function SearchForOperator(ByVal sExp As String, Optional ByRef sLeftPart_out As String = "",
                                      Optional ByRef sRightPart_out As String = "") As String
        'aim: Because Like does not need the padding spaces
        'comment: if there is no other operator Like cannot be Searched alone
        Dim aLinkOpIn() As Integer, vSplittedPart() As String
        Dim iterOperator As Integer, lLinkOpIn As Integer, lOperatorIndex As Integer, lMinLinkOpIn As Integer
        Dim sLeftPart As String, sOperator As String
        On Error Resume Next
        sLeftPart_out = "" : sRightPart_out = ""
        SearchForOperator = ""
        sOperator = "<>|>=|<=|<|>|=| LIKE "
        vSplittedPart = Split(sOperator, "|")
        Dim sSearched As String : sSearched = sExp
        ' Masking the inside of angle brackets keeps bookmark text from being read as operators.
        sSearched = ReplaceContentInAnglesWithChars(sSearched, True, "#") 'without, there is no operator in it
        ReDim aLinkOpIn(UBound(vSplittedPart))
        For iterOperator = 0 To UBound(vSplittedPart)
            sOperator = vSplittedPart(iterOperator)
            lLinkOpIn = InStr(1, sSearched, sOperator, vbTextCompare)
            If lLinkOpIn > 0 Then
                Dim sAfter As String : sAfter = Mid(sSearched, lLinkOpIn + Len(sOperator))
                Dim sFirst As String : sFirst = Left(sAfter, 1)
                ' A bare "<" or ">" directly followed by "=" belongs to "<=" or ">=", so that hit
                ' is cleared to 0.
                If sOperator = "<" Or sOperator = ">" Then 'not >= or <=
                    If sFirst = "=" Then lLinkOpIn = 0
                End If
                aLinkOpIn(iterOperator) = lLinkOpIn
            End If
        Next
        lMinLinkOpIn = GetArrayElementIndexWithMinNumber(aLinkOpIn, True)
        lOperatorIndex = aLinkOpIn(lMinLinkOpIn)
        ' A position of 0 means no operator was found, and all outputs stay empty.
        If lOperatorIndex > 0 Then
            sOperator = vSplittedPart(lMinLinkOpIn)
            ' Both parts are cut from sExp, at the position found in the masked text of the same
            ' length, so a bookmark keeps its text.
            sLeftPart = Trim(Left(sExp, lOperatorIndex - 1))
            SearchForOperator = sOperator
            sLeftPart_out = sLeftPart
            sRightPart_out = Trim(RemoveStartSubstr(Mid(sExp, lOperatorIndex), sOperator, False, False))
        End If
    End Function

End Module
