''' <summary>
''' The main window: voice buttons, the panels in SplitContainer3.Panel1, the score (fMain) in
''' Panel2, and a status strip for messages and progress.
''' </summary>
Public Class frmBase
    Inherits Form
    Public StatusStrip1 As New StatusStrip
    Public lblMessage As New ToolStripStatusLabel With {.Spring = True, .TextAlign = ContentAlignment.MiddleLeft}
    Public PrgBar As New ToolStripProgressBar With {.Visible = False}
    Public ToolStrip1 As New ToolStrip
    Public WithEvents FreezeToolStripBtn As New ToolStripButton With {.Text = "Freeze", .Visible = False}
    Public SplitContainer3 As New SplitContainer With {.Dock = DockStyle.Fill, .FixedPanel = FixedPanel.Panel1}

    Public Sub New()
        Text = Application.ProductName
        ClientSize = New Size(900, 640)
        StatusStrip1.Items.AddRange({lblMessage, PrgBar})
        For Voice As Short = 0 To 4
            Dim Button As New ToolStripButton With {.Text = fMessage.StringWord(103 + Voice), .Tag = Voice}
            AddHandler Button.Click, AddressOf VoiceButton_Click
            ToolStrip1.Items.Add(Button)
        Next
        ToolStrip1.Items.Add(FreezeToolStripBtn)
        Controls.Add(SplitContainer3)
        Controls.Add(ToolStrip1)
        Controls.Add(StatusStrip1)
        SplitContainer3.SplitterDistance = 180
    End Sub

    Public Sub Message(ByVal Text As String, ByVal Color As Color, ByVal IsBold As Boolean)
        lblMessage.Text = Text
        lblMessage.ForeColor = Color
        lblMessage.Font = New Font(lblMessage.Font, If(IsBold, FontStyle.Bold, FontStyle.Regular))
    End Sub

    ''' <summary>Starts keyboard insertion at the current note's area, else area 1.</summary>
    Private Sub VoiceButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim Area As Integer = CurInsertArea
        If Area = 0 Then Area = If(CurNoteIndex > 0, cNote.Area(CurNoteIndex), 1)
        If Not Voice_Select(CType(sender, ToolStripButton).Tag, Area) Then Beep()
        fMain.Select()
    End Sub

    ''' <summary>Starts or moves keyboard insertion to Area with Voice fixed (0 none). False where
    ''' that area or voice can't take a note.</summary>
    Public Function Voice_Select(ByVal Voice As Short, ByVal Area As Integer) As Boolean
        If Area < 1 Or Area > Score.AreaCount Then Return False
        Dim cblChord As ChordLabel = colChordLabel(Area)
        If Not cblChord.EnabledChordBox Or (Voice > 0 AndAlso CurrentArea(Area, Voice)) Then Return False
        Dim LastArea As Integer = CurInsertArea
        CurInsertArea = 0
        If LastArea > 0 And LastArea <> Area Then fMain.Area_ReDraw(LastArea)
        CurInsertArea = Area
        fIndicator.lblVoice.Tag = Voice
        fIndicator.lblVoice.Text = fMessage.StringWord(103 + Voice)
        fMain.Area_ReDraw(Area)
        Return True
    End Function

    ''' <summary>Ends keyboard insertion; IsReset also frees the fixed voice.</summary>
    Public Sub FinishKeyPress(ByVal IsReset As Boolean)
        Dim LastArea As Integer = CurInsertArea
        CurInsertArea = 0
        If IsReset Then
            fIndicator.lblVoice.Tag = CShort(0)
            fIndicator.lblVoice.Text = fMessage.StringWord(103)
        End If
        If LastArea > 0 Then fMain.Area_ReDraw(LastArea)
    End Sub

    ''' <summary>Locks the notes of a new exercise's given part and hides itself.</summary>
    Private Sub FreezeToolStripBtn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles FreezeToolStripBtn.Click
        For i As Integer = 1 To colNotes.Count
            If cNote.Enabled(i) Then cNote.Locked(i) = True
        Next
        If CurNoteIndex > 0 Then
            Note.ChangeNotesColor(CurNoteIndex, Brushes.Black, fMain.picScore)
            CurNoteIndex = 0
        End If
        FreezeToolStripBtn.Visible = False
        SetEdit(True)
        fMain.Select()
    End Sub
End Class
