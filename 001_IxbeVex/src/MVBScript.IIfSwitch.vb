' Parses and evaluates the IIf and Switch forms found in expression strings. ParseIIfFunction
' splits an IIf call into its condition, true part and false part, and ConsiderIIfSwitch evaluates
' that condition to pick one part. ParseSwitchFunction turns a Switch argument list into a
' case-insensitive dictionary of value pairs. Each routine runs under On Error Resume Next, so
' failing steps are skipped rather than raised.
Option Explicit On
Imports VB = Microsoft.VisualBasic


Imports System.Math
Imports System.Security.Cryptography


Imports System.Reflection
Imports System.Data
Imports Microsoft.Win32


#If VBA_MODE Then
Imports System.Windows.Forms
#Else
Imports System.Web
#End If


Partial Public Module MVBScript

    Public Function ParseIIfFunction(ByVal sFullExpLine As String, _
                              ByRef sCompareExp_out As String, _
                              ByRef sTruePart_out As String, _
                              ByRef sFalsePart_out As String, _
                              Optional ByVal bRemoveQuotesFromParts As Boolean = True, _
                              Optional ByVal bInsertNullIfEmptyIntoParts As Boolean = True _
                 ) As String
        ' Errors are skipped and execution goes on. The out parts are cleared first, so a part
        ' whose step fails is empty.
        On Error Resume Next

        sCompareExp_out = "" : sTruePart_out = "" : sFalsePart_out = ""
        Dim sParams As String
        sParams = Trim(sFullExpLine)

        ' Keeps only the text between the first "(" and the trailing ")", so "IIf(a, b, c)"
        ' becomes "a, b, c".
        sParams = MStrings.AfterSubstr(sParams, "(") : sParams = Trim(MStrings.RemoveEndSubstr(sParams, ")"))

        Dim nParamsCount As Integer
        nParamsCount = MStrings.SubstringCount(sParams, ",")
        ' Commas may sit inside quotes or nested calls, so only the top-level commas may split
        ' the parts.
        If nParamsCount > 0 Then
            'try to skip ',' in parenthesis or apostrophes

            Dim sTempParams As String, sTempComa_character As String = "X"
            ' Positions found in the masked copy are used to cut the original sParams, so masking
            ' must keep every character at the same position.
            sTempParams = sParams
            sTempParams = ReplaceContentInDblQuotesWithChars(sTempParams, True, sTempComa_character)
            sTempParams = MStrings.ReplaceContentInQuotesWithChars(sTempParams, True, "'", sTempComa_character)
            sTempParams = ReplaceContentInParenthesesWithChars(sTempParams, True, sTempComa_character)


            'get nParamsCount again
            nParamsCount = MStrings.SubstringCount(sTempParams, ",")

            ' With one top-level comma there is no false part, and it stays empty until the NULL
            ' rule below.
            If nParamsCount = 1 Then
                Dim nFirstComa As Integer
                nFirstComa = InStrRev(sTempParams, ",", , vbBinaryCompare)
                sCompareExp_out = Trim(Left(sParams, nFirstComa - 1))
                sTruePart_out = Trim(Mid(sParams, nFirstComa + 1))
            ElseIf nParamsCount = 2 Then
                Dim nSecondComa As Integer, nFirstComa As Integer
                nSecondComa = InStrRev(sTempParams, ",", , vbBinaryCompare)
                Dim sTempParams_2 As String
                sTempParams_2 = Left(sTempParams, nSecondComa - 1)

                nFirstComa = InStr(sTempParams_2, ",", vbBinaryCompare)
                sCompareExp_out = Trim(Left(sParams, nFirstComa - 1))
                sTruePart_out = Trim(MStrings.MyMid(sParams, nFirstComa + 1, nSecondComa - 1))
                sFalsePart_out = Trim(Mid(sParams, nSecondComa + 1))
            End If

        End If

        If IsInParenthesis(sTruePart_out, "(", ")") Then
        End If
        If IsInParenthesis(sFalsePart_out, "(", ")") Then
        End If


        If bRemoveQuotesFromParts Then
            If IsInQuotesOrInApostrophes(sTruePart_out) Then sTruePart_out = RemoveQuotes(sTruePart_out)
            If IsInQuotesOrInApostrophes(sFalsePart_out) Then sFalsePart_out = RemoveQuotes(sFalsePart_out)
        End If

        ' An empty part becomes the literal text NULL, so the rebuilt call always has three
        ' arguments.
        If bInsertNullIfEmptyIntoParts Then
            If sTruePart_out = "" Then sTruePart_out = "NULL"
            If sFalsePart_out = "" Then sFalsePart_out = "NULL"
        End If

        ParseIIfFunction = "IIf(" & sCompareExp_out & ", " & sTruePart_out & ", " & sFalsePart_out & ")"

