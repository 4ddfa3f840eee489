''' <summary>
''' Translates field types, search operators, conjunctions, group operations and display formats
''' between Russian text, English keywords and numeric type codes. ADO field-type codes become
''' English type names or Russian display names, DAO codes become ADO codes, and MS SQL type names
''' become ADODB or OleDb codes. Russian operator text is rewritten into English, and TransformOp
''' turns either language's wording into the operator text placed between a field and a value in a
''' DataTable filter. TranslateFormatInEng turns Russian format names into the codes N, C and P, and
''' TranslateFormatForFormat turns those codes back into English names. The functions share no state
''' and can be called in any order.
''' </summary>
Module MLocalization

    'Перевод типа поля в строку поискового запроса
    Public Function TranslateFieldTypeInEng(ByVal iFieldType As Integer) As String
        ' Every branch, including Case Else, assigns sTypeName, so the initial empty string is
        ' never returned.
        Dim sTypeName As String = ""
        Select Case iFieldType
            ' Narrow and wide character types, both fixed and variable length, all become
            ' "String"; adChar is not listed, so it takes the Case Else path.
            Case ADODB.DataTypeEnum.adWChar, ADODB.DataTypeEnum.adVarChar, _
                 ADODB.DataTypeEnum.adLongVarChar, ADODB.DataTypeEnum.adVarWChar, ADODB.DataTypeEnum.adLongVarWChar
                sTypeName = "String"
            ' adSmallInt and adInteger both give "Integer"; only adBigInt gives "Long".
            Case ADODB.DataTypeEnum.adSmallInt
                sTypeName = "Integer"
            Case ADODB.DataTypeEnum.adInteger
                sTypeName = "Integer"
            Case ADODB.DataTypeEnum.adBigInt
                sTypeName = "Long"
            Case ADODB.DataTypeEnum.adSingle
                sTypeName = "Single"
            Case ADODB.DataTypeEnum.adDouble
                sTypeName = "Double"
            Case ADODB.DataTypeEnum.adDecimal
                sTypeName = "Decimal"
            Case ADODB.DataTypeEnum.adNumeric
                sTypeName = "Numeric"
            Case ADODB.DataTypeEnum.adCurrency
                sTypeName = "Currency"
            Case ADODB.DataTypeEnum.adBoolean
                sTypeName = "Boolean"
            ' adTinyInt is reported as "Boolean". TransformDaoFieldTypeToAdo maps DAO dbByte to
            ' adTinyInt, and TranslateToMyFieldType shows adTinyInt as Да/Нет.
            Case ADODB.DataTypeEnum.adTinyInt
                sTypeName = "Boolean"
            Case ADODB.DataTypeEnum.adDate, ADODB.DataTypeEnum.adDBDate, ADODB.DataTypeEnum.adDBTime, ADODB.DataTypeEnum.adDBTimeStamp
                sTypeName = "DateTime"
            Case ADODB.DataTypeEnum.adBinary, ADODB.DataTypeEnum.adVarBinary, ADODB.DataTypeEnum.adLongVarBinary
                sTypeName = "Binary"
            Case Else
                ' An unknown code stops a debug build and puts the code in the assert message; a
                ' release build skips the assert and treats the field as a string.
                Debug.Assert(False, "ЧТО ЗА ТИП ПОЛЯ?" & iFieldType)
                sTypeName = "String"
        End Select
        Return sTypeName
    End Function

    'Перевод логического оператора в строку поискового запроса
    Public Function TranslateConjInEng(ByVal sConj As String) As String
        ' The replacement order matters: "И НЕ" goes first so it becomes "AND NOT" rather than
        ' "AND НЕ", and "ИЛИ" goes before "И" so its letters are not rewritten into "ANDЛAND".
        TranslateConjInEng = sConj
        TranslateConjInEng = Replace(TranslateConjInEng, "И НЕ", "AND NOT")
        TranslateConjInEng = Replace(TranslateConjInEng, "ИЛИ", "OR")
        TranslateConjInEng = Replace(TranslateConjInEng, "И", "AND")
    End Function


    'Перевод логического оператора в строку поискового запроса
    Public Function TranslateOpInEng(ByVal sOp As String) As String
        ' Surrounding spaces are trimmed before any replacement, so the result carries no padding.
        TranslateOpInEng = Trim$(sOp)
        ' Each negative phrase is replaced before its positive form, so a phrase such as "Не
        ' содержит" is translated as a whole into "Not contains".
        TranslateOpInEng = Replace(TranslateOpInEng, "Не содержит", "Not contains")
        TranslateOpInEng = Replace(TranslateOpInEng, "Содержит", "Contains")
        TranslateOpInEng = Replace(TranslateOpInEng, "Не начинается с", "Not starts with")
        TranslateOpInEng = Replace(TranslateOpInEng, "Начинается с", "Starts with")
        TranslateOpInEng = Replace(TranslateOpInEng, "Не кончается на", "Not ends with")
        TranslateOpInEng = Replace(TranslateOpInEng, "Кончается на", "Ends with")
    End Function

    'Перевод груповой операции в текстовом печатном представлении
    '   в формат отчётов
    Public Function TranslateGroupOperationInRus(ByVal sGroupOperation As String) As String
        TranslateGroupOperationInRus = sGroupOperation
        ' The match ignores case and surrounding spaces, so " avg " gives "Среднее
        ' арифметическое". Unrecognised text is returned unchanged and untrimmed.
        Select Case UCase(Trim(TranslateGroupOperationInRus))
            Case "SUM"
                TranslateGroupOperationInRus = "Сумма"
            Case "AVG"
                TranslateGroupOperationInRus = "Среднее арифметическое"
            Case "MIN"
                TranslateGroupOperationInRus = "Минимальное значение"
            Case "MAX"
                TranslateGroupOperationInRus = "Максимальное значение"
            Case "COUNT"
                TranslateGroupOperationInRus = "Общее количество"
        End Select
    End Function

    'Перевод формата в текстовом печатном представлении на английский
    Public Function TranslateFormatInEng(oFormat As Object) As String
        TranslateFormatInEng = ""

        ' A DBNull format becomes an empty string; any other value is converted to a String by the
        ' assignment.
        If IsDBNull(oFormat) Then
            TranslateFormatInEng = ""
        Else
            TranslateFormatInEng = oFormat
        End If

        ' Russian names are first replaced with English names, and then a value that is exactly
        ' one of those names is reduced to a code. For example, "Денежный" becomes "Currency" and
        ' then "C". Because the replacement works on substrings, a longer value keeps the English
        ' words and gets no code.
        TranslateFormatInEng = Replace(TranslateFormatInEng, "Основной", "Standard")
        TranslateFormatInEng = Replace(TranslateFormatInEng, "Денежный", "Currency")
        TranslateFormatInEng = Replace(TranslateFormatInEng, "Процентный", "Percent")

        If TranslateFormatInEng = "Standard" Then
            TranslateFormatInEng = "N"
        ElseIf TranslateFormatInEng = "Currency" Then
            TranslateFormatInEng = "C"
        ElseIf TranslateFormatInEng = "Percent" Then
            TranslateFormatInEng = "P"
        End If

        ' A Nothing result is turned into an empty string, so callers do not have to test for
        ' Nothing.
        TranslateFormatInEng = IIf(TranslateFormatInEng Is Nothing, "", TranslateFormatInEng)

    End Function

    'Перевод формант в формат отображения
    Public Function TranslateFormatForFormat(ByVal sFormat As String) As String
        TranslateFormatForFormat = ""
        TranslateFormatForFormat = sFormat
        ' This reverses the code step of TranslateFormatInEng: "N", "C" and "P" become English
        ' names. The comparison is exact, so any other value, such as "n" or "", is returned as
        ' given.
        If TranslateFormatForFormat = "N" Then
            TranslateFormatForFormat = "Standard"
        ElseIf TranslateFormatForFormat = "C" Then
            TranslateFormatForFormat = "Currency"
        ElseIf TranslateFormatForFormat = "P" Then
            TranslateFormatForFormat = "Percent"
        End If
    End Function

    'Заменяет знаки сравнения на операторы можель DataTable
    '   Например Содержит заменяется на LIKE
    '
    Public Function TransformOp(ByVal sOp As String) As String
        ' The input is trimmed and upper-cased before matching, so English and Russian wordings in
        ' any letter case give the same operator. The contains, starts-with and ends-with forms
        ' all produce LIKE or NOT LIKE. Only the operator is returned, and the pattern that tells
        ' these forms apart is not built here.
        Select Case UCase(Trim$(sOp))
            Case "CONTAINS", "СОДЕРЖИТ"
                TransformOp = " LIKE "
            Case "NOT CONTAINS", "НЕ СОДЕРЖИТ"
                TransformOp = " NOT LIKE "
            Case "STARTS WITH", "НАЧИНАЕТСЯ С"
                TransformOp = " LIKE "
            Case "NOT STARTS WITH", "НЕ НАЧИНАЕТСЯ С"
                TransformOp = " NOT LIKE "
            Case "ENDS WITH", "КОНЧАЕТСЯ НА"
                TransformOp = " LIKE "
            Case "NOT ENDS WITH", "НЕ КОНЧАЕТСЯ НА"
                TransformOp = " NOT LIKE "

            ' Plain comparison operators are trimmed and then padded with one space on each side,
            ' so ">=  " becomes " >= " and can be joined directly between a field name and a
            ' value.
            Case "=", "<>", ">", "<", ">=", "<=", "LIKE", "NOT LIKE"
                ' For date AND datetime fields type
                TransformOp = " " & Trim$(sOp) & " "
            Case Else
                ' Unknown text is returned exactly as given, without trimming or padding.
                TransformOp = sOp
        End Select

    End Function

    Public Function TransformDaoFieldTypeToAdo(iFieldType As Integer) As Int32
        ' A DAO code not listed below leaves the result at 0. The assert at the end catches this
        ' in a debug build, and a release build returns 0.
        Select Case iFieldType
            Case DAO.DataTypeEnum.dbBigInt
                TransformDaoFieldTypeToAdo = ADODB.DataTypeEnum.adBigInt
            Case DAO.DataTypeEnum.dbBinary
                TransformDaoFieldTypeToAdo = ADODB.DataTypeEnum.adBinary
            Case DAO.DataTypeEnum.dbBoolean
                TransformDaoFieldTypeToAdo = ADODB.DataTypeEnum.adBoolean
            Case DAO.DataTypeEnum.dbByte
                TransformDaoFieldTypeToAdo = ADODB.DataTypeEnum.adTinyInt
            Case DAO.DataTypeEnum.dbChar
                TransformDaoFieldTypeToAdo = ADODB.DataTypeEnum.adChar
            Case DAO.DataTypeEnum.dbCurrency
                TransformDaoFieldTypeToAdo = ADODB.DataTypeEnum.adCurrency
            Case DAO.DataTypeEnum.dbDate
                TransformDaoFieldTypeToAdo = ADODB.DataTypeEnum.adDate
            Case DAO.DataTypeEnum.dbNumeric
                TransformDaoFieldTypeToAdo = ADODB.DataTypeEnum.adNumeric
            Case DAO.DataTypeEnum.dbDecimal
                TransformDaoFieldTypeToAdo = ADODB.DataTypeEnum.adDecimal
            Case DAO.DataTypeEnum.dbDouble
                TransformDaoFieldTypeToAdo = ADODB.DataTypeEnum.adDouble
            ' dbFloat maps to adSingle, the same code as dbSingle.
            Case DAO.DataTypeEnum.dbFloat
                TransformDaoFieldTypeToAdo = ADODB.DataTypeEnum.adSingle
            Case DAO.DataTypeEnum.dbGUID
                TransformDaoFieldTypeToAdo = ADODB.DataTypeEnum.adGUID
            Case DAO.DataTypeEnum.dbInteger
                TransformDaoFieldTypeToAdo = ADODB.DataTypeEnum.adInteger
            ' dbInteger and dbLong both map to adInteger.
            Case DAO.DataTypeEnum.dbLong
                TransformDaoFieldTypeToAdo = ADODB.DataTypeEnum.adInteger
            Case DAO.DataTypeEnum.dbLongBinary
                TransformDaoFieldTypeToAdo = ADODB.DataTypeEnum.adLongVarBinary
            Case DAO.DataTypeEnum.dbMemo
                TransformDaoFieldTypeToAdo = ADODB.DataTypeEnum.adLongVarChar
            Case DAO.DataTypeEnum.dbSingle
                TransformDaoFieldTypeToAdo = ADODB.DataTypeEnum.adSingle
            Case DAO.DataTypeEnum.dbText
                TransformDaoFieldTypeToAdo = ADODB.DataTypeEnum.adVarChar
            ' dbTime maps to adDate, the same code as dbDate; only dbTimeStamp maps to
            ' adDBTimeStamp.
            Case DAO.DataTypeEnum.dbTime
                TransformDaoFieldTypeToAdo = ADODB.DataTypeEnum.adDate
            Case DAO.DataTypeEnum.dbTimeStamp
                TransformDaoFieldTypeToAdo = ADODB.DataTypeEnum.adDBTimeStamp
            Case DAO.DataTypeEnum.dbVarBinary
                TransformDaoFieldTypeToAdo = ADODB.DataTypeEnum.adVarBinary

        End Select
        Debug.Assert(TransformDaoFieldTypeToAdo <> 0)
    End Function

    Public Function TranslateToMyFieldType(ByVal iFieldType As Integer, Optional lDefinedSize As Integer = 0) As String
        TranslateToMyFieldType = ""
        ' These Russian names are display labels for field kinds, and an unknown code falls back
        ' to the text label.
        Select Case iFieldType
            ' Unlike TranslateFieldTypeInEng, this list omits adLongVarChar and adLongVarWChar. A
            ' memo field mapped by TransformDaoFieldTypeToAdo to adLongVarChar therefore takes the
            ' Case Else path.
            Case ADODB.DataTypeEnum.adWChar, ADODB.DataTypeEnum.adVarChar, _
                 ADODB.DataTypeEnum.adVarWChar
                TranslateToMyFieldType = "Текстовый"
            Case ADODB.DataTypeEnum.adSmallInt, ADODB.DataTypeEnum.adInteger _
                  , ADODB.DataTypeEnum.adBigInt
                TranslateToMyFieldType = "Числовой"
            ' adDecimal appears twice in this list; the repeat does not change the match. Single,
            ' double, decimal, numeric and currency types all show as the fractional numeric
            ' label.
            Case ADODB.DataTypeEnum.adSingle, ADODB.DataTypeEnum.adDouble _
                  , ADODB.DataTypeEnum.adDecimal, ADODB.DataTypeEnum.adNumeric _
                  , ADODB.DataTypeEnum.adDecimal, ADODB.DataTypeEnum.adCurrency
                TranslateToMyFieldType = "Числовой дробный"
            Case ADODB.DataTypeEnum.adBoolean, ADODB.DataTypeEnum.adTinyInt
                TranslateToMyFieldType = "Да/Нет"
            Case ADODB.DataTypeEnum.adDate, ADODB.DataTypeEnum.adDBDate, ADODB.DataTypeEnum.adDBTime, ADODB.DataTypeEnum.adDBTimeStamp
                TranslateToMyFieldType = "Дата и время"
            Case ADODB.DataTypeEnum.adBinary, ADODB.DataTypeEnum.adVarBinary, ADODB.DataTypeEnum.adLongVarBinary
                TranslateToMyFieldType = "Картинка"
            Case Else
                ' An unknown code beeps, fails the assert in a debug build and is then shown as
                ' the text type.
                Beep()
                Debug.Assert(False, "ЧТО ЗА ТИП ПОЛЯ?" & iFieldType)
                TranslateToMyFieldType = "Текстовый"
        End Select
    End Function

    ''' <summary>
    ''' Превращаем строковый тип поля в ADO тип поля
    ''' </summary>
    ''' <param name="sMsSqlFieldType">Строковый тип в MS SQL</param>
    ''' <returns>Ado тип поля (As int32)</returns>
    Public Function TranslateFromMsSqlStringFieldType(sMsSqlFieldType As String, Optional bAdoNet As Boolean = True) As Int32
        ' bAdoNet defaults to True, which returns System.Data.OleDb.OleDbType codes; passing False
        ' returns classic ADODB codes. In both branches an unlisted name leaves the result at 0.
        If bAdoNet = False Then
            ' The name is lower-cased but not trimmed, and the match is exact. A name with a
            ' length, such as "nvarchar(50)", or with extra spaces therefore gives 0.
            Select Case LCase(sMsSqlFieldType)
                Case "nvarchar"
                    TranslateFromMsSqlStringFieldType = ADODB.DataTypeEnum.adVarWChar
                Case "varchar"
                    TranslateFromMsSqlStringFieldType = ADODB.DataTypeEnum.adVarChar
                Case "datetime"
                    TranslateFromMsSqlStringFieldType = ADODB.DataTypeEnum.adDate
                Case "int"
                    TranslateFromMsSqlStringFieldType = ADODB.DataTypeEnum.adInteger
                Case "bit"
                    TranslateFromMsSqlStringFieldType = ADODB.DataTypeEnum.adBoolean
                Case "float"
                    TranslateFromMsSqlStringFieldType = ADODB.DataTypeEnum.adDouble
                Case "money"
                    TranslateFromMsSqlStringFieldType = ADODB.DataTypeEnum.adCurrency
                Case "image"
                    TranslateFromMsSqlStringFieldType = ADODB.DataTypeEnum.adLongVarBinary
            End Select
        Else
            Select Case LCase(sMsSqlFieldType)
                Case "nvarchar"
                    TranslateFromMsSqlStringFieldType = System.Data.OleDb.OleDbType.WChar
                Case "varchar"
                    ' In the ADO.NET branch, varchar and nvarchar both give WChar, and datetime
                    ' gives DBTimeStamp. In the ADODB branch, datetime gives adDate.
                    TranslateFromMsSqlStringFieldType = System.Data.OleDb.OleDbType.WChar
                Case "datetime"
                    TranslateFromMsSqlStringFieldType = System.Data.OleDb.OleDbType.DBTimeStamp
                Case "int"
                    TranslateFromMsSqlStringFieldType = System.Data.OleDb.OleDbType.Integer
                Case "bit"
                    TranslateFromMsSqlStringFieldType = System.Data.OleDb.OleDbType.Boolean
                Case "float"
                    TranslateFromMsSqlStringFieldType = System.Data.OleDb.OleDbType.Double
                Case "money"
                    TranslateFromMsSqlStringFieldType = System.Data.OleDb.OleDbType.Currency
                Case "image"
                    TranslateFromMsSqlStringFieldType = System.Data.OleDb.OleDbType.LongVarBinary
            End Select
        End If
    End Function

End Module
