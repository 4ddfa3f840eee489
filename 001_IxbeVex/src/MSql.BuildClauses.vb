' Rewrites SQL held as plain text with InStr, Replace, Like and the string helpers this module
' calls; it does not parse SQL. It recases keywords, turns wildcard masks into LIKE patterns, cuts
' out the select list or one field's value, splices a condition into a WHERE clause, builds INSERT
' or UPDATE text from a dictionary, picks an unused one-letter alias and strips parenthesized
' groups. AllSqlKeywordsToUpperCase and RemoveContentInParentheses call themselves on inner parts
' of the text. Most functions use On Error Resume Next, so a runtime error skips a statement and
' the function returns whatever text it has built so far.
Partial Public Module MSql
    Private sStaticText As String

    ''' <summary>
    ''' Saves sql keyword in uppercase according to arguments
    ''' </summary>
    Public Function AllSqlKeywordsToUpperCase(ByVal sSql As String _
                                       , Optional ByVal bToUpperOrLower As Boolean = True _
                                       , Optional ByVal bSubqueryToLower As Boolean = True _
                                       , Optional ByVal bProcessCRs As Boolean = False)
        ' Declared without a return type, so it returns an Object that holds a String. It makes a
        ' case-insensitive keyword pass over the whole text, recases " desc" after ORDER BY, and
        ' then optionally lowercases the keywords inside each "(select " subquery.
        Dim aKeywords() As String
        Dim lPos As Integer
        Dim i As Integer
        Dim j As Integer
        Dim lSubqueryPos As Integer
        Dim sItem As String
        Dim sReplace As String
        Dim sBefore As String
        Dim sSubquery As String
        Dim sRest As String
        Dim sCrSpaceBefore As String
        Dim sCrSpaceAfter As String
        Dim sKeywords As String

        On Error Resume Next

        ' Multiword entries match only when their words are separated by exactly one space,
        ' because InStr looks for the whole phrase.
        sKeywords = "SELECT TOP|SELECT|FROM|WHERE|ORDER BY|GROUP BY|HAVING|LEFT JOIN|RIGHT JOIN|FULL JOIN|JOIN|ON|AS|"
        sKeywords = sKeywords & "INSERT INTO|INSERT|INTO|UPDATE|SET|DELETE|NOT EXISTS|EXISTS|UNION|"
        sKeywords = sKeywords & "CREATE|ALTER|TABLE|VIEW|COLUMN|IS NOT NULL|IS NULL|NOT NULL|NULL|"
        sKeywords = sKeywords & "DISTINCT|DISTINCTROW|SUM|AVG|COUNT|FIRST|LAST|MIN|MAX|"
        sKeywords = sKeywords & "AND NOT|OR NOT|AND|OR"

        AllSqlKeywordsToUpperCase = sSql
        aKeywords = Split(sKeywords, "|")
        lPos = 0
        For i = 0 To UBound(aKeywords)
            sItem = aKeywords(i)

            ' Upper mode writes the list's own uppercase text. Lower mode writes its LCase form.
            If bToUpperOrLower Then
                sReplace = sItem
            Else
                sReplace = LCase(sItem)
            End If

            lPos = 0
            Do
                ' CompareMethod.Text makes the search case-insensitive. Without bProcessCRs the
                ' replacement has the same length, so resuming at lPos + 1 continues just after
                ' the start of the previous hit. For example, "select a from t" becomes "SELECT a
                ' from t", and the next search starts at position 2.
                lPos = InStr(lPos + 1, AllSqlKeywordsToUpperCase, sItem, CompareMethod.Text)

                If lPos > 0 Then

                    sBefore = Left(AllSqlKeywordsToUpperCase, lPos - 1)
                    sRest = Mid(AllSqlKeywordsToUpperCase, lPos + Len(sItem))

                    ' A word-boundary test: the character before and the character after must not
                    ' be a letter in the Latin A-z or Cyrillic А-я range, a digit or an
                    ' underscore, unless the match is at an end of the string. So "FROM" inside
                    ' "FROMDATE" is left alone, because "DATE" begins with a letter.
                    If sBefore Like "*[!A-zА-я0-9_]" Or sBefore = "" Then
                        If sRest Like "[!A-zА-я0-9_]*" Or sRest = "" Then

                            If bProcessCRs Then

                                ' In this mode each side is passed through MyTrim and joined back
                                ' with one space, except next to "(". The resulting length can
                                ' differ from the original.
                                sCrSpaceBefore = IIf(Right(sBefore, 1) = "(", "", " ")
                                sCrSpaceAfter = IIf(Left(sRest, 1) = "(", "", " ")

                                AllSqlKeywordsToUpperCase = Trim(MyTrim(sBefore, "") & sCrSpaceBefore & sReplace & sCrSpaceAfter & MyTrim(sRest, ""))
                            Else
                                AllSqlKeywordsToUpperCase = sBefore & sReplace & sRest
                            End If

                        End If
                    End If
                Else
                    Exit Do
                End If
            Loop
        Next

        ' "desc" is not in the keyword list, so it is only recased where it follows " ORDER BY ".
        AllSqlKeywordsToUpperCase = ReplaceAfterSubstrs(AllSqlKeywordsToUpperCase, " desc", IIf(bToUpperOrLower, " DESC", " desc"), " ORDER BY ", False)

        ' Each "(select ... )" is rebuilt by a recursive call in lower mode with bSubqueryToLower
        ' False, so the recursion stops after one level. For example, "IN (SELECT id FROM t)"
        ' becomes "IN (select id from t)". Only the case changes, so later positions stay valid.
        If bSubqueryToLower Then
            For i = 0 To 999

                sSubquery = ""
                sBefore = ""
                sRest = ""

                ' lSubqueryPos is a local with no initial value, so the scan starts at 0 on every
                ' call. It moves forward one "(select " per pass, for at most 1000 passes.
                lSubqueryPos = InStr(lSubqueryPos + 1, AllSqlKeywordsToUpperCase, "(select ", CompareMethod.Text)

                If lSubqueryPos > 0 Then
                    j = GetClosingParenthesisIn(AllSqlKeywordsToUpperCase, lSubqueryPos, "(", ")")
                    If j > 0 Then
                        ' sBefore ends with the "(" and sRest starts at position j, so both
                        ' parentheses survive around the rewritten text.
                        sSubquery = Mid(AllSqlKeywordsToUpperCase, lSubqueryPos + 1, j - lSubqueryPos - 1)
                        sBefore = Left(AllSqlKeywordsToUpperCase, lSubqueryPos)
                        sRest = Mid(AllSqlKeywordsToUpperCase, j)

                        Debug.Assert(Not IsInParenthesis(sSubquery, "(", ")", False, False))

                        sSubquery = AllSqlKeywordsToUpperCase(sSubquery, bToUpperOrLower:=False, bProcessCRs:=False, bSubqueryToLower:=False)

                        AllSqlKeywordsToUpperCase = sBefore & sSubquery & sRest
                    Else
                        Exit For
                    End If
                Else
                    Exit For
                End If

            Next
        End If

        ' The default Replace is case-sensitive, so only the exact lowercase "iif(" is changed,
        ' whatever the mode.
        AllSqlKeywordsToUpperCase = Replace(AllSqlKeywordsToUpperCase, "iif(", "IIF(")

    End Function

    ''' <summary>
    ''' Converts wildcards *, ? and # into %, _ and [0-9]. A conversion happens when " LIKE " occurs
    ''' before the first wildcard, or, for * and ? only, when the input contains no space at all.
    ''' For example, "Name LIKE 'ab*'" gives "Name LIKE 'ab%'", "ab?c" gives "ab_c", and "x = b*2"
    ''' is unchanged. Once triggered, Replace changes every occurrence in the string.
    ''' </summary>
    <Extension()>
    Public Function PrepareMaskForSql(ByVal sSqlOrExp As String) As String
        Dim lChar As Integer
        Dim sWhat As String

        PrepareMaskForSql = sSqlOrExp

        lChar = InStr(PrepareMaskForSql, "*")
        If lChar > 0 Then
            If Contains(Left(PrepareMaskForSql, lChar), " LIKE ", False, 0) Or Not Contains(sSqlOrExp, " ", False, 0) Then
                PrepareMaskForSql = Replace(PrepareMaskForSql, "*", "%")
            End If
        End If
        lChar = InStr(PrepareMaskForSql, "?")
        If lChar > 0 Then
            If Contains(Left(PrepareMaskForSql, lChar), " LIKE ", False, 0) Or Not Contains(sSqlOrExp, " ", False, 0) Then
                PrepareMaskForSql = Replace(PrepareMaskForSql, "?", "_")
            End If
        End If
        lChar = InStr(PrepareMaskForSql, "#")
        If lChar > 0 Then
            If Contains(Left(PrepareMaskForSql, lChar), " LIKE ", False, 0) Then
                PrepareMaskForSql = Replace(PrepareMaskForSql, "#", "[0-9]")
            End If
        End If

    End Function

    ''' <summary>
    ''' Returns the select list: the text between the SELECT prefix (with DISTINCT, or TOP and its
    ''' number) and the first of ORDER BY, HAVING, JOIN or FROM that the helpers locate.
    ''' </summary>
    Public Function GetSelectClause(ByVal sSql As String _
                                        , Optional ByVal iFieldsCount As Integer = -1 _
                                        , Optional ByVal bRemoveAS As Boolean = True) As String
        Dim i As Integer
        Dim sResult As String

        On Error Resume Next

        If sSql = "" Then
            GetSelectClause = ""
            Exit Function
        End If

        sResult = sSql

        ' Placeholders are replaced with NULL in order, starting at <FILTER0>. The loop stops at
        ' the first missing number, so if <FILTER1> is absent, a <FILTER2> in the text stays as it
        ' is.
        For i = 0 To 99
            If InStr(1, sResult, "<FILTER" & i & ">", CompareMethod.Text) > 0 Then
                sResult = Replace(sResult, "<FILTER" & i & ">", "NULL", 1, -1, CompareMethod.Text)
            Else
                Exit For
            End If
        Next

        sResult = RemoveStartSubstr(sResult, "SELECT DISTINCT ", False, False)

        If StartsWith(sResult, "SELECT TOP ", False) Then
            sResult = Trim(RemoveStartSubstr(sResult, "SELECT TOP ", False, False))
            sResult = Trim(RemoveStartNumbers(sResult, "", ""))
        End If

        sResult = RemoveStartSubstr(sResult, "SELECT ", False, False)
        'Remove all after ORDER BY
        sResult = Trim(BeforeSubstrRev(sResult, " ORDER BY ", False, True))
        sResult = Trim(BeforeSubstrRev(sResult, " HAVING ", False, True))
        'If end is not a table name, remove after JOIN also
        sResult = Trim(BeforeSubstr(sResult, " JOIN ", False, 1, True, True, False, 0))
        'Remove all after at least one space before FROM 
        'otherwise there are another sqls and must be saved them all
        i = FindOuterSubstr(sResult, " FROM ", False)
        ' If FindOuterSubstr reports a position, everything from it onward is dropped. Otherwise
        ' BeforeSubstrRev is applied to " FROM " instead.
        If i > 0 Then sResult = Trim(Left(sResult, i - 1)) Else sResult = Trim(BeforeSubstrRev(sResult, " FROM ", False, False))

        GetSelectClause = sResult

    End Function

    ''' <summary>
    ''' Inserts a condition into the best place it finds: into an existing WHERE, else before GROUP
    ''' BY, else before ORDER BY, else at the end. For example, "SELECT * FROM t ORDER BY a" with
    ''' "b=2" gives "SELECT * FROM t WHERE b=2 ORDER BY a".
    ''' </summary>
    Public Function AddConditionToWhere(ByVal sSql As String _
                                      , ByVal sWhere As String) As String
        On Error Resume Next
        Dim sOldWhere As String

        AddConditionToWhere = sSql

        ' The condition is normalized to start with " WHERE ", whether or not the caller included
        ' the keyword.
        If Not StartsWith(Trim(sWhere), "WHERE ", False) Then sWhere = " WHERE " & Trim(sWhere) Else sWhere = " " & Trim(sWhere)
        If Contains(AddConditionToWhere, " WHERE ", False, 0) Then
            ' Replace changes every " WHERE ", subqueries included. It is case-sensitive by
            ' default, so keywords should be upper case. The new condition goes first: "... WHERE
            ' a=1" plus "b=2" gives "... WHERE b=2 AND a=1". An outer condition with OR is put in
            ' parentheses first: "a=1 OR c=3" gives "... WHERE b=2 AND (a=1 OR c=3)".
            sOldWhere = GetWhereClauseBySql(AddConditionToWhere)
            AddConditionToWhere = Replace(AddConditionToWhere, sOldWhere, ConcatenateExpressions(sOldWhere, ""), 1, 1)
            AddConditionToWhere = Replace(AddConditionToWhere, " WHERE ", sWhere & " AND ")
        ElseIf Contains(AddConditionToWhere, " GROUP BY ", False, 0) Then
            ' Replace with default arguments changes every " GROUP BY ", so each one gets the
            ' condition in front of it.
            AddConditionToWhere = Replace(AddConditionToWhere, " GROUP BY ", sWhere & " GROUP BY ")
        ElseIf Contains(AddConditionToWhere, " ORDER BY ", False, 0) Then
            AddConditionToWhere = Replace(AddConditionToWhere, " ORDER BY ", sWhere & " ORDER BY ")
        Else
            AddConditionToWhere = AddConditionToWhere & sWhere
        End If

    End Function

    ''' <summary>
    ''' Reads the value written after a field name in text such as "a = 'x', b = 2". It takes the
    ''' text after sField, strips a leading " = " or "=", cuts it at sValueEndsWith, and finally
    ''' removes one pair of surrounding single quotes. If sField does not occur, the result is "".
    ''' </summary>
    Public Function GetFieldValueFromSql(ByVal sSql As String _
                                      , ByVal sField As String _
                                      , Optional ByVal sValueEndsWith As String = ", ") As String

        GetFieldValueFromSql = ""

        If Contains(sSql, sField, False, 0) Then

            GetFieldValueFromSql = AfterSubstr(sSql, sField, False, 1, False, False, 1, 0)
            GetFieldValueFromSql = RemoveStartSubstrs(GetFieldValueFromSql, True, {" = ", "="})
            GetFieldValueFromSql = BeforeSubstr(GetFieldValueFromSql, sValueEndsWith, False, 1, True, True, False, 0)

            If StartsWith(GetFieldValueFromSql, "'", False) And EndsWith(GetFieldValueFromSql, "'", False) Then
                ' Mid from 2 with length Len - 2 drops exactly the first and last character, so
                ' "'x'" becomes "x".
                GetFieldValueFromSql = Mid(GetFieldValueFromSql, 2, Len(GetFieldValueFromSql) - 2)
            End If

        End If

    End Function

    ''' <summary>
    ''' oDictionary is late-bound: it must expose Keys, Items and Count, and Keys and Items must be
    ''' indexable from 0. Keys pass through Brackets with "[" and "]". Values are inserted verbatim,
    ''' so callers must supply literals already quoted, such as "'Bob'".
    ''' </summary>
    Public Function BuildSqlByDictionary(ByVal oDictionary As Object _
                                      , ByVal sDbTable As String _
                                      , Optional ByVal bInsert As Boolean = True _
                                      , Optional ByVal sWhere As String = "") As String
        Dim sFields As String
        Dim sValues As String
        Dim s As String
        Dim i As Integer
        Dim sKey As String
        Dim sValue As String
        Dim oKeys As Object
        Dim oItems As Object

        sFields = ""
        s = ""
        sValues = ""

        oKeys = oDictionary.Keys
        oItems = oDictionary.Items
        For i = 0 To oDictionary.Count - 1
            sKey = oKeys(i)
            sValue = oItems(i)

            If bInsert Then

                ' Any non-empty string compares greater than "", so a separator is added only
                ' after the first item.
                sFields = IIf(sFields > "", sFields & ", ", "") & Brackets(sKey, "[", "]")
                sValues = IIf(sValues > "", sValues & ", ", "") & sValue

            Else

                ' UPDATE form: pairs of key=value joined by ", ". WHERE is appended only when
                ' sWhere is not empty.
                s = IIf(s > "", s & ", ", "") & Brackets(sKey, "[", "]") & "=" & sValue

            End If

        Next

        If bInsert Then
            BuildSqlByDictionary = "INSERT INTO " & Brackets(sDbTable, "[", "]") & " (" & sFields & ") VALUES (" & sValues & ")"
        Else
            BuildSqlByDictionary = "UPDATE " & Brackets(sDbTable, "[", "]") & " SET " & s
            If sWhere > "" Then BuildSqlByDictionary = BuildSqlByDictionary & " WHERE " & sWhere
        End If

    End Function

    Public Function BuildInsertClauseByDictionary(ByVal oDictionary As Object _
                                      , ByVal sDbTable As String) As String
        Dim sFields As String
        Dim sValues As String
        Dim i As Integer
        Dim sKey As String
        Dim sValue As String
        Dim oKeys As Object
        Dim oItems As Object

        On Error Resume Next

        ' Unlike BuildSqlByDictionary, a Nothing dictionary or an empty table name returns "". Or
        ' evaluates both sides here.
        If oDictionary Is Nothing Or sDbTable = "" Then
            BuildInsertClauseByDictionary = ""
            Exit Function
        End If

        sFields = ""
        sValues = ""

        oKeys = oDictionary.Keys
        oItems = oDictionary.Items
        For i = 0 To oDictionary.Count - 1
            sKey = oKeys(i)
            sValue = oItems(i)

            sFields = IIf(sFields > "", sFields & ", ", "") & Brackets(sKey, "[", "]")
            sValues = IIf(sValues > "", sValues & ", ", "") & sValue

        Next

        BuildInsertClauseByDictionary = "INSERT INTO " & Brackets(sDbTable, "[", "]") & " (" & sFields & ") VALUES (" & sValues & ")"

    End Function

    ''' <summary>
    ''' Appends a condition at the very end of the text, after any ORDER BY, unlike
    ''' AddConditionToWhere. A leading "AND " or "OR " in the expression selects the connector;
    ''' otherwise AND is used. For example, "... WHERE a=1" with "OR b=2" gives "... WHERE a=1 OR
    ''' b=2", and "SELECT * FROM t" with "AND b=2" gives "SELECT * FROM t WHERE b=2".
    ''' </summary>
    Public Function AppendExpression(ByVal sFormula As String, ByVal sExpression As String) As String
        Dim sActionKey As String

        If Trim(sExpression) = "" Then
            AppendExpression = sFormula
            Exit Function
        End If

        If StartsWithAny(Trim(sExpression), {"AND ", "OR "}) Then
            ' Left 3, once trimmed, yields "AND" or "OR".
            sActionKey = Trim(Left(Trim(sExpression), 3))
        Else
            sActionKey = "AND"
        End If

        If Contains(sFormula, " WHERE ", False, 0) Then
            AppendExpression = sFormula & " " & sActionKey & " " & RemoveStartSubstrs(Trim(sExpression), False, {"WHERE ", "AND ", "OR "})
        Else
            AppendExpression = sFormula & " WHERE " & RemoveStartSubstrs(Trim(sExpression), False, {"WHERE ", "AND ", "OR "})
        End If

    End Function

    Public Function AppendCondition(ByVal sFormula As String, ByVal sExpression As String) As String
        AppendCondition = AppendExpression(sFormula, sExpression)
    End Function

    ''' <summary>
    ''' A fixed list of case-sensitive replacements. Only exact lowercase phrases with the spaces
    ''' shown are changed, so "Select" and a trailing "is null" with no space after it are
    ''' untouched. Longer phrases come first, so " is not null " is handled before " not null " and
    ''' " null ".
    ''' </summary>
    Public Function AllSqlKeywordsToUpper(ByVal sSql As String)
        On Error Resume Next

        AllSqlKeywordsToUpper = sSql
        AllSqlKeywordsToUpper = Replace(AllSqlKeywordsToUpper, "select top ", "SELECT TOP ")
        AllSqlKeywordsToUpper = Replace(AllSqlKeywordsToUpper, "select ", "SELECT ")
        AllSqlKeywordsToUpper = Replace(AllSqlKeywordsToUpper, " from ", " FROM ")
        AllSqlKeywordsToUpper = Replace(AllSqlKeywordsToUpper, " where ", " WHERE ")
        AllSqlKeywordsToUpper = Replace(AllSqlKeywordsToUpper, " order by ", " ORDER BY ")
        AllSqlKeywordsToUpper = Replace(AllSqlKeywordsToUpper, " group by ", " GROUP BY ")
        AllSqlKeywordsToUpper = Replace(AllSqlKeywordsToUpper, " having ", " HAVING ")
        AllSqlKeywordsToUpper = Replace(AllSqlKeywordsToUpper, " join ", " JOIN ")
        AllSqlKeywordsToUpper = Replace(AllSqlKeywordsToUpper, " left ", " LEFT ")
        AllSqlKeywordsToUpper = Replace(AllSqlKeywordsToUpper, " right ", " RIGHT ")
        AllSqlKeywordsToUpper = Replace(AllSqlKeywordsToUpper, " full ", " FULL ")
        AllSqlKeywordsToUpper = Replace(AllSqlKeywordsToUpper, " on ", " ON ")
        AllSqlKeywordsToUpper = Replace(AllSqlKeywordsToUpper, " as ", " AS ")
        AllSqlKeywordsToUpper = Replace(AllSqlKeywordsToUpper, "insert ", "INSERT ")
        AllSqlKeywordsToUpper = Replace(AllSqlKeywordsToUpper, " into ", " INTO ")
        AllSqlKeywordsToUpper = Replace(AllSqlKeywordsToUpper, "update ", "UPDATE ")
        AllSqlKeywordsToUpper = Replace(AllSqlKeywordsToUpper, " set ", " SET ")
        AllSqlKeywordsToUpper = Replace(AllSqlKeywordsToUpper, "delete ", "DELETE ")
        AllSqlKeywordsToUpper = Replace(AllSqlKeywordsToUpper, " not exists ", " NOT EXISTS ")
        AllSqlKeywordsToUpper = Replace(AllSqlKeywordsToUpper, " exists ", " EXISTS ")
        AllSqlKeywordsToUpper = Replace(AllSqlKeywordsToUpper, " union ", " UNION ")
        AllSqlKeywordsToUpper = Replace(AllSqlKeywordsToUpper, "create ", "CREATE ")
        AllSqlKeywordsToUpper = Replace(AllSqlKeywordsToUpper, "alter ", "ALTER ")
        AllSqlKeywordsToUpper = Replace(AllSqlKeywordsToUpper, " table ", " TABLE ")
        AllSqlKeywordsToUpper = Replace(AllSqlKeywordsToUpper, " view ", " VIEW ")
        AllSqlKeywordsToUpper = Replace(AllSqlKeywordsToUpper, " column ", " COLUMN ")
        AllSqlKeywordsToUpper = Replace(AllSqlKeywordsToUpper, " is not null ", " IS NOT NULL ")
        AllSqlKeywordsToUpper = Replace(AllSqlKeywordsToUpper, " is null ", " IS NULL ")
        AllSqlKeywordsToUpper = Replace(AllSqlKeywordsToUpper, " not null ", " NOT NULL ")
        AllSqlKeywordsToUpper = Replace(AllSqlKeywordsToUpper, " null ", " NULL ")
        AllSqlKeywordsToUpper = Replace(AllSqlKeywordsToUpper, " distinct ", " DISTINCT ")
        AllSqlKeywordsToUpper = Replace(AllSqlKeywordsToUpper, " distinctrow ", " DISTINCTROW ")

    End Function

    ''' <summary>
    ''' Returns the first letter from a to k that never appears as " x." in the text, or "" when all
    ''' eleven do. For example, "SELECT a.id, b.n FROM t a JOIN u b" gives "c". A prefix not
    ''' preceded by a space, as in "(a.id", does not count as a use.
    ''' </summary>
    Public Function GetFreeAliasBySql(ByVal sSql As String)
        On Error Resume Next

        GetFreeAliasBySql = ""
        If Not sSql Like "* a.*" Then
            GetFreeAliasBySql = "a"
        ElseIf Not sSql Like "* b.*" Then
            GetFreeAliasBySql = "b"
        ElseIf Not sSql Like "* c.*" Then
            GetFreeAliasBySql = "c"
        ElseIf Not sSql Like "* d.*" Then
            GetFreeAliasBySql = "d"
        ElseIf Not sSql Like "* e.*" Then
            GetFreeAliasBySql = "e"
        ElseIf Not sSql Like "* f.*" Then
            GetFreeAliasBySql = "f"
        ElseIf Not sSql Like "* g.*" Then
            GetFreeAliasBySql = "g"
        ElseIf Not sSql Like "* h.*" Then
            GetFreeAliasBySql = "h"
        ElseIf Not sSql Like "* i.*" Then
            GetFreeAliasBySql = "i"
        ElseIf Not sSql Like "* j.*" Then
            GetFreeAliasBySql = "j"
        ElseIf Not sSql Like "* k.*" Then
            GetFreeAliasBySql = "k"
        End If

    End Function

    ''' <summary>
    ''' Deletes every parenthesized group, parentheses included, scanning for "(" left to right. For
    ''' example, "f(a(b)c) x" gives "f x". With bDontTouchSurroundParenthesis set, a pair wrapping
    ''' the whole text is taken off first and put back after.
    ''' </summary>
    Public Function RemoveContentInParentheses(ByVal sText As String, Optional ByVal bDontTouchSurroundParenthesis As Boolean = False) As String
        Dim sResult As String
        Dim sNearest As String
        Dim i As Integer
        Dim iPos As Integer
        Dim iClose As Integer

        On Error Resume Next

        sResult = sText

        If IsInParenthesis(sText, "(", ")", False, False) And bDontTouchSurroundParenthesis Then
            sResult = RemoveParentheses(sResult, "(", ")")
        End If

        For i = 0 To 32766
            ' iPos starts at 0. After each removal it is moved back one place, so the same spot is
            ' checked again on the next pass. The loop is capped at 32767 passes.
            iPos = InStr(iPos + 1, sResult, "(", CompareMethod.Text)
            If iPos > 0 Then

                sNearest = GetNearestSubstr(Mid(sResult, iPos + 1), {"(", ")"})

                ' If a ")" comes next, the group is removed directly. If a "(" comes next, the
                ' nested part from that inner "(" is cleaned recursively, and the outer group is
                ' then seen again with its inner group already removed. If neither comes next,
                ' nothing changes and the scan moves on.
                If sNearest = ")" Then
                    iClose = InStr(iPos + 1, sResult, ")")
                    sResult = Left(sResult, iPos - 1) & Mid(sResult, iClose + 1)
                    iPos = iPos - 1

                ElseIf sNearest = "(" Then
                    iClose = InStr(iPos + 1, sResult, "(")
                    sResult = Left(sResult, iClose - 1) & RemoveContentInParentheses(Mid(sResult, iClose), False)
                    iPos = iPos - 1
                End If

            Else
                Exit For
            End If
        Next

        If IsInParenthesis(sText, "(", ")", False, False) And bDontTouchSurroundParenthesis Then
            sResult = "(" & Trim(sResult) & ")"
        End If

        RemoveContentInParentheses = Trim(sResult)

    End Function

End Module
