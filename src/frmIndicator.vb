''' <summary>
''' Indicator panel: the voice being entered, the current note, the pointer position and whether
''' the score is playing.
''' </summary>
Public Class frmIndicator
    Inherits Form
    Public lblPlay As New Label With {.Text = "Playing", .ForeColor = Color.Red, .Visible = False}
    Public lblVoice As New Label With {.Tag = CShort(0)}
    Public LFPath As New Label
    Public lblNote As New Label

    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        Height = 66
        lblPlay.SetBounds(4, 4, 60, 16)
        lblVoice.SetBounds(70, 4, 80, 16)
        lblNote.SetBounds(4, 24, 160, 16)
        LFPath.SetBounds(4, 44, 160, 16)
        lblVoice.Text = fMessage.StringWord(103)
        Controls.AddRange({lblPlay, lblVoice, lblNote, LFPath})
    End Sub

    ''' <summary>Shows the note's name, voice and bar.</summary>
    Public Sub Display(ByVal NoteIndex As Integer)
        Dim Name As String = "-"
        If cNote.PitchNumber(NoteIndex) > 0 Then
            Name = GetNoteString(cNote.PitchNumber(NoteIndex), cNote.Area(NoteIndex))
            Dim Link As Integer = cNote.LinkItem(NoteIndex)
            If Link = 0 Then Link = cNote.LinkOther(NoteIndex)
            If Link > 0 Then
                Dim Sign As SharpFlat = colSharpFlat(Link)
                Name = GetNoteString(cNote.PitchNumber(NoteIndex), cNote.Area(NoteIndex), Sign.UpDown, Sign.Name)
            End If
            Name = Name.Substring(User.LanguageMusical * 5, 5).TrimEnd()
        End If
        lblNote.Text = Name & "  " & fMessage.StringWord(103 + cNote.Voice(NoteIndex)) & "  bar " & Note.GetBar(cNote.Area(NoteIndex))
    End Sub

    ''' <summary>The key's name, one 5-character field per language (English, German, Latin).</summary>
    Public Function KeyString(ByVal Tonality As Short, ByVal IsMinor As Boolean) As String
        Dim English() As String = {"Cb", "Gb", "Db", "Ab", "Eb", "Bb", "F", "C", "G", "D", "A", "E", "B", "F#", "C#", "G#", "D#", "A#"}
        Dim German() As String = {"Ces", "Ges", "Des", "As", "Es", "B", "F", "C", "G", "D", "A", "E", "H", "Fis", "Cis", "Gis", "Dis", "Ais"}
        Dim Latin() As String = {"Dob", "Solb", "Reb", "Lab", "Mib", "Sib", "Fa", "Do", "Sol", "Re", "La", "Mi", "Si", "Fa#", "Do#", "Sol#", "Re#", "La#"}
        ' A minor key is named by the tonic three fifths above its relative major's.
        Dim i As Integer = Tonality + 7 - IsMinor * 3
        Dim Names() As String = {English(i), German(i), Latin(i)}
        If IsMinor Then
            For k As Integer = 0 To 2
                Names(k) = Names(k).ToLower()
            Next
        End If
        Return Names(0).PadRight(5) & Names(1).PadRight(5) & Names(2).PadRight(5)
    End Function
End Class
