Imports Xunit

Public Class CrystalRuntimeTests

    ' J39: the newest runtime that answers is kept, and LogInit tells only that detection.
    <Fact>
    Public Sub DetectionKeepsTheNewestRuntimeAndLogsIt()
        Dim def = ValreRio.Tools.getCrystalTools("B1-EDI")
        Assert.StartsWith("13", def.RuntimeCrystalReportVersion())
        Assert.Contains("Init Runtime 13", ValreRio.Tools.LogInit)
        Assert.DoesNotContain("Init Runtime 12", ValreRio.Tools.LogInit)
    End Sub

End Class
