' Sets up the main window and its plugin tool strip. On load it applies the theme and registry
' values, finds plugins, creates the XMPP client and attaches its event handlers, then either
' connects directly or shows the login screen. Closing with the close box only hides the window
' unless _Exit is set; a real close hides the tray icon, clears the stored window handle and
' unbinds plugins. Plugin buttons and IModule instances are built into pnlTools and PLUGIN_MODULES
' by BindPlugins, which SetDBPathToPlugins calls on first load before it gives each module its
' database paths. The delay-execute methods then call each module again later.
Imports System.Threading
Imports System.Runtime.InteropServices

Imports OM.Common
Imports OM.Plugin
Imports NHunspell
Imports OM.ChatCommands
Imports OM.Client
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.iq
Imports OM.File
Imports OM.RD
Imports OM.Snip
Imports OM.User
Imports OM.OMDB
Imports OM.DragDrop
Imports OM.OMDB.Common

Imports TortaTro.NAudio.Wave

Partial Public Class frmMain
    Inherits frmResize
    Implements IPluginHost

#Region "Variable"


#End Region

#Region "Form Events"

    ''' <summary>
    ''' Runs only when FormClosing did not cancel the close. Every step sits in one Try with an
    ''' empty Catch, so a failing step skips the ones after it but never stops the form from
    ''' closing.
    ''' </summary>
    Private Sub frmMain_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Try
            'Dont remove or alter the below line
            NotifyIcon1.Visible = False
            ' Writes 0 over the window handle that frmMain_Load stored under the same key, so the
            ' registry no longer holds the handle of a closed window.
            RegistryHelper.SetValue("Previous", RegistryKeyword.Previous_TortaTro, 0)
            ' Plugins are closed and their message grabbers removed before the power event handler
            ' is detached.
            UnbindPlugins()
            ' PowerModeChanged is a static SystemEvents event, and a static event keeps a
            ' reference to each subscriber, so this pairs with the AddHandler in frmMain_Load.
            RemoveHandler Microsoft.Win32.SystemEvents.PowerModeChanged, AddressOf SystemEvents_PowerModeChanged
        Catch ex As Exception
            'catch exception
        End Try
    End Sub

    ''' <summary>
    ''' Can be called by plugins through IPluginHost. Each caption is passed as its English text to
    ''' Modcommon.ChangeLanguageForText, which returns the text for the current language. Plugin
    ''' tooltips are refreshed first.
    ''' </summary>
    Sub ChangeLanguage() Implements IPluginHost.ChangeLanguage

        Try
            SetLanguageToPluginsToolTip()

            ' The personal message label uses a shared constant as its key instead of a literal.
            lblPersonalmsg.Text = Modcommon.ChangeLanguageForText(Constants.PERSONAL_MESSAGE)
            lblSearch.Text = Modcommon.ChangeLanguageForText("Search People")
            mnuExit.Text = Modcommon.ChangeLanguageForText("Exit")
            mnuHideWhenMinimized.Text = Modcommon.ChangeLanguageForText("Hide When Minimized")
            mnuReceivedFiles.Text = Modcommon.ChangeLanguageForText("Open Received Folder")
            mnuSettingsT.Text = Modcommon.ChangeLanguageForText("Settings")
            mnuViewLog.Text = Modcommon.ChangeLanguageForText("View Log")

            ' fix notify menu when language change
            mnuOpen.Text = Modcommon.ChangeLanguageForText("Open")
            mnuSignout.Text = Modcommon.ChangeLanguageForText("Signout")
            mnuSignoutStatus.Text = Modcommon.ChangeLanguageForText("Signout")
            mnuExit.Text = Modcommon.ChangeLanguageForText("Exit")
            mnuMyProfile.Text = Modcommon.ChangeLanguageForText("My Profile")

            ' The items ending in T and the items without it get the same status captions, so both
            ' status menus show matching text.
            mnuStatusT.Text = Modcommon.ChangeLanguageForText("My Status")
            mnuOnlineT.Text = Modcommon.ChangeLanguageForText("Online")
            mnuIdleT.Text = Modcommon.ChangeLanguageForText("Idle")
            mnuSteppedOutT.Text = Modcommon.ChangeLanguageForText("Stepped Out")
            mnuLunchT.Text = Modcommon.ChangeLanguageForText("Lunch")
            mnuMeetingT.Text = Modcommon.ChangeLanguageForText("Meeting")
            mnuBusyT.Text = Modcommon.ChangeLanguageForText("Do not Disturb")

            mnuOnline.Text = Modcommon.ChangeLanguageForText("Online")
            mnuIdle.Text = Modcommon.ChangeLanguageForText("Idle")
            mnuSteppedOut.Text = Modcommon.ChangeLanguageForText("Stepped Out")
            mnuLunch.Text = Modcommon.ChangeLanguageForText("Lunch")
            mnuMeeting.Text = Modcommon.ChangeLanguageForText("Meeting")
            mnuBusy.Text = Modcommon.ChangeLanguageForText("Do not Disturb")

        Catch ex As Exception
            'catch exeption
        End Try
    End Sub


    ''' <summary>
    ''' Only a user close (close box, Alt+F4, system menu) is turned into a hide while _Exit is
    ''' False. Shutdown, task manager and Application.Exit closes pass through. Example: the user
    ''' clicks X with _Exit False, the search is hidden, Cancel is set and the window hides, so
    ''' FormClosed does not run and plugins stay bound.
    ''' </summary>
    Private Sub frmMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If e.CloseReason = CloseReason.UserClosing Then
            If _Exit = False Then
                HideSearch(False, True)
                e.Cancel = True
                Me.Hide()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The dark-theme flag must be set before Template.Init runs. A failure is only logged, so the
    ''' form continues with whatever theme state Template already has.
    ''' </summary>
    Private Sub InitTheme()
        Try
            ' Reads the dark-theme setting from the registry.
            Template.IS_DARK_THEME = RegistryHelper.GetDarkTheme()
            Template.Init()
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub


    ''' <summary>
    ''' The order matters here: theme first, then registry and plugin discovery, then the client and
    ''' its handlers, and only then the connect-or-login choice, so that no client event is raised
    ''' before its handler exists. Any exception stops the remaining steps and is only logged.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try
            InitTheme()

            Me.Icon = My.Resources.om_icon32
            NotifyIcon1.Text = PRODUCT_NAME
            Me.Text = PRODUCT_NAME

            ' Lets the form see key presses before its child controls do.
            KeyPreview = True
            APPLICATION_FIRST_LOAD = True
            ' Keeps the search panel's starting height in its Tag so later code can read it.
            pnlSearch.Tag = pnlSearch.Height
            ' The right pane starts collapsed. PictureBox_Click uses this state to choose between
            ' ShowListScreen and ShowListRightSideScreen.
            stcCenter.Panel2Collapsed = True

            ' Paired with the RemoveHandler in frmMain_FormClosed.
            AddHandler Microsoft.Win32.SystemEvents.PowerModeChanged, AddressOf SystemEvents_PowerModeChanged

            'Check For Define Multi thread Operation
            Control.CheckForIllegalCrossThreadCalls = False

            lblCmpname.Text = PRODUCT_NAME

            'Init Registry Key
            RegistryHelper.Init()

            ' Reading Me.Handle creates the window handle if needed. Its Int64 value is stored
            ' under Previous and reset to 0 in frmMain_FormClosed.
            RegistryHelper.SetValue("Previous", RegistryKeyword.Previous_TortaTro, Me.Handle.ToInt64)

            ' Caps the window at the screen's working area so it cannot grow over the taskbar.
            Me.MaximumSize = OM.Common.Modcommon.SystemScreenWorkingAreaSize()

            SetCurrentDPI()

            AutoUpdateClient.MoveAutoUpdate()

            'create defalut value from settings
            Modcommon.SetDefaultValues()

            'Copy PluginInfo
            PluginServices.CopyDefaultPluginFiles(IO.Path.GetDirectoryName(Application.ExecutablePath))

            ' _plugins holds the discovered PluginInfo entries. PLUGIN_MODULES starts empty and is
            ' filled by AddPluginToLeftPanel as IModule instances are created.
            _plugins = PluginServices.FindPlugins()
            PLUGIN_MODULES = New List(Of IModule)

            'Create the XMPPClient
            _xClient = New XMPPClient
            ' Hands the same client to ExClient, so code that reads ExClient.Client, such as
            ' OnClearSyncMessageID, reaches this instance.
            ExClient.Init(_xClient)
            'Init Class
            _userHost = New UserHost

            _udpListener = New UDPListener

            'Attach the events
            AddHandler _xClient.ServerStatusChange, AddressOf OnServerStatusChange

            ' All client events are wired here, before DirectConnection and LoadForms below can
            ' start a session.
            AddHandler _xClient.StreamElement, AddressOf OnStreamElement
            AddHandler _xClient.StreamStart, AddressOf OnStreamStart
            AddHandler _xClient.StreamEnd, AddressOf OnStreamEnd
            AddHandler _xClient.OnRoster, AddressOf OnRoster
            AddHandler _xClient.OnRosterStart, AddressOf OnRosterStart
            AddHandler _xClient.OnRosterItem, AddressOf OnRosterItem
            AddHandler _xClient.OnRosterEnd, AddressOf OnRosterEnd
            AddHandler _xClient.OnPresence, AddressOf OnPresence
            AddHandler _xClient.OnMessage, AddressOf OnMessage
            AddHandler _xClient.OnIq, AddressOf OnIq
            AddHandler _xClient.OnAuthError, AddressOf OnAuthError

            AddHandler _xClient.OnLogin, AddressOf OnLogin

            ' The command-line arguments are stored in _args before DirectConnection is evaluated.
            _args = Environment.GetCommandLineArgs()

            ' A True result skips the login screen and goes straight to ResetToDefault.
            If (DirectConnection()) Then

                ResetToDefault()

            Else

                Me.LoadForms(DisplayLoads.Login, True)

            End If

            ' Size and MinimumSize both start at the collapsed minimum, and SetWindowSize may then
            ' change the size.
            Me.Size = Me.GetMinSizeForCollapsed

            Me.MinimumSize = GetMinSizeForCollapsed()

            SetWindowSize()

            AddHandler AutoUpdateClient.DisposeEvent, AddressOf AutoUpdateDispose
            AddHandler FormResize, AddressOf OnFormResize
            AddHandler ChangeRestoreImage, AddressOf ChangeResizeImage

            NetworkSessionChanges.Init()
            AddEventHandlers()

            'Set Template Color for Xui Controls
            SetTemplateColor()

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' On resume a ping is sent through the client, with True as its flag. Suspend is matched but
    ''' does nothing.
    ''' </summary>
    Private Sub SystemEvents_PowerModeChanged(ByVal sender As Object, ByVal e As Microsoft.Win32.PowerModeChangedEventArgs)
        'https://msdn.microsoft.com/en-us/library/microsoft.win32.powermodechangedeventargs.mode(v=vs.110).aspx

        Try
            Select Case e.Mode
                Case Microsoft.Win32.PowerModes.Resume

                    PingMessage.Send(_xClient, True)
                Case Microsoft.Win32.PowerModes.Suspend

            End Select

        Catch ex As Exception
            Func.LogData("SystemEvents_PowerModeChanged", ex)
        End Try

    End Sub

    ''' <summary>
    ''' The handler is removed before it is added so that repeated calls leave exactly one
    ''' subscription; two AddHandler calls would make OnClearSyncMessageID run twice per event.
    ''' </summary>
    Private Sub OpenDBConnection()

        Try


            RemoveHandler OMRepository.OnClearSyncMessageID, AddressOf OnClearSyncMessageID
            AddHandler OMRepository.OnClearSyncMessageID, AddressOf OnClearSyncMessageID

            ' The install step runs before either repository is created on its path.
            Dim install As New OM.OMDB.Provider.InstallService
            install.Initialize()

            Dim dbpath = GetOMPath()

            OMDB = New OM.OMDB.OMRepository(dbpath)


            Dim logDbPath = GetOMLogPath()

            OMLOGDB = New OM.OMDB.OMLogRepository(logDbPath)

            ' clear log db
            OMLOGDB.ClearTable()

            'Init Class
            MachineConfigFix.Init()

            ' init
            UserSettings.InitMemorySettings()

            ' create db if not exist. In custom thread because it is heavy process

            Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                       ' Exceptions are caught inside this method. That
                                                       ' matters on a thread-pool thread, where an
                                                       ' unhandled exception would end the process.
                                                       GetDbValueForCreateDBIfNotExists()
                                                   End Sub)

        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub


    ''' <summary>
    ''' Queues a CLEARSYNCMESSAGEID task with an empty Message on the shared client instead of
    ''' sending it at once.
    ''' </summary>
    Private Sub OnClearSyncMessageID()

        Try
            ' add a task to clear sync messageID because sometimes it may send fail
            ' let client  send first time login call this one
            ToDoTask.Add(ExClient.Client, "CLEARSYNCMESSAGEID", New protocol.client.Message, False, False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    Private Sub GetDbValueForCreateDBIfNotExists()

        ' The query is called only for its side effect of opening the log database; its result is
        ' ignored.
        Try
            ' check if db exists and create it if not exists before plugins init.  Call any function for check
            OMLOGDB.IsExitGroupChat()
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' The main database is the file OM.db3 inside the folder returned by ToDbPath(FILE_PATH).
    ''' SetDBPathToPlugins gives this same path to modules.
    ''' </summary>
    Private Function GetOMPath() As String
        Return IO.Path.Combine(ToDbPath(FILE_PATH), "OM.db3")
    End Function

    ''' <summary>
    ''' The log database is OMLog.db3 under ToDbPath(LOG_PATH).
    ''' </summary>
    Private Function GetOMLogPath() As String
        Return IO.Path.Combine(ToDbPath(LOG_PATH), "OMLog.db3")
    End Function


#End Region

#Region "Plugin"
    ''' <summary>
    ''' Bind Plugin To Plugin Panel
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub BindPlugins()

        ' WinForms docks the control added last nearest its edge. So the User button, added after
        ' the plugin buttons, sits above them at the top, and Settings, added after Information,
        ' sits lowest at the bottom. The two listing classes named in the Select are not added
        ' here.
        Try

            ' Layout is suspended while buttons are added. If an exception is raised, ResumeLayout
            ' below is skipped.
            pnlTools.SuspendLayout()
            pnlTools.Controls.Clear()

            For Each pInfo As PluginInfo In _plugins
                Select Case pInfo.ListingClassName
                    Case "OM.Desk.Main"

                    Case "OM.Task.TaskList"

                    Case Else
                        Me.AddPluginToLeftPanel(pInfo)

                End Select


            Next
            Dim pluginImage As PluginImage
            pluginImage = New PluginImage(My.Resources.user_unsel, My.Resources.user_sel, Nothing, Nothing, "User")

            pluginImage.Name = "User"
            pluginImage.Title = "User"
            pluginImage.ToolTipText = "User"

            pluginImage.SetSelectedImage(Nothing)


            ' Click handlers go on the child controls, since those receive the mouse rather than
            ' the PluginImage container.
            For Each obj As Control In pluginImage.Controls
                AddHandler obj.Click, AddressOf ShowUsers
            Next

            pluginImage.Dock = DockStyle.Top
            pnlTools.Controls.Add(pluginImage)

            Me.AddInfoPlugin()

            pluginImage = New PluginImage(My.Resources.settings_unsel, My.Resources.settings_sel, Nothing, Nothing, "Settings")
            pluginImage.PluginName = "Settings"
            pluginImage.Dock = DockStyle.Bottom
            pluginImage.ToolTipText = "Settings"
            pnlTools.Controls.Add(pluginImage)

            For Each obj As Control In pluginImage.Controls
                AddHandler obj.Click, AddressOf ShowSettingsPlugin
            Next

            pnlTools.ResumeLayout()

            Return

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles each PluginInfo in three independent steps: listing class for the button, IModule
    ''' class for the running module, and server class. Tag = pInfo is how PictureBox_Click later
    ''' finds which plugin was clicked.
    ''' </summary>
    Private Sub AddPluginToLeftPanel(pInfo As PluginInfo, Optional ByVal pluginLocalName As String = "", Optional arg1 As String = "", Optional arg2 As String = "")

        Try

            If (Not String.IsNullOrEmpty(pInfo.ListingClassName)) Then
                'Get The base instance
                Dim plugin As OM.Plugin.List = TryCast(PluginServices.CreateInstance(pInfo.AssemblyPath, pInfo.ListingClassName), OM.Plugin.List)

                If Not plugin Is Nothing Then

                    Dim pluginImage As PluginImage
                    pluginImage = New PluginImage(plugin.Icon, plugin.SelectedIcon, plugin.AlertIcon, plugin.SelectedAlertIcon, plugin.PluginName)
                    pluginImage.Name = plugin.PluginName
                    pluginImage.Tag = pInfo
                    pluginImage.ToolTipText = plugin.ToolTipText

                    ' BindPlugins passes no local name, so its buttons keep plugin.PluginName and
                    ' are never brought to front below.
                    If Not String.IsNullOrEmpty(pluginLocalName) Then pluginImage.Name = pluginLocalName



                    Dim toolTipName As String
                    If String.IsNullOrEmpty(plugin.ToolTipText) Then
                        toolTipName = String.Empty
                    End If

                    For Each obj As Control In pluginImage.Controls
                        AddHandler obj.Click, AddressOf PictureBox_Click
                    Next

                    pluginImage.Dock = DockStyle.Top
                    pnlTools.Controls.Add(pluginImage)

                    ' show ouputdesk and task
                    Select pluginLocalName
                        Case "OutputDesk", "Task"
                            ' BringToFront moves the button to index 0, which changes where it
                            ' docks among the Top-docked buttons.
                            pluginImage.BringToFront()

                    End Select

                    plugin.Close()
                    plugin.Dispose()
                    plugin = Nothing
                End If
            End If

            If (Not String.IsNullOrEmpty(pInfo.IModuleClassName)) Then

                Dim plugin As OM.Plugin.IModule = Nothing

                ' Matching by full type name makes repeated calls for one plugin reuse the first
                ' module, so it is not created, registered with MessageGrabber or initialised
                ' twice.
                plugin = PLUGIN_MODULES.Where(Function(p) p.[GetType]().FullName = pInfo.IModuleClassName).FirstOrDefault()

                If (plugin Is Nothing) Then
                    plugin = TryCast(PluginServices.CreateInstance(pInfo.AssemblyPath, pInfo.IModuleClassName), IModule)

                    If Not plugin Is Nothing Then

                        ' The sender ID comes from the assembly file name; for example, a path
                        ' ending in OM.Notes.dll passes OM.Notes to GetPluginID. The module's
                        ' OnReceived method is registered under that ID.
                        Dim msgSenderID As String = PluginServices.GetPluginID(IO.Path.GetFileNameWithoutExtension(pInfo.AssemblyPath))
                        Dim del As MessageGrabber.ElementDelegate = PluginServices.GetMethod(plugin, "OnReceived")
                        MessageGrabber.Add(msgSenderID, del)

                        ' This is the host-level Init. SetDBPathToPlugins later calls the Init
                        ' overload that takes paths.
                        plugin.Init(Me, msgSenderID, arg1, arg2)

                        PLUGIN_MODULES.Add(plugin)
                    End If

                End If


                plugin = Nothing

            End If

            If (Not String.IsNullOrEmpty(pInfo.IServerClassName)) Then

                ' Only one server plugin is kept; a later PluginInfo with a server class replaces
                ' an earlier one.
                IPLUGIN_SERVER = pInfo

            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Bottom-docked, and added before Settings, so it docks just above the Settings button.
    ''' </summary>
    Private Sub AddInfoPlugin()
        Try
            'Info
            Dim inforPlugin As PluginImage
            inforPlugin = New PluginImage(My.Resources.info_unsel, My.Resources.info_sel, Nothing, Nothing, "Information")
            inforPlugin.Name = "Information"
            inforPlugin.Dock = DockStyle.Bottom
            inforPlugin.ToolTipText = "Information"
            pnlTools.Controls.Add(inforPlugin)

            For Each obj As Control In inforPlugin.Controls
                AddHandler obj.Click, AddressOf ShowInformation
            Next

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub SetLanguageToPluginsToolTip()

        Try
            ' Only controls whose exact type is PluginImage are matched. The tooltip is set on
            ' each child because the children are what the mouse hovers.
            For Each ctrl As Control In pnlTools.Controls
                If ctrl.[GetType]().Equals(GetType(PluginImage)) Then
                    For Each c As Control In ctrl.Controls
                        ToolTip1.SetToolTip(c, Modcommon.ChangeLanguageForText(CType(ctrl, PluginImage).ToolTipText))
                    Next
                End If
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Buttons are bound only while APPLICATION_FIRST_LOAD is set. Server plugins are loaded only
    ''' once the client is authenticated, before the modules are initialised.
    ''' </summary>
    Public Sub SetDBPathToPlugins()
        Try

            If APPLICATION_FIRST_LOAD Then BindPlugins()

            'Check any mail
            Actions.CheckNewMailAvailable()

            ' load server plugins after init the Client first
            If _xClient.Authenticated Then
                ServerPluginServices.LoadPluginsFromDB()
            End If


            Dim osqlServerial As String = GetOMPath()
            Dim olocationlog As String = GetOMLogPath()

            ' init plugins
            For Each plugin As OM.Plugin.IModule In PLUGIN_MODULES
                ' Each module has its own Try, so one failing Init is logged and the rest still
                ' run.
                Try

                    ' The desk module is skipped when no server plugin named Output Desk is
                    ' loaded, which can happen when the client is not authenticated.
                    If plugin.GetType().ToString() = "OM.Desk.DeskModule" Then
                        If ServerPluginServices.GetServerPlugin("Output Desk") Is Nothing Then
                            ' if server plugin is edstroyed then stop to load desk
                            Continue For
                        End If
                    End If

                    plugin.Init(FILE_PATH, osqlServerial, olocationlog, EMOJIIMGPATH, CHATLOG_SAVE, True)

                Catch ex As Exception
                    Func.LogData(ex)
                End Try
            Next

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub PluginsDelayExecute()
        Try

            ' Returns early when the list is Nothing or empty. Each module's call is isolated by
            ' its own Try, as in PluginsMoreDelayExecute.
            If PLUGIN_MODULES Is Nothing OrElse PLUGIN_MODULES.Count = 0 Then
                Return
            End If

            For Each plugin As OM.Plugin.IModule In PLUGIN_MODULES
                Try

                    plugin.DelayExecute()

                Catch ex As Exception
                    Func.LogData(ex)
                End Try
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    Private Sub PluginsMoreDelayExecute()
        Try

            If PLUGIN_MODULES Is Nothing OrElse PLUGIN_MODULES.Count = 0 Then
                Return
            End If

            For Each plugin As OM.Plugin.IModule In PLUGIN_MODULES
                Try

                    plugin.MoreDelayExecute()

                Catch ex As Exception
                    Func.LogData(ex)
                End Try
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Builds a hidden 2-pixel, 35-wide, Top-docked separator whose image tiles across its width.
    ''' </summary>
    Private Function GetPluginSepImg(Optional name As String = "") As PictureBox
        Return New PictureBox() With {.BackgroundImage = My.Resources.plugin_sep, .BackgroundImageLayout = ImageLayout.Tile, _
                        .Visible = False, .Dock = DockStyle.Top, _
                        .Width = 35, .Height = 2, .Name = name}
    End Function

    Private Sub UnbindPlugins()

        Try


            ' Setting _plugins to Nothing at the end means a second call skips the module Close
            ' loop, while MessageGrabber.RemoveAll still runs.
            If Not _plugins Is Nothing Then


                If Not PLUGIN_MODULES Is Nothing Then
                    For Each plugin As OM.Plugin.IModule In PLUGIN_MODULES
                        If Not plugin Is Nothing Then
                            plugin.Close()
                        End If
                    Next
                End If

                'Empty the list.
                _plugins.Clear()
                _plugins = Nothing
            End If

            MessageGrabber.RemoveAll()

        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' The sender must be a PictureBox whose parent is a PluginImage carrying a PluginInfo Tag. The
    ''' User, Information and Settings buttons have no such Tag and use other handlers.
    ''' </summary>
    Private Sub PictureBox_Click(ByVal sender As Object, ByVal e As EventArgs)

        Try

            HideServerPluginView()

            Dim pc As PictureBox = CType(sender, PictureBox)
            Dim pi As PluginImage = TryCast(pc.Parent, PluginImage)

            _searchPluginName = String.Empty
            Me.SetSelectedIcon(sender)
            ' Lets the newly selected icon paint before the possibly slow screen load that
            ' follows.
            Application.DoEvents()
            Dim pInfo As PluginInfo = TryCast(pc.Parent.Tag, PluginInfo)

            Me.SaveRightSidePlugin(pi.PluginName)

            If Not pInfo Is Nothing Then

                ' A collapsed right pane shows the plugin in the main list. Otherwise it opens on
                ' the right side under the clicked button's name.
                If (stcCenter.Panel2Collapsed) Then

                    ShowListScreen(pInfo)

                Else
                    ShowListRightSideScreen(pi.PluginName, pInfo)

                End If

                ' _pluginList is read after the Show call, so both names follow the plugin just
                ' shown.
                _searchPluginName = _pluginList.PluginName
                _activePluginName = _pluginList.PluginName

                If pInfo.ListingClassName.Equals("OM.Notes.frmNotes") Then

                    CloseNewNoteform()

                End If

            End If

            FlushMemory()

        Catch ex As Exception
            Func.LogData("PictureBox_Click", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Closes only the first open notification that has both Mmail and Notes set and whose exact
    ''' type is MessageNotification, then stops.
    ''' </summary>
    Private Sub CloseNewNoteform()

        Try

            Dim notification As Notification

            If Util.ChatBottomForms.Count > 0 Then

                For Each motherform As Object In Util.ChatBottomForms.Keys

                    notification = CType(Util.ChatBottomForms.Item(motherform), Notification)
                    If notification.Mmail = True AndAlso notification.Notes = True AndAlso notification.GetType().Equals(GetType(MessageNotification)) Then
                        notification.Close()
                        Exit Sub
                    End If

                Next

            End If

        Catch ex As Exception
            Func.LogData("PictureBox_Click", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Show User
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ShowUsers(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            _searchPluginName = [String].Empty

            ' Because _searchPluginName has just been emptied, this test comes down to whether
            ' _pluginList is set.
            If Not _pluginList Is Nothing OrElse Not String.IsNullOrEmpty(_searchPluginName) Then
                If txtSearch.Visible Then
                    HideSearch(True, True)
                End If

            End If

            If (Not _pluginList Is Nothing) Then

                frmUsers.HideFilterUsers()
            End If

            Me.SetSelectedIcon(sender)
            Me.LoadForms(DisplayLoads.Users)
        Catch ex As Exception
            'catch exeption
        End Try
    End Sub

    ''' <summary>
    ''' Walks the tool panel from the last index down to 0. It returns the first PluginImage name
    ''' that is not User, Information or Settings; if there is none, it returns the last PluginImage
    ''' name seen, or an empty string. Example: after BindPlugins adds plugins A and B, then User,
    ''' Information and Settings, the walk skips Settings, Information and User and returns B. On an
    ''' exception the function returns Nothing.
    ''' </summary>
    Private Function GetFirstPluginName() As String

        Try

            Dim values As [String]() = New [String](2) {"User", "Information", "Settings"}
            Dim pluginName As String = String.Empty

            For index As Short = CShort((pnlTools.Controls.Count - 1)) To 0 Step -1

                Dim ctrl As Control = pnlTools.Controls(index)

                If ctrl.[GetType]().Equals(GetType(PluginImage)) Then
                    pluginName = (CType(ctrl, PluginImage)).PluginName

                    If (Not values.Contains(pluginName)) Then
                        Exit For
                    End If

                End If

            Next


            Return pluginName

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

#End Region


End Class
