' Stand-in for the ADODB type library (Microsoft ActiveX Data Objects), a COM component that
' can't be had here: only the DataTypeEnum values that MLocalization names, with ADO's numbers.
Namespace ADODB

    Public Enum DataTypeEnum
        adSmallInt = 2
        adInteger = 3
        adSingle = 4
        adDouble = 5
        adCurrency = 6
        adDate = 7
        adBoolean = 11
        adDecimal = 14
        adTinyInt = 16
        adBigInt = 20
        adBinary = 128
        adWChar = 130
        adNumeric = 131
        adDBDate = 133
        adDBTime = 134
        adDBTimeStamp = 135
        adVarChar = 200
        adLongVarChar = 201
        adVarWChar = 202
        adLongVarWChar = 203
        adVarBinary = 204
        adLongVarBinary = 205
    End Enum

End Namespace
