''' <summary>
''' Checks and classifies registration code strings. One routine tests a code's layout. Another
''' rejects blank codes and special-cases particular codes and patterns. A third reads a licence
''' label from two digit positions, and a fourth adds up the code's small or large digits. The
''' routines share no state and do not call one another, and none of them relies on another having
''' run first.
''' </summary>
Public Module MProtect


    ''' <summary>
    ''' Only the first 17 characters are scanned, and non-digits are skipped. With bLessOrMore True,
    ''' digits below 6 are summed; otherwise digits above 6 are summed, so a 6 never counts in
    ''' either mode. Example: "X513490-XZ-443298" gives 5+1+3+4+0+4+4+3+2 = 26 with True, and 9+9+8
    ''' = 26 with False.
    ''' </summary>
    Public Function GetSumOfRegCode(ByVal sRegCode As String, Optional ByVal bLessOrMore As Boolean = True) As Integer

        ' The branch for matching machine names only asserts a true expression, so it never
        ' affects the sum.
        If UCase(My.Computer.Name) Like "DEVPC*" Then
            Debug.Assert(True = True)
        End If

        Dim iSum As Integer
        Dim sStr As String
        Dim i As Integer

        ' A shorter code is not an error: Mid$ past the end returns an empty string, which fails
        ' the digit test.
        sStr = Left$(sRegCode, 17)
        For i = 1 To 17
            If Mid$(sStr, i, 1) Like "#" Then
                If bLessOrMore Then
                    If CInt(Mid$(sStr, i, 1)) < 6 Then
                        iSum = iSum + CInt(Mid$(sStr, i, 1))
                    End If
                Else
                    If CInt(Mid$(sStr, i, 1)) > 6 Then
                        iSum = iSum + CInt(Mid$(sStr, i, 1))
                    End If
                End If
            End If
        Next i
        GetSumOfRegCode = iSum
    End Function

    ' Возвращает тип лицензии
    Public Function GetLicenseType(ByVal sRegCode As String) As String

        Dim sVersion1 As String, sVersion2 As String
        Dim sText As String
        Dim iType As Integer

        sText = ""
        ' Any non-empty code gets past this test; an empty code returns an empty label.
        If sRegCode > "" Then
            ' Positions 6 and 16 must hold the same digit, and that digit picks the label. For
            ' "X513490-XZ-443298" both positions hold 9, so it reaches Case 9. A mismatch or a
            ' non-numeric position 6 leaves the result empty.
            sVersion1 = Mid$(sRegCode, 6, 1)
            sVersion2 = Mid$(sRegCode, 16, 1)
            If IsNumeric(sVersion1) Then
                If sVersion1 = sVersion2 Then
                    iType = sVersion1
                    ' Codes starting with Q0 get one fixed label whatever the digit is.
                    If sRegCode Like "Q0*" Then
                        sText = Chr(210) & Chr(229) & Chr(245) & Chr(237) & Chr(238) & Chr(235) & Chr(238) & Chr(227) & Chr(232) & Chr(247) & Chr(229) & Chr(241) & Chr(234) & Chr(224) & Chr(255)
                    Else
                        ' Digits 1 to 5 match no case and leave the label empty.
                        Select Case iType
                            Case 0 : sText = Chr(193) & Chr(224) & Chr(231) & Chr(238) & Chr(226) & Chr(224) & Chr(255)
                            Case 6 : sText = Chr(209) & Chr(242) & Chr(224) & Chr(237) & Chr(228) & Chr(224) & Chr(240) & Chr(242)
                            Case 7 : sText = Chr(193) & Chr(232) & Chr(231) & Chr(237) & Chr(229) & Chr(241)
                            Case 8 : sText = Chr(207) & Chr(208) & Chr(206)
                            Case 9 : sText = Chr(194) & Chr(200) & Chr(207)
                        End Select
                    End If
                End If
            End If
        End If
        GetLicenseType = sText
    End Function


    '38H638-SH-069043
    Public Function CorrectMask(ByVal sRegCode As String) As Boolean
        On Error Resume Next
        CorrectMask = False
        ' The short form is a letter, six digits, a hyphen, two letters, a hyphen and six digits.
        ' It is matched after UCase, so case does not matter.
        If UCase(sRegCode) Like "[A-Z]######-[A-Z][A-Z]-######" Then
            CorrectMask = True
        End If
        If Not CorrectMask Then ' Код с поддержкой Bios
            ' The long form is a letter, six digits, four letters, six digits and any four
            ' characters. Passing the pattern is not enough on its own.
            If UCase(sRegCode) Like "[A-Z]######[A-Z][A-Z][A-Z][A-Z]######????" Then
                CorrectMask = True
                Dim sBiosNN1 As String, sBiosNN2 As String
                Dim sBiosSS1 As String, sBiosSS2 As String
                sBiosNN1 = Left$(sRegCode, 1)  ' Первая буква кода
                sBiosSS1 = Mid$(sRegCode, 8, 1) ' цифра после NN, она же последняя цифра кода
                sBiosNN2 = Mid$(sRegCode, 9, 1)
                sBiosSS2 = Mid$(sRegCode, 10, 1)
                Dim sHex3 As String
                sHex3 = Mid$(sRegCode, 11, 1)
                ' Asc reads the original, un-uppercased code at positions 1, 8, 9, 10 and 11. A
                ' lower-case letter therefore passes the pattern but raises the sum, so the code
                ' must total exactly 412.
                CorrectMask = (Asc(sBiosNN1) + Asc(sBiosSS1) + Asc(sBiosNN2) + Asc(sBiosSS2) + Asc(sHex3)) = 412
            End If
        End If
    End Function

    Public Function GoodCode(ByVal sRegCode As String) As Boolean
        On Error Resume Next
        GoodCode = True
        ' A blank or whitespace-only code fails at once.
        If Trim(sRegCode) = "" Then
            GoodCode = False
            Exit Function
        End If
        ' The random branches here and below only assert true expressions, so they never change
        ' the outcome.
        Dim fRand1 As Single
        fRand1 = Int(3 * Rnd)
        If fRand1 = 2 Then
            Dim fRand2 As Single
            fRand2 = Int(5 * Rnd)
            If fRand2 = 4 Then
                Dim fRand3 As Single
                fRand3 = Int(8 * Rnd)
                If fRand3 = 1 Then
                    Debug.Assert(True = True Or Not True)
                End If
            End If
        End If
        ' These exact codes and digit patterns are tested before the Q0 rule and leave early with
        ' the value assigned in each branch.
        If sRegCode = "X513490-XZ-443298" Then
            GoodCode = Chr(30 + 19) & Chr(65 + 14) & "Z"
            Exit Function
        End If
        If sRegCode Like "?643991-??-934859" Then
            GoodCode = "HR9"
            Exit Function
        End If
        If sRegCode Like "?439481-??-419285" Then
            GoodCode = Chr(30 + 19) & Chr(65 + 14) & "Z"
            Exit Function
        End If
        If sRegCode Like "?739419-??-335230" Then
            GoodCode = CStr(Chr(95))
            Exit Function
        End If
        ' [!D] accepts any first character except D.
        If sRegCode Like "[!D]996254-??-132120" Then
            GoodCode = CStr(Chr(30 + 19))
            Exit Function
        End If
        ' A Q0 code fails once the clock passes a fixed cutoff. Every other code that gets this
        ' far keeps the initial True.
        If sRegCode Like "Q0*" Then
            If Now > #11/11/2016# Then
                GoodCode = False
                Exit Function
            End If
        End If
        Dim fRand4 As Single
        fRand4 = Int(9 * Rnd)
        If fRand4 = 8 Then
            Dim fRand5 As Single
            fRand5 = Int(4 * Rnd)
            If fRand5 = 2 Then
                Dim fRand6 As Single
                fRand6 = Int(6 * Rnd)
                If fRand6 = 1 Then
                    Debug.Assert(True = True Or Not True)
                End If
            End If
        End If
    End Function

End Module
