''' <summary>
''' Checks the lookups between ADO type codes, Russian and English type names, and the Russian query
''' words for conjunctions, operators, group operations and number formats.
''' </summary>
Public Class LocalizationTests

    <Fact>
    Public Sub TypeAndOperatorNames()
        Assert.Equal("Integer", MLocalization.TranslateFieldTypeInEng(ADODB.DataTypeEnum.adInteger))
        Assert.Equal("DateTime", MLocalization.TranslateFieldTypeInEng(ADODB.DataTypeEnum.adDBTimeStamp))
        Assert.Equal("Числовой дробный", MLocalization.TranslateToMyFieldType(ADODB.DataTypeEnum.adCurrency))
        Assert.Equal(ADODB.DataTypeEnum.adWChar, MLocalization.TranslateFromMsSqlStringFieldType("NVARCHAR"))
        ' Lower case is accepted, and the False flag gives adVarChar where NVARCHAR gave adWChar.
        Assert.Equal(ADODB.DataTypeEnum.adVarChar, MLocalization.TranslateFromMsSqlStringFieldType("varchar", False))
        Assert.Equal(3, MLocalization.TransformDaoFieldTypeToAdo(4))
        Assert.Equal("a OR b AND NOT c AND d", MLocalization.TranslateConjInEng("a ИЛИ b И НЕ c И d"))
        Assert.Equal("Not starts with", MLocalization.TranslateOpInEng(" Не начинается с "))
        ' The SQL operator comes back padded with a space on each side, whether given a Russian
        ' phrase or a symbol.
        Assert.Equal(" NOT LIKE ", MLocalization.TransformOp("не содержит"))
        Assert.Equal(" >= ", MLocalization.TransformOp(">="))
        Assert.Equal("Сумма", MLocalization.TranslateGroupOperationInRus("sum"))
        Assert.Equal("C", MLocalization.TranslateFormatInEng("Денежный"))
        Assert.Equal("Currency", MLocalization.TranslateFormatForFormat("C"))
    End Sub

End Class
