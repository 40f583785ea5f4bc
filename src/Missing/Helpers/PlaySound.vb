' Sound playing: IPlaySound, played on the default output device (DefaultDeviceSound) or on a named device (CustomDeviceSound).
Imports NAudio.Wave
Imports OM.Common

Public Interface IPlaySound
    ''' <summary>A temporary player (e.g. a preview in settings) is disposed of after playing.</summary>
    Property IsTemp As Boolean
    Sub PlaySound(fileName As String)
    Sub PlaySound(deviceName As String, fileName As String)
    Sub ClearSound()
End Interface

Public Class DefaultDeviceSound
    Implements IPlaySound
    Private _player As System.Media.SoundPlayer

    Public Property IsTemp As Boolean Implements IPlaySound.IsTemp

    Public Sub PlaySound(fileName As String) Implements IPlaySound.PlaySound
        Try
            If Not IO.File.Exists(fileName) Then Exit Sub
            ClearSound()
            _player = New System.Media.SoundPlayer(fileName)
            If IsTemp Then
                _player.PlaySync()
                ClearSound()
            Else
                _player.Play()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub PlaySound(deviceName As String, fileName As String) Implements IPlaySound.PlaySound
        PlaySound(fileName)
    End Sub

    Public Sub ClearSound() Implements IPlaySound.ClearSound
        If _player IsNot Nothing Then
            _player.Stop()
            _player.Dispose()
            _player = Nothing
        End If
    End Sub
End Class

Public Class CustomDeviceSound
    Implements IPlaySound
    Private _output As WaveOutEvent
    Private _reader As AudioFileReader

    Public Property IsTemp As Boolean Implements IPlaySound.IsTemp

    Public Sub PlaySound(fileName As String) Implements IPlaySound.PlaySound
        PlaySound(MESSAGE_SOUND_DEVICE, fileName)
    End Sub

    Public Sub PlaySound(deviceName As String, fileName As String) Implements IPlaySound.PlaySound
        Try
            If Not IO.File.Exists(fileName) Then Exit Sub
            ClearSound()
            _reader = New AudioFileReader(fileName)
            _output = New WaveOutEvent With {.DeviceNumber = FindDevice(deviceName)}
            AddHandler _output.PlaybackStopped, Sub() If IsTemp Then ClearSound()
            _output.Init(_reader)
            _output.Play()
        Catch ex As Exception
            Func.LogData(ex)
            ClearSound()
        End Try
    End Sub

    ''' <summary>Number of the output device whose name starts with deviceName; -1 (the default device) when none does.</summary>
    Private Shared Function FindDevice(deviceName As String) As Integer
        If String.IsNullOrEmpty(deviceName) Then Return -1
        For i As Integer = 0 To WaveOut.DeviceCount - 1
            Dim name As String = WaveOut.GetCapabilities(i).ProductName
            If deviceName.StartsWith(name, StringComparison.OrdinalIgnoreCase) OrElse name.StartsWith(deviceName, StringComparison.OrdinalIgnoreCase) Then Return i
        Next
        Return -1
    End Function

    Public Sub ClearSound() Implements IPlaySound.ClearSound
        Try
            If _output IsNot Nothing Then
                _output.Dispose()
                _output = Nothing
            End If
            If _reader IsNot Nothing Then
                _reader.Dispose()
                _reader = Nothing
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
End Class
