''' <summary>
''' The chord name shown under an area. Tag holds the chosen chord's position in the chord box.
''' </summary>
Public Class ChordLabel
    Inherits ScoreLabel
    Public Area As Integer
    Public Index As Integer
    Public Bar As Integer
    Public Beat As Integer
    ''' <summary>The chosen chord, 0 for none.</summary>
    Public ChordIndex As Integer
    Public HalfCadence As Boolean
    Public Locked As Boolean
    Public EnabledChordBox As Boolean = True
    Public CheckForeColor As Color = Color.Green
    Public DefaultWidth As Integer
    Public DefaultLeft As Integer
    ''' <summary>A label shown again comes back in front of picScore, behind which frmMain sends it
    ''' while its chord box or key box is open.</summary>
    Protected Overrides Sub OnVisibleChanged(ByVal e As EventArgs)
        If Visible Then BringToFront()
        MyBase.OnVisibleChanged(e)
    End Sub
End Class

''' <summary>The chord box that a click on a chord label opens; Area and Index are the area number.</summary>
Public Class ChordBox
    Inherits ComboBox
    Public Area As Integer
    Public Index As Integer
End Class
