''' <summary>
''' The checks behind the chord labels (as cCorrect): chord detection and progression rules.
''' Chord tones are pitch classes relative to the area's tonic, as Chord.Item gives them.
''' </summary>
Partial Public Class Correct
    ''' <summary>Root-progression table: for each Group 1-7, the Groups it may go to.</summary>
    Private Shared ReadOnly Progressions()() As Short = {
        New Short() {}, New Short() {1, 2, 3, 4, 5, 6, 7}, New Short() {5, 7}, New Short() {4, 6},
        New Short() {1, 2, 5, 7}, New Short() {1, 6}, New Short() {2, 4, 5}, New Short() {1}}

    ''' <summary>The chord whose bass is the bass voice's pitch class and whose tones hold all four
    ''' voices, root and third present (and the seventh of a seventh chord). The chosen chord wins
    ''' where several fit; 0 for none.</summary>
    Public Function CheckChord(ByVal ChosenIndex As Integer, ByVal Area As Integer) As Short
        Return FitChord(ChosenIndex, Area, 0)
    End Function

    ''' <summary>0 where Chord1 may go to Chord2, else the number of the broken rule's message:
    ''' 710 root progression, 711 the same chord from a weak beat into the next bar's first beat,
    ''' 712 a second inversion other than I46, 713 I46 not followed by V or V7 of the same key.</summary>
    Public Function ChordSequence(ByVal Chord1 As Integer, ByVal Chord2 As Integer, ByVal Area1 As Integer, ByVal Area2 As Integer, ByVal Bar1 As Integer, ByVal Bar2 As Integer, ByVal Beat1 As Integer, ByVal Beat2 As Integer) As Short
        If Chord1 <= 0 Or Chord2 <= 0 Then Return 0
        Dim cc1 As Chord = cChord.GetChord(Chord1)
        Dim cc2 As Chord = cChord.GetChord(Chord2)
        If (cc1.Tensions = 0 And cc1.Invert = 2 And cc1.Group <> 1) Or (cc2.Tensions = 0 And cc2.Invert = 2 And cc2.Group <> 1) Then Return 712
        If cc1.Tensions = 0 And cc1.Invert = 2 Then
            Dim SameKey As Boolean = Score.Tonality(Area1) = Score.Tonality(Area2) And Score.IsMinor(Area1) = Score.IsMinor(Area2)
            If Not (SameKey And cc2.Group = 5 And cc2.Invert = 0) Then Return 713
        End If
        If cc1.Group = cc2.Group Then
            If Bar2 > Bar1 And Beat1 > 1 And Beat2 = 1 Then Return 711
            Return 0
        End If
        If Array.IndexOf(Progressions(cc1.Group), cc2.Group) < 0 Then Return 710
        Return 0
    End Function

    ''' <summary>Chords of the area's key that fit the given part: GroupIndex 1 the bass note as
    ''' Item(0), 4 the soprano note as a chord tone; 0 or no given note every chord; none for area 0.</summary>
    Public Function GetAreaChordCollection(ByVal Area As Integer, ByVal GroupIndex As Short) As Collection
        Dim Chords As New Collection
        If Area < 1 Then Return Chords
        Dim Given As Short = If(GroupIndex > 0, AreaTones(Area, False)(GroupIndex), -1)
        For i As Integer = 1 To cChord.ChordCount(Area)
            Dim cc As Chord = cChord.GetChord(cChord.ChordIndex(i, Area))
            If Given < 0 OrElse (GroupIndex = 1 And cc(0) = Given) OrElse (GroupIndex = 4 And ToneOf(cc, Given) > 0) Then Chords.Add(cc)
        Next
        Return Chords
    End Function

    ''' <summary>Chords of the area's key holding all but at most one of Tones(1..Count) (pitch
    ''' classes), with Tones(1) as the bass when IsBass.</summary>
    Public Function GetAreaChordCollectionNH(ByVal Area As Integer, ByVal Tones() As Short, ByVal Count As Integer, ByVal IsBass As Boolean) As Collection
        Dim Chords As New Collection
        For i As Integer = 1 To cChord.ChordCount(Area)
            Dim cc As Chord = cChord.GetChord(cChord.ChordIndex(i, Area))
            Dim Missing As Integer = 0
            For k As Integer = 1 To Count
                If ToneOf(cc, Tones(k)) = 0 Then Missing += 1
            Next
            If Missing <= 1 And (Not IsBass OrElse cc(0) = Tones(1)) Then Chords.Add(cc)
        Next
        Return Chords
    End Function

    ''' <summary>Whether the chord may follow the previous area's detected chord; True when none.</summary>
    Public Function AreaChordSequence(ByVal Area As Integer, ByVal ChordIndex As Integer) As Boolean
        If Area < 2 Then Return True
        Dim Label1 As ChordLabel = colChordLabel(Area - 1)
        Dim Label2 As ChordLabel = colChordLabel(Area)
        Return ChordSequence(ArrayAreaChord(Area - 1, 0), ChordIndex, Area - 1, Area, Label1.Bar, Label2.Bar, Label1.Beat, Label2.Beat) = 0
    End Function

    ''' <summary>The area's slot in its bar, 1 on the first beat.</summary>
    Public Function OnBeat(ByVal Area As Integer) As Short
        Return (Area - 1) Mod AreasPerBar() + 1
    End Function

    ''' <summary>The previous area's detected chord when all four voices of this area are its
    ''' tones, else 0.</summary>
    Public Function IChangeCheckArea(ByVal Area As Integer) As Integer
        If Area < 2 OrElse ArrayAreaChord(Area - 1, 0) = 0 Then Return 0
        Dim cc As Chord = cChord.GetChord(ArrayAreaChord(Area - 1, 0))
        Dim Tones() As Short = AreaTones(Area, True)
        For Voice As Short = 1 To 4
            If ToneOf(cc, Tones(Voice)) = 0 Then Return 0
        Next
        Return cc.Index
    End Function

    ''' <summary>A chord that fits when one upper voice is a passing or neighbour tone, reached
    ''' and left by step from that voice's notes in the neighbouring areas; else 0.</summary>
    Public Function NHarmonyCheckArea(ByVal Area As Integer) As Integer
        If Area < 2 Or Area >= Score.AreaCount Then Return 0
        For Voice As Short = 2 To 4
            Dim Pitch As Short = GetNotePitch(Area, Voice, False)
            Dim Before As Short = GetNotePitch(Area - 1, Voice, True)
            Dim After As Short = GetNotePitch(Area + 1, Voice, False)
            Dim Step1 As Integer = Pitch - Before
            Dim Step2 As Integer = After - Pitch
            If Pitch > 0 And Before > 0 And After > 0 And Math.Abs(Step1) <= 2 And Math.Abs(Step2) <= 2 And
                Step1 <> 0 And Step2 <> 0 And (Math.Sign(Step1) = Math.Sign(Step2) Or After = Before) Then
                Dim ChordIndex As Short = FitChord(0, Area, Voice)
                If ChordIndex > 0 Then Return ChordIndex
            End If
        Next
        Return 0
    End Function

    ''' <summary>The pitch of the voice's note in the area, 0 for none or a rest; with IsBack such a
    ''' voice takes its pitch from the nearest earlier area that has one.</summary>
    Public Function GetNotePitch(ByVal Area As Integer, ByVal Voice As Short, ByVal IsBack As Boolean) As Short
        For a As Integer = Area To 1 Step -1
            Dim i As Integer = VoiceNote(a, Voice)
            If i > 0 AndAlso cNote.PitchNumber(i) > 0 Then Return cNote.PitchNumber(i)
            If Not IsBack Then Exit For
        Next
        Return 0
    End Function

    ''' <summary>The pitch classes of voices 1-4 (index = voice) relative to the area's tonic, -1
    ''' for no pitch.</summary>
    Private Function AreaTones(ByVal Area As Integer, ByVal IsBack As Boolean) As Short()
        Dim Tones(4) As Short
        For Voice As Short = 1 To 4
            Dim Pitch As Short = GetNotePitch(Area, Voice, IsBack)
            Tones(Voice) = If(Pitch = 0, -1, (Pitch + 60 - (Score.Tonality(Area) * 7 - (-Score.IsMinor(Area)) * 3)) Mod 12)
        Next
        Return Tones
    End Function

    ''' <summary>Which chord tone (1, 3, 5, 7) the pitch class is, 0 for none.</summary>
    Private Function ToneOf(ByVal cc As Chord, ByVal Tone As Short) As Integer
        For k As Integer = 1 To 7 Step 2
            If Tone >= 0 And cc(k) = Tone Then Return k
        Next
        Return 0
    End Function

    ''' <summary>CheckChord's search, leaving out voice Skip (0 none).</summary>
    Private Function FitChord(ByVal ChosenIndex As Integer, ByVal Area As Integer, ByVal Skip As Short) As Short
        Dim Found As Short = 0
        Dim Tones() As Short = AreaTones(Area, True)
        For i As Integer = 1 To cChord.ChordCount(Area)
            Dim cc As Chord = cChord.GetChord(cChord.ChordIndex(i, Area))
            Dim Held(7) As Boolean
            Dim Fits As Boolean = cc(0) = Tones(1)
            For Voice As Short = 1 To 4
                If Voice <> Skip Then
                    Dim k As Integer = ToneOf(cc, Tones(Voice))
                    Fits = Fits And k > 0
                    Held(k) = True
                End If
            Next
            If Fits And Held(1) And Held(3) And (cc.Tensions = 0 Or Held(7)) Then
                If cc.Index = ChosenIndex Then Return cc.Index
                If Found = 0 Then Found = cc.Index
            End If
        Next
        Return Found
    End Function
End Class
