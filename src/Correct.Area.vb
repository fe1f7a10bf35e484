''' <summary>
''' One voice-leading correction (an item of colCorrect), and Correct_Area, which finds them.
''' </summary>
Partial Public Class Correct
    Public Index As Integer
    Public Area1 As Integer
    Public Area2 As Integer
    Public Enabled As Boolean = True

    Public Sub Correct_Area(ByVal Area As Integer)
    End Sub
End Class
