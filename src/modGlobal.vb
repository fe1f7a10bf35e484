''' <summary>
''' Global state shared by the score surface and its panels, and the program's start.
''' </summary>
Public Module modGlobal
    Public fMain As frmMain
    Public fBase As frmBase
    Public fIndicator As frmIndicator
    Public fControl As frmControl
    Public fMessage As frmMessage
    Public fChord As frmChord

    Public Score As New ScoreType
    Public ScorePlus As New ScorePlusType
    Public User As New UserType
    Public UserPlus As New UserPlusType

    Public cNote As New clsNotes
    Public colNotes As New Collection
    Public cSharpFlat As New SharpFlat
    Public colSharpFlat As New Collection
    Public cChord As New Chord
    Public cCorrect As New Correct
    Public colCorrect As New Collection
    Public colChordLabel As New Collection
    Public colChordBox As New Collection
    Public colKeyBox As New Collection
    Public colKeyLabel As New Collection
    Public collblPos As New Collection
    Public colBoxItem As New Collection
    ''' <summary>One Collection of note indices per area, read by position 1..AreaCount.</summary>
    Public colAreaNotesIndex As New Collection
    Public ArrayAreaChord(0, 2) As Integer
    ''' <summary>Resting Left (column 0) and Top (column 1) of each area's position marker.</summary>
    Public ArrayLabelPos(0, 1) As Integer
    ''' <summary>Keys the key box offers: column 0 tonality, column 1 minor flag (-1 minor).</summary>
    Public BoxTonality(14, 1) As Short

    ''' <summary>Declared here and set by nothing in the program: the licensed paths stay closed.</summary>
    Public IsLicense As Boolean
    Public IsfPanel As Boolean
    Public StaticCount As Integer
    Public CurNoteIndex As Integer
    Public CurInsertArea As Integer
    Public CurArea As Integer
    Public mClickIndex As Integer
    Public StartPlayArea As Integer = 1

    Public flagScore As Bitmap
    Public flagGraphics As Graphics
    Public clrScore As Brush = Brushes.White
    Public clrIChange As Color = Color.DarkCyan
    Public clrUnHarmony As Color = Color.SaddleBrown
    Public clrlblPos As Color = Color.LightGreen
    Public clrPlayStart As Color = Color.DodgerBlue
    Public clrChordDefault As Color = Color.White
    Public clrHalfCadence As Color = Color.LightYellow
    Public clrChordDisable As Color = Color.LightGray
    Public nColorCurrent As Brush = Brushes.Blue
    Public MaxPosition As Short = 60
    Public MinPosition As Short = 4

    ''' <summary>The start: reads the settings, creates the windows and runs the main window.</summary>
    Public Sub Main()
        Application.EnableVisualStyles()
        LoadSettings()
        Application.Run(CreateWindows())
    End Sub

    ''' <summary>Creates the main window with the panels in SplitContainer3.Panel1 and the score in
    ''' Panel2.</summary>
    Public Function CreateWindows() As frmBase
        fMessage = New frmMessage
        fIndicator = New frmIndicator
        fControl = New frmControl
        fChord = New frmChord
        fBase = frmBase
        fMain = New frmMain
        For Each Panel As Form In New Form() {fMessage, fChord, fControl, fIndicator}
            Panel.TopLevel = False
            Panel.FormBorderStyle = FormBorderStyle.None
            Panel.Dock = If(Panel Is fMessage, DockStyle.Fill, DockStyle.Top)
            fBase.SplitContainer3.Panel1.Controls.Add(Panel)
            Panel.Show()
        Next
        fMain.TopLevel = False
        fMain.FormBorderStyle = FormBorderStyle.None
        fMain.Dock = DockStyle.Fill
        fBase.SplitContainer3.Panel2.Controls.Add(fMain)
        fMain.Show()
        Return fBase
    End Function

    ''' <summary>Reads User and UserPlus from the program's .config appSettings; a missing key keeps
    ''' its default.</summary>
    Public Sub LoadSettings()
        Dim Settings As Specialized.NameValueCollection = Configuration.ConfigurationManager.AppSettings
        If Settings("LanguageMusical") IsNot Nothing Then User.LanguageMusical = CShort(Settings("LanguageMusical"))
        With UserPlus
            If Settings("DisplayChord") IsNot Nothing Then .DisplayChord = CBool(Settings("DisplayChord"))
            If Settings("ChangeChordOffBeat") IsNot Nothing Then .ChangeChordOffBeat = CBool(Settings("ChangeChordOffBeat"))
            If Settings("UpDownKeyPitch") IsNot Nothing Then .UpDownKeyPitch = CBool(Settings("UpDownKeyPitch"))
            If Settings("KeyMoveV") IsNot Nothing Then .KeyMoveV = CBool(Settings("KeyMoveV"))
            If Settings("KeyMoveVnew") IsNot Nothing Then .KeyMoveVnew = CBool(Settings("KeyMoveVnew"))
            If Settings("KeyKeepVoice") IsNot Nothing Then .KeyKeepVoice = CBool(Settings("KeyKeepVoice"))
        End With
    End Sub

    ''' <summary>Marks the score edited, or not, in the main window's title.</summary>
    Public Sub SetEdit(ByVal IsEdit As Boolean)
        fBase.Text = Application.ProductName & If(IsEdit, " *", "")
    End Sub

    ''' <summary>Fills BoxTonality with the keys the key box offers around the key, closest first:
    ''' rows 0-8 the key and its near relations, rows 9-14 the further ones.</summary>
    Public Sub BuildTonality(ByVal Tonality As Short, ByVal IsMinor As Boolean)
        ' Each pair is (sharps added to Tonality, minor flag); minor keys mirror major ones.
        Dim MajorRows(,) As Short = {{0, 0}, {0, -1}, {1, 0}, {-1, 0}, {1, -1}, {-1, -1}, {-3, -1}, {-4, -1}, {-2, -1},
                                     {2, 0}, {2, -1}, {-2, 0}, {3, 0}, {-3, 0}, {4, 0}}
        Dim MinorRows(,) As Short = {{0, -1}, {0, 0}, {1, -1}, {-1, -1}, {1, 0}, {-1, 0}, {3, 0}, {4, 0}, {2, 0},
                                     {2, -1}, {-2, -1}, {-2, 0}, {3, -1}, {-3, 0}, {4, -1}}
        Dim Rows(,) As Short = If(IsMinor, MinorRows, MajorRows)
        For Row As Integer = 0 To 14
            Dim Key As Integer = Tonality + Rows(Row, 0)
            ' Beyond seven sharps or flats the enharmonic key is taken.
            If Key > 7 Then Key -= 12
            If Key < -7 Then Key += 12
            BoxTonality(Row, 0) = Key
            BoxTonality(Row, 1) = Rows(Row, 1)
        Next
    End Sub

    Public Class ScoreType
        Public ID As String = ""
        Public Copyright As String = ""
        Public Bars As Integer
        Public AreaCount As Integer
        Public BeatsPerBar As Integer = 4
        ''' <summary>Areas per beat.</summary>
        Public Resolution As Integer = 1
        Public IsExercises As Boolean
        Public IsBase(0) As Boolean
        Public Tonality(0) As Short
        Public IsMinor(0) As Boolean
        Public RangeBasH As Short = 62
        Public RangeTnrH As Short = 67
        Public RangeTnrL As Short = 48
        Public RangeAltH As Short = 74
        Public RangeAltL As Short = 55
        Public RangeSopL As Short = 60
    End Class

    Public Class ScorePlusType
        Public NotHarmony As Boolean
        Public InternalChange As Boolean
        Public ChangeKey As Boolean
        Public MoreModulate As Boolean
    End Class

    Public Class UserType
        Public LanguageMusical As Short
    End Class

    Public Class UserPlusType
        Public DisplayChord As Boolean
        Public ChangeChordOffBeat As Boolean
        Public UpDownKeyPitch As Boolean
        Public KeyMoveV As Boolean = True
        Public KeyMoveVnew As Boolean = True
        Public KeyKeepVoice As Boolean
    End Class
End Module
