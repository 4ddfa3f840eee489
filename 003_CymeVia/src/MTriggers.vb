Imports System.Web
Imports IxbeVex.MArraysAndCollections
Imports IxbeVex.MDatasets
Imports IxbeVex.MFiles
Imports IxbeVex.MMiscTypeConversions
Imports IxbeVex.MNumbers
Imports IxbeVex.MOffice_Word_Excel
Imports IxbeVex.MSql
Imports IxbeVex.MStrings
Imports IxbeVex.MVBScript
Imports IxbeVex.MWords

''' <summary>
''' Triggers are kept as one string: records separated by "~", each with seven "|"-separated fields
''' in the order TurnOn, When, Field, CommandType, Condition, Message, Sql. The string is stored in
''' the database setting "&lt;table&gt;.Triggers" and cached in the session under the same key.
''' </summary>
Module MTriggers


    ''' <summary>
    ''' Loads the stored trigger string for one table and turns it into a DataTable named
    ''' "Triggers", with one column per field. It is returned inside a new DataSet that also carries
    ''' the table's caption as the extended property "TableCaption".
    ''' </summary>
    Public Function GetTriggers(sUserIdOrRole As String, sDbTable As String) As DataSet

        Dim sTriggersSetName As String = sDbTable & ".Triggers"
        Dim sKeyFieldsWithValues As String = ""

        Dim sFullString As String = CDb.ReadDbSetting(sTriggersSetName, sKeyFieldsWithValues)
        ' The column list and separators must match those in UpdateTriggers and the field
        ' positions read by ParseTriggerLine. Otherwise saving and parsing would put values into
        ' the wrong fields.
        Dim dtTriggers As DataTable = BuildDataTableByFullString(sFullString, "~", "|", "Triggers", "TurnOn When Field CommandType Condition Message Sql")

        GetTriggers = New DataSet
        GetTriggers.Tables.Add(dtTriggers)

        Dim sTableCaption As String = CDb.GetTableCaption(sDbTable, True)
        GetTriggers.ExtendedProperties.Add("TableCaption", sTableCaption)

    End Function


    ''' <summary>
    ''' Turns the edited grid back into the "~" and "|" string and writes it to the database
    ''' setting. It returns a Russian status text instead of throwing, and any error comes back as
    ''' "ОШИБКА: " followed by the error description.
    ''' </summary>
    Public Function UpdateTriggers(sUserIdOrRole As String, sDbTable As String, dtTriggers As DataTable) As String

        On Error GoTo l_Error

        Dim sFullString As String = GetFullStringByDataTable(dtTriggers, "~", "|", "TurnOn When Field CommandType Condition Message Sql", True)
        CDb.WriteDbSetting(sDbTable & ".Triggers", sFullString)
        ' ProcessTriggers reads the session copy before the database. Refreshing it here lets
        ' later calls in this session use the new list at once.
        HttpContext.Current.Session(sDbTable & ".Triggers") = sFullString

        UpdateTriggers = "Изменения сохранены"
        Exit Function

l_Error:
        UpdateTriggers = "ОШИБКА: " & Err.Description

    End Function

    ''' <summary>
    ''' Runs every enabled trigger of a table whose When value matches sOperation and whose
    ''' condition holds. It returns the result of the last trigger executed, or "" when none ran.
    ''' The out parameters report an email sent or a document created by a trigger.
    ''' </summary>
    Public Function ProcessTriggers(sOperation As String, Optional dtA As DataTable = Nothing, Optional iRow As Integer = 0, Optional sDbTable As String = "", Optional ByRef sEmailSent_out As String = "", Optional ByRef sDocumentByTemplateCreated_out As String = "") As String

        ' The out values are cleared first, so callers see only what this call produced.
        sEmailSent_out = ""
        sDocumentByTemplateCreated_out = ""

        Dim sTriggers As String = "", bDoTrigger As Boolean, bTurnOn As Boolean, asTriggers() As String,
        i As Integer, sCurrentTrigger As String, drA As DataRow = Nothing, iAffected As Integer,
        sWhen As String, sField As String, sCommandType As String, sCondition As String, sMessage As String,
        sSql As String, sResult As String = "", bResult As Boolean, sNewValue As String = "",
        iUBound As Integer, sProtocolParameter As String, sTemplateCode As String, sConditionSql As String

        ' When iRow is past the last row, drA stays Nothing, and placeholders are then filled
        ' without a current row.
        If dtA IsNot Nothing Then
            If dtA.Rows.Count > iRow Then drA = dtA.Rows(iRow)
        End If

        ' The table name falls back to dtA.TableName, so a caller must pass either sDbTable or a
        ' DataTable.
        If sDbTable = "" Then sDbTable = dtA.TableName

        ' The session cache is tried first. An empty result, from a missing entry or an empty
        ' setting, falls through to a database read, so a table without triggers hits the database
        ' on every call.
        sTriggers = HttpContext.Current.Session(sDbTable & ".Triggers")
        If sTriggers = "" Then
            sTriggers = CDb.ReadDbSetting(sDbTable & ".Triggers")
            HttpContext.Current.Session(sDbTable & ".Triggers") = sTriggers
        End If

        If sTriggers = "" Then Return ""

        ' Each element is one trigger record. A blank element, such as one after a trailing "~",
        ' is skipped because ParseTriggerLine leaves bDoTrigger False for it.
        asTriggers = Split(sTriggers, "~")
        iUBound = UBound(asTriggers)

        For i = 0 To iUBound

            ' Every per-trigger value is reset here because ParseTriggerLine returns early on
            ' blank records without touching its outputs. Without the reset, values from the
            ' previous trigger would carry over.
            bDoTrigger = False

            sWhen = ""
            sField = ""
            sCommandType = ""
            sCondition = ""
            sMessage = ""
            sSql = ""
            sProtocolParameter = ""

            iAffected = 0

            sConditionSql = ""
            bResult = False
            bTurnOn = False

            sCurrentTrigger = asTriggers(i)

            ParseTriggerLine(sCurrentTrigger, bDoTrigger, sWhen, sField, sCommandType, sCondition, sMessage, sSql)

            ' bDoTrigger holds the TurnOn field, so disabled triggers are skipped entirely.
            If bDoTrigger Then

                ' Maps the trigger's When value to the operations that start it. For example,
                ' "WhenInsertOrUpdate" turns on for "edit" but not for "delete". An unknown When
                ' value leaves bTurnOn False.
                If sWhen = "WhenInsert" Then
                    If sOperation = "add" Then bTurnOn = True
                ElseIf sWhen = "WhenUpdate" Then
                    If sOperation = "edit" Then bTurnOn = True
                ElseIf sWhen = "WhenInsertOrUpdate" Then
                    If sOperation = "add" Or sOperation = "edit" Then bTurnOn = True
                ElseIf sWhen = "WhenInsertUpdateDelete" Then
                    If sOperation = "add" Or sOperation = "edit" Or sOperation = "delete" Then bTurnOn = True
                ElseIf sWhen = "WhenRowDelete" Then
                    If sOperation = "delete" Then bTurnOn = True
                ElseIf sWhen = "AfterInsertUpdateDelete" Then
                    ' Here the operation is matched against a list of names, so "edit" and the
                    ' "After…" operations all start this kind of trigger.
                    If LikesAny(sOperation, False, "AfterInsert", "AfterUpdate", "AfterDelete", "edit") Then bTurnOn = True
                ElseIf sWhen = "WhenFieldUpdate" Then
                    If sOperation = "edit" Then
                        Debug.Assert(sOperation = "edit")
                        bTurnOn = True
                    End If
                ElseIf sWhen = "WhenRefresh" Then
                    If sOperation = "refresh" Then bTurnOn = True
                ElseIf sWhen = "WhenFormOpen" Then
                    If sOperation = "FormOpen" Then bTurnOn = True
                ElseIf sWhen = "WhenFormClose" Then
                    If sOperation = "FormClose" Then bTurnOn = True
                ElseIf sWhen = "WhenAppStart" Then
                    ' "WhenAppStart" turns on whatever sOperation is passed.
                    bTurnOn = True 'there we need to check setup workingdays only
                End If

                If bTurnOn Then

                    ' Placeholders in angle brackets in the condition are filled from the current
                    ' row before the condition is evaluated.
                    sConditionSql = sCondition

                    If BookmarksInAnglesExist(sConditionSql, "<", ">", False) Then
                        Debug.Assert(True)
                        sConditionSql = ReplaceSomethingInAnglesByDataTable(sConditionSql, dtA, Nothing, 0, drA)
                    End If

                    ' ConditionMeet may overwrite sConditionSql with the SQL it actually ran. The
                    ' variable is reset for every trigger, so this does not affect the next one.
                    ' An empty condition counts as met.
                    bResult = ConditionMeet(sConditionSql, dtA, iRow, sDbTable, sMessage, sOperation)
                    If Not bResult Then
                        Debug.Assert(True)
                    Else
                        Debug.Assert(True)
                        If bTurnOn Then

                            ' SendEmail and SendSms pass "0" as the new value for placeholder
                            ' filling, and every other command type passes "1".
                            If (sCommandType = "SendEmail" Or sCommandType = "SendSms") Then
                                sNewValue = "0"
                            Else
                                sNewValue = "1"
                            End If

                            ' The Sql field holds the action text for every command type: SQL
                            ' statements, a procedure call, a file to open, or an email
                            ' specification.
                            sProtocolParameter = sSql

                            ' For email or SMS triggers whose Sql field is a single angle-bracket
                            ' token, the token names an email template. For example, "<Welcome>"
                            ' gives the code "Welcome", which is replaced by the generated
                            ' "EmailTo/Subject/Message" text. Square brackets in that text are
                            ' then turned into angles so the next step fills them.
                            If IsInAngles(sProtocolParameter, "<", ">", True) And EqualsAny(sCommandType, "SendEmail", "SendSms") Then
                                sTemplateCode = AfterAndBeforeSubstr(sProtocolParameter, "<", ">", True, False, False, True, 1, "")
                                sProtocolParameter = GetEmailInfoByTemplateID(sTemplateCode)
                                sProtocolParameter = ReplaceAllBracketsForAngles(sProtocolParameter)
                            End If

                            ' Remaining placeholders are filled from row iRow using the operation
                            ' and sNewValue.
                            If BookmarksInAnglesExist(sProtocolParameter, "<", ">", False) Then sProtocolParameter = ReplaceSomethingInAngles(sProtocolParameter, dtA, iRow, sOperation, sNewValue, True, True, True)

                            sResult = ExecuteTrigger(sWhen, sCommandType, "", sMessage, sProtocolParameter, dtA, iRow, iAffected, sEmailSent_out, sDocumentByTemplateCreated_out)

                            ' An error result stops the remaining triggers and is returned as is.
                            ' A successful result is overwritten by any later trigger, so the
                            ' return value reflects the last one executed.
                            If sResult Like "ОШИБКА*" Then Exit For

                        End If

                    End If

                End If

            End If

        Next i

        sOperation = ""
        If sResult > "" Then Debug.Assert(True)

        Return sResult

    End Function

    ''' <summary>
    ''' Runs triggers tied to timed or application events rather than to a table operation. The
    ''' flags are checked in the order minute, hour, app start, app finish, and only the first flag
    ''' that is set selects the When value.
    ''' </summary>
    Public Function DoTriggersOnEvent(Optional bEveryMinute As Boolean = False, Optional bEveryHour As Boolean = False,
            Optional bWhenAppStart As Boolean = False, Optional bWhenAppFinish As Boolean = False, Optional ByRef lAnswer_out As Integer = 0) As Boolean

        ' With Resume Next, any failing statement is skipped and the loop continues with the next
        ' statement.
        On Error Resume Next

        lAnswer_out = 0

        Dim sTriggers As String = "", bDoTrigger As Boolean, bTurnOn As Boolean, asTriggers() As String,
        i As Integer, sCurrentTrigger As String, sWhen As String, sField As String, sCommandType As String,
        sCondition As String, sMessage As String, sSql As String, iLoop As Integer, sDbTable As String = "",
        bEveryLoop As Boolean, bForAll As Boolean, bResult As Boolean

        ' sDbTable is empty here, so the key read is ".Triggers": one trigger list not tied to any
        ' table.
        sTriggers = HttpContext.Current.Session(sDbTable & ".Triggers")
        If sTriggers = "" Then
            sTriggers = CDb.ReadDbSetting(sDbTable & ".Triggers")
            HttpContext.Current.Session(sDbTable & ".Triggers") = sTriggers
        End If

        If sTriggers = "" Then Return ""

        asTriggers = Split(sTriggers, "~")

        For i = 0 To UBound(asTriggers)

            bDoTrigger = False

            sWhen = ""
            sField = ""
            sCommandType = ""
            sCondition = ""
            sMessage = ""
            sSql = ""
            bEveryLoop = False

            sCurrentTrigger = asTriggers(i)

            ParseTriggerLine(sCurrentTrigger, bDoTrigger, sWhen, sField, sCommandType, sCondition, sMessage, sSql)

            If bDoTrigger Then

                ' If no flag is set, bTurnOn keeps its initial False, so no trigger turns on.
                If bEveryMinute Then
                    bTurnOn = sWhen = "WhenEveryMinute"
                ElseIf bEveryHour Then
                    bTurnOn = sWhen = "WhenEveryHour"
                ElseIf bWhenAppStart Then
                    bTurnOn = (sWhen = "WhenAppStart")
                ElseIf bWhenAppFinish Then
                    bTurnOn = (sWhen = "WhenAppFinish")
                End If

                If bTurnOn Then

                    ' A CommandType ending in "ForAll" marks a trigger meant for all rows.
                    bForAll = (sCommandType Like "*ForAll")

                    If bForAll Then
                    Else
                        If sWhen = "WhenAppStart" Then
                            Debug.Assert(True)
                        End If
                        If sWhen = "WhenAppFinish" Then
                            lAnswer_out = iLoop
                        End If
                    End If

                    If bResult Then
                        DoTriggersOnEvent = True
                    End If

                End If

            End If

        Next i

    End Function


    ''' <summary>
    ''' Splits one trigger record on "|" and assigns the seven fields by position. For example,
    ''' "True|WhenInsert|Status|SQL||Saved?|UPDATE …" gives TurnOn True, When "WhenInsert",
    ''' CommandType "SQL" and an empty Condition.
    ''' </summary>
    Public Sub ParseTriggerLine(sTriggerLine As String, Optional ByRef bTurnOn_out As Boolean = False, Optional ByRef sWhen_out As String = "", Optional ByRef sField_out As String = "", Optional ByRef sCommandType_out As String = "", Optional ByRef sCondition_out As String = "", Optional ByRef sMessage_out As String = "", Optional ByRef sSql_out As String = "")

        On Error Resume Next

        ' A blank record returns before the outputs are reset, so the caller must clear them
        ' itself, as the loops above do.
        If Trim(sTriggerLine) = "" Then Exit Sub

        bTurnOn_out = False
        sWhen_out = ""
        sField_out = ""
        sCommandType_out = ""
        sCondition_out = ""
        sMessage_out = ""
        sSql_out = ""

        ' Under Resume Next, a record with fewer than seven fields gets IndexOutOfRange errors on
        ' the missing positions, which are skipped, so those outputs stay "". Any fields after the
        ' seventh are ignored.
        Dim asAll() As String = Split(sTriggerLine, "|")
        Debug.Assert(UBound(asAll) = 6)
        ' The text is converted to Boolean, so "True" or a non-zero number enables the trigger. A
        ' value that cannot be converted raises an error, which is skipped, leaving the trigger
        ' off.
        bTurnOn_out = asAll(0)
        sWhen_out = asAll(1)
        sField_out = asAll(2)
        sCommandType_out = asAll(3)
        sCondition_out = asAll(4)
        sMessage_out = asAll(5)
        sSql_out = asAll(6)

    End Sub

    ''' <summary>
    ''' Looks up tblEmailTemplates by EmailType equal to the quoted template code. It builds a
    ''' three-line email specification separated by vbCr whose recipient is the fixed placeholder
    ''' &lt;tblMain&gt;.&lt;Email&gt;. If no template is found, it returns "", and the trigger then
    ''' gets an empty email specification.
    ''' </summary>
    Private Function GetEmailInfoByTemplateID(sTemplateCode As String) As String

        Dim sEmailFrom_NA As String, sEmailSubject_NA As String, sEmailBody_NA As String

        Dim sTemplatesSql As String = "SELECT * FROM tblEmailTemplates WHERE EmailType = " & Quotes(sTemplateCode), dtTemplates As DataTable = MyOpenDataTable(sTemplatesSql)

        GetEmailInfoByTemplateID = ""

        If DataTableIsOpen(dtTemplates, True, True) Then
            sEmailSubject_NA = GetFieldValue(dtTemplates, "EmailSubject", -1)
            sEmailBody_NA = GetFieldValue(dtTemplates, "EmailBody", -1)
            sEmailFrom_NA = GetFieldValue(dtTemplates, "EmailFrom", -1)
            GetEmailInfoByTemplateID = "EmailTo: <tblMain>.<Email>"
            GetEmailInfoByTemplateID &= vbCr & "Subject: " & sEmailSubject_NA
            GetEmailInfoByTemplateID &= vbCr & "Message: " & sEmailBody_NA
        End If

    End Function

    ''' <summary>
    ''' Decides whether a trigger condition holds for row iRow. With a KeyField extended property on
    ''' dtA, the condition is treated as SQL: literal cases are settled in code and the rest is
    ''' checked against the database. Without one, it is split into left operand, operator and right
    ''' operand and compared as values. sCondition is overwritten with the SQL last built. If an
    ''' error occurs, the handler runs and the function ends without a Return, giving False.
    ''' </summary>
    Private Function ConditionMeet(ByRef sCondition As String, ByRef dtA As DataTable, Optional iRow As Integer = 0, Optional sDbTable As String = "", Optional sMessage As String = "", Optional sOperation As String = "", Optional ByRef iRowsCount_out As Integer = -1) As Boolean

        On Error GoTo l_Error

        ' -1 means no row count was read. DataTableIsOpen sets this value only on the database
        ' paths.
        iRowsCount_out = -1

        If sCondition = "" Then Return True

        Dim dr As DataRow = Nothing, dt As DataTable, iCount As Integer, sFieldsLine As String,
            sMsgBoxMessage As String = "", sCheckSql As String = "", sSql As String = "",
            sKeyName As String = "", sKeyValue As String = "",
            sLeftPart As String = "", sRightPart As String = "", sOperatorPart As String = "", sConditionSql As String = "", sSqlSelect As String = "",
            sResult As String = ""

        If dtA IsNot Nothing Then
            If dtA.Rows.Count > iRow Then
                dr = dtA.Rows(iRow)
            End If
        End If

        If sDbTable = "" AndAlso dtA IsNot Nothing Then
            sDbTable = dtA.TableName
        End If

        sKeyName = ReadExtendedProperty(dtA, "KeyField", False)

        sConditionSql = Trim(sCondition)

        If sConditionSql = "" Then
            sResult = "1"
        Else

            If sKeyName > "" Then

                ' Square-bracket field references are turned into angle placeholders so that the
                ' next call fills them with row values.
                sConditionSql = ReplaceBracketsForAnglesEx(sConditionSql, dtA)

                If sConditionSql Like "*[=><]*[[]*[]]*" Then
                End If

                sConditionSql = ReplaceSomethingInAngles(sConditionSql, dtA, iRow, "Триггеры", "", True, True, True)

                ' A condition that resolves to the literal "FALSE" fails at once, without any SQL
                ' being run.
                If sConditionSql = "FALSE" Then Return False

                sMsgBoxMessage = "SQL условия:" & vbCr & sConditionSql

                ' Subqueries are replaced by their values, with "NULL" where there is none. The
                ' message text records both versions for the CONDITIONSQL diagnostic.
                sSql = CDb.ReplaceSubqueriesWithValues(sConditionSql, "NULL", "", 0)
                If sSql <> sConditionSql Then
                    sMsgBoxMessage &= vbCr & vbCr & "Без подзапросов:" & vbCr & sSql
                    sConditionSql = sSql
                End If

                ' dr must exist on this path. If the row's key is still empty, the largest key
                ' already in the table is used instead.
                sKeyValue = If(IsDBNull(dr(sKeyName)), "", CStr(dr(sKeyName)))
                If sKeyValue = "" Then
                    sSql = "SELECT MAX(" & sKeyName & ") FROM " & Brackets(sDbTable)
                    sKeyValue = CStr(ExecSqlQuery(sSql, Nothing, Nothing, 0, False, "", False, "", True, False, False, "", "", False))
                End If

                ' "TRUE = -1" is turned into "1 = 1" first so it stays true on both database
                ' types. Any other TRUE becomes -1 on Access and 1 otherwise, and FALSE becomes 0.
                ' For example, "Paid = TRUE" becomes "Paid = 1" when not on Access.
                sConditionSql = Replace(sConditionSql, "TRUE = -1", "1 = 1", , , CompareMethod.Text)
                sConditionSql = Replace(sConditionSql, "TRUE", IIf(CDb.AccessCurrent, "-1", "1"), , , CompareMethod.Text)
                sConditionSql = Replace(sConditionSql, "FALSE", "0", , , CompareMethod.Text)

                sConditionSql = SurroundEqualSignWithSpaces(sConditionSql)

                ' Conditions reduced to a constant comparison are decided without a query, and
                ' "NULL = ''" counts as met.
                If EqualsAny(sConditionSql, "0 = 1", "1 = 0") Then
                    sResult = "0"
                ElseIf EqualsAny(sConditionSql, "0 = 0", "1 = 1", "-1 = -1", "-1=-1") Then
                    sResult = "1"
                ElseIf EqualsAny(sConditionSql, "NULL = ''", "'' = NULL") Then
                    sResult = "1"
                Else
                    ' Conditions with no subquery and no parentheses are evaluated in code. Those
                    ' with AND or OR go through CompareLogicalLine. A single comparison is split
                    ' at its operator: for "5 > 3", the left part "5" and right part "3" are both
                    ' numeric and are compared directly. Two quoted strings are compared without
                    ' their quotes, and any other shape falls back to CompareLogicalLine.
                    If Not Contains(sConditionSql, "SELECT ") Then

                        If ContainsOperator(sConditionSql, False, True, False, sSqlSelect) Then
                            If sSqlSelect > "" And Not ContainsParenthesis(sConditionSql, "(", ")") Then
                                If ContainsAny(sConditionSql, False, " AND ", " OR ") Then
                                    sResult = MyAbs(CompareLogicalLine(sConditionSql))
                                Else
                                    sLeftPart = Trim(BeforeSubstr(sConditionSql, sSqlSelect, False, 1, True, True, False))
                                    sRightPart = Trim(AfterSubstr(sConditionSql, sSqlSelect, False, 1, False, False, 1))
                                    If (IsNumeric(sLeftPart) And IsNumeric(sRightPart)) Or (IsInQuotes(sLeftPart) And IsNumeric(sRightPart)) Then
                                        sResult = MyAbs(CompareTwoValues(sLeftPart, sRightPart, sSqlSelect))
                                    ElseIf (IsInQuotesOrInApostrophes(sLeftPart) And IsInQuotesOrInApostrophes(sRightPart)) Then
                                        sResult = MyAbs(CompareTwoValues(RemoveQuotes(sLeftPart), RemoveQuotes(sRightPart), sSqlSelect))
                                    End If
                                    If sResult = "" Then sResult = MyAbs(CompareLogicalLine(sConditionSql))
                                End If
                                Debug.Assert(sResult > "")
                            End If
                        End If

                    End If
                End If

                ' Conditions still undecided are checked against the database.
                If sResult = "" Then

                    If sOperation = "add" Then

                        ' For an "add", the condition is first tried against the table. If no
                        ' stored row matches, it is evaluated as a standalone expression: "SELECT
                        ' (cond)" on Access, or "SELECT 1 WHERE (cond)" elsewhere. If rows match,
                        ' CDb.ExecExpression evaluates it against the in-memory row.
                        sCheckSql = "SELECT TOP 1 1 FROM " & Brackets(sDbTable) & " WHERE " & sConditionSql

                        dt = MyOpenDataTable(sCheckSql)

                        If DataTableIsOpen(dt, True, False, iRowsCount_out) Then
                            If dt.Rows.Count = 0 Then
                                If CDb.AccessCurrent Then
                                    sCheckSql = "SELECT " & Parentheses(sConditionSql)
                                    dt = MyOpenDataTable(sCheckSql)
                                Else
                                    sCheckSql = "SELECT 1 WHERE " & Parentheses(sConditionSql)
                                    dt = MyOpenDataTable(sCheckSql)
                                End If
                                sResult = MyAbs(CBoolPS(GetFieldValue(dt, "", 0)))
                            Else
                                sResult = CDb.ExecExpression(sConditionSql, dtA, iRow)
                            End If
                        End If
                    Else
                        ' For other operations, the check is limited to the current record by its
                        ' key. String keys are quoted with apostrophes doubled, so O'Neil becomes
                        ' 'O''Neil'. Other key types are appended as they are.
                        sCheckSql = "SELECT TOP 1 1 FROM " & Brackets(sDbTable) & " WHERE " & sConditionSql

                        If sKeyName > "" And sKeyValue > "" Then
                            If dtA.Columns(sKeyName).DataType Is GetType(String) Then
                                sCheckSql &= " AND " & sKeyName & " = '" & Replace(sKeyValue, "'", "''") & "'"
                            Else
                                sCheckSql &= " AND " & sKeyName & " = " & sKeyValue
                            End If
                        End If

                        dt = MyOpenDataTable(sCheckSql)

                        If DataTableIsOpen(dt, True, False, iRowsCount_out) Then
                            ' A returned row means the condition holds for this record.
                            If iRowsCount_out > 0 Then
                                sResult = GetFieldValue(dt, "", 0)
                                Debug.Assert(sResult = "1")
                            Else
                                ' When nothing matched and the table is empty, a condition that
                                ' names none of the table's fields is re-run against tblSettings.
                                ' This lets constant conditions still pass on an empty table.
                                sResult = "0"
                                iCount = CDb.CountRecords(sDbTable, "", False, True)
                                If iCount = 0 Then
                                    Debug.Assert(Day(Now()) = 16)
                                    sFieldsLine = CDb.GetFieldsLine(sDbTable, ";", False)
                                    If Not ExpressionContainsAnyField(sConditionSql, sFieldsLine, ";") Then
                                        Dim sSql2 As String = "SELECT TOP 1 1 FROM tblSettings WHERE " & sConditionSql
                                        dt = MyOpenDataTable(sSql2)
                                        sResult = GetFieldValue(dt, "", 0)
                                        If sResult = "1" Then
                                            Debug.Assert(CDb.CountRecords(sDbTable, "", False, True) = 0)
                                        End If
                                    End If
                                End If
                            End If
                        Else
                            sResult = "0"
                        End If

                    End If

                End If

            Else

                ' On the path without a key, subqueries become values, with "'<%nothing%>'"
                ' standing in for empty results. The result is then filled from the row and split
                ' into left operand, operator and right operand. Only a comparison operator
                ' produces a result; otherwise sResult stays "".
                If Contains(sConditionSql, "(select ") Then
                    Debug.Assert(Not ContainsAngles(sConditionSql, "<", ">"))
                    sConditionSql = CDb.ReplaceSubqueriesWithValues(sConditionSql, "'<%nothing%>'", "", 0)
                End If

                sConditionSql = ReplaceSomethingInAngles(sConditionSql, dtA, iRow, "Триггеры", "", True, True, True)

                If sConditionSql = "FALSE" Then Return False

                ParseExpression(sConditionSql, "", sLeftPart, sRightPart, sOperatorPart)

                If ContainsCompareOperator(sOperatorPart, sSqlSelect, 0, True) Then
                    sLeftPart = RemoveQuotes(sLeftPart)
                    sRightPart = RemoveQuotes(sRightPart)
                    sResult = MyAbs(CompareTwoValues(sLeftPart, sRightPart, sSqlSelect))
                End If

            End If

            ' A Message field of "CONDITIONSQL" or "<CONDITIONSQL>" shows the condition SQL and
            ' its outcome. The box appears only when the process is interactive, so it never
            ' blocks a server with no desktop.
            If LikesAny(sMessage, False, "CONDITIONSQL", "<CONDITIONSQL>") Then
                sMsgBoxMessage &= vbCr & vbCr & "Условие" & IIf(CBoolPS(sResult), "", " НЕ") & " выполняется."
                If Environment.UserInteractive Then MsgBox(sMsgBoxMessage, MsgBoxStyle.Information, "Условие")
            End If

        End If

        ' The caller gets back the exact SQL that decided the result: the check query if one was
        ' built, otherwise the rewritten condition.
        sCondition = IIf(sCheckSql > "", sCheckSql, sConditionSql)

        Return CBoolPS(sResult)

l_Error:

        ErrorHandler("Условие триггера", IIf(sCheckSql > "", sCheckSql, sConditionSql), sDbTable)

    End Function


    ''' <summary>
    ''' Carries out one trigger action according to sCommandType. It returns "1" when something was
    ''' done and "0" by default. Errors return text starting with "ОШИБКА ТРИГГЕРА", which still
    ''' matches the "ОШИБКА*" test in ProcessTriggers.
    ''' </summary>
    Private Function ExecuteTrigger(sWhen As String, sCommandType As String, sCondition As String, sMessage As String, sSql As String, dtA As DataTable, Optional iRow As Integer = 0, Optional ByRef iAffected_out As Integer = 0, Optional ByRef sEmailSent_out As String = "", Optional ByRef sDocumentByTemplateCreated_out As String = "") As String

        On Error GoTo l_Error

        iAffected_out = 0
        sEmailSent_out = ""
        sDocumentByTemplateCreated_out = ""

        ' A trigger with an empty When value does nothing.
        If sWhen = "" Then Return ""

        Dim sCurrentCode As String = "", sProcedureParams As String = "", dr As DataRow = Nothing,
            bDoTrigger As Boolean, sEmailNotificationList As String = "", iCurrentTriggerId As Integer, iParamCount As Integer, iRowIndex As Integer,
            sProcedureName As String = "", sProcedureType As String = "", sProcedureCode As String = "", oResult As Object, i As Integer

        Dim sRowsAffected As String = "0", sCustomMessage As String = "", sID As String, sDbTable As String,
            bTriggerOnAllRows As Boolean, sProtocolParameterString As String = "", sDbObjectName As String = ""

        bTriggerOnAllRows = sCommandType Like "*ForAll"

        If dtA IsNot Nothing Then
            If dtA.Rows.Count > iRow Then dr = dtA.Rows(iRow)
        End If

        ' OpenFile runs the Sql field as a command line through Shell, after ProcessMessage.
        If sCommandType = "OpenFile" Then

            bDoTrigger = ProcessMessage(sMessage)
            If bDoTrigger Then
                Call Shell(sSql)
                sRowsAffected = "1"
            End If

        ElseIf sCommandType = "SendEmail" Then

            bDoTrigger = ProcessMessage(sMessage)
            If bDoTrigger Then
                ' A send result starting with "1" sets sEmailSent_out to "1|" followed by the
                ' notification list filled in by the send.
                sRowsAffected = ParseEmailInfoAndSend(sSql, dtA, "Trigger", sEmailNotificationList, , , iCurrentTriggerId, iRowIndex)
                If sRowsAffected Like "1*" Then
                    sEmailSent_out = "1|" & sEmailNotificationList
                End If
            End If

        ElseIf sCommandType Like "SendSms*" Then

            ' The "ForAll" SMS variant does nothing here. The single-row send leaves sRowsAffected
            ' at "0" whatever it returns.
            If bTriggerOnAllRows Then
            Else
                bDoTrigger = ParseSmsInfoAndSend(sSql, dtA, "Trigger")
            End If

        ElseIf sCommandType Like "SQL*" Or sCommandType = "" Then

            bDoTrigger = ProcessMessage(sMessage)
            If bDoTrigger And sSql > "" Then

                ' Placeholders and subqueries are resolved first. The text is then split on ";"
                ' and each command runs separately. For "UPDATE a …; UPDATE b …", where the first
                ' affects 0 rows and the second 2, the result is "1".
                sSql = ReplaceSomethingInAngles(sSql, dtA, iRow, "Выполнение триггера", "", True, True, True)
                sSql = CDb.ReplaceSubqueriesWithValues(sSql, "NULL", "", 0)

                If LikesAny(RemoveAngles(sMessage, "<", ">"), False, "SQL") Then
                ElseIf LikesAny(RemoveAngles(sMessage, "<", ">"), False, "CONDITIONSQL") Then
                End If

                Dim asSql() As String = MySplitSqlCommands(sSql, ";")

                For i = 0 To UBound(asSql)
                    sSql = ""
                    iAffected_out = 0
                    sSql = asSql(i)
                    Call ExecSqlQuery(sSql, Nothing, Nothing, iAffected_out, False, "", False, sProtocolParameterString, False, False, False, "", "", False)
                    If iAffected_out > 0 Then
                        sRowsAffected = "1"
                    End If
                Next i

            End If

        ElseIf sCommandType Like "CustomCommand*" Or UCase(sCommandType) = "PROCEDURE" Then

            ' A procedure trigger asks for confirmation only when it has a message. If the message
            ' is declined, it returns "" rather than "0".
            If sMessage > "" Then
                bDoTrigger = ProcessMessage(sMessage)
                If Not bDoTrigger Then Return ""
            End If

            ' When the Sql field is just the name of a row in tblProcedures, that row's stored
            ' code is loaded and run through this same function. The result of that nested call is
            ' returned directly.
            If IsFieldName(sSql) Then

                If ProcedureExists(sSql) Then

                    sProcedureName = sSql
                    sDbObjectName = "ProcedureName = " & Quotes(sProcedureName)
                    CDb.FillVariablesWithFieldValues("tblProcedures", sDbObjectName, "ProcedureType", sProcedureType, "ProcedureCode", sProcedureCode)

                    sRowsAffected = ExecuteTrigger(sWhen, sCommandType, sCondition, sMessage, sProcedureCode, dtA, iRow, iAffected_out, sEmailSent_out, sDocumentByTemplateCreated_out)

                    Return sRowsAffected
                Else
                    Debug.Assert(True)
                End If

            End If

            ' The text is split into a command name and its parameters. The parameter count is the
            ' number of commas outside apostrophe-quoted text plus one, so "a, 'x,y', b" counts as
            ' 3.
            DivideProcedureAndParams(sSql, sCurrentCode, sProcedureParams)
            iParamCount = SubstringCount(RemoveContentInQuotes(sProcedureParams, "'"), ",") + 1

            If sCurrentCode = "MsgBox" Then

            ElseIf sCurrentCode = "ShowForm" Then

                ' ShowForm stores the form name in the session and redirects to Details.aspx.
                ' Passing True ends the current response.
                HttpContext.Current.Session("CustomForm") = RemoveQuotation(sProcedureParams)
                HttpContext.Current.Response.Redirect("Details.aspx", True)

            ElseIf sCurrentCode = "OpenDetailsForm" Then
                ' For parameters "Orders, ID=5", sDbTable becomes "Orders", sID becomes "5", and
                ' the redirect goes to "Details.aspx?DbTable=Orders&ID=5".
                sProcedureParams = RemoveAllQuotes(sProcedureParams, True, True)
                sDbTable = BeforeComma(sProcedureParams)
                sCustomMessage = Trim(AfterComma(sProcedureParams))
                sID = AfterSubstr(sCustomMessage, "=", False, 1, True, False, 1)
                sProtocolParameterString = "Details.aspx?DbTable=" & sDbTable & "&ID=" & sID
                HttpContext.Current.Session("DbTable") = sDbTable
                HttpContext.Current.Response.Redirect(sProtocolParameterString, True)

            ElseIf ProgramCommandExists(sCurrentCode) Then

            ElseIf ProcedureExists(sCurrentCode) Then
                oResult = CMenu.ExecuteProcedure(sCurrentCode & ", " & sProcedureParams)

            Else
                Debug.Assert(True)
            End If

            ' Every branch that reaches this line, including MsgBox and procedures already run
            ' through CMenu, is also passed to ExecuteCustomCommand.
            sRowsAffected = CStr(ExecuteCustomCommand(sCurrentCode, sProcedureParams, "", False, "Trigger", dtA, Nothing, Nothing))

            ' The error prefix is rewritten to mark the error as a trigger error. On success,
            ' DocumentByTemplate's result is treated as a file path and reported by its short
            ' name.
            If StartsWithAny(sRowsAffected, "ОШИБКА") Then
                sRowsAffected = Replace(sRowsAffected, "ОШИБКА", "ОШИБКА ТРИГГЕРА")
            Else
                If sCurrentCode = "DocumentByTemplate" Then
                    sDocumentByTemplateCreated_out = "Документ создан " & GetShortFileName(sRowsAffected, True)
                End If
                sRowsAffected = "1"
            End If

        ElseIf sCommandType Like "VBScript*" Then

        End If

        ExecuteTrigger = sRowsAffected
        Exit Function

