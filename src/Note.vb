''' <summary>
''' Notes and rests on the score: making, selecting, dragging, moving and drawing them on flagScore.
''' </summary>
Public Module Note
    ''' <summary>The note made by Load that MouseUp has not committed yet, 0 for none.</summary>
    Private NewNoteIndex As Integer
    ''' <summary>The note last drawn as the current note (frmMain zeroes CurNoteIndex while it
    ''' builds a new note).</summary>
    Private DrawnCurrent As Integer
    ''' <summary>The Y the note mClickIndex is dragged to, drawn in place of its stored location
    ''' until MouseUp; 0 for no drag.</summary>
    Private DragY As Single

    ''' <summary>Makes a note at the point (type "W": a white, hollow head) in the fixed voice, else
    ''' in the first free voice of that staff; sets mClickIndex. Returns 0 where none can go.</summary>
    Public Function Load(ByVal Type As String, ByVal X As Single, ByVal Y As Single, ByVal cpb As PictureBox, ByVal Brush As Brush) As Integer
        Dim Area As Integer = NotesArea(X, Y)
        If Area = 0 Then Return 0
        Dim Position As Short = GetPosition(Y)
        Dim Voice As Short = fIndicator.lblVoice.Tag
        If Voice = 0 OrElse BadPositionUD(Position, Area, Voice) OrElse CurrentArea(Area, Voice) Then Voice = FreeVoice(Area, Position)
        If Voice = 0 Then Return 0
        colNotes.Add(New clsNotes)
        Dim i As Integer = colNotes.Count
        cNote.Voice(i) = Voice
        cNote.Area(i) = Area
        cNote.Position(i) = Position
        cNote.Steps(i) = AreaSystem(Area)
        cNote.LocationX(i) = NotesAreaX(Area)
        cNote.LocationY(i) = PositionY(Position, cNote.Steps(i))
        cNote.PitchNumber(i) = GetPitchNumber(Position, False, Area)
        colAreaNotesIndex(Area).Add(i)
        Relink(Area)
        NewNoteIndex = i
        mClickIndex = i
        ChangeNotesColor(i, Brush, cpb)
        Return i
    End Function

    ''' <summary>The first free voice on the position's staff, in the order keyboard entry uses.</summary>
    Private Function FreeVoice(ByVal Area As Integer, ByVal Position As Short) As Short
        Dim Low As Short = If(Position < 32, 1, 3)
        Dim Voices() As Short = If(Score.IsExercises And Not Score.IsBase(Area), New Short() {Low, Low + 1}, New Short() {Low + 1, Low})
        For Each Voice As Short In Voices
            If Not CurrentArea(Area, Voice) Then Return Voice
        Next
        Return 0
    End Function

    ''' <summary>Makes note i the current note, drawn in nColorCurrent and shown by fIndicator.</summary>
    Public Sub SetCurrentNote(ByVal i As Integer)
        Dim LastIndex As Integer = DrawnCurrent
        CurNoteIndex = i
        DrawnCurrent = i
        If LastIndex > 0 AndAlso LastIndex <> i AndAlso LastIndex <= colNotes.Count AndAlso cNote.Enabled(LastIndex) Then
            ChangeNotesColor(LastIndex, Brushes.Black, fMain.picScore)
            fMain.AreaChordColor(cNote.Area(LastIndex), ArrayAreaChord(cNote.Area(LastIndex), 2))
        End If
        If i > 0 Then
            ChangeNotesColor(i, nColorCurrent, fMain.picScore)
            fMain.AreaChordColor(cNote.Area(i), ArrayAreaChord(cNote.Area(i), 2))
            fIndicator.Display(i)
        End If
    End Sub

    ''' <summary>Begins a drag of note i, or of a new note at the point when i is 0.</summary>
    Public Sub MouseDown(ByVal X As Single, ByVal Y As Single, ByVal cpb As PictureBox, ByVal i As Integer)
        If i = 0 Then i = Load("W", X, Y, cpb, nColorCurrent)
        If i = 0 Then Beep()
        mClickIndex = i
    End Sub

    ''' <summary>Draws the dragged note at Y.</summary>
    Public Sub MouseMove(ByVal X As Single, ByVal Y As Single, ByVal cpb As PictureBox)
        If mClickIndex = 0 Then Exit Sub
        DragY = Y
        ReDrawArea(cNote.Area(mClickIndex))
    End Sub

    ''' <summary>Commits the dragged note at the point: position and pitch; plays it, marks the score
    ''' edited and checks the area. A refused position puts a moved note back and drops a new one.</summary>
    Public Sub MouseUp(ByVal X As Single, ByVal Y As Single, ByVal cpb As PictureBox)
        Dim i As Integer = mClickIndex
        DragY = 0
        If i = 0 Then Exit Sub
        Dim Area As Integer = cNote.Area(i)
        Dim Position As Short = GetPosition(Y)
        If BadPositionUD(Position, Area, cNote.Voice(i)) OrElse BadPosition(Position, Area, cNote.Voice(i)) > 0 Then
            Beep()
            If i = NewNoteIndex Then
                Remove(i)
            Else
                cNote.LocationY(i) = PositionY(cNote.Position(i), cNote.Steps(i))
            End If
        ElseIf i = NewNoteIndex OrElse Position <> cNote.Position(i) Then
            If i = NewNoteIndex Then cNote.LocationY(i) = PositionY(Position, cNote.Steps(i)) Else Note_Move(i, Position)
            fControl.OneNotePlay(cNote.PitchNumber(i), 500)
            SetEdit(True)
            fMain.Correct(i)
        Else
            cNote.LocationY(i) = PositionY(cNote.Position(i), cNote.Steps(i))
        End If
        NewNoteIndex = 0
        mClickIndex = 0
        ReDrawArea(Area)
    End Sub

    ''' <summary>Draws a changed area again, with the current note shown by fIndicator as it now is.
    ''' frmMain.Area_ReDraw paints the insertion area instead of another area in its bar, so
    ''' insertion is set aside while it draws any other area.</summary>
    Public Sub ReDrawArea(ByVal Area As Integer)
        Dim InsertArea As Integer = CurInsertArea
        If InsertArea <> Area Then CurInsertArea = 0
        fMain.Area_ReDraw(Area)
        CurInsertArea = InsertArea
        If CurNoteIndex > 0 AndAlso cNote.Area(CurNoteIndex) = Area Then fIndicator.Display(CurNoteIndex)
    End Sub

    ''' <summary>Takes a note off the score; its index stays valid.</summary>
    Private Sub Remove(ByVal i As Integer)
        Dim Notes As Collection = colAreaNotesIndex(cNote.Area(i))
        For k As Integer = Notes.Count To 1 Step -1
            If Notes(k) = i Then Notes.Remove(k)
        Next
        cNote.Enabled(i) = False
        If CurNoteIndex = i Then CurNoteIndex = 0
    End Sub

    Public Sub Move(ByVal i As Integer, ByVal X As Single, ByVal Y As Single, ByVal Brush As Brush)
        cNote.LocationX(i) = X
        cNote.LocationY(i) = Y
        ReDrawArea(cNote.Area(i))
        ChangeNotesColor(i, Brush, fMain.picScore)
    End Sub

    ''' <summary>The pitched note whose head holds the point, 0 for none.</summary>
    Public Function GetIndex(ByVal X As Single, ByVal Y As Single) As Integer
        Return NoteAt(X, Y, True)
    End Function

    Public Function GetRestIndex(ByVal X As Single, ByVal Y As Single) As Integer
        Return NoteAt(X, Y, False)
    End Function

    Private Function NoteAt(ByVal X As Single, ByVal Y As Single, ByVal IsPitch As Boolean) As Integer
        Dim Area As Integer = NotesArea(X, Y)
        If Area = 0 Then Return 0
        For Each i As Integer In colAreaNotesIndex(Area)
            If (cNote.PitchNumber(i) > 0) = IsPitch AndAlso cNote.Visible(i) AndAlso
                Math.Abs(X - cNote.LocationX(i)) <= 7 AndAlso Math.Abs(Y - cNote.LocationY(i)) <= 5 Then Return i
        Next
        Return 0
    End Function

    ''' <summary>Draws note i again in Brush.</summary>
    Public Sub ChangeNotesColor(ByVal i As Integer, ByVal Brush As Brush, ByVal cpb As PictureBox)
        DrawNote(i, Brush)
        cpb.BackgroundImage = flagScore
        cpb.Invalidate()
    End Sub

    ''' <summary>Moves note i to a position: its own accidental and its tie go, its pitch follows.</summary>
    Public Sub Note_Move(ByVal i As Integer, ByVal Position As Short)
        If cNote.TieIndex(i) > 0 Then Tie.Delete(cNote.TieIndex(i), fMain.picScore)
        DropSign(i)
        cNote.Position(i) = Position
        cNote.LocationY(i) = PositionY(Position, cNote.Steps(i))
        cNote.PitchNumber(i) = GetPitchNumber(Position, False, cNote.Area(i))
        Relink(cNote.Area(i))
        ReDrawArea(cNote.Area(i))
    End Sub

    Public Sub Rest_Move(ByVal i As Integer, ByVal dY As Single)
        cNote.LocationY(i) += dY
        ReDrawArea(cNote.Area(i))
    End Sub

    ''' <summary>Makes a rest of the voice in the area, dY below its resting place.</summary>
    Public Function RestNew(ByVal Area As Integer, ByVal Voice As Short, ByVal dY As Single) As Integer
        colNotes.Add(New clsNotes)
        Dim i As Integer = colNotes.Count
        cNote.Voice(i) = Voice
        cNote.Area(i) = Area
        cNote.Steps(i) = AreaSystem(Area)
        cNote.LocationX(i) = NotesAreaX(Area)
        cNote.LocationY(i) = GetScoreY(5 - Voice, cNote.Steps(i)) + dY
        cNote.Position(i) = GetPosition(cNote.LocationY(i))
        colAreaNotesIndex(Area).Add(i)
        ReDrawArea(Area)
        Return i
    End Function

    ''' <summary>After a rest is placed: marks the score edited and checks the area.</summary>
    Public Sub PreNotesChange(ByVal i As Integer, ByVal Voice As Short)
        SetEdit(True)
        fMain.Correct(i)
    End Sub

    ''' <summary>Turns note i into a rest of its voice.</summary>
    Public Sub ChangeToRest(ByVal i As Integer)
        If cNote.PitchNumber(i) = 0 Then Exit Sub
        If cNote.TieIndex(i) > 0 Then Tie.Delete(cNote.TieIndex(i), fMain.picScore)
        DropSign(i)
        cNote.PitchNumber(i) = 0
        cNote.LocationY(i) = GetScoreY(5 - cNote.Voice(i), cNote.Steps(i))
        cNote.Position(i) = GetPosition(cNote.LocationY(i))
        Relink(cNote.Area(i))
        ReDrawArea(cNote.Area(i))
        SetEdit(True)
        fMain.Correct(i)
    End Sub

    Public Function GetBar(ByVal Area As Integer) As Integer
        Return (Area - 1) \ Math.Max(1, AreasPerBar()) + 1
    End Function

    ''' <summary>The area's column on the staves; with IsFull False, inside its edges.</summary>
    Public Function Area_Rectangle(ByVal Area As Integer, Optional ByVal IsFull As Boolean = True) As RectangleF
        Dim Inset As Integer = If(IsFull, 0, 2)
        Dim Top As Single = PositionY(MaxPosition, AreaSystem(Area)) - StepHeight
        Return New RectangleF(AreaLeft(Area) + Inset, Top, AreaWidth - 2 * Inset, (MaxPosition - MinPosition + 2) * StepHeight)
    End Function

    Public Sub Score_Paint(ByVal X1 As Single, ByVal Y1 As Single, ByVal X2 As Single, ByVal Y2 As Single, ByVal Brush As Brush, ByVal cpb As PictureBox)
        flagGraphics.FillRectangle(Brush, X1, Y1, X2 - X1, Y2 - Y1)
    End Sub

    ''' <summary>Draws the area's staff lines, bar line, notes, accidentals and ties again.</summary>
    Public Sub Area_ReDraw(ByVal Area As Integer)
        Dim Steps As Integer = AreaSystem(Area)
        Dim Left As Single = AreaLeft(Area)
        For Line As Integer = 0 To 4
            For Each Bottom As Short In {11, 41}
                flagGraphics.DrawLine(Pens.Black, Left, PositionY(Bottom + Line * 2, Steps), Left + AreaWidth, PositionY(Bottom + Line * 2, Steps))
            Next
        Next
        If Area Mod AreasPerBar() = 0 Or Area = Score.AreaCount Then
            flagGraphics.DrawLine(Pens.Black, Left + AreaWidth - 1, PositionY(49, Steps), Left + AreaWidth - 1, PositionY(11, Steps))
        End If
        For Each i As Integer In colAreaNotesIndex(Area)
            DrawNote(i, If(i = CurNoteIndex, nColorCurrent, Brushes.Black))
            DrawTie(i)
        Next
        If Area > 1 Then
            For Each i As Integer In colAreaNotesIndex(Area - 1)
                DrawTie(i)
            Next
        End If
        fMain.picScore.BackgroundImage = flagScore
        fMain.picScore.Invalidate()
    End Sub

    ''' <summary>Draws a note's head, stem, ledger lines, accidental and tie, or a rest.</summary>
    Private Sub DrawNote(ByVal i As Integer, ByVal Brush As Brush)
        If Not cNote.Enabled(i) Or Not cNote.Visible(i) Then Exit Sub
        Dim X As Single = cNote.LocationX(i)
        Dim Y As Single = If(i = mClickIndex AndAlso DragY <> 0, DragY, cNote.LocationY(i))
        Dim Voice As Short = cNote.Voice(i)
        If cNote.PitchNumber(i) = 0 Then
            flagGraphics.FillRectangle(Brush, X - 5, Y - 2, 10, 4)
            Exit Sub
        End If
        Dim Pen As New Pen(CType(Brush, SolidBrush).Color, 2)
        Dim Position As Short = GetPosition(Y)
        Dim Steps As Integer = cNote.Steps(i)
        Dim Bottom As Short = If(Position < 32, 11, 41)
        Dim p As Short = Bottom - 2
        While p >= Position
            flagGraphics.DrawLine(Pens.Black, X - 9, PositionY(p, Steps), X + 9, PositionY(p, Steps))
            p -= 2
        End While
        p = Bottom + 10
        While p <= Position
            flagGraphics.DrawLine(Pens.Black, X - 9, PositionY(p, Steps), X + 9, PositionY(p, Steps))
            p += 2
        End While
        If Voice Mod 2 = 0 Then
            flagGraphics.DrawLine(Pen, X + 5, Y, X + 5, Y - 26)
        Else
            flagGraphics.DrawLine(Pen, X - 5, Y, X - 5, Y + 26)
        End If
        flagGraphics.FillEllipse(Brushes.White, X - 5, Y - 4, 10, 8)
        flagGraphics.DrawEllipse(Pen, X - 5, Y - 4, 10, 8)
        Pen.Dispose()
        If cNote.LinkItem(i) > 0 Then
            Dim Sign As SharpFlat = colSharpFlat(cNote.LinkItem(i))
            Dim SignFont As New Font(FontFamily.GenericSansSerif, 8, FontStyle.Bold)
            flagGraphics.DrawString(Sign.Name, SignFont, Brush, X - 9 - 6 * Sign.Name.Length, Y - 7)
            SignFont.Dispose()
        End If
    End Sub

    ''' <summary>Draws the tie from note i to its partner in the next area.</summary>
    Private Sub DrawTie(ByVal i As Integer)
        If cNote.TieIndex(i) = 0 Or cNote.Area(i) >= Score.AreaCount Or Not cNote.Enabled(i) Then Exit Sub
        Dim X As Single = cNote.LocationX(i)
        Dim Up As Boolean = cNote.Voice(i) Mod 2 = 0
        For Each Other As Integer In colAreaNotesIndex(cNote.Area(i) + 1)
            If cNote.TieIndex(Other) = cNote.TieIndex(i) Then
                Dim X2 As Single = If(cNote.Steps(Other) = cNote.Steps(i), cNote.LocationX(Other), AreaLeft(cNote.Area(i)) + AreaWidth + 4)
                flagGraphics.DrawArc(Pens.Black, X + 4, cNote.LocationY(i) + If(Up, -10, 2), X2 - X - 8, 8, If(Up, 180, 0), 180)
            End If
        Next
    End Sub

    ''' <summary>Takes note i's own accidental away.</summary>
    Public Sub DropSign(ByVal i As Integer)
        If cNote.LinkItem(i) > 0 Then CType(colSharpFlat(cNote.LinkItem(i)), SharpFlat).NoteIndex = 0
        cNote.LinkItem(i) = 0
    End Sub

    ''' <summary>
    ''' Recomputes, for the notes of the bar that holds Area, the accidental earlier in the bar at the
    ''' same position that still holds (LinkOther), and the pitch of each note without its own sign.
    ''' </summary>
    Public Sub Relink(ByVal Area As Integer)
        Dim First As Integer = (GetBar(Area) - 1) * AreasPerBar() + 1
        For a As Integer = First To Math.Min(First + AreasPerBar() - 1, Score.AreaCount)
            For Each i As Integer In colAreaNotesIndex(a)
                If cNote.PitchNumber(i) > 0 Then
                    cNote.LinkOther(i) = 0
                    For Each k As Integer In SignsBefore(a, cNote.Position(i))
                        cNote.LinkOther(i) = k
                    Next
                    If cNote.LinkItem(i) = 0 Then
                        Dim Alter As Short = KeyAlter(PositionDiatonic(cNote.Position(i)) Mod 7, a)
                        If cNote.LinkOther(i) > 0 Then Alter = CType(colSharpFlat(cNote.LinkOther(i)), SharpFlat).UpDown
                        cNote.PitchNumber(i) = NaturalPitchNumber(cNote.Position(i)) + Alter
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>The accidentals at the position in the areas of Area's bar before Area, in order.</summary>
    Private Function SignsBefore(ByVal Area As Integer, ByVal Position As Short) As List(Of Integer)
        Dim Signs As New List(Of Integer)
        For a As Integer = (GetBar(Area) - 1) * AreasPerBar() + 1 To Area - 1
            For Each i As Integer In colAreaNotesIndex(a)
                If cNote.LinkItem(i) > 0 AndAlso cNote.Position(i) = Position Then Signs.Add(cNote.LinkItem(i))
            Next
        Next
        Return Signs
    End Function
End Module
