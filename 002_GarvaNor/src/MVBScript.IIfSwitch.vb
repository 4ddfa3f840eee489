#Region " Option Statements "
Option Explicit On
Option Infer Off
#End Region

#Region " Imports "
Imports System.Web
Imports System.Data
Imports System.Collections.Generic
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Web.Mail
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Drawing

Imports GarvaNor.MSql
Imports GarvaNor.MConversions
Imports GarvaNor.MFiles
Imports GarvaNor.MCollections
Imports GarvaNor.MObjects
Imports GarvaNor.MsgBoxEx
#End Region

Partial Public Module MVBScript
#Region " Dim "

#End Region


    ''' <summary>
    ''' Splits "IIf(cond, true, false)" into the three ByRef outputs and returns them rebuilt as
    ''' "IIf(cond, true, false)". For example, "IIf(a=1, 'x', 'y')" gives "a=1", "x" and "y", and
    ''' returns "IIf(a=1, x, y)".
    ''' </summary>
    Public Function ParseIIfFunction(sFullExpLine As String, _
                                     ByRef sCompareExp_out As String, ByRef sTruePart_out As String, ByRef sFalsePart_out As String, _
                                     Optional bRemoveQuotesFromParts As Boolean = True, _
                                     Optional bInsertNullIfEmptyIntoParts As Boolean = True) As String
        ' Errors are swallowed, so an output that is never assigned keeps whatever value the
        ' caller passed in.
        On Error Resume Next
#Region " Dim "
        Dim sExp As String, sExp2 As String
        Dim lCommasCount As Integer, lCommasCount_R As Integer, i As Integer, lPosOfSecondComma As Integer, j As Integer, lPosOfFirstComma As Integer
        Dim sFalsePart_1 As String
#End Region

        sExp = Trim(sFullExpLine)
        ' remove IIF string
        sExp = AfterSubstr(sExp, "(", False, 1, False, False, 1, 0)
        ' remove ending parenthesis and leading and ending spaces
        sExp = Trim(RemoveEndSubstr(sExp, ")", False, True))

        lCommasCount = SubstringCount(sExp, ",", False, Nothing)

        ' More than two raw commas means some commas sit inside strings or nested calls. Positions
        ' are found in the masked copy sExp2 but cut from sExp, so masking must keep every
        ' character at its place.
        If lCommasCount > 2 Then


            ' RemoveQuotesFromStringsInsideParenthesis
            ' this needs to be done to convert all strings into "X" to prevent commas inside strings making the SWITCH have more commas.
            ' knowing that the parts of an IIF will never have a SWITCH inside (IIF functions inside IIF, yes, switches no)

            sExp2 = sExp
            'FixQuotes
            sExp2 = ReplaceContentInDblQuotesWithChars(sExp2, True, "X", False)
            sExp2 = ReplaceContentInQuotesWithChars(sExp2, True, "'", "X", False)
            ' Masking parentheses hides commas of nested calls such as Nz(a, 0), leaving only the
            ' top-level ones to count.
            sExp2 = ReplaceContentInParenthesesWithChars(sExp2, True, "X")

            ' recount commas
            lCommasCount_R = SubstringCount(sExp2, ",", False, Nothing)

            ' With one top-level comma, the left side goes to the true part and the right side to
            ' the false part. sCompareExp_out is not set here.
            If lCommasCount_R = 1 Then
                ' true part is being ignored
                lPosOfSecondComma = InStrRev(sExp2, ",")
                sTruePart_out = Trim(Left(sExp, lPosOfSecondComma - 1))
                sFalsePart_out = Trim(Mid(sExp, lPosOfSecondComma + 1))

            ElseIf lCommasCount_R = 2 Then
                ' ok, lCommasCount_R = 2, we know there is a compare exp, a true exp and a false exp	
                lPosOfSecondComma = InStrRev(sExp2, ",")
                '"True Part here, could have another SubFuction such as IIF, SWITCH, or functions (will be identified if it is in parenthesis), or a function (such as Nz(), RTrim(Trim(Nz())") & _
                sFalsePart_1 = Left(sExp2, lPosOfSecondComma - 1)
                ' The condition ends at the first comma of the text left of the second top-level
                ' comma.
                lPosOfFirstComma = InStr(sFalsePart_1, ",")
                sCompareExp_out = Trim(Left(sExp, lPosOfFirstComma - 1))
                sTruePart_out = Trim((MyMid(sExp, lPosOfFirstComma + 1, lPosOfSecondComma - 1, False)))
                sFalsePart_out = Trim(Mid(sExp, lPosOfSecondComma + 1))

            Else
            End If


        ElseIf lCommasCount = 2 Then

            ' ok, lCommasCount = 2, we know there is a compare exp, a true exp and a false exp	
            i = InStrRev(sExp, ",")
            ' j is the last comma before i. In "a=1, 'x', 'y'", i = 9 and j = 4.
            j = InStrRev(Left(sExp, i - 1), ",")
            sCompareExp_out = Trim(Left(sExp, j - 1))
            sTruePart_out = Trim((MyMid(sExp, j + 1, i - 1, False)))
            sFalsePart_out = Trim(Mid(sExp, i + 1))

        ElseIf lCommasCount = 1 Then
            ' true part is being ignored
            j = InStr(sExp, ",")
            ' With one comma, the text after it becomes the true part and the false part is left
            ' untouched.
            sCompareExp_out = Trim(Left(sExp, j - 1))
            sTruePart_out = Trim(Mid(sExp, j + 1))
        Else
            ' do nothing presently
        End If

        If IsInParenthesis(sTruePart_out, "(", ")", False, True) Then
            ' it could be a string with commas:
            ' and
            ' it could be the name of a function - in that case it should be part of the whole command that should be executed by the
            ' calling part
        End If


        If IsInParenthesis(sFalsePart_out, "(", ")", False, True) Then
            ' it could be a string with commas:
            ' and
            ' it could be the name of a function - in that case it should be part of the whole command that should be executed by the
            ' calling part
        End If


        If bRemoveQuotesFromParts Then
            If IsInQuotesOrInApostrophes(sTruePart_out, True) Then
                sTruePart_out = RemoveQuotes(sTruePart_out, False, False)
            End If
            If IsInQuotesOrInApostrophes(sFalsePart_out, True) Then
                sFalsePart_out = RemoveQuotes(sFalsePart_out, False, False)
            End If
        End If


        ' Empty parts become the literal NULL so the rebuilt expression still has three arguments.
        ' This also applies when no branch above assigned a part.
        If bInsertNullIfEmptyIntoParts Then
            If sTruePart_out = "" Then
                sTruePart_out = "NULL"
            End If
            If sFalsePart_out = "" Then
                sFalsePart_out = "NULL"
            End If
        End If


        ParseIIfFunction = "IIf(" & sCompareExp_out & ", " & sTruePart_out & ", " & sFalsePart_out & ")"

    End Function

    ''' <summary>
    ''' Returns a Scripting.Dictionary mapping each condition to its replacement, or Nothing for
    ''' blank input.
    ''' </summary>
    Public Function ParseSwitchFunction(sFullExpLine As String, Optional ByRef lPairsCount_out As Integer = 0)
        On Error Resume Next
        lPairsCount_out = 0
        If Trim(sFullExpLine) = "" Then
            ParseSwitchFunction = Nothing
            Exit Function
        End If
#Region " Dim "
        Dim sExp As String
        Dim vArray() As String, i As Integer, sToken As String
        Dim sTempCondition As String = "", sTempReplace As String = ""
        Dim objDict As Object
#End Region

        objDict = CreateObject("Scripting.Dictionary", "")

        With objDict
            ' Keys compare without case. Adding a duplicate key raises an error that is skipped,
            ' so the first pair is kept.
            .CompareMode = CompareMethod.Text
            sExp = Trim(sFullExpLine)
            ' remove SWITCH string
            sExp = AfterSubstr(sExp, "(", False, 1, False, False, 1, 0)
            ' remove ending parenthesis and leading and ending spaces
            sExp = Trim(RemoveEndSubstr(sExp, ")", False, True))

            ' The split is on every comma, so a comma inside a string or a nested call shifts
            ' every later pair.
            vArray = Split(sExp, ",")
            ' Six items give 3 pairs. Five items give 2.5, which CInt rounds to 2, and the last
            ' condition is never added.
            lPairsCount_out = CInt((UBound(vArray) + 1) / 2)
            ' For this to work, SWITCH needs to have an even number of items (pairs)
            ' this should be fixed in ParentFunction

            'this code will be called from the main loop, with formatted list
            For i = 0 To UBound(vArray)
                sToken = vArray(i)
                ' Even indexes are conditions and odd indexes are replacements, so "a,1,b,2" maps
                ' a to 1 and b to 2.
                If IsEvenNumber(i) Then
                    ' Condition found at the start part of the switch
                    sTempCondition = Trim(sToken)
                Else
                    ' Replacement found at the last part of the switch
                    sTempReplace = Trim(sToken)
                    If IsInParenthesis(sTempReplace, "(", ")", False, True) Then

                    End If
                    ' add condition-replacement pair to dictionary
                    .Add(sTempCondition, sTempReplace)
                End If
            Next
        End With

        Return objDict

    End Function

    Public Function ConsiderIIfSwitch(sParams As String, Optional ByRef dtA As DataTable = Nothing, Optional dicVarsTable As Object = Nothing) As String
        On Error Resume Next

        Dim sVal As String = ""
#Region " Dim "
        Dim bCompVal As Boolean
        Dim lCommasCount As Integer
        Dim dicSwitch As Object
        Dim sCompareExp As String = "", sTruePart As String = "", sFalsePart As String = ""
#End Region
        lCommasCount = SubstringCount(sParams, ",", False, Nothing)

        ' IIf is handled only with exactly two commas in the whole string, so a nested IIf with
        ' more commas is not handled here.
        If StartsWith(sParams, "IIF(", False) And (lCommasCount = 2) Then

            ' Placeholders are filled from dtA before splitting, so the condition is compared on
            ' values rather than names.
            If ContainsBookmarksInAngles(sParams, "<", ">", False, True) Then
                sParams = CStr(ReplaceSomethingInAngles(sParams, dtA, "NULL", "", "1"))
            End If
            ParseIIfFunction(sParams, sCompareExp, sTruePart, sFalsePart, True, True)
            bCompVal = CompareLogicalLine(sCompareExp, Nothing)
            If bCompVal = True Then
                sParams = sTruePart
            Else
                sParams = sFalsePart
            End If
            sVal = sParams

        ElseIf StartsWith(sParams, "SWITCH(", False) And (lCommasCount >= 1) Then

            If ContainsBookmarksInAngles(sParams, "<", ">", False, True) Then
                sParams = CStr(ReplaceSomethingInAngles(sParams, dtA, "NULL", "", "1"))
            End If

            dicSwitch = ParseSwitchFunction(sParams)
            If dicSwitch IsNot Nothing Then
                For Each vKey As Object In dicSwitch.Keys
                    If CompareLogicalLine(CStr(vKey), Nothing) Then
                        sVal = CStr(dicSwitch.Item(vKey))
                        Exit For
                    End If
                Next
                dicSwitch = Nothing
            End If
        End If

        Return sVal

    End Function

End Module
