Imports System.Web
Imports IxbeVex
Imports IxbeVex.MSystem.MFile
Imports IxbeVex.MSystem.MDirectory

Partial Public Class CVBScript

    '''---------------------------------------------------------------------------------------
    ''' <summary>
    ''' SQL concatenations cannot manage numbers or dates, so if a variable appears interleaved
    ''' in a text (Eg "SELECT * FROM Customers WHERE iId=" & iId), when converted into SQL this
    ''' creates a problem:
    ''' SQL = "SELECT * FROM Customers WHERE iId=" & iId
    ''' This function tries to convert this into:
    ''' SQL = "SELECT * FROM Customers WHERE iId=" & iId & ""
    ''' It will work only if the variable is a numeric type, It will not work for date types.
    '''
    ''' It returns the expression with the changes needed to be evaluated and sets the bCombinationFound_out
    ''' variable when a variable is found on the string. In this case the function returns a string
    ''' ready to be evaluated as Sql.
    ''' </summary>
    ''' <param name="sExpression">String to analyze</param>
    ''' <param name="dicVarsTable">Variables table</param>
    ''' <param name="bCombinationFound_out">Variable to set when a variable (To concatenate) is found</param>
    '''---------------------------------------------------------------------------------------
    Public Function ConsiderConcatenationCombinations(ByVal sExpression As String, ByRef dicVarsTable As Dictionary(Of String, String), Optional ByRef bCombinationFound_out As Boolean = False) As String

        ' Any failing step is skipped and execution continues, so a piece that cannot be resolved
        ' keeps whatever value it had before that step.
        On Error Resume Next

        Dim asStrings() As String
        Dim bFound As Boolean
        Dim bFound2 As Boolean
        Dim bIsSql As Boolean
        Dim sSql As String
        Dim iCount As Integer
        Dim iVar As Integer
        Dim iQuotesCount As Integer
        Dim sField As String
        Dim sSql2 As String
        Dim sNewSql As String
        Dim sDatabaseFieldType As String
        Dim sExpression1 As String
        Dim sAux As String
        Dim sVarType As String, NotUsed5 As Integer, sVarName As String, sPropName As String
        Dim sMethodName As String
        Dim sCurrentString As String
        Dim vCurrentValue As Object, sBeforeDot As String
        Dim sAfterDot As String
        Dim iRecordsetField As Integer, sTableName As String
        Dim bIsBetweenNumbers As Boolean
        Dim sMode As String, bIsExpression As Boolean
        Dim sExt As String, sQuote As String, sFunctionName As String = ""
        Dim sResult As String = ""

        bCombinationFound_out = False
        bIsSql = False

        Dim bShowError As Boolean
        Dim bMultipleArrayMembers As Boolean, bFieldFound As Boolean, sPropertySeparator As String, iFieldFound As Integer
        Dim sResultValue As String
        Dim iPos As Integer
        Dim asVars() As String, sVar As String, NotUsed3 As Integer, NotUsed4 As Integer, NotUsed6 As String = ""


        '-Remove spaces and quotes between concatenations
        sExpression1 = sExpression

        ' Drop the closing quote, the "&" and the opening quote, so "a" & "b" becomes "ab". The
        ' variants cover one or two spaces around "&".
        sExpression1 = Replace(sExpression1, """ & """, "")
        sExpression1 = Replace(sExpression1, """ &  """, "")
        sExpression1 = Replace(sExpression1, """  & """, "")
        sExpression1 = Replace(sExpression1, "' & '", "")
        sExpression1 = Replace(sExpression1, " &  ""',", " & ""',")

        sExpression1 = DoConcatenationInsideParenthesis(sExpression1, dicVarsTable)


        sSql2 = sExpression1
        iQuotesCount = SubstringCount(sSql2, """")


        ' Exactly two quotes means a single literal. An integer joined to either end is moved
        ' inside the quotes, so "iId=" & 5 becomes "iId=5" and 5 & "x" becomes "5x".
        If iQuotesCount = 2 Then
            sAux = GetEndingIntegerNumber(sSql2)
            If sAux > "" Then
                If Likes(sSql2, "*"" & " & sAux) Then
                    sSql2 = ReplaceEndSubstr(sSql2, True, """ & " & sAux, sAux & """")
                End If
            End If

            sAux = GetStartingIntegerNumber(sSql2)
            If sAux > "" Then
                If Likes(sSql2, sAux & " & ""*") Then
                    sSql2 = ReplaceStartSubstr(sSql2, sAux & " & """, """" & sAux)
                End If
            End If


        End If

        ' Only SQL text gets simple concatenations removed and Nothing values defaulted below.
        bIsSql = IsSqlCommand(RemoveQuotes(sSql2), True)
        If bIsSql Then
            sSql2 = TryRemoveSimpleConcatenations(sSql2, """", "&")
        End If



        '-Analyse fields and set each one with quotes if is necessary
        asStrings = MySplitEx(sSql2, "&", True, sQuote:="""")

        ' With a single piece there is nothing to join, so the text is returned and
        ' bCombinationFound_out stays False.
        If UBound(asStrings) = 0 Then
            '-There's no '& inside the string, so no need to continue
            '-Because code block contains "&"
            sSql = sSql2
            Return sSql
        End If


        ' Check that there was not a function, because "," inside a function are considered a separator, but it must not
        For iVar = 0 To UBound(asStrings)
            sVarType = ""
            bIsBetweenNumbers = False


            sCurrentString = Trim(asStrings(iVar))

            ' Quotes are stripped whether or not the literal holds inner quotes.
            If StartsWith(sCurrentString, """") And sCurrentString.EndsWithQuote() Then
                If SubstringCount(sCurrentString, """") = 2 Then
                    asStrings(iVar) = RemoveQuotes(sCurrentString)
                Else
                    asStrings(iVar) = RemoveQuotes(sCurrentString)
                End If
            ElseIf sCurrentString Like "vb[A-Z][A-Za-z]*" And Not sCurrentString.Contains(" ") Then
                asStrings(iVar) = MXml.EvalVbConstant(sCurrentString)
            ElseIf IsNumeric(sCurrentString) Then
                asStrings(iVar) = sCurrentString
            ElseIf IsKnownFunction(BeforeParenthesis(sCurrentString, "(", ""), sFunctionName) Then
                asStrings(iVar) = ParseCodeLineAndCall(sCurrentString, False, dicVarsTable, Nothing, False, Nothing)
            ElseIf dicVarsTable.ContainsKey(sCurrentString) Then
                '-Try to read value
                asStrings(iVar) = ReadValue(sCurrentString, dicVarsTable)

                If bIsSql Then
                    '-If the SQL string must contain modifications and is a variable value
                    If dicVarsTable.Item(sCurrentString) Is Nothing Then
                        If sCurrentString Like "i[A-Z][A-z]*" Then
                            asStrings(iVar) = "0"
                        ElseIf sCurrentString Like "s[A-Z][A-z]*" Then
                            asStrings(iVar) = ""
                        End If
                    Else
                        ' A date placed between "#" marks in the neighbouring pieces, such as
                        ' "WHERE d=#" & dDate & "#", is rewritten. A yyyy-mm-dd date is kept as it
                        ' is, while dd.mm.yyyy dates, with or without a time, are reformatted.
                        If IsDate(asStrings(iVar)) Then
                            If EndsWith(asStrings(iVar - 1), "#") Then
                                If StartsWith(RemoveQuotes(asStrings(iVar + 1)), "#") Then
                                    bIsBetweenNumbers = True
                                End If
                            End If
                            If bIsBetweenNumbers Then
                                If asStrings(iVar) Like "####-##-##" Then
                                    Debug.Assert(True)
                                ElseIf asStrings(iVar) Like "##.##.####" Then
                                    asStrings(iVar) = AbsDateFormat(asStrings(iVar))
                                Else
                                    If asStrings(iVar) Like "##.##.#### *" Then
                                        asStrings(iVar) = AbsDateTimeFormat(asStrings(iVar))
                                    Else
                                        Debug.Assert(Day(Now()) = 27)
                                    End If
                                End If
                            End If

                        End If
                    End If
                End If
            Else
                ' The name before the first "(" or "." must be in the table. Recordsets are read
                ' as fields, and other objects as a property or method after the dot.
                If dicVarsTable.ContainsKey(sCurrentString.BeforeNearestSubstr(True, "(", ".")) Then
                    sVarName = sCurrentString.BeforeNearestSubstr(True, "(", ".")

                    sVarType = TypeName(dicVarsTable.Item(sVarName))

                    If sVarType = "Recordset" Then
                        asStrings(iVar) = ReadRecordsetProperty(sCurrentString, dicVarsTable, sTableName, NotUsed5, False, True)
                    Else
                        '-Try to read object/recordset property
                        sBeforeDot = BeforeDot(sCurrentString)
                        sAfterDot = AfterDot(sCurrentString)

                        If dicVarsTable.ContainsKey(sBeforeDot) Then
                            asStrings(iVar) = CStr(ReadObjectPropertyOrDoMethod(sBeforeDot, sAfterDot, dicVarsTable, Nothing, NotUsed6))
                            Debug.Assert(NotUsed6 = "1")
                        Else
                            bShowError = True
                            Debug.Assert(Day(Now()) = 18)
                        End If
                    End If

                ElseIf sCurrentString Like "*(*).*" Then
                    sVarName = sCurrentString.BeforeNearestSubstr(True, "(", ".")

                    If dicVarsTable.ContainsKey(sVarName) Then
                        sVarType = TypeName(dicVarsTable.Item(sVarName))

                        If sVarType = "Recordset" Then
                            asStrings(iVar) = ReadRecordsetProperty(sCurrentString, dicVarsTable, sTableName, NotUsed5, False, True)
                        Else
                            bShowError = True
                        End If
                    Else
                        bShowError = True
                    End If
                Else
                    bIsExpression = IsExpression(sCurrentString)
                    ' Other expressions are evaluated unless they contain "|". In that case the
                    ' text is kept literally.
                    If bIsExpression And Not sCurrentString.Contains("|") Then
                        asStrings(iVar) = ParseCodeLineAndCall(sCurrentString, False, dicVarsTable, Nothing, False, Nothing)
                    Else
                        Debug.Assert(UBound(asStrings) = 0 Or Day(Now()) = 17)

                        asStrings(iVar) = sCurrentString

                    End If

                End If
            End If
        Next iVar

        ' If any piece could not be resolved, the whole result falls back to the text with only
        ' the literal joins merged, and bCombinationFound_out stays False.
        If bShowError Then
            sSql = sExpression1
            Debug.Assert(Day(Now()) = 18)
        Else
            sSql = ""
            For iVar = 0 To UBound(asStrings)
                sSql = sSql & asStrings(iVar)
            Next iVar

            ' Five consecutive quotes left by the joins collapse to two.
            If InStr(1, sSql, """""""""""") > 0 Then
                sSql = Replace(sSql, """""""""""", """""")
            End If

            ' Set only when every piece was resolved and joined.
            bCombinationFound_out = True
        End If

        Return sSql

    End Function

End Class
