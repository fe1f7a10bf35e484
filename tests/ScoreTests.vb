Public Class ScoreTests
    <Fact>
    Public Sub StartShowsMainWindowWithScoreAndPanels()
        Start()
        Assert.True(fBase.Visible)
        Assert.Same(fBase.SplitContainer3.Panel2, fMain.Parent)
        For Each Panel As Form In New Form() {fIndicator, fControl, fChord, fMessage}
            Assert.Same(fBase.SplitContainer3.Panel1, Panel.Parent)
        Next
    End Sub
End Class
