' Inspects and rewrites SQL statement text through string helpers, not a full parser: it
' classifies a statement by its leading keyword, extracts the main table or the column a subquery
' feeds, splits a comma list at its top level, and replaces the WHERE or SELECT clause. Most
' functions begin with On Error Resume Next, so a failing helper leaves variables as they were and
' the function returns whatever it had built. Nested text is kept out of searches by blanking the
' content of parentheses with spaces, and positions found in the blanked copy are then used to cut
' the original. GetFieldForSubquery builds on GetArrayOfFields and GetFromClauseTable. The
' functions keep no shared state, so they can be called in any order.
Partial Public Module MSql

Public Function GetFromClauseTable(ByVal sSql As String, Optional ByVal bAllowPrepareSql As Boolean = True) As String
' Returns the table in the main FROM clause
' RISK-FREE
    On Error Resume Next
    
    Dim sReturn As String
    Dim sNormSql As String
    Dim sFromClause As String
    
    ' Se prepara la consulta para estandarizarla
    '
    If sSql = "" Then Return ""
    
    ' The statement is normalised before the keyword tests: CleanSql first, then " dbo." and "
    ' sys." prefixes become a plain space, and " FROM (" becomes " FROM " so a parenthesised
    ' source is not hidden.
    sNormSql = sSql
    
    sNormSql = CleanSql(sNormSql)
    sNormSql = ReplaceSubstrs(sNormSql, True, " ", " dbo.", " sys.")
    
    sNormSql = ReplaceAllSubstr(sNormSql, " FROM (", " FROM ", False, 99)
    
    ' Se descartan FROM en subconsultas
    '
    If Contains(RemoveContentInParenthesis(sNormSql, False), " FROM ", False, 0) Then
        sNormSql = RemoveContentInParenthesis(sNormSql, False)
    End If
    
    ' Luego de la sustitución de FUNC/FORMULA en CleanSql, Se requiere invocar a ArrangeSql
    '
    If bAllowPrepareSql Then
        ' ArrangeSql is needed again after CleanSql has substituted FUNC/FORMULA content; callers
        ' pass False to skip it.
        sNormSql = ArrangeSql(sNormSql, False, True, True, "", "", "")
    End If
    
    If StartsWithAny(sNormSql, "CREATE ", "ALTER ") Then
        ' Mid from 7 skips "CREATE " (7 characters) or "ALTER " (6 characters plus the next one,
        ' which Trim would drop anyway); the TABLE or VIEW keyword is removed next, and the name
        ' is cut at the nearest space or "]".
        sFromClause = Trim(Mid(sNormSql, 7))
        sFromClause = RemoveStartSubstrs(sFromClause, False, "TABLE", "VIEW")
        
        sFromClause = BeforeNearestSubstr(sFromClause, True, " ", "]")
        
        sFromClause = RemoveStartSubstr(sFromClause, "[", True, False)
        
    ElseIf StartsWith(sNormSql, "INSERT INTO ", False) Then
        ' "INSERT INTO " is 12 characters, so Mid from 13 starts at the target table.
        sFromClause = Trim(Mid(sNormSql, 13))
        sFromClause = GetStartingFieldInExp(sFromClause, False)
        
    ElseIf StartsWith(sNormSql, "UPDATE ", False) Then
        ' "UPDATE " is 7 characters; the first word after it is the updated table.
        sFromClause = Trim(Mid(sNormSql, 8))
        sFromClause = GetStartingWord(sFromClause, "", "", False)
        
    ElseIf UCase(Left(sNormSql, 14)) = "SELECT * FROM " Then
        ' After the 14-character "SELECT * FROM " the text is cut before any WHERE, and a
        ' bracketed name is reduced to its inside.
        sFromClause = Trim(Mid(sNormSql, 15))
        sFromClause = BeforeSubstr(sFromClause, " WHERE ", False, 1, True, True, False, 0)
        sFromClause = GetStartingWord(sFromClause, "", "", False)
        sFromClause = AfterAndBeforeSubstr(sFromClause, "[", "]", True, False, False, True, 1, "")
        
    ElseIf sNormSql Like "* FROM (* JOIN *" Then
        sFromClause = AfterSubstr(sNormSql, " FROM (", True, 1, False, False, 1, 0)
        sFromClause = RemoveAllStartSubstrs(sFromClause, True, "(")
        sFromClause = GetStartingWord(sFromClause, "", "", False)
        
    ElseIf LikesAny(sNormSql, True, "* FROM [tq][bd][lf]*") Then
        sFromClause = AfterPattern(sNormSql, " FROM [tq][bd][lf]", True, 0, 1, False, True)
        sFromClause = Trim(sFromClause)
        
        sFromClause = Trim(RemoveStartSubstr(sFromClause, "FROM", False, False))
        
        sFromClause = GetStartingWord(sFromClause, "", "", False)
        
    ElseIf LikesAny(sNormSql, False, "* FROM [[][tq][bd][lf]*") Then
        sFromClause = AfterPattern(sNormSql, " FROM [[][tq][bd][lf]", True, 0, 1, False, True)
        sFromClause = Trim(sFromClause)
        
        sFromClause = Trim(RemoveStartSubstr(sFromClause, "FROM", False, False))
        
        sFromClause = AfterAndBeforeSubstr(sFromClause, "[", "]", True, False, False, True, 1, "")
        
    ElseIf LikesAny(sNormSql, False, "* from [tq][bd][lf]*") Then
        sFromClause = AfterPattern(sNormSql, " from [tq][bd][lf]", False, 0, 1, False, True)
        sFromClause = Trim(sFromClause)
        
        sFromClause = Trim(RemoveStartSubstr(sFromClause, "from", False, False))
        
        sFromClause = GetStartingWord(sFromClause, "", "", False)
        
    Else
        ' Fallback: parentheses are blanked so only the top-level FROM is found, and the first
        ' word after it is taken.
        sFromClause = ReplaceContentInParenthesesWithChars(sNormSql, True, " ")

        Debug.Assert(SubstringCount(sFromClause, "FROM ", False, Nothing) <= 1 Or Contains(sFromClause, "UNION ", False, 0))

        sFromClause = Trim(AfterSubstr(sFromClause, "FROM ", False, 1, False, False, 1, 0))
        
        sFromClause = GetStartingWord(sFromClause, "", "", False)

    End If

    ' A bracketed name runs up to "]" without the "["; any other name ends at the first space, CR,
    ' LF, semicolon or comma.
    If StartsWith(sFromClause, "[", False) Then
        sReturn = Mid(BeforeSubstr(sFromClause, "]", False, 1, True, True, False, 0), 2)
    Else
        sReturn = BeforeNearestSubstr(sFromClause, True, " ", vbCr, vbLf, ";", ",")
    End If
    ' Remaining parentheses, brackets and trailing ")" are stripped, so a fallback result such as
    ' "(T)" becomes "T".
    sReturn = MyTrim(RemoveBrackets(RemoveParentheses(sReturn, "(", ")"), "[", "]"), "")
    sReturn = RemoveEndSubstrs(sReturn, False, ")")
    
    Return sReturn
    
