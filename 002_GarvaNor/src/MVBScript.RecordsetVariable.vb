' Rewrites a code line so that each mention of a recordset variable is replaced by the value that
' ReadRecordsetProperty reads for it from the variables table.
' ReplaceAllMentionsOfRecordsetVariableInCodeLine walks the line one mention at a time. For each
' mention it splits the line into the text before it, the field reference and the text after it.
' It then splices the looked-up value back in once DoSurroundOrNot has settled how the value is
' wrapped. When a looked-up value is empty or NULL and stands next to an operator,
' GetEmptyValueByLeftAndRight picks a literal such as '', "", 0 or NULL, first from the
' surrounding text and then from the field type.
Partial Public Module MVBScript

    Public Function ReplaceAllMentionsOfRecordsetVariableInCodeLine(ByVal sCodeLine As String,
                                                                    ByVal sSpacedLine As String,
                                                                    ByVal sVariableName As String,
                                                                    ByVal lVariableIn As Integer,
                                                                    ByRef dicVarsTable As Object) As String
        ' A failing call lets execution go on with the next statement, so a failed lookup leaves
        ' the affected variables as they were and the line is still returned.
        On Error Resume Next
        'Component: MVBScript.vb
        'Function: ReplaceAllMentionsOfRecordsetVariableInCodeLine

        Dim bConvert As Boolean
        Dim lIndex As Integer
        Dim sCodeReplacement As String, sFiedVariable As String


        Dim sReturnStatement As String
        Dim sLeft As String, sRight As String
        Dim vValue As Object, sValue As String, sMethod As String


        'ITERATION ONE
        Dim sOriginalLine As String = sCodeLine

        lIndex = 0
        Dim iInStr As Integer

        ' A whole line with no spaces that is only a field reference, such as rstOrders(0).Amount
        ' or rstOrders.Fields("Amount"), is resolved by one call on the entire line and returned
        ' without entering the mention loop.
        If sCodeLine Like "rst*(*).[A-Z][A-z]*" And Not ContainsSpaces(sCodeLine) Then
            'Linked Child Table Field naming mistake without .Fields() or .Field()
            If sVariableName = vbNullString Then
                sVariableName = GetStartingWord(sCodeLine, "", "", False)
            End If
            sOriginalLine = ReadRecordsetProperty(sCodeLine, dicVarsTable, "", 0, False, True)
            ReplaceAllMentionsOfRecordsetVariableInCodeLine = sOriginalLine
            Exit Function
        ElseIf sCodeLine Like "rst*.Fields(""[A-Z]*"")" And Not ContainsSpaces(sCodeLine) Then
            'Linked Child Table Field naming mistake without .Fields() or .Field()
            If sVariableName = vbNullString Then
                sVariableName = GetStartingWord(sCodeLine, "", "", False)
            End If
            sOriginalLine = ReadRecordsetProperty(sCodeLine, dicVarsTable, "", 0, False, True)
            ReplaceAllMentionsOfRecordsetVariableInCodeLine = sOriginalLine
            Exit Function
        End If

        ' Each pass finds the next case-insensitive mention, starting one character after the
        ' previous hit, so after a splice the search also runs over the inserted value; the loop
        ' ends only when no further mention is found.
        While True
            lIndex = InStr(lIndex + 1, sOriginalLine, sVariableName, vbTextCompare)
            If lIndex > 0 Then

                'rst.fields will show the variable and not the value until ReadIfWasLookupFieldInVariablesTable


                sLeft = ""
                Dim sLeftBut As String = ""
                sValue = ""
                sMethod = ""
                bConvert = False

                ' sLeft is everything before the mention and sRight starts with the mention
                ' itself, e.g. for x = rstA(1).Value + 1 with name rstA, sLeft is "x = " and
                ' sRight is "rstA(1).Value + 1".
                sLeft = Left(sOriginalLine, lIndex - 1)
                sRight = Mid(sOriginalLine, lIndex)
                'sBut is variable Rst, sLeft replaces it.


                If StartsWith(sRight, sVariableName, False) And
                    sRight Like sVariableName & "(*).Value*" Then

                    ' The full reference is kept in sFiedVariable, so later searches in this call
                    ' still look for the name passed in.
                    sFiedVariable = BeforeSubstr(sRight, "Value", False, 1, True, True, True)
                    sRight = RemoveStartSubstr(sRight, sFiedVariable, False)


                    ' The reference up to Value is looked up as one unit, and a database null
                    ' becomes an empty string.
                    vValue = ReadRecordsetProperty(sFiedVariable, dicVarsTable, "", iInStr, False, True)

                    If IsDBNull(vValue) Then
                        sValue = ""
                    Else
                        sValue = vValue
                    End If

                    ' Only a single apostrophe is swapped for a typographic quote; a value with
                    ' none, or with two or more, keeps its apostrophes unchanged.
                    If SubstringCount(sValue, "'", False, Nothing) = 1 Then
                        sValue = Replace(sValue, "'", "‘")
                    End If

                    ' DoSurroundOrNot receives the reference, the value and the text on both
                    ' sides, and its result is what replaces the reference in the line.
                    sValue = DoSurroundOrNot(sFiedVariable, sValue,
                                              sOriginalLine,
                                              sLeft, sRight,
                                              "", "", iInStr, "?",
                                              "VBScript")
                    bConvert = True

                Else

                    ' A mention is taken only at the start of a word: nothing may precede it, or
                    ' the character before it must not be a Latin or Cyrillic letter, a digit, an
                    ' underscore or a quote.
                    If sLeft Like "*[!A-zА-я0-9_""']" Or sLeft = vbNullString Then

                        Debug.Assert(Not sRight Like "*(*).Value*")

                        ' The reference runs up to the nearest space or comma, so in rstA.Name, 2
                        ' the reference is rstA.Name and ", 2" stays in sRight.
                        sFiedVariable = BeforeNearestSubstr(sRight, True, " ", ",")
                        sRight = RemoveStartSubstr(sRight, sFiedVariable, False)

                        ' The same word-boundary rule is checked on the text that follows the
                        ' reference.
                        If sRight Like "[!A-zА-я0-9_""']*" Or sRight = vbNullString Then

                            ' When the line contains no dot, the mention is left as it is.
                            If Not Contains(sOriginalLine, ".", False) Then
                                Debug.Assert(True)
                            Else
                                vValue = ReadRecordsetProperty(sFiedVariable, dicVarsTable, "", iInStr, False, True)
                                If IsDBNull(vValue) Then
                                    sValue = ""
                                Else
                                    sValue = vValue
                                End If
                                bConvert = True
                                ' An empty or NULL lookup result is handled according to its
                                ' context before it is spliced in.
                                If sValue = vbNullString Or UCase(sValue) = "NULL" Then

                                    ' An empty value joined between two string literals is dropped
                                    ' together with both joins, which merges the literals: "a" &
                                    ' rstA.Name & "b" becomes "ab".
                                    If EndsWith(sLeft, """ & ", False) And
                                        StartsWith(sRight, " & """, False) Then

                                        sOriginalLine = RemoveEndSubstr(sLeft, """ & ", False, True) & RemoveStartSubstr(sRight, " & """, False)
                                        ' The merge has already rewritten the line, so the splice
                                        ' below is skipped for this mention.
                                        bConvert = False

                                    ElseIf EndsWithMathOperator(Trim(sLeft), "+|-|*|/|^|&", "") Or
                                        StartsWithMathOperator(Trim(sRight), "+|-|*|/|^|&", "") Then

                                        bConvert = True
                                        ' Next to an operator, the empty value is replaced by a
                                        ' literal that suits that operator, chosen by
                                        ' GetEmptyValueByLeftAndRight with 0 passed as the field
                                        ' type.
                                        sValue = GetEmptyValueByLeftAndRight(sLeft, sRight, 0)

                                    ElseIf UCase(sValue) = "NULL" Then
                                        'DON'T ERASE IT. EndsWhereAfterStartingMathOperator

                                        bConvert = True
                                        'CONTINUE
                                    Else
                                        '                   3) Equals to empty byte
                                        '                   4) "Nothing" or "Null" or "Empty"

                                        bConvert = True
                                        'CONTINUE
                                    End If
                                Else
                                    bConvert = True
                                End If
                                If SubstringCount(sValue, "'", False, Nothing) = 1 Then
                                    sValue = Replace(sValue, "'", "‘")
                                End If

                                sValue = DoSurroundOrNot(sFiedVariable, sValue,
                                                          sOriginalLine,
                                                          sLeft, sRight,
                                                          "", "", iInStr, "?",
                                                          "VBScript")
                            End If
                        End If
                    End If
                End If
                If bConvert Then


                    ' When IsKnownFunction recognises the text before the mention, the line is not
                    ' spliced for this mention; otherwise the value is placed between sLeft and
                    ' sRight.
                    If IsKnownFunction(sLeft, sCodeReplacement) Then

                        If sLeftBut > "" Then
                            sOriginalLine = Replace(sOriginalLine, sLeftBut, sValue)
                        End If

                        If sCodeReplacement = "ProgramCommand" Then
                            'in strFunctions (sCodeTranslation)
                        ElseIf sCodeReplacement = "UdfProcedure" Then

                        ElseIf sCodeReplacement = "VbaFunction" Then
                        Else
                            Debug.Assert(True)
                        End If
                    Else
                        'sRight STARTS WITH lVariableName TO THIS EXIT OF A FUNCTION .tbl.fld = NOT A FUNCTION SO IT IS REPLACED BY A VALUE
                        sOriginalLine = sLeft & sValue & sRight


                    End If
                End If

            Else
                Exit While
            End If
        End While

        ReplaceAllMentionsOfRecordsetVariableInCodeLine = sOriginalLine
    End Function

    ''' <summary>
    ''' Chooses the literal that stands in for an empty value, first from the text on either side
    ''' and then, if that settles nothing, from the field type; the first matching test wins, so the
    ''' order of the tests matters.
    ''' </summary>
    Public Function GetEmptyValueByLeftAndRight(ByVal sLeft As String,
                                                ByVal sRight As String,
                                                ByVal sFieldType As String) As String
        On Error Resume Next


        Dim sEmptyValue As String = ""

        Dim bIsDTField As Boolean = DateTimeFieldType(sFieldType)

        ' Inside ISNULL( or before IS NULL, the value has to stay a real NULL.
        If EndsWith(Trim(sLeft), "ISNULL(", False) Then

            sEmptyValue = "NULL"

        ElseIf StartsWith(Trim(sRight), "IS NULL", False) Then

            sEmptyValue = "NULL"

        ElseIf EndsWithAny(sLeft, "' & ", "' + ") Then

            ' Concatenation with a single-quoted literal gets an empty single-quoted string, e.g.
            ' a left side of "'a' & " gives ''.
            sEmptyValue = "''"

        ElseIf StartsWithAny(sRight, " & '", " + '") Then

            sEmptyValue = "''"

        ElseIf EndsWithAny(sLeft, """ & ", """ + ") Then

            ' Concatenation with a double-quoted literal gets an empty double-quoted string.
            sEmptyValue = """"""

        ElseIf StartsWithAny(sRight, " & """, " + """) Then

            sEmptyValue = """"""

        ElseIf EndsWith(Trim(sLeft), "&", False) Or
                                  StartsWith(sRight, "&", False) Then

            Debug.Assert(Day(Now) = 11)

            sEmptyValue = "''"

        ElseIf EndsWith(Trim(sLeft), "+", False) Or
                                  StartsWith(sRight, "+", False) Then

            Debug.Assert(Day(Now) = 8)

            sEmptyValue = "''"

        ElseIf EndsWithMathOperator(Trim(sLeft), "+|-|*|/|^", "") Or
                                     StartsWithMathOperator(Trim(sRight), "+|-|*|/|^", "") Then

            ' In an arithmetic context, a date/time field type gives NULL and any other type gives
            ' 0.
            If bIsDTField Then

                sEmptyValue = "NULL"
            Else

                sEmptyValue = "0"
            End If


        ElseIf EndsWithAny(Trim(sLeft), "MsgBox", "MsgBox(") Then

            sEmptyValue = "''"

        ElseIf EndsWith(Trim(sLeft), """", False) And
                   StartsWith(sRight, """", False) Then

            ' A value that sits between two double quotes, or between two single quotes, is
            ' already inside a literal, so an empty string is returned at once; otherwise the
            ' empty result would fall through to the field-type fallback below.
            sEmptyValue = ""
            Return sEmptyValue
        ElseIf EndsWith(Trim(sLeft), "'", False) And
               StartsWith(sRight, "'", False) Then

            sEmptyValue = ""
            Return sEmptyValue

        Else
            Debug.Assert(sFieldType > "" Or Day(Now) = 9)

        End If


        ' Reached only when no context rule produced a literal: string types give '', numeric
        ' types give 0, and date/time or any other type gives NULL.
        If sEmptyValue = "" Then
            'Start of String Checking Functions


            'Field Type String
            If StringFieldType(sFieldType) Then

                sEmptyValue = "''"
            ElseIf NumericFieldType(sFieldType, False, False) Then

                'Zero
                '5) Value Type ZERO
                sEmptyValue = 0

            ElseIf DateTimeFieldType(sFieldType) Then

                If ContainsAnyDateTimeFunction(sLeft) Then
                    'EXPECTS A STRING ANYWAY
                    sEmptyValue = "NULL"
                Else
                    'EXPECTS A STRING ANYWAY
                    sEmptyValue = "NULL"
                End If


            Else 'Different Data Types
                'KEEP NULL. Preferably set it to a https://database.guide/null-default-value-in-sql-server/ "DEFAULT VALUE"
                sEmptyValue = "NULL"
                Debug.Assert(Day(Now) = 9)
            End If
        End If


        GetEmptyValueByLeftAndRight = sEmptyValue


    End Function

End Module
