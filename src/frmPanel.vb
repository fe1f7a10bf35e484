''' <summary>
''' The small panel a right click on a note opens: raise, lower or restore the current note, or
''' make it a rest. It closes when it loses focus, and the click that closes it does nothing else.
''' </summary>
Public Class frmPanel
    Inherits Form
    Implements IMessageFilter
    Private IsDone As Boolean

    Public Sub New()
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        StartPosition = FormStartPosition.Manual
        ShowInTaskbar = False
        TopMost = True
        ClientSize = New Size(72, 100)
        Dim Y As Integer = 2
        For Each Item As String() In {New String() {"#", "1"}, New String() {"b", "-1"}, New String() {"n", "0"}, New String() {"Rest", "R"}}
            Dim Button As New Button With {.Text = Item(0), .Tag = Item(1)}
            Button.SetBounds(2, Y, 66, 23)
            AddHandler Button.Click, AddressOf Button_Click
            Controls.Add(Button)
            Y += 24
        Next
    End Sub

    Private Sub Button_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim Tag As String = CType(sender, Button).Tag
        If CurNoteIndex > 0 AndAlso cNote.Voice(CurNoteIndex) > 0 Then
            If Tag = "R" Then
                Note.ChangeToRest(CurNoteIndex)
            Else
                cSharpFlat.HalfInterval(cSharpFlat.HalfNote(CurNoteIndex, CShort(Tag), cNote.Area(CurNoteIndex)), CurNoteIndex, CShort(Tag))
            End If
        End If
        IsDone = True
        Close()
    End Sub

    Private Sub frmPanel_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
        Application.AddMessageFilter(Me)
        Activate()
    End Sub

    Private Sub frmPanel_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        Application.RemoveMessageFilter(Me)
    End Sub

    ''' <summary>Closes the panel on losing focus; the closing click is then ignored (IsfPanel).</summary>
    Private Sub frmPanel_Deactivate(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Deactivate
        If Not IsDone Then
            IsfPanel = True
            IsDone = True
            Close()
        End If
    End Sub

    ''' <summary>A mouse button pressed outside the panel closes it before that press is handled,
    ''' whichever order the platform reports the press and the loss of focus in.</summary>
    Private Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
        Const WM_LBUTTONDOWN As Integer = &H201, WM_RBUTTONDOWN As Integer = &H204
        Dim Target As Control = Control.FromHandle(m.HWnd)
        If (m.Msg = WM_LBUTTONDOWN Or m.Msg = WM_RBUTTONDOWN) AndAlso (Target Is Nothing OrElse Target.FindForm() IsNot Me) Then
            frmPanel_Deactivate(Me, EventArgs.Empty)
        End If
        Return False
    End Function
End Class
