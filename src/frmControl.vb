''' <summary>
''' Panel with the chord assistant and correction levels, and the playback through MIDI output.
''' </summary>
Public Class frmControl
    Inherits Form
    Public nudChordAssistant As New NumericUpDown With {.Minimum = 0, .Maximum = 3, .Value = 1}
    Public nudCorrection As New NumericUpDown With {.Minimum = 0, .Maximum = 2, .Value = 2}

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

    Public Sub OneNotePlay(ByVal PitchNumber As Short, ByVal Milliseconds As Integer)
    End Sub

    Public Sub PlayStop_Music()
    End Sub

    Public Sub Stop_Music()
    End Sub

    Public Sub Play_Music(ByVal StartArea As Integer)
    End Sub
End Class
