Imports System.Runtime.InteropServices

''' <summary>
''' Plays 8000 Hz 16-bit mono PCM on the device named by Main.WaveOutID. For "None" or a name that
''' no device has, nothing is opened and Play does nothing. Buffers are written without a callback
''' and freed once the device marks them done.
''' </summary>
Public Class WaveOut
    Private Handle As IntPtr
    Private Opened As Boolean
    Private ReadOnly Pending As New List(Of IntPtr)
    Private ReadOnly HeaderSize As Integer = Marshal.SizeOf(GetType(Wave.WAVEHDR))

    Public Sub New()
        Dim Format As New Wave.WAVEFORMATEX With {.wFormatTag = 1, .nChannels = 1, .nSamplesPerSec = 8000, .nAvgBytesPerSec = 16000, .nBlockAlign = 2, .wBitsPerSample = 16}
        Opened = Wave.waveOutOpen(Handle, GetWaveOutDeviceID(Main.WaveOutID), Format, IntPtr.Zero, IntPtr.Zero, 0) = 0
        SetVolume()
    End Sub

    ''' <summary>
    ''' Both channels get Main.AudioLevel (0 to 100) as 0 to &HFFFF, or 0 when muted.
    ''' </summary>
    Public Sub SetVolume()
        If Not Opened Then Return
        Dim Level As Integer = If(Main.AudioMute, 0, Main.AudioLevel * &HFFFF \ 100)
        Wave.waveOutSetVolume(Handle, Level Or (Level << 16))
    End Sub

    Public Sub Play(ByVal Samples As Short())
        SyncLock Pending
            If Not Opened Then Return
            FreeDone(False)
            Dim Header As New Wave.WAVEHDR With {.dwBufferLength = Samples.Length * 2}
            Header.lpData = Marshal.AllocHGlobal(Header.dwBufferLength)
            Marshal.Copy(Samples, 0, Header.lpData, Samples.Length)
            Dim Ptr As IntPtr = Marshal.AllocHGlobal(HeaderSize)
            Marshal.StructureToPtr(Header, Ptr, False)
            Wave.waveOutPrepareHeader(Handle, Ptr, HeaderSize)
            Wave.waveOutWrite(Handle, Ptr, HeaderSize)
            Pending.Add(Ptr)
        End SyncLock
    End Sub

    Private Sub FreeDone(ByVal All As Boolean)
        For Each Ptr As IntPtr In Pending.ToArray
            Dim Header As Wave.WAVEHDR = Marshal.PtrToStructure(Ptr, GetType(Wave.WAVEHDR))
            If All OrElse (Header.dwFlags And Wave.WHDR_DONE) <> 0 Then
                Wave.waveOutUnprepareHeader(Handle, Ptr, HeaderSize)
                Marshal.FreeHGlobal(Header.lpData)
                Marshal.FreeHGlobal(Ptr)
                Pending.Remove(Ptr)
            End If
        Next
    End Sub

    Public Sub Close()
        SyncLock Pending
            If Not Opened Then Return
            Wave.waveOutReset(Handle)
            FreeDone(True)
            Wave.waveOutClose(Handle)
            Opened = False
        End SyncLock
    End Sub

End Class
