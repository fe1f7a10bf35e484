''' <summary>
''' Panel that shows a chord's name and its tones' note names, coloured by chord tone.
''' </summary>
Public Class frmChord
    Inherits Form
    Public lblName As New Label With {.Font = New Font(FontFamily.GenericSansSerif, 14, FontStyle.Bold)}
    ''' <summary>The note names of the root, third, fifth and seventh.</summary>
    Public lblTone(3) As Label

    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        Height = 80
        lblName.SetBounds(4, 4, 160, 28)
        Controls.Add(lblName)
        For k As Integer = 0 To 3
            lblTone(k) = New Label With {.Font = New Font(FontFamily.GenericSansSerif, 11, FontStyle.Bold)}
            lblTone(k).SetBounds(4 + k * 42, 40, 40, 24)
            Controls.Add(lblTone(k))
        Next
    End Sub

    ''' <summary>Shows the chord in the area's key.</summary>
    Public Sub ChordBuild(ByVal ChordIndex As Integer, ByVal Area As Integer)
        ChordBuild(ChordIndex, Score.Tonality(Area), Score.IsMinor(Area))
    End Sub

    ''' <summary>Shows the chord's name and its tones' note names spelled by their degree in the
    ''' key, each in its chord-tone colour; chord 0 clears the panel.</summary>
    Public Sub ChordBuild(ByVal ChordIndex As Integer, ByVal Tonality As Short, ByVal IsMinor As Boolean)
        lblName.Text = fMessage.ChordName(ChordIndex)
        Dim cc As Chord = cChord.GetChord(Math.Max(ChordIndex, 1))
        Dim TonicPitch As Integer = Tonality * 7 - (-IsMinor) * 3 + 120
        Dim TonicStep As Integer = Tonality * 4 - IsMinor * 5 + 56
        For k As Integer = 1 To 7 Step 2
            Dim Tone As Label = lblTone(k \ 2)
            Tone.Text = ""
            If ChordIndex > 0 AndAlso cc(k) >= 0 Then
                Dim NoteStep As Integer = (TonicStep + cc.Group + k - 2) Mod 7
                Dim UpDown As Integer = (TonicPitch + cc(k) - NaturalPitch(NoteStep) + 18) Mod 12 - 6
                Tone.Text = GetNoteString(60 + NaturalPitch(NoteStep) + UpDown, 0, UpDown, "").Substring(User.LanguageMusical * 5, 5).TrimEnd()
                Tone.ForeColor = CType(ChordColor(k), SolidBrush).Color
            End If
        Next
    End Sub

    ''' <summary>The colour of chord tone k: 1 root, 3 third, 5 fifth, 7 seventh; black otherwise.
    ''' Red is left for tones outside the chord.</summary>
    Public Function ChordColor(ByVal k As Integer) As Brush
        Select Case k
            Case 1 : Return Brushes.Green
            Case 3 : Return Brushes.DarkOrange
            Case 5 : Return Brushes.DarkViolet
            Case 7 : Return Brushes.Teal
        End Select
        Return Brushes.Black
    End Function
End Class
