''' <summary>
''' Checks MWords on whole-word search and replace, English and Russian singular and plural, Russian
''' number agreement and finding a date in text.
''' </summary>
Public Class WordsTests

    <Fact>
    Public Sub WholeWordsPluralsAndDeclension()
        Assert.Equal("SELECT x FROM y", MWords.ReplaceWholeWord("SELECT a FROM y", "a", "x"))
        ' Only the standalone a changes; the a inside band stays.
        Assert.Equal("band b", MWords.ReplaceWholeWord("band a", "a", "b"))
        Assert.True(MWords.ContainsAnyWholeWord("one, two", False, "three", "two"))
        Assert.False(MWords.ContainsAnyWholeWord("network", False, "net"))
        Assert.Equal("Categories", MWords.Plural("Category"))
        Assert.Equal("Client", MWords.Singular("Clients"))
        Assert.Equal("категория", MWords.Singular("категории"))
        ' 1002 ends in 2, so it takes the form used after 2 to 4.
        Assert.Equal("записи", MWords.DeclineRusWordRecord(1002))
        ' 215 ends in 15, a teen, so it takes the form for many.
        Assert.Equal("лет", MWords.DeclineRusWordYears(215))
        Assert.Equal("brownfox", MWords.GetWholeWord("brownfox jumps", "fox"))
        Assert.False(MWords.IsCorrectFieldName("Price%"))
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("ru-RU")
        ' The date is read as day.month.year under ru-RU and returned as a # literal in
        ' year-month-day order.
        Assert.Equal("#2023-12-25#", MWords.FindDate("счёт от 25.12.2023"))
    End Sub

    <Fact>
    Public Sub SingularRusListedWordsIgnoreCase()
        ' Listed words give a capitalised singular whatever the input case.
        Assert.Equal("Продукт", MWords.SingularRus("продукты"))
        Assert.Equal("Заказ", MWords.SingularRus("ЗАКАЗЫ"))
    End Sub

End Class
