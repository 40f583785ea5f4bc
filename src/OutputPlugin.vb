' A form that shows a web page in a browser control and either sits inside the main window or runs
' as its own top-level window with a tray icon. On load, saved position, size, window state and
' standalone flag are read into private fields. SetWindowSizeLocation applies those fields to the
' form, and SavePluginSizeLocation writes back only the values that changed. ToggleWindow and
' StandAloneOpenAndHidden switch to top-level mode by clearing the parent. Closing by the user
' only hides the form, while the tray menu's exit closes and disposes it.
Imports OM.Common
Imports OM.OMDB
Imports OM.Plugin
Imports TortaTro.UserSettings

Public Class OutputPlugin
    Inherits frmBorder

    Public Property PluginName As String
    Public ReadOnly Property StandAlone
        Get
            Return _standAlone
        End Get
    End Property
    ''' <summary>
    ''' Filled from settings on load and updated by SavePluginSizeLocation whenever it finds
    ''' TopLevel differs from it.
    ''' </summary>
    Private _standAlone As Boolean
    ''' <summary>
    ''' "M" means maximized and "N" means normal; it stays empty until settings supply a value or a
    ''' save runs.
    ''' </summary>
    Private _windowState As String = String.Empty
    ''' <summary>
    ''' Zero in these fields means no saved value; zero width or height makes SetWindowSizeLocation
    ''' centre the form instead.
    ''' </summary>
    Private _top As Short
    Private _left As Short
    Private _width As Short
    Private _height As Short
    ''' <summary>
    ''' One-shot flag set by StandAloneOpenAndHidden and cleared by the Shown handler.
    ''' </summary>
    Private _needHidden As Boolean
    ''' <summary>
    ''' Last address given to LoadURL, reused by RefreshUrl.
    ''' </summary>
    Private _url As String

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        Me.DoubleBuffered = True
        ' Applies double buffering to the child controls as well as the form, to reduce flicker
        ' while it redraws.
        DoubleBufferedToAllControls(Me)
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub OutputPlugin_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        LoadPluginSizeLocation()
    End Sub

    Public Sub ShowBorder(val As Boolean)
        ' The flag is inverted before it reaches the base class, so ShowBorder(True) passes False.
        MyBase.showborder(Not val, Me.Text)
    End Sub

#Region "Publics"

    Private Declare Function InternetSetOption Lib "wininet.dll" Alias "InternetSetOption" (ByVal hInternet As IntPtr, ByVal dwOption As Integer, ByVal lpBuffer As IntPtr, ByVal lpdwBufferLength As Integer) As Boolean
    Private Const INTERNET_OPTION_END_BROWSER_SESSION As Integer = 42

    Public Sub ClearCache()
        Try
            ' With a null handle and no buffer, this asks WinINet to end the browser session so
            ' session data is dropped before a reload. Only a missing DLL or entry point is
            ' swallowed here; other errors reach the caller.
            InternetSetOption(IntPtr.Zero, INTERNET_OPTION_END_BROWSER_SESSION, IntPtr.Zero, 0)
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
        End Try
    End Sub

    Public Sub RefreshUrl()
        Try
            ' Nothing has been loaded yet, so there is nothing to refresh.
            If String.IsNullOrEmpty(_url) Then Exit Sub
            ClearCache()
            LoadURL(_url)
        Catch ex As Exception

        End Try
    End Sub

    Public Sub LoadURL(url As String)
        Try
            ' Stored before navigating, so RefreshUrl can retry the address even if Navigate
            ' throws.
            _url = url
            Console.WriteLine(url)
            webOutputPlugin.Navigate(url)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub TestHtml()
        Try
            Console.WriteLine(webOutputPlugin.Document.Body.OuterHtml)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ToggleWindow()
        Try
            Dim showBord As Boolean
            ' An embedded form is detached, and its saved geometry is then restored; a top-level
            ' one is handed back through frmMain. In both cases the border and tray icon follow
            ' the new mode, and the save records the standalone change because TopLevel now
            ' differs from _standAlone.
            If Not Me.TopLevel Then
                showBord = True
                SeparateWindow()
                frmMain.ShowPlugin("User", False)
                SetWindowSizeLocation()
            Else
                showBord = False
                frmMain.ShowPlugin("OutputWall", False)
            End If

            ShowBorder(showBord)
            ToggleSystemTrayIcon(showBord)
            SavePluginSizeLocation()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub SeparateWindow()
        ' The parent is cleared first, because a form that still has a parent cannot be made
        ' top-level.
        Parent = Nothing
        Me.TopLevel = True
    End Sub

    Public Sub StandAloneOpenAndHidden(Optional needHidden As Boolean = True)
        Try
            _needHidden = needHidden

            SeparateWindow()
            ToggleSystemTrayIcon(True)
            ' Show forces the form to load and create its window. When hiding is requested it is
            ' hidden at once, and the Shown handler hides it once more. Border and geometry are
            ' still applied to the hidden window.
            Me.Show()
            If _needHidden Then Me.Hide()

            ShowBorder(True)
            SetWindowSizeLocation()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ToggleSystemTrayIcon(val As Boolean)
        If val = True Then
            ' Only "OutputWall" sets an icon here; any other name keeps whatever icon is already
            ' set.
            Select Case PluginName
                Case "OutputWall"
                    OutputNotifyIcon.Icon = My.Resources.wallnew_12
            End Select
            OutputNotifyIcon.Text = Me.Text

        Else
            ' With no icon, the tray entry is not displayed.
            OutputNotifyIcon.Icon = Nothing
            OutputNotifyIcon.Text = String.Empty
        End If
    End Sub

    Private Sub OutputNotifyIcon_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles OutputNotifyIcon.MouseDoubleClick
        ShowOutputWindow()
    End Sub

    Public Sub ShowOutputWindow()
        Try
            ' Restores a minimized or hidden window. lblMax.Tag holds "Max" after
            ' SetWindowSizeLocation applied a maximized state, so the earlier maximized or normal
            ' state comes back.
            If Me.WindowState = FormWindowState.Minimized OrElse Me.Visible = False Then
                Me.Visible = True
                If Me.WindowState <> FormWindowState.Maximized Then

                    If lblMax.Tag = "Max" Then
                        Me.WindowState = FormWindowState.Maximized
                    Else
                        Me.WindowState = FormWindowState.Normal
                    End If
                End If

                Me.Show()
                Me.Activate()
                Me.BringToFront()
                MakeWindowTop(Me.Handle)

            Else
                Me.Activate()
                Me.BringToFront()
                MakeWindowTop(Me.Handle)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub OpenPlugin()
        Try
            ' An embedded plugin has no window of its own, so the main window is shown instead.
            If Me.TopLevel Then
                ShowOutputWindow()
            Else
                frmMain.ShowMainWindow()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


