''' <summary>
''' The list of corrections on the message panel, and their display on the score.
''' </summary>
Partial Public Class frmMessage
    ''' <summary>Notes that Display_Correct marked on the score.</summary>
    Private MarkedNotes As New List(Of Integer)

    ''' <summary>Draws the marked notes again in black (the current note in nColorCurrent); IsAll
    ''' also clears the main window's message.</summary>
    Public Sub Clear_Correct(ByVal IsAll As Boolean)
        For Each i As Integer In MarkedNotes
            Note.ChangeNotesColor(i, If(i = CurNoteIndex, nColorCurrent, Brushes.Black), fMain.picScore)
        Next
        MarkedNotes.Clear()
        If IsAll Then fBase.Message("", Color.Black, False)
    End Sub

    ''' <summary>Shows correction Index of colCorrect on the main window and marks its notes red.</summary>
    Public Sub Display_Correct(ByVal Index As Integer)
        Dim Item As Correct = colCorrect(Index)
        fBase.Message(Item.Text, Color.Red, True)
        For Area As Integer = Item.Area1 To Item.Area2
            For Each Voice As Short In {Item.Voice1, Item.Voice2}
                Dim i As Integer = VoiceNote(Area, Voice)
                If i > 0 Then
                    Note.ChangeNotesColor(i, Brushes.Red, fMain.picScore)
                    MarkedNotes.Add(i)
                End If
            Next
        Next
    End Sub

    ''' <summary>Fills lstMessage with the enabled corrections' messages, each with its bar.</summary>
    Public Sub ReMake_Message()
        lstMessage.Items.Clear()
        For Each Item As Correct In colCorrect
            If Item.Enabled Then lstMessage.Items.Add(Item.Text)
        Next
    End Sub
End Class
