''' <summary>
''' One voice-leading correction (an item of colCorrect), and Correct_Area, which finds them.
''' </summary>
Partial Public Class Correct
    ''' <summary>Position of the correction in colCorrect.</summary>
    Public Index As Integer
    ''' <summary>First and last area the correction covers.</summary>
    Public Area1 As Integer
    Public Area2 As Integer
    ''' <summary>False once a later check of one of its areas has replaced it.</summary>
    Public Enabled As Boolean = True
    ''' <summary>The two voices concerned, lower first.</summary>
    Public Voice1 As Short
    Public Voice2 As Short
    ''' <summary>Number of its message (StringWord 700-704).</summary>
    Public MessageNumber As Integer

    ''' <summary>The message with its bar and voices, as the list and the main window show it.</summary>
    Public Function Text() As String
        Return fMessage.StringWord(705) & " " & Note.GetBar(Area1) & ": " & fMessage.StringWord(MessageNumber) &
            " (" & fMessage.StringWord(103 + Voice1) & ", " & fMessage.StringWord(103 + Voice2) & ")"
    End Function

    ''' <summary>
    ''' Checks the area against the nearest areas before and after it that hold notes (parallel
    ''' fifths, octaves or unisons of two voices moving the same way) and within itself (voice
    ''' crossing, more than an octave between tenor and alto or alto and soprano). The corrections
    ''' that covered the area are disabled, the findings added, and the message list rebuilt.
    ''' </summary>
    Public Sub Correct_Area(ByVal Area As Integer)
        For Each Item As Correct In colCorrect
            If Item.Area1 <= Area And Item.Area2 >= Area Then Item.Enabled = False
        Next
        Dim PreArea As Integer = Area - 1
        Do While PreArea > 0 AndAlso CurrentArea(PreArea, "NoteCount") = 0
            PreArea -= 1
        Loop
        Dim NextArea As Integer = Area + 1
        Do While NextArea <= Score.AreaCount AndAlso CurrentArea(NextArea, "NoteCount") = 0
            NextArea += 1
        Loop
        If PreArea > 0 Then CheckMotion(PreArea, Area)
        For Voice1 As Short = 1 To 3
            For Voice2 As Short = Voice1 + 1 To 4
                Dim Low As Short = GetNotePitch(Area, Voice1, False)
                Dim High As Short = GetNotePitch(Area, Voice2, False)
                If Low > 0 And High > 0 Then
                    If Low > High Then Add(Area, Area, Voice1, Voice2, 703)
                    If Voice1 >= 2 And Voice2 = Voice1 + 1 And High - Low > 12 Then Add(Area, Area, Voice1, Voice2, 704)
                End If
            Next
        Next
        If NextArea <= Score.AreaCount Then CheckMotion(Area, NextArea)
        fMessage.ReMake_Message()
    End Sub

    ''' <summary>Parallel fifths (700), octaves (701) or unisons (702) from Area1 to Area2: two voices
    ''' that both move the same way and sound the same interval class in both areas.</summary>
    Private Sub CheckMotion(ByVal Area1 As Integer, ByVal Area2 As Integer)
        For Voice1 As Short = 1 To 3
            For Voice2 As Short = Voice1 + 1 To 4
                Dim Low1 As Short = GetNotePitch(Area1, Voice1, False), Low2 As Short = GetNotePitch(Area2, Voice1, False)
                Dim High1 As Short = GetNotePitch(Area1, Voice2, False), High2 As Short = GetNotePitch(Area2, Voice2, False)
                If Low1 > 0 And Low2 > 0 And High1 > 0 And High2 > 0 AndAlso Low1 <> Low2 AndAlso
                    Math.Sign(Low2 - Low1) = Math.Sign(High2 - High1) Then
                    Dim Interval1 As Integer = Math.Abs(High1 - Low1)
                    Dim Interval2 As Integer = Math.Abs(High2 - Low2)
                    If Interval1 Mod 12 = 7 And Interval2 Mod 12 = 7 Then Add(Area1, Area2, Voice1, Voice2, 700)
                    If Interval1 Mod 12 = 0 And Interval2 Mod 12 = 0 Then Add(Area1, Area2, Voice1, Voice2, If(Interval1 + Interval2 = 0, 702, 701))
                End If
            Next
        Next
    End Sub

    Private Shared Sub Add(ByVal Area1 As Integer, ByVal Area2 As Integer, ByVal Voice1 As Short, ByVal Voice2 As Short, ByVal MessageNumber As Integer)
        colCorrect.Add(New Correct With {.Index = colCorrect.Count + 1, .Area1 = Area1, .Area2 = Area2,
            .Voice1 = Voice1, .Voice2 = Voice2, .MessageNumber = MessageNumber})
    End Sub
End Class
