''' <summary>
''' One test runs the table, collection and dictionary helpers in a single pass. A DataTable is
''' built from text whose rows are split on vbCr and fields on "|", then read and changed by field
''' name and turned back into the same text. Small inputs check quote-aware splitting, removal of
''' duplicates and AND/OR splitting. A dictionary is written to its full-string form and rebuilt
''' from it.
''' </summary>
Public Class DatasetsTests

    <Fact>
    Public Sub TablesArraysAndDictionaries()
        Dim dt As DataTable = MDatasets.GetDataTableByFullString("1|Anna" & vbCr & "2|Boris", vbCr, "|", "ID Name")
        Assert.Equal(2, dt.Rows.Count)
        Assert.Equal("ID Name", MDatasets.GetFieldsLineByDataTable(dt))
        Assert.Equal("Boris", MDatasets.GetFieldValue(dt, "Name", iRow:=1))
        MDatasets.SetFieldValue(dt, "Name", "Vera", 1)
        ' Only the changed second row differs from the text the table was built from.
        Assert.Equal("1|Anna" & vbCr & "2|Vera", MDatasets.GetFullStringByDataTable(dt))
        Assert.Equal("Anna", MDatasets.FindInDataTable(dt, "ID", "1")("Name"))
        Dim dtNums As New DataTable()
        dtNums.Columns.Add("SettingName") : dtNums.Columns.Add("SettingValue", GetType(Integer))
        dtNums.Rows.Add("PageSize", 25)
        Assert.Equal(25, MDatasets.FindValue(dtNums, "PageSize", "none"))
        Dim col As New Collection() From {New System.Web.UI.WebControls.ListItem("a", "1")}
        Assert.True(MArraysAndCollections.ItemExists(col, "1", "Value"))
        Assert.False(MArraysAndCollections.ItemExists(col, "1", "NoSuchProperty"))
        Assert.True(MDatasets.NumericFieldType("Int32"))
        Assert.False(MDatasets.NumericFieldType("Boolean"))
        ' The comma inside quotes does not split, the quotes stay in the item, and spaces after
        ' the commas are dropped.
        Assert.Equal({"a", "'b,c'", "d"}, MArraysAndCollections.MySplitEx("a, 'b,c', d", ","))
        Assert.Equal("a;b;c", MArraysAndCollections.GetUniqueItems("a;b;a;c"))
        Assert.Equal("a;b", MArraysAndCollections.MyJoin({"a", " ", "b"}, ";"))
        Dim sDividers As String = ""
        ' Each AND/or word starts the next part and is also returned, in its own case, through
        ' sDividers joined by "|".
        Assert.Equal({"a = 1", "AND b = 2", "or c = 3"}, MArraysAndCollections.SplitExpressionByAndOr("a = 1 AND b = 2 or c = 3", sDividers))
        Assert.Equal("AND|or", sDividers)
        Dim dic As New Dictionary(Of String, String)
        MDictionary.SetDicItem(dic, "k1", "v1")
        MDictionary.SetDicItem(dic, "k2", "v2")
        Dim dic2 As Dictionary(Of String, String) = MDictionary.GetDictionaryByFullString(MDictionary.GetFullStringByDictionary(dic))
        Assert.Equal("v2", MDictionary.GetDicItem(dic2, "k2"))
        Assert.Equal("none", MDictionary.GetDicItem(dic2, "k3", "none"))
        Assert.Equal("k2", MDictionary.GetDicItemKeyByValue(dic2, "v2"))
    End Sub

End Class
