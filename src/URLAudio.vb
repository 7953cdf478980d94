Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Plays a scanner's rtsp:// URL: RTSP over TCP to the URL's host at Main.URLAudioTCPScannerPort,
''' then RTP packets of PCMU (G.711 u-law, 8000 Hz) over UDP, decoded to 16-bit PCM and played
''' through Main.WaveOut1.
''' </summary>
Module URLAudio
    ''' <summary>
    ''' Why the stream ended: a refused connection, an error answer or a lost connection. The
    ''' window shows it and clears it.
    ''' </summary>
    Public ErrorText As String = String.Empty

    Private Tcp As TcpClient
    Private Reader As StreamReader
    Private Udp As UdpClient
    Private Worker As Threading.Thread
    Private URL As String
    Private Session As String = String.Empty
    Private CSeq As Integer
    Private LastSequence As Integer

    Public Function Start(ByVal AudioURL As String) As Boolean
        URL = AudioURL
        ErrorText = String.Empty
        Main.URLAudioBytesTX = 0
        Main.URLAudioBytesRX = 0
        Main.URLAudioTotalPackets = 0
        Main.URLAudioLostPackets = 0
        Try
            Tcp = New TcpClient(New Uri(URL).Host, CInt(Main.URLAudioTCPScannerPort))
            Reader = New StreamReader(Tcp.GetStream, Text.Encoding.ASCII)
            Main.URLAudioTCPComputerPort = CType(Tcp.Client.LocalEndPoint, IPEndPoint).Port
            Main.URLAudioTCPConnected = True
            Udp = New UdpClient(0)
            Udp.Client.ReceiveTimeout = 1000
            Dim Port As Integer = CType(Udp.Client.LocalEndPoint, IPEndPoint).Port
            Main.URLAudioUDPComputerPort = Port
            Dim Answer As String() = Request("SETUP", "Transport: RTP/AVP;unicast;client_port=" & Port & "-" & (Port + 1) & vbCrLf)
            Session = HeaderValue(Answer, "Session").Split(";"c)(0)
            Dim Transport As String = HeaderValue(Answer, "Transport")
            If Transport.Contains("server_port=") Then Main.URLAudioUDPScannerPort = Transport.Substring(Transport.IndexOf("server_port=") + 12).Split("-"c, ";"c)(0)
            Request("PLAY")
            Main.WaveOut1 = New WaveOut
            Main.URLAudioStartTime = Now
            Main.URLAudioSW = Stopwatch.StartNew
            Main.URLAudioUDPConnected = True
            Worker = New Threading.Thread(AddressOf Receive) With {.IsBackground = True}
            Worker.Start()
            Return True
        Catch ex As Exception
            ErrorText = ex.Message
            [Stop]()
            Return False
        End Try
    End Function

    Public Sub [Stop]()
        Main.URLAudioUDPConnected = False
        If Udp IsNot Nothing Then Udp.Close()
        If Worker IsNot Nothing Then Worker.Join()
        Try
            If Session <> String.Empty Then Request("TEARDOWN")
        Catch ex As Exception
        End Try
        If Tcp IsNot Nothing Then Tcp.Close()
        Udp = Nothing
        Worker = Nothing
        Tcp = Nothing
        Session = String.Empty
        Main.URLAudioTCPConnected = False
        Main.URLAudioStartTime = Nothing
        If Main.WaveOut1 IsNot Nothing Then Main.WaveOut1.Close()
    End Sub

    ''' <summary>
    ''' Sends one request and returns the header lines of its answer. An answer other than 200, or
    ''' none, throws.
    ''' </summary>
    Private Function Request(ByVal Method As String, Optional ByVal Header As String = "") As String()
        CSeq += 1
        Dim Text As String = Method & " " & URL & " RTSP/1.0" & vbCrLf & "CSeq: " & CSeq & vbCrLf & Header
        If Session <> String.Empty Then Text &= "Session: " & Session & vbCrLf
        Dim Data As Byte() = System.Text.Encoding.ASCII.GetBytes(Text & vbCrLf)
        Tcp.GetStream.Write(Data, 0, Data.Length)
        Main.URLAudioBytesTX += Data.Length
        Dim Lines As New List(Of String)
        Dim Line As String = Reader.ReadLine
        Do While Line <> String.Empty
            Lines.Add(Line)
            Main.URLAudioBytesRX += Line.Length + 2
            Line = Reader.ReadLine
        Loop
        If Lines.Count = 0 Then Throw New IOException(Method & ": the scanner did not answer")
        Main.URLAudioBytesRX += 2
        If Not Lines(0).Contains(" 200 ") Then Throw New IOException(Method & ": " & Lines(0))
        Return Lines.ToArray
    End Function

    Private Function HeaderValue(ByVal Lines As String(), ByVal Name As String) As String
        For Each Line As String In Lines
            If Line.StartsWith(Name & ":", StringComparison.OrdinalIgnoreCase) Then Return Line.Substring(Name.Length + 1).Trim
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' Plays the packets that arrive and sends the OPTIONS keep-alive every 30 seconds.
    ''' </summary>
    Private Sub Receive()
        Dim From As New IPEndPoint(IPAddress.Any, 0)
        Do While Main.URLAudioUDPConnected
            Try
                Play(Udp.Receive(From))
            Catch ex As Exception
            End Try
            If Main.URLAudioUDPConnected AndAlso Main.URLAudioSW.ElapsedMilliseconds >= 30000 Then
                Main.URLAudioSW.Restart()
                Try
                    Request("OPTIONS")
                Catch ex As Exception
                    ErrorText = ex.Message
                    Main.URLAudioUDPConnected = False
                End Try
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Counts one RTP packet and the packets lost before it, then plays its u-law payload. Sequence
    ''' numbers wrap from 65535 to 0; a packet older than the last one adds no loss.
    ''' </summary>
    Friend Sub Play(ByVal Packet As Byte())
        Main.URLAudioBytesRX += Packet.Length
        Main.URLAudioTotalPackets += 1
        Dim Sequence As Integer = Packet(2) * 256 + Packet(3)
        Dim Gap As Integer = (Sequence - LastSequence - 1) And &HFFFF
        If Main.URLAudioTotalPackets = 1 Then Gap = 0
        If Gap < &H8000 Then
            Main.URLAudioLostPackets += Gap
            LastSequence = Sequence
        End If
        Dim First As Integer = 12 + 4 * (Packet(0) And &HF)
        Dim Samples(Packet.Length - First - 1) As Short
        For i As Integer = 0 To Samples.Length - 1
            Samples(i) = ULawToLinear(Packet(First + i))
        Next
        Main.WaveOut1.Play(Samples)
    End Sub

    ''' <summary>
    ''' G.711 u-law: the byte is stored inverted, with a sign bit, 3 exponent bits, 4 mantissa bits
    ''' and a bias of 132.
    ''' </summary>
    Private Function ULawToLinear(ByVal ULaw As Byte) As Short
        Dim Code As Integer = Not ULaw And &HFF
        Dim Magnitude As Integer = (((Code And &HF) << 3) + 132) << ((Code >> 4) And 7)
        Return CShort(If((Code And &H80) <> 0, 132 - Magnitude, Magnitude - 132))
    End Function

End Module
