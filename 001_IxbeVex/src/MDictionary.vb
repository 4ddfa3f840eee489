' Helpers that read, write, build and flatten string-keyed dictionaries. Every routine runs under
' On Error Resume Next, so a failure leaves the result at its default value instead of raising.
' GetDicItem and SetDicItem are the null-tolerant get and set pair. GetDictionaryByFullString uses
' SetDicItem to rebuild a dictionary from delimited text like the text GetFullStringByDictionary
' produces. Other routines fill dictionaries from DataTable rows or from the field and value lists
' of an INSERT INTO statement. The routines that take Object are late-bound, so they also accept
' the Scripting.Dictionary that ParseInsertIntoAndGetDictionary returns.
Imports System.Collections.Generic
Imports Microsoft.VisualBasic

Public Module MDictionary

    ''' <summary>
    ''' Reads Count late-bound; a Nothing argument, or an object without Count, leaves the Integer
    ''' result at 0.
    ''' </summary>
    Public Function DicItemsCount(ByVal oDictionary As Object) As Integer
        On Error Resume Next
        If Not (oDictionary Is Nothing) Then
            DicItemsCount = oDictionary.Count
        End If
    End Function

    ''' <summary>
    ''' ContainsKey is called late-bound; an object that lacks it makes the call fail, the error is
    ''' swallowed and the result stays False.
    ''' </summary>
    Public Function DicItemExists(ByVal oDictionary As Object, ByVal sKey As String) As Boolean
        On Error Resume Next
        If Not (oDictionary Is Nothing) Then
            DicItemExists = oDictionary.ContainsKey(sKey)
        End If
    End Function

    ''' <summary>
    ''' Returns sDefault for a Nothing dictionary, a missing key or a stored empty string, so an
    ''' empty value cannot be told apart from an absent one; for example {"A": ""} with key "A" and
    ''' default "x" gives "x".
    ''' </summary>
    Public Function GetDicItem(ByRef dicA As Dictionary(Of String, String), _
               ByVal sKey As String, Optional ByVal sDefault As String = "") As String
        On Error Resume Next
        If dicA Is Nothing Then
            GetDicItem = sDefault
            Exit Function
        End If
        GetDicItem = ""
        If dicA.ContainsKey(sKey) Then
            GetDicItem = dicA.Item(sKey)
        End If
        ' This is the step that turns a stored empty string into the default, after the lookup has
        ' already run.
        If GetDicItem = "" Then
            GetDicItem = sDefault
        End If
    End Function

    ''' <summary>
    ''' Updates the value when the key exists and adds it otherwise, so a key repeated across calls
    ''' keeps only the last value; a Nothing dictionary is left alone and no new one is created.
    ''' </summary>
    Public Sub SetDicItem(ByRef dicA As Dictionary(Of String, String), _
            ByVal sKey As String, ByVal sValue As String)
        On Error Resume Next
        If dicA Is Nothing Then
            Exit Sub
        End If
        If dicA.ContainsKey(sKey) Then
            dicA.Item(sKey) = sValue
            Exit Sub
        End If
        dicA.Add(sKey, sValue)
    End Sub

    ''' <summary>
    ''' Rows follow the dictionary's enumeration order, each written as key, sColDelim, value;
    ''' {"a":"1","b":"2"} gives "a|1", a carriage return, then "b|2". Neither delimiter is escaped
    ''' inside keys or values.
    ''' </summary>
    Public Function GetFullStringByDictionary(ByRef oDictionary As Dictionary(Of String, String), Optional ByVal sRowDelim As String = vbCr, Optional ByVal sColDelim As String = "|") As String
        On Error Resume Next
        Dim x As KeyValuePair(Of String, String)
        GetFullStringByDictionary = ""
        For Each x In oDictionary
            ' The > "" test puts sRowDelim only before the second and later rows, so the text has
            ' no leading or trailing delimiter.
            GetFullStringByDictionary = IIf(GetFullStringByDictionary > "", GetFullStringByDictionary & sRowDelim, "") & x.Key & sColDelim & x.Value
        Next
    End Function

    ''' <summary>
    ''' The sRowDelim argument passed in is always replaced: by "~" when the text contains one,
    ''' otherwise by the delimiter MStrings.GetDelim picks from the text.
    ''' </summary>
    Public Function GetDictionaryByFullString(ByVal sFullString As String, Optional ByVal sColumnDelim As String = "|", Optional ByVal sRowDelim As String = vbCr) As Dictionary(Of String, String)
        On Error Resume Next
        Dim vaRows() As String
        Dim I As Integer
        Dim sColumnln As String
        Dim sKey As String
        Dim sValue As String
        Dim sEmptyVal As String
        GetDictionaryByFullString = New Dictionary(Of String, String)
        ' The Like pattern "*~*" matches a tilde anywhere in the string.
        If sFullString Like "*~*" Then
            sRowDelim = "~"
        Else
            sRowDelim = MStrings.GetDelim(sFullString, "~")
        End If
        vaRows = Split(sFullString, sRowDelim)
        For I = 0 To UBound(vaRows)
            sKey = vaRows(I)
            ' Each row is cut at sColumnDelim: the part before it becomes the key and the part after it the
            ' value. SetDicItem keeps the last value when a key repeats.
            sKey = MStrings.BeforeSubstr(sKey, sColumnDelim, True, 1, True, True, False, 0)
            sValue = vaRows(I)
            sValue = MStrings.AfterSubstr(sValue, sColumnDelim, True, 1, False, False, 1, 0)
            Call SetDicItem(GetDictionaryByFullString, sKey, sValue)
        Next
    End Function

    ''' <summary>
    ''' Column 0 supplies the key and column 1 the value, both through ToString, so DBNull becomes
    ''' "". A repeated key makes Add raise; the error is swallowed and the first row's value is
    ''' kept, unlike SetDicItem, which keeps the last.
    ''' </summary>
    Public Function GetDictionaryByDataTable(ByRef dtTable As DataTable) As Dictionary(Of String, String)
        Dim I As Integer
        On Error Resume Next
        GetDictionaryByDataTable = New Dictionary(Of String, String)
        For I = 0 To dtTable.Rows.Count - 1
            GetDictionaryByDataTable.Add(dtTable.Rows(I)(0).ToString, dtTable.Rows(I)(1).ToString)
        Next
    End Function

    ''' <summary>
    ''' Returns Nothing, not an empty dictionary, when the table is Nothing or has no rows, so
    ''' callers must test for Nothing. Otherwise each column except byte-array columns adds one
    ''' entry named after the column.
    ''' </summary>
    Public Function GetDictionaryOfRecord(ByRef dtTable As DataTable) As Dictionary(Of String, String)
        Dim I As Integer
        Dim sFieldName As String
        Dim sFieldType As String
        Dim sFieldVal As String
        On Error Resume Next
        If dtTable Is Nothing OrElse dtTable.Rows.Count = 0 Then
            Return Nothing
        End If
        GetDictionaryOfRecord = New Dictionary(Of String, String)
        For I = 0 To dtTable.Columns.Count - 1
            sFieldVal = ""
            sFieldVal = ""
            sFieldName = dtTable.Columns(I).ColumnName
            sFieldType = dtTable.Columns(I).DataType.Name
            ' The check uses the .NET type name, so only Byte() columns are skipped.
            If sFieldType <> "Byte[]" Then
                sFieldVal = MDatasets.GetFieldValue(dtTable, sFieldName, -1, "", "", False, Nothing, False, False, "", False, "", False, -1)
                GetDictionaryOfRecord.Add(sFieldName, sFieldVal)
            End If
        Next
    End Function

    ''' <summary>
    ''' Expects text of the form "INSERT INTO table (f1, f2) VALUES (v1, v2)". Blank input exits
    ''' before the dictionary is created, so the result is Nothing and sInsertTable_out is "".
    ''' </summary>
    Public Function GetFieldsAndValuesDictionaryBySql(ByVal sInsertIntoSql As String, _
        Optional ByRef sInsertTable_out As String = "") As Dictionary(Of String, String)
        On Error Resume Next
        Dim vaFields() As String
        Dim vaValues() As String
        Dim I As Integer
        Dim iParamPos As Integer
        Dim sFieldName As String
        Dim sFieldsList As String
        Dim sFieldValue As String
        Dim sValuesList As String
        Dim sPhrase As String

        sInsertTable_out = ""
        If Trim(sInsertIntoSql) = "" Then
            Exit Function
        End If
        GetFieldsAndValuesDictionaryBySql = New Dictionary(Of String, String)
        sPhrase = sInsertIntoSql
        ' ======= DbTableName
        sPhrase = Trim(Mid(sPhrase, 13))
        sInsertTable_out = MStrings.BeforeSpace(sPhrase)
        sPhrase = Trim(MStrings.RemoveStartSubstr(sPhrase, sInsertTable_out, False, False))
        ' ======= NamedParameters
        iParamPos = InStr(1, sPhrase, ") VALUES (", vbTextCompare)
        If iParamPos > 0 Then
            sFieldsList = Left(sPhrase, iParamPos)
            sFieldsList = MStrings.RemoveParentheses(sFieldsList, "(", ")")
            sValuesList = Mid(sPhrase, iParamPos + 9)
            sValuesList = MStrings.RemoveParentheses(sValuesList, "(", ")")
            Debug.Assert(MStrings.SubstringCount(sFieldsList, ",", False, Nothing) = MStrings.SubstringCount(sValuesList, ",", False, Nothing))
            ' Both lists are split on every comma, with no handling of quotes. A repeated field
            ' name makes Add raise; the error is swallowed and the first value is kept.
            vaFields = Split(sFieldsList, ",")
            vaValues = Split(sValuesList, ",")
            For I = 0 To UBound(vaFields)
                sFieldName = ""
                sFieldValue = ""
                sFieldName = Trim(vaFields(I))
                sFieldValue = Trim(vaValues(I))
                GetFieldsAndValuesDictionaryBySql.Add(sFieldName, sFieldValue)
            Next
        Else
            Debug.Assert(Not (sPhrase Like "INSERT INTO * SELECT * FROM *"))
        End If

        ' Square brackets are stripped from the table name only after parsing, so "[Orders]" is
        ' returned as "Orders".
        sInsertTable_out = MStrings.RemoveBrackets(sInsertTable_out, "[", "]")
    End Function

    Public Function GetDicItemKeyByValue(ByRef dicDictionary As Dictionary(Of String, String), ByVal sValue As String) As String
        ' Также см GetKeyValue()
        ' OBSOLETE: сбивается при переприсвоении Dictionary!!!
        On Error Resume Next
        Dim sKeyTest As String
        Dim sValueAtKey As String
        Dim I As Integer
        GetDicItemKeyByValue = ""
        If dicDictionary Is Nothing Then Exit Function
        Dim vaKeys As Object
        ' Keys are copied into a list, which is then indexed by position. The first key whose
        ' value equals sValue is returned, and "" is returned when there is no match.
        vaKeys = New List(Of String)(dicDictionary.Keys)
        For I = 0 To dicDictionary.Count - 1
            sKeyTest = vaKeys(I)
            sValueAtKey = dicDictionary(sKeyTest)
            If sValueAtKey = sValue Then
                GetDicItemKeyByValue = sKeyTest
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' The DataTable is searched only when dicA is Nothing. A key missing from a non-Nothing
    ''' dictionary returns "" with bFound_out False, and the table is not consulted.
    ''' </summary>
    Public Function GetDicOrDataTableItem(ByRef dicA As Dictionary(Of String, String), ByRef dtSettings As DataTable, _
        ByVal sKey As String, _
        Optional ByRef bFound_out As Boolean = False) As String
        ' Принцип: Приоритет отдается быстрому Dictionary - скорость работы + мультипоточность
        On Error Resume Next
        bFound_out = False
        GetDicOrDataTableItem = ""
        If Not (dicA Is Nothing) Then
            If dicA.ContainsKey(sKey) Then
                GetDicOrDataTableItem = dicA.Item(sKey)
                bFound_out = True
            End If
        ElseIf Not (dtSettings Is Nothing) Then
            GetDicOrDataTableItem = MDatasets.FindValue(dtSettings, sKey, "", "0", "SettingValue", Nothing, bFound_out)
        End If
    End Function

    Public Function EnumAllDicKeys(ByVal oDictionary As Object, Optional ByVal sDelim As String = " ") As String
        ' Return = "Ключ1, Ключ2, Ключ3"
        On Error Resume Next
        Dim I As Integer
        Dim sDicKey As String
        EnumAllDicKeys = ""
        If oDictionary Is Nothing Then Exit Function
        Dim vaKeys As Object
        ' Keys is read late-bound and indexed by position. With the default delimiter, keys A and
        ' B give "A B"; with ", " they give "A, B".
        vaKeys = oDictionary.Keys
        For I = 0 To oDictionary.Count - 1
            sDicKey = ""
            sDicKey = vaKeys(I)
            Debug.Assert(Not (IsNumeric(sDicKey)))
            EnumAllDicKeys = IIf(EnumAllDicKeys > "", EnumAllDicKeys & sDelim, "") & sDicKey
        Next
    End Function

    ''' <summary>
    ''' Parses the same INSERT INTO shape as GetFieldsAndValuesDictionaryBySql. The result here is a
    ''' Scripting.Dictionary whose CompareMode Text makes key lookups case-insensitive, and the
    ''' values are split by MySplitEx instead of a plain Split. Blank input returns Nothing.
    ''' </summary>
    Public Function ParseInsertIntoAndGetDictionary(ByVal sInsertIntoSql As String, _
        Optional ByRef sDbTable_out As String = "") As Object
        On Error Resume Next
        Dim vaFields() As String
        Dim vaValues() As String
        Dim I As Integer
        Dim iFieldsCount As Integer
        Dim iParamPos As Integer
        Dim iValuesCount As Integer
        Dim sFieldName As String
        Dim sFieldsList As String
        Dim sPhrase As String
        Dim sFieldValue As String
        Dim sValuesList As String
        Dim oDicResult As Object

        sDbTable_out = ""
        If Trim(sInsertIntoSql) = "" Then
            Exit Function
        End If
        oDicResult = CreateObject("Scripting.Dictionary")
        oDicResult.CompareMode = CompareMethod.Text
        sPhrase = sInsertIntoSql
        ' ======= DbTableName
        sPhrase = Trim(Mid(sPhrase, 13))
        sDbTable_out = MStrings.BeforeSpace(sPhrase)
        sPhrase = Trim(MStrings.RemoveStartSubstr(sPhrase, sDbTable_out, False, False))
        ' ======= NamedParameters
        iParamPos = InStr(1, sPhrase, ") VALUES (", vbTextCompare)
        If iParamPos > 0 Then
            sFieldsList = Left(sPhrase, iParamPos)
            sFieldsList = MStrings.RemoveOuterParentheses(sFieldsList, "(", ")")
            vaFields = Split(sFieldsList, ",")
            iFieldsCount = UBound(vaFields) + 1
            sValuesList = Mid(sPhrase, iParamPos + 9)
            ' Only the opening "(" is stripped here. When the statement ends in a closing
            ' parenthesis followed by a double quote, the parenthesis is dropped and the quote is
            ' kept.
            If MStrings.StartsWith(sValuesList, "(", False) Then
                sValuesList = Mid(sValuesList, 2)
            End If
            If MStrings.EndsWith(sValuesList, ")""", False) Then
                sValuesList = MStrings.ReplaceEndSubstr(sValuesList, True, ")""", """")
            ElseIf MStrings.EndsWith(sValuesList, ")", False) Then
                sValuesList = MStrings.RemoveEndSubstr(sValuesList, ")", False, True)
            End If
            ' MySplitEx is given ' along with the comma. If the first split does not give one
            ' value per field, the split is repeated with the fourth argument False.
            vaValues = MArraysAndCollections.MySplitEx(sValuesList, ",", True, True, "'", "")
            iValuesCount = UBound(vaValues) + 1
            If iFieldsCount <> iValuesCount Then
                vaValues = MArraysAndCollections.MySplitEx(sValuesList, ",", True, False, "'", "")
                iValuesCount = UBound(vaValues) + 1
            End If
            Debug.Assert(iFieldsCount = iValuesCount)
            ' Pairs are added only when the field and value counts match; otherwise an empty
            ' dictionary is returned, with the table name still set.
            If UBound(vaFields) = UBound(vaValues) Then
                For I = 0 To UBound(vaFields)
                    sFieldName = ""
                    sFieldValue = ""
                    sFieldName = Trim(vaFields(I))
                    sFieldValue = Trim(vaValues(I))
                    oDicResult.Add(sFieldName, sFieldValue)
                Next
            End If
        Else
            Debug.Assert(Not (sPhrase Like "INSERT INTO * SELECT * FROM *"))
        End If

        sDbTable_out = MStrings.RemoveBrackets(sDbTable_out, "[", "]")
        ParseInsertIntoAndGetDictionary = oDicResult
    End Function

    Public Function EnumAllDicItems(ByRef oDictionary As Object, Optional ByVal sDelim As String = ", ", _
        Optional ByVal bWithKey As Boolean = False) As String
        On Error Resume Next
        Dim I As Integer
        Dim sDicKey As String
        Dim sDicItem As String
        EnumAllDicItems = ""
        If oDictionary Is Nothing Then Exit Function
        Dim vaKeys As Object
        vaKeys = oDictionary.Keys
        For I = 0 To oDictionary.Count - 1
            sDicKey = ""
            sDicItem = ""
            sDicKey = vaKeys(I)
            Debug.Assert(Not (IsNumeric(sDicKey)))
            sDicItem = oDictionary(sDicKey)
            ' With bWithKey, each entry is written as key|value, so {"a":"1","b":"2"} with the
            ' default delimiter gives "a|1, b|2". Without it, only the values are joined.
            If bWithKey Then
                EnumAllDicItems = IIf(EnumAllDicItems > "", EnumAllDicItems & sDelim, "") & sDicKey & "|" & sDicItem
            Else
                EnumAllDicItems = IIf(EnumAllDicItems > "", EnumAllDicItems & sDelim, "") & sDicItem
            End If
        Next
    End Function

End Module
