''' <summary>
''' The list of corrections on the message panel, and their display on the score.
''' </summary>
Partial Public Class frmMessage
    Public Sub Clear_Correct(ByVal IsAll As Boolean)
    End Sub

    Public Sub Display_Correct(ByVal Index As Integer)
    End Sub

    Public Sub ReMake_Message()
    End Sub
End Class
