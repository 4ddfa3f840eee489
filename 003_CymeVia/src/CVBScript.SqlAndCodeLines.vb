' Helpers for an interpreter of VBScript-like code lines. PrepareCodeLine normalizes a raw line by
' stripping trailing comments, semicolons, label colons and redundant If parentheses. DoExecuteSQL
' resolves a SQL argument through the variables dictionary and runs it. When asked, it first calls
' InsertedRecordAlreadyExists so that an INSERT matching an existing row is skipped.
' DoSplitCommand and GetUndeclaredVariableMessage read the same m_dicVarsTable dictionary that
' holds declared variables. Every function runs under On Error Resume Next, so a failing step is
' skipped and the function returns whatever had been assigned by then.
Option Explicit On

Imports System.Data.OleDb
Imports System.Media
Imports System.Web
Imports IxbeVex.MDatasets
Imports IxbeVex.MDictionary
Imports IxbeVex.MReplace
Imports IxbeVex.MSql
Imports IxbeVex.MStrings
Imports IxbeVex.MVBScript
Imports IxbeVex.MXml
Imports PSSQLDatasets
Imports PSSQLDatasets.MTable

Partial Public Class CVBScript


    ''' <summary>
    ''' Returns True when the table named in an INSERT ... VALUES statement already holds a row with
    ''' the same column values; the COUNT query used is passed back through sSql_out.
    ''' </summary>
    Function InsertedRecordAlreadyExists(sInsertSql As String, Optional ByRef sSql_out As String = "") As Boolean

        On Error Resume Next

        sSql_out = ""

        Dim dicInsertParams As Object, lParamsCount As Integer
        Dim sTblName As String
        ' The parser fills sTblName by reference and returns a dictionary of the inserted
        ' column/value pairs; the count below is late-bound on that object.
        dicInsertParams = ParseInsertIntoAndGetDictionary(sInsertSql, sTblName)

        lParamsCount = dicInsertParams.Count
        Debug.Assert(lParamsCount > 0)

        Dim sCountVal As String, sCountSql As String

        ' The SELECT is built from the same pairs, and its select list is then swapped for
        ' COUNT(1), so the query yields one number instead of rows.
        sCountSql = BuildSelectByDictionary(dicInsertParams, sTblName)
        sCountSql = ChangeSelectClause(sCountSql, "COUNT(1)")

        sCountVal = ExecSqlQuery(sCountSql)

        ' A count of one or more counts as existing. Because errors are skipped, a failed
        ' parse or count query leaves the result False, and the insert then runs.
        If Val(sCountVal) > 0 Then
            InsertedRecordAlreadyExists = True
        End If

        ' Assigned after the query, so with errors skipped the caller gets the count SQL even when
        ' the count itself failed.
        sSql_out = sCountSql

    End Function

    ''' <summary>
    ''' Runs the SQL argument of a script line and returns its result, with the affected count,
    ''' error text, field type and result type name passed back by reference.
    ''' </summary>
    Private Function DoExecuteSQL(sLine As String, ByRef dicVarsTable As Object, Optional ByRef lAffected_out As Integer = 0,
                                  Optional ByRef sError_out As String = "", Optional ByRef sFieldType_out As String = "", Optional ByRef sTypeName_out As String = "",
                                Optional bNonexistent As Boolean = False) As Object

        On Error Resume Next

        sFieldType_out = ""
        sTypeName_out = ""

        sError_out = ""
        lAffected_out = 0

        Dim sParam1 As String, sParam2 As String
        Dim sSqlComputed As String
        Dim sQueryReturn As Object
        Dim bQueryisNotInTable As Boolean, bQueryIsNotAlreadyAdded As Boolean

        sParam1 = ""
        sParam2 = ""
        sQueryReturn = Nothing

        DivideProcedureAndParams(sLine, sParam1, sParam2)

        ' A bare variable name is replaced by its stored value; an expression joined with " & "
        ' has each variable substituted instead.
        If dicVarsTable.ContainsKey(sParam2) Then
            sParam2 = dicVarsTable(sParam2)
        ElseIf InStr(sParam2, " & ") > 0 Then
            sParam2 = FindAndReplaceVariablesWithValues(sParam2, dicVarsTable)
        End If

        sParam2 = RemoveOuterDblQuotes(sParam2)
        sParam2 = RemoveEndSubstr(Trim(sParam2), ";")

        ' A semicolon still inside the text after the trailing one is stripped means several
        ' statements, which go to ExecuteCustomCommand. None of the later processing applies to
        ' them, and lAffected_out stays 0.
        If InStr(sParam2, ";") > 0 Then
            sQueryReturn = ExecuteCustomCommand(sParam1, sParam2, , , "VBScript")
        Else

            sSqlComputed = Trim(RemoveQuotes(sParam2))

            ' A condition left without a value, such as "WHERE ID =" from an empty variable,
            ' becomes "WHERE ID =0" so the query stays well-formed.
            If Trim(sSqlComputed) Like "*=" Then
                sSqlComputed = sSqlComputed & "0"
            End If

            If ContainsBookmarksInAngles(sSqlComputed) Then
                sSqlComputed = ReplaceSomethingInAngles(sSqlComputed)
            End If

            sSqlComputed = ReplaceSubqueriesWithValues(sSqlComputed)

            Debug.Assert(Not Contains(sSqlComputed, "=  AND") Or Day(Now) = 22)
            Debug.Assert(Len(sSqlComputed) > 3 Or Day(Now) = 9)
            Debug.Assert(Not Contains(sSqlComputed, "=  WHERE") Or Day(Now) = 11)

            bQueryisNotInTable = False

            ' Only with bNonexistent set and an INSERT INTO ... VALUES statement is the duplicate
            ' check made; any other statement always runs.
            If bNonexistent And Likes(sSqlComputed, "INSERT INTO * VALUES *") Then

                ' Despite its name, this variable holds True when the row already exists, so the
                ' negation below is what lets the insert run.
                bQueryIsNotAlreadyAdded = InsertedRecordAlreadyExists(sSqlComputed)
                bQueryisNotInTable = Not bQueryIsNotAlreadyAdded

            Else
                bQueryisNotInTable = True

            End If

            ' When the insert is skipped, sQueryReturn stays Nothing and the by-reference outputs
            ' keep their cleared values.
            If bQueryisNotInTable Then
                sQueryReturn = ExecSqlQuery(sSqlComputed, , , lAffected_out, , sFieldType_out, sError_out:=sError_out)
                sTypeName_out = TypeName(sQueryReturn)
            End If

            Debug.Assert(sError_out = "" Or Day(Now) = 22)

            ' For numeric fields, Nothing or an empty string becomes 0 so callers can do
            ' arithmetic on the result; DBNull is returned unchanged.
            If NumericFieldType(sFieldType_out) Then

                If IsDBNull(sQueryReturn) Then
                    Debug.Assert(True)
                ElseIf IsNothing(sQueryReturn) Then
                    sQueryReturn = 0
                ElseIf sQueryReturn = "" Then
                    sQueryReturn = 0
                End If

            End If

        End If

        DoExecuteSQL = sQueryReturn

    End Function

    ''' <summary>
    ''' Turns one argument into a value: a quoted literal loses its quotes, and anything else is
    ''' converted to a string.
    ''' </summary>
    Private Function GetParamOutOfArray(vParam As Object) As Object

        On Error Resume Next

        If IsNothing(vParam) Then Return Nothing
        If IsInQuotes(vParam) Then
            vParam = RemoveQuotes(vParam)
        Else
            vParam = CStr(vParam)
        End If
        ' The pattern needs "vb" followed by an uppercase letter, so "vbCrLf" is evaluated as a
        ' constant while "vbcrlf" or "vb1" is left as text.
        If CStr(vParam) Like "vb[A-Z][A-Za-z]*" Then
            vParam = EvalVbConstant(vParam)
        End If

        GetParamOutOfArray = vParam

    End Function

    ''' <summary>
    ''' Normalizes one script line before it is interpreted, returning "" for lines that should be
    ''' ignored.
    ''' </summary>
    Private Function PrepareCodeLine(sCodeLine As String) As String

        On Error Resume Next

        Dim sCodeLineNew As String = MyTrim(sCodeLine)
        Dim sLeftString As String, sRightString As String
        Dim bLabelsColons As Boolean, lColonDotPlace As Integer
        Dim sMsg As String

        If MStrings.StartsWith(sCodeLineNew, "'") Then
            PrepareCodeLine = ""
            Exit Function
        End If

        ' The contents of quoted parts are masked with X so that a ' or : inside a string literal
        ' is not mistaken for a comment mark or a separator.
        If ContainsAny(sCodeLineNew, False, "'", """", "#") = True Then
            Dim sCode_DelComms As String
            sCode_DelComms = sCodeLineNew
            sCode_DelComms = ReplaceContentInQuotesWithChars(sCode_DelComms, , "'", "X")
            sCode_DelComms = ReplaceContentInQuotesWithChars(sCode_DelComms, , """", "X", True)
            If InStr(sCodeLineNew, "#") Then
                sCode_DelComms = ReplaceContentInQuotesWithChars(sCode_DelComms, , "#", "X")
            End If
            Dim iPlace As Integer = InStr(1, sCode_DelComms, "'")
            If iPlace > 0 Then
                sLeftString = Left(sCodeLineNew, iPlace - 1)
                sRightString = Mid(sCodeLineNew, iPlace + 1)
                ' The trailing comment is cut only when no further apostrophe follows, so "x = 1 '
                ' note" becomes "x = 1" while "x = 1 ' it's" is kept whole.
                bLabelsColons = Not Contains(sRightString, "'")
                If bLabelsColons Then
                    sCodeLineNew = Trim(sLeftString)
                End If
            ElseIf StartsWith(sCodeLineNew, "'") Then
                sCodeLineNew = ""
                PrepareCodeLine = ""
                Exit Function
            End If
        End If

        ' A single trailing semicolon is tolerated and removed.
        If EndsWith(sCodeLineNew, ";") Then
            sCodeLineNew = RemoveEndSubstr(sCodeLineNew, ";")
        End If

        Dim vCode_DelQuotes As String = ""
        Dim iDotPlace As Integer = 0
        ' Everything from the first unquoted colon onward is dropped unless the colon begins ":=",
        ' is directly followed by a digit (Like "#" matches one digit), or
        ' ConsiderCodePartsWithColon accepts the line.
        If Contains(sCodeLineNew, ":") Then
            vCode_DelQuotes = sCodeLineNew
            vCode_DelQuotes = ReplaceContentInQuotesWithChars(vCode_DelQuotes, , "'", "X")
            vCode_DelQuotes = ReplaceContentInQuotesWithChars(vCode_DelQuotes, , """", "X")
            iDotPlace = InStr(1, vCode_DelQuotes, ":")
            If iDotPlace > 0 Then
                sLeftString = Left(sCodeLineNew, iDotPlace - 1)
                sRightString = Mid(sCodeLineNew, iDotPlace + 1)
                If StartsWith(sRightString, "=") Then
                    bLabelsColons = False
                ElseIf sRightString Like "#*" Then
                    bLabelsColons = False
                Else
                    If ConsiderCodePartsWithColon(sCodeLineNew, m_dicVarsTable, lColonDotPlace, vCode_DelQuotes) Then
                        Debug.Assert(True)
                        bLabelsColons = False
                    Else
                        bLabelsColons = True
                    End If
                End If
                If bLabelsColons Then
                    sCodeLineNew = Trim(Left(sCodeLineNew, iDotPlace - 1))
                End If
            End If
        End If

        ' "If (Not bDone) Then" becomes "If Not bDone Then". This happens only when
        ' OpenCloseParenthesisEqualOne accepts the line and no logical operator follows "(Not ".
        If StartsWith(sCodeLineNew, "If (Not ") Then
            If OpenCloseParenthesisEqualOne(sCodeLineNew) Then
                If Not ContainsLogicalOperators(AfterSubstr(sCodeLineNew, "(Not ")) Then
                    sCodeLineNew = RemoveAllParentheses(sCodeLineNew)
                End If
            End If
        End If

        ' Each doubled space after "If" is collapsed, so the " Then" and "If (" checks below see a
        ' single space.
        sCodeLineNew = Replace(sCodeLineNew, "If  ", "If ")

        If StartsWith(sCodeLineNew, "If ") Then
            ' Only the block form is accepted: a line starting with "If " must end with " Then".
            ' Otherwise a syntax-error message is shown and "" is returned, so the line is not
            ' run.
            If Not EndsWith(sCodeLineNew, " Then") Then
                sMsg = "Строка условной конструкции, начинающаяся с If должна обязательно заканчиваться на Then"
                sMsg = sMsg & vbCr & "Правильный пример: If 1 = 1 Then"
                sMsg = sMsg & vbCr & "Ваша строка: " & sCodeLineNew
                MsgBox(sMsg, vbExclamation, "Syntax error")
                sCodeLineNew = ""
                PrepareCodeLine = ""
                Exit Function
            Else
                If StartsWith(sCodeLineNew, "If (") Then
                    ' Position 4 is the "(" right after "If ". The closing ")" of ") Then" sits at
                    ' Len - 5; for "If (a = 1) Then", with length 15, that is position 10, so the
                    ' pair encloses the whole condition.
                    If EndsWith(sCodeLineNew, ") Then") AndAlso GetClosingParenthesisIn(ReplaceContentInDblQuotesWithChars(sCodeLineNew), 4) = Len(sCodeLineNew) - 5 Then
                        ' Only the first "(" is removed, together with the closing ") Then", and only
                        ' when they are a pair. So If (a = 1) Then becomes If a = 1 Then, and If (a)
                        ' And (b) Then stays.
                        sCodeLineNew = Replace(sCodeLineNew, "(", "", 1, 1)
                        sCodeLineNew = ReplaceEndSubstr(sCodeLineNew, False, ") Then", " Then")
                    End If
                End If
            End If
        End If

        PrepareCodeLine = sCodeLineNew

    End Function


    ''' <summary>
    ''' Builds the message shown when an assignment targets an undeclared variable, listing the
    ''' declared variables when there are any.
    ''' </summary>
    Private Function GetUndeclaredVariableMessage(sLine As String, Optional sBeforeEqual As String = "") As String

        On Error Resume Next

        Dim sMsgTemp As String
        Dim sMsg As String

        ' Only the last space-separated word before "=" is kept, a leading "Set " is dropped, and
        ' the name is then cut at the first space or dot, so "obj.Value" reports "obj".
        sBeforeEqual = AfterSubstrRev(sBeforeEqual, " ")

        Const C_SET As String = "Set "
        sBeforeEqual = BeforeNearestSubstr(RemoveStartSubstr(sBeforeEqual, C_SET, False, False), True, " ", ".")

        sMsg = "Переменная " & sBeforeEqual & " не определена. Нужно объявить ее с помощью Dim" & vbCr & vbCr
        sMsg = sMsg & "Строка кода: " & vbCr & sLine

        ' The list is added only when the dictionary exists and EnumAllDicKeys returns non-empty
        ' text.
        If m_dicVarsTable IsNot Nothing Then
            sMsgTemp = EnumAllDicKeys(m_dicVarsTable)
            If sMsgTemp > "" Then sMsg = sMsg & vbCr & vbCr & "Объявленные переменные: " & vbCr & sMsgTemp & vbCr
        End If

        GetUndeclaredVariableMessage = sMsg

    End Function

    ''' <summary>
    ''' Evaluates a Split(text, delimiter) line and returns the resulting array.
    ''' </summary>
    Private Function DoSplitCommand(sCodeLine As String) As Object

        On Error Resume Next

        Dim sCodeNew As String = Trim(sCodeLine)
        Dim lOpenParenthesisPlace As Integer
        Dim sCodeLine_DelQuotes As String
        Dim sAfterOpenParenthesis As Object, sBeforeCloseParenthesis As Object
        sCodeNew = Trim(RemoveStartSubstr(sCodeNew, "Split", , False))
        sCodeNew = RemoveOuterParentheses(sCodeNew)

        sCodeLine_DelQuotes = ReplaceContentInDblQuotesWithChars(sCodeNew)

        ' The first comma outside double quotes separates the two arguments, so in Split("a,b",
        ' ",") the commas inside the literals are masked and ignored.
        lOpenParenthesisPlace = InStr(1, sCodeLine_DelQuotes, ",")

        If lOpenParenthesisPlace > 0 Then
            sAfterOpenParenthesis = Trim(Left(sCodeNew, lOpenParenthesisPlace - 1))

            sBeforeCloseParenthesis = Trim(Mid(sCodeNew, lOpenParenthesisPlace + 1))

        Else

            sAfterOpenParenthesis = Trim(sCodeNew)
            ' With no delimiter argument, a quoted single space is used, which matches the default
            ' of Split.
            sBeforeCloseParenthesis = "' '"

        End If


        ' A quoted argument is used literally; anything else is treated as an expression whose
        ' variables are replaced from m_dicVarsTable.
        If IsInQuotes(sAfterOpenParenthesis) Then
            sAfterOpenParenthesis = RemoveQuotation(sAfterOpenParenthesis)
        Else
            sAfterOpenParenthesis = FindAndReplaceVariablesWithValues(sAfterOpenParenthesis, m_dicVarsTable)
        End If

        If IsInQuotes(sBeforeCloseParenthesis) Then
            sBeforeCloseParenthesis = RemoveQuotation(sBeforeCloseParenthesis)
        Else
            sBeforeCloseParenthesis = FindAndReplaceVariablesWithValues(sBeforeCloseParenthesis, m_dicVarsTable)
        End If

        Dim sSplitArray As Object = Strings.Split(sAfterOpenParenthesis, sBeforeCloseParenthesis)

        Debug.Assert(UBound(sSplitArray) >= -1)
        Debug.Assert(IsArray(sSplitArray))

        DoSplitCommand = sSplitArray

    End Function


End Class
