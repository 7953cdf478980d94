Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Stand-in for the scanner's RTSP audio server. Arguments: a TCP port and a file of raw u-law
''' bytes. On 127.0.0.1 it answers SETUP, PLAY, OPTIONS and TEARDOWN, one client at a time, and
''' after PLAY sends the file as RTP PCMU packets of 160 bytes every 20 ms to the client's port,
''' until the file ends or TEARDOWN.
''' </summary>
Public Module Program

    Public Sub Main(ByVal Args As String())
        Dim Audio As Byte() = File.ReadAllBytes(Args(1))
        Dim Listener As New TcpListener(IPAddress.Loopback, CInt(Args(0)))
        Listener.Start()
        Do
            Using Client As TcpClient = Listener.AcceptTcpClient()
                Serve(Client, Audio)
            End Using
        Loop
    End Sub

    Private Sub Serve(ByVal Client As TcpClient, ByVal Audio As Byte())
        Dim Reader As New StreamReader(Client.GetStream)
        Dim Writer As New StreamWriter(Client.GetStream) With {.NewLine = vbCrLf, .AutoFlush = True}
        Dim Udp As New UdpClient(0)
        Dim ClientPort As Integer
        Dim Sender As Threading.Thread = Nothing
        Dim Playing As Boolean
        Do
            Dim Method As String = Reader.ReadLine
            If Method Is Nothing Then Exit Do
            Method = Method.Split(" "c)(0)
            Dim Lines As New List(Of String)
            Dim Line As String = Reader.ReadLine
            Do While Line <> String.Empty
                Lines.Add(Line)
                Line = Reader.ReadLine
            Loop
            Writer.WriteLine(If(Array.IndexOf({"SETUP", "PLAY", "OPTIONS", "TEARDOWN"}, Method) >= 0, "RTSP/1.0 200 OK", "RTSP/1.0 501 Not Implemented"))
            Writer.WriteLine(Lines.Find(Function(L) L.StartsWith("CSeq:")))
            Select Case Method
                Case "SETUP"
                    Dim Transport As String = Lines.Find(Function(L) L.StartsWith("Transport:"))
                    ClientPort = CInt(Transport.Substring(Transport.IndexOf("client_port=") + 12).Split("-"c)(0))
                    Dim ServerPort As Integer = CType(Udp.Client.LocalEndPoint, IPEndPoint).Port
                    ' Every session gets this same fixed id here, whereas an RTSP server assigns
                    ' an id to each session.
                    Writer.WriteLine("Session: 12345678")
                    Writer.WriteLine(Transport & ";server_port=" & ServerPort & "-" & (ServerPort + 1))
                Case "PLAY"
                    Dim Destination As New IPEndPoint(CType(Client.Client.RemoteEndPoint, IPEndPoint).Address, ClientPort)
                    Playing = True
                    Sender = New Threading.Thread(
                        Sub()
                            ' Sequence numbers and timestamps start at 0 here and the SSRC bytes
                            ' stay 0, whereas RTP senders start from random values.
                            For Offset As Integer = 0 To Audio.Length - 1 Step 160
                                If Not Playing Then Exit For
                                Dim Packet(11 + Math.Min(160, Audio.Length - Offset)) As Byte
                                Packet(0) = &H80
                                For i As Integer = 0 To 3
                                    ' Sequence number in bytes 2 and 3, timestamp in 4 to 7.
                                    If i < 2 Then Packet(2 + i) = CByte((Offset \ 160) >> (8 - 8 * i) And &HFF)
                                    Packet(4 + i) = CByte(Offset >> (24 - 8 * i) And &HFF)
                                Next
                                Array.Copy(Audio, Offset, Packet, 12, Packet.Length - 12)
                                Udp.Send(Packet, Packet.Length, Destination)
                                Threading.Thread.Sleep(20)
                            Next
                        End Sub)
                    Sender.Start()
                Case "OPTIONS"
                    Writer.WriteLine("Public: SETUP, PLAY, OPTIONS, TEARDOWN")
            End Select
            Writer.WriteLine()
            If Method = "TEARDOWN" Then Exit Do
        Loop
        Playing = False
        If Sender IsNot Nothing Then Sender.Join()
        Udp.Close()
    End Sub

End Module
