Imports IxbeVex

Partial Public Module MDatasets
    ' Построение условия Where из строки объектов фильтрации
    ' sFilters - исходная строка объектов фильтрации
    ' sDbTable - имя таблицы, к которой относятся объекты фильтрации
    ' bUpdateClause - запрос на обновление?
    Public Function GetFiltersWhere(ByVal sFilters As String, _
                                    ByVal sDbTable As String, _
                                    Optional ByVal bUpdateClause As Boolean = False, _
                                    Optional ByVal sSql As String = "") As String
        Dim sStrArr() As String
        Dim i As Integer
        Dim sSubst As String
        Dim sExp1 As String
        Dim sOp As String
        Dim sValue As String
        Dim sExp2 As String
        Dim sCaption As String
        Dim sField2 As String
        Dim sPrevLogOp As String
        Dim sExp As String, sExpWhere As String

        ' An empty filter string yields an empty condition, so callers can append the result
        ' without checking it first.
        If sFilters = "" Then
            GetFiltersWhere = ""
            Exit Function
        End If

        With sFilters
            ' A string that contains neither the "~" item separator nor "|" is treated as a ready
            ' condition and returned unchanged.
            If Not .ContainsAny(True, New String() {"|", "~"}) Then
                GetFiltersWhere = sFilters
                Exit Function
            End If
        End With

        sExp = ""

        ' Each "~"-separated piece is one filter item, and empty pieces are skipped below.
        sStrArr = Split(sFilters, "~")

        For i = 0 To UBound(sStrArr)
            ' All item variables are reset on each pass, so values parsed for an earlier item
            ' cannot carry into the next one when FillFilterParams leaves some of them unset.
            sSubst = ""
            sCaption = ""
            sExp1 = ""
            sOp = ""
            sValue = ""
            sExp2 = ""
            sField2 = ""
            sPrevLogOp = ""

            sSubst = sStrArr(i)

            If sSubst > "" Then
                ' The variables filled here are passed to GetOneExpForWhere by position. The
                ' values in sOp, sValue, sExp2, sField2 and sCaption therefore become its left
                ' bracket, field or caption, operator, value and right bracket, while sExp1 is
                ' used only as the joiner between items.
                FillFilterParams(sSubst, sPrevLogOp, sExp1, sOp, sValue, sExp2, sField2, sCaption)
                ' Заполняет переменные обновления объекта фильтрации: переключатель И/ИЛИ, Имя поля, Оператор, Значение, Заголовок поля в таблице и в списке
                '  В sSubst находится обрабатываемый объект фильтрации

                If sPrevLogOp Then
                    ' An item whose field-or-caption value (the second argument passed below) is
                    ' empty adds nothing to the result.
                    If sValue > "" Then
                        If sExp > "" Then
                            ' Items are joined with ", " for an update clause, so the result can
                            ' serve as a SET list, and otherwise with the item's own logical
                            ' operator. For example, "[A] = 1" and "[B] = 'x'" with sExp1 "AND"
                            ' give "[A] = 1 AND [B] = 'x'", or "[A] = 1, [B] = 'x'" in update
                            ' mode. The first item's operator is never used.
                            sExp = sExp & IIf(bUpdateClause, ", ", " " & sExp1 & " ")
                            Debug.Assert(sExp1 > "")
                        End If

                        ' Passing sSql lets a caption that is a column alias in that query resolve
                        ' to the aliased expression instead of a table field.
                        sExpWhere = GetOneExpForWhere(sOp, sValue, sExp2, sField2, sCaption, sDbTable, , , sSql)
                        ' Построение одного выражения Where

                        sExp = sExp & sExpWhere
                    End If
                End If
            End If
        Next

        ' The result is all qualifying items concatenated, and it is empty if no item qualified.
        GetFiltersWhere = sExp
    End Function

    ' Построение одного выражения Where
    ' sLeftBracket - левая скобка
    ' sFieldOrCaption - поле или заголовок
    ' sOp - оператор
    ' sValue - значение
    ' sRightBracket - правая скобка
    ' sDbTable - таблица
    ' bConsiderSemicolon - считать знак ; 
    ' bValueCanBeExp - может ли значение быть выражением, например, константой
    Public Function GetOneExpForWhere(ByVal sLeftBracket As String, _
                                     ByVal sFieldOrCaption As String, _
                                     ByVal sOp As String, _
                                     ByVal sValue As String, _
                                     ByVal sRightBracket As String, _
                                     ByVal sDbTable As String, _
                                     Optional ByVal bConsiderSemicolon As Boolean = True, _
                                     Optional ByVal bAddAlsoIsNull As Boolean = False, _
                                     Optional ByVal sSql As String = "", _
                                     Optional ByVal bConsiderFormat As Boolean = False, _
                                     Optional ByVal bValueCanBeExp As Boolean = False) As String
        Dim sExpWhere As String
        Dim sField As String
        Dim sExp As String
        Dim sType As String
        Dim sFaceValue As String
        Dim sValueArr() As String
        Dim i As Integer
        Dim sConst As String
        Dim sExpOperand As String
        Dim bExpField As Boolean, bIsInsert As Boolean, bIsAdding As Boolean, bSetVal As Boolean

        ' Составляем левую часть условия
        If sFieldOrCaption = "" Then GetOneExpForWhere = "0 = 1" : Exit Function

        ' A condition that cannot be built falls back to "0 = 1", which matches no rows, instead
        ' of raising an error.
        sExpWhere = ""
        sField = ""
        sType = ""
        sExpOperand = ""
        sFaceValue = ""

        ' When query text is given, a caption found after " AS " (with or without square brackets)
        ' makes the field the expression written before that alias.
        If sSql > "" Then
            With sSql
                If .ContainsAny(False, New String() {" AS " & sFieldOrCaption.Brackets("[", "]"), " AS " & sFieldOrCaption}) Then
                    ' GetEndingExp takes the trailing expression of the text before the alias.
                    ' bExpField remembers this, so the square brackets added around the field
                    ' later are undone at the end.
                    sField = Trim(.BeforeAnySubstr(False, New String() {" AS " & sFieldOrCaption.Brackets("[", "]"), " AS " & sFieldOrCaption})).GetEndingExp(True)
                    bExpField = True
                End If
            End With
        End If

        If sField = "" Then
            ' The caption lookup also returns the type. If the lookup finds nothing, the caption
            ' itself is tried as a field name and its type is fetched directly.
            sField = GetFieldByCaption(sDbTable, sFieldOrCaption, False, sType)
            ' Определяем программное имя поля по заголовку

            If sField = "" Then
                sField = sFieldOrCaption
                If sType = "" Then sType = GetFieldType(sDbTable, sField, True, False)
                ' Тип поля
                If sType = "" Then
                    ' Не определить имя поля по заголовку
                    GetOneExpForWhere = "0 = 1"

                    Exit Function
                End If
            End If
            ' A name that equals the caption and whose first character passes IsRusChar was not
            ' mapped to a real field, so the condition is made false.
            If IsRusChar(Left(sField, 1), False, "", "") AndAlso sField = sFieldOrCaption Then
                GetOneExpForWhere = "0 = 1"

                Exit Function
            End If
        End If

        ' Составляем правую часть условия
        sOp = Trim(sOp)

        ' Like with a trailing "*" matches by prefix. All three set-style operators become "=",
        ' and only the flags record which one was requested.
        If sOp Like "Assign*" Or sOp Like "Присвоить*" Then
            sOp = "="
            bSetVal = True
        ElseIf sOp Like "Append*" Or sOp Like "Добавить*" Then
            sOp = "="
            bIsAdding = True
            bSetVal = True
        ElseIf sOp Like "Вставить*" Then
            sOp = "="
            bIsInsert = True
            bSetVal = True
        ElseIf Trim(sOp) = "" Then
            sOp = "="
        End If

        ' Padding with spaces lets the operator be placed directly between operands and makes the
        ' later comparisons with " LIKE " and " NOT LIKE " exact.
        sOp = " " & Trim(sOp) & " "

        ' A value written as <Name> is replaced by the global constant of that name before any
        ' type handling.
        If IsInAngles(sValue, "<", ">", False) Then ' обрабатываем константу, задаваемую в угловых скобках
            sConst = RemoveBrackets(sValue, "<", ">")
            sValue = GetGlobalConstant(sConst, sValue, False, "", "", Nothing, Nothing)
        End If

        ' A value containing ";" is a list unless the field is "Ad". Each element is built by a
        ' recursive call, which looks up the already resolved field again and does not receive
        ' sSql.
        If sValue Like "*;*" And bConsiderSemicolon And (sField <> "Ad") Then ' обрабатываем списки
            sValueArr = Split(sValue, ";")
            For i = 0 To UBound(sValueArr)
                sExpOperand = GetOneExpForWhere("", sField, sOp, sValueArr(i), "", sDbTable)

                If sExpOperand > "" Then
                    ' Positive matches are joined with OR and negative ones with AND. For a
                    ' numeric field Code, "=" with "1;2" gives "([Code] = 1 OR [Code] = 2)", while
                    ' "<>" with "1;2" gives "([Code] <> 1 AND [Code] <> 2)".
                    Select Case Trim(sOp)
                        Case "=", "Contains", "Starts with", "Ends with", "Содержит", "Начинается с", "Кончается на", "LIKE"
                            sExpWhere = sExpWhere & IIf(sExpWhere > "", " OR ", "") & sExpOperand
                        Case Else
                            sExpWhere = sExpWhere & IIf(sExpWhere > "", " AND ", "") & sExpOperand
                    End Select
                End If
            Next
            sExpWhere = sLeftBracket & "(" & sExpWhere & ")" & sRightBracket
        Else
            ' LIKE masks are converted by PrepareMaskForSql before they are quoted.
            If sOp = " LIKE " Or sOp = " NOT LIKE " Then
                sValue = sValue.PrepareMaskForSql
            End If
            If sType.NumericFieldType(True, False, False) Then
                If sValue > "" Then
                    ' For a yes value, an assignment writes 1 on MS SQL and -1 otherwise. A
                    ' comparison uses ABS(field) = 1, so either stored form of true matches.
                    If sValue = "Yes" Or sValue = "Да" Then
                        If bSetVal Then
                            sExpWhere = sField.Brackets("[", "]") & sOp & IIf(g_oConfig.MsSqlCurrent, "1", "-1")
                        Else
                            sExpWhere = "ABS(" & sField & ")" & sOp & "1"
                        End If
                    ElseIf sValue = "No" Or sValue = "Нет" Then
                        sExpWhere = sField.Brackets("[", "]") & sOp & "0"
                    Else
                        If IsNumeric(sValue) Then
                            ' For fractional types a comma decimal separator becomes a point, so
                            ' "2,5" is written as 2.5 in the SQL text.
                            If sType.FractionalNumericFieldType AndAlso sValue Like "*,*" Then
                                sValue = Replace(sValue, ",", ".")
                            End If

                            ' Text operators applied to a number still produce LIKE patterns
                            ' against the field. Other operators go through TransformOp with the
                            ' number left unquoted.
                            Select Case Trim(sOp)
                                Case "Contains", "Содержит"
                                    sExpWhere = sField.Brackets("[", "]") & " LIKE " & Quotes(CStr("%" & sValue & "%"), "'", False, True, "", False)
                                Case "Not contains", "Не содержит"
                                    sExpWhere = sField.Brackets("[", "]") & " NOT LIKE " & Quotes(CStr("%" & sValue & "%"), "'", False, True, "", False)
                                Case "Starts with", "Начинается с"
                                    sExpWhere = sField.Brackets("[", "]") & " LIKE " & Quotes(CStr(sValue & "%"), "'", False, True, "", False)
                                Case "Not starts with", "Не начинается с"
                                    sExpWhere = sField.Brackets("[", "]") & " NOT LIKE " & Quotes(CStr(sValue & "%"), "'", False, True, "", False)
                                Case "Ends with", "Кончается на"
                                    sExpWhere = sField.Brackets("[", "]") & " LIKE " & Quotes(CStr("%" & sValue), "'", False, True, "", False)
                                Case "Not ends with", "Не кончается на"
                                    sExpWhere = sField.Brackets("[", "]") & " NOT LIKE " & Quotes(CStr("%" & sValue), "'", False, True, "", False)

                                Case Else
                                    sExpWhere = sField.Brackets("[", "]") & TransformOp(sOp) & sValue
                            End Select
                        ElseIf sValue.IsInBrackets("[", "]", True) Then
                            ' Если sValue в скобках
                            sExpWhere = sField.Brackets("[", "]") & TransformOp(sOp) & sValue
                        Else
                            ' A non-numeric value that is not a bracketed field reference cannot
                            ' be compared with a number, so plain comparisons become "0 = 1". Any
                            ' other operator gets the value quoted.
                            Select Case Trim(sOp)
                                Case "=", "<=", ">", "<>", "<", ">="
                                    sExpWhere = "0 = 1"
                                Case Else
                                    sExpWhere = sField.Brackets("[", "]") & TransformOp(sOp) & Quotes(sValue, "'", False, True, "", False)
                            End Select
                        End If
                    End If
                Else ' sValue = ""
                    ' With an empty value, "=" and "<=" mean IS NULL, ">" and "<>" mean IS NOT
                    ' NULL, "<" matches nothing, ">=" matches everything, and text operators match
                    ' nothing.
                    Select Case Trim(sOp)
                        Case "=", "<="
                            sExpWhere = sField.Brackets("[", "]") & " IS NULL"
                        Case ">", "<>"
                            sExpWhere = sField.Brackets("[", "]") & " IS NOT NULL"
                        Case "<", ""
                            sExpWhere = "0 = 1"
                        Case ">="
                            sExpWhere = "1 = 1"
                        Case "Contains", "Not contains", "Starts with", "Not starts with", "Ends with", "Not ends with", _
                             "Содержит", "Не содержит", "Начинается с", "Не начинается с", "Кончается на", "Не кончается на"
                            sExpWhere = "0 = 1"
                        Case Else
                            Debug.Assert(False)
                            sExpWhere = "0 = 1"
                    End Select
                End If
            ElseIf sType = "DateTime" Then
                ' The part AfterAnySubstr returns at " AND " or " OR " is cut from the value. The
                ' rest is translated as a date condition, and the cut part is then appended
                ' unchanged.
                sExp = sValue.AfterAnySubstr(False, False, True, New String() {" AND ", " OR "})

                sExpWhere = TranslateDateTimeValueForSql(sField, sOp, Replace(sValue, sExp, ""), sDbTable, "")

                sExpWhere = sExpWhere & sExp
            ElseIf sType = "String" Then
                ' String fields build LIKE patterns the same way as numbers, except that Quotes
                ' always quotes the value.
                Select Case Trim(sOp)
                    Case "Contains", "Содержит"
                        sExpWhere = sField.Brackets("[", "]") & " LIKE " & Quotes(CStr("%" & sValue & "%"), "'", False, True, "", False)
                    Case "Not contains", "Не содержит"
                        sExpWhere = sField.Brackets("[", "]") & " NOT LIKE " & Quotes(CStr("%" & sValue & "%"), "'", False, True, "", False)
                    Case "Starts with", "Начинается с"
                        sExpWhere = sField.Brackets("[", "]") & " LIKE " & Quotes(CStr(sValue & "%"), "'", False, True, "", False)
                    Case "Not starts with", "Не начинается с"
                        sExpWhere = sField.Brackets("[", "]") & " NOT LIKE " & Quotes(CStr(sValue & "%"), "'", False, True, "", False)
                    Case "Ends with", "Кончается на"
                        sExpWhere = sField.Brackets("[", "]") & " LIKE " & Quotes(CStr("%" & sValue), "'", False, True, "", False)
                    Case "Not ends with", "Не кончается на"
                        sExpWhere = sField.Brackets("[", "]") & " NOT LIKE " & Quotes(CStr("%" & sValue), "'", False, True, "", False)

                    Case Else
                        If sExpWhere = "" Then
                            ' A field that contains parentheses or came from a query alias is
                            ' already an expression and is not wrapped in square brackets.
                            If sField.ContainsAny(True, New String() {"(", ")"}) Or bExpField Then
                                sExpWhere = sField & sOp & Quotes(sValue, "'", False, True, "", False)
                            Else
                                ' Only when bValueCanBeExp is set and IsExpression accepts the
                                ' value is it inserted unquoted, for example as a constant or an
                                ' expression.
                                If bValueCanBeExp And IsExpression(sValue, True, "", "", "") Then
                                    sExpWhere = sField & sOp & sValue
                                Else
                                    sExpWhere = sField.Brackets("[", "]") & sOp & Quotes(sValue, "'", False, True, "", False)
                                End If
                            End If
                        End If

                End Select

            ElseIf sType = "Byte[]" Then
                Debug.Assert(False)
            Else
                Debug.Assert(False)
                ' For other types the value is inserted as is when it is numeric and quoted
                ' otherwise.
                If IsNumeric(sValue) Then
                    sExpWhere = sField.Brackets("[", "]") & sOp & sValue
                Else
                    sExpWhere = sField.Brackets("[", "]") & sOp & Quotes(sValue, "'", False, True, "", False)
                End If
            End If
            ' Append and Insert rewrite only a result of the form "[F] = value". Strings are
            ' joined with + on MS SQL and with & otherwise, numbers are joined with +, and other
            ' types keep the plain assignment.
            If (bIsAdding Or bIsInsert) AndAlso MStrings.StartsWith(sExpWhere, sField.Brackets("[", "]") & " = ", True) Then
                If sType = "String" Then
                    If g_oConfig.MsSqlCurrent Then
                        sFaceValue = " + "
                    Else
                        sFaceValue = " & "
                    End If
                ElseIf sType.NumericFieldType(False, False, False) Then
                    sFaceValue = " + "
                End If
                If sFaceValue > "" Then
                    sExpWhere = sExpWhere.RemoveStartSubstr(sField.Brackets("[", "]") & " = ", False, False)
                    ' For string field Name on MS SQL, Append of "x" turns "[Name] = 'x'" into
                    ' "[Name] = [Name] + 'x'", and Insert turns it into "[Name] = 'x' + [Name]".
                    If bIsAdding Then
                        sExpWhere = sField.Brackets("[", "]") & " = " & sField.Brackets("[", "]") & sFaceValue & sExpWhere
                    ElseIf bIsInsert Then
                        sExpWhere = sField.Brackets("[", "]") & " = " & sExpWhere & sFaceValue & sField.Brackets("[", "]")
                    End If
                End If
            End If
            If bExpField Then
                ' For an alias-resolved field, every bracketed occurrence is swapped back to the
                ' raw expression, because square brackets would make SQL read the expression as a
                ' single identifier.
                sExpWhere = Replace(sExpWhere, sField.Brackets("[", "]"), sField)
            End If

            ' The caller's brackets wrap only the finished single condition. The list branch adds
            ' its own parentheses inside them.
            sExpWhere = sLeftBracket & sExpWhere & sRightBracket
        End If

        Return sExpWhere
    End Function

End Module
