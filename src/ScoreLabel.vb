''' <summary>
''' A label on the score, as the chord labels and the position markers are. Its MouseEnter and
''' MouseLeave follow only the pointer's real moves in and out: Mono reports a leave and then an
''' enter when a label under the pointer is hidden and shown again, moved or resized, as frmMain's
''' hovers do, and the hover would then undo and redo itself without end. A leave that comes while
''' the pointer is still over the label (a box or menu lies over it) is passed on once the pointer
''' is off the label and the label is shown.
''' </summary>
Public Class ScoreLabel
    Inherits Label
    Implements IMessageFilter
    ''' <summary>Whether the last enter or leave passed on was an enter.</summary>
    Private IsPointerIn As Boolean
    ''' <summary>Whether a leave waits for the pointer to be off the shown label.</summary>
    Private IsLeavePending As Boolean

    Protected Overrides Sub OnMouseEnter(ByVal e As EventArgs)
        If IsPointerIn Then Exit Sub
        IsPointerIn = True
        MyBase.OnMouseEnter(e)
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        AwaitLeave()
    End Sub

    ''' <summary>A label shown or hidden with the pointer in waits for the pointer to be off it.</summary>
    Protected Overrides Sub OnVisibleChanged(ByVal e As EventArgs)
        MyBase.OnVisibleChanged(e)
        If IsPointerIn Then AwaitLeave()
    End Sub

    Private Sub AwaitLeave()
        If Not IsLeavePending Then
            IsLeavePending = True
            Application.AddMessageFilter(Me)
        End If
        PassLeave()
    End Sub

    ''' <summary>Passes a waiting leave on when the label is shown and the pointer is off it.</summary>
    Private Sub PassLeave()
        If IsLeavePending AndAlso Visible AndAlso Not ClientRectangle.Contains(PointToClient(MousePosition)) Then
            IsLeavePending = False
            Application.RemoveMessageFilter(Me)
            If IsPointerIn Then
                IsPointerIn = False
                MyBase.OnMouseLeave(EventArgs.Empty)
            End If
        End If
    End Sub

    ''' <summary>Any pointer move in the program may be the one that takes the pointer off the label.</summary>
    Private Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
        Const WM_MOUSEMOVE As Integer = &H200
        If m.Msg = WM_MOUSEMOVE Then PassLeave()
        Return False
    End Function

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Application.RemoveMessageFilter(Me)
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>Mono's label draws no line of text higher than its client area, as a widened
    ''' marker's pitch name is; such a line is drawn here, centred, over what the label drew.</summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        If Text <> "" AndAlso ClientSize.Height < Font.Height Then
            Using Format As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center},
                  TextBrush As New SolidBrush(ForeColor)
                e.Graphics.DrawString(Text, Font, TextBrush, ClientRectangle, Format)
            End Using
        End If
    End Sub
End Class