l_Error:

        ' The error number and description are returned as text, so ProcessTriggers stops at this
        ' trigger instead of an exception propagating.
        sRowsAffected = "ОШИБКА ТРИГГЕРА: " & Err.Number & ": " & Err.Description
        ExecuteTrigger = sRowsAffected

    End Function


    ''' <summary>
    ''' Decides whether a trigger may proceed. An empty message, or one of the bare tokens SQL,
    ''' CONDITIONSQL, EMAIL or E-MAIL (case-insensitive, angles ignored), returns True. Callers in
    ''' this module pass only sMessage, so any &lt;SQL&gt; or &lt;ConditionSql&gt; in the text are
    ''' replaced with "".
    ''' </summary>
    Private Function ProcessMessage(sMessage As String, Optional sSql As String = "", Optional sConditionSql As String = "") As Boolean

        On Error Resume Next

        If sMessage > "" Then

            Dim iAnswer As Integer, iResult As Integer, sCaption As String, sText As String

            ' A message ending in "?" selects an OK/Cancel question style with the caption
            ' "Подтверждение". Any other message selects the information style with "Сообщение".
            iResult = IIf(EndsWith(sMessage, "?"), vbOKCancel + vbQuestion, vbInformation)
            sCaption = IIf(EndsWith(sMessage, "?"), "Подтверждение", "Сообщение")

            If UCase(RemoveAngles(sMessage, "<", ">")) = "SQL" Then
                ProcessMessage = True
            ElseIf UCase(RemoveAngles(sMessage, "<", ">")) = "CONDITIONSQL" Then
                ProcessMessage = True
            ElseIf EqualsAny(UCase(RemoveAngles(sMessage, "<", ">")), "EMAIL", "E-MAIL") Then
                ProcessMessage = True
            Else

                sText = sMessage

                If InStr(1, sText, "<SQL>", vbTextCompare) > 0 Then
                    sText = Replace(sText, "<SQL>", sSql, , , vbTextCompare)
                End If

                If InStr(1, sText, "<ConditionSql>", vbTextCompare) > 0 Then
                    sText = Replace(sText, "<ConditionSql>", sConditionSql, , , vbTextCompare)
                End If

                ' iAnswer is set to 1 directly, so this branch also returns True.
                iAnswer = 1
                ProcessMessage = (iAnswer = 1)

            End If

        Else
            ProcessMessage = True
        End If

    End Function

End Module