#End Region

#Region "Settings"

    Private Sub LoadPluginSizeLocation()
        Me.SuspendLayout()
        Try
            Dim pluginsettings As OutputPluginAttributes = GetOutputPluginOptions()

            ' Only "OutputWall" settings are read; other names keep zero sizes and an empty state.
            If pluginsettings IsNot Nothing AndAlso PluginName = "OutputWall" Then
                ' A failed parse, including a value outside the Short range, leaves the field at
                ' 0, which the later code treats as unset.
                Short.TryParse(pluginsettings.OutputWallTop, _top)
                Short.TryParse(pluginsettings.OutputWallLeft, _left)
                Short.TryParse(pluginsettings.OutputWallWidth, _width)
                Short.TryParse(pluginsettings.OutputWallHeight, _height)
                If Not String.IsNullOrEmpty(pluginsettings.OutputWallWindowState) Then _windowState = pluginsettings.OutputWallWindowState
                If Not String.IsNullOrEmpty(pluginsettings.OutputWallStandAlone) Then _standAlone = CBoolean(pluginsettings.OutputWallStandAlone)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
        ' Kept outside the Try; because every exception is caught, layout always resumes.
        Me.ResumeLayout()
    End Sub

    Public Sub SetWindowSizeLocation()
        Try
            If _windowState.Equals("M") Then
                ' A maximized form is sized to the screen's working area and placed at the origin.
                Me.MaximumSize = SystemScreenWorkingAreaSize()
                Me.Location = New Point(0, 0)
                Me.Size = Me.MaximumSize
                WindowState = FormWindowState.Maximized
                lblMax.Image = My.Resources.restore
                lblMax.Tag = "Max"
            Else
                lblMax.Image = My.Resources.max1
                lblMax.Tag = ""
            End If
            If _width > 0 AndAlso _height > 0 Then
                Me.Width = _width
                Me.Height = _height
            Else
                ' The form is centred using its current size; for example, a 1920x1080 screen and
                ' an 800x600 form give left 960-400=560 and top 540-300=240. Saved left and top
                ' are used only when a saved size exists.
                _left = SystemVirtualScreenWidth() / 2 - Me.Width / 2
                _top = SystemVirtualScreenHeight() / 2 - Me.Height / 2
            End If
            Me.Location = New Point(_left, _top)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SavePluginSizeLocation()
        Try
            ' Minimized geometry is never saved, so restoring from the taskbar does not overwrite
            ' good values.
            If Me.WindowState = FormWindowState.Minimized Then Exit Sub
            Dim settings As New List(Of OM.OMDB.DTO.Settings)
            Dim pluginWindowState As String
            If Me.WindowState = FormWindowState.Maximized Then
                pluginWindowState = "M"
            Else
                pluginWindowState = "N"
            End If

            ' The standalone flag and the standalone plugin list change only when TopLevel
            ' disagrees with the stored flag.
            If _standAlone <> Me.TopLevel Then
                _standAlone = Me.TopLevel
                If _standAlone Then
                    AddStandAlonePlugin("OutputWall")
                Else
                    RemoveStandAlonePlugin("OutputWall")
                End If
                settings.Add(New OM.OMDB.DTO.Settings With {.Type = Me.PluginName & "StandAlone", .Value = _standAlone})
            End If


            ' Geometry is stored only in standalone mode. Position and size are stored only in the
            ' normal state, so maximized bounds never replace the restored ones.
            If _standAlone Then
                If Not _windowState.Equals(pluginWindowState) Then
                    _windowState = pluginWindowState
                    settings.Add(New OM.OMDB.DTO.Settings With {.Type = Me.PluginName & "WindowState", .Value = _windowState})
                End If

                If _top <> Me.Top Then
                    If pluginWindowState = "N" Then
                        _top = Me.Top
                        settings.Add(New OM.OMDB.DTO.Settings With {.Type = Me.PluginName & "Top", .Value = _top})
                    End If
                End If

                If _left <> Me.Left Then
                    If pluginWindowState = "N" Then
                        _left = Me.Left
                        settings.Add(New OM.OMDB.DTO.Settings With {.Type = Me.PluginName & "Left", .Value = _left})
                    End If
                End If

                If _width <> Me.Width Then
                    If pluginWindowState = "N" Then
                        _width = Me.Width
                        settings.Add(New OM.OMDB.DTO.Settings With {.Type = Me.PluginName & "Width", .Value = _width})

                    End If
                End If


                If _height <> Me.Height Then
                    If pluginWindowState = "N" Then
                        _height = Me.Height
                        settings.Add(New OM.OMDB.DTO.Settings With {.Type = Me.PluginName & "Height", .Value = _height})
                    End If

                End If
            End If

            ' One batched save, skipped when nothing changed.
            If settings.Count > 0 Then Modcommon.OMDB.SaveSettings(settings)


        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Event Handlers"

    Private Sub frmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' A user close hides the form, keeping the browser and tray icon alive; any other close
        ' reason removes the tray icon.
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Me.Hide()
        Else
            ToggleSystemTrayIcon(False)
        End If
    End Sub

    ''' <summary>
    ''' Also runs on clicks of the maximize and close labels, so state changes made through them are
    ''' saved too.
    ''' </summary>
    Private Sub OutputPlugin_ResizeEnd(sender As Object, e As EventArgs) Handles MyBase.ResizeEnd, lblMax.Click, lblClose.Click
        SavePluginSizeLocation()
    End Sub

    Private Sub OutputPlugin_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        ' Consumed on the first Shown only, so later shows are not hidden again.
        If _needHidden Then
            _needHidden = False
            Me.Hide()
        End If
    End Sub

    Private Sub mnuOpen_Click(sender As Object, e As EventArgs) Handles mnuOpen.Click
        ShowOutputWindow()
    End Sub

    Private Sub mnuExit_Click(sender As Object, e As EventArgs) Handles mnuExit.Click
        ' The plugin is removed and the form closed, then disposed along with its controls.
        RemovePlugin("OutputWall")
        Me.Close()
        Dispose(True)

    End Sub

    Private Sub webOutputPlugin_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles webOutputPlugin.PreviewKeyDown
        Try
            Dim command As String = String.Empty

            If e.Control Then
                Select Case e.KeyCode
                    Case Keys.W
                    ' Ctrl+W and Ctrl+Y match empty cases, so no command is issued for them.
                    Case Keys.Y
                    Case Keys.A
                        command = "SelectAll"
                    Case Keys.C
                        command = "Copy"
                    Case Keys.V
                        command = "Paste"
                    Case Keys.X
                        command = "Cut"
                    Case Keys.Z
                        command = "Undo"
                End Select
            Else
                Select Case e.KeyCode
                    Case Keys.Delete
                        ' Delete is sent only when the focused element is an input or marked
                        ' contenteditable, so the key has no effect elsewhere.
                        Dim docActiveElement As HtmlElement = CType(sender, WebBrowser).Document.ActiveElement
                        If docActiveElement IsNot Nothing Then
                            Dim enableState = docActiveElement.GetAttribute("contenteditable")
                            If (enableState IsNot Nothing AndAlso enableState.ToLower = "true") OrElse docActiveElement.TagName.ToLower = "input" Then
                                command = "Delete"
                            End If
                        End If
                End Select
            End If

            ' Runs the chosen editing command on the loaded page.
            If Not String.IsNullOrEmpty(command) Then webOutputPlugin.Document.ExecCommand(command, False, Nothing)

            ' When embedded, the key and its modifier state are forwarded to RaiseSearchBoxFocus
            ' after any editing command has run.
            If Not Me.TopLevel Then RaiseSearchBoxFocus(e.Alt, e.Control, e.Shift, e.KeyCode)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OutputPlugin_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        ' Same forwarding for keys the form itself receives while embedded.
        If Not Me.TopLevel Then RaiseSearchBoxFocus(e.Alt, e.Control, e.Shift, e.KeyCode)
    End Sub


#End Region


End Class
