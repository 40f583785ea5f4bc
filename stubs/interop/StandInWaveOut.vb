' Stand-in for the sound output device (this machine has none): a wave player that takes the samples of its
' wave provider at the pace of real playback, discards them and reports the end as a device does.
Imports System.Threading
Imports NAudio.Wave

Public Class StandInWaveOut
    Implements IWavePlayer
    Public Const OutputDeviceName As String = "Stand-in Output Device"
    Public Const InputDeviceName As String = "Stand-in Input Device"

    Private _provider As IWaveProvider
    Private _thread As Thread
    Private _state As PlaybackState = PlaybackState.Stopped
    Private ReadOnly _context As SynchronizationContext = SynchronizationContext.Current

    Public Event PlaybackStopped As EventHandler(Of StoppedEventArgs) Implements IWavePlayer.PlaybackStopped
    ''' <summary>
    ''' Volume is only stored and has no effect on the discarded samples, whereas NAudio's
    ''' WaveOutEvent applies it to the sound it plays.
    ''' </summary>
    Public Property Volume As Single = 1.0F Implements IWavePlayer.Volume

    Public ReadOnly Property PlaybackState As PlaybackState Implements IWavePlayer.PlaybackState
        Get
            Return _state
        End Get
    End Property

    Public Sub Init(waveProvider As IWaveProvider) Implements IWavePlayer.Init
        _provider = waveProvider
    End Sub

    Public Sub Play() Implements IWavePlayer.Play
        If _provider Is Nothing Then Throw New InvalidOperationException("Init must be called before Play")
        If _state = PlaybackState.Playing Then Exit Sub
        Dim wasStopped As Boolean = _state = PlaybackState.Stopped
        _state = PlaybackState.Playing
        If wasStopped Then
            _thread = New Thread(AddressOf Pump) With {.IsBackground = True, .Name = "StandInWaveOut"}
            _thread.Start()
        End If
    End Sub

    Private Sub Pump()
        Dim err As Exception = Nothing
        Try
            Dim bytesPerSecond As Integer = Math.Max(1, _provider.WaveFormat.AverageBytesPerSecond)
            Dim buffer(Math.Max(_provider.WaveFormat.BlockAlign, bytesPerSecond \ 20 \ _provider.WaveFormat.BlockAlign * _provider.WaveFormat.BlockAlign) - 1) As Byte
            Do While _state <> PlaybackState.Stopped
                If _state = PlaybackState.Paused Then
                    Thread.Sleep(20)
                    Continue Do
                End If
                Dim n As Integer = _provider.Read(buffer, 0, buffer.Length)
                If n <= 0 Then Exit Do
                Thread.Sleep(CInt(n * 1000L \ bytesPerSecond))
            Loop
        Catch ex As Exception
            err = ex
        End Try
        _state = PlaybackState.Stopped
        Dim args As New StoppedEventArgs(err)
        If _context Is Nothing Then RaiseEvent PlaybackStopped(Me, args) Else _context.Post(Sub() RaiseEvent PlaybackStopped(Me, args), Nothing)
    End Sub

    Public Sub Pause() Implements IWavePlayer.Pause
        If _state = PlaybackState.Playing Then _state = PlaybackState.Paused
    End Sub

    Public Sub [Stop]() Implements IWavePlayer.Stop
        _state = PlaybackState.Stopped
        Dim t As Thread = _thread
        If t IsNot Nothing AndAlso t IsNot Thread.CurrentThread Then t.Join()
        _thread = Nothing
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
    End Sub
End Class
