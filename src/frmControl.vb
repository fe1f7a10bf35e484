''' <summary>
''' Panel with the chord assistant and correction levels, and the playback through MIDI output.
''' </summary>
Public Class frmControl
    Inherits Form
    Public nudChordAssistant As New NumericUpDown With {.Minimum = 0, .Maximum = 3, .Value = 1}
    Public nudCorrection As New NumericUpDown With {.Minimum = 0, .Maximum = 2, .Value = 2}
    ''' <summary>Steps playback from area to area, one tick per area.</summary>
    Private WithEvents PlayTimer As New Timer
    Private PlayArea As Integer
    ''' <summary>Per voice 1-4: the pitch sounding (0 none) and the tie it belongs to (0 none).</summary>
    Private Sounding(4) As Short
    Private SoundingTie(4) As Integer

    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        Height = 60
        nudChordAssistant.SetBounds(110, 4, 40, 20)
        nudCorrection.SetBounds(110, 30, 40, 20)
        Controls.Add(nudChordAssistant)
        Controls.Add(nudCorrection)
        Controls.Add(New Label With {.Text = "Chord assistant", .Left = 4, .Top = 6, .AutoSize = True})
        Controls.Add(New Label With {.Text = "Correction", .Left = 4, .Top = 32, .AutoSize = True})
    End Sub

    ''' <summary>Sounds one note alone: note-on now, note-off after Milliseconds by a one-shot timer.</summary>
    Public Sub OneNotePlay(ByVal PitchNumber As Short, ByVal Milliseconds As Integer)
        Dim OffTimer As New Timer With {.Interval = Milliseconds}
        AddHandler OffTimer.Tick, Sub()
                                      OffTimer.Dispose()
                                      MidiOut.ShortMessage(&H80, PitchNumber, 0)
                                  End Sub
        MidiOut.ShortMessage(&H90, PitchNumber, &H64)
        OffTimer.Start()
    End Sub

    ''' <summary>Stops playback when playing, else plays from StartPlayArea.</summary>
    Public Sub PlayStop_Music()
        If PlayTimer.Enabled Then Stop_Music() Else Play_Music(StartPlayArea)
    End Sub

    ''' <summary>Ends playback: every sounding note gets its note-off and lblPlay is hidden.</summary>
    Public Sub Stop_Music()
        PlayTimer.Stop()
        For Voice As Integer = 1 To 4
            If Sounding(Voice) > 0 Then MidiOut.ShortMessage(&H80, Sounding(Voice), 0)
            Sounding(Voice) = 0
            SoundingTie(Voice) = 0
        Next
        fIndicator.lblPlay.Visible = False
    End Sub

    ''' <summary>Plays the score from StartArea at 500 ms a beat, to its end.</summary>
    Public Sub Play_Music(ByVal StartArea As Integer)
        PlayArea = StartArea
        fIndicator.lblPlay.Visible = True
        PlayTimer.Interval = 500 \ Score.Resolution
        PlayTimer.Start()
        AreaPlay()
    End Sub

    Private Sub PlayTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles PlayTimer.Tick
        PlayArea += 1
        If PlayArea > Score.AreaCount Then Stop_Music() Else AreaPlay()
    End Sub

    ''' <summary>
    ''' Sounds PlayArea's four voices together: a note tied from the sounding one is held, every
    ''' other sounding note ends (all note-offs before the note-ons), and a rest or an empty voice
    ''' stays silent.
    ''' </summary>
    Private Sub AreaPlay()
        Dim NoteIndex(4) As Integer
        For Voice As Short = 1 To 4
            NoteIndex(Voice) = VoiceNote(PlayArea, Voice)
            If NoteIndex(Voice) > 0 AndAlso cNote.TieIndex(NoteIndex(Voice)) > 0 AndAlso cNote.TieIndex(NoteIndex(Voice)) = SoundingTie(Voice) Then
                NoteIndex(Voice) = 0
            ElseIf Sounding(Voice) > 0 Then
                MidiOut.ShortMessage(&H80, Sounding(Voice), 0)
                Sounding(Voice) = 0
            End If
        Next
        For Voice As Short = 1 To 4
            If NoteIndex(Voice) > 0 AndAlso cNote.PitchNumber(NoteIndex(Voice)) > 0 Then
                Sounding(Voice) = cNote.PitchNumber(NoteIndex(Voice))
                SoundingTie(Voice) = cNote.TieIndex(NoteIndex(Voice))
                MidiOut.ShortMessage(&H90, Sounding(Voice), &H64)
            End If
        Next
    End Sub
End Class