End Function

''' <summary>
''' Delegates to ParseSql, passing the function's own return variable so the parser can write the
''' FROM clause into it, while the SELECT clause goes to sSelect_out.
''' </summary>
Public Function GetFromClause(ByVal sSql As String, Optional ByRef sSelect_out As String = "") As String
' Devuelve la tabla de origen de un SQL statement
' RISK-FREE
    On Error Resume Next
    
    ' Preset so an error swallowed inside ParseSql still returns an empty string.
    GetFromClause = ""
    Call ParseSql(sSql, sSelect_out, GetFromClause, "", "", "", "", "", 0, True)
    
End Function

Public Function IsSqlCommand(ByVal sString As String, Optional ByVal bOrMsgBox As Boolean = True, Optional ByRef sFirstSqlWord_out As String = "") As Boolean
' Determina si el string pasado por parámetro es o no una orden SQL
' RISK-FREE
    On Error Resume Next
    Dim sNormString As String
    
    ' Cleared first, so a False result never reports a keyword from an earlier call.
    sFirstSqlWord_out = ""
    
    ' A leading "(" is dropped and quotes are normalised, so "(SELECT ..." and quoted SQL text are
    ' still recognised.
    sNormString = MyTrim(sString, "")
    sNormString = RemoveStartSubstr(sNormString, "(", True, False)

    sNormString = RemoveAllQuotes(sNormString, True, False)

    If sNormString Like """*" Then
        ' Caso contrario, los comandos SQL incluidos entre comillas resultarían erróneamente evaluados
        '
        sNormString = RemoveOuterDblQuotes(sNormString)
    ElseIf StartsWithApostrophe(sNormString) Then
        IsSqlCommand = False
        Exit Function
    End If
    
    ' This test reads the raw sString, so a VB declaration is rejected even if it contains SQL
    ' keywords.
    If StartsWith(sString, "Dim ", False) Then
        IsSqlCommand = False
        Exit Function
    End If
  
    ' A keyword at the start is the strongest signal, and the matched keyword is returned through
    ' sFirstSqlWord_out.
    If StartsWithAnySubstrOfLine(sNormString, "SELECT|INSERT|UPDATE|DELETE|CREATE|ALTER|DROP|TRUNCATE|TRANSFORM|PIVOT", "|", sFirstSqlWord_out, "") Then
        IsSqlCommand = True
        
    ElseIf ContainsAnySubstrOfLine(sNormString, False, "SELECT|INSERT|UPDATE|DELETE FROM|CREATE|ALTER|DROP|TRUNCATE|TRANSFORM|PIVOT", "|", True, 0, sFirstSqlWord_out) Then
        
        ' Text starting with "<" (markup) is rejected even if it contains a keyword.
        If LCase(sNormString) Like "<*" Then
            IsSqlCommand = False
            Exit Function
        End If
        
        IsSqlCommand = True
    ElseIf bOrMsgBox Then
        
        ' Only when bOrMsgBox is set, a MsgBox( call is reported as a command; otherwise the
        ' result stays False.
        If StartsWith(sNormString, "MsgBox(", False) Then
            Debug.Assert(Day(Now) = 12)
            IsSqlCommand = True
        End If
        
    End If
    
End Function
    
Public Function IsActionQuery(ByVal sString As String, Optional ByRef sFirstWord_out As String = "") As Boolean
' Determines if the given SQL statement causes any
' database operations
' RISK-FREE
    On Error Resume Next

    sFirstWord_out = ""
    ' The first word after any leading "(" decides the answer; SELECT is therefore never an action
    ' query, while SET is.
    sFirstWord_out = BeforeSpace(RemoveStartSubstr(sString, "(", True, False))

    If LikesAny(sFirstWord_out, False, "INSERT", "UPDATE", "DELETE", "CREATE", "ALTER", "DROP", "TRUNCATE", "SET") Then
        IsActionQuery = True
    End If
    
End Function

Public Function IsSelectQuery(ByVal sString As String, _
                              Optional ByRef bAsterisk_out As Boolean = False, _
                              Optional ByRef iFieldsCount_out As Integer = 0, _
                              Optional ByRef sSelectClause_out As String = "") As Boolean
' Identifica si en sString se ha pasado un query con la orden SELECT
' RISK-FREE

    Dim sTemp As String
    Dim i As Integer

    bAsterisk_out = False
    iFieldsCount_out = 0
    sSelectClause_out = ""

    ' "FORMULA:" and "(" prefixes are removed before the test, so "(SELECT ..." is still a SELECT.
    If StartsWithAny(Trim(RemoveStartSubstrs(sString, True, "FORMULA:", "(")), "SELECT") Then
        IsSelectQuery = True
        
        ' The select list is the text between the first "SELECT " and the first "FROM ".
        sTemp = Trim(AfterSubstr(sString, "SELECT ", False, 1, False, False, 1, 0))
        sTemp = Trim(BeforeSubstr(sTemp, "FROM ", False, 1, True, True, False, 0))
        
        sSelectClause_out = sTemp

        If sTemp = "*" Then
            bAsterisk_out = True
        Else
            ' Commas inside parentheses and quotes are blanked so that only top-level separators
            ' are counted: "a, f(b,c), 'x,y'" has 2 such commas, giving 3 fields.
            sTemp = ReplaceContentInParenthesesWithChars(sTemp, True, " ")
            sTemp = ReplaceContentInQuotesWithChars(sTemp, True, "'", " ", False)
            
            i = SubstringCount(sTemp, ",", False, Nothing)
            iFieldsCount_out = i + 1
        End If
    End If

End Function


Public Function IsDeleteQuery(ByVal sString As String, Optional ByRef sDbTable_out As String = "") As Boolean
' RISK-FREE
' returns true when the given string is a DELETE statement
    
    On Error Resume Next
    
    sDbTable_out = ""
    
    If StartsWithAny(Trim(RemoveStartSubstrs(sString, True, "FORMULA:", "(")), "DELETE FROM ") Then
        IsDeleteQuery = True
        ' "DELETE FROM " is 12 characters, so Mid from 13 starts at the table expression, read
        ' after the same prefix removal as the test above.
        sDbTable_out = GetStartingDbTableInExp(Trim(Mid(Trim(RemoveStartSubstrs(sString, True, "FORMULA:", "(")), 13)), False)
    End If
    
End Function

''' <summary>
''' Finds the column that receives or is compared with the given subquery, by statement kind: INSERT
''' pairs column names with values by position, UPDATE takes the word before the "=" that precedes
''' the subquery, SELECT takes the field before the operator. DELETE and other statements give an
''' empty string.
''' </summary>
Public Function GetFieldForSubquery(ByVal sSql As String, ByVal sSubquery As String, Optional ByRef sTableOfField_out As String = "") As String
' Devuelve el campo asociado a una subconsulta en la orden sSql.
' RISK-FREE
    Dim iStartParenthesisPos As Integer
    On Error Resume Next

    Dim aFields() As String, aValues() As String
    Dim iEndParenthesisPos As Integer
    Dim iFrom As Integer

    Dim sReturn As String

    Dim sField As String, sList As String, sRightSql As String
    Dim sNames As String, sValues As String, sStatementWord As String

    sReturn = ""

    sTableOfField_out = ""

    sStatementWord = UCase(BeforeSubstr(sSql, " ", False, 1, True, True, False, 0))
    
    Select Case sStatementWord
        Case "INSERT"
            
            iStartParenthesisPos = InStr(sSql, "(")

            If iStartParenthesisPos > 0 Then
                
                iEndParenthesisPos = GetClosingParenthesisIn(sSql, iStartParenthesisPos, "(", ")")

                ' The column list is the text inside the first parentheses; everything after its
                ' closing parenthesis holds the values or the SELECT.
                sNames = Trim(Mid(sSql, iStartParenthesisPos + 1, iEndParenthesisPos - iStartParenthesisPos - 1))
                sRightSql = MyTrim(Mid(sSql, iEndParenthesisPos + 1), "")
                
                If StartsWith(sRightSql, "VALUES (", False) Then
                    
                    ' "VALUES (" is 8 characters, so Mid from 9 starts at the first value, and the
                    ' final ")" is removed; for INSERT ... SELECT, Mid from 8 skips "SELECT " and
                    ' the list ends before the last " FROM ".
                    sRightSql = Trim(Mid(sRightSql, 9))
                    sRightSql = Trim(RemoveEndSubstr(sRightSql, ")", False, True))
                    
                ElseIf StartsWith(sRightSql, "SELECT ", False) Then
                    
                    sRightSql = Trim(Mid(sRightSql, 8))
                    sRightSql = Trim(BeforeSubstrRev(sRightSql, " FROM ", False, True))
                    
                Else
                    Debug.Assert(Day(Now) = 1)
                    
                End If
            
                aFields = Split(sNames, ",")

                ' The parenthesised subquery is replaced by a placeholder so that its own commas
                ' cannot disturb the positional split.
                sRightSql = Replace(sRightSql, Parentheses(sSubquery, "(", ")", True), "<%SUBQUERY%>", 1, -1, vbTextCompare)
                aValues = GetArrayOfFields(sRightSql)

                Debug.Assert(UBound(aFields) = UBound(aValues))

                ' Example: "INSERT INTO T (a, b) VALUES (1, (SELECT x FROM y))" gives names "a",
                ' "b" and values "1", "<%SUBQUERY%>", so the match at index 1 returns "b" and the
                ' table comes from GetFromClauseTable as "T".
                For iFrom = 0 To UBound(aFields)

                    sField = ""
                    sList = ""

                    sField = Trim(aFields(iFrom))
                    sList = Trim(aValues(iFrom))

                    If LikesAny(RemoveParentheses(sList, "(", ")"), False, RemoveParentheses(sSubquery, "(", ")"), "<%SUBQUERY%>") Then

                        sReturn = sField
                        Exit For
                    End If

                Next

                If sReturn > "" Then
                    sTableOfField_out = GetFromClauseTable(sSql, True)
                Else
                    Debug.Assert(Day(Now) = 7)
                End If
                
            End If

        Case "UPDATE"

            ' "UPDATE " is 7 characters, so Mid from 8 starts at the target table, read with
            ' brackets removed.
            sNames = BeforeSubstr(Mid(RemoveAllBrackets(sSql), 8), " ", False, 1, True, True, False, 0)

            ' Only the text before the subquery is examined; its last "=" precedes the column
            ' being set.
            sValues = Trim(BeforeSubstr(sSql, sSubquery, False, 1, True, True, False, iStartParenthesisPos))

            If sValues > "" Then
                
                If ContainsParenthesis(sValues, "(", ")") Then
                    
                    sValues = ReplaceContentInParenthesesWithChars(sValues, False, " ")
                    sValues = BeforeSubstrRev(sValues, "=", False, False)
                    
                End If
                
                ' Example: in "UPDATE T SET a = 1, b = (subquery)", the text before the subquery
                ' ends in "b =", so "b" is returned.
                sReturn = GetEndingWord(Trim(RemoveEndSubstr(Trim(RemoveAllBracketsAndParentheses(sValues)), "=", False, True)), "", "", "")
                
                If sReturn > "" Then
                    
                    ' The column's position then decides its table: directly after SET or later in
                    ' the SET list means the UPDATE target, "alias.column" gives the word before
                    ' the dot, and a column right after WHERE also means the target.
                    If RemoveAllBrackets(sValues) Like "* SET " & sReturn & "*" Then
                        sTableOfField_out = sNames
                        
                    ElseIf RemoveAllBrackets(sValues) Like "* SET *,*[!A-zА-я0-9_]" & sReturn & "[!A-zА-я0-9_]*" Then
                        sTableOfField_out = sNames
                        
                    ElseIf RemoveAllBrackets(sValues) Like "*." & sReturn & "*" Then
                        sTableOfField_out = GetEndingWord(RemoveAllEndSubstrs(sValues, True, "=", "." & sReturn), "", "", "")

                    Else
                        sRightSql = Trim(Left(sSql, iStartParenthesisPos - 1))
                        
                        If RemoveAllBrackets(Trim(RemoveEndSubstr(RemoveAllBrackets(sValues), "=", False, True))) Like "* WHERE " & sReturn Then
                            
                            sTableOfField_out = sNames
                            
                        Else
                            Debug.Assert(True)
                            
                        End If
                        
                    End If
                    
                Else
                    Debug.Assert(Day(Now) = 23)   ' Puede ser una variable
                                       
                End If

            End If
            
        Case "SELECT"

            iStartParenthesisPos = InStr(sSql, sSubquery)
            
            If iStartParenthesisPos > 0 Then
                
                ' The text before the subquery loses its trailing "(" and comparison operator, so
                ' "WHERE id = (subquery" leaves "WHERE id" and "id" is returned; a trailing digit
                ' means a literal, not a field.
                sRightSql = Left(sSql, iStartParenthesisPos - 1)
                sRightSql = Trim(RemoveAllEndSubstr(sRightSql, "("))
                sRightSql = Trim(RemoveEndingOperator(sRightSql))
                
                If sRightSql Like "*#" Then
                    Debug.Assert(True)
                Else
                    sReturn = GetEndingFieldInExp(sRightSql, False)
                End If
                
            End If

        Case "DELETE"
            
        Case Else
            Debug.Assert(Day(Now) = 12 Or 1)

    End Select

    If sReturn > "" Then
        Debug.Assert(IsFieldName(sReturn))
        Debug.Assert(sTableOfField_out Like "[tq][bd][lf]*" Or Day(Now) = 23)
    End If

    Return sReturn
    
End Function

''' <summary>
''' Splits a list at top-level commas only: "a, f(b,c), d" gives "a", "f(b,c)", "d", each trimmed.
''' </summary>
Public Function GetArrayOfFields(ByVal sSelectExpOrOther As String) As String()
' RISK-FREE
Dim i As Integer, u As Integer, iPrevPos As Integer
    On Error Resume Next
    Dim evSelect As String
    Dim sFields() As String

    ' si el select contiene comas, por ejemplo SELECT ... FROM ( SELECT Field1, Field2 ))

    evSelect = sSelectExpOrOther
    ' Blanking keeps the string length, so comma positions found here can be used to cut the
    ' original text.
    evSelect = ReplaceContentInParenthesesWithChars(evSelect, True, " ")

    ' Starting at -1 makes the first ReDim Preserve create index 0.
    u = -1
    Do
        ' i starts at its default 0, so the first search begins at character 1; each slice runs
        ' from just after the previous comma.
        i = InStr(i + 1, evSelect, ",")

        Dim sTemp As String
        If i > 0 Then
            sTemp = MyMid(sSelectExpOrOther, iPrevPos + 1, i - 1, False)
            u = u + 1
            ReDim Preserve sFields(u)

            sFields(u) = Trim(sTemp)
            
            iPrevPos = i

        Else
            ' With no top-level comma a non-empty single item gives a one-element array; empty
            ' text leaves the array unallocated.
            If iPrevPos > 0 Or Trim(sSelectExpOrOther) <> "" Then
                sTemp = Mid(sSelectExpOrOther, iPrevPos + 1)
                u = u + 1
                ReDim Preserve sFields(u)

                sFields(u) = Trim(sTemp)
            End If
            Exit Do

        End If

    Loop

    GetArrayOfFields = sFields

End Function

Public Function GetStartingConjunction(ByVal sExpression As String) As String
' RISK-FREE
Dim sConj As String, sReturn As String
    
    On Error Resume Next

    sReturn = ""
    
    ' Only the first 10 characters are read, trimmed and upper-cased. "AND NOT" is tested before
    ' "AND" because "AND NOT x" also fits "AND *". A trailing space is required, so a bare "AND"
    ' returns an empty string.
    sConj = Trim(UCase(Left(sExpression, 10)))

    If sConj Like "AND NOT *" Then
        sReturn = "AND NOT"
    ElseIf sConj Like "AND *" Then
        sReturn = "AND"
    ElseIf sConj Like "OR *" Then
        sReturn = "OR"
    End If

    GetStartingConjunction = sReturn

End Function

Public Function ChangeWhereClause(ByVal sSql As String, ByVal sNewWhere As String) As String
' Classic VB implementation [RISK-FREE]
Dim iNextStart1 As Integer, iNextStart2 As Integer
Dim i As Integer
Dim sNextPart As String, sNextPart1 As String
Dim sWhere As String
Dim sTemp As String

    On Error Resume Next

    sWhere = ""

    sTemp = sSql
                              
    ' The tail from the last GROUP BY, or failing that the last ORDER BY, is set aside so the new
    ' WHERE is inserted before it; iNextStart1 or iNextStart2 receives where that tail starts.
    sNextPart = AfterSubstrRev(sSql, " GROUP BY ", False, False, True, -1, iNextStart1)
    
    If sNextPart = "" Then
        sNextPart = AfterSubstrRev(sSql, " ORDER BY ", False, False, True, -1, iNextStart2)
    End If
    
    sTemp = Trim(RemoveEndSubstr(sTemp, sNextPart, False, True))
    
    ' Only a top-level WHERE counts, because parenthesised content is blanked first; the statement
    ' is cut just before it.
    i = InStr(1, ReplaceContentInParenthesesWithChars(sTemp, True, " "), " WHERE ", vbTextCompare)
    If i > 0 Then
        sNextPart1 = Left(sTemp, i - 1)
        
        ' sWhere is used only when sNewWhere is empty, so the old WHERE is dropped and the tail
        ' taken from its start position is kept.
        If iNextStart1 > 0 Then
            sWhere = Mid(sSql, iNextStart1)
        ElseIf iNextStart2 > 0 Then
            sWhere = Mid(sSql, iNextStart2)
        End If
        
    Else
        sNextPart1 = sTemp
        
    End If

    If sNewWhere > "" Then
        ' A leading "WHERE " in sNewWhere is removed, so callers may pass the condition with or
        ' without it.
        sTemp = sNextPart1 & " WHERE " & RemoveStartSubstr(Trim(sNewWhere), "WHERE ", False, False)
        sTemp = Trim(sTemp) & " " & Trim(sNextPart)
    Else
        sTemp = sNextPart1 & sWhere
    End If
    
    ChangeWhereClause = Trim(sTemp)
    
End Function

Public Function ChangeSelectClause(ByVal sSql As String, _
                                   ByVal sNewSelect As String, _
                                   Optional ByVal bRemoveOrderBy As Boolean = False) As String
' Es una función que devuelve la consulta con la cláusula SELECT modificada

    Dim sTemp As String
    Dim sSelect As String

    sTemp = sSql

    ' "SELECT * " is 9 characters, so Mid from 10 keeps everything from FROM onward: "SELECT *
    ' FROM T" with "COUNT(*)" becomes "SELECT COUNT(*) FROM T".
    If StartsWith(sTemp, "SELECT * ", False) Then
        sTemp = "SELECT " & sNewSelect & " " & Trim(Mid(sTemp, 10))
    Else

        sSelect = GetSelectClause(sTemp, -1, False)

        ' Mid from 8 drops "SELECT "; the old select list is removed as a prefix when it matches,
        ' otherwise the text after the first " FROM " is taken.
        sTemp = Mid(sTemp, 8)
        
        If StartsWith(sTemp, sSelect, False) Then
            sTemp = RemoveStartSubstr(sTemp, sSelect, False, False)
        Else
            sTemp = AfterSubstr(sTemp, " FROM ", False, 1, False, True, 1, 0)
        End If
        
        sTemp = "SELECT " & Trim(sNewSelect) & " " & Trim(sTemp)

    End If

    ' ORDER BY is stripped only from the rebuilt statement and only on request.
    If bRemoveOrderBy Then
        sTemp = RemoveOrderByClause(sTemp)
    End If

    ChangeSelectClause = sTemp

End Function

End Module
