''' <summary>
''' A chord of the catalogue, and (as cChord) the catalogue itself. Index 1..29 in a major key,
''' 1001..1029 in a minor key: root-position triads I, II, III, V, IV, VI, VII (1-7; V is 4),
''' their first (8-14) and second (15-21) inversions, V7 with its three inversions (22-25) and II7
''' with its three (26-29).
''' Item(k) is the pitch class, relative to the tonic, of interval k above the root (-1 where the
''' chord has none); Item(0) is the bass.
''' </summary>
Public Class Chord
    Public Const CatalogueCount As Integer = 29
    ''' <summary>Pitch classes of the degrees: major, and harmonic minor.</summary>
    Private Shared ReadOnly MajorScale() As Short = {0, 2, 4, 5, 7, 9, 11}
    Private Shared ReadOnly MinorScale() As Short = {0, 2, 3, 5, 7, 8, 11}
    Private Shared ReadOnly MusicInterval() As Short = {1, 3, 5, 7}

    Public Index As Integer
    Public Invert As Short
    Public Group As Short
    Public Tensions As Short
    Private Tones(8) As Short

    Default Public ReadOnly Property Item(ByVal k As Integer) As Short
        Get
            If k = 0 Then Return Tones(MusicInterval(Invert))
            Return Tones(k)
        End Get
    End Property

    Public Function GetChord(ByVal Index As Integer) As Chord
        Dim cc As New Chord
        Dim n As Integer = Index Mod 1000
        Dim Scale() As Short = If(Index > 1000, MinorScale, MajorScale)
        cc.Index = Index
        If n <= 21 Then
            cc.Group = {1, 2, 3, 5, 4, 6, 7}((n - 1) Mod 7)
            cc.Invert = (n - 1) \ 7
        Else
            cc.Group = If(n <= 25, 5, 2)
            cc.Invert = (n - 22) Mod 4
            cc.Tensions = 7
        End If
        For k As Integer = 1 To 8
            cc.Tones(k) = -1
        Next
        For k As Integer = 1 To If(cc.Tensions = 7, 7, 5) Step 2
            cc.Tones(k) = Scale((cc.Group - 1 + k - 1) Mod 7)
        Next
        Return cc
    End Function

    Public Function ChordCount(ByVal Area As Integer) As Integer
        Return CatalogueCount
    End Function

    ''' <summary>The i-th chord (1-based) of the catalogue of the area's mode.</summary>
    Public Function ChordIndex(ByVal i As Integer, ByVal Area As Integer) As Integer
        Return i - 1000 * Score.IsMinor(Area)
    End Function
End Class
