' Shared helpers for the main form: saving and loading settings in a plain-text .cfg file beside
' the executable, listing playback devices and mapping names back to device indexes, formatting
' elapsed times, numeric checks, HTTP string download and ASCII file writing. ReadConfig and
' WriteConfig use one "[KEY]=value" line format and both work on fields of Main and on controls of
' Main.fMain, so ReadConfig needs fMain to exist before it runs. A key renamed in one of them must
' be renamed in the other. GetWaveOutDevCaps builds the device name list, and GetWaveOutDeviceID
' turns a name from that list back into an index.
Option Compare Text

Imports System.Net.NetworkInformation
Imports System.Text
Imports System.Runtime.InteropServices


Module General

    ''' <summary>
    ''' Returns the startup folder with exactly one trailing backslash, so callers can append a file
    ''' name directly, as in AppPath() &amp; ProgramName &amp; ".cfg".
    ''' </summary>
    Public Function AppPath() As String
        Dim Folder As String = Application.StartupPath
        If Folder.EndsWith("\") = False Then Folder += "\"
        Return Folder
    End Function

    Public Sub ReadConfig()
        ' On Error Resume Next skips any statement that fails, such as an unreadable file or a bad
        ' CInt. A damaged file then gives partial settings instead of an exception.
        On Error Resume Next

        Dim item As String
        Dim content() As String
        Dim t As Integer
        Dim strarray() As String
        With Main.fMain
            ' Defaults are set before the file is read, so any key missing from the file keeps
            ' these values.
            Main.WaveOutID = "Primary Sound Playback Device"
            .CheckBox1.Checked = False
            .CheckBox2.Checked = False
            Main.AudioLevel = 100
            Main.AudioMute = False
            Main.URLAudioTCPScannerPort = "554"
            If System.IO.File.Exists(AppPath() & Main.ProgramName & ".cfg") Then
                content = System.IO.File.ReadAllLines(AppPath() & Main.ProgramName & ".cfg")
                For Each line As String In content
                    ' t is the 1-based position of "]=". Lines without it give 0 and are skipped,
                    ' including the header line WriteConfig writes.
                    t = InStr(line, "]=", CompareMethod.Text)
                    If t > 1 Then
                        item = Mid(line, t + 2)
                        ' The key is taken from character 2 up to the "]". For "[AUDIO LEVEL]=80",
                        ' t is 13, the key is Mid(line, 2, 11) = "AUDIO LEVEL" and item is "80".
                        ' Option Compare Text makes these labels match in any letter case.
                        Select Case Mid(line, 2, t - 2).Trim
                            Case "PROGRAM LOCATION"
                                If item <> String.Empty Then
                                    If InStr(item, ",", CompareMethod.Text) > 0 Then
                                        strarray = item.Split(","c)
                                        ' The location needs exactly two numeric parts, so
                                        ' "120,45" moves the form to (120, 45). Any other value
                                        ' leaves the form where it is.
                                        If strarray.Length = 2 AndAlso IsNumericStr(strarray(0)) AndAlso IsNumericStr(strarray(1)) Then
                                            .Location = New System.Drawing.Point(CInt(strarray(0)), CInt(strarray(1)))
                                        End If
                                    End If
                                End If

                            Case "PLAYBACK DEVICE ID"
                                If item <> String.Empty Then
                                    Main.WaveOutID = item
                                End If

                            Case "AUTO START"
                                ' Under Option Compare Text, "true" or "TRUE" also checks the box,
                                ' and any other value unchecks it.
                                If item = "True" Then
                                    .CheckBox1.Checked = True
                                Else
                                    .CheckBox1.Checked = False
                                End If

                            Case "ALWAYS ON TOP"
                                If item = "True" Then
                                    .CheckBox2.Checked = True
                                Else
                                    .CheckBox2.Checked = False
                                End If

                            Case "AUDIO LEVEL"
                                If IsNumericStr(item) Then
                                    Main.AudioLevel = CInt(item)
                                End If

                            Case "AUDIO MUTE"
                                If item = "True" Then
                                    Main.AudioMute = True
                                Else
                                    Main.AudioMute = False
                                End If

                            ' Only the keys AUDIO URL 0 to 19 are recognised. Each non-empty value
                            ' is appended to ComboBox1 in the order it appears in the file.
                            Case "AUDIO URL 0"
                                If item <> String.Empty Then
                                    .ComboBox1.Items.Add(item)
                                End If

                            Case "AUDIO URL 1"
                                If item <> String.Empty Then
                                    .ComboBox1.Items.Add(item)
                                End If

                            Case "AUDIO URL 2"
                                If item <> String.Empty Then
                                    .ComboBox1.Items.Add(item)
                                End If

                            Case "AUDIO URL 3"
                                If item <> String.Empty Then
                                    .ComboBox1.Items.Add(item)
                                End If

                            Case "AUDIO URL 4"
                                If item <> String.Empty Then
                                    .ComboBox1.Items.Add(item)
                                End If

                            Case "AUDIO URL 5"
                                If item <> String.Empty Then
                                    .ComboBox1.Items.Add(item)
                                End If

                            Case "AUDIO URL 6"
                                If item <> String.Empty Then
                                    .ComboBox1.Items.Add(item)
                                End If

                            Case "AUDIO URL 7"
                                If item <> String.Empty Then
                                    .ComboBox1.Items.Add(item)
                                End If

                            Case "AUDIO URL 8"
                                If item <> String.Empty Then
                                    .ComboBox1.Items.Add(item)
                                End If

                            Case "AUDIO URL 9"
                                If item <> String.Empty Then
                                    .ComboBox1.Items.Add(item)
                                End If

                            Case "AUDIO URL 10"
                                If item <> String.Empty Then
                                    .ComboBox1.Items.Add(item)
                                End If

                            Case "AUDIO URL 11"
                                If item <> String.Empty Then
                                    .ComboBox1.Items.Add(item)
                                End If

                            Case "AUDIO URL 12"
                                If item <> String.Empty Then
                                    .ComboBox1.Items.Add(item)
                                End If

                            Case "AUDIO URL 13"
                                If item <> String.Empty Then
                                    .ComboBox1.Items.Add(item)
                                End If

                            Case "AUDIO URL 14"
                                If item <> String.Empty Then
                                    .ComboBox1.Items.Add(item)
                                End If

                            Case "AUDIO URL 15"
                                If item <> String.Empty Then
                                    .ComboBox1.Items.Add(item)
                                End If

                            Case "AUDIO URL 16"
                                If item <> String.Empty Then
                                    .ComboBox1.Items.Add(item)
                                End If

                            Case "AUDIO URL 17"
                                If item <> String.Empty Then
                                    .ComboBox1.Items.Add(item)
                                End If

                            Case "AUDIO URL 18"
                                If item <> String.Empty Then
                                    .ComboBox1.Items.Add(item)
                                End If

                            Case "AUDIO URL 19"
                                If item <> String.Empty Then
                                    .ComboBox1.Items.Add(item)
                                End If

                            Case "AUDIO URL SCANNER PORT"
                                ' The port is stored as text and replaces the "554" default only
                                ' when it parses as a number.
                                If item <> String.Empty AndAlso IsNumericStr(item) Then
                                    Main.URLAudioTCPScannerPort = item
                                End If
                        End Select

                    End If
                Next
            End If
        End With
    End Sub


    Public Sub WriteConfig()
        On Error Resume Next

        Dim sWriter As New System.Text.StringBuilder
        Dim item As String
        Dim i As Integer
        With Main.fMain
            sWriter.AppendLine(Main.ProgramName & " CONFIGURATION FILE")
            sWriter.AppendLine(String.Empty)
            ' Each key written here matches a Select Case label in ReadConfig. Booleans
            ' concatenate as "True" or "False", which ReadConfig compares against "True".
            sWriter.AppendLine("[PROGRAM LOCATION]=" & .Location.X & "," & .Location.Y)
            sWriter.AppendLine("[PLAYBACK DEVICE ID]=" & Main.WaveOutID)
            sWriter.AppendLine("[AUTO START]=" & .CheckBox1.Checked)
            sWriter.AppendLine("[ALWAYS ON TOP]=" & .CheckBox2.Checked)
            sWriter.AppendLine("[AUDIO LEVEL]=" & Main.AudioLevel)
            sWriter.AppendLine("[AUDIO MUTE]=" & Main.AudioMute)
            ' The number in each key is the item's position in ComboBox1, so skipping an empty
            ' item leaves a gap in the numbering. ReadConfig still reads the rest, because it
            ' matches each key on its own.
            For i = 0 To .ComboBox1.Items.Count - 1
                item = CStr(.ComboBox1.Items(i))
                If item <> String.Empty Then
                    sWriter.AppendLine("[AUDIO URL " & i.ToString & "]=" & item)
                End If
            Next
            sWriter.AppendLine("[AUDIO URL SCANNER PORT]=" & Main.URLAudioTCPScannerPort)
        End With
        ' UTF-8, which ReadAllLines reads back, keeps non-ASCII characters in device names and URLs.
        System.IO.File.WriteAllText(AppPath() & Main.ProgramName & ".cfg", sWriter.ToString, New System.Text.UTF8Encoding(False))

    End Sub

    Public Function GetWaveOutDevCaps() As String()
        Dim DevCount As Integer
        Dim caps() As String
        ' ReDim takes the upper bound, so n devices give n + 2 slots. Index 0 holds the primary
        ' device, indexes 1 to n hold device names, and the last slot holds "None". With 2 devices
        ' the array has 4 entries.
        ReDim caps(Wave.waveOutGetNumDevs() + 1)
        Dim pwoc As New Wave.WAVEOUTCAPS()
        ' The structure size is passed to waveOutGetDevCaps on every call, and the same structure
        ' is reused for each device.
        Dim count As Integer = Marshal.SizeOf(pwoc)

        caps(0) = "Primary Sound Playback Device"
        For DevCount = 0 To Wave.waveOutGetNumDevs() - 1
            Wave.waveOutGetDevCaps(DevCount, pwoc, count)
            ' Names are trimmed here and in GetWaveOutDeviceID, so a name taken from this list
            ' compares equal there.
            caps(DevCount + 1) = pwoc.szPname.Trim
        Next DevCount
        caps(caps.Length - 1) = "None"

        Return caps
    End Function

    ''' <summary>
    ''' Returns -1 for the primary device name, the zero-based index of the first device whose
    ''' trimmed name matches, or 9999 when no name matches. The match ignores case under Option
    ''' Compare Text.
    ''' </summary>
    Public Function GetWaveOutDeviceID(ByVal StringName As String) As Integer
        Dim DevCount As Integer
        Dim woc As New Wave.WAVEOUTCAPS()
        Dim count As Integer = Marshal.SizeOf(woc)

        If StringName = "Primary Sound Playback Device" Then Return -1
        For DevCount = 0 To Wave.waveOutGetNumDevs() - 1
            Wave.waveOutGetDevCaps(DevCount, woc, count)
            If StringName = woc.szPname.Trim Then Return DevCount
        Next DevCount
        Return 9999
    End Function

    Public Function FormatDuration(ByVal StartTime As DateTime) As String
        ' Nothing is DateTime's default value, so an unset start time is shown as zero.
        If StartTime = Nothing Then Return "00:00:00"
        Dim Diff As TimeSpan = Now.Subtract(StartTime)
        Dim Duration As String
        ' Under one day the result is hours:minutes:seconds, such as "02:03:04". From one day on,
        ' the unpadded day count is put in front, so 1 day 2 h 3 min 4 s gives "1:02:03:04".
        If Diff.Days = 0 Then
            Duration = CStr(Diff.Hours).PadLeft(2, "0"c) & ":" & CStr(Diff.Minutes).PadLeft(2, "0"c) & ":" & CStr(Diff.Seconds).PadLeft(2, "0"c)
        Else
            Duration = CStr(Diff.Days) & ":" & CStr(Diff.Hours).PadLeft(2, "0"c) & ":" & CStr(Diff.Minutes).PadLeft(2, "0"c) & ":" & CStr(Diff.Seconds).PadLeft(2, "0"c)
        End If
        Return Duration
    End Function

    Public Function IsNumericStr(Expression As String) As Boolean
        Dim value As Double
        ' NumberStyles.Any with invariant formatting accepts thousands separators, a sign, an
        ' exponent, parentheses and currency symbols. For example, "1,000" passes, and the decimal
        ' point must be ".".
        Return Double.TryParse(Expression, System.Globalization.NumberStyles.Any, System.Globalization.NumberFormatInfo.InvariantInfo, value)
    End Function

    ''' <summary>
    ''' Downloads a URL as text, using code page 28591 unless an encoding is given. Any exception
    ''' returns String.Empty, so a caller cannot tell a failure from an empty response.
    ''' </summary>
    Public Function HttpDownloadString(ByVal RequestString As String, Optional ByVal ResponseEncoding As Encoding = Nothing) As String
        Try
            Using webClient As New System.Net.WebClient
                If ResponseEncoding Is Nothing Then
                    webClient.Encoding = System.Text.Encoding.GetEncoding(28591)
                Else
                    webClient.Encoding = ResponseEncoding
                End If
                Return webClient.DownloadString(RequestString)
            End Using
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    Public Sub WriteDebugLog(ByVal Message As String)

    End Sub

    Public Sub FileWrite(ByVal FileName As String, ByVal Data As String, ByVal Append As Boolean)
        Try
            ' When not appending, the old file is deleted first, and FileMode.Append then creates
            ' a new one. Both modes therefore share one open call.
            If Append = False AndAlso IO.File.Exists(FileName) Then IO.File.Delete(FileName)
            Using fstream As New System.IO.FileStream(FileName, IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.Write)
                Dim bytedata As Byte()
                ' ASCII encoding turns each non-ASCII character into "?". Every write ends with
                ' CRLF, and errors are swallowed.
                bytedata = System.Text.Encoding.ASCII.GetBytes(Data)
                fstream.Write(bytedata, 0, bytedata.Length)
                bytedata = System.Text.Encoding.ASCII.GetBytes(vbCrLf)
                fstream.Write(bytedata, 0, bytedata.Length)
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Counts overlapping matches without regard to case. "aaa" with "aa" gives 2. A Nothing
    ''' argument gives 0. An empty search string gives the length of Source.
    ''' </summary>
    Public Function CountChar(ByVal Source As String, ByVal Search As String) As Integer
        Dim Count As Integer
        Dim i As Integer
        Try
            ' Mid returns fewer characters near the end of Source, so late positions cannot match.
            ' For "aaa" and "aa", i=1 and i=2 match and i=3 compares "a", which gives 2.
            For i = 1 To Source.Length
                If Mid(Source, i, Search.Length) = Search Then Count += 1
            Next
            Return Count
        Catch
            Return 0
        End Try
    End Function

    Public Function GetCurrentTime(ByVal NowDateTime As System.DateTime) As String
        ' HH is the 24-hour clock, so 3 PM prints as "15:00:00".
        Return Format(NowDateTime, "HH:mm:ss")
    End Function

    Public Sub Message(owner As System.Windows.Forms.IWin32Window, ByVal Message As String)
        MsgBox(Message)
    End Sub

    Public Sub SendMonitorIssues(ByVal Type As String, ByVal InStr As String, Optional SendBugReport As Boolean = True)

    End Sub

End Module
