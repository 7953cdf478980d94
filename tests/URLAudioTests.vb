''' <summary>
''' Tests URLAudio against the scanner stub and the Wave stub, whose device 0 output is appended to
''' WaveOut0.raw. Each test starts with that file deleted, and Played reads it back as 16-bit
''' samples to compare with the Linear pattern. The first test starts the stream through the form's
''' auto start. The second calls Play directly with built packets, and the third points Start at a
''' port where nothing listens.
''' </summary>
Public Class URLAudioTests
    Implements IDisposable

    ''' <summary>
    ''' A u-law pattern and the samples that G.711 gives for it.
    ''' </summary>
    Private ReadOnly ULaw As Byte() = {&H80, &H0, &HFF, &HF0}
    ''' <summary>
    ''' Tracing ULawToLinear: &amp;H80 inverts to &amp;H7F (exponent 7, mantissa 15), so ((15
    ''' &lt;&lt; 3) + 132) &lt;&lt; 7 = 32256, and subtracting 132 gives 32124. &amp;H00 inverts
    ''' with the sign bit set and gives -32124. &amp;HF0 inverts to &amp;H0F and gives 252 - 132 =
    ''' 120.
    ''' </summary>
    Private ReadOnly Linear As Short() = {32124, -32124, 0, 120}

    Public Sub New()
        IO.File.Delete("WaveOut0.raw")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.File.Delete(AppPath() & "App.cfg")
    End Sub

    Friend Shared Function FreePort() As Integer
        Dim Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Listener.Start()
        FreePort = CType(Listener.LocalEndpoint, Net.IPEndPoint).Port
        Listener.Stop()
    End Function

    Private Function Payload(ByVal Packets As Integer) As Byte()
        Return Enumerable.Range(0, 160 * Packets).Select(Function(i) ULaw(i Mod 4)).ToArray
    End Function

    Private Function Played() As Short()
        Dim Data As Byte() = IO.File.ReadAllBytes("WaveOut0.raw")
        Dim Samples(Data.Length \ 2 - 1) As Short
        Buffer.BlockCopy(Data, 0, Samples, 0, Data.Length)
        Return Samples
    End Function

    <Fact>
    Public Sub AutoStartPlaysTheScannersAudioOnTheChosenDevice()
        Dim Port As Integer = FreePort()
        IO.File.WriteAllBytes("scanner.ul", Payload(5))
        Dim Scanner As New Threading.Thread(Sub() Global.Scanner.Program.Main({Port.ToString, "scanner.ul"})) With {.IsBackground = True}
        Scanner.Start()
        IO.File.WriteAllLines(AppPath() & "App.cfg", {"[PLAYBACK DEVICE ID]=Stand-in Output 0", "[AUTO START]=True",
            "[AUDIO URL 0]=rtsp://127.0.0.1/audio", "[AUDIO URL SCANNER PORT]=" & Port})
        Using Form As New FrmMain
            Form.Show()
            Dim Watch As Stopwatch = Stopwatch.StartNew
            Do While Main.URLAudioTotalPackets < 5 AndAlso Watch.ElapsedMilliseconds < 5000
                Threading.Thread.Sleep(20)
            Loop
            Assert.True(Main.URLAudioTCPConnected And Main.URLAudioUDPConnected)
            Form.Close()
        End Using
        Assert.False(Main.URLAudioTCPConnected)
        Assert.Equal(5UL, Main.URLAudioTotalPackets)
        Assert.Equal(0UL, Main.URLAudioLostPackets)
        ' Each packet is 12 header bytes plus 160 payload bytes, 172 in all. The RTSP answer lines
        ' add at least one byte more, and up to 300 bytes are allowed for them.
        Assert.InRange(Main.URLAudioBytesRX, 5UL * 172 + 1, 5UL * 172 + 300)
        ' Five packets of 160 samples make 800 samples, which is 200 repeats of the four-sample
        ' pattern, left unscaled at full volume.
        Assert.Equal(Enumerable.Repeat(Linear, 200).SelectMany(Function(s) s), Played())
    End Sub

    <Fact>
    Public Sub LossesCountAcrossGapsAndTheWrapAndMuteOrNonePlaysSilence()
        Dim Packet = Function(Sequence As Integer) {CByte(&H80), CByte(0), CByte(Sequence >> 8), CByte(Sequence And &HFF)}.Concat(New Byte(7) {}).Concat(Payload(1)).ToArray
        Main.URLAudioTotalPackets = 0
        Main.URLAudioLostPackets = 0
        Main.WaveOutID = "None"
        ' None maps to device id 9999, which the stub refuses, so this WaveOut stays unopened and
        ' Play writes nothing.
        Main.WaveOut1 = New WaveOut
        ' 65534 is the first packet, so it counts no loss. For 1, (1 - 65534 - 1) And &HFFFF = 2
        ' are lost across the wrap, and 5 adds 3 more. For 3 the gap is 65533, at least &H8000, so
        ' it counts as old, adds no loss and leaves the last sequence at 5.
        For Each Sequence As Integer In {65534, 1, 5, 3}
            URLAudio.Play(Packet(Sequence))
        Next
        Assert.Equal(4UL, Main.URLAudioTotalPackets)
        Assert.Equal(5UL, Main.URLAudioLostPackets)
        Assert.False(IO.File.Exists("WaveOut0.raw"))
        Main.WaveOutID = "Stand-in Output 0"
        Main.AudioLevel = 100
        Main.AudioMute = False
        Main.WaveOut1 = New WaveOut
        ' 6 follows 5, so it adds no loss and plays at full volume. 7 then plays muted as 160 zero
        ' samples.
        URLAudio.Play(Packet(6))
        Main.AudioMute = True
        Main.WaveOut1.SetVolume()
        URLAudio.Play(Packet(7))
        Main.WaveOut1.Close()
        Assert.Equal(5UL, Main.URLAudioLostPackets)
        Assert.Equal(Enumerable.Repeat(Linear, 40).SelectMany(Function(s) s).Concat(New Short(159) {}), Played())
    End Sub

    <Fact>
    Public Sub APortWhereNothingListensEndsNotConnected()
        Main.URLAudioTCPScannerPort = FreePort().ToString
        ' Nothing listens on a port that was just released, so the connection fails and Start
        ' stops and returns False, with the exception text left in ErrorText.
        Assert.False(URLAudio.Start("rtsp://127.0.0.1/audio"))
        Assert.False(Main.URLAudioTCPConnected)
        Assert.NotEqual(String.Empty, URLAudio.ErrorText)
    End Sub

End Class
