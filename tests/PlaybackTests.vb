Public Class PlaybackTests
    ''' <summary>Runs Action and pumps for Milliseconds, returning the MIDI stand-in's messages
    ''' without their "MIDI " prefix, joined by commas.</summary>
    Private Function Played(ByVal Action As Action, ByVal Milliseconds As Integer) As String
        ' Console.Out is put back in Finally, so a failing action still leaves standard output
        ' restored.
        Dim Out As IO.TextWriter = Console.Out
        Dim Received As New IO.StringWriter
        Console.SetOut(Received)
        Try
            Action()
            Pump(Milliseconds)
        Finally
            Console.SetOut(Out)
        End Try
        ' Splitting on both CR and LF and dropping empty entries leaves one item per message,
        ' whatever the line endings are.
        Return String.Join(",", Received.ToString().Split({vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)).Replace("MIDI ", "")
    End Function

    <Fact>
    Public Sub F1PlaysAreasInOrderToTheEndAndSpaceStops()
        NewScore(1, Beats:=1, Resolution:=2)
        PutChord(1, 14, 21, 41, 46)
        PutNote(2, 1, 11)
        PutNote(2, 4, 45)
        fBase.FinishKeyPress(True)
        Pump(520) ' the entered notes' own 500 ms sounds end
        ' Area 1's C3 C4 E4 C5 (30 3C 40 48) is followed by area 2's G2 and B4 (2B 47). Every note
        ' starts at velocity 64 hex and stops at 00.
        Assert.Equal("90 30 64,90 3C 64,90 40 64,90 48 64,80 30 00,80 3C 00,80 40 00,80 48 00,90 2B 64,90 47 64,80 2B 00,80 47 00",
                     Played(Sub()
                                Press(Keys.F1)
                                Assert.True(fIndicator.lblPlay.Visible)
                            End Sub, 650))
        Assert.False(fIndicator.lblPlay.Visible)
        Assert.Equal("90 30 64,90 3C 64,90 40 64,90 48 64,80 30 00,80 3C 00,80 40 00,80 48 00",
                     Played(Sub()
                                ' The first Space starts playback and the second stops it after
                                ' area 1.
                                Press(Keys.Space)
                                Press(Keys.Space)
                            End Sub, 300))
        Assert.False(fIndicator.lblPlay.Visible)
    End Sub

    <Fact>
    Public Sub MarkerGrowsRestoresAndClickPlaysFromItsArea()
        NewScore(1, Beats:=2)
        PutNote(2, 4, 46)
        fBase.FinishKeyPress(True)
        IsLicense = True
        Dim Empty As Label = collblPos(1), Marker As Label = collblPos(2)
        fMain.lblPos_Enter(Empty, EventArgs.Empty)
        Assert.Equal(New Size(8, 8), Empty.Size)
        fMain.lblPos_Enter(Marker, EventArgs.Empty)
        Assert.Equal(New Size(20, 20), Marker.Size)
        Assert.NotNull(Marker.Image)
        fMain.lblPos_Leave(Marker, EventArgs.Empty)
        Assert.Equal(New Rectangle(ArrayLabelPos(2, 0), ArrayLabelPos(2, 1), 8, 8), Marker.Bounds)
        Assert.Null(Marker.Image)
        Assert.Equal(Color.Ivory, Marker.BackColor)
        Pump(520)
        ' Clicking the marker plays from area 2 only and records it as StartPlayArea.
        Assert.Equal("90 48 64,80 48 00", Played(Sub() fMain.lblPos_Click(Marker, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)), 650))
        Assert.Equal(2, StartPlayArea)
        fMain.lblPos_Leave(Marker, EventArgs.Empty)
        Assert.Equal(clrPlayStart, Marker.BackColor)
    End Sub

    <Fact>
    Public Sub NoteMovedByUpKeySoundsAlone500Ms()
        NewScore(1, Beats:=2)
        PutNote(1, 4, 46)
        Pump(520)
        ' Up moves C5 to D5 (4A). Its note-off comes about 500 ms later, in the second capture.
        Assert.Equal("90 4A 64", Played(Sub() Press(Keys.Up), 350))
        Assert.Equal("80 4A 00", Played(Sub() Return, 300))
    End Sub

    <Fact>
    Public Sub TiedNoteIsHeldAndRestEndsIt()
        NewScore(1, Beats:=2, Resolution:=2)
        PutNote(1, 4, 46)
        PutNote(2, 1, 14)
        PutNote(2, 4, 46)
        Press(Keys.T)
        PutNote(3, 1, 14)
        ' Selecting area 3's soprano before Shift+Enter puts a rest there.
        fBase.Voice_Select(4, 3)
        Press(Keys.Enter Or Keys.Shift)
        fBase.FinishKeyPress(True)
        Pump(520)
        ' Area 2 strikes only the bass, area 3 ends the soprano for the rest and strikes the bass
        ' again, and the empty area 4 silences it.
        Assert.Equal("90 48 64,90 30 64,80 30 00,80 48 00,90 30 64,80 30 00", Played(Sub() Press(Keys.F1), 1150))
        Assert.False(fIndicator.lblPlay.Visible)
    End Sub
End Class
