Public Class frmMain
    ''' <summary>
    ''' Area whose position marker picScore_MouseMove has enlarged, or 0 when no marker is enlarged;
    ''' every path that restores a marker sets it back to 0.
    ''' </summary>
    Public CurPosIndex As Integer
    ''' <summary>
    ''' Position in colCorrect last shown by F9 in frmMain_KeyDown; it returns to 0 after the last
    ''' enabled entry, so the next press starts from the beginning.
    ''' </summary>
    Public CorrectDisplay As Integer
    ''' <summary>
    ''' Receives the pitch name under the cursor; picScore_MouseMove points it at an area's
    ''' collblPos marker when the pointer enters an empty spot of an area whose chord box is
    ''' enabled.
    ''' </summary>
    Private CurPosLabel As New Label
    ''' <summary>
    ''' X of the pressed note, or of the press point for a new note, held through a drag so
    ''' Note.MouseMove keeps the note in one column; picScore_MouseUp clears it.
    ''' </summary>
    Private DownX As Integer
    ''' <summary>
    ''' Area read by the background check and later by TimerCorrect_Tick; Correct, both drop-down
    ''' close handlers and the completed handler set it, so the timer corrects whichever area was
    ''' set last.
    ''' </summary>
    Private CorrectArea As Integer
    ''' <summary>
    ''' Areas queued by Correct while the worker is busy, checked in turn once it is done.
    ''' </summary>
    Private PendingCorrectArea As New Queue(Of Integer)
    ''' <summary>
    ''' Modifier flags set in frmMain_KeyDown and cleared in frmMain_KeyUp; IsShift turns a
    ''' chord-label click into the key box, and IsCtrl lets clicks act on locked notes.
    ''' </summary>
    Private IsShift As Boolean
    Private IsCtrl As Boolean
    Private IsAlt As Boolean
    ''' <summary>
    ''' Notes recoloured by GetAreaChord while a chord label is hovered; ChordLabel_MouseLeave
    ''' paints them back and then empties the list.
    ''' </summary>
    Private colColorNotesIndex As New Collection
    Private CheckNotePitchResult As Boolean
    ''' <summary>
    ''' Selected position of the chord or key box when it opened; ChordBox_DropDownClosed marks the
    ''' score edited only when the closing selection differs from it.
    ''' </summary>
    Private SelBoxIndex As Short
    Private StartX As Integer
    Private StartY As Integer

    Sub New()
        MyClass.InitializeComponent()
    End Sub

    ''' <summary>
    ''' Walks the chord labels backward from Area - 1 to 1 and reports on the first label that lies
    ''' before Area, is visible, and whose area has notes. Parm 0 gives that label's chosen chord,
    ''' or the checked chord from ArrayAreaChord column 0 when none was chosen; Parm 1 gives its
    ''' bar, 2 its area and 3 its beat. The function returns 0 when no label qualifies or Parm is
    ''' outside 0-3, because it then ends without a Return. Example: for Area 5, with label 4 hidden
    ''' and label 3 visible and holding notes, every Parm reads label 3.
    ''' </summary>
    Public Function PreChord(ByVal Area As Integer, ByVal Parm As Short) As Integer
        Dim cbl As ChordLabel
        For Area2 As Integer = Area - 1 To 1 Step -1
            cbl = colChordLabel(Area2)
            With cbl
                If .Area < Area AndAlso (.Visible And CurrentArea(.Area, "NoteCount") > 0) Then
                    Select Case Parm
                        Case 0 'ChordIndex
                            If .ChordIndex > 0 Then
                                Return .ChordIndex
                            Else
                                Return ArrayAreaChord(.Area, 0)
                            End If
                        Case 1 'Bar
                            Return .Bar
                        Case 2 'Area
                            Return .Area
                        Case 3 'Beat
                            Return .Beat
                    End Select
                    ' Reached only for a Parm outside 0-3: the search still stops at the first
                    ' qualifying label instead of looking further back.
                    Exit For
                End If
            End With
        Next
    End Function

    ''' <summary>
    ''' Appends one entry to a chord box and, in step, to colBoxItem. Index 0 starts a fresh list:
    ''' it clears colBoxItem and adds a blank item, so box position k and colBoxItem position k name
    ''' the same chord, and position 0 means no chord. Callers clear the box items themselves, and
    ''' the callers here pass Index 0 first. For any other Index the box shows the name from
    ''' fMessage.ChordName and colBoxItem keeps the chord index under the key Index.
    ''' </summary>
    Private Sub Change_ChordBox(ByVal Sender As ChordBox, ByVal ChordIndex As Integer, ByVal Index As Short)
        Dim ChordStr As String
        If Index = 0 Then
            ChordStr = ""
            colBoxItem.Clear()
        Else
            Dim cc As Chord = cChord.GetChord(ChordIndex)
            ChordStr = fMessage.ChordName(ChordIndex)
            ' The key is Index, which stays unique within one list because the callers here pass a
            ' rising loop counter.
            colBoxItem.Add(ChordIndex, Index)
        End If
        With Sender
            .Items.Add(ChordStr)
        End With
    End Sub
