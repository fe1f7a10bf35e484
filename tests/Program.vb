Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the program once as Sub Main does (without its message loop), and drives it as a user
''' does: a new score through dlgNew, keys through frmMain's key handling, messages pumped.
''' </summary>
Public Module Program
    Private NoteKeys() As Keys = {Keys.X, Keys.Z, Keys.A, Keys.Q, Keys.D1, Keys.D2, Keys.D3, Keys.D4, Keys.D5,
                                  Keys.D6, Keys.D7, Keys.D8, Keys.D9, Keys.D0, Keys.O, Keys.K, Keys.M}

    Public Sub Start()
        If fBase Is Nothing Then
            CreateWindows().Show()
            Pump(100)
        End If
        IsLicense = False
        fControl.nudChordAssistant.Value = 1
        fControl.nudCorrection.Value = 2
    End Sub

    ''' <summary>A new score made through dlgNew: Key is the dialog's key item (7 C major, 9 D major,
    ''' 22 A minor); Given 0 free, 1 bass given, 4 soprano given.</summary>
    Public Function NewScore(ByVal Bars As Integer, Optional ByVal Key As Integer = 7, Optional ByVal Given As Integer = 0,
                             Optional ByVal Beats As Integer = 4, Optional ByVal Resolution As Integer = 1) As dlgNew
        Start()
        If CurInsertArea > 0 Then fBase.FinishKeyPress(True)
        Dim fNew As New dlgNew With {.Tag = "New"}
        fNew.Show()
        fNew.nudBars.Value = Bars
        fNew.nudBeats.Value = Beats
        fNew.nudResolution.Value = Resolution
        fNew.cboKey.SelectedIndex = Key
        fNew.rdoBass.Checked = (Given = 1)
        fNew.rdoSoprano.Checked = (Given = 4)
        fNew.btnOK.PerformClick()
        Pump(50)
        Return fNew
    End Function

    ''' <summary>A key pressed on the score, as Windows Forms hands it on: IsInputKey, then KeyDown.</summary>
    Public Sub Press(ByVal KeyData As Keys)
        Invoke(fMain, "IsInputKey", KeyData)
        Invoke(fMain, "OnKeyDown", New KeyEventArgs(KeyData))
        Invoke(fMain, "OnKeyUp", New KeyEventArgs(KeyData))
        Pump(30)
    End Sub

    ''' <summary>Enters a note by the keyboard: the voice's button, then the key of the position.</summary>
    Public Function PutNote(ByVal Area As Integer, ByVal Voice As Short, ByVal Position As Integer) As Integer
        If Not fBase.Voice_Select(Voice, Area) Then Return 0
        Press(NoteKeys(Position - If(Position > 28, 35, 10)))
        Return VoiceNote(Area, Voice)
    End Function

    ''' <summary>Enters four notes (bass, tenor, alto, soprano positions) and waits for the checks.</summary>
    Public Sub PutChord(ByVal Area As Integer, ByVal ParamArray Positions() As Integer)
        For Voice As Short = 1 To 4
            PutNote(Area, Voice, Positions(Voice - 1))
        Next
        fBase.FinishKeyPress(True)
        Pump(450)
    End Sub

    ''' <summary>The pointer on the score at a staff position of an area: moved there, then
    ''' pressed and released with Button unless Button is None.</summary>
    Public Sub Mouse(ByVal Area As Integer, ByVal Position As Integer, Optional ByVal Button As MouseButtons = MouseButtons.Left)
        Dim e As New MouseEventArgs(Button, 1, CInt(NotesAreaX(Area)), CInt(NotesAreaY(Area, Position)), 0)
        Invoke(fMain.picScore, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, e.X, e.Y, 0))
        If Button = MouseButtons.None Then Exit Sub
        Invoke(fMain.picScore, "OnMouseDown", e)
        Invoke(fMain.picScore, "OnMouseUp", e)
        Pump(30)
    End Sub

    Public Function Invoke(ByVal Target As Object, ByVal Name As String, ByVal ParamArray Args() As Object) As Object
        Return Target.GetType().GetMethod(Name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).Invoke(Target, Args)
    End Function

    ''' <summary>Runs the message loop for about Milliseconds, and until the chord check is done.</summary>
    Public Sub Pump(ByVal Milliseconds As Integer)
        Dim Until As Date = Date.Now.AddMilliseconds(Milliseconds)
        Do
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        Loop While Date.Now < Until Or fMain.BackgroundWorker1.IsBusy
        Application.DoEvents()
    End Sub
End Module
