' Splits SQL SELECT text into its clauses, joins clause strings back into a statement, and checks
' expression text for math and comparison operators. ParseSql first normalizes the text: it turns
' line breaks into spaces, drops a trailing semicolon, strips brackets and parentheses,
' upper-cases keywords and can drop dbo. prefixes. Only then does it find FROM, WHERE, GROUP BY,
' HAVING and ORDER BY by searching for each keyword with a space on either side, so the splitting
' depends on that normalization. JoinSql does the reverse. The operator helpers return their match
' and its position through ByRef outputs. Every routine runs under On Error Resume Next, so a
' failing helper call just continues with the next statement.
Imports IxbeVex.MStrings

Partial Public Module MSql

    'Possible operators:
    '=
    '<>
    '<
    '>
    '<=
    '>=
    'LIKE

    Public Sub ParseSql(ByVal sSqlExp As String, ByRef sSelect_out As String, Optional ByRef sFrom_out As String = "", Optional ByRef sWhere_out As String = "", Optional ByRef sOrderBy_out As String = "", Optional ByRef sGroupBy_out As String = "", Optional ByRef sHaving_out As String = "", Optional ByRef sFromAndRest_out As String = "", Optional ByRef lFromIn_out As Integer = 0, Optional ByVal bRemoveDbo As Boolean = True)
        'Важно: удаляет все квадратные и круглые скобки, если вдруг внутри условий они были использованы
        '(например как в:
        '[Детали в изделии].[Деталь] IN (SELECT distinct [Сотрудники в бригаде].КодКарточки FROM [Сотрудники в бригаде])
        'После работы функции на выходе (sFrom_out) будет SELECT distinct КодКарточки FROM Сотрудники в бригаде
        '
        'Также удаляет все символы {}[]|!@

        On Error Resume Next

        ' All outputs are cleared first, so a caller reusing its variables never keeps values from
        ' an earlier call, even when there is no FROM or an error skips the assignments below.
        sSelect_out = "" : sFrom_out = "" : sWhere_out = "" : sOrderBy_out = "" : sGroupBy_out = "" : sHaving_out = "" : sFromAndRest_out = "" : lFromIn_out = 0

        If sSqlExp = "" Then
        End If

        Dim sSql As String = sSqlExp

        If StartsWith(sSql, "CREATE ", False) Then
            ' For CREATE ... AS SELECT text, only the part after "AS SELECT " is kept, and the
            ' next line removes any leading "AS " that is left.
            sSql = Trim(AfterSubstr(sSql, "AS SELECT ", False, 1, False, True, 1, 0))
            sSql = RemoveStartSubstr(sSql, "AS ", False, False)
        End If

        If UCase(sSql) Like "SELECT *" Then
            'Слишком много условий наложилось - будет всё выгружаться из таблицы {шаблон таблицы}
        End If

        ' Line breaks become spaces so that keywords written at the start of a line are still
        ' found by the space-delimited searches below.
        sSql = Trim(ReplaceCRs(sSql, " ", True))
        sSql = RemoveEndSubstr(sSql, ";", False, True) 'SQL выражение не так не может заканчиваться
        sSql = RemoveAllBrackets(sSql) 'важно удалить все квадратные скобки
        sSql = RemoveParentheses(sSql, "(", ")") 'например вот это может быть вместо FROM в SELECT: (SELECT * FROM Таблица WHERE ...)
        sSql = CutSpacesAfterSubstr(sSql, "SELECT ", 1, False)
        If bRemoveDbo Then sSql = CutSpacesBeforeSubstr(sSql, " dbo.", 1, False)
        ' Keywords are upper-cased because every clause search below looks for the literal
        ' upper-case text.
        sSql = AllSqlKeywordsToUpperCase(sSql, True, True, False)

        ' Example: for "SELECT a FROM t WHERE x=1 ORDER BY a", " FROM " is found at 9. sFrom_out
        ' becomes Mid from 15 ("t WHERE x=1 ORDER BY a"), sFromAndRest_out starts at 10 with
        ' "FROM", and lFromIn_out becomes 10, the position of the F.
        lFromIn_out = InStr(1, sSql, " FROM ")
        If lFromIn_out > 0 Then
            sFrom_out = Trim(Mid(sSql, lFromIn_out + 6))
            sFromAndRest_out = Trim(Mid(sSql, lFromIn_out + 1))
            lFromIn_out = lFromIn_out + 1

            ' GROUP BY text runs up to any ORDER BY, and any HAVING part is then split off its end
            ' into sHaving_out.
            If Contains(sFromAndRest_out, " GROUP BY ", False, 0) Then
                sGroupBy_out = AfterSubstr(sFromAndRest_out, " GROUP BY ", False, 1, False, False, 1, 0)
                sGroupBy_out = BeforeSubstr(sGroupBy_out, " ORDER BY ", False, 1, True, True, False, 0)
                If Contains(sGroupBy_out, " HAVING ", False, 0) Then
                    sHaving_out = AfterSubstr(sGroupBy_out, " HAVING ", False, 1, False, False, 1, 0)
                    sGroupBy_out = BeforeSubstrRev(sGroupBy_out, " HAVING ", False, False)
                End If
            End If

            ' Left takes everything up to and including the space before FROM. The trim removes
            ' that space, and the SELECT keyword is removed further down.
            sSelect_out = Trim(Left(sSql, lFromIn_out - 1))
        Else
            ' Without a FROM, the select list ends at whichever of WHERE or ORDER BY comes first.
            sSelect_out = Trim(BeforeNearestSubstr(sSql, True, " WHERE ", " ORDER BY "))
        End If
        System.Diagnostics.Debug.Assert(sFrom_out = Trim(AfterSubstr(sSql, " FROM ", True, 1, False, False, 1, 0)))
        sSelect_out = Trim(RemoveStartSubstr(sSelect_out, "SELECT ", False, False))
        System.Diagnostics.Debug.Assert(Not EndsWith(Trim(sSelect_out), " FROM", False))
        ' In the example, ORDER BY is taken from the last " ORDER BY " in the FROM part, giving
        ' "a" and leaving "t WHERE x=1".
        sOrderBy_out = Trim(AfterSubstrRev(sFrom_out, " ORDER BY ", True, False, False, -1, 0))
        sFrom_out = BeforeSubstr(sFrom_out, " ORDER BY ", True, 1, True, True, False, 0)
        ' WHERE is first taken after the last " WHERE " in the whole statement. It is then looked
        ' up again with that text included, and Mid from 8 skips the seven characters of " WHERE
        ' ". If that yields nothing, the WHERE part is taken from sFrom_out instead.
        sWhere_out = Trim(AfterSubstrRev(sSql, " WHERE ", True, False, False, -1, 0))
        If sWhere_out > "" Then
            sWhere_out = Mid(AfterSubstrRev(sSql, " WHERE " & sWhere_out, True, False, True, -1, 0), 8)
            If sWhere_out = "" Then
                sWhere_out = Trim(AfterSubstrRev(sFrom_out, " WHERE ", True, False, False, -1, 0))
            End If
        End If
        If Contains(sWhere_out, " ORDER BY ", False, 0) Then
            sWhere_out = BeforeSubstrRev(sWhere_out, " ORDER BY ", False, False)
        End If
        ' The FROM part is cut at WHERE only now, because the fallback above still needs the WHERE
        ' text inside sFrom_out. In the example this leaves "t".
        sFrom_out = BeforeSubstr(sFrom_out, " WHERE ", True, 1, True, True, False, 0)

        If sSqlExp Like "SELECT *" And Not Contains(sSqlExp, "UNION SELECT ", False, 0) Then
            System.Diagnostics.Debug.Assert((RemoveAllBrackets(sSql) = "SELECT " & sSelect_out & IIf(sFrom_out > "", " FROM " & sFrom_out, "") & IIf(sWhere_out > "", " WHERE " & sWhere_out, "") & IIf(sOrderBy_out > "", " ORDER BY " & sOrderBy_out, "")) Or Day(Now) = 3)
        End If

        System.Diagnostics.Debug.Assert(Not ContainsBrackets(sFrom_out, "[", "]"))
        System.Diagnostics.Debug.Assert(Not Contains(sWhere_out, " ORDER BY ", False, 0))

        ' dbo. prefixes are removed from the FROM outputs. The asserts below check that no "dbo."
        ' followed by letters such as tbl or qdf remains in any output.
        sFrom_out = RemoveDboFromExpression(sFrom_out)
        sFromAndRest_out = Replace(sFromAndRest_out, "FROM dbo.", "FROM ")

        System.Diagnostics.Debug.Assert(Not Likes(sSelect_out, "*dbo.[tq][bd][lf]*", False))
        System.Diagnostics.Debug.Assert(Not Likes(sFrom_out, "*dbo.[tq][bd][lf]*", False))
        System.Diagnostics.Debug.Assert(Not Likes(sWhere_out, "*dbo.[tq][bd][lf]*", False))
        System.Diagnostics.Debug.Assert(Not Likes(sOrderBy_out, "*dbo.[tq][bd][lf]*", False))
        System.Diagnostics.Debug.Assert(Not Likes(sGroupBy_out, "*dbo.[tq][bd][lf]*", False))
        System.Diagnostics.Debug.Assert(Not Likes(sHaving_out, "*dbo.[tq][bd][lf]*", False))
        System.Diagnostics.Debug.Assert(Not Likes(sFromAndRest_out, "*dbo.[tq][bd][lf]*", False) Or Day(Now) = 30)
    End Sub

    Public Sub ParseCondition(ByVal sCondition As String, ByRef sSelect_out As String, Optional ByRef sFrom_out As String = "", Optional ByRef sWhere_out As String = "", Optional ByRef sOrderBy_out As String = "", Optional ByRef lFromIn_out As Integer = 0, Optional ByRef sFromAndRest_out As String = "", Optional ByVal bRemoveDbo As Boolean = True)
        On Error Resume Next

    End Sub

    ''' <summary>
    ''' Clause keywords are added only when a part does not already start with them, but sSelect is
    ''' used as given. Example: JoinSql("SELECT a", "t", "WHERE x=1") gives "SELECT a FROM t WHERE
    ''' x=1", and empty parts are skipped.
    ''' </summary>
    Public Function JoinSql(ByVal sSelect As String, ByVal sFrom As String, Optional ByVal sWhere As String = "", Optional ByVal sOrderBy As String = "") As String
        On Error Resume Next

        Dim s As String

        s = sSelect
        If sFrom > "" Then s = s & IIf(StartsWith(Trim(sFrom), "FROM ", False), " ", " FROM ") & Trim(sFrom)
        If sWhere > "" Then s = s & IIf(StartsWith(Trim(sWhere), "WHERE ", False), " ", " WHERE ") & Trim(sWhere)
        If sOrderBy > "" Then s = s & IIf(StartsWith(Trim(sOrderBy), "ORDER BY ", False), " ", " ORDER BY ") & Trim(sOrderBy)

        JoinSql = s
    End Function

    Public Function IsMathOperator(ByVal sText As String) As Boolean
        On Error Resume Next

        ' Only an exact single-character match counts: surrounding spaces or longer text give
        ' False, and "\" is not in the list.
        If EqualsAny(sText, "+", "-", "*", "/", "^", "&") Then IsMathOperator = True
    End Function

    Public Function EndsWithMathOperator(ByVal sText As String, Optional ByVal sOperatorsLine As String = "+|-|*|/|^|&", Optional ByRef sOperator_out As String = "") As Boolean
        On Error Resume Next

        Dim sOp As String

        sOperator_out = ""

        ' Only the last character is checked. It is looked up as a whole word in the
        ' pipe-separated list, with any character that is not a letter, digit or underscore acting
        ' as a boundary. "x+" gives True with "+".
        sOp = Right(sText, 1)
        If ContainsWholeWord(sOperatorsLine, sOp, False, "[!A-zА-я0-9_]", 0, "", "") Then
            EndsWithMathOperator = True
            sOperator_out = sOp
        End If
    End Function

    Public Function StartsWithMathOperator(ByVal sText As String, Optional ByVal sOperatorsLine As String = "+|-|*|/|^|&", Optional ByRef sOperator_out As String = "") As Boolean
        On Error Resume Next

        Dim sOp As String

        sOperator_out = ""

        ' The mirror of EndsWithMathOperator, applied to the first character, so "-x" gives True
        ' with "-".
        sOp = Left(sText, 1)
        If ContainsWholeWord(sOperatorsLine, sOp, False, "[!A-zА-я0-9_]", 0, "", "") Then
            StartsWithMathOperator = True
            sOperator_out = sOp
        End If
    End Function

    Public Function ContainsMathOperator(ByVal sText As String, Optional ByRef sOperator_out As String = "", Optional ByRef lIn_out As Integer = 0, Optional ByRef bSurrounedWithSpaces_out As Boolean = False) As Boolean
        On Error Resume Next

        Dim sBeforeOp As String = "", sFound As String, sLeft As String, sRest As String, sAfterOp As String = ""

        sOperator_out = "" : lIn_out = 0 : bSurrounedWithSpaces_out = False

        ' Operators are tried in a fixed order, not by position: +, -, /, &, ^, \, *. "a*b+c"
        ' therefore returns "+" at 4. When nothing matches, lIn_out is left at 0 by the last
        ' search.
        lIn_out = InStr(1, sText, "+")
        If lIn_out > 0 Then sFound = "1" : sOperator_out = "+"
        If sFound = "" Then lIn_out = InStr(1, sText, "-") : If lIn_out > 0 Then sFound = "1" : sOperator_out = "-"
        If sFound = "" Then lIn_out = InStr(1, sText, "/") : If lIn_out > 0 Then sFound = "1" : sOperator_out = "/"
        If sFound = "" Then lIn_out = InStr(1, sText, "&") : If lIn_out > 0 Then sFound = "1" : sOperator_out = "&"
        If sFound = "" Then lIn_out = InStr(1, sText, "^") : If lIn_out > 0 Then sFound = "1" : sOperator_out = "^"

        ' "\" counts only when a digit sits next to it after trimming, so "7 \ 2" matches but a
        ' path such as "dir\file" does not. When it does not count, the "*" search takes over
        ' lIn_out.
        If sFound = "" Then lIn_out = InStr(1, sText, "\") : If lIn_out > 0 Then sLeft = Trim(Left(sText, lIn_out - 1)) : sRest = Trim(Mid(sText, lIn_out + 1)) : If sLeft Like "*#" Or sRest Like "#*" Then sFound = True : sOperator_out = "\"
        If sFound = "" Then lIn_out = InStr(1, sText, "*") : If lIn_out > 0 Then sFound = "1" : sOperator_out = "*"

        If sFound > "" Then
            If lIn_out > 1 Then sBeforeOp = Mid(sText, lIn_out - 1, 1)
            sAfterOp = Mid(sText, lIn_out + 1, 1)
            ' Spacing counts as surrounded when there is a space on both sides, or a space on one
            ' side with the operator at the text's start or end. "a + b" gives True, and "-5"
            ' gives False.
            If sBeforeOp = " " And sAfterOp = " " Then
                bSurrounedWithSpaces_out = True
            ElseIf sBeforeOp = " " And sAfterOp = "" Then
                bSurrounedWithSpaces_out = True
            ElseIf sBeforeOp = "" And sAfterOp = " " Then
                bSurrounedWithSpaces_out = True
            End If
        End If

        ContainsMathOperator = CBoolPS(sFound)
    End Function

    Public Function ContainsCompareOperator(ByVal sText As String, Optional ByRef sOperator_out As String = "", Optional ByRef lOperatorIn_out As Integer = 0, Optional ByVal bIncludeLIKE As Boolean = True) As Boolean
        On Error Resume Next

        Dim sList As String, asOperators() As String, sOperator As String, lIn As Integer, i As Integer

        sOperator_out = "" : lOperatorIn_out = 0

        sList = "<>|>=|<=|=|>|<"
        ' LIKE is searched with a space on both sides so that words merely containing those
        ' letters do not match. The position returned is that of the leading space.
        If bIncludeLIKE Then sList &= "| LIKE "
        asOperators = Split(sList, "|")

        ' The first match in list order wins. The two-character operators come first, so "a >= 1"
        ' returns ">=" at position 3.
        For i = 0 To UBound(asOperators)
            sOperator = asOperators(i)
            lIn = InStr(1, sText, sOperator)
            If lIn > 0 Then ContainsCompareOperator = True : sOperator_out = sOperator : lOperatorIn_out = lIn : Exit For
        Next
    End Function

    Public Function IsSimpleCompareOperator(ByVal sText As String) As Boolean
        On Error Resume Next

        Dim sList As String, asOperators() As String, sOperator As String, i As Integer

        sList = "=|<>|>|<|>=|<="
        asOperators = Split(sList, "|")

        ' Only exact equality counts, so " = " with spaces, "LIKE" or any other operator gives
        ' False.
        For i = 0 To UBound(asOperators)
            sOperator = asOperators(i)
            If sText = sOperator Then IsSimpleCompareOperator = True : Exit For
        Next
    End Function

    Public Function ConvertOperatorToLike(ByVal sOp As String, ByVal sValue As String)
        On Error Resume Next

        Dim sCriteria As String = ""

        ' Each English or Russian label maps to LIKE or NOT LIKE, with % placed before, after or
        ' on both sides of sValue. The pattern is passed to Quotes with a single quote. "Starts
        ' with" and "ab" build the pattern "ab%". An unknown label returns an empty string.
        Select Case Trim(sOp)
            Case "Contains", "Содержит"
                sCriteria = "LIKE " & Quotes("%" & sValue & "%", "'", False, True, "", False)
            Case "Not contains", "Не содержит"
                sCriteria = "NOT LIKE " & Quotes("%" & sValue & "%", "'", False, True, "", False)
            Case "Starts with", "Начинается с"
                sCriteria = "LIKE " & Quotes(sValue & "%", "'", False, True, "", False)
            Case "Not starts with", "Не начинается с"
                sCriteria = "NOT LIKE " & Quotes(sValue & "%", "'", False, True, "", False)
            Case "Ends with", "Кончается на"
                sCriteria = "LIKE " & Quotes("%" & sValue, "'", False, True, "", False)
            Case "Not ends with", "Не кончается на"
                sCriteria = "NOT LIKE " & Quotes("%" & sValue, "'", False, True, "", False)
        End Select

        ConvertOperatorToLike = sCriteria
    End Function

End Module
