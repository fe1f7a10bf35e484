''' <summary>
''' Checks how entered chords are recognised and shown, and how the chord labels respond to clicks,
''' menus and the pointer. Chords go in through PutChord, which enters four keyed notes per area and
''' pumps until the background check has finished. Results are then read from ArrayAreaChord, the
''' area's position label and its ChordLabel. The helpers turn catalogue names into indices, drive
''' the form's handlers directly or through reflection, and flatten combo and menu items into one
''' string. NewScore turns IsLicense off again, so tests that need the chord or key boxes set it
''' after the score exists.
''' </summary>
Public Class ChordTests
    ''' <summary>The catalogue index of the chord named Name in a major (or minor) key.</summary>
    Private Function Named(ByVal Name As String, Optional ByVal Minor As Boolean = False) As Integer
        ' Searches catalogue indices 1 to CatalogueCount for the first matching name. A minor key
        ' adds 1000, so Named("V", True) is V's index plus 1000, which is what the A minor score
        ' stores. An unknown name gives 0, the same value the tests read for "no chord".
        For i As Integer = 1 To Chord.CatalogueCount
            If fMessage.ChordName(i) = Name Then Return i + If(Minor, 1000, 0)
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Each item is turned into text and the results are joined with single spaces. A box whose
    ''' first item is the empty choice therefore yields a string with a leading space, as in " I V
    ''' VI ...".
    ''' </summary>
    Private Function Texts(ByVal Items As IEnumerable) As String
        Return String.Join(" ", Items.Cast(Of Object).Select(Function(o) o.ToString()))
    End Function

    Private Sub ClickLabel(ByVal Area As Integer)
        ' Passes a single left click at 0,0 to the form's private ChordLabel_Click, and then
        ' closes any list that click dropped down in both boxes of the area.
        Invoke(fMain, "ChordLabel_Click", colChordLabel(Area), New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
        CType(colChordBox(Area), ComboBox).DroppedDown = False
        CType(colKeyBox(Area), ComboBox).DroppedDown = False
    End Sub

    ''' <summary>
    ''' The label is clicked first, and this is what fills the area's chord box (compare
    ''' ClickLabel(3) before colChordBox(3) is read). Next the item is picked by its text, and then
    ''' the close handler runs, as closing the list would. A name that is not in the list gives
    ''' IndexOf -1, which clears the selection.
    ''' </summary>
    Private Sub Choose(ByVal Area As Integer, ByVal Name As String)
        ClickLabel(Area)
        Dim Box As ChordBox = colChordBox(Area)
        Box.SelectedIndex = Box.Items.IndexOf(Name)
        fMain.ChordBox_DropDownClosed(Box, EventArgs.Empty)
    End Sub

    ''' <summary>A right click on the label as the control receives it (WM_CONTEXTMENU).</summary>
    Private Sub RightClick(ByVal Label As Control)
        ' The wParam is the label's own handle, and an lParam of -1 is the Win32 value for a menu
        ' requested without mouse coordinates.
        Invoke(Label, "WndProc", Message.Create(Label.Handle, &H7B, Label.Handle, New IntPtr(-1)))
    End Sub

    <Fact>
    Public Sub FourNotesAreNamedAndColouredByTheCheck()
        NewScore(1)
        ' By the staff scale, 14 16 43 46 are C3 E3 G4 C5: a C major tonic. Column 2 of
        ' ArrayAreaChord gets 1, and the position label keeps its normal colour.
        PutChord(1, 14, 16, 43, 46)
        Assert.Equal("I", CType(colChordLabel(1), ChordLabel).Text)
        Assert.Equal(1, ArrayAreaChord(1, 2))
        Assert.Equal(clrlblPos, CType(collblPos(1), Label).BackColor)
        ' Here E3 becomes D3 (15), giving C D G C. No chord is found, so column 0 is 0, column 2
        ' holds 5, and the label turns orange.
        PutChord(2, 14, 15, 43, 46)
        Assert.Equal(0, ArrayAreaChord(2, 0))
        Assert.Equal(5, ArrayAreaChord(2, 2))
        Assert.Equal(Color.Orange, CType(collblPos(2), Label).BackColor)
        ' A check asked for while the worker is still busy runs after it; neither area is lost.
        ArrayAreaChord(1, 2) = 0 : ArrayAreaChord(2, 2) = 0
        ' Correct is passed a note index from VoiceNote, not an area number. Pump returns only
        ' once BackgroundWorker1 is no longer busy.
        fMain.Correct(VoiceNote(1, 1))
        fMain.Correct(VoiceNote(2, 1))
        Pump(100)
        Assert.Equal({1, 5}, {ArrayAreaChord(1, 2), ArrayAreaChord(2, 2)})
    End Sub

    <Fact>
    Public Sub ChordBoxOffersWhatMayFollowAndSetsTheChord()
        NewScore(1)
        IsLicense = True
        ' Positions 11 18 38 43 are G2 G3 B3 G4, a V. Area 2 then holds I.
        PutChord(1, 11, 18, 38, 43)
        PutChord(2, 14, 16, 43, 46)
        ' The assistant level is changed after both chords are in, so it affects only the list
        ' that the click in Choose builds.
        fControl.nudChordAssistant.Value = 2
        Choose(2, "I")
        Dim Items As String = Texts(CType(colChordBox(2), ChordBox).Items)
        Assert.Equal(" I V VI I6 V6 VI6 I46 V7 V56 V34 V2", Items)
        Dim Label2 As ChordLabel = colChordLabel(2)
        Assert.Equal(Named("I"), Label2.ChordIndex)
        Assert.Equal(2, ArrayAreaChord(2, 2))
        Choose(2, "VI")
        Assert.Equal(3, ArrayAreaChord(2, 2))
        Assert.Equal(Color.Magenta, Label2.ForeColor)
        ' Choosing the empty first item resets the label's ChordIndex to 0.
        Choose(2, "")
        Assert.Equal(0, Label2.ChordIndex)
    End Sub

    <Fact>
    Public Sub HoverColoursNotesOrShowsTheChosenChord()
        ' Key 9 is D major, so the F3 at position 17 sounds F#. The chord D F# A D is I.
        NewScore(1, Key:=9)
        IsLicense = True
        PutChord(1, 15, 17, 44, 47)
        Dim Label1 As ChordLabel = colChordLabel(1)
        fMain.ChordLabel_MouseEnter(Label1, EventArgs.Empty)
        ' The private collection of coloured notes is read through reflection. It holds one entry
        ' for each of the four voices while the pointer is over the label, and it is emptied again
        ' on leave.
        Dim Coloured As Collection = fMain.GetType().GetField("colColorNotesIndex", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(fMain)
        Assert.Equal(4, Coloured.Count)
        Assert.Equal(Label1.DefaultWidth * 2, Label1.Width)
        ' There are four tone labels but only three tones, so the last label is empty and the
        ' joined text ends with a space.
        Assert.Equal("I D F# A ", fChord.lblName.Text & " " & Texts(fChord.lblTone.Select(Function(l) l.Text)))
        Assert.Equal(CType(fChord.ChordColor(3), SolidBrush).Color, fChord.lblTone(1).ForeColor)
        fMain.ChordLabel_MouseLeave(Label1, EventArgs.Empty)
        Assert.Equal(Label1.DefaultWidth, Label1.Width)
        Assert.Equal(0, Coloured.Count)
        PutNote(2, 1, 15)
        fBase.FinishKeyPress(True)
        Dim Label2 As ChordLabel = colChordLabel(2)
        ' Only a bass is present, so what the hover shows comes from the ChordIndex set here
        ' rather than from the notes.
        Label2.ChordIndex = Named("V7")
        ' The naming setting matters only while MouseEnter builds the texts, which is why it is
        ' reset before the assertion. With setting 1, C sharp reads "Cis".
        User.LanguageMusical = 1
        fMain.ChordLabel_MouseEnter(Label2, EventArgs.Empty)
        User.LanguageMusical = 0
        Assert.Equal("V7 A Cis E G", fChord.lblName.Text & " " & Texts(fChord.lblTone.Select(Function(l) l.Text)))
        fMain.ChordLabel_MouseLeave(Label2, EventArgs.Empty)
    End Sub

    <Fact>
    Public Sub ShiftClickChangesTheKeyFromThatArea()
        NewScore(1)
        IsLicense = True
        ScorePlus.ChangeKey = True
        ' Shift is held while the label is clicked, so the click opens the key box instead of the
        ' chord box.
        Invoke(fMain, "OnKeyDown", New KeyEventArgs(Keys.ShiftKey Or Keys.Shift))
        ClickLabel(3)
        Dim KeyBox As ComboBox = colKeyBox(3)
        ' Item 0 is the empty choice, so SelectedIndex 3 picks "G".
        Assert.Equal(" C a G F e d c f g", Texts(KeyBox.Items))
        KeyBox.SelectedIndex = 3
        fMain.KeyBox_DropDownClosed(KeyBox, EventArgs.Empty)
        ScorePlus.MoreModulate = True
        ClickLabel(1)
        Invoke(fMain, "OnKeyUp", New KeyEventArgs(Keys.ShiftKey))
        ' With MoreModulate set, the box holds 16 items: the empty choice plus the 15 rows that
        ' BuildTonality produces (see KeyNamesAndKeyBoxRows), instead of 10.
        Assert.Equal(16, CType(colKeyBox(1), ComboBox).Items.Count)
        ' The new key takes effect from area 3 onward, so areas 1 and 2 keep tonality 0.
        Assert.Equal({0S, 0S, 1S, 1S}, {Score.Tonality(1), Score.Tonality(2), Score.Tonality(3), Score.Tonality(4)})
        Dim KeyLabel As Label = colKeyLabel(3)
        Assert.True(KeyLabel.Visible)
        Assert.Equal("G", KeyLabel.Text)
    End Sub

    <Fact>
    Public Sub LabelMenuLocksUnlocksAndSetsHalfCadence()
        NewScore(1)
        ' The menu is reached through its property getter, called by reflection.
        Dim Menu As ContextMenuStrip = Invoke(fMain, "get_BreakContextMenuStrip")
        Dim Label1 As ChordLabel = colChordLabel(1)
        ' In the empty area 1, the only item toggles the lock. Locking also makes Voice_Select
        ' refuse area 1, and unlocking lets it succeed again.
        For Each Expected As String In {"Lock", "Unlock"}
            RightClick(Label1)
            Assert.Equal(Expected, Texts(Menu.Items))
            Menu.Items(0).PerformClick()
            Menu.Close()
            Assert.Equal(Expected = "Lock", Label1.Locked)
            Assert.Equal(Expected <> "Lock", fBase.Voice_Select(1, 1))
        Next
        ' Once area 2 holds a V, the empty area 3 after it offers both a half cadence and a lock,
        ' while area 2 itself offers only the half cadence.
        PutChord(2, 11, 18, 38, 43)
        RightClick(colChordLabel(3))
        Assert.Equal("Set half cadence Lock", Texts(Menu.Items))
        Menu.Close()
        Dim Label2 As ChordLabel = colChordLabel(2)
        RightClick(Label2)
        Assert.Equal("Set half cadence", Texts(Menu.Items))
        Menu.Items(0).PerformClick()
        Menu.Close()
        Assert.True(Label2.HalfCadence)
        Assert.Equal(clrHalfCadence, Label2.BackColor)
        IsLicense = True
        ClickLabel(2)
        ' Once the half cadence is set, the area's chord box offers nothing but V.
        Assert.Equal(" V", Texts(CType(colChordBox(2), ChordBox).Items))
    End Sub

    <Fact>
    Public Sub CheckChordFindsEachInversionSeventhAndMinorDominant()
        NewScore(3)
        ' Each array gives bass, tenor, alto and soprano positions for one area. The last one is
        ' C3 C4 C4 C5: four Cs, which CheckChord does not name, so the expected text ends in an
        ' empty name.
        Dim Chords()() As Integer = {New Integer() {14, 16, 43, 46}, New Integer() {16, 18, 39, 46}, New Integer() {11, 21, 41, 43},
            New Integer() {13, 15, 43, 50}, New Integer() {11, 17, 38, 43}, New Integer() {13, 17, 36, 40},
            New Integer() {15, 17, 36, 38}, New Integer() {10, 18, 38, 40}, New Integer() {14, 21, 39, 46}}
        Dim Names As New List(Of String)
        For Area As Integer = 1 To Chords.Length
            PutChord(Area, Chords(Area - 1))
            Names.Add(fMessage.ChordName(cCorrect.CheckChord(0, Area)))
        Next
        Assert.Equal("I I6 I46 V6 V7 V56 V34 V2 ", Texts(Names))
        ' Key 22 is A minor. The bass is E3 (16) and the tenor G3 (18), and V raises the tenor to
        ' G#3.
        NewScore(1, Key:=22)
        PutNote(1, 1, 16)
        PutNote(1, 2, 18)
        Press(Keys.V)
        PutChord(1, 0, 0, 45, 48)
        ' The alto and soprano at 45 and 48 (B4 E5) complete E G# B E, which is stored as V's
        ' index plus the minor offset of 1000.
        Assert.Equal(Named("V", True), ArrayAreaChord(1, 0))
    End Sub

    <Fact>
    Public Sub FallbacksGiveInternalChangeAndNonHarmonicTone()
        NewScore(1)
        ScorePlus.InternalChange = True
        ScorePlus.NotHarmony = True
        PutChord(1, 14, 16, 43, 46)
        ' Position 18 replaces the third, leaving C G G C. With InternalChange on, column 2 holds
        ' 6 and the chord is still I.
        PutChord(2, 14, 18, 43, 46)
        PutChord(4, 14, 16, 43, 48)
        ' Area 4 is filled before area 3, so when area 3 is checked both of its neighbours already
        ' hold I. Its D5 (47) gives code 7, chord I, and -1 in column 1.
        PutChord(3, 14, 16, 43, 47)
        Assert.Equal({6, Named("I")}, {ArrayAreaChord(2, 2), ArrayAreaChord(2, 0)})
        Assert.Equal({7, Named("I"), -1}, {ArrayAreaChord(3, 2), ArrayAreaChord(3, 0), ArrayAreaChord(3, 1)})
        IsLicense = True
        ClickLabel(3)
        Assert.Equal(" I", Texts(CType(colChordBox(3), ChordBox).Items))
    End Sub

    <Fact>
    Public Sub ChordSequenceRulesAndTheirUseInTheCheck()
        NewScore(2)
        ' Only the second bar and the two beats vary; the other arguments stay fixed at 1, 2 and
        ' 1. A result of 0 allows the step, and any other result is a message number in the 700
        ' range.
        Dim Sequence = Function(Chord1 As String, Chord2 As String, Bar2 As Integer, Beat1 As Integer, Beat2 As Integer) _
            cCorrect.ChordSequence(Named(Chord1), Named(Chord2), 1, 2, 1, Bar2, Beat1, Beat2)
        Assert.Equal({0S, 0S, 0S, 710S, 710S}, {Sequence("II", "V", 1, 1, 2), Sequence("V", "VI", 1, 1, 2),
            Sequence("VII", "I6", 1, 1, 2), Sequence("V", "IV", 1, 1, 2), Sequence("III", "I", 1, 1, 2)})
        Assert.Equal({0S, 711S, 0S}, {Sequence("V", "V7", 1, 1, 2), Sequence("V", "V7", 2, 4, 1), Sequence("I", "I", 2, 1, 1)})
        Assert.Equal({0S, 0S, 713S, 712S, 712S}, {Sequence("I46", "V", 1, 1, 2), Sequence("I46", "V7", 1, 1, 2),
            Sequence("I46", "I", 1, 1, 2), Sequence("IV46", "I", 1, 1, 2), Sequence("I", "IV46", 1, 1, 2)})
        ' Once area 2 is in another key, I46 to V is refused with 713 as well.
        Score.Tonality(2) = 1
        Assert.Equal(713S, Sequence("I46", "V", 1, 1, 2))
        NewScore(2)
        ScorePlus.NotHarmony = True
        PutChord(4, 11, 18, 38, 43)
        ' Positions 10 17 44 46 are F2 F3 A4 C5, a IV. V to IV is refused (710), so even with
        ' NotHarmony the area gets code 5 and no chord.
        PutChord(5, 10, 17, 44, 46)
        Assert.Equal({5, 0}, {ArrayAreaChord(5, 2), ArrayAreaChord(5, 0)})
    End Sub

    <Fact>
    Public Sub GivenPartLimitsTheChordsAndTheHalfCadence()
        ' Given 1 makes the bass a given part, whose notes are G2 and C3 in areas 1 and 2.
        NewScore(1, Given:=1)
        PutNote(1, 1, 11)
        PutNote(2, 1, 14)
        Dim Names = Function(Area As Integer, GroupIndex As Short) _
            Texts(cCorrect.GetAreaChordCollection(Area, GroupIndex).Cast(Of Chord).Select(Function(c) fMessage.ChordName(c.Index)).OrderBy(Function(s) s))
        Assert.Equal("I46 III6 V V7", Names(1, 1))
        ' An area without a given note offers the whole catalogue, and area 0 offers nothing.
        Assert.Equal(Chord.CatalogueCount, cCorrect.GetAreaChordCollection(3, 1).Count)
        Assert.Equal(0, cCorrect.GetAreaChordCollection(0, 1).Count)
        Assert.Equal({True, False}, {CBool(Invoke(fMain, "HalfCadence", 1)), CBool(Invoke(fMain, "HalfCadence", 2))})
        ' With the soprano given as E5, D5 and C5, only the area holding D allows a half cadence.
        NewScore(1, Given:=4)
        PutNote(1, 4, 48)
        PutNote(2, 4, 47)
        PutNote(3, 4, 46)
        Assert.Equal("I I46 I6 III III46 III6 VI VI46 VI6", Names(1, 4))
        Assert.Equal({True, False}, {CBool(Invoke(fMain, "HalfCadence", 2)), CBool(Invoke(fMain, "HalfCadence", 3))})
    End Sub

    <Fact>
    Public Sub KeyNamesAndKeyBoxRows()
        NewScore(1)
        ' Each key name is three five-character columns, one for each naming. -3 is E flat major
        ' and 3 with the minor flag is F sharp minor.
        Assert.Equal({"Eb   Es   Mib  ", "f#   fis  fa#  "}, {fIndicator.KeyString(-3, False), fIndicator.KeyString(3, True)})
        Dim Rows = Function(Tonality As Short, IsMinor As Boolean) As String
                       BuildTonality(Tonality, IsMinor)
                       ' Every row's first column is trimmed, leaving the first naming only.
                       ' BuildTonality fills the BoxTonality rows 0 to 14 for the key given.
                       Return Texts(Enumerable.Range(0, 15).Select(Function(r) fIndicator.KeyString(BoxTonality(r, 0), BoxTonality(r, 1)).Substring(0, 5).TrimEnd()))
                   End Function
        Assert.Equal("C a G F e d c f g D b Bb A Eb E", Rows(0, False))
        ' The first nine names are one character each, separated by eight spaces, which makes 17
        ' characters.
        Assert.Equal("a C e d G F A E D", Rows(0, True).Substring(0, 17))
        Assert.Equal("Eb", Rows(5, False).Split(" "c)(14))
    End Sub
End Class
