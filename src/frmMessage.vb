''' <summary>
''' Message panel: the numbered texts of Messages.txt, chord names, and the list of corrections.
''' </summary>
Partial Public Class frmMessage
    Inherits Form
    Public lstMessage As New ListBox With {.Dock = DockStyle.Fill, .IntegralHeight = False}
    ''' <summary>
    ''' Shared by every instance and filled once, on the first lookup; Nothing means Messages.txt
    ''' has not been read yet.
    ''' </summary>
    Private Shared Texts As Dictionary(Of String, String)

    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        Height = 160
        Controls.Add(lstMessage)
    End Sub

    ''' <summary>
    ''' Looks a key up in Messages.txt, which is read from the assembly's folder and holds lines of
    ''' the form key=text.
    ''' </summary>
    Private Shared Function MessageText(ByVal Key As String) As String
        If Texts Is Nothing Then
            Texts = New Dictionary(Of String, String)
            Dim Path As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(frmMessage).Assembly.Location), "Messages.txt")
            For Each Line As String In IO.File.ReadAllLines(Path)
                Dim Eq As Integer = Line.IndexOf("="c)
                ' Lines starting with # are skipped, and so are lines whose first = is missing or
                ' is the first character; a repeated key keeps its last text.
                If Eq > 0 And Not Line.StartsWith("#") Then Texts(Line.Substring(0, Eq)) = Line.Substring(Eq + 1)
            Next
        End If
        Dim Value As String = ""
        Texts.TryGetValue(Key, Value)
        Return Value
    End Function

    Public Function StringWord(ByVal Number As Integer) As String
        ' Number 12 looks up key W12; StringDisplay uses the D prefix the same way.
        Return MessageText("W" & Number)
    End Function

    Public Function StringDisplay(ByVal Number As Integer) As String
        Return MessageText("D" & Number)
    End Function

    ''' <summary>Degree numeral and figure: I, V6, I46, V7, II56, V34, V2.</summary>
    Public Function ChordName(ByVal ChordIndex As Integer) As String
        If ChordIndex <= 0 Then Return ""
        Dim Numeral() As String = {"", "I", "II", "III", "IV", "V", "VI", "VII"}
        Dim cc As Chord = cChord.GetChord(ChordIndex)
        ' Seventh chords take a figure by inversion 0 to 3, triads 0 to 2: Group 5 with Invert 1
        ' gives V56 as a seventh and V6 as a triad.
        If cc.Tensions = 7 Then Return Numeral(cc.Group) & {"7", "56", "34", "2"}(cc.Invert)
        Return Numeral(cc.Group) & {"", "6", "46"}(cc.Invert)
    End Function
End Class
