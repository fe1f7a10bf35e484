''' <summary>
''' The new-score dialog: bars, beats per bar, areas per beat, key, free score or exercise with the
''' bass or the soprano given, and the score's options.
''' </summary>
Public Class dlgNew
    Inherits Form
    ''' <summary>
    ''' 0 bars can be picked here, but btnOK_Click refuses it with a message and keeps the dialog
    ''' open.
    ''' </summary>
    Public nudBars As New NumericUpDown With {.Minimum = 0, .Maximum = 64, .Value = 4}
    Public nudBeats As New NumericUpDown With {.Minimum = 1, .Maximum = 8, .Value = 4}
    ''' <summary>
    ''' Areas per beat: it is multiplied into AreaCount, and playback divides its 500 ms beat by it,
    ''' so 4 gives 125 ms per area.
    ''' </summary>
    Public nudResolution As New NumericUpDown With {.Minimum = 1, .Maximum = 4, .Value = 1}
    ''' <summary>Keys: items 0-14 major with -7..7 sharps, items 15-29 minor.</summary>
    Public cboKey As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Public rdoFree As New RadioButton With {.Text = "Free score", .Checked = True}
    Public rdoBass As New RadioButton With {.Text = "Exercise, bass given"}
    Public rdoSoprano As New RadioButton With {.Text = "Exercise, soprano given"}
    Public chkNotHarmony As New CheckBox With {.Text = "Non-harmonic tones"}
    Public chkInternalChange As New CheckBox With {.Text = "Internal change"}
    Public chkChangeKey As New CheckBox With {.Text = "Key changes"}
    Public chkMoreModulate As New CheckBox With {.Text = "More modulations"}
    Public lblError As New Label With {.ForeColor = Color.Red}
    Public WithEvents btnOK As New Button With {.Text = "OK"}
    Public btnCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Text = "New score"
        FormBorderStyle = FormBorderStyle.FixedDialog
        ClientSize = New Size(330, 330)
        AcceptButton = btnOK
        CancelButton = btnCancel
        ' Minor 0 then 1 outside and tonality -7 to 7 inside give item index Minor * 15 + Tonality
        ' + 7, which btnOK_Click reverses; each name is the user's 5-character language field,
        ' trimmed.
        For Minor As Integer = 0 To 1
            For Tonality As Integer = -7 To 7
                cboKey.Items.Add(fIndicator.KeyString(Tonality, Minor = 1).Substring(User.LanguageMusical * 5, 5).TrimEnd())
            Next
        Next
        ' Index 7 is tonality 0, major.
        cboKey.SelectedIndex = 7
        Dim Y As Integer = 10
        For Each Row As Object() In {New Object() {"Bars", nudBars}, New Object() {"Beats per bar", nudBeats},
                                     New Object() {"Areas per beat", nudResolution}, New Object() {"Key", cboKey}}
            ' Each row puts its caption at the left and its control at x 130 on the same line, 28
            ' pixels below the last row.
            Controls.Add(New Label With {.Text = Row(0), .Left = 10, .Top = Y + 3, .Width = 110})
            CType(Row(1), Control).SetBounds(130, Y, 80, 20)
            Controls.Add(Row(1))
            Y += 28
        Next
        For Each c As Control In New Control() {rdoFree, rdoBass, rdoSoprano, chkNotHarmony, chkInternalChange, chkChangeKey, chkMoreModulate}
            c.SetBounds(10, Y, 300, 20)
            Controls.Add(c)
            Y += 22
        Next
        lblError.SetBounds(10, Y, 300, 18)
        btnOK.SetBounds(150, Y + 22, 75, 24)
        btnCancel.SetBounds(235, Y + 22, 75, 24)
        Controls.AddRange({lblError, btnOK, btnCancel})
    End Sub

    ''' <summary>Sets Score and ScorePlus from the dialog and lays the new score out; 0 bars is refused.</summary>
    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        If nudBars.Value = 0 Then
            lblError.Text = "A score needs at least one bar."
            Exit Sub
        End If
        ' Reverses the item order: index 18 gives 18 Mod 15 - 7 = -4 and IsMinor True.
        Dim Tonality As Short = cboKey.SelectedIndex Mod 15 - 7
        Dim IsMinor As Boolean = cboKey.SelectedIndex >= 15
        With Score
            .ID = ""
            .Copyright = Environment.UserName
            .Bars = nudBars.Value
            .BeatsPerBar = nudBeats.Value
            .Resolution = nudResolution.Value
            ' For example 4 bars of 4 beats at 2 areas per beat give 32 areas.
            .AreaCount = .Bars * .BeatsPerBar * .Resolution
            .IsExercises = Not rdoFree.Checked
            ' The arrays run from 0 to AreaCount, so areas 1 to AreaCount index them directly and
            ' element 0 is filled as well; a soprano exercise sets IsBase False, as a free score
            ' does.
            ReDim .IsBase(.AreaCount)
            ReDim .Tonality(.AreaCount)
            ReDim .IsMinor(.AreaCount)
            For Area As Integer = 0 To .AreaCount
                .IsBase(Area) = rdoBass.Checked
                .Tonality(Area) = Tonality
                .IsMinor(Area) = IsMinor
            Next
        End With
        With ScorePlus
            .NotHarmony = chkNotHarmony.Checked
            .InternalChange = chkInternalChange.Checked
            .ChangeKey = chkChangeKey.Checked
            .MoreModulate = chkMoreModulate.Checked
        End With
        ' The key and Score's arrays are set before Score_Initialize lays the score out on
        ' picScore.
        BuildTonality(Tonality, IsMinor)
        Score_Initialize(fMain.picScore, True)
        fBase.FreezeToolStripBtn.Visible = Score.IsExercises
        SetEdit(False)
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
