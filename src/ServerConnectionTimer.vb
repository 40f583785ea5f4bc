Imports System.Windows.Forms
Imports OM.Client
Imports OM.Common

Public Class ServerConnectionTimer
    ''' <summary>
    ''' A Windows Forms timer, so Tick runs on the UI thread.
    ''' </summary>
    Dim _timer As Timer
    ''' <summary>
    ''' The test client is created lazily on the first tick and reused on later ticks until it
    ''' connects or is closed.
    ''' </summary>
    Dim _textXmppCon As XMPPClient
    Public MainServerIP As String
    Public MainServerPort As Long

    Public Event ServerConnected()

    Public Sub StartTimer()
        ' A call while the timer is enabled does nothing, so repeated calls add no extra Tick
        ' handlers. The interval is 10,000 ms, that is 10 seconds.
        If _timer Is Nothing OrElse Not _timer.Enabled Then
            _timer = New Timer()
            _timer.Enabled = True
            _timer.Interval = 10000
            AddHandler _timer.Tick, AddressOf Me.TimerElapsed
        End If
    End Sub

    Public Sub EndTimer()
        If _timer IsNot Nothing Then
            _timer.Enabled = False
            RemoveHandler _timer.Tick, AddressOf Me.TimerElapsed
            _timer.Dispose()
            _timer = Nothing
        End If
        ' The test connection is closed even if no timer existed.
        CloseConnection()
    End Sub

    Private Sub TimerElapsed()
        Try
            Call CheckServerConnection()
        Catch ex As Exception
            Call LogData("TimerElapsed", ex)
        End Try
    End Sub

    Private Sub CheckServerConnection()
        Try
            If _textXmppCon Is Nothing Then
                _textXmppCon = New XMPPClient
                _textXmppCon.IsTestConnection = True
                _textXmppCon.ServerIPs = ExClient.Client.ServerIPs
                _textXmppCon.ServerIP = MainServerIP
                _textXmppCon.ServerPort = MainServerPort
                AddHandler _textXmppCon.ServerStatusChange, AddressOf Me.OnServerStatusChange
            End If

            ' Connect is attempted on each tick until a Connected status arrives.
            _textXmppCon.Connect()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub CloseConnection()
        Try
            If _textXmppCon IsNot Nothing Then
                RemoveHandler _textXmppCon.ServerStatusChange, AddressOf Me.OnServerStatusChange
                _textXmppCon.CloseConnection()
                _textXmppCon = Nothing
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnServerStatusChange(ByVal sender As Object, ByVal s As ConnectionState, ByVal details As String)
        Try
            ServerStatusChange(sender, s, details)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ServerStatusChange(ByVal sender As Object, ByVal s As ConnectionState, ByVal details As String)
        Try
            ' Only Connected is handled. The test client is closed before the event is raised. The
            ' timer is not stopped here, so unless EndTimer is called the next tick builds a fresh
            ' test client.
            Select Case s
                Case ConnectionState.Connected
                    CloseConnection()
                    RaiseEvent ServerConnected()
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
