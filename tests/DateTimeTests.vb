''' <summary>
''' One test checks the date helpers: parsing, month and weekday names in Russian and English, and
''' turning #yyyy-mm-dd# text into dotted dates. The ru-RU culture is set first because the dotted
''' day.month.year text is read in it.
''' </summary>
Public Class DateTimeTests

    <Fact>
    Public Sub DatesInTextAndNames()
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("ru-RU")
        Dim dt As Date
        Assert.True(MDateTime.MyIsDate("25.12.2023", dt))
        Assert.Equal(#12/25/2023#, dt)
        Assert.True(MDateTime.MyIsDate("#2023-12-25#", dt))
        Assert.Equal(#12/25/2023#, dt)
        Assert.False(MDateTime.MyIsDate("-5"))
        Assert.Equal(3, MDateTime.GetMonthNumberByName("Март"))
        Assert.Equal(5, MDateTime.GetMonthNumberByName("May"))
        Assert.Equal(5, MDateTime.GetMonthNumberByName("мая"))
        Assert.Equal(-1, MDateTime.GetMonthNumberByName("xyz"))
        Assert.Equal(7, MDateTime.GetWeekDayNumberByName("Воскресенье"))
        Assert.Equal("с 15.03.2024 по 01.04.2024", MDateTime.ChangeDateFormatsInText("с #2024-03-15# по #2024-04-01#"))
        Assert.True(MDateTime.ContainsAnyDateTimeFunction("DateAdd('d', 1, x)"))
        Dim iNumber As Integer, sInterval As String = "", vNow As Object = Nothing
        MDateTime.ParseDateTimeValueBEFORE("За 3 часа", iNumber, sInterval, vNow)
        Assert.Equal(3, iNumber)
        Assert.Equal("h", sInterval)
        ' MM in this pattern gives minutes, not the month, so 3:04:05 prints as 03:04:05.
        Assert.Equal("03:04:05", MMisc.MyFormat(#1/2/2020 3:04:05 AM#, "HH:MM:SS", "DateTime"))
    End Sub

End Class
