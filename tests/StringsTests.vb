Public Class StringsTests

    <Fact>
    Public Sub L1_SubstringsQuotesAndBrackets()
        Assert.Equal("abc", MStrings.BeforeSubstr("abc=def", "="))
        Assert.Equal("def", MStrings.AfterSubstr("abc=def", "="))
        Assert.Equal("[x]", MStrings.Brackets("x"))
        Assert.True("one two".ContainsAny(False, "two"))
    End Sub

End Class
