''' <summary>
''' Drives note entry and editing the way a user would, with keys, toolbar buttons and mouse events,
''' then reads back pitch numbers, staff positions, accidental links and ties from cNote. Each test
''' starts from a fresh score, selects a voice or note, and checks what the program's current note,
''' insert area and indicator show afterwards. PutNote maps a position to a key as position minus 10
''' at 28 and below and minus 35 above, so bass 10 and alto 35 both use the first key. The tests
''' also pin down refusals: crossings, out-of-range positions, entries without IsLicense, frozen
''' given notes and accidentals past a double sharp or double flat.
''' </summary>
Public Class NoteTests
    ''' <summary>
    ''' Returns 0 where the voice holds a rest, as after Shift+Enter below.
    ''' </summary>
    Private Function Pitch(ByVal Area As Integer, ByVal Voice As Short) As Short
        Return cNote.PitchNumber(VoiceNote(Area, Voice))
    End Function

    <Fact>
    Public Sub KeysEnterNotesVoiceByVoiceRefuseACrossingAndMoveOn()
        NewScore(1)
        fBase.ToolStrip1.Items(4).PerformClick()
        ' Key D8 is position 46, C5, which gives pitch 72. The voice indicator then moves on to
        ' voice 2.
        Press(Keys.D8)
        Assert.Equal(72S, Pitch(1, 4))
        Assert.Equal(2S, CShort(fIndicator.lblVoice.Tag))
        Press(Keys.Enter)
        Assert.Equal(60S, Pitch(1, 2))
        Press(Keys.Enter Or Keys.Shift)
        Assert.True(CurrentArea(1, 3))
        Assert.Equal(0S, Pitch(1, 3))
        ' Key D0 would put the bass at E4 (23), above the tenor's C4, so it is refused and the
        ' bass does not become current. D1 then gives C3 (48) and moves the insert area to 2.
        Press(Keys.D0)
        Assert.False(CurrentArea(1, 1))
        Press(Keys.D1)
        Assert.Equal(48S, Pitch(1, 1))
        Assert.Equal(2, CurInsertArea)
        Press(Keys.Escape)
        Assert.Equal(0, CurInsertArea)
    End Sub

    <Fact>
    Public Sub WithoutKeyMoveVANoteMovesOnSpaceTakesTheNextVoiceTabAndBackMoveAreas()
        NewScore(1)
        fBase.ToolStrip1.Items(4).PerformClick()
        ' With KeyMoveV off, finishing the soprano moves the insert area on instead of moving to
        ' another voice.
        UserPlus.KeyMoveV = False
        Press(Keys.D8)
        UserPlus.KeyMoveV = True
        Assert.Equal(2, CurInsertArea)
        Press(Keys.Space)
        Assert.Equal(2S, CShort(fIndicator.lblVoice.Tag))
        fBase.ToolStrip1.Items(0).PerformClick()
        Press(Keys.Tab)
        Assert.Equal(3, CurInsertArea)
        Press(Keys.Back)
        Press(Keys.Back)
        Assert.Equal(1, CurInsertArea)
    End Sub

    <Fact>
    Public Sub ArrowsSelectNeighboursAndMoveTheCurrentNote()
        NewScore(1)
        ' The chord is C3 C4 E4 C5, and area 2 holds only a bass.
        PutChord(1, 14, 21, 41, 46)
        PutNote(2, 1, 14)
        fBase.FinishKeyPress(True)
        Press(Keys.Left)
        Assert.Equal(VoiceNote(1, 1), CurNoteIndex)
        ' Up moves the bass one position, from C3 to D3, which is pitch 50.
        Press(Keys.Up)
        Assert.Equal(15S, cNote.Position(CurNoteIndex))
        Assert.Equal(50S, cNote.PitchNumber(CurNoteIndex))
        Assert.Equal("D  Bass  bar 1", fIndicator.lblNote.Text)
        Press(Keys.PageUp)
        Assert.Equal(VoiceNote(1, 2), CurNoteIndex)
        Assert.Equal("C  Tenor  bar 1", fIndicator.lblNote.Text)
        ' Area 2 has no tenor, so Right leaves the current note where it is.
        Press(Keys.Right)
        Assert.Equal(VoiceNote(1, 2), CurNoteIndex)
        UserPlus.UpDownKeyPitch = True
        ' With UpDownKeyPitch on, the tenor ends one position lower and the bass is current, so
        ' the two keys trade the roles that Up and PageUp had above.
        Press(Keys.PageDown)
        Press(Keys.Down)
        UserPlus.UpDownKeyPitch = False
        Assert.Equal(20S, cNote.Position(VoiceNote(1, 2)))
        Assert.Equal(VoiceNote(1, 1), CurNoteIndex)
    End Sub

    <Fact>
    Public Sub AccidentalKeysRaiseLowerAndRestoreWithTheirSign()
        NewScore(1, Key:=8)
        Dim n As Integer = PutNote(1, 4, 49)
        ' In this key, position 49 sounds 78. Lowering it links a sign named "n"; Shift+3 removes
        ' the link and restores 78, and so do V followed by N.
        Assert.Equal(78S, cNote.PitchNumber(n))
        Press(Keys.B)
        Assert.Equal(77S, cNote.PitchNumber(n))
        Assert.Equal("n", CType(colSharpFlat(cNote.LinkItem(n)), SharpFlat).Name)
        Press(Keys.D3 Or Keys.Shift)
        Assert.Equal(78S, cNote.PitchNumber(n))
        Assert.Equal(0, cNote.LinkItem(n))
        Press(Keys.V)
        Press(Keys.N)
        Assert.Equal(78S, cNote.PitchNumber(n))
        Assert.Equal(0, cNote.LinkItem(n))
    End Sub

    <Fact>
    Public Sub ShiftBackMakesARestThatUpAndDownNudgeWithinItsBand()
        NewScore(1)
        Dim n As Integer = PutNote(1, 4, 46)
        fBase.FinishKeyPress(True)
        Press(Keys.Back Or Keys.Shift)
        Assert.Equal(0S, cNote.PitchNumber(n))
        Dim Y As Single = cNote.LocationY(n)
        Press(Keys.Up)
        ' Each Up moves the rest 4 units. Nine presses stop at -24 and twelve Downs stop at +8, so
        ' the soprano rest moves within that band. A bass rest goes down as far as +24.
        Assert.Equal(Y - 4, cNote.LocationY(n))
        For k As Integer = 1 To 8
            Press(Keys.Up)
        Next
        Assert.Equal(Y - 24, cNote.LocationY(n))
        For k As Integer = 1 To 12
            Press(Keys.Down)
        Next
        Assert.Equal(Y + 8, cNote.LocationY(n))
        Dim Bass As Integer = PutNote(1, 1, 14)
        fBase.FinishKeyPress(True)
        Press(Keys.Back Or Keys.Shift)
        Y = cNote.LocationY(Bass)
        For k As Integer = 1 To 8
            Press(Keys.Down)
        Next
        Assert.Equal(Y + 24, cNote.LocationY(Bass))
    End Sub

    <Fact>
    Public Sub TTiesToTheNextSamePitchAndUntiesAgain()
        NewScore(1)
        Dim First As Integer = PutNote(1, 4, 46)
        Dim Second As Integer = PutNote(2, 4, 46)
        fBase.FinishKeyPress(True)
        ' Entering the second note leaves it current, so Left moves back to the first note before
        ' the tie.
        Press(Keys.Left)
        Press(Keys.T)
        Assert.NotEqual(0, cNote.TieIndex(First))
        Assert.Equal(cNote.TieIndex(First), cNote.TieIndex(Second))
        Press(Keys.T)
        Assert.Equal(0, cNote.TieIndex(Second))
        PutNote(3, 4, 47)
        ' A later note with a different pitch is not combined with the second one.
        Assert.Equal(0, Combine_Note(Second, 0))
    End Sub

    <Fact>
    Public Sub MouseEntersDragsAndPanelsNotesBehindTheLicence()
        NewScore(1)
        ' Without IsLicense, a click enters no note.
        Mouse(1, 46)
        Assert.Equal(0, colNotes.Count)
        IsLicense = True
        Mouse(1, 46, MouseButtons.None)
        Assert.Equal("C", CType(collblPos(1), Label).Text)
        Mouse(1, 46)
        Dim n As Integer = VoiceNote(1, 4)
        Assert.Equal(72S, cNote.PitchNumber(n))
        Dim Down As New MouseEventArgs(MouseButtons.Left, 1, CInt(NotesAreaX(1)), CInt(NotesAreaY(1, 46)), 0)
        Invoke(fMain.picScore, "OnMouseDown", Down)
        Invoke(fMain.picScore, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, Down.X, CInt(NotesAreaY(1, 48)), 0))
        Invoke(fMain.picScore, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, Down.X, CInt(NotesAreaY(1, 48)), 0))
        Assert.Equal(76S, cNote.PitchNumber(n))
        Invoke(fMain.picScore, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, Down.X, CInt(NotesAreaY(1, 48)), 0))
        Invoke(fMain.picScore, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, Down.X, CInt(NotesAreaY(1, 44)), 0))
        ' This drag is released over area 2, but the note stays in area 1 at position 48 with the
        ' pitch it had.
        Invoke(fMain.picScore, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, CInt(NotesAreaX(2)), CInt(NotesAreaY(2, 40)), 0))
        Assert.Equal(48S, cNote.Position(n))
        Assert.Equal(1, cNote.Area(n))
        Assert.Equal(76S, cNote.PitchNumber(n))
        Mouse(1, 48, MouseButtons.Right)
        Dim Panel As Form = Application.OpenForms.OfType(Of frmPanel)().Single()
        ' The first button of the panel the right click opened raises the note by one, from 76 to
        ' 77.
        CType(Panel.Controls(0), Button).PerformClick()
        Assert.Equal(77S, cNote.PitchNumber(n))
        IsfPanel = True
        ' While IsfPanel is set, a click in area 2 only clears the flag and does not make area 2's
        ' soprano current.
        Mouse(2, 46)
        Assert.False(IsfPanel)
        Assert.False(CurrentArea(2, 4))
    End Sub

    <Fact>
    Public Sub FreezeLocksTheGivenPartForAllButItsCreator()
        NewScore(1, Given:=1)
        Assert.True(fBase.FreezeToolStripBtn.Visible)
        Dim Given As Integer = PutNote(1, 1, 14)
        PutNote(2, 1, 15)
        ' Freezing hides the button, locks the given note and leaves no note current.
        fBase.FreezeToolStripBtn.PerformClick()
        Assert.False(fBase.FreezeToolStripBtn.Visible)
        Assert.True(cNote.Locked(Given))
        Assert.Equal(0, CurNoteIndex)
        IsLicense = True
        Mouse(1, 14, MouseButtons.None)
        Mouse(1, 14)
        Assert.Equal(0, CurNoteIndex)
        ' Only with Ctrl held does a click select the locked given note.
        Invoke(fMain, "OnKeyDown", New KeyEventArgs(Keys.ControlKey Or Keys.Control))
        Mouse(1, 14)
        Invoke(fMain, "OnKeyUp", New KeyEventArgs(Keys.ControlKey))
        Assert.Equal(Given, CurNoteIndex)
    End Sub

    <Fact>
    Public Sub NoteKeysGiveTheirPositionsOnEachStaffAndRefuseOthers()
        NewScore(1)
        Assert.Equal(41S, cNote.PitchNumber(PutNote(1, 1, 10)))
        Assert.Equal(81S, cNote.PitchNumber(PutNote(1, 4, 51)))
        ' In alto 35, like bass 10, uses the first key, which gives 53. Tenor position 26 is
        ' refused and returns 0.
        Assert.Equal(53S, cNote.PitchNumber(PutNote(2, 3, 35)))
        Assert.Equal(0, PutNote(2, 2, 26))
        Assert.Equal(3S, BadPosition(25, 2, 2))
        Assert.Equal(0S, BadPosition(14, 2, 2))
        Assert.True(BadPositionUD(29, 1, 2))
        Assert.True(BadPositionUD(34, 1, 3))
        Assert.True(BadPositionUD(MaxPosition + 1, 1, 4))
        Assert.False(BadPositionUD(28, 1, 1))
    End Sub

    <Fact>
    Public Sub HalfNoteStopsPastDoubleSharpAndDoubleFlat()
        NewScore(1)
        Dim n As Integer = PutNote(1, 4, 46)
        Press(Keys.V)
        ' After one raise, HalfNote offers "x" for another. After the second raise the note is 74
        ' and HalfNote returns "", so it cannot go further; two lowers likewise stop at 70.
        Assert.Equal("x", cSharpFlat.HalfNote(n, 1, 1))
        Press(Keys.V)
        Assert.Equal(74S, cNote.PitchNumber(n))
        Assert.Equal("", cSharpFlat.HalfNote(n, 1, 1))
        Press(Keys.N)
        Press(Keys.B)
        Press(Keys.B)
        Assert.Equal(70S, cNote.PitchNumber(n))
        Assert.Equal("", cSharpFlat.HalfNote(n, -1, 1))
    End Sub

    <Fact>
    Public Sub AnAccidentalHoldsToTheEndOfItsBar()
        NewScore(2)
        Dim First As Integer = PutNote(1, 4, 42)
        Press(Keys.V)
        Dim Later As Integer = PutNote(3, 4, 42)
        Dim NextBar As Integer = PutNote(5, 4, 42)
        Assert.Equal(66S, cNote.PitchNumber(Later))
        ' The later note in the same bar reuses the first note's sign through LinkOther and sounds
        ' 66. Area 5 is in bar 2, so the note there has no link and sounds 65.
        Assert.Equal(cNote.LinkItem(First), cNote.LinkOther(Later))
        Assert.Equal(65S, cNote.PitchNumber(NextBar))
        Assert.Equal(0, cNote.LinkOther(NextBar))
    End Sub
End Class
