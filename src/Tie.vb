''' <summary>
''' Ties: a tie joins two notes of one voice and pitch in neighbouring areas; both notes carry the
''' tie's number in TieIndex, and playback holds the first into the second.
''' </summary>
Public Module Tie
    Private TieCount As Integer

    Public Sub Load(ByVal Note1 As Integer, ByVal Note2 As Integer, ByVal cpb As PictureBox)
        TieCount += 1
        cNote.TieIndex(Note1) = TieCount
        cNote.TieIndex(Note2) = TieCount
        Note.ReDrawArea(Math.Max(cNote.Area(Note1), cNote.Area(Note2)))
        SetEdit(True)
    End Sub

    Public Sub Delete(ByVal TieIndex As Integer, ByVal cpb As PictureBox)
        Dim Areas As New List(Of Integer)
        For i As Integer = 1 To colNotes.Count
            If cNote.TieIndex(i) = TieIndex Then
                cNote.TieIndex(i) = 0
                Areas.Add(cNote.Area(i))
            End If
        Next
        For Each Area As Integer In Areas
            Note.ReDrawArea(Area)
        Next
        SetEdit(True)
    End Sub
End Module