GoTo Exit_Function

Exit_Function:
        Exit Function

    End Function

    ''' <summary>
    ''' Splits on every comma, including commas inside quotes or nested calls. Even-indexed items
    ''' become keys and the item after each one becomes its value. Empty input returns Nothing with
    ''' a count of 0.
    ''' </summary>
    Public Function ParseSwitchFunction(ByVal sFullExpLine As String, _
                            Optional ByRef lPairsCount_out As Integer = 0 _
                                        ) As Object
        On Error Resume Next
        lPairsCount_out = 0

        If Trim(sFullExpLine) = "" Then GoTo Exit_Function

        Dim sParams As String, arrParams() As String
        Dim sPrevPart As String = ""
        ParseSwitchFunction = CreateObject("Scripting.Dictionary")
        ' Text comparison makes keys case-insensitive. Under Resume Next, a duplicate key's Add
        ' fails and the first value is kept.
        ParseSwitchFunction.CompareMode = VB.CompareMethod.Text

        sParams = Trim(sFullExpLine)
        sParams = MStrings.AfterSubstr(sParams, "(") : sParams = Trim(MStrings.RemoveEndSubstr(sParams, ")"))
        arrParams = Split(sParams, ",")
        ' Counts a trailing unpaired item as a pair: five items give (5+1)\2 = 3, but only two
        ' entries are added.
        lPairsCount_out = (UBound(arrParams) + 1) \ 2
        For nIdx As Integer = 0 To UBound(arrParams)
            Dim sCurPart As String
            sCurPart = arrParams(nIdx)

            If IsEvenNumber(nIdx) Then 'is even number - here is exemplary value
                sPrevPart = Trim(sCurPart)
            Else
                Dim sNextPart As String
                sNextPart = Trim(sCurPart)
                If IsInParenthesis(sNextPart, "(", ")") Then
                End If

                ParseSwitchFunction.Add(sPrevPart, sNextPart)
            End If
        Next nIdx

GoTo Exit_Function

Exit_Function:
        Exit Function

    End Function

    ''' <summary>
    ''' sParams is ByRef and is overwritten, with the chosen IIf part or with the text after
    ''' bookmark replacement.
    ''' </summary>
    Public Function ConsiderIIfSwitch(ByRef sParams As String, _
                            Optional ByRef dtA As DataTable = Nothing, _
                            Optional ByVal dicVarsTable As Object = Nothing _
                            ) As String
        On Error Resume Next

        Dim sReturnValue As String = ""
        Dim sCompareExp_out As String = ""
        Dim sTruePart_out As String = ""
        Dim sFalsePart_out As String = ""

        Dim bResult As Boolean
        Dim nParamsCount As Integer
        ' Counts every comma in the raw text, so an IIf whose parts contain commas does not have
        ' exactly 2 and is left unevaluated.
        nParamsCount = MStrings.SubstringCount(sParams, ",")

        If MStrings.StartsWith(sParams, "IIF(") And nParamsCount = 2 Then
            ' Replaces bookmarks in angle brackets using dtA, falling back to NULL, before the
            ' condition is parsed.
            If MSql.ContainsBookmarksInAngles(sParams) Then sParams = ReplaceSomethingInAngles(sParams, dtA, "NULL")

            ParseIIfFunction(sParams, sCompareExp_out, sTruePart_out, sFalsePart_out)
            ' The condition is evaluated with CompareLogicalLine. The chosen part has already had
            ' its quotes removed by ParseIIfFunction.
            bResult = CompareLogicalLine(sCompareExp_out)
            If bResult Then
                sParams = sTruePart_out
            Else
                sParams = sFalsePart_out
            End If
            sReturnValue = sParams

        ElseIf MStrings.StartsWith(sParams, "SWITCH(") And nParamsCount >= 1 Then
            If MSql.ContainsBookmarksInAngles(sParams) Then sParams = ReplaceSomethingInAngles(sParams, dtA, "NULL")

            Dim dic_oVarsTable As Object 'Scripting.Dictionary
            dic_oVarsTable = ParseSwitchFunction(sParams)
            If Not dic_oVarsTable Is Nothing Then dic_oVarsTable = Nothing

        End If

GoTo Exit_Function

Exit_Function:
        ' Every path ends here, so the return is "" unless the IIf branch set it.
        ConsiderIIfSwitch = sReturnValue
        Exit Function

    End Function

End Module
