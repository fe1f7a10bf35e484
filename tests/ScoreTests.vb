''' <summary>
''' Tests check that Start shows the main window with the score and side forms docked in its split
''' panels, that NewScore builds matching areas, labels and markers, and that a zero-bar request
''' leaves the existing score in place.
''' </summary>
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

Public Class NewScoreTests
    <Fact>
    Public Sub NewScoreLaysOutAreasWithLabelsMarkersAndKey()
        ' Two bars should give eight areas, each with a chord label and a position marker whose
        ' Tag holds its area number.
        NewScore(2, Key:=9)
        Assert.Equal(8, Score.AreaCount)
        Assert.Equal(8, colChordLabel.Count)
        Assert.Equal(8, collblPos.Count)
        For Area As Integer = 1 To 8
            Assert.Equal(Area, CInt(CType(collblPos(Area), Label).Tag))
            Assert.Same(fMain, CType(colChordLabel(Area), Control).Parent)
            Assert.Equal(2S, Score.Tonality(Area))
            Assert.False(Score.IsMinor(Area))
        Next
        ' A new score has no trailing asterisk in the title, and placing a note adds one.
        Assert.False(fBase.Text.EndsWith("*"))
        Assert.Equal(74S, cNote.PitchNumber(PutNote(1, 4, 47)))
        Assert.True(fBase.Text.EndsWith("*"))
    End Sub

    <Fact>
    Public Sub NewScoreRefusesZeroBars()
        NewScore(2)
        ' The refused request leaves its dialog open with an error and keeps the earlier eight
        ' areas, so the test must close the dialog.
        Dim fNew As dlgNew = NewScore(0)
        Assert.True(fNew.Visible)
        Assert.NotEqual("", fNew.lblError.Text)
        Assert.Equal(8, Score.AreaCount)
        fNew.Close()
    End Sub
End Class
