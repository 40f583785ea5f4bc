' Idle detection: after the idle interval (minutes, 0 = off) without keyboard/mouse input the status goes to away;
' input brings the status back.
Imports System.Runtime.InteropServices
Imports OM.Common
Imports OM.Packet.protocol.client

Public NotInheritable Class SystemIdleTimer
    <StructLayout(LayoutKind.Sequential)>
    Private Structure LASTINPUTINFO
        Public cbSize As UInteger
        Public dwTime As UInteger
    End Structure

    <DllImport("user32.dll")>
    Private Shared Function GetLastInputInfo(ByRef plii As LASTINPUTINFO) As Boolean
    End Function

    Private Class InputFilter
        Implements IMessageFilter
        Public Function PreFilterMessage(ByRef m As System.Windows.Forms.Message) As Boolean Implements IMessageFilter.PreFilterMessage
            ' keyboard (0x100-0x109) and mouse (0x200-0x20E) messages
            If (m.Msg >= &H100 AndAlso m.Msg <= &H109) OrElse (m.Msg >= &H200 AndAlso m.Msg <= &H20E) Then _lastInput = Date.Now
            Return False
        End Function
    End Class

    Private Shared _timer As Timer
    Private Shared _filter As InputFilter
    Private Shared _client As Object
    Private Shared _lastInput As Date = Date.Now
    Private Shared _idleMinutes As Short
    Private Shared _isIdle As Boolean
    Private Shared _statusBeforeIdle As ShowType

    Public Shared Sub StartTimer(client As Object)
        _client = client
        _lastInput = Date.Now
        ' The server's idle minutes, when it gives any, override the choice saved in Settings.
        Dim saved As GeneralOptions = UserSettings.GetGeneralOptions()
        Short.TryParse(If(IDLE_MIN <> "" OrElse Not saved.ShowIdle, IDLE_MIN, saved.IdleMinute), _idleMinutes)
        If _filter Is Nothing Then
            _filter = New InputFilter
            Application.AddMessageFilter(_filter)
        End If
        If _timer Is Nothing Then
            _timer = New Timer With {.Interval = 10000}
            AddHandler _timer.Tick, AddressOf OnTick
        End If
        _timer.Start()
    End Sub

    Public Shared Sub StopTimer()
        If _timer IsNot Nothing Then _timer.Stop()
        _isIdle = False
    End Sub

    Public Shared Sub SetIdleInterval(minutes As Short)
        _idleMinutes = minutes
    End Sub

    ''' <summary>Counts from now (activity seen elsewhere, e.g. on another device of the user).</summary>
    Public Shared Sub ResetIdleValue()
        _lastInput = Date.Now
        IDLECOUNT = 0
    End Sub

    ''' <summary>Activity: counts from now and leaves the idle status if it was set.</summary>
    Public Shared Sub ResetIdle()
        ResetIdleValue()
        If _isIdle Then
            _isIdle = False
            ExClient.Client().UserStatus = _statusBeforeIdle
            Actions.SendPresence()
        End If
    End Sub

    ''' <summary>Sets the away status (idle) and tells the server.</summary>
    Public Shared Sub SendIdleStatus()
        If _isIdle Then Exit Sub
        _statusBeforeIdle = ExClient.Client().UserStatus
        _isIdle = True
        ExClient.Client().UserStatus = ShowType.away
        Actions.SendPresence()
    End Sub

    Private Shared Function IdleSeconds() As Integer
        Try
            Dim info As New LASTINPUTINFO With {.cbSize = CUInt(Marshal.SizeOf(GetType(LASTINPUTINFO)))}
            If GetLastInputInfo(info) Then Return CInt((CUInt(Environment.TickCount) - info.dwTime) \ 1000UI)
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
        End Try
        Return CInt((Date.Now - _lastInput).TotalSeconds)
    End Function

    Private Shared Sub OnTick(sender As Object, e As EventArgs)
        Try
            Dim seconds As Integer = IdleSeconds()
            IDLECOUNT = seconds \ 60
            If _idleMinutes <= 0 Then Exit Sub
            If seconds >= _idleMinutes * 60 Then
                If Not _isIdle AndAlso ExClient.Client().UserStatus <> ShowType.Offline Then SendIdleStatus()
            ElseIf _isIdle Then
                ResetIdle()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
End Class
