Imports System.Runtime.InteropServices

''' <summary>
''' Stand-in for the Windows waveOut API (winmm.dll), which Mono on Linux lacks. It offers two
''' devices; each appends what it is written, scaled by its volume, to WaveOut0.raw or WaveOut1.raw
''' (raw 16-bit PCM) in the current folder.
''' </summary>
Module Wave
    Public Const WHDR_DONE As Integer = 1
    Public Const WHDR_PREPARED As Integer = 2
    Public Const MMSYSERR_BADDEVICEID As Integer = 2

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Public Structure WAVEOUTCAPS
        Public wMid As Short
        Public wPid As Short
        Public vDriverVersion As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Public szPname As String
        Public dwFormats As Integer
        Public wChannels As Short
        Public wReserved1 As Short
        Public dwSupport As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=2)>
    Public Structure WAVEFORMATEX
        Public wFormatTag As Short
        Public nChannels As Short
        Public nSamplesPerSec As Integer
        Public nAvgBytesPerSec As Integer
        Public nBlockAlign As Short
        Public wBitsPerSample As Short
        Public cbSize As Short
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure WAVEHDR
        Public lpData As IntPtr
        Public dwBufferLength As Integer
        Public dwBytesRecorded As Integer
        Public dwUser As IntPtr
        Public dwFlags As Integer
        Public dwLoops As Integer
        Public lpNext As IntPtr
        Public reserved As IntPtr
    End Structure

    Private ReadOnly Names() As String = {"Stand-in Output 0", "Stand-in Output 1"}
    Private ReadOnly Volume() As Integer = {&HFFFF, &HFFFF}

    Public Function waveOutGetNumDevs() As Integer
        Return Names.Length
    End Function

    ''' <summary>
    ''' Only szPname is filled here, and the other fields keep whatever the caller passed in; the
    ''' real call fills the whole structure.
    ''' </summary>
    Public Function waveOutGetDevCaps(ByVal uDeviceID As Integer, ByRef pwoc As WAVEOUTCAPS, ByVal cbwoc As Integer) As Integer
        If uDeviceID < 0 OrElse uDeviceID >= Names.Length Then Return MMSYSERR_BADDEVICEID
        pwoc.szPname = Names(uDeviceID)
        Return 0
    End Function

    ''' <summary>
    ''' The wave mapper (-1) takes device 0. The handle is the device id + 1.
    ''' </summary>
    Public Function waveOutOpen(ByRef phwo As IntPtr, ByVal uDeviceID As Integer, ByRef pwfx As WAVEFORMATEX, ByVal dwCallback As IntPtr, ByVal dwInstance As IntPtr, ByVal fdwOpen As Integer) As Integer
        If uDeviceID = -1 Then uDeviceID = 0
        ' The format, callback and flags are ignored, so any WAVEFORMATEX opens here; winmm
        ' rejects formats the device cannot play.
        If uDeviceID < 0 OrElse uDeviceID >= Names.Length Then Return MMSYSERR_BADDEVICEID
        phwo = New IntPtr(uDeviceID + 1)
        Return 0
    End Function

    Public Function waveOutSetVolume(ByVal hwo As IntPtr, ByVal dwVolume As Integer) As Integer
        Volume(hwo.ToInt32 - 1) = dwVolume
        Return 0
    End Function

    Public Function waveOutPrepareHeader(ByVal hwo As IntPtr, ByVal pwh As IntPtr, ByVal cbwh As Integer) As Integer
        Dim Header As WAVEHDR = Marshal.PtrToStructure(pwh, GetType(WAVEHDR))
        Header.dwFlags = Header.dwFlags Or WHDR_PREPARED
        Marshal.StructureToPtr(Header, pwh, False)
        Return 0
    End Function

    Public Function waveOutUnprepareHeader(ByVal hwo As IntPtr, ByVal pwh As IntPtr, ByVal cbwh As Integer) As Integer
        Dim Header As WAVEHDR = Marshal.PtrToStructure(pwh, GetType(WAVEHDR))
        Header.dwFlags = Header.dwFlags And Not WHDR_PREPARED
        Marshal.StructureToPtr(Header, pwh, False)
        Return 0
    End Function

    ''' <summary>
    ''' Plays at once: the left channel's volume (low word) scales the samples and the header is
    ''' marked done before this returns.
    ''' </summary>
    Public Function waveOutWrite(ByVal hwo As IntPtr, ByVal pwh As IntPtr, ByVal cbwh As Integer) As Integer
        Dim Header As WAVEHDR = Marshal.PtrToStructure(pwh, GetType(WAVEHDR))
        Dim Samples(Header.dwBufferLength \ 2 - 1) As Short
        Marshal.Copy(Header.lpData, Samples, 0, Samples.Length)
        Dim Level As Integer = Volume(hwo.ToInt32 - 1) And &HFFFF
        For i As Integer = 0 To Samples.Length - 1
            Samples(i) = CShort(Samples(i) * Level \ &HFFFF)
        Next
        Dim Data(Samples.Length * 2 - 1) As Byte
        Buffer.BlockCopy(Samples, 0, Data, 0, Data.Length)
        Using Output As New IO.FileStream("WaveOut" & (hwo.ToInt32 - 1) & ".raw", IO.FileMode.Append)
            Output.Write(Data, 0, Data.Length)
        End Using
        Header.dwFlags = Header.dwFlags Or WHDR_DONE
        Marshal.StructureToPtr(Header, pwh, False)
        Return 0
    End Function

    ''' <summary>
    ''' Does nothing here, whereas the real call stops playback and marks every queued buffer done.
    ''' </summary>
    Public Function waveOutReset(ByVal hwo As IntPtr) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' Does nothing here, whereas the real call fails while buffers are still queued.
    ''' </summary>
    Public Function waveOutClose(ByVal hwo As IntPtr) As Integer
        Return 0
    End Function

End Module
