''' <summary>
''' Checks number parsing and formatting under ru-RU, where a comma is the decimal separator, plus
''' colour, twip and yes/no conversions.
''' </summary>
Public Class NumbersTests

    <Fact>
    Public Sub NumbersAndConversions()
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("ru-RU")
        System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo("ru-RU")
        ' The space separator is dropped and a dot still reads as decimal under ru-RU.
        Assert.Equal(1234.5, MNumbers.MyCDbl("1 234.5"))
        Assert.Equal(0.0, MNumbers.MyCDbl(""))
        Assert.True(MNumbers.MyIsNumeric("1 000"))
        Assert.False(MNumbers.MyIsNumeric("+5"))
        ' Spaces, the currency suffix and the trailing zero go, and the comma becomes a dot.
        Assert.Equal("1234.5", MNumbers.RemoveNumberFormat("1 234,50 р."))
        Assert.Equal("1.5 и 2.25", MNumbers.ReplaceCommaToDotInNumbers("1,5 и 2,25"))
        Assert.Equal(35.0, MNumbers.SumOfNumbersInString("10 (20) 5"))
        Assert.Equal(3, MNumbers.GetMinAndNotZero("0", "5", "3"))
        Assert.True(MConvert.ConverBooleanValue("да"))
        Assert.Equal("СТАНДАРТ", MConvert.TranslateLicenseType(" standard "))
        Assert.Equal(255, MConvert.ConvertColorToInteger("rgb(255, 0, 0)"))
        Assert.Equal(System.Drawing.Color.Red.ToArgb(), MConvert.ConvertColorToHtml("rgb(255, 0, 0)").ToArgb())
        ' 300 twips / 15 per pixel = 20.
        Assert.Equal(20, MConvert.ConvertTwipsToPixels(300))
        ' An operand that reads as an expression but holds no comparison keeps its text.
        Assert.True(MNumbers.CompareTwoValues("10 - 20", "10 - 20", "="))
    End Sub

End Class
