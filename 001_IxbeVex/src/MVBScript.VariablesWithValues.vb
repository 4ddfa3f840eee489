' Substitutes values from a name-to-value table into one line of script code and returns the
' rewritten text. Short paths come first: a space-free recordset field reference is read directly,
' and a line with exactly one " & " between known names, array items, quoted literals, vbCr or
' vbCrLf is folded into one string and sent straight to OnExit. Otherwise every table entry whose
' name occurs as a whole word outside quoted text is replaced, choosing the method by the runtime
' type name of its value. Afterwards, leftover concatenations are simplified, and the value chosen
' for each matched entry is returned through a_vArgs_out.
Imports GarvaNor.INIFileUtils
Imports System.Web
Imports GarvaNor.MWords

Partial Public Module MVBScript

    ''' <summary>
    ''' sIsExpression is a text flag that is computed here when the caller leaves it blank, and it
    ''' is read later through CBoolPS. With bOnlySimpleTypes set, only entries whose value has one
    ''' of the accepted type names are substituted. Because of On Error Resume Next, any failing
    ''' call or missing dictionary key skips that one statement and processing goes on with whatever
    ''' values are already set. No error ever reaches the caller.
    ''' </summary>
    Public Function FindAndReplaceVariablesWithValues(ByVal sCodeLine As String, ByRef dicVarsTable As Dictionary(Of String, String), Optional ByVal sIsExpression As String = "", Optional ByVal bOnlySimpleTypes As Boolean = False, Optional ByRef a_vArgs_out As Object = Nothing) As String
        'поиск переменных в коде и подстановка вместо имени переменной ее значения из таблицы
        On Error Resume Next
        ' Returns without assigning the result, so the caller receives the default value of a
        ' String function.
        If sCodeLine = "" Then Exit Function
        ' Without a table there is nothing to substitute, so the line is returned as given.
        If dicVarsTable Is Nothing Then
            FindAndReplaceVariablesWithValues = sCodeLine
            Exit Function
        End If
        ' Starts at -1 so that the first increment below stores the first collected value at index
        ' 0.
        Dim nMaxInsertedArguments As Integer = -1
        Dim vArgs_out() As Object
        Dim bSkipQuoting As Boolean
        Dim lngChar As Integer
        Dim v As Integer
        Dim lng As Integer
        Dim sRowField As String
        Dim sValue As String
        Dim sType As String
        Dim k As Integer
        Dim sFirst As String
        Dim sFirstType As String
        Dim sSecond As String
        Dim sSecondType As String
        Dim sSecondArg As String
        Dim sArrayItemValue As String
        Dim sArrayInd As String
        Dim sIsSql As String
        Dim sObject As String
        Dim sMet As String
        Dim sMetProp As String
        Dim sSuccess As String
        Dim sProperty As String
        Dim sAmpersand_Plus As String
        Dim sBetween As String
        Dim sCodeLineReplaced As String
        Dim sCodeLineUsed As String
        Dim bIsRecordsetReference As Boolean
        Dim bIsSimpleType As Boolean
        Dim bIsNot As Boolean
        Dim methodCallType As Integer
        Dim varObj As Object
        Dim vKeys As Object
        Dim vDic As Object
        Dim vPropValue As Object
        ' Working copy that every branch rewrites; OnExit returns whatever it holds at that point.
        Dim sCodeLineWork As String = sCodeLine
        Debug.Assert(Not (sCodeLine Like "sHour = Trim(a_sHours(i)) & *"))
        Dim sBefore As String
        Dim sWoQR As String
        ' A space-free line such as rstA("Id").Value, meaning a name starting with "rst", a
        ' parenthesised key, then a capitalised member, is taken as a recordset field read. The
        ' whole line is replaced by the read value, and the table walk below is skipped because it
        ' sits in the Else branch.
        If sCodeLine Like "rst*(*).[A-Z][A-z]*" And Not ContainsSpaces(sCodeLine) Then
            If sRowField = "" Then sRowField = GetStartingWord(sCodeLine, "", "", False)
            sCodeLineWork = GetValid(ReadRecordsetProperty(sCodeLine, dicVarsTable, "", 0, False, False), "", False)
        Else
            ' Only computed when the caller did not pass a flag. MyAbs turns the result into a
            ' non-negative number, which is then stored as text.
            If sIsExpression = "" Then sIsExpression = MyAbs(IsExpression(sCodeLineWork, False, "", "", ""))
            ' Masked copy in which the content of string literals is blanked out, so operators and
            ' names inside literals are not matched. Positions found in it are applied to
            ' sCodeLineWork and sCodeLine, which relies on both texts lining up character for
            ' character.
            sWoQR = ReplaceContentInQuotesWithChars(sCodeLineWork, True, """", " ", True)
            Dim bIsConcatenation As Boolean = ContainsAny(sWoQR, True, "&", "+") Or CBoolPS(sIsExpression)
            Dim nAmpInRow As Integer
            ' nAmpInRow receives the position of the first " & " outside literals.
            If Contains(sWoQR, " & ", False, nAmpInRow) Then
                k = SubstringCount(sWoQR, " & ", False, Nothing)
                ' One concatenation splits into two operands around the operator. For sName & "x",
                ' the operator starts at 6, Left(…, 5) gives sName and Mid(…, 9) gives "x" with
                ' its quotes.
                If k = 1 Then
                    sFirst = Left(sCodeLineWork, nAmpInRow - 1)
                    sSecond = Mid(sCodeLineWork, nAmpInRow + 3)
                    sFirstType = TypeName(sFirst)
                    Debug.Assert(IsSimpleTypeName(sFirstType))
                    sSecondType = TypeName(sSecond)
                    Debug.Assert(IsSimpleTypeName(sSecondType))
                    ' Both operands are known names, so their values are joined without any
                    ' quoting.
                    If dicVarsTable.ContainsKey(sFirst) And dicVarsTable.ContainsKey(sSecond) Then
                        sFirst = dicVarsTable(sFirst)
                        sSecond = dicVarsTable(sSecond)
                        sCodeLineWork = sFirst & sSecond
                        GoTo OnExit
                    Else
                        ' The left operand is a known name. The right side can be a line-break
                        ' constant or a double-quoted literal whose quotes are removed before
                        ' joining. Any other right side falls through to the general walk.
                        If dicVarsTable.ContainsKey(sFirst) Then
                            If sSecond = "vbCr" Then
                                sCodeLineWork = dicVarsTable(sFirst) & vbCr
                                GoTo OnExit
                            ElseIf sSecond = "vbCrLf" Then
                                sCodeLineWork = dicVarsTable(sFirst) & vbCrLf
                                GoTo OnExit
                            ElseIf IsInDblQuotes(sSecond, True) Then
                                sCodeLineWork = dicVarsTable(sFirst) & RemoveQuotes(sSecond, False, False)
                                GoTo OnExit
                            Else
                                Debug.Assert(Day(Now) = 24)
                            End If
                        Else
                            ' sFirst is an array item such as "arr(i)". The index is a literal
                            ' number or another variable's value, and lng stays 0 if neither
                            ' applies. The item is read under the key "arr(1)", where
                            ' AssignValue stores it.
                            If dicVarsTable.ContainsKey(BeforeParenthesis(sFirst, "(", sSecondArg)) Then
                                'массив
                                If IsNumeric(sSecondArg) Then
                                    ' A literal index is converted implicitly from the text, for
                                    ' example "2" becomes 2.
                                    lng = sSecondArg
                                Else
                                    If dicVarsTable.ContainsKey(sSecondArg) Then
                                        lng = dicVarsTable(sSecondArg)
                                    End If
                                End If
                                ' The key is rebuilt from the bare name and the resolved index.
                                ' For arr(i) with i = "2", the value is read under "arr(2)".
                                sArrayItemValue = dicVarsTable(BeforeParenthesis(sFirst, "(", "") & "(" & lng & ")")
                                If sSecond = "vbCr" Then
                                    sCodeLineWork = sArrayItemValue & vbCr
                                    GoTo OnExit
                                ElseIf sSecond = "vbCrLf" Then
                                    sCodeLineWork = sArrayItemValue & vbCrLf
                                    GoTo OnExit
                                ElseIf IsInDblQuotes(sSecond, True) Then
                                    sCodeLineWork = sArrayItemValue & RemoveQuotes(sSecond, False, False)
                                    GoTo OnExit
                                Else
                                    Debug.Assert(Day(Now) = 8)
                                End If
                            Else
                                ' The right operand is a known name and the left operand is a
                                ' literal or a line-break constant.
                                If dicVarsTable.ContainsKey(sSecond) Then
                                    ' The SQL test runs once on the left text. Its result decides
                                    ' whether numeric values are passed through
                                    ' MNumbers.ReplaceCommaToDot before joining.
                                    If sIsSql = "" Then
                                        sIsSql = IsSqlCommand(sFirst, True, "")
                                    End If
                                    If sFirst = "vbCr" Then
                                        sCodeLineWork = vbCr & dicVarsTable(sSecond)
                                        GoTo OnExit
                                    ElseIf sFirst = "vbCrLf" Then
                                        sCodeLineWork = vbCrLf & dicVarsTable(sSecond)
                                        GoTo OnExit
                                    ElseIf IsInDblQuotes(sFirst, True) Then
                                        sValue = dicVarsTable(sSecond)
                                        If IsNumeric(sValue) Then
                                            If CBoolPS(sIsSql) Then sValue = MNumbers.ReplaceCommaToDot(sValue)
                                        End If
                                        sCodeLineWork = RemoveQuotes(sFirst, False, False) & sValue
                                        GoTo OnExit
                                    ElseIf IsInQuotes(sFirst, False, True) Then
                                        sValue = dicVarsTable(sSecond)
                                        If IsNumeric(sValue) Then
                                            If CBoolPS(sIsSql) Then sValue = MNumbers.ReplaceCommaToDot(sValue)
                                        End If
                                        sCodeLineWork = RemoveQuotes(sFirst, False, False) & sValue
                                        GoTo OnExit
                                    Else
                                        Debug.Assert(Day(Now) = 14)
                                    End If
                                Else
                                    ' The right operand is an indexed form such as rst("Field")
                                    ' whose base name is in the table. Only a base value of type
                                    ' name "Recordset", combined with a quoted left literal,
                                    ' produces a result here.
                                    If dicVarsTable.ContainsKey(BeforeParenthesis(sSecond, "(", "")) Then
                                        If IsInDblQuotes(sFirst, True) Then
                                            sSecondType = TypeName(dicVarsTable(BeforeParenthesis(sSecond, "(", "")))
                                            If sSecondType = "Recordset" Then
                                                sCodeLineWork = RemoveQuotes(sFirst, False, False) & ReadRecordsetProperty(sSecond, dicVarsTable, "", 0, False, True)
                                                GoTo OnExit
                                            End If
                                        End If
                                    Else
                                        ' A numeric right literal is appended to a quoted left
                                        ' literal.
                                        If IsNumeric(sSecond) Then
                                            If IsInDblQuotes(sFirst, True) Then
                                                sCodeLineWork = RemoveQuotes(sFirst, False, False) & sSecond
                                                GoTo OnExit
                                            End If
                                        Else
                                            ' A right side ending in ")" is a call that cannot be
                                            ' resolved here, so the line leaves unchanged.
                                            If sSecond Like "*)" Then
                                                Debug.Assert(Day(Now) = 24)
                                                GoTo OnExit
                                            Else
                                                Debug.Assert(Day(Now) = 5)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Else
                    ' With two concatenations, the three operands are split out and trimmed. lng
                    ' holds the start of the last " & ", and the line then goes through the
                    ' general walk.
                    If k = 2 Then
                        lng = InStrRev(sWoQR, " & ")
                        Debug.Assert(lng > nAmpInRow)
                        sFirst = Trim(Left(sCodeLineWork, nAmpInRow - 1))
                        sSecondArg = Trim(MyMid(sCodeLineWork, nAmpInRow + 3, lng - 1, False))
                        sSecond = Trim(Mid(sCodeLineWork, lng + 3))
                    End If
                End If
            End If
            ' Keys and values are copied into lists so they can be read by position. A Dictionary
            ' enumerates Keys and Values in matching order, so index n pairs key n with value n.
            vKeys = New List(Of String)(dicVarsTable.Keys)
            vDic = New List(Of String)(dicVarsTable.Values)
            Dim nDicIndex As Integer
            For nDicIndex = 0 To dicVarsTable.Count - 1
                ' Per-entry state is cleared from the second entry on, so a previous entry's value
                ' cannot leak into vArgs_out or into a later replacement. sCodeLineWork is not
                ' cleared, so replacements accumulate across entries.
                If nDicIndex > 0 Then
                    sRowField = ""
                    sValue = ""
                    sType = ""
                    bIsRecordsetReference = False
                    nAmpInRow = 0
                    sObject = ""
                    sMet = ""
                    sAmpersand_Plus = ""
                    bIsSimpleType = False
                    sCodeLineReplaced = ""
                    bIsNot = False
                End If
                sRowField = vKeys(nDicIndex)
                ' Entries with an empty name are skipped.
                If sRowField > "" Then
                    sType = TypeName(vDic(nDicIndex))
                    Debug.Assert(Not Contains(sCodeLineWork, " '' '", False, 0))
                    ' A name counts only where it is bounded by characters other than Latin or
                    ' Cyrillic letters, digits and underscore. So "i" is found in a(i) but not in
                    ' iCount. The check runs on sWoQR, which is masked from the line as it was
                    ' before any replacement. lngChar receives the match position.
                    If ContainsWholeWord(sWoQR, sRowField, False, "[!A-zА-я0-9_]", lngChar, "", "") Then
                        ' In simple-types mode, listed scalar type names, Boolean, String() and
                        ' Recordset are accepted. Nothing is rejected, and any other non-null
                        ' object is rejected too. Without the flag, every matched entry is
                        ' accepted.
                        If bOnlySimpleTypes Then
                            If EqualsAny(sType, "String", "Integer", "Long", "Date", "DateTime", "Double", "Empty") Then
                                bIsSimpleType = True
                            ElseIf sType = "Boolean" Then
                                Debug.Assert(Day(Now) = 29)
                                bIsSimpleType = True
                            ElseIf sType = "String()" Then
                                bIsSimpleType = True
                            ElseIf sType = "Nothing" Then
                                bIsSimpleType = False
                            Else
                                Debug.Assert(Day(Now) = 3)
                                If Not IsNothing(vDic(nDicIndex)) Then
                                    If sType = "Recordset" Then bIsSimpleType = True Else bIsSimpleType = False
                                Else
                                    bIsSimpleType = True
                                End If
                            End If
                        Else 'all types
                            bIsSimpleType = True
                        End If
                        If bIsSimpleType Then
                            Debug.Assert(sCodeLine >= "")
                            ' The value is an array of a simple type, so the code decides which
                            ' text in the line stands for it.
                            If EndsWith(sType, "()", False) And IsSimpleTypeName(BeforeParenthesis(sType, "(", "")) Then
                                varObj = vDic(nDicIndex)
                                If IsArray(varObj) Then
                                    ' In UBound(…) or LBound(…), the whole line becomes the text
                                    ' to replace.
                                    If UCase(sCodeLine) Like "UBOUND(*)" Then
                                        sRowField = sCodeLine
                                    ElseIf UCase(sCodeLine) Like "LBOUND(*)" Then
                                        sRowField = sCodeLine
                                    ElseIf sCodeLine Like "*" & sRowField & "(?*)*" Then
                                        sArrayInd = AfterAndBeforeSubstrRev(sCodeLine, sRowField & "(", ")", True, False, False, True)
                                        If dicVarsTable.ContainsKey(sArrayInd) Then
                                            sArrayInd = dicVarsTable(sArrayInd)
                                        End If
                                        sValue = varObj(Val(sArrayInd))
                                        If Not EndsWith(sRowField, ")", False) Then
                                            If IsNumeric(sArrayInd) Then
                                                sRowField = (sRowField & "(" & sArrayInd & ")")
                                            Else
                                                If dicVarsTable.ContainsKey(sArrayInd) Then
                                                    sRowField = (sRowField & "(" & sArrayInd & ")")
                                                End If
                                            End If
                                        End If
                                    ElseIf sCodeLine Like "*" & sRowField & "(?*)" Then
                                        sArrayInd = AfterSubstr(sCodeLine, sRowField, False, 1, False, True, 1, 0)
                                    End If
                                End If
                            End If

                            Debug.Assert(Not (sValue = "02.01.2020"))

                            ' A DBNull value becomes the literal Null. A bare IsNull(x) line, with
                            ' no spaces inside the parentheses, collapses to True.
                            If sType = "Null" And IsDBNull(vDic(nDicIndex)) Then
                                sValue = "Null"
                                If UCase(sCodeLineWork) Like "ISNULL(*)" And Not ContainsSpaces(GetContentInParenthesis(sCodeLineWork, "(", ")", False)) Then
                                    sCodeLineWork = "True"
                                Else
                                    sCodeLineWork = ReplaceAllMentionsOfVariableInCodeLine(sCodeLineWork, sRowField, sValue, sType, Nothing)
                                End If
                                Debug.Assert(Not (sCodeLineWork = "Null = """"") Or Day(Now) = 10)
                                Debug.Assert(True)
                            ElseIf sType = "Nothing" And IsNothing(vDic(nDicIndex)) Then
                                If sRowField Like "i[A-Z][a-z]*" Then
                                    sValue = "0"
                                End If
                                sCodeLineWork = ReplaceAllMentionsOfVariableInCodeLine(sCodeLineWork, sRowField, sValue, "", Nothing)
                            ElseIf sType = "Recordset" Then
                                ' A leading "Not " is stripped and the rest is evaluated. The
                                ' result is then converted to Boolean, negated, and stored back as
                                ' text.
                                If StartsWith(sCodeLineWork, "Not ", False) Then
                                    bIsNot = True
                                    sCodeLineUsed = ReplaceAllMentionsOfRecordsetVariableInCodeLine(Trim(Mid(sCodeLineWork, 5)), sWoQR, sRowField, lngChar, dicVarsTable)
                                    Debug.Assert(OpenCloseParenthesisEqual(sCodeLineUsed, 0, 0, False, "", True))
                                    sCodeLineUsed = Not CBoolPS(sCodeLineUsed)
                                Else
                                    ' The mask and match position are recomputed from the current
                                    ' working line, because earlier replacements in this walk may
                                    ' have moved the name.
                                    Dim sWoQRNow As String = ReplaceContentInQuotesWithChars(sCodeLineWork, True, """", " ", True)
                                    ContainsWholeWord(sWoQRNow, sRowField, False, "[!A-zА-я0-9_]", lngChar, "", "")
                                    sCodeLineUsed = ReplaceAllMentionsOfRecordsetVariableInCodeLine(sCodeLineWork, sWoQRNow, sRowField, lngChar, dicVarsTable)
                                    Debug.Assert(OpenCloseParenthesisEqual(sCodeLineUsed, 0, 0, False, "", True))
                                End If
                                sCodeLineWork = sCodeLineUsed
                            Else
                                ' A non-null value whose type name is not String is handled as an
                                ' object.
                                If Not IsNothing(vDic(nDicIndex)) And sType <> "String" Then
                                    Debug.Assert(TypeName(vDic(nDicIndex)) > "" Or sWoQR > "")
                                    Debug.Assert(Not (sWoQR Like "*?.?* [&+] ?*") Or Day(Now) = 0)
                                    ' A form such as X & obj.Prop is handled here. nAmpInRow is
                                    ' reused for the position of the first space, which cuts the
                                    ' left operand out of the working line. The operator character
                                    ' comes next, and the text after it is the property
                                    ' expression.
                                    If sWoQR Like "*? [&+] *?.?*" Then
                                        sBefore = BeforeSubstr(sWoQR, " ", False, 1, True, True, False, nAmpInRow)
                                        sBefore = Trim(Left(sCodeLineWork, nAmpInRow - 1))
                                        sAmpersand_Plus = Trim(Mid(sWoQR, nAmpInRow + 1, 1))
                                        sProperty = Trim(RemoveStartSubstrs(Trim(Mid(sWoQR, nAmpInRow + 2)), True, "&", "+"))
                                        ' A left operand that is itself a table name is replaced
                                        ' by its value.
                                        If DicItemExists(dicVarsTable, sBefore) Then
                                            sBefore = ReadValue(sBefore, dicVarsTable, Nothing, "")
                                        End If
                                        If Contains(sProperty, ".", True, v) Then
                                            sObject = BeforeDot(sProperty)
                                            sMet = BeforeSpace(AfterDot(sProperty))
                                            ' The object member is read or called, and its result
                                            ' replaces the expression only when sSuccess comes
                                            ' back as "1".
                                            vPropValue = ReadObjectPropertyOrDoMethod(sObject, sMet, dicVarsTable, Nothing, sSuccess)
                                            If sSuccess = "1" Then
                                                sProperty = vPropValue
                                            Else
                                                Debug.Assert(Day(Now) = 0)
                                            End If
                                        End If

                                        ' The two parts are joined directly and the operator is
                                        ' dropped. With a left value of "a_" and a property result
                                        ' of "x.txt", the line becomes a_x.txt.
                                        sCodeLineWork = Trim(IIf(sBefore > "", sBefore, "") & sProperty)

                                        Debug.Assert(True)
                                    Else
                                        If Contains(sWoQR, ".", True, v) Then
                                            ' Counts dots outside literals. One dot means
                                            ' obj.Member, and two dots allow obj.Member.Sub.
                                            k = SubstringCount(sWoQR, ".", False, Nothing)
                                            Debug.Assert(k = 1 Or Day(Now) = 11)
                                            ' The object name is cut from the original line at the
                                            ' match position, using the name's length.
                                            sObject = Mid(sCodeLine, lngChar, Len(sRowField))

                                            If k = 1 Then
                                                ' sMet is the member name, and sMetProp is whatever
                                                ' follows it, such as an argument list or a further
                                                ' member.
                                                sMet = BeforeNonChar(Mid(sWoQR, v + 1), "", "", "", "", 0)
                                                sMetProp = Trim(AfterSubstr(sCodeLineWork, sMet, False, 1, False, False, 1, 0))
                                            Else
                                                If k = 2 Then
                                                    sMet = BeforeNonChar(Mid(sWoQR, v + 1), "", "", "", "", 0)
                                                    sMetProp = Trim(AfterSubstr(sCodeLineWork, sMet, False, 1, False, False, 1, 0))
                                                    ' For two dots, the leading dot is dropped and only
                                                    ' the second member name is kept. For
                                                    ' oFolder.Files.Count, sMet is Files and sMetProp is
                                                    ' Count.
                                                    If StartsWith(sMetProp, ".", False) Then
                                                        sMetProp = Mid(sMetProp, 2)
                                                        sMetProp = BeforeNonChar(sMetProp, "", "", "", "", 0)
                                                    End If
                                                End If
                                            End If

                                            ' With nothing after the member, it is a plain read.
                                            ' If the masked line equals the original line (no
                                            ' literals), the result becomes the whole line and
                                            ' leaves at once. Otherwise the whole masked line is
                                            ' used as the text to replace.
                                            If sMetProp = "" Then
                                                sBetween = AfterAndBeforeSubstr(sWoQR, sObject, sMet, False, True, True, True, 1, "")
                                                vPropValue = ReadObjectPropertyOrDoMethod(sObject, sMet, dicVarsTable, vDic(nDicIndex), sSuccess)
                                                If sSuccess = "1" Then
                                                    sValue = vPropValue
                                                    If sWoQR = sCodeLine Then
                                                        sCodeLineWork = sValue
                                                        GoTo OnExit
                                                    End If
                                                    sRowField = sWoQR
                                                End If
                                                sCodeLineWork = ReplaceAllMentionsOfVariableInCodeLine(sCodeLineWork, sRowField, sValue, "", Nothing)
                                            Else
                                                Debug.Assert(Day(Now) = 18)
                                                ' Parenthesised arguments lose their parentheses and
                                                ' quotes. A single name among them is resolved
                                                ' through the table, and then the text is split into
                                                ' an argument array.
                                                If IsInParenthesis(sMetProp, "(", ")", False, False) Then
                                                    sMetProp = RemoveOuterParentheses(sMetProp, "(", ")")
                                                    If IsInDblQuotes(sMetProp, True) Then
                                                        sMetProp = RemoveQuotes(sMetProp, False, False)
                                                    End If
                                                    If IsName(sMetProp) Then
                                                        If DicItemExists(dicVarsTable, sMetProp) Then
                                                            sMetProp = dicVarsTable(sMetProp)
                                                        End If
                                                    Else
                                                        Debug.Assert(Day(Now) = 18)
                                                    End If
                                                    ' Clearing first makes Err.Number below reflect only
                                                    ' this call. If the call fails, the working line
                                                    ' stays unchanged.
                                                    Err.Clear()
                                                    varObj = ParseParamsIntoArray(sMetProp, dicVarsTable)
                                                    methodCallType = GetCallTypeByPropertyOrMethod(sMet)
                                                    ' One to four arguments are spread into separate
                                                    ' CallByName parameters. Larger counts are passed as
                                                    ' a single array.
                                                    If UBound(varObj) = 0 Then
                                                        vPropValue = CallByName(vDic(nDicIndex), sMet, methodCallType, varObj(0))
                                                    ElseIf UBound(varObj) = 1 Then
                                                        vPropValue = CallByName(vDic(nDicIndex), sMet, methodCallType, varObj(0), varObj(1))
                                                    ElseIf UBound(varObj) = 2 Then
                                                        vPropValue = CallByName(vDic(nDicIndex), sMet, methodCallType, varObj(0), varObj(1), varObj(2))
                                                    ElseIf UBound(varObj) = 3 Then
                                                        vPropValue = CallByName(vDic(nDicIndex), sMet, methodCallType, varObj(0), varObj(1), varObj(2), varObj(3))
                                                    Else
                                                        vPropValue = CallByName(vDic(nDicIndex), sMet, methodCallType, CType(varObj, Object()))
                                                    End If
                                                    If Err.Number = 0 Then
                                                        sCodeLineWork = vPropValue
                                                    End If
                                                Else
                                                    If k = 2 Then
                                                        ' For obj.Files.X, the second member is read from
                                                        ' the Files property. The whole three-part text is
                                                        ' then replaced without regard to case.
                                                        If LCase(sMet) = "files" Then
                                                            vPropValue = CallByName(vDic(nDicIndex).Files, sMetProp, CallType.Get)
                                                            sCodeLineWork = Replace(sCodeLineWork, sObject & "." & sMet & "." & sMetProp, vPropValue, 1, -1, CompareMethod.Text)
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        Else
                                            ' An object mentioned without a dot is replaced by its
                                            ' type name.
                                            sValue = sType
                                            sCodeLineWork = ReplaceAllMentionsOfVariableInCodeLine(sCodeLineWork, sRowField, sValue, "", Nothing)
                                        End If
                                    End If
                                Else
                                    ' Scalar values: DBNull becomes Null, a String() value is left
                                    ' as it is, and anything else is read through ReadValue using
                                    ' its type name.
                                    If IsDBNull(vDic(nDicIndex)) Then
                                        Debug.Assert(True)
                                        sValue = "Null"
                                    ElseIf sType = "String()" Then
                                        Debug.Assert(Day(Now) = 11)
                                    Else
                                        sValue = ReadValue(sRowField, dicVarsTable, Nothing, sType)
                                    End If
                                    sCodeLineReplaced = ReplaceAllMentionsOfVariableInCodeLine(sCodeLineWork, sRowField, sValue, sType, dicVarsTable)
                                    Debug.Assert(Not (sCodeLineReplaced Like "*''##.##.####''*"))
                                    Debug.Assert(Not (sCodeLineReplaced Like "'#.##'"))
                                    Debug.Assert(Not Contains(sCodeLineReplaced, """ & <tr>", False, 0))
                                    sCodeLineWork = sCodeLineReplaced
                                End If
                            End If
                            ' Each accepted entry appends its sValue, so the array grows by one
                            ' per substitution. Its order follows the table, not the position in
                            ' the line.
                            nMaxInsertedArguments = nMaxInsertedArguments + 1
                            ReDim Preserve vArgs_out(nMaxInsertedArguments)
                            vArgs_out(nMaxInsertedArguments) = sValue
                        End If
                    End If
                End If
            Next
            ' A result that starts with a quote and still has " & " goes through both
            ' concatenation simplifiers.
            If Contains(sCodeLineWork, " & ", False, 0) And StartsWithQuote(sCodeLineWork, "") Then
                Debug.Assert(Not Contains(sCodeLineWork, "Строка:", False, 0))
                sCodeLineWork = TryRemoveSimpleConcatenations(sCodeLineWork, """", "&")
                sCodeLineWork = ConsiderConcatenationCombinations(sCodeLineWork, dicVarsTable, bSkipQuoting)
                Debug.Assert(True)
            Else
                ' Adjacent literals are merged by cutting out quote-amp-quote, so "ab" & "cd"
                ' becomes "abcd".
                If Contains(sCodeLineWork, """ & """, False, 0) Then
                    sCodeLineWork = Replace(sCodeLineWork, """ & """, "")
                End If
            End If
        End If
' Every early exit lands here. If no entry was accepted, vArgs_out was never dimensioned, so
' a_vArgs_out receives Nothing.
OnExit:
        FindAndReplaceVariablesWithValues = sCodeLineWork
        a_vArgs_out = vArgs_out
        Debug.Assert(Not (sCodeLineWork Like "*''##.##.####''*"))
        Debug.Assert(Not Contains(sCodeLineWork, "#NULL#", False, 0))
        Debug.Assert(Not Contains(sCodeLineWork, "#NULL#", False, 0))
    End Function


End Module
