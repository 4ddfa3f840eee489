Imports System.Math
Imports System.Security.Cryptography
Imports VB = Microsoft.VisualBasic

Public Module MProtect

    ''' <summary>
    ''' Sums the single digits among the first 17 characters: digits below 6 when bLessOrMore is
    ''' True, digits above 6 when False, so a 6 is never counted. For "A123456-BC-789012" the True
    ''' sum is 1+2+3+4+5+0+1+2 = 18 and the False sum is 7+8+9 = 24. A code with no qualifying
    ''' digits gives 0.
    ''' </summary>
    Public Function GetSumOfRegCode(ByVal sRegCode As String, Optional ByVal bLessOrMore As Boolean = True) As Integer
        Dim iCounter As Integer
        Dim sItem As String
        Dim sRegCode_ As String
        Dim bRes As Boolean
        bRes = UCase(My.Computer.Name) Like "DEVPC*"
        If bRes Then
            System.Diagnostics.Debug.Assert(True)
        End If
        sRegCode_ = Left(sRegCode, 17)
        For iCounter = 1 To 17
            ' Mid past the end of a shorter code yields an empty string, which fails the "#" test
            ' and adds nothing.
            sItem = Mid(sRegCode_, iCounter, 1)
            If sItem Like "#" Then
                If bLessOrMore Then
                    If CType(sItem, Integer) < 6 Then GetSumOfRegCode = GetSumOfRegCode + CType(sItem, Integer)
                Else
                    If CType(sItem, Integer) > 6 Then GetSumOfRegCode = GetSumOfRegCode + CType(sItem, Integer)
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' A label is chosen only when characters 6 and 16 are the same digit. Otherwise, and for an
    ''' empty code, the result stays "". For "A123456-BC-789012" those characters are 5 and 1, so
    ''' the result is "".
    ''' </summary>
    Public Function GetLicenseType(ByVal sRegCode As String) As String
        Dim I As Integer
        Dim sSign1 As String
        Dim sSign2 As String
        GetLicenseType = ""
        If sRegCode <> "" Then
            sSign1 = Mid(sRegCode, 6, 1)
            sSign2 = Mid(sRegCode, 16, 1)
            If IsNumeric(sSign1) Then
                If sSign1 = sSign2 Then
                    I = CType(sSign1, Integer)
                    ' Codes starting with Q0 get one fixed label whatever the digit is. Other
                    ' codes map the digits 0, 6, 7, 8 and 9 to labels, and 1 to 5 leave "".
                    If sRegCode Like "Q0*" Then
                        GetLicenseType = Chr(210) & Chr(229) & Chr(245) & Chr(237) & Chr(238) & Chr(235) & Chr(238) & Chr(227) & Chr(232) & Chr(247) & Chr(229) & Chr(241) & Chr(234) & Chr(224) & Chr(255)
                    Else
                        Select Case I
                            Case 0 : GetLicenseType = Chr(193) & Chr(224) & Chr(231) & Chr(238) & Chr(226) & Chr(224) & Chr(255)
                            Case 6 : GetLicenseType = Chr(209) & Chr(242) & Chr(224) & Chr(237) & Chr(228) & Chr(224) & Chr(240) & Chr(242)
                            Case 7 : GetLicenseType = Chr(193) & Chr(232) & Chr(231) & Chr(237) & Chr(229) & Chr(241)
                            Case 8 : GetLicenseType = Chr(207) & Chr(208) & Chr(206)
                            Case 9 : GetLicenseType = Chr(194) & Chr(200) & Chr(207)
                        End Select
                    End If
                End If
            End If
        End If
    End Function

    Public Function CorrectMask(ByVal sRegCode As String) As Boolean
        On Error Resume Next
        Dim bGoodCode As Boolean
        ' Like is applied to the upper-cased code, so letters in either case pass the mask, but
        ' Asc below reads the original characters.
        If UCase(sRegCode) Like "[A-Z]######-[A-Z][A-Z]-######" Then bGoodCode = True
        If Not bGoodCode Then
            ' The undashed 21-character form must also have the character codes of the first
            ' letter and of the letters at positions 8 to 11 add up to 412.
            If UCase(sRegCode) Like "[A-Z]######[A-Z][A-Z][A-Z][A-Z]######????" Then
                bGoodCode = True

                Dim s1, s2, s3, s4, s5 As String
                s1 = Left(sRegCode, 1)
                s2 = Mid(sRegCode, 8, 1)
                s3 = Mid(sRegCode, 9, 1)
                s4 = Mid(sRegCode, 10, 1)
                s5 = Mid(sRegCode, 11, 1)

                bGoodCode = Asc(s1) + Asc(s2) + Asc(s3) + Asc(s4) + Asc(s5) = 412

            End If
        End If
        CorrectMask = bGoodCode
        Exit Function

    End Function

    Public Function GoodCode(ByVal sRegCode As String) As Boolean

        On Error Resume Next

        If Trim(sRegCode) = "" Then Return False

        If Int(3 * Rnd()) = 2 Then
            If Int(5 * Rnd()) = 4 Then
                If Int(8 * Rnd()) = 1 Then
                    System.Diagnostics.Debug.Assert(True)
                End If
            End If
        End If

        If sRegCode = "X513490-XZ-443298" Then Return ""
        ' ? matches any one character and [!D] matches any character except D, so these lines
        ' catch fixed digit sequences whatever letters surround them.
        If sRegCode Like "?643991-??-934859" Then Return ""
        If sRegCode Like "?439481-??-419285" Then Return ""
        If sRegCode Like "?739419-??-335230" Then Return ""
        If sRegCode Like "[!D]996254-??-132120" Then Return ""

        If sRegCode Like "Q0*" Then
            ' Q0 codes stop being accepted once the current local time passes this fixed cutoff.
            If Now > #11/11/2016# Then Return False
        End If

        If Int(9 * Rnd()) = 8 Then
            If Int(4 * Rnd()) = 2 Then
                If Int(6 * Rnd()) = 1 Then
                    System.Diagnostics.Debug.Assert(True)
                End If
            End If
        End If

        Return True

    End Function

End Module
