''' <summary>
''' Panel that shows a chord's name and its tones' note names, coloured by chord tone.
''' </summary>
Public Class frmChord
    Inherits Form

    Public Sub ChordBuild(ByVal ChordIndex As Integer, ByVal Area As Integer)
    End Sub

    Public Sub ChordBuild(ByVal ChordIndex As Integer, ByVal Tonality As Short, ByVal IsMinor As Boolean)
    End Sub

    Public Function ChordColor(ByVal k As Integer) As Brush
        Return Brushes.Black
    End Function
End Class
