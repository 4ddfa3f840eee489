''' <summary>
''' Checks MStrings helpers for cutting, quoting, counting and pattern-matching substrings, plus the
''' ContainsAny and LikesAny string extensions with their case flag.
''' </summary>
Public Class StringsTests

    <Fact>
    Public Sub SubstringsQuotesAndBrackets()
        Assert.Equal("abc", MStrings.BeforeSubstr("abc=def", "="))
        Assert.Equal("def", MStrings.AfterSubstr("abc=def", "="))
        Assert.Equal("[x]", MStrings.Brackets("x"))
        Assert.True("one two".ContainsAny(False, "two"))
        Assert.True("Abc".LikesAny(False, "x*", "a*"))
        Assert.Equal("'O''Brien'", MStrings.Quotes("O'Brien"))
        Assert.Equal("a(b)c", MStrings.GetContentInParenthesis("f(a(b)c) d"))
        Assert.Equal("a b c", MStrings.ReplaceAllSubstr("a  b   c", "  ", " "))
        ' Matches overlap: in aaa, aa is found starting at positions 1 and 2.
        Assert.Equal(2, MStrings.NumberOfSubstr("aaa", "aa"))
        Assert.Equal("AB1", MStrings.GetSubstrByPattern("xxAB1yy", "AB#"))
        Assert.Equal("first", MStrings.BeforeCR("first" & vbLf & "second"))
        Assert.Equal("a dog sat on the dog", MStrings.ReplaceSubstr("a cat sat on the cat", "cat", "dog"))
        Assert.Equal("x := 1, y := 2", MStrings.ReplaceSubstr("x = 1, y = 2", "=", ":="))
        ' # stands for a digit, so all three digits are removed.
        Assert.Equal("IDabc", MStrings.RemovePattern("ID123abc", False, "#"))
        Assert.Equal("ab##cd", MStrings.ReplacePatterns("ab12cd", "#", False, "[0-9]"))
        Assert.Equal("", MStrings.RemoveStartNonNumbers("street"))
        Dim sHits As String = ""
        ' The hits come back as 1-based positions joined by a bar: the commas of a,b,c sit at 2
        ' and 4.
        Assert.Equal(2, MStrings.SubstringCount("a,b,c", ",", False, sHits))
        Assert.Equal("2|4", sHits)
        Assert.True(MStrings.ContainsSqlKeywords("x = (SELECT 1)", sHits))
        Assert.Equal("SELECT", sHits)
    End Sub

End Class
