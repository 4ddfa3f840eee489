' Helper functions that read and reshape SQL text as plain strings. They recase keywords, turn
' Access-style wildcards into SQL ones, pull the field list or a SET value out of a statement, add
' WHERE conditions, build INSERT/UPDATE text from a dictionary, pick an unused one-letter alias,
' and strip parenthesised content. Nothing is shared between calls: each function takes text and
' returns new text, using the module's string helpers such as Contains, BeforeSubstr and Brackets.
' Where On Error Resume Next is set, a failing statement is skipped instead of raising, so the
' returned text may be only partly processed.
Imports System
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports System.Reflection

Partial Public Module MSql

    ''' <summary>
    ''' Recases every keyword from the list wherever it stands as a whole word: to the list's
    ''' upper-case spelling, or to lower case when bToUpperOrLower is False. Then "(select "
    ''' subqueries are lowercased and "iif(" becomes "IIF(". No return type is declared, so the
    ''' result comes back as Object.
    ''' </summary>
    Function AllSqlKeywordsToUpperCase(ByVal sSql As String, Optional ByVal bToUpperOrLower As Boolean = True, _
                                       Optional ByVal bSubqueryToLower As Boolean = True, _
                                       Optional bProcessCRs As Boolean = False)
        On Error Resume Next
        Dim sRes As String
        Dim sD As String
        Dim sKeyWords As String
        Dim sR As String
        Dim sL As String
        Dim sS As String
        Dim sCR1 As String
        Dim sCR2 As String
        Dim vStart As Integer
        Dim vStop As Integer
        Dim aOp() As String
        Dim iOperators As Integer
        Dim iOperator As Integer
        ' Matching is case-insensitive, so a keyword is found in any spelling. A phrase such as
        ' "IS NOT NULL" only matches with exactly one space between its words.
        sKeyWords = "SELECT TOP|SELECT|FROM|WHERE|ORDER BY|GROUP BY|HAVING|LEFT JOIN|RIGHT JOIN|FULL JOIN|JOIN|ON|AS|"
        sKeyWords = sKeyWords & "INSERT INTO|INSERT|INTO|UPDATE|SET|DELETE|NOT EXISTS|EXISTS|UNION|"
        sKeyWords = sKeyWords & "CREATE|ALTER|TABLE|VIEW|COLUMN|IS NOT NULL|IS NULL|NOT NULL|NULL|"
        sKeyWords = sKeyWords & "DISTINCT|DISTINCTROW|SUM|AVG|COUNT|FIRST|LAST|MIN|MAX|"
        sKeyWords = sKeyWords & "AND NOT|OR NOT|AND|OR"
        sRes = sSql
        aOp = Split(sKeyWords, "|")
        iOperator = 0
        For iOperators = 0 To UBound(aOp)
            sS = aOp(iOperators)
            If bToUpperOrLower Then
                sL = sS
            Else
                sL = LCase(sS)
            End If
            iOperator = 0
            Do While True
                ' Each search starts one past the previous hit, so every occurrence is visited
                ' once. Without bProcessCRs the replacement has the same length as the match, so
                ' positions stay valid.
                iOperator = InStr(iOperator + 1, sRes, sS, CompareMethod.Text)
                If iOperator > 0 Then
                    sR = Left(sRes, iOperator - 1)
                    sD = Mid(sRes, iOperator + Len(sS))
                    ' Word-boundary test, with Cyrillic letters counted as word characters. "OR"
                    ' is skipped in "ORDERS" because "D" follows it, and in "COLOR" because "L"
                    ' precedes it.
                    If sR Like "*[!A-zА-я0-9_]" Or sR = "" Then
                        If sD Like "[!A-zА-я0-9_]*" Or sD = "" Then
                            ' Both neighbours are trimmed by MyTrim and rejoined with one space on
                            ' each side of the keyword. No space is put next to "(", so "COUNT (x"
                            ' and "COUNT(x" both come out as "COUNT(x".
                            If bProcessCRs Then
                                sCR1 = IIf(Right(sR, 1) = "(", "", " ")
                                sCR2 = IIf(Left(sD, 1) = "(", "", " ")
                                sRes = Trim(MyTrim(sR, "") & sCR1 & sL & sCR2 & MyTrim(sD, ""))
                            Else
                                sRes = sR & sL & sD
                            End If
                        End If
                    End If
                Else
                    Exit Do
                End If
            Loop
        Next
        sRes = ReplaceAfterSubstrs(sRes, " desc", IIf(bToUpperOrLower, " DESC", " desc"), " ORDER BY ", False)
        ' Each subquery's inner text is lowercased by a recursive call with subquery and spacing
        ' processing off. sR keeps the "(" and sD keeps the ")", and the length is unchanged, so
        ' vStart still points correctly for the next search. The loop stops when no "(select "
        ' remains, when its closing bracket is not found, or after 1000 passes.
        If bSubqueryToLower Then
            For iOperators = 0 To 999
                sS = ""
                sR = ""
                sD = ""
                vStart = InStr(vStart + 1, sRes, "(select ", CompareMethod.Text)
                If vStart > 0 Then
                    vStop = GetClosingParenthesisIn(sRes, vStart, "(", ")")
                    If vStop > 0 Then
                        sS = Mid(sRes, vStart + 1, vStop - vStart - 1)
                        sR = Left(sRes, vStart)
                        sD = Mid(sRes, vStop)
                        Debug.Assert(Not IsInParenthesis(sS, "(", ")", False, False))
                        sS = AllSqlKeywordsToUpperCase(sS, False, False, False)
                        sRes = sR & sS & sD
                    Else
                        Exit For
                    End If
                Else
                    Exit For
                End If
            Next
        End If
        ' Replace compares binary here, so only the exact lowercase "iif(" is changed.
        sRes = Replace(sRes, "iif(", "IIF(")
        Return sRes
    End Function


    ''' <summary>
    ''' Turns wildcards into SQL ones: "*" to "%", "?" to "_" and "#" to "[0-9]". "Name LIKE 'Jo*'"
    ''' gives "Name LIKE 'Jo%'", and a bare mask "Jo?" gives "Jo_". "a * b + c", which has spaces
    ''' but no LIKE, is left as is.
    ''' </summary>
    Function PrepareMaskForSql(ByVal sSqlOrExp As String) As String
        Dim iPos As Integer

        PrepareMaskForSql = sSqlOrExp
        iPos = InStr(PrepareMaskForSql, "*")
        If iPos > 0 Then
            ' The check looks only at text up to the first wildcard, but Replace then changes
            ' every occurrence in the string.
            If Contains(Left(PrepareMaskForSql, iPos), " LIKE ", False, 0) Or Not Contains(sSqlOrExp, " ", False, 0) Then
                PrepareMaskForSql = Replace(PrepareMaskForSql, "*", "%")
            End If
        End If
        iPos = InStr(PrepareMaskForSql, "?")
        If iPos > 0 Then
            If Contains(Left(PrepareMaskForSql, iPos), " LIKE ", False, 0) Or Not Contains(sSqlOrExp, " ", False, 0) Then
                PrepareMaskForSql = Replace(PrepareMaskForSql, "?", "_")
            End If
        End If
        iPos = InStr(PrepareMaskForSql, "#")
        If iPos > 0 Then
            ' "#" is converted only after LIKE; a bare mask with no spaces keeps it.
            If Contains(Left(PrepareMaskForSql, iPos), " LIKE ", False, 0) Then
                PrepareMaskForSql = Replace(PrepareMaskForSql, "#", "[0-9]")
            End If
        End If
    End Function


    ''' <summary>
    ''' Returns the field list of a SELECT. "SELECT TOP 10 a, (SELECT x FROM t) AS b FROM tbl ORDER
    ''' BY a" yields "a, (SELECT x FROM t) AS b". Empty input returns "".
    ''' </summary>
    Public Function GetSelectClause(ByVal sSql As String, Optional ByVal iFieldsCount As Int32 = -1, Optional ByVal bRemoveAS As Boolean = True) As String
        On Error Resume Next

        If sSql = "" Then Return ""

        Dim sFld, sF As String
        Dim vPos As Integer

        sFld = sSql
        ' Placeholders <FILTER0>, <FILTER1>… become NULL, counting up from 0 and stopping at the
        ' first number that is absent. If <FILTER0> is missing, none are replaced.
        For vPos = 0 To 99
            If InStr(1, sFld, "<FILTER" & vPos & ">", CompareMethod.Text) > 0 Then
                sFld = Replace(sFld, "<FILTER" & vPos & ">", "NULL", , , CompareMethod.Text)
            Else
                Exit For
            End If
        Next

        sF = sFld
        sF = RemoveStartSubstr(sF, "SELECT DISTINCT ", False, False)
        ' After "SELECT TOP " is removed, RemoveStartNumbers drops the row count, e.g. "10 a, b"
        ' becomes "a, b".
        If StartsWith(sF, "SELECT TOP ", False) Then
            sF = Trim(RemoveStartSubstr(sF, "SELECT TOP ", False, False))
            sF = Trim(RemoveStartNumbers(sF, "", ""))
        End If
        sF = RemoveStartSubstr(sF, "SELECT ", False, False)
        sF = Trim(BeforeSubstrRev(sF, " ORDER BY ", False, True))
        sF = Trim(BeforeSubstrRev(sF, " HAVING ", False, True))
        sF = Trim(BeforeSubstr(sF, " JOIN ", False, 1, True, True, False, 0))
        ' Only a FROM outside parentheses ends the field list. A FROM inside a subquery that is
        ' one of the fields must not cut it.
        vPos = FindTopLevelSubstr(sF, " FROM ")
        If vPos > 0 Then sF = Trim(Left(sF, vPos - 1)) Else sF = Trim(BeforeSubstrRev(sF, " FROM ", False, False))

        Return sF

    End Function


    ''' <summary>
    ''' Returns the 1-based position of the first case-insensitive match of sSubstr at bracket depth
    ''' zero, or 0. In "x, (a FROM b) FROM t" the inner FROM is skipped and 14 is returned.
    ''' </summary>
    Private Function FindTopLevelSubstr(ByVal sText As String, ByVal sSubstr As String) As Integer
        Dim iDepth As Integer = 0
        Dim i As Integer
        For i = 1 To Len(sText)
            Select Case Mid(sText, i, 1)
                Case "("
                    iDepth += 1
                Case ")"
                    ' A stray ")" does not push the depth below zero, so text after it is still
                    ' treated as top level.
                    If iDepth > 0 Then iDepth -= 1
                Case Else
                    ' Matches are tried only at characters that are not brackets. Near the end Mid
                    ' returns a shorter string, which cannot match.
                    If iDepth = 0 AndAlso String.Compare(Mid(sText, i, Len(sSubstr)), sSubstr, True) = 0 Then Return i
            End Select
        Next
        Return 0
    End Function


    ''' <summary>
    ''' Adds sWhere, with or without a leading WHERE, as an AND condition. With no WHERE present, it
    ''' is placed before GROUP BY, else before ORDER BY, else at the end. "SELECT * FROM t ORDER BY
    ''' x" plus "a=1" gives "SELECT * FROM t WHERE a=1 ORDER BY x".
    ''' </summary>
    Function AddConditionToWhere(ByVal sSql As String, ByVal sWhere As String) As String
        On Error Resume Next
        Dim sOldWhere As String
        AddConditionToWhere = sSql
        ' sWhere is normalised to " WHERE cond" so that each branch can splice it in as is.
        If Not StartsWith(Trim(sWhere), "WHERE ", False) Then sWhere = " WHERE " & Trim(sWhere) Else sWhere = " " & Trim(sWhere)
        ' Replace changes every " WHERE " in the text, subqueries included. An outer condition with
        ' OR is put in parentheses first, so the new condition applies to all of it.
        If Contains(sSql, " WHERE ", False, 0) Then
            sOldWhere = GetWhereClauseBySql(AddConditionToWhere)
            AddConditionToWhere = Replace(AddConditionToWhere, sOldWhere, ConcatenateExpressions(sOldWhere, ""), 1, 1)
            AddConditionToWhere = Replace(AddConditionToWhere, " WHERE ", sWhere & " AND ")
        Else
            If Contains(sSql, " GROUP BY ", False, 0) Then
                AddConditionToWhere = Replace(AddConditionToWhere, " GROUP BY ", sWhere & " GROUP BY ")
            Else
                If Contains(sSql, " ORDER BY ", False, 0) Then
                    AddConditionToWhere = Replace(AddConditionToWhere, " ORDER BY ", sWhere & " ORDER BY ")
                Else
                    AddConditionToWhere = AddConditionToWhere & sWhere
                End If
            End If
        End If
    End Function


    ''' <summary>
    ''' Reads the value set for sField. With "UPDATE t SET Name = 'Bob', Age = 5" and "Name" it
    ''' takes "= 'Bob', Age = 5", drops "= ", cuts at ", " to "'Bob'", then strips the quotes to
    ''' "Bob". It returns "" if sField is absent.
    ''' </summary>
    Function GetFieldValueFromSql(ByVal sSql As String, ByVal sField As String, Optional ByVal sValueEndsWith As String = ", ") As String
        GetFieldValueFromSql = ""
        If Contains(sSql, sField, False, 0) Then
            GetFieldValueFromSql = AfterSubstr(sSql, sField, False, 1, False, False, 1, 0)
            GetFieldValueFromSql = RemoveStartSubstrs(GetFieldValueFromSql, True, " = ", "=")
            GetFieldValueFromSql = BeforeSubstr(GetFieldValueFromSql, sValueEndsWith, False, 1, True, True, False, 0)
            ' Quotes are removed only when the value both starts and ends with one.
            If StartsWith(GetFieldValueFromSql, "'", False) And EndsWith(GetFieldValueFromSql, "'", False) Then _
            GetFieldValueFromSql = Mid(GetFieldValueFromSql, 2, Len(GetFieldValueFromSql) - 2)
        End If
    End Function


    ''' <summary>
    ''' Builds an INSERT or an UPDATE from a dictionary of column names and SQL-ready values. Values
    ''' go in verbatim, so strings must already be quoted. {Name:"'Bob'", Age:"5"} for table People
    ''' gives "INSERT INTO [People] ([Name], [Age]) VALUES ('Bob', 5)", or "UPDATE [People] SET
    ''' [Name]='Bob', [Age]=5".
    ''' </summary>
    Function BuildSqlByDictionary(ByVal oDictionary As Object, _
                                 ByVal sDbTable As String, Optional ByVal bInsert As Boolean = True, Optional ByVal sWhere As String = "") As String

        Dim sKeys As String = ""
        Dim sValues As String = ""
        Dim iDic As Int32
        Dim sKey As String
        Dim sValue As String
        Dim sSqlInsert As String = ""
        Dim sSqlUpdate As String = ""
        Dim oKeys As Object
        Dim oValues As Object

        ' The dictionary is late-bound: Keys and Items must return arrays that can be indexed from
        ' 0 in the same order.
        oKeys = oDictionary.Keys
        oValues = oDictionary.Items
        For iDic = 0 To oDictionary.Count - 1
            sKey = oKeys(iDic)
            sValue = oValues(iDic)
            If bInsert Then
                ' A string compared with > "" is true when it is non-empty, so a comma goes only
                ' between items.
                sKeys = IIf(sKeys > "", sKeys & ", ", "") & Brackets(sKey, "[", "]")
                sValues = IIf(sValues > "", sValues & ", ", "") & sValue
            Else
                sSqlUpdate = IIf(sSqlUpdate > "", sSqlUpdate & ", ", "") & Brackets(sKey, "[", "]") & "=" & sValue
            End If
        Next
        If bInsert Then
            sSqlInsert = "INSERT INTO " & Brackets(sDbTable, "[", "]") & " (" & sKeys & ") VALUES (" & sValues & ")"
        Else
            sSqlUpdate = "UPDATE " & Brackets(sDbTable, "[", "]") & " SET " & sSqlUpdate
            ' With an empty sWhere the UPDATE has no WHERE clause and applies to every row of the
            ' table.
            If sWhere > "" Then sSqlUpdate = sSqlUpdate & " WHERE " & sWhere
        End If
        If bInsert Then Return sSqlInsert Else Return sSqlUpdate

    End Function


    ''' <summary>
    ''' Does the same as the insert branch of BuildSqlByDictionary, but returns "" for a missing
    ''' dictionary or an empty table name.
    ''' </summary>
    Function BuildInsertClauseByDictionary(ByVal oDictionary As Object, ByVal sDbTable As String) As String

        On Error Resume Next

        Dim sKeys As String = ""
        Dim sValues As String = ""
        Dim iDic As Int32
        Dim sKey As String
        Dim sValue As String
        Dim sSqlInsert As String = ""
        Dim oKeys As Object
        Dim oValues As Object

        If (oDictionary Is Nothing) Or (sDbTable = "") Then Return ""

        oKeys = oDictionary.Keys
        oValues = oDictionary.Items

        For iDic = 0 To oDictionary.Count - 1
            sKey = oKeys(iDic)
            sValue = oValues(iDic)
            sKeys = IIf(sKeys > "", sKeys & ", ", "") & Brackets(sKey, "[", "]")
            sValues = IIf(sValues > "", sValues & ", ", "") & sValue
        Next

        sSqlInsert = "INSERT INTO " & Brackets(sDbTable, "[", "]") & " (" & sKeys & ") VALUES (" & sValues & ")"

        Return sSqlInsert

    End Function


    ''' <summary>
    ''' Appends a condition to the end of sFormula. It joins with WHERE if sFormula has no " WHERE
    ''' ", otherwise with the expression's own leading AND/OR, or with AND. "… WHERE a=1" plus "OR
    ''' b=2" gives "… WHERE a=1 OR b=2". The text goes after anything already there, ORDER BY
    ''' included.
    ''' </summary>
    Function AppendExpression(ByVal sFormula As String, ByVal sExpression As String) As String
        Dim sOp As String, sA As String
        If Trim(sExpression) = "" Then Return sFormula
        ' Left(…, 3) gives "AND" or "OR ", and Trim makes the latter "OR".
        If StartsWithAny(Trim(sExpression), "AND ", "OR ") Then sOp = Trim(Left(Trim(sExpression), 3)) Else sOp = "AND"
        If Contains(sFormula, " WHERE ", False, 0) Then
            sA = sFormula & " " & sOp & " " & RemoveStartSubstrs(Trim(sExpression), False, "WHERE ", "AND ", "OR ")
        Else
            sA = sFormula & " WHERE " & RemoveStartSubstrs(Trim(sExpression), False, "WHERE ", "AND ", "OR ")
        End If
        AppendExpression = sA
    End Function


    ''' <summary>
    ''' Gives the same result as AppendExpression.
    ''' </summary>
    Function AppendCondition(ByVal sFormula As String, ByVal sExpression As String) As String
        Return AppendExpression(sFormula, sExpression)
    End Function


    ''' <summary>
    ''' Recases only exact lowercase keywords, mostly with a space on both sides. Replace is binary,
    ''' so "Select " or a keyword next to "(" is left unchanged.
    ''' </summary>
    Function AllSqlKeywordsToUpper(ByVal sSql As String)
        On Error Resume Next
        Dim sRes As String
        sRes = sSql
        sRes = Replace(sRes, "select top ", "SELECT TOP ")
        sRes = Replace(sRes, "select ", "SELECT ")
        sRes = Replace(sRes, " from ", " FROM ")
        sRes = Replace(sRes, " where ", " WHERE ")
        sRes = Replace(sRes, " order by ", " ORDER BY ")
        sRes = Replace(sRes, " group by ", " GROUP BY ")
        sRes = Replace(sRes, " having ", " HAVING ")
        sRes = Replace(sRes, " join ", " JOIN ")
        sRes = Replace(sRes, " left ", " LEFT ")
        sRes = Replace(sRes, " right ", " RIGHT ")
        sRes = Replace(sRes, " full ", " FULL ")
        sRes = Replace(sRes, " on ", " ON ")
        sRes = Replace(sRes, " as ", " AS ")
        sRes = Replace(sRes, "insert ", "INSERT ")
        sRes = Replace(sRes, " into ", " INTO ")
        sRes = Replace(sRes, "update ", "UPDATE ")
        sRes = Replace(sRes, " set ", " SET ")
        sRes = Replace(sRes, "delete ", "DELETE ")
        sRes = Replace(sRes, " not exists ", " NOT EXISTS ")
        sRes = Replace(sRes, " exists ", " EXISTS ")
        sRes = Replace(sRes, " union ", " UNION ")
        sRes = Replace(sRes, "create ", "CREATE ")
        sRes = Replace(sRes, "alter ", "ALTER ")
        sRes = Replace(sRes, " table ", " TABLE ")
        sRes = Replace(sRes, " view ", " VIEW ")
        sRes = Replace(sRes, " column ", " COLUMN ")
        ' The order matters. If " not null " were replaced first, " is not null " would no longer
        ' match and "is" would stay lowercase.
        sRes = Replace(sRes, " is not null ", " IS NOT NULL ")
        sRes = Replace(sRes, " is null ", " IS NULL ")
        sRes = Replace(sRes, " not null ", " NOT NULL ")
        sRes = Replace(sRes, " null ", " NULL ")
        sRes = Replace(sRes, " distinct ", " DISTINCT ")
        sRes = Replace(sRes, " distinctrow ", " DISTINCTROW ")
        Return sRes
    End Function


    ''' <summary>
    ''' Returns the first letter from a to k that never appears as " x." in sSql, or "" if all are
    ''' used. "SELECT a.x FROM t a" gives "b". Only a space before the letter counts.
    ''' </summary>
    Function GetFreeAliasBySql(ByVal sSql As String)
        On Error Resume Next
        Dim sAlias As String = ""
        If Not sSql Like "* a.*" Then
            sAlias = "a"
        ElseIf Not sSql Like "* b.*" Then
            sAlias = "b"
        ElseIf Not sSql Like "* c.*" Then
            sAlias = "c"
        ElseIf Not sSql Like "* d.*" Then
            sAlias = "d"
        ElseIf Not sSql Like "* e.*" Then
            sAlias = "e"
        ElseIf Not sSql Like "* f.*" Then
            sAlias = "f"
        ElseIf Not sSql Like "* g.*" Then
            sAlias = "g"
        ElseIf Not sSql Like "* h.*" Then
            sAlias = "h"
        ElseIf Not sSql Like "* i.*" Then
            sAlias = "i"
        ElseIf Not sSql Like "* j.*" Then
            sAlias = "j"
        ElseIf Not sSql Like "* k.*" Then
            sAlias = "k"
        End If
        Return sAlias
    End Function


    ''' <summary>
    ''' Deletes every bracketed group with its brackets, innermost first. "f(a(b)c) x" gives "f x".
    ''' If bDontTouchSurroundParenthesis is True and the whole text is wrapped, the outer pair is
    ''' kept: "(a + (b))" gives "(a +)".
    ''' </summary>
    Function RemoveContentInParentheses(ByVal sText As String, Optional ByVal bDontTouchSurroundParenthesis As Boolean = False) As String

        On Error Resume Next

        Dim iCountOfPlaces As Int32
        Dim iPos, iPos1 As Int32
        Dim sFirst As String
        Dim sRes As String

        sRes = sText
        ' The outer pair is taken off before the loop and put back after it, so the loop does not
        ' erase the whole text.
        If IsInParenthesis(sText, "(", ")", False, False) And bDontTouchSurroundParenthesis = True Then sRes = RemoveParentheses(sRes, "(", ")")
        For iCountOfPlaces = 0 To 2 ^ 15 - 2
            iPos = InStr(iPos + 1, sRes, "(", CompareMethod.Text)
            If iPos > 0 Then
                sFirst = GetNearestSubstr(Mid(sRes, iPos + 1), "(", ")")
                ' The next bracket is ")", so this group holds no nested one and is cut out from
                ' "(" to ")".
                If sFirst = ")" Then
                    iPos1 = InStr(iPos + 1, sRes, ")")
                    sRes = Left(sRes, iPos - 1) & Mid(sRes, iPos1 + 1)
                    ' Stepping back by one makes the next search start at the same place again.
                    iPos = iPos - 1
                Else
                    ' A nested group comes first, so the rest from the inner "(" is cleaned by
                    ' recursion and this outer "(" is tried again on the next pass. If neither
                    ' bracket follows, this "(" is left and the search moves past it.
                    If sFirst = "(" Then
                        iPos1 = InStr(iPos + 1, sRes, "(")
                        sRes = Left(sRes, iPos1 - 1) & RemoveContentInParentheses(Mid(sRes, iPos1), False)
                        iPos = iPos - 1
                    End If
                End If
            Else
                Exit For
            End If
        Next
        If IsInParenthesis(sText, "(", ")", False, False) And bDontTouchSurroundParenthesis = True Then sRes = "(" & Trim(sRes) & ")"
        Return Trim(sRes)

    End Function   '  RemoveContentInParentheses


End Module
