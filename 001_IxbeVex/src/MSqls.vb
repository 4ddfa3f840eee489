' Pulls pieces out of SQL text and rewrites it by plain string handling rather than by a parser.
' It gets the first table name of a statement, returns the FROM clause through ParseSql, and sorts
' text into SQL commands, action queries, SELECT queries and DELETE queries. It also finds the
' field a subquery feeds, splits a select list into fields, and replaces the WHERE clause, the
' SELECT list or the TOP count. GetFieldForSubquery builds on GetArrayOfFields and
' GetFromClauseTable. Many helpers first mask the text inside parentheses, so commas, FROM or
' WHERE inside subqueries are ignored while positions still line up with the original text. Most
' functions use On Error Resume Next, so a failing helper leaves a partial or empty result instead
' of raising.
Option Explicit On

Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic
Imports VB = Microsoft.VisualBasic

Partial Public Module MSql

#Region "Main/Large Public Functions: GetFromClause, ParseSql, ExtractSqlValues, ChangeSqlValue, AddSqlValue, ArrangeSql"

    ''' <summary>
    ''' Returns the first table name of sSql. The text is normalized first, then one branch is
    ''' picked by the shape of the statement: CREATE/ALTER, INSERT INTO, UPDATE, SELECT * FROM, FROM
    ''' ( ... JOIN, FROM followed by a name matching [tq][bd][lf] (bare, bracketed or lower-case
    ''' "from"), and otherwise the first word after a top-level FROM. Branches are tested in that
    ''' order, so the first matching shape decides the result.
    ''' </summary>
    Public Function GetFromClauseTable( _
                        sSql As String, _
                        Optional ByVal bAllowPrepareSql As _
                        Boolean = True) As String
        ' Any error in a helper leaves the variable as it was and execution goes on, so the
        ' function can return a partial name or "".
        On Error Resume Next

        If sSql = "" Then
            Return ""
        End If

        Dim sSqlClean As String
        Dim sFromClauseTable As String

        sSqlClean = sSql
        ' clean sSql:
        sSqlClean = CleanSql(sSqlClean)

        ' Each " dbo." and " sys." prefix becomes a plain space, so the table name directly
        ' follows the keyword that precedes it.
        sSqlClean = ReplaceSubstrs(sSqlClean, True, " ", " dbo.", _
            " sys.")

        sSqlClean = ReplaceAllSubstr(sSqlClean, " FROM (", " FROM ", _
            False, 99)

        ' Parenthesized content is removed only when a " FROM " still remains outside parentheses.
        ' A statement wholly wrapped in parentheses would otherwise lose its FROM clause.
        If Contains(RemoveContentInParenthesis(sSqlClean, False), " FROM ") Then
            sSqlClean = RemoveContentInParenthesis(sSqlClean, False)
        End If

        If bAllowPrepareSql Then
            sSqlClean = ArrangeSql(sSqlClean, False, True, True)
        End If

        If StartsWithAny(sSqlClean, "CREATE ", "ALTER ") Then
            ' Both prefixes are six characters ("CREATE" without its space, "ALTER " with it), so
            ' Mid from 7 lands right after the keyword and Trim drops any leftover space.
            sFromClauseTable = Trim(Mid(sSqlClean, 7))
            ' The object kind TABLE or VIEW is stripped. The name then ends at the nearest space
            ' or "]", and a leading "[" is dropped, so "TABLE [tblX] (id int)" yields "tblX".
            sFromClauseTable = RemoveStartSubstrs(sFromClauseTable, False, "TABLE", "VIEW")

            sFromClauseTable = BeforeNearestSubstr(sFromClauseTable, True, " ", "]")
            sFromClauseTable = _
                RemoveStartSubstr(sFromClauseTable, "[", True)
        ElseIf StartsWith(sSqlClean, "INSERT INTO ") Then
            ' Mid from 13 skips the 12 characters of "INSERT INTO ".
            sFromClauseTable = Trim(Mid(sSqlClean, 13))

            sFromClauseTable = GetStartingFieldInExp(sFromClauseTable) ' InsertDbTable
        ElseIf StartsWith(sSqlClean, "UPDATE ") Then
            ' Mid from 8 skips the 7 characters of "UPDATE ".
            sFromClauseTable = Trim(Mid(sSqlClean, 8))

            sFromClauseTable = GetStartingWord(sFromClauseTable)
        ElseIf UCase(Left(sSqlClean, 14)) = "SELECT * FROM " Then
            ' Mid from 15 skips the 14 characters of "SELECT * FROM ". The rest is cut at " WHERE
            ' ", reduced to its first word, and then to the text between brackets.
            sFromClauseTable = Trim(Mid(sSqlClean, 15))
            sFromClauseTable = _
                BeforeSubstr(sFromClauseTable, " WHERE ")
            sFromClauseTable = GetStartingWord(sFromClauseTable)
            sFromClauseTable = AfterAndBeforeSubstr(sFromClauseTable, _
                               "[", "]")
        ElseIf sSqlClean Like "* FROM (* JOIN *" Then
            ' table is first word in join expression:
            sFromClauseTable = AfterSubstr(sSqlClean, " FROM (", True)

            sFromClauseTable = RemoveAllStartSubstrs( _
                    sFromClauseTable, True, "(")

            sFromClauseTable = GetStartingWord(sFromClauseTable)
        ElseIf LikesAny(sSqlClean, True, "* FROM [tq][bd][lf]*") Then
            sFromClauseTable = AfterPattern(sSqlClean, " FROM [tq][bd][lf]")
            sFromClauseTable = Trim(RemoveStartSubstr( _
                Trim(sFromClauseTable), "FROM", False))

            sFromClauseTable = GetStartingWord(sFromClauseTable)
        ElseIf LikesAny(sSqlClean, False, "* FROM [[][tq][bd][lf]*") Then
            sFromClauseTable = AfterPattern(sSqlClean, " FROM [[][tq][bd][lf]")
            sFromClauseTable = Trim(RemoveStartSubstr( _
                Trim(sFromClauseTable), "FROM", False))

            sFromClauseTable = AfterAndBeforeSubstr( _
                sFromClauseTable, "[", "]")
        ElseIf LikesAny(sSqlClean, False, "* from [tq][bd][lf]*") Then
            sFromClauseTable = AfterPattern(sSqlClean, " from [tq][bd][lf]", False)
            sFromClauseTable = Trim(RemoveStartSubstr( _
                Trim(sFromClauseTable), "from", False))

            sFromClauseTable = GetStartingWord(sFromClauseTable)
        Else
            ' from clause is not specified as a string at start of
            ' the query, search for other query components:
            sFromClauseTable = _
                ReplaceContentInParenthesesWithChars(sSqlClean, True)

            Debug.Assert(SubstringCount(sFromClauseTable, "FROM ") <= 1 Or _
                Contains(sFromClauseTable, "UNION "))

            sFromClauseTable = Trim(AfterSubstr( _
                sFromClauseTable, "FROM "))

            sFromClauseTable = GetStartingWord(sFromClauseTable)
        End If

        ' A bracketed name is cut at its closing bracket and may keep inner spaces, e.g. "[Order
        ' Details] AS d" gives "Order Details". A bare name ends at the first space, CR, LF,
        ' semicolon or comma, so "tblA,tblB" gives "tblA".
        If StartsWith(sFromClauseTable, "[") Then
            sFromClauseTable = Mid(BeforeSubstr( _
                sFromClauseTable, "]"), 2)

        Else
            sFromClauseTable = _
                BeforeNearestSubstr(sFromClauseTable, True, _
                " ", vbCr, vbLf, ";", ",")
        End If

        ' Final cleanup removes leftover brackets, parentheses and a trailing ")" that the branch
        ' cuts can leave behind.
        sFromClauseTable = MyTrim(RemoveBrackets( _
            RemoveParentheses(sFromClauseTable)))
        sFromClauseTable = RemoveEndSubstrs(sFromClauseTable, False, ")")

        GetFromClauseTable = sFromClauseTable

    End Function


    ' Purpose   : return the from clause of sSql.
    Public Function GetFromClause( _
                        sSql As String, _
                        Optional ByRef sSelect_out As String = "") As String
        On Error Resume Next

        Dim sFrom As String = ""
        Dim sWhere As String = ""
        Dim sOrderBy As String = ""
        Dim sGroupBy As String = ""
        Dim sHaving As String = ""
        Dim sFromAndRest As String = ""
        Dim lFromIn As Integer = 0

        ' Delegates the whole split to ParseSql and keeps only the FROM part. The SELECT part
        ' reaches the caller through sSelect_out, and the other clauses are discarded.
        ParseSql(sSql, sSelect_out, _
                sFrom, sWhere, _
                sOrderBy, sGroupBy, sHaving, _
                sFromAndRest, lFromIn, _
                True)

        GetFromClause = sFrom

    End Function


    '************************ Determine Sql Kind *************************

    ' Params    : sFirstSqlWord_out is set by the function.
    '
    Public Function IsSqlCommand(sString As String, _
                            Optional ByVal bOrMsgBox As _
                            Boolean = True, _
                            Optional ByRef sFirstSqlWord_out As _
                            String = "") As Boolean
        On Error Resume Next

        ' Acts as a three-state flag: "" means undecided, "0" not SQL, "1" SQL. Once a step sets
        ' "0" or "1", later checks are skipped, and CBoolPS turns the flag into the result.
        Dim sCalcSql As String = ""
        Dim sTmp As String

        sFirstSqlWord_out = ""

        ' normalize sString:
        sTmp = sString
        ' remove starting parenthesis:
        sTmp = RemoveStartSubstr(MyTrim(sTmp), "(", True)
        sTmp = RemoveAllQuotes(sTmp)
        ' Text wrapped in double quotes is unwrapped before testing. Text starting with an
        ' apostrophe is treated as a code comment and marked as not SQL.
        If sTmp Like """*" Then
            sTmp = RemoveOuterDblQuotes(sTmp)
        ElseIf StartsWithApostrophe( _
                sTmp) Then
            sCalcSql = "0"
        End If

        ' identifies "DIM A" as a basic Vba code:
        If StartsWith(sString, "Dim ") Then
            sCalcSql = "0"
        End If

        If sCalcSql = "" Then
            ' The keyword list is pipe-separated. A leading keyword marks SQL and reports the
            ' matched word in sFirstSqlWord_out.
            If StartsWithAnySubstrOfLine(sTmp, _
                        "SELECT|" & _
                        "INSERT|" & _
                        "UPDATE|" & _
                        "DELETE|" & _
                        "CREATE|" & _
                        "ALTER|" & _
                        "DROP|" & _
                        "TRUNCATE|" & _
                        "TRANSFORM|" & _
                        "PIVOT", _
                        "|", sFirstSqlWord_out) Then
                sCalcSql = "1"
            ElseIf ContainsAnySubstrOfLine(sTmp, False, _
                        "SELECT|" & _
                        "INSERT|" & _
                        "UPDATE|" & _
                        "DELETE FROM|" & _
                        "CREATE|" & _
                        "ALTER|" & _
                        "DROP|" & _
                        "TRUNCATE|" & _
                        "TRANSFORM|" & _
                        "PIVOT", _
                        "|", True, , sFirstSqlWord_out) Then
                ' Text beginning with "<" is rejected even when it contains a keyword.
                If StartsWithAny(sTmp, "<") Then
                    ' a string starting with "<" is not an sql command:
                    sCalcSql = "0"
                Else
                    sCalcSql = "1"
                End If
            ElseIf bOrMsgBox Then
                ' With bOrMsgBox set, a MsgBox( call is also counted as an SQL command.
                If StartsWith(sTmp, "MsgBox(") Then
                    Debug.Assert(Day(Now) = 12)
                    sCalcSql = "1"
                End If
            End If
        End If

        IsSqlCommand = CBoolPS(sCalcSql)

    End Function

    ' Purpose: indicate if sString is an action query, and get its first word.
    Public Function IsActionQuery( _
                        ByVal sString As _
                        String, _
                        Optional ByRef sFirstWord_out As _
                        String = "") As Boolean
        On Error Resume Next

        sFirstWord_out = ""

        ' remove parenthesis before command and get first word:
        sFirstWord_out = BeforeSpace(RemoveStartSubstr(sString, "(", True))

        If LikesAny(sFirstWord_out, False, _
                "INSERT", _
                "UPDATE", _
                "DELETE", _
                "CREATE", _
                "ALTER", _
                "DROP", _
                "TRUNCATE", _
                "SET") Then
            IsActionQuery = True
        End If

    End Function

    ' Purpose   : indicate if a string is "SELECT FROM" query.
    Public Function IsSelectQuery( _
                        sString As String, _
                        Optional ByRef bAsterisk_out As Boolean = False, _
                        Optional ByRef iFieldsCount_out As Integer = 0, _
                        Optional ByRef sSelectClause_out As String = "") As Boolean
        Dim lPos As Integer
        Dim sSelect As String
        Dim sTmp As String

        bAsterisk_out = False
        iFieldsCount_out = 0
        sSelectClause_out = ""

        ' remove leading "FORMULA:" and parenthesis, then trim:
        If StartsWithAny(Trim(RemoveStartSubstrs(sString, True, "FORMULA:", "(")), "SELECT") Then
            ' the column starts with [Formula: SELECT:

            IsSelectQuery = True

            ' extract sSelect from sString:
            sSelect = Trim(AfterSubstr(sString, "SELECT "))
            sSelect = Trim(BeforeSubstr(sSelect, "FROM "))
            sSelectClause_out = sSelect

            If sSelect = "*" Then
                bAsterisk_out = True

            Else
                ' Parentheses and quoted text are masked so their commas are not counted. For
                ' example "a, Nz(b,0), 'x,y'" keeps one top-level comma and reports 2 fields. An
                ' empty select list still counts as 1.
                sTmp = ReplaceContentInParenthesesWithChars(sSelect)
                ' replace content in quotes
                ' (to avoid counting commas in quotes):
                sTmp = ReplaceContentInQuotesWithChars(sTmp)

                lPos = SubstringCount(sTmp, ",")
                iFieldsCount_out = lPos + 1
            End If
        End If

    End Function


    ' Purpose   : indicate if a string is "DELETE" query.
    Public Function IsDeleteQuery( _
                        sString As String, _
                        Optional ByRef sDbTable_out As String = "") As Boolean
        On Error Resume Next

        sDbTable_out = ""

        If StartsWithAny(Trim( _
                RemoveStartSubstrs(sString, True, "FORMULA:", "(")), "DELETE FROM ") Then
            ' the column starts with [Formula: DELETE FROM:

            IsDeleteQuery = True

            ' Mid 13 skips the 12 characters of "DELETE FROM " once the leading prefix is
            ' stripped.
            sDbTable_out = GetStartingDbTableInExp( _
                Trim(Mid(Trim(RemoveStartSubstrs(sString, True, "FORMULA:", "(")), 13)))
        End If

    End Function

    ' Purpose: return sSubquery's corresponding field in sSql.
    Public Function GetFieldForSubquery(ByVal sSql As String, _
                        sSubquery As String, _
                        Optional ByRef sTableOfField_out As String = "") As String
        On Error Resume Next

        Dim arrFields() As String, arrValues() As String
        Dim i As Integer, j As Integer, iPos As Integer
        Dim sCurrField As String, sCurrValue As String
        Dim sCurrEndWord As String, sCurrParentWord As String
        Dim sSqlType As String, sCalcSql As String
        Dim sFieldName As String = ""

        sTableOfField_out = ""

        ' The statement type is the uppercased first word. INSERT, UPDATE and SELECT each have a
        ' branch; DELETE and any other type leave the field name empty.
        sSqlType = UCase(BeforeSubstr(sSql, " "))

        If sSqlType = "INSERT" Then

            ' The first "(" opens the INSERT column list, and GetClosingParenthesisIn finds its
            ' match. What follows the list is either a VALUES list or a SELECT.
            iPos = InStr(sSql, "(")
            If iPos > 0 Then
                j = GetClosingParenthesisIn(sSql, iPos)

                sCurrField = Trim(Mid(sSql, iPos + 1, j - iPos - 1))
                sCurrParentWord = MyTrim(Mid(sSql, j + 1))

                If StartsWith(sCurrParentWord, "VALUES (") Then
                    ' values must start after "VALUES (":
                    sCurrParentWord = Trim(Mid(sCurrParentWord, 9))
                    sCurrParentWord = Trim(RemoveEndSubstr(sCurrParentWord, _
                        ")"))

                ElseIf StartsWith(sCurrParentWord, "SELECT ") Then
                    ' Mid from 8 skips "SELECT ", and the select list is cut before " FROM ".
                    sCurrParentWord = Trim(Mid(sCurrParentWord, 8))
                    sCurrParentWord = Trim(BeforeSubstrRev(sCurrParentWord, _
                        " FROM ", False, True))
                Else
                    Debug.Assert(Day(Now) = 1)
                End If

                ' Columns are split on every comma, but values go through GetArrayOfFields, which
                ' ignores commas inside parentheses. The two arrays are then paired by index, so
                ' the i-th column belongs to the i-th value.
                arrFields = Split(sCurrField, ",")

                ' The parenthesized subquery becomes a marker (case-insensitive replace), so its
                ' inner commas cannot split the value list and its slot can be recognized.
                sCurrParentWord = Replace(sCurrParentWord, _
                    Parentheses(sSubquery), "<%SUBQUERY%>", _
                    Compare:=vbTextCompare)

                arrValues = GetArrayOfFields(sCurrParentWord)
                Debug.Assert(UBound(arrFields) = UBound(arrValues))

                For i = 0 To UBound(arrFields)
                    sCurrField = ""
                    sCurrValue = ""
                    sCurrField = Trim(arrFields(i))
                    sCurrValue = Trim(arrValues(i))

                    ' The first value that equals either the marker or the subquery without
                    ' parentheses selects its column.
                    If LikesAny(RemoveParentheses(sCurrValue), _
                        False, RemoveParentheses(sSubquery), "<%SUBQUERY%>") Then

                        ' found the corresponding field:
                        sFieldName = sCurrField
                        Exit For
                    End If
                Next

                If sFieldName > "" Then
                    ' sSql includes the table of sCurrField:
                    sTableOfField_out = GetFromClauseTable(sSql)

                Else
                    Debug.Assert(Day(Now) = 7)
                End If

            End If


        ElseIf sSqlType = "UPDATE" Then
            ' UPDATE table SET
            sCalcSql = Mid(RemoveAllBrackets(sSql), 8)

            sCurrEndWord = BeforeSubstr(sCalcSql, " ")

            ' sCurrField holds the text before the subquery, and iPos receives the subquery's
            ' position.
            sCurrField = Trim(BeforeSubstr(sSql, _
                sSubquery, False, 1, True, True, False, iPos))

            If sCurrField > "" Then
                ' When that text contains parentheses, their content is masked and the text is cut
                ' at an "=", so a field inside an earlier expression is not picked.
                If ContainsParenthesis(sCurrField) Then
                    sCurrField = ReplaceContentInParenthesesWithChars( _
                        sCurrField, False)

                    sCurrField = BeforeSubstrRev(sCurrField, "=", False, False)
                End If

                ' The field is the last word before the trailing "=". For "UPDATE tblA SET Qty =
                ' (SELECT ...)" the prefix "UPDATE tblA SET Qty =" gives "Qty", and the first
                ' matching case below gives "tblA".
                sFieldName = GetEndingWord( _
                    Trim(RemoveEndSubstr(Trim(RemoveAllBracketsAndParentheses(sCurrField)), "=")))

                If sFieldName > "" Then
                    If RemoveAllBrackets(sCurrField) Like _
                            "* SET " & sFieldName & "*" Then

                        sTableOfField_out = sCurrEndWord
                    ElseIf RemoveAllBrackets(sCurrField) Like _
                            "* SET *,*[!A-zА-я0-9_]" & sFieldName & _
                            "[!A-zА-я0-9_]*" Then

                        sTableOfField_out = sCurrEndWord
                    ElseIf RemoveAllBrackets(sCurrField) Like _
                            "*." & sFieldName & "*" Then

                        ' A qualified field such as "tblB.Qty =" loses "=" and ".Qty", and its
                        ' last word, "tblB", becomes the table.
                        sTableOfField_out = GetEndingWord(RemoveAllEndSubstrs( _
                                sCurrField, True, "=", "." & sFieldName))
                    Else
                        sCurrParentWord = Trim(Left(sSql, iPos - 1))

                        ' A field placed right after WHERE is also assigned the updated table. Any
                        ' other position leaves the table empty.
                        If RemoveAllBrackets(Trim(RemoveEndSubstr( _
                                RemoveAllBrackets(sCurrField), "="))) Like _
                                "* WHERE " & sFieldName Then

                            sTableOfField_out = sCurrEndWord
                        Else
                            Debug.Assert(True)
                        End If
                    End If
                Else
                    Debug.Assert(Day(Now) = 23)
                End If
            End If


        ElseIf sSqlType = "SELECT" Then
            ' find the field that precedes the subquery:
            iPos = InStr(sSql, sSubquery)

            If iPos > 0 Then
                sCurrParentWord = Left(sSql, iPos - 1)
                sCurrParentWord = Trim(RemoveAllEndSubstr( _
                    sCurrParentWord, "("))
                sCurrParentWord = Trim(RemoveEndingOperator(sCurrParentWord))

                If sCurrParentWord Like "*#" Then
                    Debug.Assert(True)
                Else
                    sFieldName = GetEndingFieldInExp(sCurrParentWord)

                End If
            End If

        ElseIf Not sSqlType = "DELETE" Then
            ' this line was added just so I could add a breakpoint...
            Debug.Assert(Day(Now) = 12 Or 1)
        End If


        ' These checks run only in debug builds and do not change the result.
        If sFieldName > "" Then
            Debug.Assert(IsFieldName(sFieldName))

            Debug.Assert(sTableOfField_out Like "[tq][bd][lf]*" Or _
                Day(Now) = 23)
        End If

        GetFieldForSubquery = sFieldName

    End Function

    ' Purpose: return array of fields in sSelect:
    Public Function GetArrayOfFields( _
                        sSelectExpOrOther As String) As String()
        On Error Resume Next

        Dim lEndPos As Integer, lStartPos As Integer
        Dim arrFields() As String
        Dim i As Integer, sTmp As String
        Dim sFieldExp As String

        lEndPos = 0 : lStartPos = lEndPos
        sTmp = sSelectExpOrOther

        ' Comma positions are searched in the masked copy but applied to the original text, so the
        ' masking has to keep the length unchanged. For "a, Nz(b,0), c" the top-level commas sit
        ' at 2 and 11, giving "a", "Nz(b,0)" and "c".
        sTmp = ReplaceContentInParenthesesWithChars(sTmp)
        i = -1
        Do
            lEndPos = InStr(lEndPos + 1, sTmp, ",")

            ' Each comma closes one field. After the last comma, the remainder becomes the final
            ' field. Input with no top-level comma becomes a single field.
            If lEndPos > 0 Then
                sFieldExp = MyMid(sSelectExpOrOther, lStartPos + 1, lEndPos - 1)
                i = i + 1
                ReDim Preserve arrFields(i)
                arrFields(i) = Trim(sFieldExp)

                lStartPos = lEndPos

            ElseIf lStartPos > 0 Then

                ' After the last comma, the rest of the string becomes the final field. An input
                ' ending in a comma therefore yields a trailing empty field.
                sFieldExp = Mid(sSelectExpOrOther, lStartPos + 1)
                i = i + 1
                ReDim Preserve arrFields(i)
                arrFields(i) = Trim(sFieldExp)

                Exit Do

            Else
                ' With no top-level comma, the array is rebuilt without Preserve and holds only
                ' the trimmed input. An empty input gives one empty field.
                ReDim arrFields(0)
                arrFields(0) = Trim(sSelectExpOrOther)
                Exit Do
            End If
        Loop

        GetArrayOfFields = arrFields

    End Function


    Public Function GetStartingConjunction( _
                        sExpression As String) As String
        On Error Resume Next

        Dim sStartExp As String
        Dim sCurrConjunction As String = ""

        ' Only the first 10 characters are examined, uppercased and then trimmed, so leading
        ' spaces use up part of that window. "AND NOT" is tested before "AND" because "AND NOT x"
        ' also matches "AND *". Each keyword must be followed by a space, and anything else
        ' returns "".
        sStartExp = Trim(UCase(Left(sExpression, 10)))

        If sStartExp Like "AND NOT *" Then
            sCurrConjunction = "AND NOT"
        ElseIf sStartExp Like "AND *" Then
            sCurrConjunction = "AND"
        ElseIf sStartExp Like "OR *" Then
            sCurrConjunction = "OR"
        End If

        GetStartingConjunction = sCurrConjunction

    End Function

    'if sNewWhere = "":
    '  if sSql has a where clause, remove it.
    '  else don't change sSql.
    'if does not have a Where clause, adds a new where clause.
    'Caution: doesn't handle "where" in in subqueries.
    Public Function ChangeWhereClause(sSql As String, _
                    sNewWhere As String) As String
        On Error Resume Next

        Dim sSqlNoWhere As String, sSqlRef As String, _
            sTmp As String, _
            sSortSql As String
        Dim sSqlSortPart As String = ""
        Dim lGroupByPos As Integer, lOrderByPos As Integer, lPos As Integer

        ' remove "group by" and "order by" expression
        ' from sSql so it won't affect the start position
        ' of " WHERE " substring:
        sSqlRef = sSql
        ' The tail is searched from the end: first GROUP BY, and only if that is missing, ORDER
        ' BY. Its position comes back through lGroupByPos or lOrderByPos.
        sSortSql = AfterSubstrRev(sSql, " GROUP BY ", False, False, True, -1, lGroupByPos)

        If sSortSql = "" Then
            sSortSql = AfterSubstrRev(sSql, " ORDER BY ", False, False, True, -1, lOrderByPos)
        End If

        ' The tail is cut from the working copy so that it cannot shift where the WHERE search
        ' below begins and ends.
        sSqlRef = Trim(RemoveEndSubstr(sSqlRef, sSortSql))

        ' check if sSql has a where clause other than where
        ' clause in subqueries:
        sTmp = ReplaceContentInParenthesesWithChars(sSqlRef)
        lPos = InStr(1, sTmp, " WHERE ", vbTextCompare)

        If lPos > 0 Then
            sSqlNoWhere = Left(sSqlRef, lPos - 1)

        Else
            sSqlNoWhere = sSqlRef 'sSql has no where clause

        End If

        ' The tail is taken again from the original sSql at the stored position, and is used only
        ' when the WHERE clause is being removed.
        If lGroupByPos > 0 Then
            sSqlSortPart = Mid(sSql, lGroupByPos) 'ORDER BY / GROUP BY expression
        ElseIf lOrderByPos > 0 Then
            sSqlSortPart = Mid(sSql, lOrderByPos)
        End If

        If sNewWhere > "" Then
            ' A leading "WHERE " in sNewWhere is dropped, so passing either "a=1" or "WHERE a=1"
            ' produces a single WHERE keyword.
            sSqlRef = sSqlNoWhere & _
                " WHERE " & RemoveStartSubstr( _
                Trim(sNewWhere), "WHERE ", False)

            sSqlRef = Trim(sSqlRef) & " " & Trim(sSortSql)

        Else
            sSqlRef = sSqlNoWhere & sSqlSortPart
        End If

        ChangeWhereClause = Trim(sSqlRef)

    End Function


    'Find SELECT FROM: remove unusual spaces.
    'Query included double-spaces after Select, after ( a few times.
    Public Function ChangeSelectClause(sSql As String, sNewSelect As String, _
                        Optional ByVal bRemoveOrderBy As Boolean = False) As String

        Dim sRet As String, sSelectClause As String

        sRet = sSql

        ' Fast path: Mid from 10 skips the 9 characters of "SELECT * ", so the star is replaced
        ' and the rest is kept as it is.
        If StartsWith(sRet, "SELECT * ") Then
            sRet = "SELECT " & sNewSelect & " " & Trim(Mid(sRet, 10))
        Else

            sSelectClause = GetSelectClause(sRet, -1, False)

            ' 20-may-14:
            sRet = Mid(sRet, 8)

            If StartsWith(sRet, sSelectClause) Then
                sRet = RemoveStartSubstr(sRet, sSelectClause, False)
            Else
                sRet = AfterSubstr(sRet, " FROM ", False, 1, False, True)
            End If

            sRet = "SELECT " & Trim(sNewSelect) & " " & Trim(sRet)
        End If


        ' ORDER BY removal is optional and runs on the already rebuilt statement.
        If bRemoveOrderBy Then
            sRet = RemoveOrderByClause(sRet)
        End If

        ChangeSelectClause = sRet

    End Function


    Public Function ChangeSelectClauseAddTop( _
                        sSql As String, _
                        lTop As Integer) As String
        Dim sRet As String, sTopParam As String, sTmp As String

        sRet = sSql

        ' Only text starting with "SELECT " is changed; anything else is returned unchanged. No
        ' error handler is set, so helper errors propagate.
        If StartsWith(sRet, "SELECT ") Then
            sRet = Trim(RemoveStartSubstr(sRet, "SELECT ", False))

            If StartsWith(sRet, "TOP ") Then
                ' Mid from 5 skips "TOP ". The existing count is read as a leading integer and
                ' removed, so "SELECT TOP 10 a FROM t" with lTop 5 becomes "SELECT TOP 5 a FROM
                ' t".
                sTmp = Trim(Mid(sRet, 5))
                sTopParam = GetStartingIntegerNumber(sTmp)
                Debug.Assert(Val(sTopParam) > 0)

                sRet = Trim(RemoveStartSubstr(sTmp, sTopParam, False))
                sRet = "SELECT TOP " & lTop & " " & sRet

            Else
                sRet = "SELECT TOP " & lTop & " " & sRet
            End If

        End If

        ChangeSelectClauseAddTop = sRet

    End Function

#End Region

End Module
