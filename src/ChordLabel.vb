''' <summary>
''' The chord name shown under an area. Tag holds the chosen chord's position in the chord box.
''' </summary>
Public Class ChordLabel
    Inherits Label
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
    ''' <summary>Whether the last enter or leave passed on was an enter.</summary>
    Private IsPointerIn As Boolean

    ' Mono reports a leave and then an enter when a label under the pointer is hidden and shown
    ' again, as frmMain's hover and chord box do; only the pointer really moving in or out is
    ' passed on, or the hover would undo and redo itself without end.
    Protected Overrides Sub OnMouseEnter(ByVal e As EventArgs)
        If IsPointerIn Then Exit Sub
        IsPointerIn = True
        MyBase.OnMouseEnter(e)
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        If ClientRectangle.Contains(PointToClient(MousePosition)) Then Exit Sub
        IsPointerIn = False
        MyBase.OnMouseLeave(e)
    End Sub

    ''' <summary>A label shown again comes back in front of picScore, behind which frmMain sends it
    ''' while its chord box or key box is open.</summary>
    Protected Overrides Sub OnVisibleChanged(ByVal e As EventArgs)
        If Visible Then
            If Not ClientRectangle.Contains(PointToClient(MousePosition)) Then IsPointerIn = False
            BringToFront()
        End If
        MyBase.OnVisibleChanged(e)
    End Sub
End Class

''' <summary>The chord box that a click on a chord label opens; Area and Index are the area number.</summary>
Public Class ChordBox
    Inherits ComboBox
    Public Area As Integer
    Public Index As Integer
End Class
