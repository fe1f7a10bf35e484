''' <summary>
''' Corrections: the check after a chord, F9 through the findings, the no-chord path, and the
''' voice-leading rules. Positions: 14 C3 .. 24 F4 (bass, tenor); 36 G3, 39 C4 .. 51 A5 (alto, soprano).
''' </summary>
Public Class CorrectTests
    ''' <summary>The enabled corrections as "message:area1-area2:voices".</summary>
    Private Function Found() As String()
        Return (From Item In colCorrect.Cast(Of Correct)() Where Item.Enabled
                Select $"{Item.MessageNumber}:{Item.Area1}-{Item.Area2}:{Item.Voice1}{Item.Voice2}").ToArray()
    End Function

    ''' <summary>The colour of the note's stem on the score.</summary>
    Private Function NoteColor(ByVal Area As Integer, ByVal Voice As Short) As Integer
        Dim i As Integer = VoiceNote(Area, Voice)
        Dim Up As Integer = If(Voice Mod 2 = 0, 1, -1)
        Return flagScore.GetPixel(CInt(cNote.LocationX(i)) + 5 * Up, CInt(cNote.LocationY(i)) - 15 * Up).ToArgb()
    End Function

    <Fact>
    Public Sub ChordIsCorrectedAgainstItsNeighboursAtLevelTwoOnly()
        NewScore(1)
        fControl.nudCorrection.Value = 1
        PutChord(1, 14, 18, 41, 46) ' C3 G3 E4 C5
        PutChord(2, 15, 19, 42, 47) ' D3 A3 F4 D5
        Assert.Equal(0, colCorrect.Count)
        fControl.nudCorrection.Value = 2
        PutChord(3, 16, 20, 43, 48) ' E3 B3 G4 E5: fifths bass-tenor, octaves bass-soprano
        Assert.Equal({"700:2-3:12", "701:2-3:14"}, Found())
        Assert.Equal({"Bar 1: Parallel fifths (Bass, Tenor)", "Bar 1: Parallel octaves (Bass, Soprano)"}, fMessage.lstMessage.Items.Cast(Of String)())
    End Sub

    <Fact>
    Public Sub F9ShowsEachCorrectionWithItsNotesThenClears()
        NewScore(1)
        PutChord(1, 14, 18, 41, 46)
        PutChord(2, 15, 19, 42, 47)
        Dim Red As Integer = Color.Red.ToArgb(), Black As Integer = Color.Black.ToArgb()
        Press(Keys.F9)
        Assert.Equal("Bar 1: Parallel fifths (Bass, Tenor)", fBase.lblMessage.Text)
        Assert.Equal(Color.Red, fBase.lblMessage.ForeColor)
        Assert.Equal({Red, Red, Red, Red, Black}, {NoteColor(1, 1), NoteColor(2, 1), NoteColor(1, 2), NoteColor(2, 2), NoteColor(1, 4)})
        Press(Keys.F9)
        Assert.Equal("Bar 1: Parallel octaves (Bass, Soprano)", fBase.lblMessage.Text)
        Assert.Equal({Red, Black, Red, Red}, {NoteColor(1, 1), NoteColor(1, 2), NoteColor(1, 4), NoteColor(2, 4)})
        Press(Keys.F9)
        Assert.Equal("", fBase.lblMessage.Text)
        Assert.Equal({Black, Black, CType(nColorCurrent, SolidBrush).Color.ToArgb()}, {NoteColor(1, 1), NoteColor(1, 4), NoteColor(2, 4)})
        Press(Keys.F9)
        Assert.Equal("Bar 1: Parallel fifths (Bass, Tenor)", fBase.lblMessage.Text)
        Press(Keys.Home) ' any key clears the marks, not the message
        Assert.Equal({Black, Black}, {NoteColor(1, 1), NoteColor(2, 2)})
        Assert.NotEqual("", fBase.lblMessage.Text)
    End Sub

    <Fact>
    Public Sub AreaWithoutChordDisablesTheCorrectionsCoveringIt()
        NewScore(1)
        PutChord(1, 14, 18, 41, 46)
        PutChord(2, 15, 19, 42, 47)
        PutChord(3, 16, 20, 43, 48)
        Assert.Equal(4, fMessage.lstMessage.Items.Count)
        Press(Keys.B) ' soprano E5 -> Eb5: no chord in area 3
        Pump(450)
        Assert.Equal({"700:1-2:12", "701:1-2:14"}, Found())
        Assert.Equal(2, fMessage.lstMessage.Items.Count)
    End Sub

    ''' <summary>Two chords (bass, tenor, alto, soprano positions of areas 1 and 2), then the findings.</summary>
    <Theory>
    <InlineData(14, 18, 41, 46, 14, 18, 43, 48, New String() {})> ' fifth held by bass and tenor; tenor-alto an octave
    <InlineData(14, 16, 39, 43, 17, 17, 37, 39, New String() {})> ' contrary: twelfth to fifth, tenth to fifth
    <InlineData(14, 23, 43, 46, 15, 24, 44, 44, New String() {"700:1-2:13"})> ' fifths bass-alto
    <InlineData(14, 18, 36, 41, 17, 19, 37, 39, New String() {"702:1-2:23"})> ' unisons tenor-alto
    Public Sub ParallelsNeedTwoVoicesMovingTheSameWay(ByVal b1 As Integer, ByVal t1 As Integer, ByVal a1 As Integer, ByVal s1 As Integer,
                                                      ByVal b2 As Integer, ByVal t2 As Integer, ByVal a2 As Integer, ByVal s2 As Integer, ByVal Expected() As String)
        NewScore(1)
        PutChord(1, b1, t1, a1, s1)
        PutChord(2, b2, t2, a2, s2)
        cCorrect.Correct_Area(2)
        Assert.Equal(Expected, Found())
    End Sub

    <Fact>
    Public Sub CrossingAndWideSpacingWithinTheArea()
        NewScore(1)
        PutNote(1, 1, 14) ' C3
        PutNote(1, 3, 41) ' E4
        PutNote(1, 4, 51) ' A5: more than an octave above the alto
        PutNote(1, 2, 23) ' E4, raised to E#4 above the alto
        fBase.FinishKeyPress(True)
        Press(Keys.V)
        Pump(450)
        cCorrect.Correct_Area(1)
        Assert.Equal({"703:1-1:23", "704:1-1:34"}, Found())
    End Sub

    <Fact>
    Public Sub NewCheckReplacesTheEntriesOfItsAreas()
        NewScore(1)
        PutChord(1, 14, 18, 41, 46)
        PutChord(3, 15, 19, 42, 47) ' parallels to area 1 across the empty area 2
        cCorrect.Correct_Area(1)
        cCorrect.Correct_Area(3)
        Assert.Equal({"700:1-3:12", "701:1-3:14"}, Found())
        PutChord(2, 12, 19, 41, 46) ' A2 A3 E4 C5 between them
        cCorrect.Correct_Area(2)
        Assert.Empty(Found())
        Assert.Equal(0, fMessage.lstMessage.Items.Count)
    End Sub
End Class
