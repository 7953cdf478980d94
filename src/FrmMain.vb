''' <summary>
''' The main window: the audio URL with Start/Stop, the playback device, level, mute, auto start,
''' always on top and a status line. Its settings are read on Load and written on closing.
''' </summary>
Public Class FrmMain

    Public Sub New()
        InitializeComponent()
        ' Stores this window in Main.fMain; the title joins Main's name, version and build fields,
        ' with no space between the last two.
        Main.fMain = Me
        Me.Text = Main.ProgramName & " " & Main.VersionNumber & Main.BuildNumber
    End Sub

    Private Sub FrmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The device names go in before the saved device is selected below, because SelectedItem
        ' can only pick an entry that is already in the list.
        ComboBox2.Items.AddRange(GetWaveOutDevCaps())
        ReadConfig()
        If ComboBox1.Items.Count > 0 Then ComboBox1.SelectedIndex = 0
        ComboBox2.SelectedItem = Main.WaveOutID
        ' Setting TrackBar.Value outside its range throws, so the saved level is clamped first:
        ' 150 becomes 100 and -5 becomes 0. If the value changes, ValueChanged copies it back into
        ' Main.AudioLevel.
        TrackBar1.Value = Math.Max(0, Math.Min(100, Main.AudioLevel))
        CheckBox3.Checked = Main.AudioMute
        Timer1.Start()
        ' Auto start runs last, once the URL list, device, level and mute are in place, and goes
        ' through the same handler as a click on Start.
        If CheckBox1.Checked Then Button1_Click(Button1, EventArgs.Empty)
    End Sub

    Private Sub FrmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Stop comes first, so the receive thread has ended and the device is closed before the
        ' settings are written.
        URLAudio.Stop()
        WriteConfig()
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        If Button1.Text = "Start" Then
            If Not ComboBox1.Items.Contains(ComboBox1.Text) Then ComboBox1.Items.Add(ComboBox1.Text)
            ' The button becomes Stop only when Start succeeds. On failure Start has set
            ' ErrorText, so the ShowStatus call below reports it and leaves the button on Start.
            If URLAudio.Start(ComboBox1.Text) Then Button1.Text = "Stop"
        Else
            URLAudio.Stop()
            Button1.Text = "Start"
        End If
        ShowStatus()
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ShowStatus()
    End Sub

    ''' <summary>
    ''' Also stops a stream that ended by itself and shows why.
    ''' </summary>
    Private Sub ShowStatus()
        Dim Reason As String = URLAudio.ErrorText
        If Reason <> String.Empty Then
            ' ErrorText is cleared before the stop and the message, so the next timer tick does
            ' not report the same reason again.
            URLAudio.ErrorText = String.Empty
            URLAudio.Stop()
            Button1.Text = "Start"
            Message(Me, Reason)
        End If
        Label1.Text = If(Main.URLAudioTCPConnected, "Connected", "Not connected") & "  " & FormatDuration(Main.URLAudioStartTime) &
            "  RX " & Main.URLAudioBytesRX & "  TX " & Main.URLAudioBytesTX & "  Packets " & Main.URLAudioTotalPackets & "  Lost " & Main.URLAudioLostPackets
    End Sub

    Private Sub ComboBox2_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox2.SelectedIndexChanged
        Main.WaveOutID = ComboBox2.Text
    End Sub

    Private Sub TrackBar1_ValueChanged(sender As Object, e As EventArgs) Handles TrackBar1.ValueChanged
        Main.AudioLevel = TrackBar1.Value
        If Main.WaveOut1 IsNot Nothing Then Main.WaveOut1.SetVolume()
    End Sub

    Private Sub CheckBox3_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox3.CheckedChanged
        Main.AudioMute = CheckBox3.Checked
        If Main.WaveOut1 IsNot Nothing Then Main.WaveOut1.SetVolume()
    End Sub

    Private Sub CheckBox2_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox2.CheckedChanged
        Me.TopMost = CheckBox2.Checked
    End Sub

End Class
