' Converts the application's text settings into typed values: license codes into display labels,
' flag text into Boolean, color text into Color or Win32 color integers, and twips into pixels.
' Color strings may be a number, an "rgb(r,g,b)" form or anything ColorTranslator.FromHtml
' accepts.
Imports System.Drawing
Imports Microsoft.VisualBasic.Compatibility.VB6

Public Module MConvert

    Public Function TranslateLicenseType(sLicenseType As String) As String

        Dim fReturn As String = ""

        ' Matching ignores case and surrounding spaces. An unknown code returns an empty string,
        ' and the assert only fires in debug builds.
        Select Case UCase(Trim(sLicenseType))
            Case "HOME"
                fReturn = "БАЗОВАЯ"
            Case "STANDARD"
                fReturn = "СТАНДАРТ"
            Case "BUSINESS"
                fReturn = "БИЗНЕС"
            Case "PRO"
                fReturn = "ПРО"
            Case "VIP"
                fReturn = "ВИП"
            Case "TECH"
                fReturn = "ТЕХНОЛОГИЧЕСКАЯ"
            Case Else
                Debug.Assert(False, "ЧТО ЗА ТИП ЛИЦЕНЗИИ???")
        End Select

        Return fReturn

    End Function

    Public Function ConverBooleanValue(ByVal oValue) As Boolean
        ConverBooleanValue = False

        ' Texts that are not listed but are numeric count as True, so "5" gives True. Other
        ' non-numeric text gives False.
        Select Case LCase(oValue)
            Case "true", "yes", "-1", "1", "да"
                ConverBooleanValue = True
            Case "false", "0", "", "нет"
                ConverBooleanValue = False
            Case Else
                If IsNumeric(oValue) Then ConverBooleanValue = True
        End Select
    End Function

    Public Function ConvertColorToHtml(sColor As String) As System.Drawing.Color
        If sColor = "" Then
            ' Returns the default Color structure, which callers can test with IsEmpty.
            ConvertColorToHtml = Nothing
        ElseIf IsNumeric(sColor) Then
            ConvertColorToHtml = ColorTranslator.FromWin32(CInt(sColor))
        ElseIf LCase(sColor) Like "rgb(*,*,*)" Then
            Dim sVal As String = AfterAndBeforeSubstr(sColor, "(", ")", True, False, False, True, 1, "")
            Dim aColor() As String = Split(sVal, ",")

            ' Val turns a non-numeric part into 0. RGB packs the parts as 0x00BBGGRR, which is the
            ' layout FromWin32 reads, so "rgb(255,0,0)" becomes red.
            Dim R As Integer = Val(Trim(aColor(0)))
            Dim G As Integer = Val(Trim(aColor(1)))
            Dim B As Integer = Val(Trim(aColor(2)))
            Dim cInteger As Integer
            cInteger = RGB(R, G, B)
            ConvertColorToHtml = ColorTranslator.FromWin32(cInteger)
        Else
            ConvertColorToHtml = ColorTranslator.FromHtml(sColor)
        End If
    End Function

    Public Function ConvertColorToInteger(sColor As String) As Integer
        If Trim(sColor) = "" Then Return 0
        Dim R As Integer, G As Integer, B As Integer
        Dim cOleColor As Integer

        ' The rgb form is checked before the numeric form here, which is the reverse order of
        ' ConvertColorToHtml. "#FF0000" gives the Win32 value 255.
        If UCase(sColor) Like "RGB(*,*,*)" Then
            Dim sVal As String = AfterAndBeforeSubstr(sColor, "(", ")", True, False, False, True, 1, "")
            Dim aColor() As String = Split(sVal, ",")

            R = Val(Trim(aColor(0)))
            G = Val(Trim(aColor(1)))
            B = Val(Trim(aColor(2)))
            cOleColor = RGB(R, G, B)
        ElseIf IsNumeric(sColor) Then
            cOleColor = CInt(sColor)
        Else
            cOleColor = ColorTranslator.ToWin32(ColorTranslator.FromHtml(sColor))
        End If

        Return cOleColor
    End Function

    Public Function ConverTwipsToPixels(iTwips As Integer) As Integer
        On Error Resume Next
        Dim iReturn As Double = 0
        iReturn = Support.TwipsToPixelsX(iTwips)
        ' If the conversion fails or gives 0, this uses 15 twips per pixel, which holds at 96 DPI.
        ' The Double result is rounded into an Integer on return.
        If iReturn = 0 Then iReturn = iTwips / 15
        Return iReturn
    End Function

    ''' <summary>
    ''' Behaves the same as ConverTwipsToPixels.
    ''' </summary>
    Public Function ConvertTwipsToPixels(iTwips As Integer) As Integer
        On Error Resume Next
        Dim iReturn As Double = 0
        iReturn = Support.TwipsToPixelsX(iTwips)
        If iReturn = 0 Then iReturn = iTwips / 15
        Return iReturn
    End Function

End Module
