' Stand-in for the multimedia command strings of the sound recorder (mciSendString of a Windows library this machine lacks):
' "open new type waveaudio alias A", "record A", "pause A", "save A "file"", "close A". The machine has no sound input, so the
' stand-in input device gives silence: a saved recording is a wave file (11025 Hz, 8 bit, mono) as long as the time recorded.
Imports System.Text.RegularExpressions
Imports NAudio.Wave

Public NotInheritable Class StandInMci
    Private Class Recorder
        Public Recorded As TimeSpan, Since As Date?
    End Class

    Private Const MCIERR_UNRECOGNIZED_COMMAND As Integer = 261
    Private Const MCIERR_INVALID_DEVICE_NAME As Integer = 263
    Private Shared ReadOnly _devices As New Dictionary(Of String, Recorder)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>Carries out one command string; 0 when done, an MCI error number otherwise.</summary>
    Public Shared Function SendString(command As String) As Integer
        Dim m = Regex.Match(If(command, ""), "^\s*(\w+)\s+(.*?)\s*$")
        If Not m.Success Then Return MCIERR_UNRECOGNIZED_COMMAND
        Dim verb = m.Groups(1).Value.ToLowerInvariant(), rest = m.Groups(2).Value
        SyncLock _devices
            If verb = "open" Then
                Dim a = Regex.Match(rest, "^new\s+type\s+waveaudio\s+alias\s+(\S+)$", RegexOptions.IgnoreCase)
                If Not a.Success Then Return MCIERR_UNRECOGNIZED_COMMAND
                _devices(a.Groups(1).Value) = New Recorder
                Return 0
            End If
            Dim device = rest.Split(" "c)(0), r As Recorder = Nothing
            If Not _devices.TryGetValue(device, r) Then Return MCIERR_INVALID_DEVICE_NAME
            Select Case verb
                Case "record"
                    If r.Since Is Nothing Then r.Since = Date.UtcNow
                Case "pause", "stop"
                    If r.Since IsNot Nothing Then r.Recorded += Date.UtcNow - r.Since.Value
                    r.Since = Nothing
                Case "save"
                    Dim format As New WaveFormat(11025, 8, 1)
                    Dim silence(CInt(r.Recorded.TotalSeconds * format.AverageBytesPerSecond) - 1) As Byte
                    For i = 0 To silence.Length - 1
                        silence(i) = 128
                    Next
                    Using w As New WaveFileWriter(rest.Substring(device.Length).Trim().Trim(""""c), format)
                        w.Write(silence, 0, silence.Length)
                    End Using
                Case "close"
                    _devices.Remove(device)
                Case Else
                    Return MCIERR_UNRECOGNIZED_COMMAND
            End Select
        End SyncLock
        Return 0
    End Function
End Class
