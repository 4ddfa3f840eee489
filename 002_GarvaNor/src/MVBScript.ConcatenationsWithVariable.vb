' Substitutes a known value for a variable in one line of script code, folding string
' concatenations so that the value ends up inside the surrounding literal text.
' ReplaceAllMentionsOfVariableInCodeLine is the entry point. It adjusts the value for SQL, date
' and fractional-number contexts and, when the name occurs once, hands the common concatenation
' shapes to ConsiderConcatenationsWithVariable. It then walks the remaining mentions using a copy
' of the line whose quoted text is masked. Both functions run under On Error Resume Next, and
' their Debug.Assert checks run only in debug builds.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic

Partial Public Module MVBScript

    ''' <summary>
    ''' Rewrites three concatenation shapes around the variable: the line ending in `" &amp; name`,
    ''' the line starting with `name &amp; "`, and `" &amp; name &amp; "` in the middle, written
    ''' with one or two spaces on either side of the name. The returned line has the value spliced
    ''' into the literal. bCombinationFound_out is cleared first and set when one of the end shapes
    ''' matched. The middle shapes pass it on to ReplaceConcatVariableWithValue.
    ''' </summary>
    Function ConsiderConcatenationsWithVariable(sCodeLine As String, _
                sVariableName As String, sVariableValue As String, _
                Optional ByRef bCombinationFound_out As Boolean = False _
                ) As String

        ' Any error raised by a helper is skipped and execution continues with the next statement,
        ' so a failed step leaves sCL as it was before that step.
        On Error Resume Next

        Dim sCL, sTemp1 As String

        bCombinationFound_out = False

        ' In a SQL line, a numeric value with a digit-comma-digit decimal is rewritten with a dot,
        ' so "3,5" becomes "3.5". sVariableValue is passed ByVal, so the caller's copy stays
        ' unchanged.
        If sVariableValue Like "*#,#*" Then
            If IsSqlCommand(sCodeLine, False) Then
                If IsNumeric(sVariableValue) Then sVariableValue = Replace(sVariableValue, ",", ".")
            End If
        End If
        sCL = sCodeLine

        '  если код вида     "ABS  & ID &  "
        sTemp1 = """ & " & sVariableName
        ' Worked case: for `"WHERE ID = " & ID` with value 5, the tail `" & ID` is cut and `5"` is
        ' appended, giving `"WHERE ID = 5"`. A value already wrapped in double quotes, apostrophes
        ' or # first loses that wrapper so it does not nest inside the literal.
        If EndsWith(sCL, sTemp1, False) Then
            If IsSurrounded(sVariableValue, "", , True) Then
                sVariableValue = RemoveSurround(sVariableValue, """", "'", "#")
            End If
            sCL = RemoveEndSubstr(sCL, sTemp1, False, False) & sVariableValue & """"
            bCombinationFound_out = True
        End If

        '  если код вида     "ID  &  ABS "
        sTemp1 = sVariableName & " & """
        ' This is the mirror case: `ID & " rows"` with value 5 becomes `"5 rows"`. An opening
        ' quote is prepended in place of the removed `ID & "` prefix.
        If StartsWith(sCL, sTemp1, False) Then
            If IsSurrounded(sVariableValue, "", , True) Then
                Debug.Assert(Day(Now) = 8)
                sVariableValue = RemoveSurround(sVariableValue, """", "'", "#")
            End If
            sCL = """" & sVariableValue & RemoveStartSubstr(sCL, sTemp1, False)
            bCombinationFound_out = True
        End If

        ' The four patterns differ only in the spaces after the first & and before the second &.
        ' Each one is tried in turn on the already rewritten line.
        sTemp1 = """ & " & sVariableName & " & """
        sCL = ReplaceConcatVariableWithValue(sCL, sTemp1, sVariableValue, bCombinationFound_out)

        sTemp1 = """ & " & sVariableName & "  & """
        sCL = ReplaceConcatVariableWithValue(sCL, sTemp1, sVariableValue, bCombinationFound_out)

        sTemp1 = """ &  " & sVariableName & " & """
        sCL = ReplaceConcatVariableWithValue(sCL, sTemp1, sVariableValue, bCombinationFound_out)

        sTemp1 = """ &  " & sVariableName & "  & """
        sCL = ReplaceConcatVariableWithValue(sCL, sTemp1, sVariableValue, bCombinationFound_out)

        ' The result is assigned before the debug assertions, which only inspect it and never
        ' change it.
        ConsiderConcatenationsWithVariable = sCL

        Debug.Assert(Not sCL Like "*''##.##.####''*")
        Debug.Assert(Not Contains(sCL, ".2016#", False))
        Debug.Assert(Not Contains(sCL, "'1. ", False))
        Debug.Assert(Not Contains(sCL, "'NULL'", False))

    End Function


    ''' <summary>
    ''' Returns the code line with every whole-word mention of the variable replaced by its value,
    ''' adapted to the surrounding context. The context may be a SQL literal, a # date literal, a
    ''' string concatenation, an array element looked up in dicVarsTable, an arithmetic operand or
    ''' an IsNull call. sTypeName steers the date and fractional-number handling.
    ''' </summary>
    Function ReplaceAllMentionsOfVariableInCodeLine(sCodeLine As String, _
                sVariableName As String, sVariableValue As String, _
                Optional ByVal sTypeName As String = "", _
                Optional ByVal dicVarsTable As Object = Nothing _
                ) As String

        ' Errors are skipped here as well, so a failing lookup such as a dicVarsTable access only
        ' leaves the affected variables unchanged.
        On Error Resume Next

        Dim bIsDateTime, bNeedVariableSurroundByQuotes, bNeedValueCheck As Boolean
        ' lFieldType starts at zero, and it is read from dicVarsTable only while it is still zero.
        ' iVariableMentionPos also starts at zero, so the first search begins at character 1.
        Dim iNumOfVarInUse, iNumOfApostrophes, iLocalVariableID, lFieldType, _
                        iVariableMentionPos As Integer
        Dim sVarSurround, sVarInParentheses, sArrayItem, sVariableSurrounded, _
                        sVariableID As String
        Dim sTemp1, sTemp2, sTemp3, sResult, sVariableMentioned As String
        Dim bIsSqlCommand As Boolean
        Dim sSqlCase$

        ' An empty line returns at once as an empty string.
        If sCodeLine = "" Then ReplaceAllMentionsOfVariableInCodeLine = "" : Exit Function

        ' Режим представления константы - SQL-формула
        sSqlCase = ""

        ' The SQL test runs on the line after RemoveQuotes. Its result later decides the
        ' apostrophe removal, the decimal conversion and how a quoted 'NULL' is rewritten.
        bIsSqlCommand = IsSqlCommand(RemoveQuotes(sCodeLine, False, False), True, sSqlCase)

        If bIsSqlCommand Then

            If Contains(sVariableValue, "'", False) Then

                ' Для SQL-формулы адаптируем отображение переменной с наличием апострофа 
                ' (решение - удаляем апострофы из отображения)
                iNumOfApostrophes = SubstringCount(sVariableValue, "'", False, Nothing)
                ' Both parity branches set the flag, so in a SQL line every apostrophe is dropped
                ' from the value whatever its count. For example, O'Neil becomes ONeil.
                If IsEvenNumber(iNumOfApostrophes) Then
                    bNeedVariableSurroundByQuotes = True
                Else
                    bNeedVariableSurroundByQuotes = True
                End If
                If bNeedVariableSurroundByQuotes Then
                    sVariableValue = Replace(sVariableValue, "'", "")
                End If
            End If

            If sTypeName = "Date" Then
                Debug.Assert(Not LikesAny(sVariableValue, True, "####-##-##*"))
                Debug.Assert(True)
            End If
        End If

        sTemp1 = sCodeLine

        ' Collapsing `"  &  ` to `" & ` lets the single-space patterns below match lines written
        ' with wider spacing.
        sTemp1 = Replace(sTemp1, """  &  ", """ & ")

        ' Only values of the form dd.dd.dddd dd:dd:dd are reformatted through AbsDateTimeFormat. A
        ' date without a time passes through unchanged.
        If sTypeName = "Date" Then
            ' Замена переводится из строкового вида в вид SQL 
            ' но только если в значении переменной один из двух возможных форматов дат

            ' Пример строки, подходящей под первый формат
            '                     "10.02.2005 15:32:37"
            If sVariableValue Like "##.##.#### ##:##:##" Then
                Debug.Assert(Day(Now) = 9)
                sVariableValue = AbsDateTimeFormat(sVariableValue, "", True, False, True, False)
            Else
                ' Пример строки, подходящей под второй формат
                '                  "10.02.2005"
                If sVariableValue Like "##.##.####" Then
                    Debug.Assert(True)
                End If
            End If
        End If


        ' A line consisting only of the variable name is replaced by the value as a whole, with no
        ' context handling.
        If sTemp1 = sVariableName Then
            sTemp1 = sVariableValue

            ReplaceAllMentionsOfVariableInCodeLine = sTemp1
            Exit Function
        End If

        ' SubstringCount decides whether the quick concatenation rewrite is tried. With two or
        ' more mentions, the line goes straight to the general loop.
        iNumOfVarInUse = SubstringCount(sTemp1, sVariableName, False, Nothing)

        If iNumOfVarInUse = 1 Then

            ' A NULL value for a name that starts with i or l followed by an uppercase letter,
            ' such as iCount, is substituted as 0.
            If UCase(sVariableValue) = "NULL" Then
                ' то преобразуем в 0
                If sVariableName Like "[il][A-Z]*" Then
                    sVariableValue = "0"
                End If
            End If

            sTemp2 = ConsiderConcatenationsWithVariable(sTemp1, sVariableName, sVariableValue)
            sTemp1 = sTemp2

            ' If no whole-word mention is left after the concatenation rewrite, the line is
            ' complete. Otherwise the remaining mentions fall through to the general loop below.
            If Not ContainsWholeWord(sTemp1, sVariableName, False, "[!A-zА-я0-9_]") Then

                ReplaceAllMentionsOfVariableInCodeLine = sTemp1
                Exit Function
            End If

        End If

        ' For fractional numeric types, a comma-decimal value is converted with
        ' ConvertFractionalNumberForSql only in SQL lines. In other lines it is kept as written.
        If FractionalNumericFieldTypeByTypeName(sTypeName) Then

            If IsNumeric(sVariableValue) Then
                If sVariableValue Like "*#,#*" Then
                    Debug.Assert(Day(Now) = 28)

                    Debug.Assert(Day(Now) = 24 Or _
                                Not RemoveSubstrs(sVariableValue, True, ",", ".") Like "*[!0-9]*")

                    If bIsSqlCommand Then
                        sVariableValue = ConvertFractionalNumberForSql(sVariableValue)
                    Else
                        ' Пример - KPRed2
                        Debug.Assert(True)
                    End If
                End If
            End If
        End If

        ' This repeats the trailing `" & name` rewrite for lines that skipped the single-mention
        ' path. The closing quote is appended so that any code after the literal stays balanced.
        If EndsWith(sTemp1, """ & " & sVariableName, False) Then
            If IsSurrounded(sVariableValue, "", , True) Then
                sVariableValue = RemoveSurround(sVariableValue, """", "'", "#")
            End If

            ' последняя кавычка пригодится, если код с переменной и константой 
            ' и он продолжается за рамками нахождения выражения сопоставления (т.е. после кавычки)
            sTemp1 = RemoveEndSubstr(sTemp1, """ & " & sVariableName, False, False) & sVariableValue & """"
        End If

        ' sResult is a copy of sTemp1 with the contents of double-quoted literals masked by "$",
        ' so names inside strings are not found. The loop uses positions found in sResult to slice
        ' sTemp1, so it relies on the masked copy keeping the same length. That is why sResult is
        ' rebuilt after every change to sTemp1.
        sResult = ReplaceContentInDblQuotesWithChars(sTemp1, False, "$", False)
        Do
            ' The search is case-insensitive and resumes one character after the previous hit. It
            ' runs on the rebuilt text, and the loop ends when InStr returns 0.
            iVariableMentionPos = InStr(iVariableMentionPos + 1, sResult, sVariableName, _
                        CompareMethod.Text)
            If iVariableMentionPos > 0 Then

                sTemp2 = ""
                sTemp3 = ""

                Debug.Assert(sVariableName >= "")

                sTemp2 = Left(sTemp1, iVariableMentionPos - 1)
                sTemp3 = Mid(sTemp1, iVariableMentionPos + Len(sVariableName))

                ' An index of one to three digits after the name marks an array element. For
                ' example, with dicVarsTable("arr")(2) = "abc", `arr(2)` is replaced by abc. An
                ' empty, DBNull or "NULL" element becomes the empty literal `""`.
                If LikesAny(sTemp3, True, "(#)*", "(##)*", "(###)*") Then
                    sVarInParentheses = sVariableName & _
                            BeforeSubstr(sTemp3, ")", False, 1, True, True, True)
                    iLocalVariableID = GetContentInParenthesis(sVarInParentheses, "(", ")", False)
                    sArrayItem = dicVarsTable(sVariableName)(iLocalVariableID)

                    ' Для случая, когда значение переменной пустое, нужно её условно отменить
                    If sArrayItem = "" Or IsDBNull(sArrayItem) Or sArrayItem = "NULL" Then
                        sArrayItem = """"""
                    End If
                    sTemp3 = AfterSubstr(sTemp3, ")", False, 1, False, False, 1)
                    sTemp1 = sTemp2 & sArrayItem & sTemp3
                    sResult = ReplaceContentInDblQuotesWithChars(sTemp1, False, "$", False)
                Else
                    ' The characters directly before and after the mention must not be a letter,
                    ' digit, underscore or quote. This rejects partial matches, such as ID inside
                    ' IDX.
                    If sTemp2 Like "*[!A-zА-я0-9_""']" Or sTemp2 = "" Then ' Код-строка у переменной вида        ''& KPRed2.Text'
                        If sTemp3 Like "[!A-zА-я0-9_""']*" Or sTemp3 = "" Then ' Код-строка у переменной вида    ' KPRed2.Text & '   '

                            If sVariableValue = "" Or UCase(sVariableValue) = "NULL" Then
                                ' Случай, когда значением переменной задана пустая строка
                                If sTemp2 = "" And StartsWith(sTemp3, " & ", False) Then
                                    sTemp1 = Mid(sTemp3, 4)
                                    sResult = ReplaceContentInDblQuotesWithChars(sTemp1, False, "$", False)

                                    bNeedValueCheck = False

                                Else
                                    ' Two literals around an empty value are joined. For `"a" & ID
                                    ' & "b"`, four characters are cut on each side, giving `"a` +
                                    ' value + `b"`, which is `"ab"`. With a NULL value, the text
                                    ' NULL lands inside the literal instead.
                                    If EndsWith(sTemp2, """ & ", False) And _
                                            StartsWith(sTemp3, " & """, False) Then
                                        sTemp2 = Left(sTemp2, Len(sTemp2) - 4)
                                        sTemp3 = Mid(sTemp3, 5)
                                        sTemp1 = sTemp2 & sVariableValue & sTemp3
                                        sResult = ReplaceContentInDblQuotesWithChars(sTemp1, False, "$", False)

                                        ' In SQL, a quoted 'NULL' left by the join depends on the
                                        ' field type read from dicVarsTable. For example,
                                        ' `N='NULL'` becomes `N=''` for a string field type and
                                        ' `N=NULL` for any other type.
                                        If Contains(sTemp1, "'NULL'", False) Then
                                            If bIsSqlCommand Then
                                                If lFieldType = 0 Then
                                                    If DicItemExists(dicVarsTable, sVariableID & _
                                                        ".FieldType") Then
                                                        lFieldType = dicVarsTable(sVariableID & _
                                                            ".FieldType")
                                                    End If
                                                End If

                                                If lFieldType > 0 And sVariableID > "" Then
                                                    SetDicItem(dicVarsTable, sVariableID & _
                                                           ".FieldType", lFieldType)
                                                End If

                                                If StringFieldType(lFieldType) Then
                                                    sTemp1 = _
                                                            Replace(sTemp1, _
                                                            "'NULL'", "''", , , _
                                                            CompareMethod.Text)
                                                Else
                                                    sTemp1 = _
                                                            Replace(sTemp1, _
                                                            "'NULL'", "NULL", , , _
                                                            CompareMethod.Text)
                                                End If
                                            End If
                                        End If

                                        bNeedValueCheck = False
                                    Else


                                        ' Only the text before the mention is kept, with its
                                        ' trailing " & " removed.
                                        If EndsWith(sTemp2, """ & ", False) Then
                                            sTemp1 = RemoveEndSubstrs(sTemp2, True, " & ")
                                            sResult = Left(sResult, Len(sTemp1))

                                            sResult = ReplaceContentInDblQuotesWithChars(sTemp1, False, "$", False)

                                            bNeedValueCheck = False
                                        Else

                                            ' Here the leading " & " of the tail is cut, so the
                                            ' literal after the empty value attaches directly to
                                            ' the text before it.
                                            If StartsWith(sTemp3, " & """, False) Then
                                                sTemp1 = sTemp2 & Mid(sTemp3, 4)
                                                sResult = ReplaceContentInDblQuotesWithChars(sTemp1, False, "$", False)
                                                bNeedValueCheck = False
                                            Else

                                                ' An empty or NULL value used as an operand next to
                                                ' +, -, *, /, ^ or & is replaced with 0, so that the
                                                ' expression stays well formed, for example `X + 0`.
                                                If EndsWithMathOperator(Trim(sTemp2), "+|-|*|/|^|&", "") Or _
                                                        StartsWithMathOperator(Trim(sTemp3), "+|-|*|/|^|&", "") Then
                                                    Debug.Assert(Day(Now) = 3)
                                                    sVariableValue = "0"
                                                    bNeedValueCheck = True
                                                Else

                                                    If UCase(sVariableValue) = "NULL" Then
                                                        bNeedValueCheck = True
                                                    Else
                                                        bNeedValueCheck = True
                                                    End If
                                                End If
                                            End If
                                        End If

                                    End If
                                End If
                            Else
                                ' A value placed between # delimiters, as in `"D = #" & dt & "#"`,
                                ' is reformatted as a date or date-time according to MyIsDate. It
                                ' is then spliced inside the delimiters without the & operators. A
                                ' value that is not a date goes through the general check instead.
                                If EndsWithAny(Trim(sTemp2), "#"" &", "#' &") And _
                                        StartsWithAny(Trim(sTemp3), "& ""#", "& '#") Then

                                    If MyIsDate(sVariableValue, , bIsDateTime) Then
                                        If Not bIsDateTime Then
                                            sVariableMentioned = _
                                                    AbsDateFormat(sVariableValue, "", False, True, False)
                                        Else
                                            sVariableMentioned = _
                                                    AbsDateTimeFormat(sVariableValue, "", True, False, True, False)
                                        End If

                                        sTemp1 = _
                                                    RemoveEndSubstrs(sTemp2, True, """ & ", "' & ") & _
                                                    sVariableMentioned & _
                                                    RemoveStartSubstrs(sTemp3, True, " & """, " & '")
                                        sResult = ReplaceContentInDblQuotesWithChars(sTemp1, False, "$", False)

                                        bNeedValueCheck = False
                                    Else
                                        bNeedValueCheck = True
                                    End If
                                Else
                                    ' For an apostrophe-quoted SQL literal, as in `"N='" & S &
                                    ' "'"`, the text up to the last double quote before the name
                                    ' and the text after the first double quote after it are
                                    ' joined around the unwrapped value. This gives `"N='abc'"`.
                                    If EndsWithAny(Trim(sTemp2), "'"" &", "'""  &") And _
                                            StartsWithAny(Trim(sTemp3), "& ""'", "&  ""'") Then

                                        sTemp1 = _
                                                    BeforeSubstrRev(sTemp2, """", False, False) & _
                                                    RemoveSurround(sVariableValue, """", "'", "#") & _
                                                    AfterSubstr(sTemp3, """", False, 1, False, False, 1)
                                        sResult = ReplaceContentInDblQuotesWithChars(sTemp1, False, "$", False)
                                        bNeedValueCheck = False
                                    Else
                                        ' A plain literal join, such as `"a" & S & "b"`, becomes
                                        ' `"avalueb"` by the same cut around the nearest double
                                        ' quotes.
                                        If EndsWithAny(Trim(sTemp2), """ &", """  &") And _
                                                StartsWithAny(Trim(sTemp3), "& """, "&  """) Then

                                            sTemp1 = _
                                                    BeforeSubstrRev(sTemp2, """", False, False) & _
                                                    sVariableValue & _
                                                    AfterSubstr(sTemp3, """", False, 1, False, False, 1)
                                            sResult = ReplaceContentInDblQuotesWithChars(sTemp1, False, "$", False)

                                            bNeedValueCheck = False
                                        Else
                                            ' Другие случаи
                                            bNeedValueCheck = True
                                        End If

                                    End If
                                End If
                            End If

                            If bNeedValueCheck Then

                                sVariableMentioned = sVariableValue

                                Debug.Assert(Not Contains(sVariableMentioned, """""", False) _
                                    Or Day(Now) = 15)

                                Debug.Assert(Not sVariableMentioned Like "####-##-##" Or _
                                    Day(Now) = 28)

                                ' DoSurroundOrNot decides from the neighbouring text and
                                ' lFieldType whether the value needs quotes in VBScript. The
                                ' returned form replaces sVariableMentioned.
                                sVariableSurrounded = DoSurroundOrNot(sVariableName, sVariableMentioned, sTemp1, _
                                                            sTemp2, sTemp3, "", "", lFieldType, "?", "VBScript")

                                '  Защита от ошибок.

                                Debug.Assert(EqualsAny(Len(sVariableMentioned) - Len(sVariableValue), 0, 2) Or _
                                   Day(Now) = 4)
                                Debug.Assert(Not StartsWith(sVariableMentioned, """""", False) Or _
                                    Day(Now) = 15)

                                Debug.Assert(Not LikesAny(sVariableSurrounded, False, "*.rtf'"))
                                Debug.Assert(Not Contains(sVariableSurrounded, """""", False) _
                                    Or Day(Now) = 25)
                                sVariableMentioned = sVariableSurrounded

                                ' A double space before a trailing & or + is shortened. For
                                ' example, "A  & " becomes "A &".
                                If sTemp2 Like "*  [&+] " Then
                                    sVarSurround = Right(Trim(sTemp2), 1)
                                    sTemp2 = Left(sTemp2, Len(sTemp2) - 3) & sVarSurround

                                End If

                                ' A double space before the opening quote that follows the
                                ' operator is reduced to one, only at its first occurrence: ` &
                                ' "x"` becomes ` & "x"`.
                                If sTemp3 Like " [&+]  *" Then
                                    sTemp3 = Replace(sTemp3, "  """, " """, , 1)
                                End If


                                ' `IsNull(name)` is evaluated at once: it becomes True when the
                                ' value is Null and False otherwise. The closing parenthesis that
                                ' follows is removed along with it.
                                If EndsWith(sTemp2, "IsNull(", False) Then
                                    If sVariableMentioned = "Null" Then
                                        sTemp1 = RemoveEndSubstr(sTemp2, "IsNull(", False, True) & _
                                                    "True" & RemoveStartSubstr(sTemp3, ")", False)
                                    Else
                                        sTemp1 = RemoveEndSubstr(sTemp2, "IsNull(", False, True) & _
                                                    "False" & RemoveStartSubstr(sTemp3, ")", False)
                                    End If
                                Else

                                    sTemp1 = sTemp2 & sVariableMentioned & sTemp3
                                End If

                                Debug.Assert(Not Contains(sTemp1, " '' '", False))
                                Debug.Assert(Not Contains(sTemp1, " AND0", False))

                                ' The mask is refreshed so the next InStr position refers to the
                                ' updated sTemp1.
                                sResult = ReplaceContentInDblQuotesWithChars(sTemp1, False, "$", False)
                            End If
                        End If
                    End If
                End If
            Else
                Exit Do
            End If
        Loop


        ' Any quoted 'NULL' still present after all replacements is turned into the empty literal
        ' '', whatever the letter case and in SQL and non-SQL lines alike.
        If Contains(sTemp1, "'NULL'", False) Then

            Debug.Assert(Day(Now) = 26)
            sTemp1 = Replace(sTemp1, "'NULL'", "''", , , _
                        CompareMethod.Text)
        End If

        ReplaceAllMentionsOfVariableInCodeLine = sTemp1
    End Function

End Module
