' Splits VBScript-style expression text into its parts: it detects whether an expression starts
' with a known function, breaks an IIf call into condition, true part and false part, and breaks a
' Switch call into condition/value pairs held in a dictionary. Both parsers strip the text up to
' the first "(" and a trailing ")", then mask quoted and parenthesised content so that commas
' inside them are not treated as separators. Positions and lengths found in the masked copy are
' then used to cut the unmasked text, so the masking must keep the text the same length. Every
' routine runs under On Error Resume Next, so a failing step is skipped silently rather than
' raised.
Imports IxbeVex.MStrings
Imports IxbeVex.MNumbers
Imports IxbeVex.MVBScript
Imports IxbeVex.MSql

Public Module MVBScript1
    <Extension()>
    Public Function StartsWithKnownFunction(ByVal sText As String, _
                                         Optional ByRef sFunctionType_out As String = "", _
                                         Optional ByRef sFunctionName_out As String = "", _
                                         Optional ByRef sLeftParenthesisOrSpace_out As String = "") As Boolean
    '-----------------------------------------------------------------------
    ' Detects if the sText (XProc or XDef expression) starts with
    ' a function (predefined or user function).
    '-----------------------------------------------------------------------
        On Error Resume Next

        ' The outputs are cleared first, so a caller sees empty strings whenever no function is
        ' found or a later step fails.
        sFunctionType_out = ""
        sFunctionName_out = ""
        sLeftParenthesisOrSpace_out = ""


        Dim sTrimmedText As String
        Dim bLookForSpaces As Boolean
        Dim sPotentialFunctionNameToBeChecked As String
        Dim bIsFunction As Boolean

        sTrimmedText = Trim(sText)
        bLookForSpaces = True

        ' With bLookForSpaces set, the candidate name ends at either "(" or a space, so both
        ' "Len(x)" and "Len x" give "Len".
        sPotentialFunctionNameToBeChecked = Trim(BeforeNearestSubstr(sTrimmedText, bLookForSpaces, "(", " "))
        ' IsKnownFunction also fills sFunctionType_out, which is checked next.
        bIsFunction = IsKnownFunction(sPotentialFunctionNameToBeChecked, sFunctionType_out)

        If bIsFunction Then
            ' A name classed as "ReservedWord" is still reported through sFunctionType_out, but
            ' the result is False and no name or separator is returned.
            If sFunctionType_out = "ReservedWord" Then
                bIsFunction = False
            Else
                sFunctionName_out = sPotentialFunctionNameToBeChecked
                ' The candidate was cut from the start of the trimmed text, so the character right
                ' after it is the separator; for "Len(x)" the name has length 3 and position 4
                ' gives "(".
                sLeftParenthesisOrSpace_out = Mid(Trim(sText), Len(sPotentialFunctionNameToBeChecked) + 1, 1)
            End If
        End If

        StartsWithKnownFunction = bIsFunction

    End Function
    
    Public Sub ParseIIfFunction(ByVal sFullExpLine As String, _
                          ByRef sExpression_out As String, _
                          ByRef sTruePart_out As String, _
                          ByRef sFalsePart_out As String, _
                          Optional bRemoveQuotesFromParts As Boolean = True)
        On Error Resume Next
        ' Accepted formats:
        '        IIf(Expression, TruePart, FalsePart)  -'special cases for nested functions- 
        '    or IIf(Expression, TruePart, FalsePart
        '    or IIf(Expression, TruePart
        '    or IIf(Expression,                         >the functions remove the unbalanced substr)
        '    or IIf(Expression                         >the functions remove the unbalanced substr)
        '    or IIf(
        
        Dim iTotalCommas As Integer
        Dim iLastCommaPos As Integer
        Dim iSecondLastCommaPos As Integer
        
        Dim sTrimedLine As String
        Dim sModifiedLine As String
        
        Dim iPos As Integer
        
        sExpression_out = ""
        sTruePart_out = ""
        sFalsePart_out = ""
        
        sTrimedLine = Trim(sFullExpLine)
        
        ' Removes function name and first parenthesis
        sTrimedLine = AfterSubstr(sTrimedLine, "(", False, 1, False, False, 1, 0)
        ' Dropping the final ")" leaves only the argument list, for example "a, b, c" from "IIf(a,
        ' b, c)".
        sTrimedLine = Trim(RemoveEndSubstr(sTrimedLine, ")", False, True))
        
        'Count commas that are not in quotes and not between parenthesis or apostrophes
        sModifiedLine = sTrimedLine
        ' The three masking steps hide commas inside double quotes, apostrophes and nested
        ' parentheses, so only top-level argument separators are counted.
        sModifiedLine = ReplaceContentInDblQuotesWithChars(sModifiedLine, True, "X", False)
        sModifiedLine = ReplaceContentInQuotesWithChars(sModifiedLine, True, "'", "X", False)
        sModifiedLine = ReplaceContentInParenthesesWithChars(sModifiedLine, True, "X")
        iTotalCommas = SubstringCount(sModifiedLine, ",", False, Nothing)
        
        If iTotalCommas > 2 Then
        
            ' The last two top-level commas set the boundaries, so with more than two commas all
            ' extra text stays in the expression. For "a, b, c" the commas are at 2 and 5, which
            ' gives expression "a", true part "b" and false part "c".
            iLastCommaPos = InStrRev(sModifiedLine, ",")
            iSecondLastCommaPos = InStrRev(Left(sModifiedLine, iLastCommaPos - 1), ",")
            
            sExpression_out = Trim(Left(sTrimedLine, iSecondLastCommaPos - 1))
            ' MyMid receives the positions just after the second-last comma and just before the
            ' last comma.
            sTruePart_out = Trim(MyMid(sTrimedLine, iSecondLastCommaPos + 1, iLastCommaPos - 1, False))
            sFalsePart_out = Trim(Mid(sTrimedLine, iLastCommaPos + 1))
        
        ElseIf iTotalCommas = 2 Then
        
            iLastCommaPos = InStrRev(sModifiedLine, ",")
            iSecondLastCommaPos = InStrRev(Left(sModifiedLine, iLastCommaPos - 1), ",")
            
            sExpression_out = Trim(Left(sTrimedLine, iSecondLastCommaPos - 1))
            sTruePart_out = Trim(MyMid(sTrimedLine, iSecondLastCommaPos + 1, iLastCommaPos - 1, False))
            sFalsePart_out = Trim(Mid(sTrimedLine, iLastCommaPos + 1))
            
        ElseIf iTotalCommas = 1 Then
        
            ' The outputs are cleared at the start, so with one comma the false part is empty.
            iPos = InStr(sModifiedLine, ",")
            sExpression_out = Trim(Left(sTrimedLine, iPos - 1))
            sTruePart_out = Trim(Mid(sTrimedLine, iPos + 1))
        Else
            ' With no top-level comma, the whole remaining text becomes the expression and both
            ' parts stay empty.
            sExpression_out = Trim(sTrimedLine)
        End If
        
        ' A part that IsInParenthesis reports as enclosed has its outer parentheses removed by
        ' RemoveParentheses.
        If IsInParenthesis(sTruePart_out, "(", ")", False, True) Then
            sTruePart_out = RemoveParentheses(sTruePart_out, "(", ")")
        End If
        
        If IsInParenthesis(sFalsePart_out, "(", ")", False, True) Then
            sFalsePart_out = RemoveParentheses(sFalsePart_out, "(", ")")
        End If
        
        ' Quote removal runs after parenthesis removal, so a part written as ("text") loses both
        ' layers.
        If bRemoveQuotesFromParts Then
            If IsInQuotesOrInApostrophes(sTruePart_out, True) Then
                sTruePart_out = RemoveQuotes(sTruePart_out, False, False)
            End If
            
            If IsInQuotesOrInApostrophes(sFalsePart_out, True) Then
                sFalsePart_out = RemoveQuotes(sFalsePart_out, False, False)
            End If
        End If
        
    End Sub

    Public Function ParseSwitchFunction(ByVal sFullExpLine As String, Optional ByRef lPairsCount_out As Integer = 0)
        On Error Resume Next
        '
        ' Parses the Switch expressions:
        '     Switch(w = 3, 154, True, 0)
        '
        ' Returns a dictionary containing the parts, 
        ' (the odd elements from the switch function are in the keys 
        ' and the even parts are in the values)
        ' example
        ' parts_dic("w = 3")  =  "154"
        ' parts_dic("True")  = "0"


        Dim sLine As String
        Dim parts_array() As String
        Dim lIndex As Integer
        Dim sCurrentPart As String
        Dim parts_dic As Object
        Dim vKey As String
        Dim vValue As String
        Dim sMaskedLine As String
        Dim lStart As Integer
        
        lPairsCount_out = 0
        
        ' For blank input the result is Nothing and the pair count stays 0, so callers must check
        ' for Nothing before using the dictionary.
        If Trim(sFullExpLine) = "" Then
           ParseSwitchFunction = Nothing
           Exit Function
        End If
        
        vKey = ""
        
        parts_dic = CreateObject("Scripting.Dictionary")
        ' Text comparison makes keys case-insensitive, so "TRUE" and "True" are the same key; Add
        ' raises an error for an existing key, and under On Error Resume Next the later pair is
        ' dropped while the first one is kept.
        parts_dic.CompareMode = vbTextCompare
        
        sLine = Trim(sFullExpLine)
        sLine = AfterSubstr(sLine, "(", False, 1, False, False, 1, 0)
        sLine = Trim(RemoveEndSubstr(sLine, ")", False, True))
        
        sMaskedLine = ReplaceContentInDblQuotesWithChars(sLine, True, "X", False)
        sMaskedLine = ReplaceContentInQuotesWithChars(sMaskedLine, True, "'", "X", False)
        sMaskedLine = ReplaceContentInParenthesesWithChars(sMaskedLine, True, "X")
        parts_array = Split(sMaskedLine, ",")
        lStart = 1
        ' Counts whole pairs only, so 4 parts give 2 pairs, 3 parts give 1 and 5 parts
        ' give 2.
        lPairsCount_out = (UBound(parts_array) + 1) \ 2
        
        For lIndex = 0 To UBound(parts_array)
            ' Each masked part has the same length as its original text, so the part is cut from
            ' sLine at lStart. lStart then moves past the part and its comma: for "w = 3, 154,
            ' True, 0" the parts start at 1, 7, 12 and 18.
            sCurrentPart = Mid(sLine, lStart, Len(parts_array(lIndex)))
            lStart = lStart + Len(parts_array(lIndex)) + 1
            ' Even indexes hold conditions and odd indexes hold values. A trailing condition with
            ' no value sets vKey but is never added.
            If IsEvenNumber(lIndex) Then
                vKey = Trim(sCurrentPart)
            Else
                vValue = Trim(sCurrentPart)
                
                If IsInParenthesis(vValue, "(", ")", False, True) Then
                End If
                
                parts_dic.Add(vKey, vValue)
            End If
        Next

        ParseSwitchFunction = parts_dic

    End Function

End Module
