' Turns loosely formatted strings into typed values: license codes into Russian display names,
' yes/no text into Booleans, color text into colors or Win32 integers, and twips into pixels. Each
' function stands alone and keeps no shared state. The two color functions both accept Win32
' integers, "rgb(r,g,b)" text and HTML color text. The rgb form is read through RGB and FromWin32,
' so colors match the 0x00BBGGRR order.
Imports Microsoft.VisualBasic.Compatibility

Public Module MConvert


    Public Function TranslateLicenseType(ByVal sLicenseType As String) As String

        Dim sRet As String = ""

        ' Matching ignores case and surrounding spaces. An unknown code trips the assert in debug
        ' builds only and returns the empty string.
        Select Case UCase(Trim(sLicenseType))

            Case "HOME"
                sRet = "БАЗОВАЯ"

            Case "STANDARD"
                sRet = "СТАНДАРТ"

            Case "BUSINESS"
                sRet = "БИЗНЕС"

            Case "PRO"
                sRet = "ПРО"

            Case "VIP"
                sRet = "ВИП"

            Case "TECH"
                sRet = "ТЕХНОЛОГИЧЕСКАЯ"

            Case Else
                Debug.Assert(False, "ЧТО ЗА ТИП ЛИЦЕНЗИИ???")

        End Select

        Return (sRet)

    End Function

    Public Function ConverBooleanValue(ByVal oValue As Object) As Boolean

        Dim bRet As Boolean = False
        Dim oVal As Object
        Dim b As Boolean

        ' LCase turns the value into lowercase text, so one Case list covers True, "YES" and "Да".
        oVal = LCase(oValue)
        Select Case oVal
            Case "true", "yes", "-1", "1", "да"
                bRet = True
            Case "false", "0", "", "нет"
                bRet = False
            ' Any other numeric text counts as true, e.g. "2".
            Case Else
                b = IsNumeric(oValue)
                If b = True Then
                    bRet = True
                End If
        End Select

        Return (bRet)

    End Function

    Public Function ConvertColorToHtml(ByVal sColor As String) As System.Drawing.Color

        Dim oColor As System.Drawing.Color
        Dim b As Boolean
        Dim sArrColor() As String
        Dim iRet As Integer
        Dim iR As Integer
        Dim iG As Integer
        Dim iB As Integer
        Dim s As String

        ' Empty input returns the default, empty Color.
        b = (sColor = "")
        If b = True Then
            Return (oColor)
        End If

        b = IsNumeric(sColor)
        If (b = True) Then
            ' A numeric string is read as a Win32 color, so "255" gives red.
            oColor = System.Drawing.ColorTranslator.FromWin32(CInt(sColor))
            Return (oColor)
        End If

        ' Matches with or without spaces after the commas.
        b = LCase(sColor) Like "rgb(*,*,*)"
        If b = True Then
            s = AfterAndBeforeSubstr(sColor, "(", ")")
            sArrColor = Split(s, ",")
            iR = Val(Trim(sArrColor(0)))
            iG = Val(Trim(sArrColor(1)))
            iB = Val(Trim(sArrColor(2)))
            ' Worked example: "rgb(255, 0, 0)" splits into 255, 0 and 0, and RGB packs them as 255
            ' with red in the low byte.
            iRet = RGB(iR, iG, iB)
            oColor = System.Drawing.ColorTranslator.FromWin32(iRet)
            Return (oColor)
        End If

        ' Anything else goes to FromHtml, which reads "#RRGGBB" and named colors.
        oColor = System.Drawing.ColorTranslator.FromHtml(sColor)
        Return (oColor)

    End Function

    Public Function ConvertColorToInteger(ByVal sColor As String) As Integer

        Dim sArrColor() As String
        Dim iRet As Integer
        Dim iR As Integer
        Dim iG As Integer
        Dim iB As Integer
        Dim s As String
        Dim b As Boolean

        b = (Trim(sColor) = "")
        If (b = True) Then
            Return ("")
        End If

        ' The rgb pattern is tested before the numeric one here, the reverse of
        ' ConvertColorToHtml.
        b = UCase(sColor) Like "RGB(*,*,*)"
        If b = True Then
            s = AfterAndBeforeSubstr(sColor, "(", ")")
            sArrColor = Split(s, ",")
            iR = Val(Trim(sArrColor(0)))
            iG = Val(Trim(sArrColor(1)))
            iB = Val(Trim(sArrColor(2)))
            iRet = RGB(iR, iG, iB)
        Else
            b = IsNumeric(sColor)
            If (b = True) Then
                iRet = CInt(sColor)
            Else
                ' Example: "#FF0000" becomes Color.Red, and ToWin32 turns that into 255.
                iRet = System.Drawing.ColorTranslator.ToWin32(System.Drawing.ColorTranslator.FromHtml(sColor))
            End If
        End If

        Return (iRet)

    End Function

    Public Function ConverTwipsToPixels(ByVal iTwips As Integer) As Integer

        ' If TwipsToPixelsX raises an error, nPixels stays 0 and the fallback below is used.
        On Error Resume Next

        Dim nPixels As Double = 0

        nPixels = VB6.TwipsToPixelsX(iTwips)
        If nPixels = 0 Then
            ' The fallback assumes 15 twips per pixel, so 1440 twips gives 96 pixels.
            nPixels = iTwips / 15
        End If

        Return (CInt(nPixels))

    End Function
    ''' <summary>
    ''' Gives the same result as ConverTwipsToPixels, including the fallback.
    ''' </summary>
    Public Function ConvertTwipsToPixels(ByVal iTwips As Integer) As Integer

        On Error Resume Next

        Dim nPixels As Double = 0

        nPixels = VB6.TwipsToPixelsX(iTwips)
        If nPixels = 0 Then
            nPixels = iTwips / 15
        End If

        Return (CInt(nPixels))

    End Function
End Module
