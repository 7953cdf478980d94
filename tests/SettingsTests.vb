<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test writes its own App.cfg beside the program, and Dispose deletes it. The tests run one
''' at a time because they share Main's module fields and that file.
''' </summary>
Public Class SettingsTests
    Implements IDisposable

    Private ReadOnly ConfigFile As String = AppPath() & "App.cfg"

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.File.Delete(ConfigFile)
    End Sub

    <Fact>
    Public Sub ClosingWritesBackWhatLoadShowsWithTheChanges()
        ' The file holds a header line, a blank line and every setting, including a non-ASCII URL,
        ' so the saved file at the end can be compared line by line.
        IO.File.WriteAllLines(ConfigFile, {"App CONFIGURATION FILE", "", "[PROGRAM LOCATION]=30,40", "[PLAYBACK DEVICE ID]=Stand-in Output 1",
            "[AUTO START]=False", "[ALWAYS ON TOP]=True", "[AUDIO LEVEL]=40", "[AUDIO MUTE]=True", "[AUDIO URL 0]=rtsp://127.0.0.1/a",
            "[AUDIO URL 1]=rtsp://127.0.0.1/café", "[AUDIO URL SCANNER PORT]=8554"})
        Using Form As New FrmMain
            Form.Show()
            Assert.Equal("App 1.0.0", Form.Text)
            Assert.Equal(New Point(30, 40), Form.Location)
            Assert.Equal({"Primary Sound Playback Device", "Stand-in Output 0", "Stand-in Output 1", "None"}, Form.ComboBox2.Items.Cast(Of String))
            Assert.Equal("Stand-in Output 1", Form.ComboBox2.Text)
            Assert.False(Form.CheckBox1.Checked)
            Assert.True(Form.CheckBox2.Checked And Form.TopMost)
            Assert.Equal(40, Form.TrackBar1.Value)
            Assert.True(Form.CheckBox3.Checked)
            Assert.Equal({"rtsp://127.0.0.1/a", "rtsp://127.0.0.1/café"}, Form.ComboBox1.Items.Cast(Of String))
            Assert.Equal("rtsp://127.0.0.1/a", Form.ComboBox1.Text)
            Form.Location = New Point(50, 60)
            Form.ComboBox2.SelectedIndex = 0
            ' Ticking auto start here starts nothing, because only Load acts on it; the new value
            ' is only saved on closing.
            Form.CheckBox1.Checked = True
            Form.CheckBox2.Checked = False
            Assert.False(Form.TopMost)
            Form.TrackBar1.Value = 70
            Form.CheckBox3.Checked = False
            ' Closing raises FormClosing, which stops the stream and writes the file that is
            ' checked below.
            Form.Close()
        End Using
        ' The lines keep their order and wording, and only the changed values differ. The URL list
        ' is saved as it was loaded, since nothing was started.
        Assert.Equal({"App CONFIGURATION FILE", "", "[PROGRAM LOCATION]=50,60", "[PLAYBACK DEVICE ID]=Primary Sound Playback Device",
            "[AUTO START]=True", "[ALWAYS ON TOP]=False", "[AUDIO LEVEL]=70", "[AUDIO MUTE]=False", "[AUDIO URL 0]=rtsp://127.0.0.1/a",
            "[AUDIO URL 1]=rtsp://127.0.0.1/café", "[AUDIO URL SCANNER PORT]=8554"}, IO.File.ReadAllLines(ConfigFile))
    End Sub

    <Fact>
    Public Sub BadValuesKeepTheDefaults()
        ' Every value is unreadable or empty, and Load must fall back to the defaults without
        ' throwing.
        IO.File.WriteAllLines(ConfigFile, {"[AUDIO LEVEL]=abc", "[AUDIO URL SCANNER PORT]=x", "[PROGRAM LOCATION]=a,b", "[AUDIO URL 0]="})
        Using Form As New FrmMain
            Form.Show()
            Assert.Equal(Point.Empty, Form.Location)
            Assert.Equal(100, Form.TrackBar1.Value)
            ' The port falls back to 554 even if an earlier test left another value in Main.
            Assert.Equal("554", Main.URLAudioTCPScannerPort)
            ' The empty URL entry adds nothing, so Load has no first URL to select.
            Assert.Empty(Form.ComboBox1.Items)
            Assert.Equal("Primary Sound Playback Device", Form.ComboBox2.Text)
        End Using
    End Sub

    <Fact>
    Public Sub DeviceIdsComeFromTheDeviceNames()
        ' -1 is the wave mapper id, which the stub's waveOutOpen maps to device 0, and names match
        ' without regard to case. None and unknown names give 9999, which waveOutOpen rejects, so
        ' a WaveOut opened on them stays closed and plays nothing.
        Assert.Equal(-1, GetWaveOutDeviceID("Primary Sound Playback Device"))
        Assert.Equal(1, GetWaveOutDeviceID("stand-in output 1"))
        Assert.Equal(9999, GetWaveOutDeviceID("None"))
        Assert.Equal(9999, GetWaveOutDeviceID("Gone"))
    End Sub

    <Fact>
    Public Sub HelpersFormatParseCountWriteAndDownload()
        ' A start time of Nothing shows as zero, and a span of more than a day adds a leading day
        ' count.
        Assert.Equal("00:00:00", FormatDuration(Nothing))
        Assert.Equal("02:03:04", FormatDuration(Now.Subtract(New TimeSpan(2, 3, 4))))
        Assert.Equal("1:02:03:04", FormatDuration(Now.Subtract(New TimeSpan(1, 2, 3, 4))))
        Assert.True(IsNumericStr("-1,000.5e1"))
        Assert.False(IsNumericStr("x") Or IsNumericStr(Nothing))
        Assert.Equal(2, CountChar("aAa", "aa"))
        Assert.Equal(0, CountChar(Nothing, "a"))
        Assert.Equal("15:04:05", GetCurrentTime(New Date(2026, 1, 1, 15, 4, 5)))
        Dim Name As String = IO.Path.GetTempFileName
        ' FileWrite ends each text with a CRLF; True appends to the file and False replaces it.
        FileWrite(Name, "a", False)
        FileWrite(Name, "b", True)
        Assert.Equal("a" & vbCrLf & "b" & vbCrLf, IO.File.ReadAllText(Name))
        FileWrite(Name, "c", False)
        Assert.Equal("c" & vbCrLf, IO.File.ReadAllText(Name))
        Dim URL As String = "http://127.0.0.1:" & URLAudioTests.FreePort() & "/"
        Using Listener As New Net.HttpListener
            Listener.Prefixes.Add(URL)
            Listener.Start()
            Dim Server = Threading.Tasks.Task.Run(
                Sub()
                    Dim Response As Net.HttpListenerResponse = Listener.GetContext().Response
                    ' The last byte, &HE9, is not valid UTF-8 on its own, and the expected result
                    ' keeps it as the single character U+00E9.
                    Response.OutputStream.Write({&H63, &H61, &H66, &HE9}, 0, 4)
                    Response.Close()
                End Sub)
            Assert.Equal("caf" & ChrW(&HE9), HttpDownloadString(URL))
        End Using
        ' Once the listener is disposed nothing answers, and the download gives an empty string
        ' instead of throwing.
        Assert.Equal(String.Empty, HttpDownloadString(URL))
    End Sub

End Class
