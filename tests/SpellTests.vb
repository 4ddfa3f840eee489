''' <summary>
''' Checks MSpell's Russian wording of dates, day counts, initials and money amounts, each chosen by
''' an underscore suffix passed to ProcessEndings, and the helpers that find and strip such a suffix
''' from a field name.
''' </summary>
Public Class SpellTests

    ''' <summary>
    ''' Sets both cultures on the current thread only, so each test calls it first; under ru-RU the
    ''' text 15.03.2024 reads as day 15, month 3.
    ''' </summary>
    Private Sub UseRussianCulture()
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("ru-RU")
        System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo("ru-RU")
    End Sub

    <Fact>
    Public Sub AmountsAndDatesInWords()
        UseRussianCulture()
        Assert.Equal("Пятнадцатое марта две тысячи двадцать четвертого года", MSpell.SpellDate(#3/15/2024#))
        Assert.Equal("15 марта 2024 года", MSpell.ProcessEndings("15.03.2024", "_SPELLDATESHORT"))
        Assert.Equal("Двадцать один день", MSpell.ProcessEndings("21", "_SPELLDAYS"))
        Assert.Equal("Иванов И.П.", MSpell.ProcessEndings("Иванов Иван Петрович", "_INITIALS"))
        Assert.Equal("Иванов И.П.", MSpell.ProcessEndings("Иван Петрович Иванов", "_INITIALS2"))
        Assert.Equal("abc", MSpell.ProcessEndings("abcdef", "_LEFT3"))
        ' The decimal part is taken after a comma here and after a point in the next line, so
        ' 1234,50 gives 50 kopecks and 5.12 gives 12.
        Assert.StartsWith("Одна тысяча двести тридцать четыре рубля 50 копеек", MSpell.ProcessEndings("1234,50", "_SPELL"))
        Assert.Equal("Пять рублей 12 копеек", MSpell.ProcessEndings("5.12", "_SPELL"))
        Assert.Equal("00 копеек", MSpell.ProcessEndings("123", "_SPELLMONEYDEC"))
        ' One trillion is beyond the range the speller accepts, so it returns a message instead of
        ' words.
        Assert.StartsWith("Cумма выходит за границы", MSpell.ProcessEndings("1000000000000", "_SPELL"))
        Dim sEnding As String = ""
        ' The suffix found comes back through the ByRef argument without its underscore.
        Assert.True(MSpell.HasStandardEnding("Sum_SPELL", sEnding))
        Assert.Equal("SPELL", sEnding)
        sEnding = ""
        Assert.Equal("Sum", MSpell.RemoveStandardEnding("Sum_SPELL", sEnding))
        Assert.Equal("SPELL", sEnding)
    End Sub

    <Fact>
    Public Sub YearsOfWholeThousandsAndHundreds()
        UseRussianCulture()
        ' Whole thousands and whole hundreds give the year a single ordinal word, unlike 2024
        ' above.
        Assert.Equal("Первое января двухтысячного года", MSpell.SpellDate(#1/1/2000#))
        Assert.Equal("Тридцать первое декабря тысяча девятисотого года", MSpell.SpellDate(#12/31/1900#))
    End Sub

End Class
