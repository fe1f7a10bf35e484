''' <summary>
''' The score's geometry and the questions frmMain asks about areas and notes. Positions are
''' diatonic steps: 14 is C3 on the lower (F clef) staff, 39 is C4 on the upper (G clef) staff.
''' </summary>
Public Module modScore
    Public Const LeftMargin As Integer = 70
    Public Const AreaWidth As Integer = 40
    Public Const StepHeight As Integer = 4
    Public Const SystemHeight As Integer = 292
    ''' <summary>Y of MaxPosition below a system's top.</summary>
    Public Const StaffPad As Integer = 10
    Public ReadOnly NaturalPitch() As Short = {0, 2, 4, 5, 7, 9, 11}
    Private ReadOnly SharpOrder() As Short = {3, 0, 4, 1, 5, 2, 6}
    Private ReadOnly FlatOrder() As Short = {6, 2, 5, 1, 4, 0, 3}
    ''' <summary>Areas in one system, set by Score_Initialize from the surface's width.</summary>
    Public AreasPerSystem As Integer = 1

    Public Function AreasPerBar() As Integer
        Return Score.BeatsPerBar * Score.Resolution
    End Function

    Public Function AreaSystem(ByVal Area As Integer) As Integer
        Return (Math.Max(Area, 1) - 1) \ AreasPerSystem
    End Function

    Public Function AreaLeft(ByVal Area As Integer) As Integer
        Return LeftMargin + ((Math.Max(Area, 1) - 1) Mod AreasPerSystem) * AreaWidth
    End Function

    Public Function NotesAreaX(ByVal Area As Integer) As Single
        Return AreaLeft(Area) + AreaWidth \ 2
    End Function

    Public Function NotesAreaY(ByVal Area As Integer, ByVal Position As Short) As Single
        Return PositionY(Position, AreaSystem(Area))
    End Function

    ''' <summary>Y snapped to the nearest staff position of its system.</summary>
    Public Function NotesAreaY(ByVal Y As Single) As Single
        Return PositionY(GetPosition(Y), GetSteps(Y))
    End Function

    ''' <summary>The area whose notes column holds the point, 0 for none.</summary>
    Public Function NotesArea(ByVal X As Single, ByVal Y As Single) As Integer
        Dim Steps As Integer = GetSteps(Y)
        Dim Top As Single = Y - Steps * SystemHeight
        If X < LeftMargin Or Top < PositionY(MaxPosition, 0) - StepHeight Or Top > PositionY(MinPosition, 0) + StepHeight Then Return 0
        Dim Column As Integer = (X - LeftMargin) \ AreaWidth
        Dim Area As Integer = Steps * AreasPerSystem + Column + 1
        If Column >= AreasPerSystem Or Area > Score.AreaCount Then Return 0
        Return Area
    End Function

    ''' <summary>The system (0 first) that holds Y.</summary>
    Public Function GetSteps(ByVal Y As Single) As Integer
        Return Math.Max(0, CInt(Math.Floor(Y / SystemHeight)))
    End Function

    Public Function PositionY(ByVal Position As Short, ByVal Steps As Integer) As Single
        Return Steps * SystemHeight + StaffPad + (MaxPosition - Position) * StepHeight
    End Function

    ''' <summary>A rest's resting Y: Line 1 is the soprano, 4 the bass.</summary>
    Public Function GetScoreY(ByVal Line As Short, ByVal Steps As Integer) As Single
        Dim LinePosition() As Short = {0, 47, 43, 17, 13}
        Return PositionY(LinePosition(Line), Steps)
    End Function

    Public Function GetPosition(ByVal Y As Single) As Short
        Dim Position As Integer = MaxPosition - CInt(Math.Round((Y - GetSteps(Y) * SystemHeight - StaffPad) / StepHeight))
        Return Math.Min(Math.Max(Position, MinPosition), MaxPosition)
    End Function

    ''' <summary>The position of a pitch on the voice's staff, spelled by the area's key.</summary>
    Public Function GetPosition(ByVal PitchNumber As Short, ByVal Voice As Short, ByVal Area As Integer) As Short
        Dim Octave As Integer = PitchNumber \ 12 - 1
        Dim Step1 As Integer = KeyStep(PitchNumber Mod 12, Area)
        If Step1 < 0 Then
            Step1 = 6
            Octave -= 1
        ElseIf Step1 > 6 Then
            Step1 = 0
            Octave += 1
        End If
        Return DiatonicPosition(Octave * 7 + Step1, Voice)
    End Function

    Private Function DiatonicPosition(ByVal Diatonic As Integer, ByVal Voice As Short) As Short
        If Voice >= 3 Then Return Diatonic + 11
        Return Diatonic - 7
    End Function

    ''' <summary>Diatonic step number (C4 = 28) of a position on either staff.</summary>
    Public Function PositionDiatonic(ByVal Position As Short) As Integer
        If Position < 32 Then Return Position + 7
        Return Position - 11
    End Function

    ''' <summary>The scale step (0 C .. 6 B) that spells the pitch class in the area's key: a key
    ''' tone where one fits, else a natural, else the natural below (sharp keys) or above (flat keys). 7 is C of
    ''' the octave above (C flat), -1 B of the octave below (B sharp).</summary>
    Private Function KeyStep(ByVal PitchClass As Integer, ByVal Area As Integer) As Integer
        For Pass As Integer = 0 To 2
            For s As Integer = 0 To 6
                Dim p As Integer = NaturalPitch(s) + If(Pass = 0, KeyAlter(s, Area), If(Pass = 1, 0, If(Score.Tonality(Area) < 0, -1, 1)))
                If (p + 12) Mod 12 = PitchClass Then Return s + If(p < 0, 7, If(p > 11, -7, 0))
            Next
        Next
        Return 0
    End Function

    ''' <summary>The key signature's alteration (-1, 0, 1) of scale step s in the area's key.</summary>
    Public Function KeyAlter(ByVal s As Integer, ByVal Area As Integer) As Short
        Dim t As Integer = Score.Tonality(Area)
        For k As Integer = 0 To Math.Abs(t) - 1
            If t > 0 AndAlso SharpOrder(k) = s Then Return 1
            If t < 0 AndAlso FlatOrder(k) = s Then Return -1
        Next
        Return 0
    End Function

    Public Function NaturalPitchNumber(ByVal Position As Short) As Short
        Dim Diatonic As Integer = PositionDiatonic(Position)
        Return (Diatonic \ 7 + 1) * 12 + NaturalPitch(Diatonic Mod 7)
    End Function

    ''' <summary>The pitch at a position; the key signature of Area applies unless IsNatural.</summary>
    Public Function GetPitchNumber(ByVal Position As Short, ByVal IsNatural As Boolean, ByVal Area As Integer) As Short
        If IsNatural Then Return NaturalPitchNumber(Position)
        Return NaturalPitchNumber(Position) + KeyAlter(PositionDiatonic(Position) Mod 7, Area)
    End Function

    ''' <summary>The pitch's name spelled by the area's key: one 5-character field per language.</summary>
    Public Function GetNoteString(ByVal PitchNumber As Short, ByVal Area As Integer) As String
        Dim s As Integer = (KeyStep(PitchNumber Mod 12, Area) + 7) Mod 7
        Return NoteName(s, (PitchNumber Mod 12 - NaturalPitch(s) + 18) Mod 12 - 6)
    End Function

    ''' <summary>The pitch's name spelled by an accidental that alters its natural by UpDown.</summary>
    Public Function GetNoteString(ByVal PitchNumber As Short, ByVal Area As Integer, ByVal UpDown As Short, ByVal Name As String) As String
        Dim PitchClass As Integer = (PitchNumber - UpDown + 12) Mod 12
        For s As Integer = 0 To 6
            If NaturalPitch(s) = PitchClass Then Return NoteName(s, UpDown)
        Next
        Return GetNoteString(PitchNumber, Area)
    End Function

    Private Function NoteName(ByVal s As Integer, ByVal Alter As Integer) As String
        Dim English() As String = {"C", "D", "E", "F", "G", "A", "B"}
        Dim Latin() As String = {"Do", "Re", "Mi", "Fa", "Sol", "La", "Si"}
        Dim Sign() As String = {"bb", "b", "", "#", "x"}
        Dim German As String = English(s)
        If Alter > 0 Then
            German &= If(Alter = 1, "is", "isis")
        ElseIf Alter < 0 Then
            If s = 6 Then
                German = If(Alter = -1, "B", "Heses")
            Else
                German &= If(Alter = -1, "es", "eses").Substring(If(s = 2 Or s = 5, 1, 0))
            End If
        End If
        If s = 6 And Alter >= 0 Then German = "H" & German.Substring(1)
        Alter = Math.Min(Math.Max(Alter, -2), 2)
        Return (English(s) & Sign(Alter + 2)).PadRight(5) & German.PadRight(5) & (Latin(s) & Sign(Alter + 2)).PadRight(5)
    End Function

    ''' <summary>True when the position is on the wrong staff for the voice or outside the system.</summary>
    Public Function BadPositionUD(ByVal Position As Short, ByVal Area As Integer, ByVal Voice As Short) As Boolean
        If Position < MinPosition Or Position > MaxPosition Then Return True
        If Voice <= 2 Then Return Position > 28
        Return Position < 35
    End Function

    ''' <summary>The voice of the area that a note of Voice at Position would cross, 0 for none.</summary>
    Public Function BadPosition(ByVal Position As Short, ByVal Area As Integer, ByVal Voice As Short) As Short
        Dim Diatonic As Integer = PositionDiatonic(Position)
        For Each i As Integer In AreaNotes(Area)
            Dim Other As Short = cNote.Voice(i)
            If cNote.PitchNumber(i) > 0 And Other <> Voice Then
                Dim OtherDiatonic As Integer = PositionDiatonic(cNote.Position(i))
                If (Other < Voice And OtherDiatonic > Diatonic) Or (Other > Voice And OtherDiatonic < Diatonic) Then Return Other
            End If
        Next
        Return 0
    End Function

    ''' <summary>The voice's nearest pitched note before Area, 0 for none.</summary>
    Public Function GetPreVoiceIndex(ByVal Voice As Short, ByVal Area As Integer) As Integer
        For a As Integer = Area - 1 To 1 Step -1
            Dim i As Integer = VoiceNote(a, Voice)
            If i > 0 AndAlso cNote.PitchNumber(i) > 0 Then Return i
        Next
        Return 0
    End Function

    ''' <summary>The area's note indices, read by position: a For Each on the VB Collection would
    ''' register its enumerator in it, which is not safe while BackgroundWorker1 reads it too.</summary>
    Public Function AreaNotes(ByVal Area As Integer) As Integer()
        Dim Notes As Collection = colAreaNotesIndex(Area)
        Dim Indices(Notes.Count - 1) As Integer
        For k As Integer = 1 To Notes.Count
            Indices(k - 1) = Notes(k)
        Next
        Return Indices
    End Function

    ''' <summary>The note (or rest) of the voice in the area, 0 for none.</summary>
    Public Function VoiceNote(ByVal Area As Integer, ByVal Voice As Short) As Integer
        For Each i As Integer In AreaNotes(Area)
            If cNote.Voice(i) = Voice Then Return i
        Next
        Return 0
    End Function

    ''' <summary>The untied note of the same voice and pitch that a tie from NoteIndex can join:
    ''' Side 0 in the next area, Side 1 in the previous one; 0 for none.</summary>
    Public Function Combine_Note(ByVal NoteIndex As Integer, ByVal Side As Short) As Integer
        Dim Area As Integer = cNote.Area(NoteIndex) + If(Side = 0, 1, -1)
        If cNote.PitchNumber(NoteIndex) = 0 Or Area < 1 Or Area > Score.AreaCount Then Return 0
        Dim i As Integer = VoiceNote(Area, cNote.Voice(NoteIndex))
        If i > 0 AndAlso cNote.PitchNumber(i) = cNote.PitchNumber(NoteIndex) AndAlso cNote.TieIndex(i) = 0 Then Return i
        Return 0
    End Function

    ''' <summary>Counts the area's notes ("NoteCount"), its pitched notes ("PitchNoteCount") or its
    ''' rests ("RestCount").</summary>
    Public Function CurrentArea(ByVal Area As Integer, ByVal Count As String) As Short
        Dim n As Short
        For Each i As Integer In AreaNotes(Area)
            Select Case Count
                Case "NoteCount"
                    n += 1
                Case "PitchNoteCount"
                    If cNote.PitchNumber(i) > 0 Then n += 1
                Case "RestCount"
                    If cNote.PitchNumber(i) = 0 Then n += 1
            End Select
        Next
        Return n
    End Function

    ''' <summary>Whether the voice has a note or rest in the area.</summary>
    Public Function CurrentArea(ByVal Area As Integer, ByVal Voice As Integer) As Boolean
        Return VoiceNote(Area, Voice) > 0
    End Function

    ''' <summary>Whether a voice of the area sounds chord tone Interval (1, 3, 5, 7) of the chord.</summary>
    Public Function CurrentArea(ByVal Area As Integer, ByVal ChordIndex As Integer, ByVal Interval As Integer) As Boolean
        Dim cc As Chord = cChord.GetChord(ChordIndex)
        Dim ScoreTone As Short = Score.Tonality(Area) * 7 - (-Score.IsMinor(Area)) * 3
        For Each i As Integer In AreaNotes(Area)
            If cNote.PitchNumber(i) > 0 AndAlso (cNote.PitchNumber(i) + 60 - ScoreTone) Mod 12 = cc(Interval) Then Return True
        Next
        Return False
    End Function

    ''' <summary>True when the area and area + Direction hold the same four pitches.</summary>
    Public Function SameNext(ByVal Area As Integer, ByVal Direction As Integer) As Boolean
        Dim Other As Integer = Area + Direction
        If Other < 1 Or Other > Score.AreaCount Then Return False
        For Voice As Short = 1 To 4
            Dim i As Integer = VoiceNote(Area, Voice)
            Dim j As Integer = VoiceNote(Other, Voice)
            If i = 0 Or j = 0 Then Return False
            If cNote.PitchNumber(i) <> cNote.PitchNumber(j) Or cNote.PitchNumber(i) = 0 Then Return False
        Next
        Return True
    End Function

    ''' <summary>True when the score's Copyright names the current user.</summary>
    Public Function CreatorsID(ByVal Copyright As String) As Boolean
        Return Copyright <> "" AndAlso Copyright = Environment.UserName
    End Function

    ''' <summary>
    ''' Lays the score out for the current Score: sizes picScore, draws the grand staves system by
    ''' system on flagScore, and creates and wires each area's chord label, chord box, key box, key
    ''' label and position marker. With Bars = 0 it leaves an empty surface. IsNew starts afresh.
    ''' </summary>
    Public Sub Score_Initialize(ByVal cpb As PictureBox, ByVal IsNew As Boolean)
        For Each col As Collection In {colChordLabel, colChordBox, colKeyBox, colKeyLabel, collblPos}
            For Each c As Control In col
                fMain.Controls.Remove(c)
                c.Dispose()
            Next
            col.Clear()
        Next
        If IsNew Then
            fMessage.Clear_Correct(True)
            colNotes.Clear()
            colSharpFlat.Clear()
            colCorrect.Clear()
            fMessage.ReMake_Message()
            CurNoteIndex = 0
            CurInsertArea = 0
            mClickIndex = 0
            StartPlayArea = 1
            fMain.CurPosIndex = 0
            fMain.CorrectDisplay = 0
            BuildTonality(Score.Tonality(0), Score.IsMinor(0))
        End If
        colAreaNotesIndex.Clear()
        ReDim ArrayAreaChord(Score.AreaCount, 2)
        ReDim ArrayLabelPos(Score.AreaCount, 1)
        fMain.AutoScrollPosition = New Point(0, 0)
        Dim BarWidth As Integer = Math.Max(1, AreasPerBar()) * AreaWidth
        Dim Width As Integer = Math.Max(fMain.ClientSize.Width - SystemInformation.VerticalScrollBarWidth, LeftMargin + BarWidth + 10)
        AreasPerSystem = Math.Max(1, (Width - LeftMargin - 10) \ BarWidth) * Math.Max(1, AreasPerBar())
        Dim Systems As Integer = If(Score.AreaCount = 0, 0, (Score.AreaCount - 1) \ AreasPerSystem + 1)
        cpb.SetBounds(0, 0, Width, Math.Max(fMain.ClientSize.Height, Systems * SystemHeight + 10))
        flagScore = New Bitmap(cpb.Width, cpb.Height)
        flagGraphics = Graphics.FromImage(flagScore)
        flagGraphics.Clear(Color.White)
        Dim HeadFont As New Font(FontFamily.GenericSerif, 20, FontStyle.Bold)
        For Steps As Integer = 0 To Systems - 1
            flagGraphics.DrawLine(Pens.Black, LeftMargin - 60, PositionY(49, Steps), LeftMargin - 60, PositionY(11, Steps))
            For Line As Integer = 0 To 4
                For Each Bottom As Short In {11, 41}
                    flagGraphics.DrawLine(Pens.Black, LeftMargin - 60, PositionY(Bottom + Line * 2, Steps), LeftMargin, PositionY(Bottom + Line * 2, Steps))
                Next
            Next
            flagGraphics.DrawString("G", HeadFont, Brushes.Black, LeftMargin - 58, PositionY(47, Steps) - 4)
            flagGraphics.DrawString("F", HeadFont, Brushes.Black, LeftMargin - 58, PositionY(19, Steps) - 4)
            DrawKeySignature(Score.Tonality(Steps * AreasPerSystem + 1), Steps)
        Next
        Dim LabelFont As New Font(fMain.Font.Name, 8)
        For Area As Integer = 1 To Score.AreaCount
            colAreaNotesIndex.Add(New Collection)
            Dim Top As Integer = CInt(PositionY(MinPosition, AreaSystem(Area)))
            Dim Left As Integer = AreaLeft(Area)
            Dim cblChord As New ChordLabel With {.Area = Area, .Index = Area, .Bar = Note.GetBar(Area),
                .Beat = ((Area - 1) Mod AreasPerBar()) \ Score.Resolution + 1, .DefaultWidth = AreaWidth - 2, .DefaultLeft = Left + 1,
                .Tag = 0, .Font = LabelFont, .TextAlign = ContentAlignment.MiddleCenter, .BackColor = clrChordDefault,
                .ContextMenuStrip = fMain.BreakContextMenuStrip}
            cblChord.SetBounds(Left + 1, Top + 30, AreaWidth - 2, 16)
            AddHandler cblChord.MouseClick, AddressOf fMain.ChordLabel_Click
            AddHandler cblChord.MouseEnter, AddressOf fMain.ChordLabel_MouseEnter
            AddHandler cblChord.MouseLeave, AddressOf fMain.ChordLabel_MouseLeave
            Dim cpbBox As New ChordBox With {.Area = Area, .Index = Area, .Visible = False, .DropDownStyle = ComboBoxStyle.DropDownList}
            cpbBox.SetBounds(Left - 10, Top + 28, AreaWidth + 20, 20)
            AddHandler cpbBox.MouseLeave, AddressOf fMain.ChordBox_MouseLeave
            AddHandler cpbBox.DropDownClosed, AddressOf fMain.ChordBox_DropDownClosed
            Dim cpbKey As New ComboBox With {.Tag = Area, .Visible = False, .DropDownStyle = ComboBoxStyle.DropDownList}
            cpbKey.SetBounds(Left - 10, Top + 28, AreaWidth + 20, 20)
            AddHandler cpbKey.MouseLeave, AddressOf fMain.KeyBox_MouseLeave
            AddHandler cpbKey.DropDownClosed, AddressOf fMain.KeyBox_DropDownClosed
            Dim clbKey As New Label With {.Visible = False, .Font = New Font(LabelFont, FontStyle.Bold), .ForeColor = Color.DarkBlue}
            clbKey.SetBounds(Left + 1, Top + 12, AreaWidth - 2, 16)
            Dim cblPos As New ScoreLabel With {.Tag = Area, .BackColor = Color.Ivory, .BorderStyle = BorderStyle.FixedSingle,
                .Font = LabelFont, .TextAlign = ContentAlignment.MiddleCenter, .ImageAlign = ContentAlignment.MiddleCenter}
            cblPos.SetBounds(CInt(NotesAreaX(Area)) - 4, Top + 50, 8, If((Area + Score.Resolution - 1) Mod Score.Resolution > 0, 6, 8))
            ArrayLabelPos(Area, 0) = cblPos.Left
            ArrayLabelPos(Area, 1) = cblPos.Top
            AddHandler cblPos.MouseEnter, AddressOf fMain.lblPos_Enter
            AddHandler cblPos.MouseLeave, AddressOf fMain.lblPos_Leave
            AddHandler cblPos.MouseClick, AddressOf fMain.lblPos_Click
            colChordLabel.Add(cblChord)
            colChordBox.Add(cpbBox)
            colKeyBox.Add(cpbKey)
            colKeyLabel.Add(clbKey)
            collblPos.Add(cblPos)
            For Each c As Control In New Control() {cblChord, cpbBox, cpbKey, clbKey, cblPos}
                fMain.Controls.Add(c)
                c.BringToFront()
            Next
            Note.Area_ReDraw(Area)
        Next
        cpb.BackgroundImage = flagScore
        cpb.Invalidate()
    End Sub

    ''' <summary>Draws the key signature at the start of a system, on both staves.</summary>
    Private Sub DrawKeySignature(ByVal Tonality As Short, ByVal Steps As Integer)
        Dim SharpPositions() As Short = {49, 46, 50, 47, 44, 48, 45}
        Dim FlatPositions() As Short = {45, 48, 44, 47, 43, 46, 42}
        Dim SignFont As New Font(FontFamily.GenericSansSerif, 10, FontStyle.Bold)
        For k As Integer = 0 To Math.Abs(Tonality) - 1
            Dim Position As Short = If(Tonality > 0, SharpPositions(k), FlatPositions(k))
            For Each Staff As Short In {0, 32}
                flagGraphics.DrawString(If(Tonality > 0, "#", "b"), SignFont, Brushes.Black, LeftMargin - 38 + k * 5, PositionY(Position - Staff, Steps) - 9)
            Next
        Next
    End Sub
End Module
