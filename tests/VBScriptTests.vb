Public Class VBScriptTests

    ' MXml.EvalVbConstant hands the text to the ScriptControl that CreateObject makes.
    <Fact>
    Public Sub EvalVbConstantThroughScriptControl()
        Assert.Equal("6", MXml.EvalVbConstant("vbYes"))
        Assert.Equal("36", MXml.EvalVbConstant("vbYesNo + vbQuestion"))
        Assert.Equal(vbCrLf, MXml.EvalVbConstant("vbCrLf"))
        Assert.Equal(3, MXml.EvalVbConstantByVbScript("Len(""abc"")"))
    End Sub

End Class