''' <summary>
''' Refills the chord box at BoxIndex with the chords offered for Area, and colours the label by
''' whether its chosen chord is still offered. nudChordAssistant sets the filtering. At 0 it lists
''' every chord cChord.ChordCount gives for the area. Above 0 it lists GetAreaChordCollection, or
''' only the half-cadence chord if the label is marked so. Above 1 it also drops candidates whose
''' ChordSequence from the previous chord is non-zero. Above 2 it further drops those whose sequence
''' into the next enabled label's chord is non-zero. At the end, the label's Tag receives the box
''' position of its chosen chord, which ChordLabel_Click selects.
''' </summary>
Private Sub SelectChord(ByVal Area As Integer, ByVal BoxIndex As Integer)
    Dim BoxChordIndex As Integer
    Dim NextChordSequence As Short
    Dim NextChordArea As Integer
    Dim NextChordBar As Integer
    Dim NextChordBeat As Integer
    Dim ChordBox As ChordBox = colChordBox.Item(BoxIndex)
    Dim cblChord As ChordLabel = colChordLabel.Item(BoxIndex)
    Dim IsChosenOffered As Boolean = False
    Dim GroupIndex As Short

    ' Exercises only: IsBase true (-1) gives group 4 - 3 = 1, and false gives 4; outside exercises
    ' GroupIndex stays 0.
    If Score.IsExercises Then GroupIndex = 4 + Score.IsBase(Area) * 3

    ChordBox.Items.Clear()

    With cblChord
        If fControl.nudChordAssistant.Value > 0 Then 'Advanced
            If .HalfCadence Then 'Half Cadence
                ' IsMinor true is -1 in VB arithmetic, so the half-cadence chord index is 4 in
                ' major and 4 + 1000 = 1004 in minor; HalfCadence tests the same chord.
                BoxChordIndex = 4 - 1000 * Score.IsMinor(Area)
                ' Pass 0 starts the list with the blank entry, and pass 1 adds the half-cadence
                ' chord.
                For i As Integer = 0 To 1
                    Change_ChordBox(ChordBox, BoxChordIndex, i)
                Next
                If BoxChordIndex = cblChord.ChordIndex Then
                    IsChosenOffered = True
                End If
            Else
                Dim cChordCollection As Collection = cCorrect.GetAreaChordCollection(Area, GroupIndex)
                If cChordCollection.Count > 0 Then
                    Dim NextArea As Integer
                    ' The progress bar counts candidates: it is stepped to i on each pass and
                    ' hidden after the loop.
                    With frmBase.PrgBar
                        .Maximum = cChordCollection.Count
                        .Value = 0
                        .Visible = True
                        .Invalidate()
                    End With
                    ' The loop runs from 0. On pass 0, BoxChordIndex and NextChordSequence are
                    ' still at their initial 0, so that pass adds the blank first entry through
                    ' Change_ChordBox. Passes 1 to Count test one candidate each.
                    For i As Integer = 0 To cChordCollection.Count
                        Dim ChordSequence As Short = 0
                        If i > 0 Then
                            Dim cChord As Chord = cChordCollection(i)
                            BoxChordIndex = cChord.Index

                            If fControl.nudChordAssistant.Value > 1 Then 'Assistant
                                ' PreChord rescans the labels for each value; all four describe
                                ' the same earlier label, or are 0 when no label qualifies.
                                Dim PreChord2 As Integer = PreChord(Area, 0)
                                Dim PreBar As Integer = PreChord(Area, 1)
                                Dim PreBeat As Integer = PreChord(Area, 3)
                                Dim PreArea As Integer = PreChord(Area, 2)

                                If PreChord2 > 0 Then
                                    ' A previous chord exists, so only its sequence code to this
                                    ' candidate decides.
                                    ChordSequence = cCorrect.ChordSequence(PreChord2, BoxChordIndex, PreArea, Area, PreBar, cblChord.Bar, PreBeat, cblChord.Beat)
                                Else
                                    ' With no previous chord, the candidate passes if any chord
                                    ' offered for the previous area leads into it with code 0. The
                                    ' loop stops at the first 0 and otherwise keeps the last code
                                    ' tried. In area 1, or when that area offers nothing,
                                    ' ChordSequence stays 0 and the candidate is kept.
                                    If Area > 1 Then 'Pickup bar
                                        Dim cChordCollection_PreHarmony As Collection = cCorrect.GetAreaChordCollection(PreArea, GroupIndex)
                                        If cChordCollection_PreHarmony.Count > 0 Then
                                            For i2 As Integer = 1 To cChordCollection_PreHarmony.Count
                                                Dim cChord2 As Chord = cChordCollection_PreHarmony(i2)
                                                Dim BoxChordIndex2 As Integer = cChord2.Index
                                                ChordSequence = cCorrect.ChordSequence(BoxChordIndex2, BoxChordIndex, PreArea, Area, PreBar, cblChord.Bar, PreBeat, cblChord.Beat)
                                                If ChordSequence = 0 Then Exit For
                                            Next
                                        End If
                                    End If
                                End If
                            End If

                            If fControl.nudChordAssistant.Value > 2 Then
                                ' Only candidates that passed the previous-chord test are checked
                                ' against the following chord; a failed candidate keeps its
                                ' non-zero code and is dropped.
                                If ChordSequence = 0 Then
                                    Dim AreaChordSequence As Short = 0
                                    Dim ChordIndex2 As Integer = 0
                                    Dim NextColbl As ChordLabel
                                    ' Finds the first later label whose chord box is enabled; that
                                    ' label's chord, area, bar and beat describe the following
                                    ' chord.
                                    For NextArea = BoxIndex + 1 To Score.AreaCount
                                        NextColbl = colChordLabel.Item(NextArea)
                                        If NextColbl.EnabledChordBox Then
                                            ChordIndex2 = NextColbl.ChordIndex
                                            NextChordArea = NextColbl.Area
                                            NextChordBar = NextColbl.Bar
                                            NextChordBeat = NextColbl.Beat
                                            Exit For
                                        End If
                                    Next
                                    ' If that label has a chosen chord, it is tested directly.
                                    ' Otherwise the candidate is kept when any chord offered for
                                    ' that area follows it with code 0, as for the previous area
                                    ' above.
                                    If ChordIndex2 > 0 Then
                                        AreaChordSequence = cCorrect.ChordSequence(BoxChordIndex, ChordIndex2, Area, NextChordArea, cblChord.Bar, NextChordBar, cblChord.Beat, NextChordBeat)
                                    Else
                                        Dim cChordCollection_Next As Collection = cCorrect.GetAreaChordCollection(NextChordArea, GroupIndex)
                                        If cChordCollection_Next.Count > 0 Then
                                            For i3 As Integer = 1 To cChordCollection_Next.Count
                                                Dim cChord3 As Chord = cChordCollection_Next(i3)
                                                ChordIndex2 = cChord3.Index
                                                AreaChordSequence = cCorrect.ChordSequence(BoxChordIndex, ChordIndex2, Area, NextChordArea, cblChord.Bar, NextChordBar, cblChord.Beat, NextChordBeat)
                                                If AreaChordSequence = 0 Then Exit For
                                            Next
                                        End If
                                    End If
                                    NextChordSequence = AreaChordSequence
                                Else
                                    NextChordSequence = ChordSequence
                                End If
                            Else
                                ' Below level 3 only the previous-chord code decides, and at level
                                ' 1 that code stays 0, so every candidate is kept.
                                NextChordSequence = ChordSequence
                            End If
                        End If
                        ' A sequence code of 0 keeps the candidate.
                        ' The box item and the colBoxItem entry are added together, so skipped
                        ' candidates leave no gap in either.
                        If NextChordSequence = 0 Then
                            Change_ChordBox(ChordBox, BoxChordIndex, i)
                            ' IsChosenOffered is also set when the chord already chosen is still
                            ' offered. The colour below is then 1, and 4 when a chosen chord was
                            ' filtered out.
                            If BoxChordIndex > 0 And BoxChordIndex = cblChord.ChordIndex Then
                                IsChosenOffered = True
                            End If
                        End If
                        frmBase.PrgBar.Value = i
                    Next
                    frmBase.PrgBar.Visible = False
                End If
            End If

            'Color
            If IsChosenOffered Then
                AreaChordColor(Area, 1)
            Else
                ' A label with no chosen chord keeps its current colour when nothing matched.
                If .ChordIndex > 0 Then
                    AreaChordColor(Area, 4)
                End If
            End If
        Else
            ' Assistant off: every chord that cChord.ChordIndex gives for the area is listed.
            ' Position 0 is the blank entry, because BoxChordIndex is still 0 on the first pass.
            Dim ChordCount As Integer = cChord.ChordCount(Area)
            For i As Integer = 0 To ChordCount
                If i > 0 Then
                    BoxChordIndex = cChord.ChordIndex(i, Area)
                End If
                Change_ChordBox(ChordBox, BoxChordIndex, i)
            Next
        End If

        ' Stores the box position of the chosen chord in Tag; if that chord is not in the list,
        ' Tag keeps its previous value.
        If .ChordIndex > 0 Then
            For I As Integer = 1 To colBoxItem.Count
                If .ChordIndex = colBoxItem.Item(I) Then
                    .Tag = I
                    Exit For
                End If
            Next
        End If
    End With
End Sub

    ''' <summary>
    ''' Queues a chord check for the area of the note. The timer is stopped so any pending full
    ''' correction waits for this check. If the worker is busy, the area waits in PendingCorrectArea.
    ''' </summary>
    Public Sub Correct(ByVal Index As Integer)
        TimerCorrect.Enabled = False
        frmBase.Message("", Color.Black, False)
        ' Only a note whose voice is above 0 starts a check.
        If cNote.Voice(Index) > 0 Then
            If Not BackgroundWorker1.IsBusy Then
                ' CorrectArea must be set before RunWorkerAsync because DoWork reads it, and it
                ' must not change while the worker runs, which is why a busy worker sends the area
                ' to the queue instead.
                CorrectArea = cNote.Area(Index)
                BackgroundWorker1.RunWorkerAsync()
            Else
                PendingCorrectArea.Enqueue(cNote.Area(Index))
            End If
        End If
    End Sub
''' <summary>
''' Returns the checked chord index of Area (ArrayAreaChord column 0) after updating the label's
''' text and colour. A chosen chord that equals the checked one gets colour 2, one that differs gets
''' 3, and one with no checked chord gets 4; with no chosen chord, the stored status colour is used.
''' With IsDisplay true, as ChordLabel_MouseEnter calls it, the area's notes are also painted by
''' their role in the checked chord. Painted notes go into colColorNotesIndex so
''' ChordLabel_MouseLeave can restore them.
''' </summary>
Public Function GetAreaChord(ByVal Area As Integer, ByVal IsDisplay As Boolean) As Integer
    Dim cblChord As ChordLabel = colChordLabel.Item(Area)
    Dim ChordIndex As Integer = ArrayAreaChord(Area, 0)
    With cblChord
        Dim MusicInterval() As Short
        Dim NotesAreaChord() As Short
        If .ChordIndex > 0 Then
            .Text = fMessage.ChordName(ChordIndex)
            fChord.ChordBuild(.ChordIndex, .Area)
            If .ChordIndex <> ChordIndex Then
                If ChordIndex > 0 Then
                    AreaChordColor(Area, 3)
                    .Text = fMessage.ChordName(ChordIndex)
                Else
                    AreaChordColor(Area, 4)
                End If
            Else
                AreaChordColor(Area, 2)
                .Text = fMessage.ChordName(ChordIndex)
            End If
        Else
            If ChordIndex > 0 Then
                AreaChordColor(Area, ArrayAreaChord(Area, 2))
                .Text = fMessage.ChordName(ChordIndex)
                fChord.ChordBuild(ChordIndex, .Area)
            End If
        End If
        If IsDisplay AndAlso ChordIndex > 0 Then
            ' IsMinor true is -1, so ScoreTone is Tonality × 7 in major and Tonality × 7 - 3 in
            ' minor; Tonality 2 gives 14 or 11.
            Dim ScoreTone As Short = Score.Tonality(Area) * 7 - (-Score.IsMinor(Area)) * 3
            Dim cc As Chord = cChord.GetChord(ChordIndex)
            Dim cpb As PictureBox = picScore
            Dim cblArea As Integer = Area
            ' Maps the chord's inversion to the colour of the note matching cc(0): Invert 0 gives
            ' 1, 1 gives 3, 2 gives 5, 3 gives 7 and 4 gives 2.
            MusicInterval = {1, 3, 5, 7, 2}
            ' Indexed by voice 1-4, with slot 0 unused; it holds the first pitch found for each
            ' voice.
            ReDim NotesAreaChord(4)
            ' Starts at Area and steps back one area at a time while some voice still lacks a
            ' pitch, so notes held over from earlier areas are coloured too. It stops once all
            ' four voices have a pitch or area 1 has been scanned.
            While cblArea > 0
                For i As Integer = 1 To colAreaNotesIndex(cblArea).Count
                    Dim cblArea_Note As Integer = colAreaNotesIndex(cblArea).Item(i)
                    Dim cblVoice As Short = cNote.Voice(cblArea_Note)
                    If cblVoice > 0 Then
                        ' A voice is coloured from the first note found for it, and later notes of
                        ' that voice are skipped; scanning runs from Area backward, so the nearest
                        ' note wins.
                        If NotesAreaChord(cblVoice) = 0 Then
                            NotesAreaChord(cblVoice) = cNote.PitchNumber(cblArea_Note)
                            ' Adding 60 keeps the left operand positive for usual pitches, since
                            ' VB's Mod keeps the sign of the dividend. For example, pitch 64 with
                            ' ScoreTone 14 gives (64 + 60 - 14) Mod 12 = 2.
                            Dim PitchClass As Short = (NotesAreaChord(cblVoice) + 60 - ScoreTone) Mod 12
                            ' The note matching cc(0) takes the colour picked by the chord's
                            ' inversion through MusicInterval (Invert 1 gives colour 3). A match
                            ' at k 1-8 takes colour k, and a note matching nothing keeps PitchClass >=
                            ' 0 and is painted red below.
                            For k As Integer = 0 To 8
                                If k = 0 Then
                                    If cc(0) = PitchClass Then
                                        Note.ChangeNotesColor(cblArea_Note, fChord.ChordColor((MusicInterval(cc.Invert))), cpb)
                                        colColorNotesIndex.Add(cblArea_Note)
                                        PitchClass = -1
                                        Exit For
                                    End If
                                Else
                                    If cc(k) = PitchClass Then
                                        Note.ChangeNotesColor(cblArea_Note, fChord.ChordColor(k), cpb)
                                        colColorNotesIndex.Add(cblArea_Note)
                                        PitchClass = -1
                                        Exit For
                                    End If
                                End If
                            Next

                            If PitchClass >= 0 Then
                                Note.ChangeNotesColor(cblArea_Note, Brushes.Red, cpb)
                                colColorNotesIndex.Add(cblArea_Note)
                            End If
                        End If
                    End If
                Next
                Dim j As Integer
                ' Checks voices 1-4 in order: the first empty voice moves the scan to the previous
                ' area, and reaching j = 4 with a pitch ends the scan.
                For j = 1 To 4
                    If NotesAreaChord(j) = 0 Then
                        cblArea -= 1
                        Exit For
                    ElseIf j = 4 Then
                        Exit While
                    End If
                Next
            End While
            ' Reassigning flagScore as the background and invalidating makes picScore repaint with
            ' the new note colours.
            cpb.BackgroundImage = flagScore
            cpb.Invalidate()
        End If
    End With
    Return ChordIndex
End Function
''' <summary>
''' Decides the chord status of Area and stores it in ArrayAreaChord: column 0 gets the checked
''' chord index, column 1 gets 0 or -1, and column 2 gets the code AreaChordColor displays. Only an
''' area with four pitched notes, or four rests, is checked; any other area ends with status 0 and
''' returns False. The function also returns False for a chosen chord that no check confirms, and
''' for an empty result that no fallback fills. Otherwise it returns True, and callers then start
''' TimerCorrect.
''' </summary>
Public Function CheckNotePitch(ByVal Area As Integer) As Boolean
    Dim NChordCheck As Short
    
    Dim CurrentPitchCount As Short = CurrentArea(Area, "PitchNoteCount")
    Dim CurrentRestCount As Short = CurrentArea(Area, "RestCount")
    Dim HalfArea As Integer = 0
    Dim cblChord As ChordLabel
    Dim CheckChordIndex As Short

    ' An area with no pitched notes is judged by its rests, so four rests still go through the
    ' full check.
    If CurrentPitchCount = 0 Then CurrentPitchCount = CurrentRestCount

    cblChord = colChordLabel.Item(Area)

    With cblChord
        If CurrentPitchCount = 4 Then
            If Area > 1 Then
                ' When SameNext(Area, -1) is true, all three columns are copied from the previous
                ' area and the chord check is skipped.
                If SameNext(Area, -1) Then
                    ArrayAreaChord(Area, 1) = ArrayAreaChord(Area - 1, 1)
                    ArrayAreaChord(Area, 0) = ArrayAreaChord(Area - 1, 0)
                    ArrayAreaChord(Area, 2) = ArrayAreaChord(Area - 1, 2)
                    Return True
                End If
            End If
            CheckChordIndex = cCorrect.CheckChord(cblChord.ChordIndex, cblChord.Area)

            ' With NotHarmony set, a found chord is narrowed further. It is dropped if
            ' AreaChordSequence rejects it. Otherwise, unless UserPlus.ChangeChordOffBeat is set,
            ' an area whose OnBeat is above 1 must keep the group of the previous area's chord. An
            ' on-beat chord with Tensions 7 that fails CurrentArea(Area, chord, 5) is held in
            ' HalfArea as a last fallback.
            If CheckChordIndex > 0 And ScorePlus.NotHarmony Then
                If Not cCorrect.AreaChordSequence(Area, CheckChordIndex) Then
                    CheckChordIndex = 0
                ElseIf Not UserPlus.ChangeChordOffBeat Then
                    Dim BarOnBeat As Short = cCorrect.OnBeat(Area)
                    Dim cc As Chord = cChord.GetChord(CheckChordIndex)
                    If BarOnBeat > 1 Then
                        Dim cChordIndex As Integer = ArrayAreaChord(Area - 1, 0)
                        If cChordIndex > 0 Then
                            Dim cChord2 As Chord = cChord.GetChord(cChordIndex)
                            If Not cChord2.Group = cc.Group Then
                                CheckChordIndex = 0
                            End If
                        End If
                    Else
                        If cc.Tensions = 7 And Not CurrentArea(Area, CheckChordIndex, 5) Then
                            HalfArea = CheckChordIndex
                            CheckChordIndex = 0
                        End If
                    End If
                End If
            End If
            ' Status codes: 2 means the chosen chord equals the found one, 3 that both exist but
            ' differ, 4 that a chord is chosen but none found, 1 that a chord is found but none
            ' chosen, and 5 that neither exists. NChordCheck 1 and 2 mark the two empty results;
            ' an all-rest area keeps NChordCheck 0.
            If .ChordIndex > 0 Then
                If .ChordIndex = CheckChordIndex Then
                    ArrayAreaChord(Area, 2) = 2
                    NChordCheck = 0
                Else
                    If CheckChordIndex > 0 Then
                        ArrayAreaChord(Area, 2) = 3
                        NChordCheck = 0
                    Else
                        ArrayAreaChord(Area, 2) = 4
                        NChordCheck = 1
                    End If
                End If
            Else
                If CheckChordIndex > 0 Then
                    ArrayAreaChord(Area, 2) = 1
                    NChordCheck = 0
                Else
                    ArrayAreaChord(Area, 2) = 5
                    If CurrentRestCount < 4 Then NChordCheck = 2
                End If
            End If
            ' Column 1 is reset to 0 so ChordLabel_Click builds the ordinary list; the fallbacks
            ' below set it to -1.
            ArrayAreaChord(Area, 0) = CheckChordIndex
            ArrayAreaChord(Area, 1) = 0
        Else
            ArrayAreaChord(Area, 2) = 1
            NChordCheck = 0
        End If
        Select Case CurrentPitchCount

            Case 4
                ' Fallbacks run only when no chord was found and none is chosen (NChordCheck 2); a
                ' chosen chord that no check confirms falls through to False.
                If NChordCheck > 0 Then
                    If .ChordIndex = 0 Then
                        If ScorePlus.InternalChange Then
                            ' IChangeCheckArea (status 6) is tried before NHarmonyCheckArea
                            ' (status 7), which is tried before the held HalfArea chord (status
                            ' 1). The latter two are reached only with InternalChange set.
                            Dim ChangeChordIndex As Integer = cCorrect.IChangeCheckArea(Area)
                            If ChangeChordIndex > 0 Then
                                ArrayAreaChord(Area, 2) = 6
                                ArrayAreaChord(Area, 0) = ChangeChordIndex
                                ArrayAreaChord(Area, 1) = -1
                                Return True
                            End If
                            If ScorePlus.NotHarmony Then
                                Dim NotHarmonyChordIndex As Integer = cCorrect.NHarmonyCheckArea(Area)
                                If NotHarmonyChordIndex > 0 Then
                                    ArrayAreaChord(Area, 2) = 7
                                    ArrayAreaChord(Area, 0) = NotHarmonyChordIndex
                                    ArrayAreaChord(Area, 1) = -1
                                    Return True
                                Else
                                    If HalfArea > 0 Then
                                        ArrayAreaChord(Area, 2) = 1
                                        ArrayAreaChord(Area, 0) = HalfArea
                                        ArrayAreaChord(Area, 1) = 0
                                        Return True
                                    End If
                                End If
                            End If
                        End If
                    End If
                Else
                    Return True
                End If
            Case Else
                ' Areas without four notes or four rests end with status 0, which AreaChordColor
                ' shows as case 0.
                ArrayAreaChord(Area, 2) = 0
        End Select
    End With
    Return False
End Function
''' <summary>
''' Shows status CheckNum (0-7, as stored by CheckNotePitch) on Area's chord label and position
''' marker. Text is green for 0 and 1, blue-violet for 2, magenta for 3-5, and clrIChange or
''' clrUnHarmony for 6 and 7, with a tooltip for 3-7. The marker is ivory for 0, orange for 4 and 5,
''' the text colour for 6 and 7, and clrlblPos otherwise. CheckForeColor keeps the colour so the
''' hover handlers can restore it; a code outside 0-7 changes no colour.
''' </summary>
Public Sub AreaChordColor(ByVal Area As Integer, ByVal CheckNum As Short)
    Dim clrIndexNChord As Color = Color.Magenta
    Dim clrIndexChord As Color = Color.Green
    Dim clrAdd As Color = Color.BlueViolet
    Dim cblChord As ChordLabel = colChordLabel.Item(Area)
    Dim cblPicture As Label = collblPos.Item(Area)
    With cblChord
        Select Case CheckNum
            Case 0
                .ForeColor = clrIndexChord
                .CheckForeColor = clrIndexChord
                ToolTip1.SetToolTip(cblChord, "")
                cblPicture.BackColor = Color.Ivory
            Case 1
                .ForeColor = clrIndexChord
                .CheckForeColor = clrIndexChord
                ToolTip1.SetToolTip(cblChord, "")
                cblPicture.BackColor = clrlblPos
            Case 2
                .ForeColor = clrAdd
                .CheckForeColor = clrAdd
                ToolTip1.SetToolTip(cblChord, "")
                cblPicture.BackColor = clrlblPos
            Case 3
                .ForeColor = clrIndexNChord
                .CheckForeColor = clrIndexNChord
                ToolTip1.SetToolTip(cblChord, fMessage.StringWord(493))
                cblPicture.BackColor = clrlblPos
            Case 4
                .ForeColor = clrIndexNChord
                .CheckForeColor = clrIndexNChord
                ToolTip1.SetToolTip(cblChord, fMessage.StringWord(349))
                cblPicture.BackColor = Color.Orange
            Case 5
                .ForeColor = clrIndexNChord
                .CheckForeColor = clrIndexNChord
                ToolTip1.SetToolTip(cblChord, fMessage.StringWord(350))
                cblPicture.BackColor = Color.Orange
            Case 6
                .ForeColor = clrIChange
                .CheckForeColor = clrIChange
                ToolTip1.SetToolTip(cblChord, fMessage.StringWord(601))
                cblPicture.BackColor = clrIChange
            Case 7
                .ForeColor = clrUnHarmony
                .CheckForeColor = clrUnHarmony
                ToolTip1.SetToolTip(cblChord, fMessage.StringWord(602))
                cblPicture.BackColor = clrUnHarmony
        End Select
        ' Text precedence: the chosen chord's name comes first. The checked chord's name replaces
        ' it only when DisplayChord is on or the current note lies in this area. With no checked
        ' chord the text is cleared, even if a chord was chosen.
        If .ChordIndex > 0 Then .Text = fMessage.ChordName(.ChordIndex)
        If ArrayAreaChord(Area, 0) > 0 Then
            If UserPlus.DisplayChord Then
                .Text = fMessage.ChordName(ArrayAreaChord(Area, 0))
            ElseIf CurNoteIndex > 0 AndAlso cNote.Area(CurNoteIndex) = Area Then
                .Text = fMessage.ChordName(ArrayAreaChord(Area, 0))
            End If
        Else
            .Text = ""
        End If
    End With
