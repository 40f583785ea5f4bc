' Base of the pop-up notices shown at the bottom right of the screen. Notify registers the pop-up in
' Util.ChatBottomForms under its alert number and stacks it above the ones already shown; closing removes it.
Public Class Notification
    Inherits Form

    Private Const AUTO_CLOSE_MS As Integer = 6000
    Private WithEvents _tmrClose As Timer
    Private _alertKey As String

    ' True while the pop-up carries a voice/video call request.
    Public _callrequest As Boolean

    Public Property Notes As Boolean
    ' Set for the plugin pop-ups (mail, notes, tasks), which are reused while visible.
    Public Property Mmail As Boolean
    Public Property UnReadmails As Boolean
    ' Plugin name of a plugin pop-up; empty for the others.
    Public Property NotificationKey As String = String.Empty

    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        TopMost = True
        StartPosition = FormStartPosition.Manual
    End Sub

    Protected Sub New(alertKey As String)
        Me.New()
        _alertKey = alertKey
    End Sub

    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            Return True
        End Get
    End Property

    ' Shows the pop-up without taking the focus. keepOpen: it stays until clicked or closed; otherwise it
    ' closes itself after a few seconds unless the mouse is over it.
    Public Sub Notify(keepOpen As Boolean)
        Try
            If String.IsNullOrEmpty(_alertKey) OrElse (Util.ChatBottomForms.ContainsKey(_alertKey) AndAlso Util.ChatBottomForms(_alertKey) IsNot Me) Then
                Do While Util.ChatBottomForms.ContainsKey(CStr(ALERTCOUNT))
                    ALERTCOUNT += 1
                Loop
                _alertKey = CStr(ALERTCOUNT)
            End If
            Util.ChatBottomForms(_alertKey) = Me
            If _alertKey = CStr(ALERTCOUNT) Then ALERTCOUNT += 1
            Dim area As Rectangle = Screen.PrimaryScreen.WorkingArea
            Dim above As Integer = 0
            For Each f As Object In Util.ChatBottomForms.Values
                Dim n As Notification = TryCast(f, Notification)
                If n IsNot Nothing AndAlso n IsNot Me AndAlso n.Visible Then above += n.Height + 4
            Next
            Location = New Point(area.Right - Width - 8, Math.Max(area.Top, area.Bottom - Height - 8 - above))
            Show()
            If Not keepOpen AndAlso Not _callrequest Then
                _tmrClose = New Timer With {.Interval = AUTO_CLOSE_MS}
                _tmrClose.Start()
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub _tmrClose_Tick(sender As Object, e As EventArgs) Handles _tmrClose.Tick
        If ClientRectangle.Contains(PointToClient(Cursor.Position)) Then Exit Sub
        _tmrClose.Stop()
        Close()
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        If _tmrClose IsNot Nothing Then _tmrClose.Stop()
        If Not String.IsNullOrEmpty(_alertKey) AndAlso Util.ChatBottomForms.ContainsKey(_alertKey) AndAlso Util.ChatBottomForms(_alertKey) Is Me Then
            Util.ChatBottomForms.Remove(_alertKey)
        End If
        MyBase.OnFormClosed(e)
    End Sub

End Class
