' Text helpers for SQL statements and condition expressions. They find and cut out a WHERE clause,
' and they mask parenthesized or angle-bracketed spans with filler of the same length so that
' keyword and operator searches only see the top level. Other helpers list tbl and qdf object
' names, split a comparison into left part, operator and right part, insert a TOP count, and
' detect bookmarks written in angle or curly brackets. GetWhereClauseFromSql does the WHERE work;
' GetWhereIn and BeforeWhereClause call it only for the position it returns by reference.
' ContainsOperator tests a fixed operator list in order, while SearchForOperator chooses by
' position. Most functions run under On Error Resume Next, so a failing helper call moves on to
' the next statement instead of raising.
Imports System.Data.OleDb
Imports Microsoft.VisualBasic.Compatibility.VB6
Imports System.Text.RegularExpressions
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.VisualBasic.FileIO.SpecialDirectories
Imports VB = Microsoft.VisualBasic
Imports System.Reflection
Imports System.Xml.Serialization

Partial Public Module MSql

    ''' <summary>
    ''' Guard shared by ContainsBookmarksInAngles: it is set to "1" while its nested curly-bracket
    ''' call runs, so that call cannot start another one, and it is reset to "" afterwards.
    ''' </summary>
    Private g_sSeeNewFormRepOnlyInBookmarksInAngles As String

    ''' <summary>
    ''' Returns the WHERE condition of sSql without the WHERE word and without any following ORDER
    ''' BY, GROUP BY or HAVING part; the ByRef arguments receive the positions found for FROM and
    ''' WHERE, or 0. Example: "SELECT * FROM t WHERE a=1" gives "a=1" with lWhereIn_out = 16, the
    ''' space before WHERE; with bWithWhereWord it gives " WHERE a=1".
    ''' </summary>
    Public Function GetWhereClauseFromSql(sSql As String, Optional ByRef lFromIn_out As Integer = 0, Optional ByRef lWhereIn_out As Integer = 0, Optional bWithWhereWord As Boolean = False) As String
        On Error Resume Next

        ' Reset first, so callers see 0 when nothing is found or an error skips the searches.
        lFromIn_out = 0
        lWhereIn_out = 0

        Dim sText As String
        Dim sReplaced As String

        sText = sSql

        ' Trailing ";" would otherwise stay at the end of the extracted condition.
        sSql = RemoveEndSubstrs(sText, True, ";")

        sText = sSql

        ' WHERE or FROM inside a subquery or function call is hidden by the masking; for a
        ' statement wrapped whole in parentheses, the outer pair stays, so its own keywords remain
        ' visible.
        sReplaced = ReplaceContentInParenthesesWithChars(sText)

        ' Positions found in sReplaced are used to cut the unmasked text, so both strings must
        ' line up character for character.
        Debug.Assert(Len(sReplaced) = Len(sSql))

        ' The last top-level FROM is taken; the fallback without the leading space catches FROM at
        ' the very start of the text.
        lFromIn_out = InStrRev(sReplaced, " FROM ", , vbTextCompare)
        If lFromIn_out = 0 Then lFromIn_out = InStrRev(sReplaced, "FROM ", , vbTextCompare)

        ' The first top-level WHERE is used; the two fallbacks accept it where the leading or the
        ' trailing space is missing, e.g. at the start or end of the text.
        lWhereIn_out = InStr(1, sReplaced, " WHERE ", vbTextCompare)
        If lWhereIn_out = 0 Then lWhereIn_out = InStr(1, sReplaced, "WHERE ", vbTextCompare)
        If lWhereIn_out = 0 Then lWhereIn_out = InStr(1, sReplaced, " WHERE", vbTextCompare)

        If lWhereIn_out > 0 Then
            ' The cut is taken from the unmasked text, so parenthesized conditions come back
            ' intact.
            sText = MyTrim(Mid(sText, lWhereIn_out))

            sText = MyTrim(RemoveStartSubstr(sText, "WHERE"))
            sText = BeforeNearestSubstr(sText, , " ORDER BY ", " GROUP BY ", " HAVING ")

            If bWithWhereWord And sText > "" Then
                sText = " WHERE " & sText
            End If

        Else
            sText = ""
        End If

        ' For a wrapped statement such as "(SELECT * FROM t WHERE a=1)", the cut keeps the
        ' wrapper's closing ")". It is dropped only when the clause's parentheses don't balance,
        ' so a condition like "(a=1 OR b=2)" keeps its own.
        If EndsWith(sText, ")") Then
            If Not OpenCloseParenthesisEqual(sText) Then
                sText = RemoveEndSubstr(sText, ")")
            End If
        End If

        GetWhereClauseFromSql = sText

    End Function

    ''' <summary>
    ''' Replaces each top-level "(...)" group, parentheses included, with sChar repeated over the
    ''' group's length. With the default space, positions in the result match sText: "f(a,(b)) x"
    ''' becomes "f", eight spaces and "x". When the whole text is one group and
    ''' bExceptOuterParenthesis is set, only its inside is masked.
    ''' </summary>
    Public Function ReplaceContentInParenthesesWithChars(sText As String, Optional bExceptOuterParenthesis As Boolean = True, Optional sChar As String = " ") As String

        On Error Resume Next

        If sText = "" Then
            ReplaceContentInParenthesesWithChars = ""
            Exit Function
        End If

        Dim bWasInBrckts As Boolean
        Dim lNextClosingBrktIn As Integer
        Dim lNextOpeningBrktIn As Integer
        Dim sPrevText As String
        Dim sNextText As String
        Dim sContentInBrkts As String
        Dim sReplacing As String

        ReplaceContentInParenthesesWithChars = sText

        ' The outer pair is taken off first so the loop does not blank the whole string; it is put
        ' back after the loop.
        If IsInParenthesis(ReplaceContentInParenthesesWithChars, "(", ")", False, False) And bExceptOuterParenthesis Then
            ReplaceContentInParenthesesWithChars = RemoveParentheses(ReplaceContentInParenthesesWithChars)
            bWasInBrckts = True
        End If

        Dim i As Integer
        ' Bounded loop. Each pass masks one group or skips an unmatched "(", and the search
        ' resumes just after that "(". A masked group no longer contains "(", so nested groups are
        ' not visited again.
        For i = 0 To 9999
            lNextOpeningBrktIn = InStr(lNextOpeningBrktIn + 1, ReplaceContentInParenthesesWithChars, "(")
            If lNextOpeningBrktIn > 0 Then
                lNextClosingBrktIn = 0
                sPrevText = ""
                sContentInBrkts = ""
                sNextText = ""
                sReplacing = ""
                lNextClosingBrktIn = GetClosingParenthesisIn(ReplaceContentInParenthesesWithChars, lNextOpeningBrktIn)
                ' An "(" with no matching ")" is left as it is, and the search goes on after it.
                If lNextClosingBrktIn > 0 Then
                    sPrevText = Left(ReplaceContentInParenthesesWithChars, lNextOpeningBrktIn - 1)
                    sContentInBrkts = Mid(ReplaceContentInParenthesesWithChars, lNextOpeningBrktIn, lNextClosingBrktIn - lNextOpeningBrktIn + 1)
                    sNextText = Mid(ReplaceContentInParenthesesWithChars, lNextClosingBrktIn + 1)
                    If sChar = " " Then
                        sReplacing = Space(Len(sContentInBrkts))
                    Else
                        sReplacing = RepeatSubstr(sChar, Len(sContentInBrkts))
                    End If
                    ReplaceContentInParenthesesWithChars = sPrevText & sReplacing & sNextText
                End If
            Else
                Exit For
            End If
        Next

        If bWasInBrckts Then
            ReplaceContentInParenthesesWithChars = "(" & ReplaceContentInParenthesesWithChars & ")"
        End If

        ' In debug builds this stops when the loop used up its passes before it ran out of "(".
        Debug.Assert(i < 9999)

    End Function

    ''' <summary>
    ''' Lists the distinct tbl and qdf names in the text that IsDbTable accepts, joined by sDelim,
    ''' with all tbl names before all qdf names. Example: "SELECT * FROM tblA INNER JOIN qdfB ON
    ''' tblA.id = qdfB.id" gives "tblA;qdfB" when both pass IsDbTable, or "A;B" with
    ''' bRemoveTblQdfPrefixes.
    ''' </summary>
    Public Function GetAllDbTablesInSql(sSqlOrExp As String, Optional sDelim As String = ";", Optional bRemoveTblQdfPrefixes As Boolean = False) As String

        On Error Resume Next

        If Trim(sSqlOrExp) = "" Then
            GetAllDbTablesInSql = ""
            Exit Function
        End If

        Dim lPosition As Integer
        Dim sBefore As String
        Dim sAfter As String
        Dim sAllDbTablesInSql As String
        Dim sName As String

        sAllDbTablesInSql = ""

        sName = sSqlOrExp

        sName = RemoveAllBrackets(sName)

        Do
            ' Every occurrence of "tbl" is examined, including ones inside longer words; the check
            ' below filters those out.
            lPosition = InStr(lPosition + 1, sName, "tbl")
            If lPosition > 0 Then
                sBefore = Left(sName, lPosition - 1)
                sAfter = Mid(sName, lPosition)
                ' A hit counts only at the start of the text or after a character outside the Like
                ' classes A-z, А-я, 0-9 and _.
                If sBefore Like "*[!A-zА-я0-9_]" Or sBefore = "" Then ' не подходят варианты '[tblName].[field] - как в '("(datdate" + 9, 4)]&'-'&'[Mid('
                    Dim sTableName As String
                    ' The name runs up to the first space, dot or parenthesis, so "tblA.id" yields
                    ' "tblA".
                    sTableName = BeforeNearestSubstr(sAfter, True, " ", ".", "(", ")")
                    If IsDbTable(sTableName) Then
                        If bRemoveTblQdfPrefixes Then
                            sTableName = RemoveStartSubstrs(sTableName, True, "tbl", "qdf")
                        End If
                        ' ContainsWholeWord keeps a table mentioned several times from being
                        ' listed twice; the delimiter goes only between names.
                        If Not ContainsWholeWord(sAllDbTablesInSql, sTableName) Then sAllDbTablesInSql = IIf(sAllDbTablesInSql > "", sAllDbTablesInSql & sDelim, "") & sTableName
                    End If
                End If
            Else
                Exit Do
            End If
        Loop

        lPosition = 0

        ' Second pass with the same rules for names starting with qdf; they are appended after the
        ' tbl names.
        Do
            lPosition = InStr(lPosition + 1, sName, "qdf")
            If lPosition > 0 Then
                sBefore = Left(sName, lPosition - 1)
                sAfter = Mid(sName, lPosition)
                If sBefore Like "*[!A-zА-я0-9_]" Or sBefore = "" Then ' не подходят варианты '[tblName].[field] - как в '("(datdate" + 9, 4)]&'-'&'[Mid('
                    Dim sTableName As String
                    sTableName = BeforeNearestSubstr(sAfter, True, " ", ".", "(", ")")
                    If IsDbTable(sTableName) Then
                        If bRemoveTblQdfPrefixes Then
                            sTableName = RemoveStartSubstrs(sTableName, True, "tbl", "qdf")
                        End If
                        If Not ContainsWholeWord(sAllDbTablesInSql, sTableName) Then sAllDbTablesInSql = IIf(sAllDbTablesInSql > "", sAllDbTablesInSql & sDelim, "") & sTableName
                    End If
                End If
            Else
                Exit Do
            End If
        Loop

        GetAllDbTablesInSql = sAllDbTablesInSql

    End Function

    ''' <summary>
    ''' Tests the operators in the fixed order &lt;&gt;, &gt;=, &lt;=, &lt;, &gt;, = (then LIKE if
    ''' asked) and reports the first one present anywhere, not the leftmost. Two-character operators
    ''' come first, so "&gt;=" is not reported as "&gt;". By default the operator must have spaces
    ''' around it. Example: "a &gt;= 5" gives "&gt;=", position 3, left "a " and right " 5".
    ''' </summary>
    Public Function ContainsOperator(sText As String, Optional bSearchForTrimmedOp As Boolean = False, Optional bIncludeLIKE As Boolean = False, Optional bIncludeIS As Boolean = False, Optional ByRef sOperator_out As String = "", Optional ByRef lOperatorIn_out As Integer = 0, Optional ByRef sLeft_out As String = "", Optional ByRef sRight_out As String = "") As Boolean

        On Error Resume Next

        sOperator_out = ""
        lOperatorIn_out = 0

        sLeft_out = ""
        sRight_out = ""

        Dim sOps As String
        Dim asOps() As String
        Dim bContains As Boolean

        ' LIKE keeps its surrounding spaces, so letters inside a longer word are not taken for it.
        sOps = "<>|>=|<=|<|>|=" & IIf(bIncludeLIKE, "| LIKE ", "")

        asOps = Split(sOps, "|")

        Dim i As Integer
        Dim sOp As String

        For i = 0 To UBound(asOps)
            sOp = asOps(i)
            If bSearchForTrimmedOp Then
                ' Trimmed mode matches the bare symbol, so "a>=5" is found here but not in spaced
                ' mode.
                If Contains(sText, sOp, True, lOperatorIn_out) Then
                    bContains = True
                    sOperator_out = Trim(sOp)
                    Exit For
                End If
            Else
                ' Contains reports the position of the leading space, so 1 is added to point at
                ' the operator itself.
                If Contains(sText, " " & Trim(sOp) & " ", True, lOperatorIn_out) Then
                    bContains = True
                    sOperator_out = Trim(sOp)
                    lOperatorIn_out = lOperatorIn_out + 1
                    Exit For
                End If
            End If
        Next

        ' IS is tried only when no comparison operator was found, and only with spaces around it.
        If lOperatorIn_out = 0 Then
            If bIncludeIS Then
                sOp = "IS"
                If Contains(sText, " " & sOp & " ", True, lOperatorIn_out) Then
                    bContains = True
                    sOperator_out = sOp
                    lOperatorIn_out = lOperatorIn_out + 1
                End If
            End If
        End If

        ' Both parts are cut around the operator and left untrimmed.
        If lOperatorIn_out > 0 Then
            sLeft_out = Left(sText, lOperatorIn_out - 1)
            sRight_out = Mid(sText, lOperatorIn_out + Len(sOperator_out))
        End If

        ContainsOperator = bContains

    End Function

    ''' <summary>
    ''' Takes off the leading conjunction found by GetStartingConjunction, then splits the rest at
    ''' the operator ContainsOperator finds in spaced mode, trimming both parts. Example: "x
    ''' &lt;&gt; 1" gives "x", "&lt;&gt;" and "1". With no operator, the parts and the operator stay
    ''' empty.
    ''' </summary>
    Public Sub ParseExpression(sExpression As String, ByRef sConjunction_out As String, ByRef sLeftPart_out As String, ByRef sRightPart_out As String, ByRef sOperator_out As String)

        On Error Resume Next

        sLeftPart_out = ""
        sRightPart_out = ""
        sOperator_out = ""

        Dim lOperatorIn As Integer
        Dim sExp As String

        sExp = sExpression

        sConjunction_out = GetStartingConjunction(sExp)
        If sConjunction_out > "" Then
            sExp = Trim(AfterSubstr(sExp, sConjunction_out))
        End If

        If ContainsOperator(sExp, , , , sOperator_out, lOperatorIn) Then
            sLeftPart_out = Trim(Left(sExp, lOperatorIn - 1))
            sRightPart_out = Trim(Mid(sExp, lOperatorIn + Len(sOperator_out)))
        End If

    End Sub

    ''' <summary>
    ''' Deletes every occurrence of each comparison symbol; because "&lt;", "&gt;" and "=" are
    ''' removed on their own last, none of these characters survives. Example: "a &lt;&gt; b"
    ''' becomes "a  b".
    ''' </summary>
    Public Function RemoveAllOperators(sExp As String) As String

        On Error Resume Next

        Dim sOps As String
        Dim asOps() As String

        sOps = "<>|>=|<=|<|>|="

        RemoveAllOperators = sExp

        asOps = Split(sOps, "|")

        Dim i As Integer
        Dim sOp As String

        For i = 0 To UBound(asOps)
            sOp = asOps(i)
            RemoveAllOperators = Replace(RemoveAllOperators, sOp, "")
        Next

    End Function

    ''' <summary>
    ''' Returns the untrimmed text before the operator ContainsOperator finds in spaced mode, or ""
    ''' if there is none; "a = b" gives "a ".
    ''' </summary>
    Public Function BeforeOperator(sText As String, Optional ByRef sOperator_out As String = "", Optional ByRef lOperatorIn_out As Integer = 0) As String

        On Error Resume Next

        Dim lOperatorIn As Integer
        Dim sOperator As String

        BeforeOperator = ""
        sOperator = ""

        If ContainsOperator(sText, , , , sOperator, lOperatorIn) Then
            BeforeOperator = Left(sText, lOperatorIn - 1)
        End If

        sOperator_out = sOperator
        lOperatorIn_out = lOperatorIn

    End Function

    ''' <summary>
    ''' Returns the trimmed text after the operator; bTrimmed is passed as ContainsOperator's
    ''' trimmed-search flag. Example: "a &gt;= 5" gives "5".
    ''' </summary>
    Public Function AfterOperator(sText As String, Optional bTrimmed As Boolean = True, Optional bIncludeLIKE As Boolean = False, Optional ByRef sOperator_out As String = "", Optional ByRef lOperatorIn_out As Integer = 0) As String

        On Error Resume Next

        sOperator_out = ""
        lOperatorIn_out = 0

        AfterOperator = ""

        If ContainsOperator(sText, bTrimmed, bIncludeLIKE, , sOperator_out, lOperatorIn_out) Then
            ' The cut starts at the operator itself, which RemoveStartingOperator then strips.
            AfterOperator = Trim(Mid(sText, lOperatorIn_out))
            AfterOperator = Trim(RemoveStartingOperator(AfterOperator))
        End If

    End Function

    ''' <summary>
    ''' Strips leading FORMULA, ФОРМУЛА or SQL markers, then a colon, then one pair of parentheses
    ''' when IsInParenthesis reports that they wrap the rest; blank input gives "".
    ''' </summary>
    Public Function RemoveFormulaWord(sExp As String) As String

        On Error Resume Next

        If Trim(sExp) = "" Then
            RemoveFormulaWord = ""
            Exit Function
        End If

        RemoveFormulaWord = Trim(sExp)

        RemoveFormulaWord = Trim(RemoveAllStartSubstrs(RemoveFormulaWord, , "FORMULA", "ФОРМУЛА", "SQL"))
        RemoveFormulaWord = Trim(RemoveStartSubstr(RemoveFormulaWord, ":"))

        If IsInParenthesis(RemoveFormulaWord, "(", ")", True, False) Then
            RemoveFormulaWord = Trim(RemoveParentheses(RemoveFormulaWord))
        End If

        RemoveFormulaWord = Trim(RemoveFormulaWord)

    End Function

    ''' <summary>
    ''' Inserts TOP lTop after a leading "SELECT ", or replaces an existing TOP count. Anything
    ''' else, TRANSFORM included, comes back unchanged. Example with lTop 5: "SELECT TOP 10 a FROM
    ''' t" and "SELECT a FROM t" both give "SELECT TOP 5 a FROM t".
    ''' </summary>
    Public Function AddTopIntoSelect(sSql As String, lTop As Integer) As String
        Dim sSql_Afft As String
        Dim sTopNum As String

        AddTopIntoSelect = sSql

        If StartsWith(AddTopIntoSelect, "SELECT ") Then
            AddTopIntoSelect = Trim(RemoveStartSubstr(AddTopIntoSelect, "SELECT "))
            If StartsWith(AddTopIntoSelect, "TOP ") Then
                ' Skips the four characters "TOP "; the old count is read and removed next.
                sSql_Afft = Trim(Mid(AddTopIntoSelect, 5))
                sTopNum = GetStartingIntegerNumber(sSql_Afft)
                Debug.Assert(Val(sTopNum) > 0)
                sSql_Afft = Trim(RemoveStartSubstr(sSql_Afft, sTopNum))
                AddTopIntoSelect = "SELECT TOP " & lTop & " " & sSql_Afft
            Else
                AddTopIntoSelect = "SELECT TOP " & lTop & " " & AddTopIntoSelect
            End If
        ElseIf StartsWith(AddTopIntoSelect, "TRANSFORM ") Then
            Debug.Assert(True) ' Работаем с TRANSFORM, только TRANSFORM ... SELECT не поддерживается
        Else
            ' Д.б. TRANSFORM, SELECT и т.д.
        End If

    End Function

    ''' <summary>
    ''' Returns True when the expression holds a bookmark: a non-empty name between sLeftChar and
    ''' sRightChar, made of the allowed word characters or ending in "!". If none is found, a single
    ''' extra pass looks for bookmarks in curly braces.
    ''' </summary>
    Public Function ContainsBookmarksInAngles(sExpression As String, Optional sLeftChar As String = "<", Optional sRightChar As String = ">", Optional bIgnoreGlobalConstants As Boolean = False, Optional bIncludeFigureBrackets As Boolean = True) As Boolean

        On Error Resume Next

        If sExpression = "" Then
            ContainsBookmarksInAngles = False
            Exit Function
        End If

        Dim bContains As Boolean
        Dim lNextLeftIn As Integer
        Dim lNextRightIn As Integer
        Dim sBookmark As String
        Dim sNextChar As String

        Dim sNoOpExp As String

        sNoOpExp = sExpression

        ' Spaced comparison operators are removed, so "a < 5 and b > 3" is not read as a bookmark
        ' between them.
        sNoOpExp = Replace(sNoOpExp, " > ", "")
        sNoOpExp = Replace(sNoOpExp, " < ", "")

        Do
            lNextLeftIn = InStr(lNextLeftIn + 1, sNoOpExp, sLeftChar)
            If lNextLeftIn > 0 Then
                sNextChar = Mid(sNoOpExp, lNextLeftIn + 1, 1)
                ' "<=" and "<>" are operators, not the start of a bookmark, so the search moves to
                ' the next opening character.
                If Not EqualsAny(sNextChar, "=", ">") Then
                    lNextRightIn = InStr(lNextLeftIn + 1, sNoOpExp, sRightChar)
                    ' With no closing character after this opening one, no later opening can close
                    ' either, so the search stops.
                    If lNextRightIn > 0 Then
                        sBookmark = Mid(sNoOpExp, lNextLeftIn + 1, lNextRightIn - lNextLeftIn - 1)
                        ' A space inside means comparison text rather than a name, as in "a<5 and
                        ' b>3"; the loop goes on with the next opening character.
                        If Contains(sBookmark, " ") Then
                            Debug.Assert(True) ' Ситуации, как с "<4 или <дев
                        ElseIf Likes(sBookmark, "txt*", False) Then
                            Debug.Assert(True)
                        Else
                            'Дебажная ситуация
                            Debug.Assert((Len(sBookmark) <= 75) Or Day(Now) = 20)

                            If sBookmark > "" Then
                                ' A name with any character outside the Like classes is rejected
                                ' unless it ends in "!".
                                If (sBookmark Like "*[!A-zА-я0-9_]*") And Not (EndsWith(sBookmark, "!")) Then
                                    bContains = False
                                Else
                                    If bIgnoreGlobalConstants Then
                                        bContains = True
                                    Else
                                        bContains = True
                                    End If
                                    If bContains Then
                                        Exit Do
                                    End If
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

        ' 20.04.23 при просмотре Doc и Xls новых форм, проверявшихся проверку условий (из смысла тут все так и надо) отключал, так как в тексте во многих базовых полях есть строки }). И при проверке новое выявленное поле новой формы приходилось не забывать включать.
        If bIncludeFigureBrackets Then
            ' The guard stops the nested call, which also has bIncludeFigureBrackets on by
            ' default, from recursing again.
            If Not bContains And g_sSeeNewFormRepOnlyInBookmarksInAngles = "" Then
                g_sSeeNewFormRepOnlyInBookmarksInAngles = "1"
                If ContainsBookmarksInAngles(sExpression, "{", "}") Then
                    bContains = True
                End If
                g_sSeeNewFormRepOnlyInBookmarksInAngles = ""
            End If
        End If

        ContainsBookmarksInAngles = bContains

    End Function

    Public Function ArrangeSqlByDbms(sSql As String, sDbms As String) As String
        ArrangeSqlByDbms = sSql
    End Function

    ''' <summary>
    ''' Swaps a leading "tbl" for "qdf" or back, so "tblOrders" and "qdfOrders" map onto each other;
    ''' any other name is returned unchanged.
    ''' </summary>
    Public Function ReplaceTblWithQdfAndViceVersa(sTableName As String) As String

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
    ''' Returns the WHERE position from GetWhereClauseFromSql, or 0 if there is none; it may point
    ''' at the space before WHERE.
    ''' </summary>
    Public Function GetWhereIn(sSql As String) As Integer

        On Error Resume Next

        Dim lFromIn_Out As Integer
        Dim lWhereIn_Out As Integer

        GetWhereClauseFromSql(sSql, lFromIn_Out, lWhereIn_Out)

        GetWhereIn = lWhereIn_Out

    End Function

    ''' <summary>
    ''' Returns the trimmed text before that WHERE, e.g. "SELECT * FROM t" from "SELECT * FROM t
    ''' WHERE a=1"; without a WHERE, the whole SQL is returned trimmed.
    ''' </summary>
    Public Function BeforeWhereClause(sSql As String) As String

        On Error Resume Next

        Dim lFromIn_Out As Integer
        Dim lWhereIn_Out As Integer

        GetWhereClauseFromSql(sSql, lFromIn_Out, lWhereIn_Out)

        If lWhereIn_Out > 0 Then
            BeforeWhereClause = Trim(Left(sSql, lWhereIn_Out - 1))
        Else
            BeforeWhereClause = Trim(sSql)
        End If

    End Function

    ''' <summary>
    ''' Recognizes two markers in sSql, removes the marker by changing sSql in place, and returns
    ''' the flag. Without either marker it returns False and sSql is untouched.
    ''' </summary>
    Public Function SeeNonexistent(ByRef sSql As String) As Boolean

        On Error Resume Next

        Dim lIn As Integer

        If Contains(sSql, "bNonexistent:=", False, lIn) Then
            ' 14 is the length of "bNonexistent:=", so the flag is read by CBoolPS from the text
            ' after it. Example: "INSERT INTO t SELECT 1", bNonexistent:=True returns True and
            ' leaves sSql as INSERT INTO t SELECT 1.
            SeeNonexistent = CBoolPS(Trim(Mid(sSql, lIn + 14)))
            sSql = RemoveEndSubstr(Trim(Left(sSql, lIn - 1)), ",")
            If IsInQuotesOrInApostrophes(sSql) Then
                sSql = RemoveStartAndEndSubstrs(sSql, """", """")
            End If
        ElseIf Contains(sSql, "INSERT NONEXISTENT INTO", False, lIn) Then
            SeeNonexistent = True
            ' Dropping the keyword turns the text back into a plain INSERT INTO.
            sSql = Replace(sSql, " NONEXISTENT ", " ")
        End If

    End Function

    ''' <summary>
    ''' Finds the first of AND, OR, XOR, EQV, IMP, NOT in that list order, not the leftmost, as a
    ''' word between spaces and ignoring case; lIn_out is the position of the leading space.
    ''' Example: "a OR b AND c" reports AND. A word at the very start is not found, and words inside
    ''' parentheses count.
    ''' </summary>
    Public Function ContainsLogicalOperators(sText As String, Optional ByRef sOp_out As String = "", Optional ByRef lIn_out As Integer = 0) As Boolean

        On Error Resume Next

        sOp_out = ""
        lIn_out = 0

        Dim bContains As Boolean

        Dim sLogOps As String
        Dim asLogOps() As String

        sLogOps = "AND|OR|XOR|EQV|IMP|NOT"

        asLogOps = Split(sLogOps, "|")

        Dim i As Integer
        Dim sLogOp As String

        For i = 0 To UBound(asLogOps)
            sLogOp = asLogOps(i)
            lIn_out = InStr(1, sText, " " & sLogOp & " ", vbTextCompare)
            If lIn_out > 0 Then
                bContains = True
                sOp_out = sLogOp
                Exit For
            End If
        Next

        ContainsLogicalOperators = bContains

    End Function

    Public Function ReplaceContentInAnglesWithChars(sText As String, Optional bExceptOuterBeackets As Boolean = True, Optional sChar As String = " ") As String
        ReplaceContentInAnglesWithChars = ReplaceContentInBracketsWithChars(sText, bExceptOuterBeackets, sChar, "<", ">")
    End Function

    ''' <summary>
    ''' Chooses the operator by position, using GetArrayElementIndexWithMinNumber over each
    ''' operator's first hit, rather than by list order as ContainsOperator does. Symbols need no
    ''' spaces around them, but LIKE still does. Nothing found gives "" and empty parts.
    ''' </summary>
    Public Function SearchForOperator(sExp As String, Optional ByRef sLeftPart_out As String = "", Optional ByRef sRightPart_out As String = "") As String

        On Error Resume Next

        sLeftPart_out = ""
        sRightPart_out = ""

        Dim sLeftPart As String

        Dim sOps As String
        Dim asOps() As String
        Dim asPos() As Integer
        Dim lPos As Integer
        Dim sOp As String
        Dim sRealPortion As String
        Dim sNextChar As String

        Dim lIn As Integer
        Dim lMinIn As Integer

        SearchForOperator = ""

        sOps = "<>|>=|<=|<|>|=| LIKE "
        asOps = Split(sOps, "|")

        Dim sExpWithoutInsert As String

        sExpWithoutInsert = sExp
        ' Angle-bracket content is masked with "#" at the same length, so operators inside
        ' bookmarks are ignored. The returned left and right parts are cut from sExp.
        sExpWithoutInsert = ReplaceContentInAnglesWithChars(sExpWithoutInsert, True, "#")

        ' One slot per operator, in the order of asOps; 0 means not found.
        ReDim asPos(UBound(asOps))

        For lIn = 0 To UBound(asOps)
            sOp = asOps(lIn)
            lPos = InStr(1, sExpWithoutInsert, sOp, vbTextCompare)
            If lPos > 0 Then
                sRealPortion = Mid(sExpWithoutInsert, lPos + Len(sOp))
                sNextChar = Left(sRealPortion, 1)
                ' A "<" or ">" hit directly followed by "=" is the start of "<=" or ">=", so it is
                ' zeroed; in "x >= 5" the ">" at 3 is dropped.
                If sOp = "<" Or sOp = ">" Then
                    If sNextChar = "=" Then
                        lPos = 0
                    End If
                End If
                asPos(lIn) = lPos
            End If
        Next

        lMinIn = GetArrayElementIndexWithMinNumber(asPos)
        lPos = asPos(lMinIn)
        If lPos > 0 Then
            sOp = asOps(lMinIn)
            sLeftPart = Trim(Left(sExp, lPos - 1))
            SearchForOperator = sOp

            sLeftPart_out = sLeftPart
            ' The right part starts at the operator, which is stripped before trimming.
            sRightPart_out = Trim(RemoveStartSubstr(Mid(sExp, lPos), sOp))
        End If

    End Function

End Module
