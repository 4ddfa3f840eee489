' Stand-in for the Support class of the VB6 compatibility library
' (Microsoft.VisualBasic.Compatibility), which is not on this machine: only TwipsToPixelsX, which
' MConvert calls. A twip is 1/1440 inch; pixels are counted at the screen's usual 96 per inch.
Public NotInheritable Class Support

    Public Shared Function TwipsToPixelsX(ByVal X As Double) As Double
        Return X * 96 / 1440
    End Function

End Class
