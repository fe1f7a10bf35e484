''' <summary>
''' An accidental drawn before a note (an item of colSharpFlat: UpDown is its alteration of the
''' natural, -2 to 2, and Name its sign), and (as cSharpFlat) the raising and lowering of notes.
''' </summary>
Public Class SharpFlat
    Private Shared ReadOnly Signs() As String = {"bb", "b", "n", "#", "x"}
    Public UpDown As Short
    Public Name As String = ""
    ''' <summary>The note that carries the sign, 0 once it is taken away.</summary>
    Public NoteIndex As Integer

    ''' <summary>The sign that raising (1), lowering (-1) or restoring to the key (0) note i gives;
    ''' "" where none can.</summary>
    Public Function HalfNote(ByVal i As Integer, ByVal UpDown As Short, ByVal Area As Integer) As String
        If cNote.PitchNumber(i) = 0 Then Return ""
        Dim Alter As Integer = cNote.PitchNumber(i) - NaturalPitchNumber(cNote.Position(i))
        Dim NewAlter As Integer = Alter + UpDown
        If UpDown = 0 Then
            NewAlter = KeyAlter(PositionDiatonic(cNote.Position(i)) Mod 7, cNote.Area(i))
            If NewAlter = Alter Then Return ""
        End If
        If Math.Abs(NewAlter) > 2 Then Return ""
        Return Signs(NewAlter + 2)
    End Function

    ''' <summary>Gives note i the alteration of the sign Name: its pitch, its drawn sign (none where
    ''' the key or an earlier sign in the bar already gives it), the notes after it in the bar; then
    ''' plays it, marks the score edited and checks the area.</summary>
    Public Sub HalfInterval(ByVal Name As String, ByVal i As Integer, ByVal UpDown As Short)
        If Name = "" Then Exit Sub
        Dim Area As Integer = cNote.Area(i)
        Dim NewAlter As Short = Array.IndexOf(Signs, Name) - 2
        Dim Holding As Short = KeyAlter(PositionDiatonic(cNote.Position(i)) Mod 7, Area)
        If cNote.LinkOther(i) > 0 Then Holding = CType(colSharpFlat(cNote.LinkOther(i)), SharpFlat).UpDown
        Note.DropSign(i)
        If NewAlter <> Holding Then
            colSharpFlat.Add(New SharpFlat With {.UpDown = NewAlter, .Name = Name, .NoteIndex = i})
            cNote.LinkItem(i) = colSharpFlat.Count
        End If
        cNote.PitchNumber(i) = NaturalPitchNumber(cNote.Position(i)) + NewAlter
        Note.Relink(Area)
        Dim First As Integer = (Note.GetBar(Area) - 1) * AreasPerBar() + 1
        For a As Integer = First To Math.Min(First + AreasPerBar() - 1, Score.AreaCount)
            Note.ReDrawArea(a)
        Next
        fControl.OneNotePlay(cNote.PitchNumber(i), 500)
        SetEdit(True)
        fMain.Correct(i)
    End Sub
End Class
