' Detail window of a plugin (and the base of the chat windows): shown as a tab of the main window
' (default view) or as a pop-up window with its own border; keeps its key and tab image.
Namespace Global.OM.Plugin
    Public Class Details
        Inherits frmBorder

        Public Event Initiate()
        Public Event NormalState()
        Public Event OnFormActivated()
        Public Event OnFormDeactivated()
        Public Event AfterShown()
        Public Event ActivePluginForm(key As String)
        Public Event EnablePanelForDragDrop(enable As Boolean)
        Public Event DeactivePluginForm(key As String)
        Public Event OnDoggleSpellCheck()

        Protected _defaultView As Boolean
        Protected _host As IPluginHost
        Protected _list As List
        Protected _filePath As String
        Protected _userKey As String
        Private _lastState As FormWindowState = FormWindowState.Normal

        ''' <summary>Identifies the window among the tabs and pop-ups (chat key, plugin item key).</summary>
        Public Property Key As String = String.Empty
        Public Property PluginName As String = String.Empty
        Public Property ImageKey As String = String.Empty
        Public Property TabImage As Image
        Public Property TabImageName As String = String.Empty
        ''' <summary>True when the window is opened as a notification (flashes in the taskbar instead of popping up).</summary>
        Public Property TaskbarNotification As Boolean

        ''' <summary>Called by the host before the window is shown; a tab of the main window loses its own border. Raises Initiate.</summary>
        Public Overridable Sub Init(host As IPluginHost, list As List, defaultView As Boolean, filePath As String, userKey As String)
            _host = host
            _list = list
            _defaultView = defaultView
            _filePath = filePath
            _userKey = userKey
            If defaultView Then showborder(True, Text)
            RaiseEvent Initiate()
        End Sub

        Public Sub RaiseAfterShown()
            RaiseEvent AfterShown()
        End Sub

        Public Sub RaiseActivePluginForm(key As String)
            RaiseEvent ActivePluginForm(key)
        End Sub

        Public Sub RaiseEnablePanelForDragDrop(enable As Boolean)
            RaiseEvent EnablePanelForDragDrop(enable)
        End Sub

        Public Sub RaiseDeactivePluginForm(key As String)
            RaiseEvent DeactivePluginForm(key)
        End Sub

        ''' <summary>Spell checking was switched on or off.</summary>
        Public Sub RaiseDoggleSpellCheck()
            RaiseEvent OnDoggleSpellCheck()
        End Sub

        ''' <summary>Draws attention to the window in the taskbar until it comes to the foreground.</summary>
        Public Sub JumpTaskBar()
            Global.TortaTro.FlashWin.FlashMe(Me.Handle, True)
        End Sub

        Private Sub Details_Activated(sender As Object, e As EventArgs) Handles Me.Activated
            RaiseEvent OnFormActivated()
        End Sub

        Private Sub Details_Deactivate(sender As Object, e As EventArgs) Handles Me.Deactivate
            RaiseEvent OnFormDeactivated()
        End Sub

        ' Coming back to the normal state (from maximised or minimised) lets the window restore its saved bounds.
        Private Sub Details_Resize(sender As Object, e As EventArgs) Handles Me.Resize
            If WindowState = _lastState Then Return
            Dim wasOther As Boolean = _lastState <> FormWindowState.Normal
            _lastState = WindowState
            If wasOther AndAlso WindowState = FormWindowState.Normal Then RaiseEvent NormalState()
        End Sub
    End Class
End Namespace
