' Substitutes a known variable value into one VBScript code line, typically a line that builds an
' SQL string by concatenating literals with variables, so the line reads with the value in place.
' ReplaceAllMentionsOfVariableInCodeLine is the entry point. It normalises the value (decimal
' comma, single quotes, date format) and lets ConsiderConcatenationsWithVariable fold simple `" &
' name & "` patterns into the neighbouring literal. It then walks every remaining occurrence
' outside double-quoted literals and rewrites it based on the text to its left and right.
' GetEmptyValueByLeftAndRight picks a literal for an empty value from the same kind of left/right
' context and a field type, and neither of the other two functions here calls it. All three use On
' Error Resume Next, so a failing statement is skipped and execution continues with whatever
' values were already set.
Imports IxbeVex.MDatasets
Imports IxbeVex.MDateTime
Imports IxbeVex.MSql

Partial Public Module MVBScript

#Region "Sql Code Generation"

    ''' <summary>
    ''' Chooses the literal that stands in for an empty value, given the text left (sLeft) and right
    ''' (sRight) of where the value goes. The first matching branch wins, so the order of the checks
    ''' decides the result. For example, sLeft "x = a -" with a numeric field type reaches the
    ''' math-operator branch and yields "0", while sLeft "x = a +" is caught one branch earlier and
    ''' yields "''".
    ''' </summary>
    Public Function GetEmptyValueByLeftAndRight(ByVal sLeft As String, ByVal sRight As String, ByVal sFieldType As String) As String
        On Error Resume Next

        Dim sEmptyValue As String = ""
        ' Computed once up front so the math-operator branch can choose NULL for date/time fields
        ' instead of 0.
        Dim bIsDateTimeFieldType As Boolean = DateTimeFieldType(sFieldType)

        ' An IS NULL test on either side needs the bare keyword NULL, not a quoted empty string.
        If EndsWith(Trim(sLeft), "ISNULL(") Then
            sEmptyValue = "NULL"
        ElseIf StartsWith(Trim(sRight), "IS NULL") Then
            sEmptyValue = "NULL"
        ElseIf EndsWithAny(sLeft, "' & ", "' + ") Then
            sEmptyValue = "''"
        ElseIf StartsWithAny(sRight, " & '", " + '") Then
            sEmptyValue = "''"
        ElseIf EndsWithAny(sLeft, """ & ", """ + ") Then
            ' The same test for double-quote literals yields an empty VBScript string literal (two
            ' double quotes).
            sEmptyValue = """"""
        ElseIf StartsWithAny(sRight, " & """, " + """) Then
            sEmptyValue = """"""
        ElseIf EndsWith(Trim(sLeft), "&") Or StartsWith(sRight, "&") Then
            Debug.Assert(Day(Now()) = 11)
            'Wrong empty value.
            sEmptyValue = "''"
        ElseIf EndsWith(Trim(sLeft), "+") Or StartsWith(sRight, "+") Then
            ' The bare "+" test runs before the math-operator list, so a trailing or leading "+"
            ' gives "''" and never reaches the numeric 0 / NULL choice below.
            Debug.Assert(Day(Now()) = 8)
            'Wrong empty value.
            sEmptyValue = "''"
        ElseIf EndsWithMathOperator(Trim(sLeft), "+|-|*|/|^") Or StartsWithMathOperator(Trim(sRight), "+|-|*|/|^") Then
            'For example: Startzeitpunkt +|-|*|/|^ ""
            'For example: "" +|-|*|/|^ Startzeitpunkt
            If bIsDateTimeFieldType Then
                'Wrong empty value(Conversion).
                sEmptyValue = "NULL"
            Else
                'Wrong empty value(Conversion).
                sEmptyValue = "0"
            End If
        ElseIf EndsWithAny(Trim(sLeft), "MsgBox", "MsgBox(") Then
            'Wrong empty value.
            sEmptyValue = "''"

        ElseIf EndsWith(Trim(sLeft), """") And StartsWith(sRight, """") Then
            'For example: ""
            Return ""

        ElseIf EndsWith(Trim(sLeft), "'") And StartsWith(sRight, "'") Then
            'For example: ''
            Return ""

        Else
            'Case not considered.
            Debug.Assert(sFieldType > "" Or Day(Now()) = 9)
        End If

        ' Fallback by field type, reached only when no branch above set a value. The two
        ' quote-adjacent branches return "" directly and skip this step: string types give '',
        ' numeric types give 0, and all other types give NULL.
        If sEmptyValue = "" Then
            If StringFieldType(sFieldType) Then
                sEmptyValue = "''"
            ElseIf NumericFieldType(sFieldType) Then
                sEmptyValue = CStr(0)
            ElseIf DateTimeFieldType(sFieldType) Then
                If ContainsAnyDateTimeFunction(sLeft) Then
                    'Wrong empty value.
                    sEmptyValue = "NULL"
                Else
                    'Wrong empty value.
                    sEmptyValue = "NULL"
                End If
            Else
                'Wrong empty value.
                sEmptyValue = "NULL"
                Debug.Assert(Day(Now()) = 9)
            End If
        End If

        Return sEmptyValue
    End Function

    ''' <summary>
    ''' Folds the variable into adjacent string literals when it appears as `" &amp; name` at the
    ''' end, `name &amp; "` at the start, or `" &amp; name &amp; "` in the middle with one or two
    ''' spaces around each &amp;. bCombinationFound_out is True if any of these patterns matched.
    ''' For example, line `s = "WHERE ID = " &amp; iId` with value 5 becomes `s = "WHERE ID = 5"`.
    ''' </summary>
    Public Function ConsiderConcatenationsWithVariable(
            ByVal sCodeLine As String, ByVal sVariableName As String, ByVal sVariableValue As String,
            Optional ByRef bCombinationFound_out As Boolean = False) As String
        On Error Resume Next

        bCombinationFound_out = False

        ' The value must contain a digit, comma, digit; the line must be an SQL command; and the
        ' value must pass IsNumeric. Only then are decimal commas turned into points, so "3,5"
        ' becomes "3.5" for SQL.
        If sVariableValue Like "*#,#*" Then
            If IsSqlCommand(sCodeLine, False) Then
                If IsNumeric(sVariableValue) Then
                    sVariableValue = Replace(sVariableValue, ",", ".")
                End If
            End If
        End If

        Dim sTemp As String

        sTemp = sCodeLine

        'Considers startsWith / endsWith

        Dim sVariableNameWithConcatenation As String = """ & " & sVariableName
        ' The end check runs before the start check, and both work on sTemp, so a line such as
        ' `name & " x " & name` can be folded at both ends.
        If EndsWith(sTemp, sVariableNameWithConcatenation) Then
            If IsSurrounded(sVariableValue, "", , True) Then
                ' Quotes or hash signs around the value are removed because the value is going
                ' inside an existing double-quoted literal. The stripped value is kept for all
                ' later patterns in this call.
                sVariableValue = RemoveSurround(sVariableValue, """", "'", "#")
            End If

            ' Drops `" & name` and reopens the literal: the closing quote removed with the pattern
            ' is re-added after the value.
            sTemp = RemoveEndSubstr(sTemp, sVariableNameWithConcatenation) _
                & sVariableValue & """"

            bCombinationFound_out = True
        End If

        sVariableNameWithConcatenation = sVariableName & " & """
        If StartsWith(sTemp, sVariableNameWithConcatenation) Then
            If IsSurrounded(sVariableValue, "", , True) Then
                Debug.Assert(Day(Now()) = 8)
                sVariableValue = RemoveSurround(sVariableValue, """", "'", "#")
            End If

            ' Mirror of the end case: `iId & " rows"` with value 5 becomes `"5 rows"`, with a new
            ' opening quote written in front of the value.
            sTemp = """" & sVariableValue & RemoveStartSubstr(sTemp, sVariableNameWithConcatenation)

            bCombinationFound_out = True
        End If

        ' The four calls cover the one-space and two-space forms on each side of the name. Each
        ' call passes the ByRef flag along so any match is reported.
        sVariableNameWithConcatenation = """ & " & sVariableName & " & """
        sTemp = ReplaceConcatVariableWithValue(sTemp, sVariableNameWithConcatenation, sVariableValue, bCombinationFound_out)

        sVariableNameWithConcatenation = """ & " & sVariableName & "  & """
        sTemp = ReplaceConcatVariableWithValue(sTemp, sVariableNameWithConcatenation, sVariableValue, bCombinationFound_out)

        sVariableNameWithConcatenation = """ &  " & sVariableName & " & """
        sTemp = ReplaceConcatVariableWithValue(sTemp, sVariableNameWithConcatenation, sVariableValue, bCombinationFound_out)

        sVariableNameWithConcatenation = """ &  " & sVariableName & "  & """
        sTemp = ReplaceConcatVariableWithValue(sTemp, sVariableNameWithConcatenation, sVariableValue, bCombinationFound_out)

        ConsiderConcatenationsWithVariable = sTemp

        Debug.Assert(Not sTemp Like "*''##.##.####''*")
        Debug.Assert(Not Contains(sTemp, ".2016#"))
        Debug.Assert(Not Contains(sTemp, "'1. "))
        Debug.Assert(Not Contains(sTemp, "'NULL'"))
    End Function


    ''' <summary>
    ''' Main entry: returns sCodeLine with every whole-word mention of sVariableName replaced by
    ''' sVariableValue, formatted for its context. dicVarsTable is read for indexed variables such
    ''' as name(2) and for "&lt;field&gt;.FieldType" entries, and may be written back for the
    ''' latter. sTypeName ("Date" or a numeric type name) steers date and decimal formatting.
    ''' </summary>
    Public Function ReplaceAllMentionsOfVariableInCodeLine(
            ByVal sCodeLine As String, ByVal sVariableName As String, ByVal sVariableValue As String,
             Optional ByVal sTypeName As String = "",
             Optional ByVal dicVarsTable As Object = Nothing) As String

        On Error Resume Next

        If sCodeLine = "" Then
            Return ""
        End If

        'Declarations

        Dim sConcatenatedLine As String

        Dim bIsDateTimeFieldType As Boolean
        Dim bIsCompletelySurrounded As Boolean
        Dim bIsSubSqlVariable As Boolean
        Dim iVariableNameCount As Integer
        Dim iSingleQuoteCount As Integer
        Dim iIndexOfSubstr As Integer
        Dim iIndexOfOther As Integer
        Dim sSurroundedValue As String
        Dim sOtherConcatChar As String
        Dim sSubSqlVariableName As String
        Dim sVariableValueOfOther As String
        Dim iFieldTypeOfOther As Integer
        Dim sFieldNameOfOther As String
        Dim bVariableNeedsFractionalNumericFieldType As Boolean

        Dim sFieldName As String = ""
        Dim bIsSqlFieldVariable As Boolean
        ' The quotes are removed before the SQL test so that SQL held inside a VBScript string
        ' literal is still recognised. The result decides the single-quote stripping, the decimal
        ' conversion and the 'NULL' handling below.
        bIsSqlFieldVariable = IsSqlCommand(RemoveQuotes(sCodeLine), True, sFieldName)


        If bIsSqlFieldVariable Then
            If Contains(sVariableValue, "'") Then
                iSingleQuoteCount = SubstringCount(sVariableValue, "'")

                ' Both branches set the flag, so in an SQL line every single quote in the value is
                ' removed whatever their count. This keeps the value from closing the surrounding
                ' SQL quotes early.
                If IsEvenNumber(iSingleQuoteCount) Then
                    bIsSubSqlVariable = True
                Else
                    bIsSubSqlVariable = True
                End If

                If bIsSubSqlVariable Then
                    sVariableValue = Replace(sVariableValue, "'", "")
                End If
            End If

            If sTypeName = "Date" Then
                Debug.Assert(Not LikesAny(sVariableValue, True, "####-##-##*"))
                Debug.Assert(True)
            End If
        End If

        Const sDblQuote As String = """"
        Dim sFractionalNumber As String

        'Return value initialisation

        sConcatenatedLine = sCodeLine


        ' Collapses the two-space form `"  &  ` to `" & ` so the pattern checks below only have to
        ' match the single-spaced form.
        sConcatenatedLine = Replace(sConcatenatedLine, sDblQuote & "  &  ", sDblQuote & " & ")

        If sTypeName = "Date" Then
            ' A full date-time value such as "01.02.2020 10:00:00" is reformatted through
            ' AbsDateTimeFormat. A plain "##.##.####" date is left as it is.
            If sVariableValue Like "##.##.#### ##:##:##" Then
                Debug.Assert(Day(Now()) = 9)
                sVariableValue = AbsDateTimeFormat(sVariableValue, "", True, False, True, False)
            ElseIf sVariableValue Like "##.##.####" Then
                Debug.Assert(True)
            End If
        End If

        ' A line that is nothing but the variable name is simply the value.
        If sConcatenatedLine = sVariableName Then
            'Return the value, if line = name.
            sConcatenatedLine = sVariableValue
            ReplaceAllMentionsOfVariableInCodeLine = sConcatenatedLine

            Exit Function
        End If

        iVariableNameCount = SubstringCount(sConcatenatedLine, sVariableName)

        ' The fast path through ConsiderConcatenationsWithVariable is tried only when the name
        ' occurs exactly once. With more occurrences, the loop below handles each one.
        If iVariableNameCount = 1 Then

            'Replace NULL-Values
            If UCase(sVariableValue) = "NULL" Then

                ' Names matching "[il][A-Z]*" get 0 instead of NULL, so a NULL value becomes a
                ' number for them.
                If sVariableName Like "[il][A-Z]*" Then
                    sVariableValue = "0"
                End If

            End If

            'Take all real concatenations with variables.
            'There results the same result as without taking this constellations.
            'In special cases there makes sense.
            sConcatenatedLine = ConsiderConcatenationsWithVariable(sConcatenatedLine, sVariableName, sVariableValue)


            'Exit, if 'sVariableName' isn't in 'sCodeLine'.

            If Not ContainsWholeWord(sConcatenatedLine, sVariableName, False, "[!A-zА-я0-9_]") Then

                ' The folding consumed the only mention, so the rest of the processing is skipped.
                ReplaceAllMentionsOfVariableInCodeLine = sConcatenatedLine

                Exit Function
            End If

        End If


        bVariableNeedsFractionalNumericFieldType = FractionalNumericFieldTypeByTypeName(sTypeName)

        ' For decimal type names, a numeric value with a decimal comma is converted with
        ' ConvertFractionalNumberForSql, but only on SQL lines. Other lines keep the comma.
        If bVariableNeedsFractionalNumericFieldType Then
            If IsNumeric(sVariableValue) Then
                If sVariableValue Like "*#,#*" Then
                    Debug.Assert(Day(Now()) = 28)
                    Debug.Assert(Day(Now()) = 24 Or Not RemoveSubstrs(sVariableValue, True, ",", ".") Like "*[!0-9]*")

                    If bIsSqlFieldVariable Then
                        sVariableValue = ConvertFractionalNumberForSql(sVariableValue)
                    Else
                        Debug.Assert(True)
                    End If
                End If
            End If
        End If


        ' The same trailing-concatenation fold as in ConsiderConcatenationsWithVariable. It is
        ' repeated here because that function ran only for single occurrences.
        If EndsWith(sConcatenatedLine, """ & " & sVariableName) Then

            If IsSurrounded(sVariableValue, "", , True) Then
                sVariableValue = RemoveSurround(sVariableValue, """", "'", "#")
            End If

            sConcatenatedLine = RemoveEndSubstr(sConcatenatedLine, """ & " & sVariableName) _
            & sVariableValue & """"

        End If


        Dim s As String
        ' s is a mask of the line in which the content of double-quoted literals is replaced by
        ' filler characters of equal length. Searching s skips mentions inside literals, while the
        ' same index is used to cut sConcatenatedLine. s must therefore be rebuilt after every
        ' edit of the line.
        s = ReplaceContentInDblQuotesWithChars(sConcatenatedLine)

        Do
            ' The search is text-compare, so it ignores case. It resumes one past the previous
            ' hit: iIndexOfSubstr starts at 0, so the first search begins at position 1.
            iIndexOfSubstr = InStr(iIndexOfSubstr + 1, s, sVariableName, CompareMethod.Text)

            If iIndexOfSubstr > 0 Then

                Dim sLeftOfSubstr As String = ""
                Dim sRightOfSubstr As String = ""

                Debug.Assert(sVariableName >= "")
                sLeftOfSubstr = Left(sConcatenatedLine, iIndexOfSubstr - 1)
                sRightOfSubstr = Mid(sConcatenatedLine, iIndexOfSubstr + Len(sVariableName))

                ' Indexed form such as name(3) with a one- to three-digit index. The index is read
                ' from the parentheses and the value is taken from dicVarsTable(name)(index).
                If LikesAny(sRightOfSubstr, True, "(#)*", "(##)*", "(###)*") Then

                    sSubSqlVariableName = sVariableName & BeforeSubstr(sRightOfSubstr, ")", False, 1, True, True, True)

                    iIndexOfOther = CInt(GetContentInParenthesis(sSubSqlVariableName, "(", ")", False))

                    sVariableValueOfOther = dicVarsTable(sVariableName)(iIndexOfOther)

                    ' An empty, DBNull or "NULL" element is written as an empty VBScript string
                    ' literal. AfterSubstr then drops everything up to the first ")" so the index
                    ' is replaced together with the name.
                    If sVariableValueOfOther = "" Or IsDBNull(sVariableValueOfOther) Or sVariableValueOfOther = "NULL" Then
                        sVariableValueOfOther = """"""
                    End If

                    sRightOfSubstr = AfterSubstr(sRightOfSubstr, ")", False, 1, False, False, 1)

                    sConcatenatedLine = sLeftOfSubstr & sVariableValueOfOther & sRightOfSubstr

                    s = ReplaceContentInDblQuotesWithChars(sConcatenatedLine)

                ElseIf sLeftOfSubstr Like "*[!A-zА-я0-9_""']" Or sLeftOfSubstr = "" Then

                    'Substr with left side of a special character, a whitespace or nothing.

                    If sRightOfSubstr Like "[!A-zА-я0-9_""']*" Or sRightOfSubstr = "" Then

                        'Substr with right side of a special character, a whitespace or nothing.

                        If sVariableValue = "" Or UCase(sVariableValue) = "NULL" Then

                            'Replace the substring with "", if it concats strings.

                            If sLeftOfSubstr = "" And StartsWith(sRightOfSubstr, " & ") Then

                                ' Mid from 4 skips the three characters " & ", so a leading `iX &
                                ' "abc"` with an empty value becomes `"abc"`.
                                sConcatenatedLine = Mid(sRightOfSubstr, 4)

                                s = ReplaceContentInDblQuotesWithChars(sConcatenatedLine)

                                bIsCompletelySurrounded = False

                            ElseIf EndsWith(sLeftOfSubstr, """ & ") And StartsWith(sRightOfSubstr, " & """) Then
                                ' Removing four characters on each side takes out `" & ` and ` &
                                ' "` including the quotes, which merges the two literals. `"a" & x
                                ' & "b"` becomes `"ab"` when the value is empty, or `"aNULLb"`
                                ' when it is NULL.
                                sLeftOfSubstr = Left(sLeftOfSubstr, Len(sLeftOfSubstr) - 4)
                                sRightOfSubstr = Mid(sRightOfSubstr, 5)

                                sConcatenatedLine = sLeftOfSubstr & sVariableValue & sRightOfSubstr

                                s = ReplaceContentInDblQuotesWithChars(sConcatenatedLine)

                                ' A NULL value placed between SQL single quotes leaves 'NULL'. The
                                ' field type of the other field decides the result: it is read
                                ' from "<field>.FieldType" if still 0, and stored back when known.
                                ' A string type gives '', and any other type gives an unquoted
                                ' NULL.
                                If Contains(sConcatenatedLine, "'NULL'") Then
                                    If bIsSqlFieldVariable Then

                                        If iFieldTypeOfOther = 0 Then

                                            If DicItemExists(dicVarsTable, sFieldNameOfOther & ".FieldType") Then
                                                iFieldTypeOfOther = dicVarsTable(sFieldNameOfOther & ".FieldType")
                                            End If

                                        End If

                                        If iFieldTypeOfOther > 0 And sFieldNameOfOther > "" Then
                                            SetDicItem(dicVarsTable, sFieldNameOfOther & ".FieldType", CStr(iFieldTypeOfOther))
                                        End If

                                        If StringFieldType(CStr(iFieldTypeOfOther)) Then
                                            sConcatenatedLine = Replace(sConcatenatedLine, "'NULL'", "''", , , CompareMethod.Text)
                                        Else
                                            sConcatenatedLine = Replace(sConcatenatedLine, "'NULL'", "NULL", , , CompareMethod.Text)
                                        End If
                                    End If
                                End If

                                bIsCompletelySurrounded = False

                            ElseIf EndsWith(sLeftOfSubstr, """ & ") Then

                                ' Removes the " & " joining the preceding literal to the empty
                                ' value. The Left assignment to s on the next line is overwritten
                                ' right after by a full rebuild.
                                sConcatenatedLine = RemoveEndSubstrs(sLeftOfSubstr, True, " & ") & sRightOfSubstr

                                s = Left(s, Len(sConcatenatedLine))

                                s = ReplaceContentInDblQuotesWithChars(sConcatenatedLine)

                                bIsCompletelySurrounded = False

                            ElseIf StartsWith(sRightOfSubstr, " & """) Then

                                ' This drops " & " (3 characters) in front of the following
                                ' literal. s is rebuilt to stay aligned.
                                sConcatenatedLine = sLeftOfSubstr & Mid(sRightOfSubstr, 4)

                                s = ReplaceContentInDblQuotesWithChars(sConcatenatedLine)

                                bIsCompletelySurrounded = False

                            ElseIf EndsWithMathOperator(Trim(sLeftOfSubstr), "+|-|*|/|^|&") Or StartsWithMathOperator(Trim(sRightOfSubstr), "+|-|*|/|^|&") Then
                                ' Next to an arithmetic operator or &, an empty or NULL value is
                                ' replaced by 0 and sent through the surrounding logic below
                                ' instead of being removed.
                                Debug.Assert(Day(Now()) = 3)
                                sVariableValue = "0"
                                bIsCompletelySurrounded = True

                            ElseIf UCase(sVariableValue) = "NULL" Then

                                bIsCompletelySurrounded = True
                            Else
                                bIsCompletelySurrounded = True
                            End If

                        Else

                            ' Case for a value inside a #...# literal, as in `"... #" & dX & "#"`.
                            ' The concatenation operators are removed so the formatted date sits
                            ' between the hash signs inside one literal.
                            If EndsWithAny(Trim(sLeftOfSubstr), "#"" &", "#' &") And
                                    StartsWithAny(Trim(sRightOfSubstr), "& ""#", "& '#") Then

                                'Ranges the variable value between hash signs.

                                If MyIsDate(sVariableValue, , bIsDateTimeFieldType) Then
                                    ' MyIsDate receives bIsDateTimeFieldType as an argument, and
                                    ' that flag selects a date-only or a date-time format. Values
                                    ' that are not dates fall through to the surrounding logic.
                                    If Not bIsDateTimeFieldType Then
                                        sFractionalNumber = AbsDateFormat(sVariableValue, "", False, True, False)
                                    Else
                                        sFractionalNumber = AbsDateTimeFormat(sVariableValue, "", True, False, True, False)
                                    End If
                                    sConcatenatedLine = RemoveEndSubstrs(sLeftOfSubstr, True, """ & ", "' & ") _
                                            & sFractionalNumber _
                                            & RemoveStartSubstrs(sRightOfSubstr, True, " & """, " & '")

                                    s = ReplaceContentInDblQuotesWithChars(sConcatenatedLine)

                                    bIsCompletelySurrounded = False
                                Else
                                    bIsCompletelySurrounded = True
                                End If


                            ElseIf EndsWithAny(Trim(sLeftOfSubstr), "'"" &", "'""  &") And
                                        StartsWithAny(Trim(sRightOfSubstr), "& ""'", "&  ""'") Then
                                'Ranges the variable value between single quotes.

                                sConcatenatedLine = BeforeSubstrRev(sLeftOfSubstr, """", False, False) _
                                        & RemoveSurround(sVariableValue, """", "'", "#") _
                                        & AfterSubstr(sRightOfSubstr, """", False, 1, False, False, 1)

                                s = ReplaceContentInDblQuotesWithChars(sConcatenatedLine)

                                bIsCompletelySurrounded = False

                            ElseIf EndsWithAny(Trim(sLeftOfSubstr), """ &", """  &") And
                                    StartsWithAny(Trim(sRightOfSubstr), "& """, "&  """) Then
                                'Ranges the variable value between double quotes.

                                sConcatenatedLine = BeforeSubstrRev(sLeftOfSubstr, """", False, False) _
                                       & sVariableValue _
                                       & AfterSubstr(sRightOfSubstr, """", False, 1, False, False, 1)

                                s = ReplaceContentInDblQuotesWithChars(sConcatenatedLine)

                                bIsCompletelySurrounded = False

                            Else
                                bIsCompletelySurrounded = True


                            End If
                        End If

                        ' Every other context, for example the variable used as an operand or as a
                        ' function argument, goes through DoSurroundOrNot. That function decides
                        ' whether to quote the value given the line, both sides, the other field's
                        ' type and the VBScript dialect.
                        If bIsCompletelySurrounded Then

                            sFractionalNumber = sVariableValue
                            Debug.Assert(Not Contains(sFractionalNumber, """""") Or Day(Now()) = 15)

                            Debug.Assert(Not sFractionalNumber Like "####-##-##" Or Day(Now()) = 28)

                            sSurroundedValue = DoSurroundOrNot(sVariableName, sFractionalNumber, sConcatenatedLine, sLeftOfSubstr, sRightOfSubstr, "", "", CStr(iFieldTypeOfOther), "?", "VBScript")

                            Debug.Assert(EqualsAny(Len(sFractionalNumber) - Len(sVariableValue), 0, 2) Or Day(Now()) = 4)

                            Debug.Assert(Not StartsWith(sFractionalNumber, """""") Or Day(Now()) = 15)
                            Debug.Assert(Not LikesAny(sSurroundedValue, False, "*.rtf'"))
                            Debug.Assert(Not Contains(sSurroundedValue, """""") Or Day(Now()) = 25)


                            ' The variable name is reused here to hold the surrounded result,
                            ' which may not be a number at all.
                            sFractionalNumber = sSurroundedValue

                            ' A left side ending in two spaces, an operator and a space is
                            ' shortened: `"a"  & ` becomes `"a" &`. The operator is then directly
                            ' followed by the value.
                            If sLeftOfSubstr Like "*  [&+] " Then
                                sOtherConcatChar = Right(Trim(sLeftOfSubstr), 1)
                                sLeftOfSubstr = Left(sLeftOfSubstr, Len(sLeftOfSubstr) - 3) & sOtherConcatChar
                            End If

                            ' On the right side, the first occurrence of two spaces before a
                            ' double quote is reduced to one space.
                            If sRightOfSubstr Like " [&+]  *" Then
                                sRightOfSubstr = Replace(sRightOfSubstr, "  " & sDblQuote, " " & sDblQuote, , 1)
                            End If

                            ' A resolved IsNull(name) becomes a constant: `If IsNull(vX) Then`
                            ' gives `If True Then` when the value is "Null", and False otherwise.
                            ' The ")" at the start of the right side is dropped along with the
                            ' call.
                            If EndsWith(sLeftOfSubstr, "IsNull(") Then

                                If sFractionalNumber = "Null" Then
                                    sConcatenatedLine = RemoveEndSubstr(sLeftOfSubstr, "IsNull(", , True) & "True" & RemoveStartSubstr(sRightOfSubstr, ")")
                                Else
                                    sConcatenatedLine = RemoveEndSubstr(sLeftOfSubstr, "IsNull(", , True) & "False" & RemoveStartSubstr(sRightOfSubstr, ")")
                                End If

                            Else
                                sConcatenatedLine = sLeftOfSubstr & sFractionalNumber & sRightOfSubstr
                            End If

                            Debug.Assert(Not Contains(sConcatenatedLine, " '' '"))

                            Debug.Assert(Not Contains(sConcatenatedLine, " AND0"))

                            s = ReplaceContentInDblQuotesWithChars(sConcatenatedLine)
                        End If
                    End If
                End If
            Else
                ' No further mention is found outside literals, so the loop ends. Each loop pass
                ' either edits the line and rebuilds the mask, or only advances the index.
                Exit Do
            End If
        Loop

        ' Any 'NULL' still left after all replacements becomes an empty SQL string ''. The text
        ' compare also catches other casings such as 'null'.
        If Contains(sConcatenatedLine, "'NULL'") Then
            Debug.Assert(Day(Now()) = 26)
            sConcatenatedLine = Replace(sConcatenatedLine, "'NULL'", "''", , , CompareMethod.Text)
        End If

        'Return value
        ReplaceAllMentionsOfVariableInCodeLine = sConcatenatedLine

    End Function

#End Region

End Module
