' Holds program-wide state shared with General and the form: the main form, the audio output,
' saved settings, and counters and flags for TCP/UDP audio streams. Main sets invariant culture,
' runs FrmMain until it closes, then disposes fMain.
Imports System
Imports System.Runtime.CompilerServices


Module Main
    Public fMain As FrmMain
    Public WaveOut1 As WaveOut

    Public WaveOutID As String
    Public ProgramFinishedLoading As Boolean
    Public ProgramClosing As Boolean

    Public ProgramName As String = My.Application.Info.ProductName
    Public VersionNumber As String = My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor
    Public BuildNumber As String = "." & My.Application.Info.Version.Build

    Public AudioLevel As Integer
    Public AudioMute As Boolean

    Public URLAudioTCPScannerPort As String
    Public URLAudioTCPComputerPort As String
    Public URLAudioTCPConnected As Boolean

    Public URLAudioUDPScannerPort As String
    Public URLAudioUDPComputerPort As String
    Public URLAudioUDPConnected As Boolean

    Public URLAudioBytesTX As UInt64
    Public URLAudioBytesRX As UInt64
    Public URLAudioTotalPackets As UInt64
    Public URLAudioLostPackets As UInt64

    Public URLAudioStartTime As Date
    Public URLAudioGain As Boolean

    Public URLAudioSW As System.Diagnostics.Stopwatch
    Public URLAudio1secFlag As Boolean
    Public URLAudio30secFlag As Boolean

    Public Test_WiFiBreakAudio As Boolean
    Public Test_WiFiBlockAudio As Boolean

    <STAThread>
    Public Sub Main()
        Application.EnableVisualStyles()
        Application.DoEvents()
        ' Invariant culture makes CStr, Format and string concatenation write numbers with "."
        ' decimals, which matches IsNumericStr's invariant parsing of the config file.
        Application.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        Threading.Thread.CurrentThread.Name = ProgramName
        Application.Run(New FrmMain())
        fMain.Dispose()
        fMain = Nothing
    End Sub

End Module
