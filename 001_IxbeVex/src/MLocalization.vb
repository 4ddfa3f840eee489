' Translates field types and filter words between ADODB.DataTypeEnum codes, MS SQL type names,
' other integer type codes, and the English or Russian names shown to users. Codes from
' TranslateFromMsSqlStringFieldType or TransformDaoFieldTypeToAdo feed TranslateFieldTypeInEng
' (English names) or TranslateToMyFieldType (Russian captions). The operator translator's English
' output matches the cases TransformOp accepts. Unrecognised input falls back to a default value,
' and three of the mappers also fire Debug.Assert.
Partial Public Module MLocalization

    ''' <summary>
    ''' Takes an ADODB.DataTypeEnum value as an Integer. adSmallInt and adInteger share "Integer",
    ''' and adTinyInt is reported as "Boolean" just like adBoolean.
    ''' </summary>
    Public Function TranslateFieldTypeInEng(ByVal iFieldType As Integer) As String
        Dim sT As String = ""
        Select Case iFieldType
            Case Global.ADODB.DataTypeEnum.adVarChar, Global.ADODB.DataTypeEnum.adLongVarChar, _
                Global.ADODB.DataTypeEnum.adVarWChar, Global.ADODB.DataTypeEnum.adWChar, Global.ADODB.DataTypeEnum.adLongVarWChar
                sT = "String"
            Case Global.ADODB.DataTypeEnum.adInteger, Global.ADODB.DataTypeEnum.adSmallInt
                sT = "Integer"
            Case Global.ADODB.DataTypeEnum.adBigInt
                sT = "Long"
            Case Global.ADODB.DataTypeEnum.adSingle
                sT = "Single"
            Case Global.ADODB.DataTypeEnum.adDouble
                sT = "Double"
            Case Global.ADODB.DataTypeEnum.adDecimal
                sT = "Decimal"
            Case Global.ADODB.DataTypeEnum.adNumeric
                sT = "Numeric"
            Case Global.ADODB.DataTypeEnum.adCurrency
                sT = "Currency"
            Case Global.ADODB.DataTypeEnum.adBoolean
                sT = "Boolean"
            Case Global.ADODB.DataTypeEnum.adTinyInt
                sT = "Boolean"
            Case Global.ADODB.DataTypeEnum.adDate, Global.ADODB.DataTypeEnum.adDBDate, Global.ADODB.DataTypeEnum.adDBTime, Global.ADODB.DataTypeEnum.adDBTimeStamp
                sT = "DateTime"
            Case Global.ADODB.DataTypeEnum.adBinary, Global.ADODB.DataTypeEnum.adVarBinary, Global.ADODB.DataTypeEnum.adLongVarBinary
                sT = "Binary"
            ' Any unlisted code lands here, including the 0 that the other mappers return for
            ' unknown input. It asserts in debug builds and is then treated as "String", so
            ' release builds carry on silently.
            Case Else
                Debug.Assert(False, "ЧТО ЗА ТИП ПОЛЯ?" & CStr(iFieldType))
                sT = "String"
        End Select
        Return sT
    End Function

