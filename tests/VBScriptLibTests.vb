''' <summary>
''' Checks the MVBScript helpers that work on VBScript-like text: If conditions, string
''' concatenation, VBA functions called by name, IIf parsing and variable substitution from a
''' dictionary of names to text values.
''' </summary>
Public Class VBScriptLibTests

    <Fact>
    Public Sub ExpressionsAndCalls()
        Assert.True(MVBScript.CompareLogicalLine("If 5 > 3 And 'a' = 'a' Then"))
        Assert.False(MVBScript.CompareLogicalLine("If 2 >= 3 Or Not 1 = 1 Then"))
        Assert.True(MVBScript.CompareLogicalLine("If 2 + 3 = 5 Then", New Dictionary(Of String, String)))
        Assert.Equal("abcd", MVBScript.TryRemoveSimpleConcatenations("""ab"" & ""cd"""))
        ' Single quotes serve as string quotes here, like the double quotes above.
        Assert.Equal("ab", MVBScript.ConsiderConcatenations("'a' & 'b'"))
        Assert.Equal("x", MVBScript.MyCallByNameStandardVbaFunction("trim", " x "))
        Assert.Equal("A", MVBScript.MyCallByNameStandardVbaFunction("CHR", "65"))
        Dim sCompare As String = "", sTrue As String = "", sFalse As String = ""
        ' The commas inside f(1,2) do not end the true part.
        MVBScript.ParseIIfFunction("IIf(a=1, f(1,2), 3)", sCompare, sTrue, sFalse)
        Assert.Equal({"a=1", "f(1,2)", "3"}, {sCompare, sTrue, sFalse})
        Dim aParams() As Object = MVBScript.ParseParamsIntoArray("('a', 'b')")
        Assert.Equal({"a", "b"}, aParams.Select(Function(o) CStr(o)).ToArray())
        Assert.True(MVBScript.IsVbaFunction("Trim"))
        ' Variables are replaced by their text only; the sum is not worked out.
        Assert.Equal("2 + 1", MVBScript.FindAndReplaceVariablesWithValues("n + 1", New Dictionary(Of String, String) From {{"n", "2"}}))
        Dim dicArray As New Dictionary(Of String, String) From {{"arr", Nothing}, {"i", "1"}}
        ' Assigning to arr(i) uses i's value 1 as the index, so the later read of arr(i) finds x.
        MVBScript.AssignValue("arr(i)", "x", dicArray)
        Assert.Equal("x!", MVBScript.FindAndReplaceVariablesWithValues("arr(i) & ""!""", dicArray))
    End Sub

    <Fact>
    Public Sub CompareLogicalLineCallsFunctionsWithVariables()
        Dim dicVars As Object = New Dictionary(Of String, String) From {{"x", " a "}}
        Assert.True(MVBScript.CompareLogicalLine("If Trim(x) = 'a' Then", dicVars))
        ' LTrim keeps the trailing space of " a ", so the comparison fails.
        Assert.False(MVBScript.CompareLogicalLine("If LTrim(x) = 'a' Then", dicVars))
    End Sub

    <Fact>
    Public Sub ConsiderIIfSwitchHandsBackTheChosenPart()
        ' CMenu calls ConsiderIIfSwitch(sParams, dtA) and then reads sParams.
        Dim sParams As String = "IIF(2 > 1, 'yes', 'no')"
        ' sParams is passed by reference and comes back holding the chosen branch, still in its
        ' quotes.
        MVBScript.ConsiderIIfSwitch(sParams)
        Assert.Equal("yes", MStrings.RemoveQuotes(sParams, False, False))
    End Sub

End Class
