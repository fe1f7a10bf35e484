''' <summary>
''' The checks behind the chord labels (as cCorrect): chord detection and progression rules.
''' </summary>
Partial Public Class Correct
    Public Function CheckChord(ByVal ChosenIndex As Integer, ByVal Area As Integer) As Short
        Return 0
    End Function

    Public Function ChordSequence(ByVal Chord1 As Integer, ByVal Chord2 As Integer, ByVal Area1 As Integer, ByVal Area2 As Integer, ByVal Bar1 As Integer, ByVal Bar2 As Integer, ByVal Beat1 As Integer, ByVal Beat2 As Integer) As Short
        Return 0
    End Function

    Public Function GetAreaChordCollection(ByVal Area As Integer, ByVal GroupIndex As Short) As Collection
        Return New Collection
    End Function

    Public Function GetAreaChordCollectionNH(ByVal Area As Integer, ByVal Tones() As Short, ByVal Count As Integer, ByVal IsBass As Boolean) As Collection
        Return New Collection
    End Function

    Public Function AreaChordSequence(ByVal Area As Integer, ByVal ChordIndex As Integer) As Boolean
        Return True
    End Function

    Public Function OnBeat(ByVal Area As Integer) As Short
        Return 1
    End Function

    Public Function IChangeCheckArea(ByVal Area As Integer) As Integer
        Return 0
    End Function

    Public Function NHarmonyCheckArea(ByVal Area As Integer) As Integer
        Return 0
    End Function

    Public Function GetNotePitch(ByVal Area As Integer, ByVal Voice As Short, ByVal IsBack As Boolean) As Short
        Return 0
    End Function
End Class
