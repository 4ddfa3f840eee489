Imports GarvaNor.MDatasets
Imports GarvaNor.MStrings

Partial Public Module MVBScript
    ''' <summary>
    ''' Replace a variable concatenated into an expression SQL with its value.
    ''' </summary>
    ''' <param name="sLine">The expression with variable concatenated.</param>
    ''' <param name="sConcatExp">This is the string that show how is the variable concatenated on JavaScript.</param>
    ''' <param name="sVariableValue">Is the value of the variable concatenated.</param>
    ''' <returns>Returns the expression but with the variable's value having been copied into it instead of the concatenation expression.</returns>
    Private Function ReplaceConcatVariableWithValue(ByVal sLine As String, ByVal sConcatExp As String, ByVal sVariableValue As String, _
                                                    Optional ByRef bWas_out As Boolean = False) As String
        Dim bENABLE_INDONESIA_DATE As Boolean = True

        On Error Resume Next

        ' Initialize output variables of the function
        bWas_out = False

        Dim bIsDate_loc As Boolean
        Dim bSurrounded_loc As Boolean
        Dim bIsSqlExp As Boolean
        Dim bNeedToBeEnclosed As Boolean

        Dim nIdxFound As Integer
        Dim sField As String, sTable As String
        Dim sLeftExpression As String
        Dim sResult As String
        Dim sRightExpression As String
        ' Iterators
        Dim n As Integer

        Dim sExcludeEnclosingStrings As String = ""

        sResult = sLine
        Dim sOriginalValue As String = sVariableValue

        For n = 0 To 999
            If Contains(sResult, sConcatExp, False, nIdxFound) Then
                sVariableValue = sOriginalValue
                sLeftExpression = ""
                sRightExpression = ""
                bSurrounded_loc = False
                bIsDate_loc = False
                bIsSqlExp = False
                bNeedToBeEnclosed = False

                ' we extracts up nPos-1 characters from the first part.
                sLeftExpression = Left(sResult, nIdxFound - 1)

                ' Extract the right string from the end of the concatenation expression
                sRightExpression = Mid(sResult, nIdxFound + Len(sConcatExp))

                If EndsWith(sLeftExpression, "#", False) And StartsWith(sRightExpression, "#", False) Then
                    bIsDate_loc = True

                    If MyIsDate(sVariableValue, Date.MinValue, False) Then
                        ' Format dates in SQL way
                        sVariableValue = AbsDateFormat(RemoveSurround(sVariableValue, """", "'", "#"), "", False, True, False)
                    End If
                ElseIf EndsWith(sLeftExpression, "'", False) And StartsWith(sRightExpression, "'", False) Then
                    bIsDate_loc = True

                    If MyIsDate(sVariableValue, Date.MinValue, False) Then
                        ' Format dates in SQL way
                        If sVariableValue Like "########" And bENABLE_INDONESIA_DATE Then
                            ' Indonesia long date format stays as it is
                            Debug.Assert(True)
                        ElseIf sVariableValue Like "?####-##-##?" And Left(sVariableValue, 1) = "#" Then
                            Debug.Assert(True)
                            ' ODBC date format must not keep its surrounding chars
                            sVariableValue = RemoveSurround(sVariableValue, """", "'", "#")
                        Else
                            ' Confirm hypothesis
                            Debug.Assert(Not IsSurrounded(sVariableValue, "", 0, False) Or Day(Now) = 4)
                        End If
                    Else
                        ' Double any single quote to keep it inside the SQL literal
                        sVariableValue = Replace(sVariableValue, "'", "''")
                    End If
                End If

                If bIsDate_loc Then
                    ' We handle dates yet, we don't need it too.
                    Debug.Assert(True)
                Else
                    ' Just enclose the string value with single or double quote
                    ' to insert the value as string into the SQL
                    bSurrounded_loc = IsSurrounded(sVariableValue, sExcludeEnclosingStrings, 0, True)

                    If bSurrounded_loc Then
                        Debug.Assert(Day(Now) = 24)
                        If sExcludeEnclosingStrings = "'" Then
                            ' We have a single Quote (') as surrounding char on variable 's value
                            ' Let's see the pre-variable value if is a date
                            If IsDate(sVariableValue) Then
                                ' We dont't need to enclose data with double quotes(")
                                bNeedToBeEnclosed = False
                            Else
                                ' We have a string expressian enclosed by single quotes then
                                ' we have to enclose it with double quotes to build right
                                ' an SQL expression with the value fo a string-type field
                                bNeedToBeEnclosed = True
                            End If
                        ElseIf sExcludeEnclosingStrings = """" Then
                            ' We have a double Quote (") as surrounding char on variable 's value

                            ' We have a string expressian enclosed by double quotes then
                            ' we have to enclose it with single quotes to build right
                            ' an SQL expression with the value fo a string-type field
                            bNeedToBeEnclosed = True
                        ElseIf sExcludeEnclosingStrings = "#" Then
                            ' We have a Pound Sign (#) as surrounding char on variable 's value

                            bIsSqlExp = IsSqlCommand(sLeftExpression, True, "")

                            ' Is a PlainText SQL sentence with a date expression inside?
                            If bIsSqlExp Then
                                ' Yes, check if the yet surrounded value is a date
                                If IsDate(RemoveSurround(sVariableValue, """", "'", "#")) Then
                                    ' We already have handed this case in Dataset.GetIsert, but
                                    ' when we call this function from WFM (for inst ance) we need
                                    ' a last check.
                                    bNeedToBeEnclosed = False
                                End If
                            End If
                        End If

                        If bNeedToBeEnclosed Then
                            ' copy the value between sorrounding char for use the variable in Sql Expression.
                            sVariableValue = RemoveSurround(sVariableValue, """", "'", "#")
                        End If
                    End If
                End If


                If sVariableValue = "" Then
                    ' Exists a "alaTabella.alCampo=cVar" has not assignated but are nullable
                    If Trim(UCase(sLeftExpression)) Like "*UPDATE * SET *=" Then
                        ' Find the field and the table of the UPDATE that assigns the empty value,
                        ' like: "UPDATE alaTabella SET alCampo=" & cVar
                        sField = GetEndingFieldInExp(Trim(RemoveEndSubstr(Trim(sLeftExpression), "=", False, True)), False)
                        sTable = GetStartingDbTableInExp(AfterSubstr(sLeftExpression, "UPDATE ", False, 1, False, False, 1, 0), False)
                        sVariableValue = "NULL"
                    ElseIf LikesAny(Trim(sLeftExpression), True, "*# /", "*#/", "*? /", "*?/") Then
                        If StartsWith(sRightExpression, ")", False) Then
                            Debug.Assert(Day(Now) = 14)
                            sVariableValue = "NULL"
                        End If
                    End If
                End If

                ' finally, let's create the expression, concatenating the leftpart the value of the variable and 
                ' the right part
                sResult = sLeftExpression & sVariableValue & sRightExpression

                ' Finally, and if is not enclosed, we can declare it as expression for the database server.
                If UCase(sVariableValue) = "NULL" Then
                    sResult = Replace(sResult, "'NULL'", "NULL", , , CompareMethod.Text)
                End If

                bWas_out = True
            Else
                Exit For
            End If
        Next

        Return sResult
    End Function
End Module