End Sub
    ''' <summary>
    ''' Opens the editor behind a chord label while nothing is playing; locked labels ignore clicks.
    ''' A plain left click swaps the label for its chord box. The box is filled by SelectChord or,
    ''' when ArrayAreaChord column 1 is -1, by GetAreaChordCollectionNH from the four voices' pitch
    ''' classes. Shift with a left click opens the key box instead, when ScorePlus.ChangeKey is set.
    ''' Without a licence a message is shown, unless Score.ID equals the fixed value tested.
    ''' </summary>
    Public Sub ChordLabel_Click(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ChordLabel.Click
        If Not fIndicator.lblPlay.Visible Then
            If (IsLicense = True AndAlso Not fIndicator.lblPlay.Visible) Then
                Dim cblChord As ChordLabel = CType(sender, ChordLabel)
                Dim cpbBox As ChordBox
                Dim cblArea As Integer
                If Not (cblChord.Locked) Then
                    If e.Button = Windows.Forms.MouseButtons.Left AndAlso Not IsShift Then
                        Cursor = Cursors.WaitCursor
                        ' The label stays hidden while its box is shown; ChordBox_MouseLeave shows
                        ' it again and hides the box.
                        cblChord.Visible = False
                        cblChord.SendToBack()
                        cpbBox = colChordBox.Item(cblChord.Index)
                        With cpbBox
                            .BringToFront()
                            cblArea = cblChord.Area
                            If ArrayAreaChord(cblArea, 1) = -1 Then
                                Dim ArrayGroupNote As Collection
                                Dim VoiceTones() As Short
                                Dim ScoreTone As Short = Score.Tonality(cblArea) * 7 - (-Score.IsMinor(cblArea)) * 3
                                ' Slots 1-4 hold each voice's pitch class relative to the key,
                                ' computed as in GetAreaChord; slot 0 is unused.
                                ReDim VoiceTones(4)
                                For I As Integer = 1 To 4
                                    VoiceTones(I) = cCorrect.GetNotePitch(cblArea, I, False)
                                    VoiceTones(I) = (VoiceTones(I) + 60 - ScoreTone) Mod 12
                                Next
                                ArrayGroupNote = cCorrect.GetAreaChordCollectionNH(cblArea, VoiceTones, 4, True)
                                .Items.Clear()
                                ' The blank entry goes in first so colBoxItem positions line up
                                ' with the box items.
                                Change_ChordBox(cpbBox, 0, 0)
                                For I As Integer = 1 To ArrayGroupNote.Count
                                    Dim cChord3 As Chord = ArrayGroupNote(I)
                                    Change_ChordBox(cpbBox, cChord3.Index, I)
                                Next
                            Else
                                SelectChord(.Area, .Index)
                            End If
                            ' Tag holds the position SelectChord found for the chosen chord, and
                            ' it is applied only if the current list has more items than that.
                            If .Items.Count > cblChord.Tag Then .SelectedIndex = cblChord.Tag
                            .DroppedDown = True
                            .Visible = True
                            SelBoxIndex = .SelectedIndex
                        End With
                    ElseIf e.Button = Windows.Forms.MouseButtons.Left AndAlso IsShift Then
                        If ScorePlus.ChangeKey Then
                            cblChord.SendToBack()
                            cblChord.Visible = False
                            ' The key box is found by the label's Index; KeyBox_DropDownClosed
                            ' reads that box's Tag as the first area to change.
                            Dim cpbKey As ComboBox = colKeyBox.Item(cblChord.Index)
                            ' With IsMinor True (-1) LastRow is 8. In major it is 8, or 14 when
                            ' MoreModulate is set. The loop is inclusive, so 9 or 15 keys follow
                            ' the blank first item.
                            Dim LastRow As Short = (8 + (Score.IsMinor(0) + 1) * 6 * Math.Abs(-ScorePlus.MoreModulate))
                            With cpbKey.Items
                                .Clear()
                                .Add("")
                                For I As Integer = 0 To LastRow
                                    ' KeyString holds one 5-character field per musical language.
                                    ' LanguageMusical 1 takes characters 5-9, and TrimEnd drops
                                    ' the padding.
                                    .Add(fIndicator.KeyString(BoxTonality(I, 0), BoxTonality(I, 1)).Substring(User.LanguageMusical * 5, 5).TrimEnd)
                                Next
                            End With
                            cpbKey.Visible = True
                            cpbKey.DroppedDown = True
                            SelBoxIndex = cpbKey.SelectedIndex
                        End If
                    End If
                    Cursor = Cursors.Default
                End If
            Else
                If Score.ID <> "LAYLA" Then
                    MessageBox.Show(fMessage.StringWord(338), fMessage.StringDisplay(20), MessageBoxButtons.OK)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Widens a chord label on hover. For an area with four pitched notes, it runs GetAreaChord
    ''' with display on, so the notes are painted by chord role. StaticCount lets only the first
    ''' entry act until ChordLabel_MouseLeave resets it to 0, so repeated MouseEnter events do not
    ''' widen the label twice.
    ''' </summary>
    Public Sub ChordLabel_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles ChordLabel.MouseEnter
        ' Also allowed without a licence for the score whose ID equals the fixed value, but not
        ' while playing.
        If (IsLicense = True OrElse Score.ID = "LAYLA") AndAlso Not fIndicator.lblPlay.Visible Then
            StaticCount += 1
            If StaticCount = 1 Then
                Dim cblChord As ChordLabel = CType(sender, ChordLabel)
                With cblChord
                    If .EnabledChordBox Then
                        .Visible = False
                        ' The label doubles in width and moves left by half its default width, so
                        ' it grows evenly about its centre: DefaultWidth 40 at DefaultLeft 100
                        ' gives width 80 at left 80.
                        .Width = (.DefaultWidth * 2)
                        .Left = (.DefaultLeft - (.DefaultWidth / 2))
                        .Font = New Font(Me.Font.Name, 9)
                        If CurrentArea(.Area, "PitchNoteCount") = 4 Then
                            If GetAreaChord(.Area, True) > 0 Then .ForeColor = .CheckForeColor
                        Else
                            If .ChordIndex > 0 Then
                                ' With fewer than four pitched notes no note is painted; a chosen
                                ' chord is only passed to the ChordBuild overload that takes
                                ' tonality and mode.
                                fChord.ChordBuild(.ChordIndex, Score.Tonality(.Area), Score.IsMinor(.Area))
                            End If
                        End If
                        .Visible = True
                        .BringToFront()
                    End If
                End With
            End If
        End If
    End Sub

    ''' <summary>
    ''' Undoes ChordLabel_MouseEnter: the label returns to its default left, width and 8-point font.
    ''' An unchosen chord's name is cleared unless DisplayChord is on or the current note lies in
    ''' this area. Each enabled note in colColorNotesIndex returns to black, or to nColorCurrent for
    ''' the current note. StaticCount is reset so the next hover acts again.
    ''' </summary>
    Public Sub ChordLabel_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles ChordLabel.MouseLeave
        If Not fIndicator.lblPlay.Visible Then
            Dim cblChord As ChordLabel = CType(sender, ChordLabel)
            With cblChord
                .Visible = False
                .Left = .DefaultLeft
                .Width = .DefaultWidth
                .Font = New Font(Me.Font.Name, 8)
                If .ChordIndex = 0 Then
                    If Not UserPlus.DisplayChord Then
                        If CurNoteIndex > 0 Then
                            If .Area <> cNote.Area(CurNoteIndex) Then
                                .Text = ""
                            End If
                        Else
                            .Text = ""
                        End If
                    End If
                Else
                    .Text = fMessage.ChordName(.ChordIndex)
                    .ForeColor = .CheckForeColor
                End If
                .Visible = True
            End With
            Dim cpb As PictureBox = picScore
            For Each NoteIndex As Integer In colColorNotesIndex
                ' Notes that are no longer enabled are not repainted, but the Clear below still
                ' drops them from the list.
                If cNote.Enabled(NoteIndex) Then
                    If NoteIndex = CurNoteIndex Then
                        Note.ChangeNotesColor(NoteIndex, nColorCurrent, cpb)
                    Else
                        Note.ChangeNotesColor(NoteIndex, Brushes.Black, cpb)
                    End If
                End If
            Next
            cpb.BackgroundImage = flagScore
            cpb.Invalidate()
            colColorNotesIndex.Clear()
            StaticCount = 0

        End If
    End Sub
    ''' <summary>
    ''' Leaving the chord box hides it and shows again the label found by the box's Index;
    ''' KeyBox_MouseLeave does the same through the key box's Tag.
    ''' </summary>
    Public Sub ChordBox_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim cpbBox As ChordBox = sender
        Dim cblChord As ChordLabel = colChordLabel.Item(cpbBox.Index)
        cblChord.Visible = True
        cpbBox.Visible = False
    End Sub
    Public Sub KeyBox_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim cpbBox As ComboBox = sender
        Dim cblChord As ChordLabel = colChordLabel.Item(cpbBox.Tag)
        cblChord.Visible = True
        cpbBox.Visible = False
    End Sub
    ''' <summary>
    ''' Applies the closing selection to the label: a position k above 0 takes colBoxItem item k as
    ''' the chosen chord, and 0 or no selection clears it. GetAreaChord then recolours the label.
    ''' When ArrayAreaChord column 1 is 0 and CheckNotePitch returns True, TimerCorrect starts a
    ''' full correction of the area.
    ''' </summary>
    Public Sub ChordBox_DropDownClosed(ByVal sender As Object, ByVal e As System.EventArgs)
        Refresh()
        Dim cpbBox As ChordBox = sender
        Dim cblChord As ChordLabel = colChordLabel.Item(cpbBox.Index)
        With cblChord
            If cpbBox.SelectedIndex > 0 Then
                .Tag = cpbBox.SelectedIndex
                .ChordIndex = colBoxItem.Item(.Tag)
                GetAreaChord(cpbBox.Area, False)
                ' The box text is set after GetAreaChord, so that call's text does not remain.
                .Text = cpbBox.SelectedItem

            Else
                .Tag = 0
                .ChordIndex = 0
                .Text = ""
                GetAreaChord(cpbBox.Area, False)
            End If
            ' Results from the -1 fallbacks of CheckNotePitch are not rechecked here.
            If ArrayAreaChord(cpbBox.Index, 1) = 0 Then
                If CheckNotePitch(.Area) Then
                    CorrectArea = .Area
                    TimerCorrect.Enabled = True
                End If
            End If
            If cpbBox.SelectedIndex <> SelBoxIndex Then SetEdit(True)
        End With
        ' Focus returns to the main form so its key handlers receive the next keys.
        fMain.Select()
    End Sub
    ''' <summary>
    ''' Changes the key from the area in the box's Tag onward. Position 0 is the blank entry, so
    ''' NewKey = SelectedIndex - 1 indexes BoxTonality, and picking the area's current key does
    ''' nothing. Following areas that share the old key take the new one and are rechecked with
    ''' CheckNotePitch. The scan stops at the first area already in the new key or in another key,
    ''' so a later key change stays in place.
    ''' </summary>
    Public Sub KeyBox_DropDownClosed(ByVal sender As ComboBox, ByVal e As System.EventArgs)
        Dim cpbKey As ComboBox = sender
        Dim clbKeyLabel As Label = colKeyLabel.Item(cpbKey.Tag)

        Dim NewKey As Short = cpbKey.SelectedIndex - 1
        If NewKey >= 0 Then
            Dim cKey As Short = BoxTonality(NewKey, 0)
            Dim cMinor As Boolean = BoxTonality(NewKey, 1)
            Dim Lang As Short = User.LanguageMusical
            ' Language 2 uses the first 5-character field of KeyString.
            If Lang = 2 Then Lang = 0
            ' The key label is shown only where the new key differs from the previous area's key,
            ' that is, where a change begins.
            If Score.Tonality(cpbKey.Tag) = cKey And Score.IsMinor(cpbKey.Tag) = cMinor Then
                Exit Sub
            ElseIf Score.Tonality(cpbKey.Tag - 1) <> cKey Or Score.IsMinor(cpbKey.Tag - 1) <> cMinor Then
                clbKeyLabel.Text = fIndicator.KeyString(cKey, cMinor).Substring(Lang * 5, 5).TrimEnd()
                clbKeyLabel.Visible = True
            Else
                clbKeyLabel.Visible = False
            End If
            Cursor = Cursors.WaitCursor
            With frmBase.PrgBar
                .Value = 0
                .Visible = True
                .Invalidate()
            End With
            Refresh()
            Dim OldTonality As Short = Score.Tonality(cpbKey.Tag)
            Dim OldMinor As Boolean = Score.IsMinor(cpbKey.Tag)
            frmBase.PrgBar.Maximum = Score.AreaCount
            ' Example: with areas 3-6 in the old key and area 7 in another, a change at area 3
            ' rewrites areas 3-6 and stops at 7.
            For Area As Integer = cpbKey.Tag To Score.AreaCount
                Dim clbChange As Label = colKeyLabel.Item(Area)
                If Score.Tonality(Area) = cKey And Score.IsMinor(Area) = cMinor Then
                    clbChange.Visible = False
                    Exit For
                Else
                    If OldTonality = Score.Tonality(Area) AndAlso OldMinor = Score.IsMinor(Area) Then
                        Score.Tonality(Area) = cKey
                        Score.IsMinor(Area) = cMinor
                        CheckNotePitch(Area)
                        frmBase.PrgBar.Value = Area
                    Else
                        Exit For
                    End If
                End If
            Next
            SetEdit(True)
            ' The starting area is checked again after the loop, and only its result starts the
            ' timer.
            If CheckNotePitch(cpbKey.Tag) Then
                CorrectArea = cpbKey.Tag
                TimerCorrect.Enabled = True
            End If
            Cursor = Cursors.Default
            frmBase.PrgBar.Visible = False
        End If
        fMain.Select()
    End Sub
    ''' <summary>
    ''' Moves the current note one staff position up or down, or nudges an unlinked rest. A note
    ''' moves only inside MinPosition-MaxPosition, not up from 28 or down from 35, and only where
    ''' BadPositionUD and BadPosition allow; each refusal beeps. An accepted move plays the new
    ''' pitch, marks the score edited and queues a chord check through Correct.
    ''' </summary>
    Private Sub MoveNotePosition(ByVal IsUp As Boolean)
        Dim cniVoice As Short = cNote.Voice(CurNoteIndex)
        If cNote.PitchNumber(CurNoteIndex) > 0 Then 'Note
            Dim cniPosition As Short = cNote.Position(CurNoteIndex)
            If IsUp Then
                If cniPosition < MaxPosition Then
                    If cniPosition = 28 Then
                        Beep()
                    Else
                        cniPosition += 1
                        If BadPositionUD(cniPosition, cNote.Area(CurNoteIndex), cniVoice) Or BadPosition(cniPosition, cNote.Area(CurNoteIndex), cniVoice) > 0 Then
                            Beep()
                            Exit Sub
                        End If
                        Note.Note_Move(CurNoteIndex, cniPosition)
                        fControl.OneNotePlay(cNote.PitchNumber(CurNoteIndex), 500)
                        SetEdit(True)
                        Correct(CurNoteIndex)
                    End If
                End If
            Else
                If cniPosition > MinPosition Then
                    If cniPosition = 35 Then
                        Beep()
                    Else
                        cniPosition -= 1
                        If BadPositionUD(cniPosition, cNote.Area(CurNoteIndex), cniVoice) Or BadPosition(cniPosition, cNote.Area(CurNoteIndex), cniVoice) > 0 Then
                            Beep()
                            Exit Sub
                        End If
                        Note.Note_Move(CurNoteIndex, cniPosition)
                        fControl.OneNotePlay(cNote.PitchNumber(CurNoteIndex), 500)
                        SetEdit(True)
                        Correct(CurNoteIndex)
                    End If
                End If
            End If
        Else 'Rest
            With cNote
                If .LinkValue(CurNoteIndex) = 0 Then
                    Dim cniSteps As Integer = .Steps(CurNoteIndex)
                    Dim cniCenter As Single = .LocationY(CurNoteIndex)
                    ' Math.Abs(cniVoice - 5) maps voice 1 to 4 and voice 4 to 1.
                    Dim cniY As Single = GetScoreY(Math.Abs(cniVoice - 5), cniSteps)
                    ' Voice parity sets the window around cniY, and a move is refused once the
                    ' centre is already past its bound. Odd voices keep the centre between cniY -
                    ' 5 and cniY + 20, and even voices between cniY - 20 and cniY + 5.
                    Dim cniUp As Single = ((cniVoice Mod 2) * 15 + 5)
                    Dim cniDown As Single = ((cniVoice Mod 2) - 1) * 15 - 5
                    ' IsUp true is -1, so MoveUD is -4 for up and 4 for down, and Position changes
                    ' by +1 or -1 below.
                    Dim MoveUD As Single = (IsUp * 2 + 1) * 4
                    If cniCenter < (cniY + cniDown) And IsUp Then
                        Exit Sub
                    ElseIf cniCenter > (cniY + cniUp) And Not IsUp Then
                        Exit Sub
                    End If
                    Note.Rest_Move(CurNoteIndex, MoveUD)
                    .Position(CurNoteIndex) -= (IsUp * 2 + 1)
                End If
            End With
        End If
    End Sub
    ''' <summary>
    ''' Handles navigation keys itself and returns True for them; any other key, and any key while
    ''' the score has no bars, gets the function's default False. With a current note, the arrows
    ''' move the selection through MoveCurrent (2 left, 4 right, 1 up, 3 down). With UpDownKeyPitch
    ''' off, Up and Down change the note's position instead. frmMain_KeyDown gives PageUp and
    ''' PageDown the opposite roles.
    ''' </summary>
    Protected Overrides Function IsInputKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
        If Score.Bars > 0 Then
            If CurNoteIndex > 0 Then
                ' The offsets 0-3 from Keys.Left are Left, Up, Right and Down. keyData
                ' includes the modifiers, so an arrow pressed with Shift or Ctrl matches none of
                ' them.
                Select Case keyData - Keys.Left
                    Case 0
                        MoveCurrent(2)
                        Return True
                    Case 1
                        If UserPlus.UpDownKeyPitch Then
                            MoveCurrent(1)
                        Else
                            MoveNotePosition(True)
                        End If
                        Return True
                    Case 2
                        MoveCurrent(4)
                        Return True
                    Case 3
                        If UserPlus.UpDownKeyPitch Then
                            MoveCurrent(3)
                        Else
                            MoveNotePosition(False)
                        End If
                        Return True
                End Select
            End If

            ' Tab moves to the next insert area; Shift+Tab and Backspace move to the previous one
            ' through the Integer overload with Preview true.
            Select Case keyData
                Case Keys.Tab
                    NextArea()
                    fMain.Select()
                    Return True
                Case Keys.Shift Or Keys.Tab
                    NextArea(True)
                    fMain.Select()
                    Return True
                Case Keys.Back
                    NextArea(True)
                    fMain.Select()
                    Return True
                Case Keys.Space
                    ' While an insert area is set, Space cycles the voice to enter, skipping
                    ' voices already in the area and stopping at the first Voice_Select that
                    ' succeeds; with no insert area it starts or stops playback.
                    If CurInsertArea > 0 Then
                        Dim cVoice As Short = fIndicator.lblVoice.Tag
                        Dim cIsBase As Short = Score.IsBase(CurInsertArea)
                        Dim NVoice As Short = Math.Abs(cIsBase) + 1
                        Dim I As Short = cVoice
                        If frmBase.FreezeToolStripBtn.Visible Then
                            For J As Integer = 1 To 4
                                ' With the freeze button visible all four voices cycle: starting
                                ' from voice 4, the order is 1, 2, 3, 4.
                                I = (I Mod 4) + 1
                                If Not CurrentArea(CurInsertArea, I) Then
                                    If frmBase.Voice_Select(I, CurInsertArea) Then
                                        Exit For
                                    End If
                                End If
                            Next
                        Else
                            For J As Integer = 1 To 3
                                ' With IsBase true NVoice is 2, and voices cycle through 2-4 (from
                                ' 4: 3, 2, 4). Otherwise they cycle through 1-3 (from 1: 2, 3, 1).
                                I = (I Mod 3) + NVoice
                                If Not CurrentArea(CurInsertArea, I) Then
                                    If frmBase.Voice_Select(I, CurInsertArea) Then
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                    Else
                        fControl.PlayStop_Music()
                    End If
                    Return True
            End Select
        End If
    End Function
    ''' <summary>
    ''' Releasing Shift or Ctrl clears the flag that frmMain_KeyDown set.
    ''' </summary>
    Private Sub frmMain_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        With e
            Select Case .KeyCode
                Case Keys.ShiftKey
                    IsShift = False
                Case Keys.ControlKey
                    IsCtrl = False
            End Select
        End With
    End Sub

    ''' <summary>
    ''' Main key handler once the score has bars. It covers function keys, modifier tracking, edits
    ''' to the current note (accidentals, tie, rest, moves) and note entry into CurInsertArea. Entry
    ''' picks a voice, turns the key into a staff position, and places a note or rest. It then moves
    ''' on to the next voice or area, depending on the user options. Each key first clears the
    ''' correction display with Clear_Correct(False).
    ''' </summary>
    Private Sub frmMain_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        If Score.Bars > 0 Then
            Dim NoteArea As Integer
            With e
                fMessage.Clear_Correct(False)
                Dim cvVoice As Short
                Select Case .KeyCode
                    Case Keys.None
                        Exit Sub
                    Case Keys.F1
                        StartPlayArea = 1
                        fControl.PlayStop_Music()
                    Case Keys.F9
                        If colCorrect.Count > 0 Then
                            ' F9 steps through colCorrect from the last shown position and
                            ' displays the next enabled entry. After the last one it clears the
                            ' display and resets CorrectDisplay. With only entries 1 and 3
                            ' enabled, successive presses show 1, then 3, then nothing.
                            For A As Integer = CorrectDisplay + 1 To colCorrect.Count
                                CorrectDisplay += 1
                                Dim cCorrect As Correct = colCorrect.Item(CorrectDisplay)
                                With cCorrect
                                    If .Enabled Then
                                        fMessage.Clear_Correct(True)
                                        fMessage.Display_Correct(.Index)
                                        Exit Sub
                                    End If
                                End With
                            Next
                            fMessage.Clear_Correct(True)
                            CorrectDisplay = 0
                        End If
                    Case Keys.Home
                        Exit Sub
                    Case Keys.End
                        Exit Sub
                    Case Keys.ShiftKey
                        IsShift = True
                        Exit Sub
                    Case Keys.ControlKey
                        IsCtrl = True
                        Exit Sub
                    Case Else
                        ' Keys that act on the current note are tried first, and each matched case
                        ' exits, so only the remaining keys reach note entry.
                        If CurNoteIndex > 0 Then
                            NoteArea = cNote.Area(CurNoteIndex)
                            Select Case .KeyCode
                                Case Keys.Back And .Shift
                                    Note.ChangeToRest(CurNoteIndex)
                                    Exit Sub
                                ' PageUp and PageDown take the roles opposite to those of the Up
                                ' and Down arrows in IsInputKey under UpDownKeyPitch.
                                Case Keys.PageUp 'Up
                                    If UserPlus.UpDownKeyPitch Then
                                        MoveNotePosition(True)
                                    Else
                                        MoveCurrent(1)
                                    End If
                                    Exit Sub
                                Case Keys.PageDown 'Down
                                    If UserPlus.UpDownKeyPitch Then
                                        MoveNotePosition(False)
                                    Else
                                        MoveCurrent(3)
                                    End If
                                    Exit Sub
                                ' Lowers the note by passing -1 when HalfNote gives a non-empty
                                ' result for that direction and the note has a voice; the raise
                                ' keys below pass 1, and N or Multiply pass 0.
                                Case Keys.OemMinus, Keys.B, Keys.Subtract
                                    If cSharpFlat.HalfNote(CurNoteIndex, -1, NoteArea) <> "" And cNote.Voice(CurNoteIndex) > 0 Then
                                        cSharpFlat.HalfInterval(cSharpFlat.HalfNote(CurNoteIndex, -1, NoteArea), CurNoteIndex, -1)
                                    End If
                                    Exit Sub
                                Case Keys.D3 And .Shift, Keys.V, Keys.Oemplus, Keys.Add
                                    If cSharpFlat.HalfNote(CurNoteIndex, 1, NoteArea) <> "" And cNote.Voice(CurNoteIndex) > 0 Then
                                        cSharpFlat.HalfInterval(cSharpFlat.HalfNote(CurNoteIndex, 1, NoteArea), CurNoteIndex, 1)
                                    End If
                                    Exit Sub
                                Case Keys.N, Keys.Multiply
                                    If CurNoteIndex > 0 Then
                                        If cNote.Voice(CurNoteIndex) > 0 And cNote.PitchNumber(CurNoteIndex) > 0 Then
                                            cSharpFlat.HalfInterval(cSharpFlat.HalfNote(CurNoteIndex, 0, cNote.Area(CurNoteIndex)), CurNoteIndex, 0)
                                        End If
                                    End If
                                    Exit Sub
                                ' T toggles a tie: an existing tie is deleted; otherwise a tie is
                                ' loaded towards Combine_Note's result for 0, or for 1 when that
                                ' result is 0.
                                Case Keys.T
                                    Dim NoteBoxIndex As Integer = CurNoteIndex
                                    If NoteBoxIndex > 0 Then
                                        Dim cpbTie As PictureBox = fMain.picScore
                                        Dim NoteIndex0 As Integer = Combine_Note(NoteBoxIndex, 0)
                                        Dim NoteIndex1 As Integer = Combine_Note(NoteBoxIndex, 1)
                                        If cNote.TieIndex(NoteBoxIndex) > 0 Then
                                            Tie.Delete(cNote.TieIndex(NoteBoxIndex), cpbTie)
                                        ElseIf NoteIndex0 > 0 Or NoteIndex1 > 0 Then
                                            If NoteIndex0 > 0 Then
                                                Tie.Load(NoteBoxIndex, NoteIndex0, cpbTie)
                                            ElseIf NoteIndex1 > 0 Then
                                                Tie.Load(NoteBoxIndex, NoteIndex1, cpbTie)
                                            End If
                                        End If
                                    End If
                                    Exit Sub

                            End Select
                        End If
                        If CurInsertArea > 0 And CurInsertArea <= Score.AreaCount Then
                            Dim cuArea As Integer = CurInsertArea
                            Dim cvPitchNumber As String = ""
                            ' Voice choice: the voice fixed in fIndicator comes first. Otherwise
                            ' the first free voice is taken, counting from 4 down, except in
                            ' exercises outside base areas, where it counts from 1 up.
                            If fIndicator.lblVoice.Tag > 0 Then
                                cvVoice = fIndicator.lblVoice.Tag
                            ElseIf Score.IsExercises Then
                                If Score.IsBase(cuArea) Then
                                    For Vi2 As Integer = 4 To 1 Step -1
                                        If Not CurrentArea(cuArea, Vi2) Then
                                            cvVoice = Vi2
                                            Exit For
                                        End If
                                    Next
                                Else
                                    For Vi2 As Integer = 1 To 4
                                        If Not CurrentArea(cuArea, Vi2) Then
                                            cvVoice = Vi2
                                            Exit For
                                        End If
                                    Next
                                End If
                            Else
                                For Vi2 As Integer = 4 To 1 Step -1
                                    If Not CurrentArea(cuArea, Vi2) Then
                                        cvVoice = Vi2
                                        Exit For
                                    End If
                                Next
                            End If

                            If cvVoice > 0 Then
                                ' A voice that already has a note in the area blocks entry.
                                If CurrentArea(cuArea, cvVoice) Then Exit Sub
                                ' cvXY is 0 for voices 1 and 2 and 1 for voices 3 and 4, shifting
                                ' the upper pair by 25: key 1 gives position 14 for voice 2 and 39
                                ' for voice 3.
                                Dim cvXY As Short = (cvVoice + 1) \ 2 - 1
                                Dim cuX As Single = NotesAreaX(cuArea)
                                Dim cuNoteIndex As Integer = CurNoteIndex
                                Dim cvY As Single
                                Dim IsRest As Boolean = False
                                Dim cvPosition As Short
                                ' Keys X, Z, A and Q map to positions 10-13, digits 1-9 to 14-22,
                                ' 0 to 23, and O, K and M to 24-26, before the voice-pair offset
                                ' is added.
                                Select Case .KeyCode
                                    Case Keys.X
                                        cvPosition = 10 + cvXY * 25
                                    Case Keys.Z
                                        cvPosition = 11 + cvXY * 25
                                    Case Keys.A
                                        cvPosition = 12 + cvXY * 25
                                    Case Keys.Q
                                        cvPosition = 13 + cvXY * 25
                                    Case Keys.D1, Keys.NumPad1
                                        cvPosition = 14 + cvXY * 25
                                    Case Keys.D2, Keys.NumPad2
                                        cvPosition = 15 + cvXY * 25
                                    Case Keys.D3, Keys.NumPad3
                                        cvPosition = 16 + cvXY * 25
                                    Case Keys.D4, Keys.NumPad4
                                        cvPosition = 17 + cvXY * 25
                                    Case Keys.D5, Keys.NumPad5
                                        cvPosition = 18 + cvXY * 25
                                    Case Keys.D6, Keys.NumPad6
                                        cvPosition = 19 + cvXY * 25
                                    Case Keys.D7, Keys.NumPad7
                                        cvPosition = 20 + cvXY * 25
                                    Case Keys.D8, Keys.NumPad8
                                        cvPosition = 21 + cvXY * 25
                                    Case Keys.D9, Keys.NumPad9
                                        cvPosition = 22 + cvXY * 25
                                    Case Keys.D0, Keys.NumPad0
                                        cvPosition = 23 + cvXY * 25
                                    Case Keys.O
                                        cvPosition = 24 + cvXY * 25
                                    Case Keys.K
                                        cvPosition = 25 + cvXY * 25
                                    Case Keys.M
                                        cvPosition = 26 + cvXY * 25
                                    Case Keys.Enter And .Shift
                                        IsRest = True
                                    Case Keys.Enter
                                        Dim VPrevIndex As Integer = GetPreVoiceIndex(cvVoice, CurInsertArea)
                                        If VPrevIndex > 0 Then
                                            cvPosition = cNote.Position(VPrevIndex)
                                        Else
                                            ' With no earlier note in this voice, Enter uses a
                                            ' default position: 14 for voice 1, 21 for voice 2, 39
                                            ' for voice 3 and 46 for voice 4.
                                            cvPosition = 14 + (cvXY * 25 + Math.Abs(cvVoice Mod 2 - 1) * 7)
                                        End If

                                    Case Keys.Escape
                                        frmBase.FinishKeyPress(True)
                                        Exit Sub
                                    Case Else
                                        Exit Sub
                                End Select
                                cvY = NotesAreaY(cuArea, cvPosition)
                                ' For a rest, CurNoteIndex stays 0 until Note.SetCurrentNote. For
                                ' a note, the previous index is put back before Note.Load or
                                ' before the refusal beep.
                                CurNoteIndex = 0
                                If IsRest Then
                                    cuNoteIndex = Note.RestNew(CurInsertArea, cvVoice, 0.0F)
                                    Note.SetCurrentNote(cuNoteIndex)
                                    Note.PreNotesChange(cuNoteIndex, cvVoice)
                                Else
                                    If Not BadPositionUD(cvPosition, cuArea, cvVoice) And BadPosition(cvPosition, cuArea, cvVoice) = 0 Then
                                        CurNoteIndex = cuNoteIndex
                                        ' A note is placed the way a click places it: Note.Load at
                                        ' the area's X and the position's Y, then Note.MouseUp at
                                        ' the same point.
                                        mClickIndex = Note.Load("W", cuX, cvY, picScore, nColorCurrent)
                                        Note.SetCurrentNote(mClickIndex)
                                        Note.MouseUp(cuX, cvY, picScore)
                                    Else
                                        CurNoteIndex = cuNoteIndex
                                        Beep()
                                        Exit Sub
                                    End If
                                End If
                                ' Cleared so picScore_MouseMove does not treat the next mouse move
                                ' as a drag of this note.
                                mClickIndex = 0
                                If fIndicator.lblVoice.Tag > 0 Then
                                    Dim KeyMove As Boolean
                                    If frmBase.FreezeToolStripBtn.Visible Then
                                        KeyMove = UserPlus.KeyMoveVnew
                                    Else
                                        KeyMove = UserPlus.KeyMoveV
                                    End If
                                    ' Applies when a voice is fixed in fIndicator and KeyMoveVnew
                                    ' or KeyMoveV is set; the freeze button's visibility picks
                                    ' which. Entry then moves on to the next free voice of the
                                    ' same three-voice cycle as Space, and when those voices are
                                    ' full the area is finished.
                                    If KeyMove Then
                                        Dim cpIsBase As Short = Score.IsBase(cuArea)
                                        Dim NVoice As Short = Math.Abs(cpIsBase) + 1
                                        Dim SelNext As Boolean = False
                                        Dim cNextVoice As Short = cvVoice
                                        For J As Integer = 1 To 3
                                            cNextVoice = cNextVoice Mod 3 + NVoice
                                            If Not CurrentArea(cuArea, cNextVoice) Then
                                                If frmBase.Voice_Select(cNextVoice, cuArea) Then
                                                    SelNext = True
                                                    Exit For
                                                End If
                                            End If
                                        Next
                                        If Not SelNext Then
                                            If Not UserPlus.KeyKeepVoice Then
                                                ' First voice of the cycle: IsBase true (-1) gives
                                                ' 4, and false gives 1.
                                                Dim cvFirstVoice As Short = -cpIsBase * 3 + 1
                                                fIndicator.lblVoice.Tag = cvFirstVoice
                                                fIndicator.lblVoice.Text = fMessage.StringWord(cvFirstVoice + 103)
                                            End If
                                            If Not NextArea() Then frmBase.FinishKeyPress(True)
                                        End If
                                    Else
                                        If Not NextArea() Then frmBase.FinishKeyPress(True)
                                    End If
                                Else
                                    ' Without a fixed voice, entry leaves the area only once it
                                    ' holds four notes.
                                    If CurrentArea(cuArea, "NoteCount") = 4 Then
                                        If Not NextArea() Then frmBase.FinishKeyPress(True)
                                    End If
                                End If
                            End If
                        End If

                End Select
            End With
        End If
    End Sub
    ''' <summary>
    ''' Moves CurInsertArea forward through NextArea(False), then scrolls the form so the new area's
    ''' chord label, or else its position marker, is in view. Returns True when an area was found;
    ''' otherwise the function default is False, including when there is no insert area.
    ''' </summary>
    Private Function NextArea() As Boolean
        If CurInsertArea > 0 Then
            If CurInsertArea <= Score.AreaCount Then
                Dim Next_Area As Integer = NextArea(False)
                If Not Next_Area <= 0 Then
                    ' The chord label is scrolled into view when its top plus 183 passes the
                    ' form's height; when its top is merely above that height, the marker is
                    ' scrolled to instead.
                    Dim cHeight As Short = 183
                    Dim cblLabel As Label = collblPos.Item(Next_Area)
                    Dim cblChord As ChordLabel = colChordLabel.Item(Next_Area)

                    If cblChord.Location.Y + cHeight > fMain.Height Then
                        fMain.ScrollControlIntoView(cblChord)
                    ElseIf cblChord.Location.Y < fMain.Height Then
                        fMain.ScrollControlIntoView(cblLabel)
                    End If
                    NextArea = True
                Else
                    NextArea = False
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Finds the next area for entry, forward or, with Preview true, backward. It skips areas whose
    ''' chord box is disabled and, when a voice is fixed in fIndicator, areas where that voice is
    ''' already present. On success it moves CurInsertArea there, repaints the old area without
    ''' highlight and the new one with the fixed voice, and returns the area; otherwise it returns 0
    ''' and changes nothing.
    ''' </summary>
    Public Function NextArea(ByVal Preview As Boolean) As Integer
        Dim EndArea As Integer
        ' Preview true is -1, so PV is -1 and the search runs down to area 1; false gives 1 and a
        ' search up to AreaCount.
        Dim PV As Short = Preview * 2 + 1
        If Preview Then
            EndArea = 1
        Else
            EndArea = Score.AreaCount
        End If
        For cblArea As Integer = CurInsertArea + PV To EndArea Step PV
            Dim cblChord As ChordLabel = colChordLabel.Item(cblArea)
            If cblChord.EnabledChordBox Then
                If fIndicator.lblVoice.Tag > 0 Then
                    If Not CurrentArea(cblArea, fIndicator.lblVoice.Tag) Then
                        NextArea = cblArea
                        Exit For
                    End If
                Else
                    NextArea = cblArea
                    Exit For
                End If
            End If
        Next
        If NextArea > 0 Then
            Dim LastInsertArea As Integer = CurInsertArea
            CurInsertArea = NextArea
            If LastInsertArea > 0 Then
                VoiceAreaPaint(0, LastInsertArea)
            End If
            VoiceAreaPaint(fIndicator.lblVoice.Tag, CurInsertArea)
        End If
    End Function

    ''' <summary>
    ''' Repaints Area without highlight. When Area shares a bar with the insert area, the insert
    ''' area is repainted with the fixed voice instead, so its highlight survives.
    ''' </summary>
    Public Sub Area_ReDraw(ByVal Area As Integer)
        Dim Voice As Short
        If CurInsertArea > 0 Then
            If Note.GetBar(Area) = Note.GetBar(CurInsertArea) Then
                With fIndicator
                    Voice = .lblVoice.Tag
                    Area = CurInsertArea
                End With
            End If
        Else
            Voice = 0
        End If
        VoiceAreaPaint(Voice, Area)
    End Sub
    ''' <summary>
    ''' Fills the rectangle X1,Y1-X2,Y2 on flagGraphics and outlines it with a pen of the given
    ''' width; the outline rectangle is Width smaller than the fill in both width and height.
    ''' </summary>
    Private Sub Score_Paint(ByVal X1 As Single, ByVal Y1 As Single, ByVal X2 As Single, ByVal Y2 As Single, ByVal BackColor As Brush, ByVal Canvas As PictureBox, ByVal BorderColor As Color, ByVal Width As Single)
        Dim Rect1 As New Rectangle(CInt(X1), CInt(Y1), CInt(X2 - X1), CInt(Y2 - Y1))
        Dim Rect2 As New Rectangle(CInt(X1), CInt(Y1), CInt(X2 - X1 - Width), CInt(Y2 - Y1 - Width))
        Dim myPen = New Pen(BorderColor, Width)
        flagGraphics.FillRectangle(BackColor, Rect1)
        flagGraphics.DrawRectangle(myPen, Rect2)
        myPen.Dispose()
    End Sub
''' <summary>
''' Redraws one area of the score image. It first repaints the whole area in clrScore. For voices
''' 1-4 it then draws an ivory box, bordered in the voice's colour, over that voice's range, with a
''' short voice label. Note.Area_ReDraw then draws the notes back on top. Voice 0 just clears the
''' highlight.
''' </summary>
Private Sub VoiceAreaPaint(ByVal Voice As Short, ByVal Area As Integer)
    Dim Posy As Integer = GetSteps(NotesAreaY(Area, 60))
    Dim Height As Integer = 20
    Dim Font2 As New System.Drawing.Font(frmBase.lblMessage.Font.Name, 8)
    Dim IvoryBrush As System.Drawing.Brush = Brushes.Ivory
        With Note.Area_Rectangle(Area)

            Dim X1 As Single = .X
            Dim X2 As Single = .Width + X1
            Dim Y1 As Single = .Y
            Dim Y2 As Single

            Y2 = Y1 + .Height
            Note.Score_Paint(X1, Y1, X2, Y2, clrScore, picScore)
        End With

        If Voice > 0 Then
            Dim cNotePosition As Integer
            Dim bBack As System.Drawing.Brush
            Dim cr As Color
            Select Case Voice
                Case 0 'All
                    bBack = Brushes.White
                Case 1 'Bass
                    bBack = Brushes.LightGray
                Case 2 'Tenor
                    bBack = Brushes.Teal
                Case 3 'Alto
                    bBack = Brushes.Olive
                Case 4 ' "Sopr."
                    bBack = Brushes.LightCoral
                Case Else ' "1"
                    bBack = Brushes.White
            End Select


            Select Case Voice
                Case 0 'All
                    cr = Color.White
                Case 1 'Bass
                    cr = Color.DimGray
                Case 2 'Tenor
                    cr = Color.Teal
                Case 3 'Alto
                    cr = Color.Olive
                Case 4 ' "Sopr."
                    cr = Color.Coral
                Case Else ' "1"
                    cr = Color.White
            End Select
            With Note.Area_Rectangle(Area, False)

                Dim X1 As Single = .X
                Dim X2 As Single = .Width + X1
                Dim Y1 As Single = .Y
                Dim Y2 As Single

                ' The bass box runs from its high range line to the area's bottom, and the soprano
                ' box from the area's top to its low range line. Tenor and alto boxes run from
                ' their high line minus 20 to their low line plus 20, Height being 20.
                Select Case Voice
                    Case 1 'Bass
                        cNotePosition = GetPosition(Score.RangeBasH, Voice, Area)
                        Y2 = PositionY(cNotePosition, Posy)
                        Score_Paint(X1, Y2, X2, Y1 + .Height, IvoryBrush, picScore, cr, 1)
                        flagGraphics.DrawString("Bss.", Font2, Brushes.Black, X1, Y1 + CSng((.Height - Height / 2) - 3))
                    Case 2 'Tenor
                        cNotePosition = GetPosition(Score.RangeTnrH, Voice, Area)
                        Y1 = PositionY(cNotePosition, Posy) - Height
                        cNotePosition = GetPosition(Score.RangeTnrL, Voice, Area)
                        Y2 = PositionY(cNotePosition, Posy) + Height
                        Score_Paint(X1, Y1, X2, Y2, IvoryBrush, picScore, cr, 1)
                        flagGraphics.DrawString("Tnr.", Font2, Brushes.Black, X1, Y1)
                    Case 3 'Alto
                        cNotePosition = GetPosition(Score.RangeAltH, Voice, Area)
                        Y1 = PositionY(cNotePosition, Posy) - Height
                        cNotePosition = GetPosition(Score.RangeAltL, Voice, Area)
                        Y2 = PositionY(cNotePosition, Posy) + Height
                        Score_Paint(X1, Y1, X2, Y2, IvoryBrush, picScore, cr, 1)
                        flagGraphics.DrawString("Alt.", Font2, Brushes.Black, X1, CSng((Y2 - Height / 2) - 3))
                    Case 4 'Sopr. 
                        cNotePosition = GetPosition(Score.RangeSopL, Voice, Area)
                        Y2 = PositionY(cNotePosition, Posy)
                        Score_Paint(X1, Y1, X2, Y2, IvoryBrush, picScore, cr, 1)
                        flagGraphics.DrawString("Sop.", Font2, Brushes.Black, X1, Y1)
                End Select
            End With
        End If
        ' Font2 is created per call and disposed here; Note.Area_ReDraw runs last so the notes sit
        ' over the box.
        Font2.Dispose()
        Note.Area_ReDraw(Area)
    End Sub
    ''' <summary>
    ''' Selects a neighbouring note of the current one and returns its index, or 0 when there is
    ''' none, leaving the selection unchanged. Up (1) and Down (3) stay in the area and look one
    ''' voice higher or lower, falling back to two voices away. Left (2) and Right (4) search area
    ''' by area for the nearest unlocked note of the same voice and scroll it into view. Locked
    ''' notes are not selected in any direction.
    ''' </summary>
    Public Function MoveCurrent(ByVal Direction As Short) As Integer
        Dim cAreaSelect As Integer
        Dim cArea As Integer
        If CurNoteIndex > 0 Then
            Dim cAreaNotes As Integer = cNote.Area(CurNoteIndex)
            Dim cVoice As Short = cNote.Voice(CurNoteIndex)

            Select Case Direction
                Case 1, 3 'Up, Down
                    ' Up gives PV -1 and Down gives 1; the guard stops Up at voice 4, since (1 Mod
                    ' 3) × 3 + 1 = 4, and Down at voice 1, since (3 Mod 3) × 3 + 1 = 1.
                    Dim PV As Short = (Direction - 2)
                    If cVoice <> (Direction Mod 3) * 3 + 1 Then
                        For I As Integer = 1 To colAreaNotesIndex(cAreaNotes).Count
                            Dim cAreaNotesIndex As Integer = colAreaNotesIndex(cAreaNotes).Item(I)
                            With cNote
                                ' The adjacent voice ends the search, while a note two voices away
                                ' is kept only as a fallback: going up from voice 2, voice 3 is
                                ' taken if present, else voice 4.
                                If (.Voice(cAreaNotesIndex) = cVoice - PV _
                                    Or .Voice(cAreaNotesIndex) = cVoice - PV * 2) _
                                    And Not .Locked(cAreaNotesIndex) Then
                                    If .Voice(cAreaNotesIndex) = cVoice - PV Then
                                        cAreaSelect = cAreaNotesIndex
                                        Exit For
                                    Else
                                        cAreaSelect = cAreaNotesIndex
                                    End If
                                End If
                            End With
                        Next
                    End If
                Case 2 'Left
                    If cAreaNotes <> 1 Then
                        For cArea = cAreaNotes - 1 To 1 Step -1
                            For J As Integer = 1 To colAreaNotesIndex(cArea).Count
                                Dim cAreaNotesIndex As Integer = colAreaNotesIndex(cArea).Item(J)
                                With cNote
                                    If .Voice(cAreaNotesIndex) = cVoice And Not .Locked(cAreaNotesIndex) Then
                                        cAreaSelect = cAreaNotesIndex
                                        Exit For
                                    End If
                                End With
                            Next
                            If cAreaSelect > 0 Then

                                Exit For
                            End If
                        Next
                    End If
                Case 4 'Right
                    If cAreaNotes <> Score.AreaCount Then
                        For cArea = cAreaNotes + 1 To Score.AreaCount
                            For J As Integer = 1 To colAreaNotesIndex(cArea).Count
                                Dim cAreaNotesIndex As Integer = colAreaNotesIndex(cArea).Item(J)
                                With cNote
                                    If .Voice(cAreaNotesIndex) = cVoice And Not .Locked(cAreaNotesIndex) Then
                                        cAreaSelect = cAreaNotesIndex
                                        Exit For
                                    End If
                                End With
                            Next
                            If cAreaSelect > 0 Then

                                Exit For
                            End If
                        Next
                    End If
            End Select
            If cAreaSelect > 0 Then
                Note.SetCurrentNote(cAreaSelect)
            Else
                Exit Function
            End If

            ' cArea stays 0 for Up and Down, so only a move across areas scrolls, using the same
            ' 183 rule as NextArea().
            If cArea > 0 Then
                Dim cHeight As Short = 183
                Dim cblLabel As Label = collblPos.Item(cArea)
                Dim cblChord As ChordLabel = colChordLabel.Item(cArea)

                If cblChord.Location.Y + cHeight > fMain.Height Then
                    fMain.ScrollControlIntoView(cblChord)
                ElseIf cblChord.Location.Y < fMain.Height Then
                    fMain.ScrollControlIntoView(cblLabel)
                End If
            End If

            MoveCurrent = cAreaSelect
        End If
    End Function
    ''' <summary>
    ''' Sizes picScore to the client area less 50 at the bottom and turns on KeyPreview so the
    ''' form's key handlers see keys before child controls. It sets a 300 ms delay between a
    ''' successful chord check and the full correction, then calls BuildTonality and
    ''' Score_Initialize.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        With picScore
            .Left = 0
            .Top = 0
            .Width = Me.ClientRectangle.Width
            .Height = Me.ClientRectangle.Height - 50
        End With
        Me.KeyPreview = True
        Me.TimerCorrect.Interval = 300

        BuildTonality(0, True)
        Score_Initialize(fMain.picScore, True)
    End Sub

    ''' <summary>
    ''' A left click selects a note or rest, or starts a drag or a new note in an empty spot. A
    ''' right click on an unlocked note selects it and opens frmPanel beside the cursor. Nothing
    ''' happens without a licence or during playback, and the first click after IsfPanel was set
    ''' only clears that flag. With no bars and a matching product name, the click opens dlgNew
    ''' instead.
    ''' </summary>
    Private Sub picScore_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picScore.MouseDown
        If IsLicense Then
            If IsfPanel Then
                IsfPanel = False
            ElseIf Score.Bars = 0 AndAlso Application.ProductName = "Desk Top Harmony CE" Then
                Dim fNew As New dlgNew
                fNew.Tag = "New"
                fNew.ShowDialog(Me)
            Else
                If Not fIndicator.lblPlay.Visible Then
                    fMessage.Clear_Correct(False)
                    If e.Button = Windows.Forms.MouseButtons.Left Then
                        ' A Default cursor, set by picScore_MouseMove over locked notes, over
                        ' areas whose chord box is disabled and outside areas, makes the left
                        ' click do nothing.
                        If picScore.Cursor <> Cursors.Default Then
                            Dim cniPoint As Integer = Note.GetIndex(e.X, e.Y)
                            If cniPoint > 0 Then
                                ' Clicking a note other than the current one only selects it;
                                ' clicking the current note falls through and starts a drag.
                                If cniPoint <> CurNoteIndex Then
                                    If cNote.Locked(cniPoint) Then
                                        If IsCtrl Then
                                            If CreatorsID(Score.Copyright) Then
                                                Note.SetCurrentNote(cniPoint)
                                            Else
                                                cSharpFlat.HalfInterval(cSharpFlat.HalfNote(cniPoint, 0, cNote.Area(cniPoint)), cniPoint, 0)
                                            End If
                                        End If
                                    Else
                                        Note.SetCurrentNote(cniPoint)
                                    End If
                                    Exit Sub
                                End If
                            Else
                                cniPoint = Note.GetRestIndex(e.X, e.Y)
                                If cniPoint > 0 Then
                                    If Not cNote.Locked(cniPoint) Then
                                        Note.SetCurrentNote(cniPoint)
                                    End If
                                    Exit Sub
                                End If
                            End If
                            ' CurArea records the area pressed in; picScore_MouseMove and
                            ' picScore_MouseUp compare against it to keep a drag inside one area.
                            CurArea = NotesArea(e.X, e.Y)
                            If cniPoint > 0 Then
                                DownX = cNote.LocationX(cniPoint)
                            Else
                                DownX = e.X
                            End If
                            If (CurArea > 0) Then Note.MouseDown(e.X, NotesAreaY(e.Y), picScore, cniPoint)
                        End If
                    ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
                        Dim cnpIndex As Integer = Note.GetIndex(e.X, e.Y)
                        If cnpIndex > 0 Then
                            If Not cNote.Locked(cnpIndex) Then
                                Note.SetCurrentNote(cnpIndex)
                                Dim fPanel As New frmPanel
                                With fPanel
                                    ' A negative picScore.Top or Left is added in, so the panel
                                    ' follows the cursor's position on screen.
                                    If picScore.Top < 0 Then
                                        .Top = (e.Y + picScore.Top + fBase.Height) - fBase.ClientRectangle.Height + 50
                                    Else
                                        .Top = (e.Y + fBase.Height) - fBase.ClientRectangle.Height + 50
                                    End If
                                    If picScore.Left < 0 Then
                                        .Left = (e.X + picScore.Left + frmBase.SplitContainer3.SplitterDistance + frmBase.Width) - frmBase.ClientRectangle.Width + 5
                                    Else
                                        .Left = (e.X + frmBase.SplitContainer3.SplitterDistance + frmBase.Width) - frmBase.ClientRectangle.Width + 5
                                    End If
                                    .Width = 100 - 28
                                    .Show()
                                End With
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Last snapped Y during a drag: the note moves only when the snapped value changes, and the
    ''' value returns to 0 while no drag is in progress.
    ''' </summary>
    Dim LastDragY As Single

    ''' <summary>
    ''' Shows the cursor coordinates and, with a licence and no playback, keeps the cursor shape and
    ''' the pitch readout in step with what lies under the pointer. During a drag (mClickIndex &gt;
    ''' 0) the note follows the snapped Y inside its own area. Otherwise, hovering a note shows its
    ''' name and details, and hovering an empty spot of an area with an enabled chord box enlarges
    ''' that area's marker and names the pitch there. Outside any area only rests are looked up, and
    ''' an enlarged marker is restored.
    ''' </summary>
    Private Sub picScore_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picScore.MouseMove
        fIndicator.LFPath.Text = e.X & "," & e.Y

        Dim cScoreArea As Integer = NotesArea(e.X, e.Y)

        If IsLicense AndAlso Not fIndicator.lblPlay.Visible Then
            If cScoreArea > 0 Then
                If mClickIndex > 0 Then
                    If cScoreArea <> CurArea Then
                        picScore.Cursor = Cursors.No
                    Else
                        picScore.Cursor = Cursors.Hand
                        Dim ScoreY As Single = NotesAreaY(e.Y)
                        If ScoreY <> LastDragY Then
                            LastDragY = ScoreY
                            Note.MouseMove(DownX, LastDragY, picScore)
                            CurPosLabel.Text = GetNoteString(GetPitchNumber(GetPosition(LastDragY), False, cScoreArea), cScoreArea).Substring(User.LanguageMusical * 5, 5).TrimEnd()
                        End If
                    End If
                Else
                    LastDragY = 0
                    Dim cniNoteIndex As Integer = Note.GetIndex(e.X, e.Y)
                    If cniNoteIndex > 0 Then
                        If cNote.Visible(cniNoteIndex) Then
                            If cNote.Locked(cniNoteIndex) Then
                                If IsCtrl Then
                                    picScore.Cursor = Cursors.Hand
                                Else
                                    picScore.Cursor = Cursors.Default
                                End If
                            Else
                                picScore.Cursor = Cursors.Hand
                            End If
                            Dim cblPitchNumber As Short = cNote.PitchNumber(cniNoteIndex)
                            Dim cblPosition As Short = GetPosition(e.Y)
                            Dim cblNotePitch As Short = GetPitchNumber(cblPosition, False, cScoreArea)
                            Dim cblNotePosition As Short = cNote.Position(cniNoteIndex)
                            Dim cblLabelText As String
                            ' The name is shown only when the pointer is on the note's own
                            ' position. A note linked to a SharpFlat, through LinkItem or else
                            ' LinkOther, whose UpDown is non-zero is named with that sign.
                            If cblPosition = cblNotePosition Then
                                If cNote.LinkItem(cniNoteIndex) > 0 Or cNote.LinkOther(cniNoteIndex) > 0 Then
                                    Dim cblSign As SharpFlat
                                    Dim cblUpDown As Short
                                    If cNote.LinkItem(cniNoteIndex) > 0 Then
                                        cblSign = colSharpFlat.Item(cNote.LinkItem(cniNoteIndex))
                                        cblUpDown = cblSign.UpDown
                                    Else
                                        cblSign = colSharpFlat.Item(cNote.LinkOther(cniNoteIndex))
                                        cblUpDown = cblSign.UpDown
                                    End If
                                    If cblUpDown Then
                                        cblLabelText = GetNoteString(cblPitchNumber, cScoreArea, cblUpDown, cblSign.Name).Substring(User.LanguageMusical * 5, 5).TrimEnd()
                                    Else
                                        cblLabelText = GetNoteString(cblNotePitch, 0).Substring(User.LanguageMusical * 5, 5).TrimEnd()
                                    End If
                                Else
                                    cblLabelText = GetNoteString(cblNotePitch, 0).Substring(User.LanguageMusical * 5, 5).TrimEnd()
                                End If
                                CurPosLabel.Text = cblLabelText
                            End If
                            fIndicator.Display(cniNoteIndex)
                        End If
                    Else
                        cniNoteIndex = Note.GetRestIndex(e.X, e.Y)
                        If cniNoteIndex > 0 Then
                            If Not cNote.Locked(cniNoteIndex) Then
                                picScore.Cursor = Cursors.Hand
                                fIndicator.Display(cniNoteIndex)
                            End If
                        Else
                            Dim cblChordLabel As ChordLabel = colChordLabel.Item(cScoreArea)
                            If cblChordLabel.EnabledChordBox Then
                                picScore.Cursor = Cursors.Cross
                                Dim cblPicture As Object = collblPos.Item(cScoreArea)
                                ' Tag holds the area index, so a marker is enlarged only when the
                                ' pointer enters a different area.
                                If cblPicture.Tag <> CurPosIndex Then
                                    With cblPicture
                                        .Visible = False
                                        ' Enlarging moves the marker 15 left, widens it by 30 and
                                        ' sets height 12; restoring reverses the width and left.
                                        ' Restored height depends on the area: (Tag + Resolution -
                                        ' 1) Mod Resolution is 0 only for areas 1, 1 + Resolution
                                        ' and so on, which get 8, while others get 6. With
                                        ' Resolution 4, areas 1, 5 and 9 are 8 high.
                                        .Left -= 15
                                        .Width += 30
                                        .Height = 12
                                        If CurPosIndex > 0 Then
                                            Dim cblPrevPicture As Object = collblPos.Item(CurPosIndex)
                                            ' A width above 8 shows the previous marker is still
                                            ' enlarged, so it is shrunk only once.
                                            If cblPrevPicture.Width > 8 Then
                                                cblPrevPicture.Visible = False
                                                If (CInt(cblPrevPicture.Tag) + Score.Resolution - 1) Mod Score.Resolution > 0 Then
                                                    cblPrevPicture.Height = 6
                                                Else
                                                    cblPrevPicture.Height = 8
                                                End If
                                                cblPrevPicture.Width -= 30
                                                cblPrevPicture.Left += 15
                                                cblPrevPicture.Visible = True
                                            End If
                                        End If
                                        .Visible = True
                                        CurPosIndex = cScoreArea
                                        CurPosLabel.Text = ""
                                        ' From here CurPosLabel is the enlarged marker, which then
                                        ' shows the pitch name.
                                        CurPosLabel = collblPos.Item(cScoreArea)
                                    End With
                                End If
                                CurPosLabel.Text = GetNoteString(GetPitchNumber(GetPosition(e.Y), False, 0), 0).Substring(User.LanguageMusical * 5, 5).TrimEnd()
                            Else
                                picScore.Cursor = Cursors.Default
                                If CurPosIndex > 0 Then
                                    With collblPos.Item(CurPosIndex)
                                        .Text = ""
                                        .Visible = False
                                        If (CInt(.Tag) + Score.Resolution - 1) Mod Score.Resolution > 0 Then
                                            .Height = 6
                                        Else
                                            .Height = 8
                                        End If
                                        .Width -= 30
                                        .Left += 15
                                        .Visible = True
                                        CurPosIndex = 0
                                    End With
                                End If
                            End If
                        End If
                    End If
                End If
            Else
                Dim Index As Integer = Note.GetRestIndex(e.X, e.Y)
                If Index > 0 Then
                    If Not cNote.Locked(Index) Then
                        picScore.Cursor = Cursors.Hand
                        fIndicator.Display(Index)
                    End If
                Else
                    picScore.Cursor = Cursors.Default
                    If CurPosIndex > 0 Then
                        With collblPos.Item(CurPosIndex)
                            .Text = ""
                            .Visible = False
                            If (CInt(.Tag) + Score.Resolution - 1) Mod Score.Resolution > 0 Then
                                .Height = 6
                            Else
                                .Height = 8
                            End If
                            .Width -= 30
                            .Left += 15
                            .Visible = True
                            CurPosIndex = 0
                        End With
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Ends a drag. Dropped inside the area where it started, the note is finished at that area's X
    ''' and the snapped Y. Dropped elsewhere, it is moved back to its stored location and finished
    ''' there. Focus returns to the form so keys keep reaching it.
    ''' </summary>
    Private Sub picScore_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picScore.MouseUp
        If mClickIndex > 0 And Not fIndicator.lblPlay.Visible Then
            Dim cScoreArea As Integer = NotesArea(e.X, e.Y)
            Dim X As Single
            Dim Y As Single
            If cScoreArea = CurArea Then
                Note.SetCurrentNote(mClickIndex)
                Note.MouseUp(NotesAreaX(cScoreArea), NotesAreaY(e.Y), picScore)
            Else
                X = cNote.LocationX(mClickIndex)
                Y = cNote.LocationY(mClickIndex)
                Note.Move(mClickIndex, X, Y, nColorCurrent)
                Note.MouseUp(X, Y, sender)
            End If
            DownX = 0
        End If
        Me.Select()
    End Sub
    ''' <summary>
    ''' Turns the marker of an area with pitched notes into a 20 px play button; growing from 8 to
    ''' 20 px, it moves up and left by 12 \ 2 = 6, so its centre stays in place.
    ''' </summary>
    Public Sub lblPos_Enter(ByVal sender As Label, ByVal e As System.EventArgs)
        If Not fIndicator.lblPlay.Visible Then

            Dim MarkerSize As Integer = 20
            Dim MarkerGrowth As Integer = MarkerSize - 8
            With sender
                Dim cblArea As Integer = .Tag
                If CurrentArea(cblArea, "PitchNoteCount") > 0 Then
                    .Location = New Point(.Left - MarkerGrowth \ 2, .Top - MarkerGrowth \ 2)
                    .Size = New Size(MarkerSize, MarkerSize)
                    .BackColor = Color.Azure
                    .Image = My.Resources.PlayHS
                End If
            End With
        End If
    End Sub
    Public Sub lblPos_Leave(ByVal sender As Label, ByVal e As System.EventArgs)
        If Not fIndicator.lblPlay.Visible Then LeavelblPos(sender)
    End Sub
    ''' <summary>
    ''' A left click on the marker of an area with pitched notes stops playback and plays from that
    ''' area, which becomes StartPlayArea, so LeavelblPos colours it with clrPlayStart.
    ''' </summary>
    Public Sub lblPos_Click(ByVal sender As Label, ByVal e As System.Windows.Forms.MouseEventArgs)
        If Not fIndicator.lblPlay.Visible Then
            Dim cblArea As Integer = sender.Tag
            If IsLicense Then
                With e
                    If .Button = Windows.Forms.MouseButtons.Left Then
                        If (CurrentArea(cblArea, "PitchNoteCount") > 0) Then
                            fControl.Stop_Music()
                            StartPlayArea = cblArea
                            fControl.Play_Music(StartPlayArea)
                        End If
                    End If
                End With
            End If
        End If
        fMain.Select()
    End Sub
    ''' <summary>
    ''' Restores the marker to its stored position and its 8 px size. The play-start area keeps its
    ''' colour, and other areas have their status recomputed and shown.
    ''' </summary>
    Public Sub LeavelblPos(ByVal PosLabel As Label)
        With PosLabel
            Dim cblArea As Integer = .Tag
            If CurrentArea(cblArea, "PitchNoteCount") > 0 Then
                ' ArrayLabelPos holds each marker's resting X and Y, undoing the shift made by
                ' lblPos_Enter.
                .Location = New Point(ArrayLabelPos(cblArea, 0), ArrayLabelPos(cblArea, 1))
                .Size = New Size(8, 8)
                .Image = Nothing

                PosLabel.Refresh()
                If cblArea = StartPlayArea Then
                    .BackColor = clrPlayStart
                Else
                    CheckNotePitch(cblArea)
                    AreaChordColor(cblArea, ArrayAreaChord(cblArea, 2))
                End If
            End If
        End With
    End Sub
 ''' <summary>
 ''' Tells whether Area can take a half cadence. It moves each pitch into the key as in GetAreaChord
 ''' and tests it against chord 4 (1004 in minor, as in SelectChord). A base area qualifies when its
 ''' voice 1 note matches cc0(0); any other area qualifies when its voice 4 note matches one of
 ''' cc0(1) to cc0(5). An area without notes borrows the notes of earlier areas in its bar, and area
 ''' 1 without notes returns False.
 ''' </summary>
 Private Function HalfCadence(ByVal Area As Integer) As Boolean
    Dim ScoreTone As Short = Score.Tonality(Area) * 7 - (-Score.IsMinor(Area)) * 3
    Dim cniNotes As Integer
    Dim ArrayNotes As Collection
    Dim ArrayNotesIndex As Collection
    Dim NoteStudy As clsNotes
    Dim CheckNum As Short
    Dim cc0 As Chord = cChord.GetChord(4 - 1000 * Score.IsMinor(Area))
    ArrayNotes = New Collection
    ArrayNotesIndex = New Collection
    For cblIndex As Integer = 1 To colAreaNotesIndex(Area).Count
        cniNotes = colAreaNotesIndex(Area).Item(cblIndex)
        NoteStudy = colNotes.Item(cniNotes)
        ArrayNotes.Add(NoteStudy, cniNotes)
        ArrayNotesIndex.Add(cniNotes)
    Next
    If ArrayNotes.Count = 0 Then
        If Area = 1 Then
            Exit Function
        End If
        Dim cblPreArea As Integer = Area - 1
        Dim cblBar As Integer = Note.GetBar(Area)
        Dim cblPreBar As Integer = Note.GetBar(cblPreArea)
        ' Walks back while cblPreArea stays in Area's bar, and stops after area 1.
        While True
            If cblBar = cblPreBar Then
                For cblIndex As Integer = 1 To colAreaNotesIndex(cblPreArea).Count
                    cniNotes = colAreaNotesIndex(cblPreArea).Item(cblIndex)
                    NoteStudy = colNotes.Item(cniNotes)
                    ArrayNotes.Add(NoteStudy, cniNotes)
                    ArrayNotesIndex.Add(cniNotes)
                Next
                cblPreArea -= 1
                If cblPreArea = 0 Then Exit While
                cblPreBar = Note.GetBar(cblPreArea)
            Else
                Exit While
            End If
        End While
    End If
    For Z As Integer = 1 To ArrayNotes.Count
        With CType(ArrayNotes(Z), clsNotes)
            If Score.IsBase(Area) Then
                If ((.Voice(ArrayNotesIndex.Item(Z)) = 1) And ((.PitchNumber(ArrayNotesIndex.Item(Z)) + 60 - ScoreTone) Mod 12 = cc0(0))) Then CheckNum = 1
            Else
                For Z1 As Integer = 1 To 5
                    If ((.Voice(ArrayNotesIndex.Item(Z)) = 4) And ((.PitchNumber(ArrayNotesIndex.Item(Z)) + 60 - ScoreTone) Mod 12 = cc0(Z1))) Then CheckNum = 1
                Next
            End If
        End With
    Next
    ' Any match returns True; otherwise the function ends with its default False.
    If CheckNum = 1 Then Return True
