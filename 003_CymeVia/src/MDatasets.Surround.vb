Imports IxbeVex

Partial Public Module MDatasets

    '''<summary>
    '''! Surround for sql
    '''</summary>
    Public Function Surround(ByVal sValue As String, ByVal sFieldType As String, Optional ByVal sReplaceNullWith As String = "NULL",
        Optional ByVal bDecimalSepToDot As Boolean = True, Optional ByVal bBooleanToAbs As Boolean = True,
        Optional ByVal sSurrCharQuoteOrDbl As String = "'", Optional ByVal sCalledFrom As String = "", Optional bMSSQLCurrent As Boolean = False) As String

        ' Builds the SQL literal text for a value of the given .NET type name. With errors
        ' ignored, a failing step leaves whatever sRet already held.
        On Error Resume Next
        If sValue = "" And sFieldType = "" Then
            Return ""
        End If
        If IsDBNull(sValue) Then
            Return ""
        End If

        ' A value already wrapped in the quote character is returned unchanged, so applying
        ' Surround twice does not double the quotes.
        If IsSurrounded(sValue, sSurrCharQuoteOrDbl) Then Return sValue
        Dim sRet As String = ""
        Dim sDiez As String

        If sValue = "NULL" Then
            sRet = sValue
        Else
            If EqualsAny(sValue, {"True", "False", "Да", "Нет"}) And sFieldType = "Boolean" Then
                sRet = CBoolPS(sValue)
            Else
                Select Case sFieldType
                    Case "String"
                        sRet = Quotes(sValue, sSurrCharQuoteOrDbl, , , sCalledFrom)

                        '#Region "ДАТА-ВРЕМЯ"
                    Case "DateTime", "Date"
                        ' MS SQL dates are quoted with ', and other engines use # around date
                        ' literals.
                        If CDb.MsSqlCurrent Then sDiez = "'" Else sDiez = "#"
                        If GetValid(sValue, "") = "" Then
                            sRet = "NULL"
                            Exit Select
                        End If
                        If GetValid(sValue, "") = "0" Then
                            sRet = "0"
                            Exit Select
                        End If
                        ' Text containing digit:digit is formatted as a date-time, text of exactly
                        ' 10 characters as a date, and longer text as a date-time.
                        If sValue Like "*#:#*" Then
                            sRet = AbsDateTimeFormat(sValue, sDiez)

                        ElseIf Len(sValue) = 10 Then
                            sRet = AbsDateFormat(sValue, sDiez)

                        ElseIf Len(sValue) > 10 Then
                            sRet = AbsDateTimeFormat(sValue, sDiez)

                        ElseIf sValue Like "##.####" Then
                            sRet = AbsDateTimeFormat(sValue, sDiez)

                        ElseIf sValue Like "########" Then
                            sRet = AbsDateTimeFormat(sValue, sDiez)
                        Else
                            Debug.Assert(Day(Now()) = 7)
                            sRet = AbsDateFormat(sValue, sDiez)
                        End If
                        ' With bMSSQLCurrent, dashes are removed from the literal, giving the
                        ' compact digits-only date form.
                        If bMSSQLCurrent Then sRet = Replace(sRet, "-", "")
                    Case "Byte[]", "Byte()"
                        Debug.Assert(False)
                        If sValue = "" Then
                            sRet = "NULL"
                        End If

                        '#Region "BOOLEAN"
                    Case "Boolean"
                        If sValue = "" Then
                            sRet = "0"
                        Else
                            ' Text is first turned into a Boolean with CBoolPS. With bBooleanToAbs
                            ' it is then passed through MyAbs.
                            sRet = CBoolPS(sValue)
                            If bBooleanToAbs Then
                                sRet = MyAbs(sRet)
                            End If
                        End If

                        '#Region "INTEGER"
                    Case "Int16", "Int32", "Int64", "Integer", "Long", "BigInt", "SmallInt", "TinyInt"
                        sRet = GetValid(sValue, "")
                        ' Integer types keep only the part before the first "," or ".", so "12,5"
                        ' becomes "12".
                        sRet = BeforeNearestSubstr(sValue, True, {",", "."})
                        If IsNumeric(sRet) Then
                            Debug.Assert(True)
                        Else
                            If sRet = "" Then
                                sRet = "NULL"
                            Else
                                If sRet = "*" Then
                                    Debug.Assert(False)
                                    sRet = Quotes(sRet, sSurrCharQuoteOrDbl, , , sCalledFrom)
                                Else
                                    ' The marker text "<ИНДЕКС>" is replaced by the fixed number
                                    ' 987654321, and any other non-numeric text goes through Val.
                                    If sRet = "<ИНДЕКС>" Then
                                        sRet = "987654321"
                                    Else
                                        sRet = Val(sRet)
                                    End If
                                End If
                            End If
                        End If

                    Case "Single", "Double", "Currency", "Decimal", "Numeric", "Float", "Real"
                        sRet = GetValid(sValue, "")
                        If sRet = "<ИНДЕКС>" Then
                            sRet = "987654321"
                        ElseIf IsNumeric(sRet) Then
                            If bDecimalSepToDot Then
                                ' The decimal separator is converted for SQL, and text that cannot
                                ' be read as a number becomes NULL.
                                sRet = ConvertFractionalNumberForSql(sRet)
                            End If
                        ElseIf IsNumeric(MyCDbl(sRet)) And Trim(sRet) > "" Then
                            If bDecimalSepToDot Then
                                sRet = ConvertFractionalNumberForSql(sRet)
                            End If
                        Else
                            Debug.Assert(sRet = "")
                            sRet = "NULL"
                        End If
                        sRet = MyReplaceSpaces(sRet)

                    Case "GUID"
                        Debug.Assert(False)
                        sRet = Quotes(sValue, sSurrCharQuoteOrDbl, , , sCalledFrom)

                    Case Else
                        ' For unknown type names, numeric text is left bare and anything else is
                        ' quoted.
                        If sValue > "" Then
                            If IsNumeric(sValue) Then
                                sRet = sValue
                            Else
                                sRet = Quotes(sValue, sSurrCharQuoteOrDbl, , , sCalledFrom)
                            End If
                        Else
                            sRet = ""

                        End If
                End Select

                ' An empty result for a numeric type becomes "0", so the SQL never contains an
                ' empty value.
                If sRet = "" And NumericFieldType(sFieldType) Then sRet = "0"
            End If
        End If
        ' "##" means the date formatter produced nothing between its marks, so the value is sent
        ' as NULL.
        If sRet = "##" Then
            Debug.Assert(False)
            'Дата-время не удалось распознать?
            sRet = "NULL"
        End If

        ' Callers can have NULL replaced, for example by "0", through sReplaceNullWith.
        If sRet = "NULL" And sReplaceNullWith <> "NULL" Then
            sRet = sReplaceNullWith
        End If

        Return sRet

    End Function

    ''' <summary>
    ''' DBNull becomes "NULL" and an empty field name returns the plain text. Otherwise the column
    ''' type of dtA picks the formatting, and with no table the empty type falls through to
    ''' Surround's default branch.
    ''' </summary>
    Public Function Surround2(ByVal vValue As Object, ByVal dtA As DataTable, ByVal sField As String) As String

        On Error Resume Next
        If IsDBNull(vValue) Then Return "NULL"
        If sField = "" Then
            Return CStr(vValue)
        End If

        Dim sT As String = ""
        If dtA IsNot Nothing Then
            sT = dtA.Columns(sField).DataType.Name
        End If
        Dim sRet = Surround(CStr(vValue), sT)
        Return sRet
    End Function

    Public Function Surround3(ByVal sValue As String, ByVal sDbTable As String, ByVal sField As String) As String

        ' The column type is looked up in the database schema instead of a loaded table.
        Dim sFieldType = CDb.GetFieldType(sDbTable, sField)
        Return Surround(sValue, sFieldType)
    End Function


    ''' <summary>
    ''' Returns Nothing for a missing table, an empty table or an unknown column. iRow is not
    ''' range-checked.
    ''' </summary>
    Public Function GetDataTableValue(ByRef dtA As DataTable, ByVal sField As String, Optional bSurround As Boolean = False, Optional bGetValid As Boolean = False, Optional iRow As Integer = 0) As Object
        If dtA Is Nothing Then Return Nothing
        If dtA.Rows.Count = 0 Then Return Nothing
        Dim vRet As Object = Nothing
        Dim sT As String = ""
        If dtA.Columns.Contains(sField) Then
            vRet = dtA.Rows(iRow).Item(sField)

            If bGetValid Then
                ' With bGetValid, DBNull becomes "" only in String columns, and other types keep
                ' DBNull.
                If IsDBNull(vRet) Then

                    sT = dtA.Columns(sField).DataType.Name
                    If sT = "String" Then vRet = ""
                End If
            End If

            If bSurround Then
                If sT = "" Then
                    sT = dtA.Columns(sField).DataType.Name
                End If
                ' With bSurround, the result is the SQL literal for the value, and DBNull is sent
                ' as "NULL".
                vRet = Surround(If(IsDBNull(vRet), "NULL", CStr(vRet)), sT)
            End If
        Else
            Return Nothing
        End If

        Return vRet
    End Function

End Module
