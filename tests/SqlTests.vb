''' <summary>
''' Checks MSql's text-level helpers: splitting a statement into clauses, adding TOP and WHERE
''' conditions, parsing fields and operators, and writing dates as SQL literals under a Russian
''' thread culture.
''' </summary>
Public Class SqlTests

    <Fact>
    Public Sub SqlParts()
        Dim sSql As String = "SELECT a, b AS c FROM tblOrders WHERE a = 1 ORDER BY b"
        Assert.Equal("a = 1", MSql.GetWhereClauseBySql(sSql))
        Assert.Equal("tblOrders", MSql.GetFromClauseBySql("SELECT * FROM tblOrders WHERE a = 1"))
        Assert.Equal("a, b AS c", MSql.GetSelectClause(sSql))
        Assert.Equal("SELECT a, b AS c FROM tblOrders WHERE a = 1", MSql.RemoveOrderByClause(sSql))
        ' An existing TOP is replaced, not doubled.
        Assert.Equal("SELECT TOP 5 a FROM t", MSql.AddTopIntoSelect("SELECT TOP 10 a FROM t", 5))
        ' The new condition goes first and is joined to the old one by AND.
        Assert.Equal("SELECT a FROM t WHERE b=2 AND a=1", MSql.AddConditionToWhere("SELECT a FROM t WHERE a=1", "b=2"))
        ' With no WHERE clause, one is inserted before ORDER BY.
        Assert.Equal("SELECT a FROM t WHERE b=2 ORDER BY a", MSql.AddConditionToWhere("SELECT a FROM t ORDER BY a", "b=2"))
        ' An old condition holding OR is wrapped in parentheses so the added AND cannot bind into
        ' it.
        Assert.Equal("SELECT a FROM t WHERE b=2 AND (a=1 OR c=3)", MSql.AddConditionToWhere("SELECT a FROM t WHERE a=1 OR c=3", "b=2"))
        Assert.Equal("SELECT a FROM t WHERE b=2 AND (a=1 OR c=3) ORDER BY a", MSql.AddExpToWhere("SELECT a FROM t WHERE a=1 OR c=3 ORDER BY a", "b=2"))
        Assert.Equal("(a=1 OR b IN (1,2)) AND c=3", MSql.ConcatenateExpressions("a=1 OR b IN (1,2)", "c=3"))
        ' MID becomes SUBSTRING, and each operand of the & is wrapped in CONVERT(VARCHAR, ...).
        Assert.Equal("SELECT SUBSTRING(CONVERT(VARCHAR, AddDate) & CONVERT(VARCHAR, GETDATE()), 5, 2) FROM t", CymeVia.MSqlServer.MidToSubstring("SELECT MID(AddDate & GETDATE(), 5, 2) FROM t"))
        ' Commas inside parentheses do not split fields.
        Assert.Equal({"a", "IIf(x, 1, 2)", "c"}, MSql.GetArrayOfFields("a, IIf(x, 1, 2), c"))
        Assert.Equal("tblOrders", MSql.GetDbTableFromSql("UPDATE tblOrders SET a = 1"))
        Assert.Equal("Bob", MSql.GetFieldValueFromSql("[Name]='Bob', [Age]=3", "[Name]"))
        Assert.Equal("tblOrganizations", MSql.GuessDbTableByForignKeyField("OrganizationID"))
        Dim sOp As String = "", iPos As Integer, sRight As String = ""
        Assert.True(MSql.ContainsCompareOperator("a >= 1", sOp, iPos))
        ' The position is 1-based: in "a >= 1" the > is the third character.
        Assert.Equal(">= 3", sOp & " " & iPos)
        ' The AND inside BETWEEN is not a split point; the next part keeps its leading AND.
        Assert.Equal({"x BETWEEN 1 AND 5", "AND y = 2"}, MArraysAndCollections.SplitExpressionByAndOr("x BETWEEN 1 AND 5 AND y = 2"))
        Assert.Equal("=", MSql.SearchForOperator("Name = <ClientName>", "", sRight))
        Assert.Equal("<ClientName>", sRight)
    End Sub

    <Fact>
    Public Sub DatesForSql()
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("ru-RU")
        ' Under ru-RU the text is read as day.month.year, and the result is wrapped in # as an
        ' Access date literal.
        Assert.Equal("#2024-03-15#", MSql.AbsDateFormat("15.03.2024"))
        Assert.Equal("'2024-03-15'", MSql.AbsDateFormat(#3/15/2024#, "", True, True, True))
    End Sub

End Class
