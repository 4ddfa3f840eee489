''' <summary>
''' Blank, misshaped or wrongly lettered licence codes are refused, and an empty code has no licence
''' type.
''' </summary>
Public Class ProtectTests

    <Fact>
    Public Sub WrongAndMalformedCodesAreRefused()
        Assert.False(MProtect.GoodCode("   "))
        Assert.False(MProtect.GoodCode("Q0123456-AB-123456"))
        Assert.False(MProtect.CorrectMask("A123456-B1-123456"))
        Assert.False(MProtect.CorrectMask("A123456ABCD123456WXYZ"))
        Assert.Equal("", MProtect.GetLicenseType(""))
    End Sub

End Class