#Region "Операции" '------------------------------------------------------------
    'Перевод И, ИЛИ, И НЕ в and, or, and not
    Public Function TranslateConjInEng(ByVal sConj As String) As String
        Dim sT As String = sConj
        sT = Replace(sT, "И НЕ", "AND NOT")
        sT = Replace(sT, "ИЛИ", "OR")
        ' This must run after the two longer replacements. Run first, it would turn "ИЛИ" into
        ' "ANDЛИ" and "И НЕ" into "AND НЕ". Any other "И" in the text is replaced as well.
        sT = Replace(sT, "И", "AND")
        Return sT
    End Function

    'Перевод операнда в английский
    Public Function TranslateOpInEng(ByVal sOp As String) As String
        ' Output such as "Not contains" is what TransformOp upper-cases into " NOT LIKE ". Replace
        ' matches case exactly, so only these capitalised Russian spellings convert.
        Dim sT As String = Trim(sOp)
        sT = Replace(sT, "Не содержит", "Not contains")
        sT = Replace(sT, "Содержит", "Contains")
        sT = Replace(sT, "Не начинается с", "Not starts with")
        sT = Replace(sT, "Начинается с", "Starts with")
        sT = Replace(sT, "Не кончается на", "Not ends with")
        sT = Replace(sT, "Кончается на", "Ends with")
        Return sT
    End Function

    'Перевод из DAO тип поля в ADO
    Public Function TransformDaoFieldTypeToAdo(ByVal iFieldType As Integer) As Integer
        Dim iADOType As Integer
        Select Case iFieldType
            ' In places several inputs share one output: 3 and 4 both give 3, 6 and 21 give 4, and
            ' 8 and 22 give 7. The result therefore cannot be mapped back uniquely.
            Case 10 : iADOType = 200
            Case 3 : iADOType = 3
            Case 4 : iADOType = 3
            Case 16 : iADOType = 20
            Case 9 : iADOType = 128
            Case 1 : iADOType = 11
            Case 2 : iADOType = 16
            Case 18 : iADOType = 129
            Case 5 : iADOType = 6
            Case 8 : iADOType = 7
            Case 20 : iADOType = 14
            Case 7 : iADOType = 5
            Case 21 : iADOType = 4
            Case 15 : iADOType = 72
            Case 11 : iADOType = 205
            Case 12 : iADOType = 201
            Case 19 : iADOType = 131
            Case 6 : iADOType = 4
            Case 22 : iADOType = 7
            Case 23 : iADOType = 135
            Case 17 : iADOType = 204

        End Select
        ' iADOType stays 0 when no Case matches. Comparing an Integer with Nothing compares it
        ' with 0, so only debug builds flag this, and release builds return 0.
        Debug.Assert(iADOType <> Nothing)
        Return iADOType
    End Function

    ''' <summary>
    ''' Gives the Russian caption shown to users. Unlike TranslateFieldTypeInEng, it merges
    ''' adSmallInt, adInteger and adBigInt into one caption, and puts every fractional type,
    ''' currency included, under another.
    ''' </summary>
    Public Function TranslateToMyFieldType(ByVal iFieldType As Integer, Optional ByVal lDefinedSize As Integer = 0) As String
        Dim sType As String = ""
        Select Case iFieldType
            Case Global.ADODB.DataTypeEnum.adVarChar, Global.ADODB.DataTypeEnum.adWChar, Global.ADODB.DataTypeEnum.adVarWChar
                sType = "Текстовый"
            Case Global.ADODB.DataTypeEnum.adInteger, Global.ADODB.DataTypeEnum.adSmallInt, Global.ADODB.DataTypeEnum.adBigInt
                sType = "Числовой"
            Case Global.ADODB.DataTypeEnum.adSingle, Global.ADODB.DataTypeEnum.adDouble, _
                Global.ADODB.DataTypeEnum.adDecimal, Global.ADODB.DataTypeEnum.adNumeric, _
                Global.ADODB.DataTypeEnum.adDecimal, Global.ADODB.DataTypeEnum.adCurrency
                sType = "Числовой дробный"
            Case Global.ADODB.DataTypeEnum.adTinyInt, Global.ADODB.DataTypeEnum.adBoolean
                sType = "Да/Нет"
            Case Global.ADODB.DataTypeEnum.adDate, Global.ADODB.DataTypeEnum.adDBDate, Global.ADODB.DataTypeEnum.adDBTime, Global.ADODB.DataTypeEnum.adDBTimeStamp
                sType = "Дата и время"
            Case Global.ADODB.DataTypeEnum.adBinary, Global.ADODB.DataTypeEnum.adVarBinary, Global.ADODB.DataTypeEnum.adLongVarBinary
                sType = "Картинка"
            Case Else
                Beep()
                Debug.Assert(False, "ЧТО ЗА ТИП ПОЛЯ?" & CStr(iFieldType))
                sType = "Текстовый"
        End Select
        Return sType
    End Function

    ''' <summary>
    ''' Matching is case-insensitive through LCase, but only a bare name matches. "nvarchar(50)" or
    ''' an unlisted name such as "decimal" returns 0.
    ''' </summary>
    Public Function TranslateFromMsSqlStringFieldType(ByVal sMsSqlFieldType As String, Optional ByVal bAdoNet As Boolean = True) As Integer
        Dim iType As Integer
        ' The False branch keeps varchar and nvarchar apart and uses adDate. The default branch
        ' maps both text types to adWChar and datetime to adDBTimeStamp.
        If bAdoNet = False Then
            Select Case LCase(sMsSqlFieldType)
                Case "nvarchar" : iType = Global.ADODB.DataTypeEnum.adVarWChar
                Case "varchar" : iType = Global.ADODB.DataTypeEnum.adVarChar
                Case "datetime" : iType = Global.ADODB.DataTypeEnum.adDate
                Case "int" : iType = Global.ADODB.DataTypeEnum.adInteger
                Case "bit" : iType = Global.ADODB.DataTypeEnum.adBoolean
                Case "float" : iType = Global.ADODB.DataTypeEnum.adDouble
                Case "money" : iType = Global.ADODB.DataTypeEnum.adCurrency
                Case "image" : iType = Global.ADODB.DataTypeEnum.adLongVarBinary
            End Select
        Else
            Select Case LCase(sMsSqlFieldType)
                Case "nvarchar" : iType = Global.ADODB.DataTypeEnum.adWChar
                Case "varchar" : iType = Global.ADODB.DataTypeEnum.adWChar
                Case "datetime" : iType = Global.ADODB.DataTypeEnum.adDBTimeStamp
                Case "int" : iType = Global.ADODB.DataTypeEnum.adInteger
                Case "bit" : iType = Global.ADODB.DataTypeEnum.adBoolean
                Case "float" : iType = Global.ADODB.DataTypeEnum.adDouble
                Case "money" : iType = Global.ADODB.DataTypeEnum.adCurrency
                Case "image" : iType = Global.ADODB.DataTypeEnum.adLongVarBinary
            End Select
        End If

        ' Example: "NVARCHAR" with the default flag gives adWChar. TranslateFieldTypeInEng then
        ' shows it as "String", and TranslateToMyFieldType as "Текстовый".
        Return iType
    End Function

#End Region
End Module
