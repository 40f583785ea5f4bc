' Sound playing: IPlaySound reads a .wav file with NAudio and plays it on the default output device (DefaultDeviceSound)
' or on a named one (CustomDeviceSound); where the machine has no sound device layer the stand-in device takes it.
Imports NAudio.Wave
Imports OM.Common

Public Interface IPlaySound
    ''' <summary>A temporary player (e.g. a preview in settings) is disposed of after playing.</summary>
    Property IsTemp As Boolean
    Sub PlaySound(fileName As String)
    Sub PlaySound(deviceName As String, fileName As String)
    Sub ClearSound()
End Interface

''' <summary>Plays one file at a time; a new file or ClearSound stops the one playing, and the end of the file frees the device.</summary>
Public MustInherit Class WaveFileSound
    Implements IPlaySound
    Private _output As IWavePlayer
    Private _reader As WaveFileReader

    Public Property IsTemp As Boolean Implements IPlaySound.IsTemp

    Public MustOverride Sub PlaySound(fileName As String) Implements IPlaySound.PlaySound

    Public Sub PlaySound(deviceName As String, fileName As String) Implements IPlaySound.PlaySound
        Try
            If Not IO.File.Exists(fileName) Then Exit Sub
            ClearSound()
            _reader = New WaveFileReader(fileName)
            _output = OpenDevice(deviceName)
            Dim output As IWavePlayer = _output
            AddHandler output.PlaybackStopped, Sub() If output Is _output Then ClearSound()
            _output.Init(_reader)
            _output.Play()
        Catch ex As Exception
            Func.LogData(ex)
            ClearSound()
        End Try
    End Sub

    ''' <summary>The output device whose name starts with deviceName (the default device when none does or the name is empty).</summary>
    Private Shared Function OpenDevice(deviceName As String) As IWavePlayer
        Try
            Dim number As Integer = -1
            For i As Integer = 0 To WaveOut.DeviceCount - 1
                Dim name As String = WaveOut.GetCapabilities(i).ProductName
                If Not String.IsNullOrEmpty(deviceName) AndAlso (deviceName.StartsWith(name, StringComparison.OrdinalIgnoreCase) OrElse name.StartsWith(deviceName, StringComparison.OrdinalIgnoreCase)) Then number = i
            Next
            Return New WaveOutEvent With {.DeviceNumber = number}
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            Return New StandInWaveOut()
        End Try
    End Function

    Public Sub ClearSound() Implements IPlaySound.ClearSound
        Try
            Dim output As IWavePlayer = _output
            _output = Nothing
            If output IsNot Nothing Then output.Dispose()
            If _reader IsNot Nothing Then
                _reader.Dispose()
                _reader = Nothing
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
End Class

Public Class DefaultDeviceSound
    Inherits WaveFileSound

    Public Overrides Sub PlaySound(fileName As String)
        PlaySound(String.Empty, fileName)
    End Sub
End Class

Public Class CustomDeviceSound
    Inherits WaveFileSound

    Public Overrides Sub PlaySound(fileName As String)
        PlaySound(MESSAGE_SOUND_DEVICE, fileName)
    End Sub
End Class