End Function
    ''' <summary>
    ''' Builds the chord label's context menu each time it opens. A locked label offers only Unlock.
    ''' An unlocked label offers Set or Remove half cadence when HalfCadence allows it, and Lock
    ''' when its area has no notes. Each item's Tag tells BreakToolStripMenuItem_Click what to do,
    ''' and the menu is cancelled when no item was added.
    ''' </summary>
    Private Sub BreakContextMenuStrip_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles BreakContextMenuStrip.Opening
        Dim cblOpening As Short
        Dim cblChord As ChordLabel = CType(BreakContextMenuStrip.SourceControl, ChordLabel)
        With fMessage
            If cblChord.Locked Then
                Dim ItmUnlock As New ToolStripMenuItem
                ItmUnlock.Text = .StringDisplay(71)
                ItmUnlock.Tag = "UnLock"
                With BreakContextMenuStrip
                    .Items.Clear()
                    .Items.Add(ItmUnlock)
                End With
                AddHandler ItmUnlock.Click, AddressOf BreakToolStripMenuItem_Click
                cblOpening += 1
            Else
                If HalfCadence(cblChord.Area) Then
                    Dim ItmHalfCadence As New ToolStripMenuItem
                    If cblChord.HalfCadence Then
                        ItmHalfCadence.Text = .StringDisplay(73)
                        ItmHalfCadence.Tag = "Remove"
                    Else
                        ItmHalfCadence.Text = .StringDisplay(72)
                        ItmHalfCadence.Tag = "Set"
                    End If
                    With BreakContextMenuStrip
                        .Items.Clear()
                        AddHandler ItmHalfCadence.Click, AddressOf BreakToolStripMenuItem_Click
                        .Items.Add(ItmHalfCadence)
                    End With
                    cblOpening += 1
                End If
                If CurrentArea(cblChord.Area, "NoteCount") = 0 Then
                    Dim ItmLock As New ToolStripMenuItem
                    ItmLock.Text = .StringDisplay(70)
                    ItmLock.Tag = "Lock"
                    With BreakContextMenuStrip
                        ' The items are cleared only when the first item is added, so a
                        ' half-cadence item stays when Lock joins it.
                        If cblOpening = 0 Then .Items.Clear()
                        .Items.Add(ItmLock)
                    End With
                    AddHandler ItmLock.Click, AddressOf BreakToolStripMenuItem_Click
                    cblOpening += 1
                End If
            End If
        End With
        If cblOpening = 0 Then
            e.Cancel = True
        End If
    End Sub
    ''' <summary>
    ''' Applies the item's Tag: Set and Remove toggle HalfCadence and the label colour, which makes
    ''' SelectChord offer only the half-cadence chord for a marked label. Lock disables the chord
    ''' box and clears the half cadence, and Unlock enables the box again.
    ''' </summary>
    Private Sub BreakToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim itmSender As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
        Dim cblChord As ChordLabel = CType(BreakContextMenuStrip.SourceControl, ChordLabel)
        With cblChord
            Select Case itmSender.Tag
                Case "Remove"
                    .HalfCadence = False
                    .BackColor = clrChordDefault
                Case "Set"
                    .HalfCadence = True
                    .BackColor = clrHalfCadence
                Case "UnLock"
                    .Locked = False
                    .EnabledChordBox = True
                    .BackColor = clrChordDefault
                Case "Lock"
                    .Locked = True
                    .EnabledChordBox = False
                    .HalfCadence = False
                    .BackColor = clrChordDisable
            End Select
        End With
        SetEdit(True)
    End Sub
    ''' <summary>
    ''' One-shot: the timer is disabled first, and the full correction for CorrectArea runs only
    ''' when nudCorrection is 2.
    ''' </summary>
    Private Sub TimerCorrect_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerCorrect.Tick
        TimerCorrect.Enabled = False
        If fControl.nudCorrection.Value = 2 Then cCorrect.Correct_Area(CorrectArea)
    End Sub

    Private Sub ChordBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ChordBox.SelectedIndexChanged
        SetEdit(True)
    End Sub

    ''' <summary>
    ''' Runs CheckNotePitch for CorrectArea on the worker; CorrectArea must stay fixed until the
    ''' completed handler runs, which is why Correct queues areas while the worker is busy.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        CheckNotePitch(CorrectArea)
    End Sub

    ''' <summary>
    ''' Shows the result. When a chord index was stored, it starts the full correction after
    ''' TimerCorrect's delay. Otherwise it disables each correction whose Area1-Area2 range covers
    ''' the area and rebuilds the messages. Outside note entry, and with NotHarmony off, the
    ''' following areas of the same bar are also rechecked and recoloured. Finally, a queued area is
    ''' started if there is one.
    ''' </summary>
    Private Sub BackgroundWorker1_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        AreaChordColor(CorrectArea, ArrayAreaChord(CorrectArea, 2))
        If ArrayAreaChord(CorrectArea, 0) > 0 Then
            TimerCorrect.Enabled = True
        Else
            For CorrectIndex As Integer = 1 To colCorrect.Count
                Dim cCorrect As Correct = colCorrect.Item(CorrectIndex)
                If cCorrect.Area1 <= CorrectArea And cCorrect.Area2 >= CorrectArea Then
                    cCorrect.Enabled = False
                End If
            Next

            fMessage.ReMake_Message()

        End If
        If CurInsertArea = 0 Then
            If Not ScorePlus.NotHarmony Then
                Dim CorrectArea2 As Integer = CorrectArea + 1
                Dim CorrectBar As Integer
                Dim cblChord As ChordLabel = colChordLabel.Item(CorrectArea)
                CorrectBar = cblChord.Bar
                ' Example: CorrectArea 5 in bar 2 rechecks areas 6, 7 and onward until one lies in
                ' bar 3 or later.
                For cblArea As Integer = CorrectArea2 To Score.AreaCount
                    cblChord = colChordLabel.Item(cblArea)
                    If Not cblChord.Bar > CorrectBar Then
                        CheckNotePitch(cblArea)
                        AreaChordColor(cblArea, ArrayAreaChord(cblArea, 2))
                    Else
                        Exit For
                    End If
                Next
            End If
        End If
        If PendingCorrectArea.Count > 0 Then
            ' Each completion starts at most one queued area; the next queued area waits for this
            ' run to complete.
            TimerCorrect.Enabled = False
            CorrectArea = PendingCorrectArea.Dequeue()
            BackgroundWorker1.RunWorkerAsync()
        End If
    End Sub
End Class
