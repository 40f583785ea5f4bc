' Connects server-side plugins to the main form's tool panel (pnlTools) and handles the main
' form's layout, settings, timer and event wiring. Plugin icons are PluginImage controls found by
' Name among pnlTools' direct children, and the notify, toggle and remove helpers all look them up
' through GetControlFromPluginTools or Controls.Find. Events raised by EventHandlers and
' ServerPluginServices are marshalled to the UI thread with BeginInvoke before any control is
' touched. The docking methods move pnlTools between stcMain.Panel1 and stcCenter.Panel2 and then
' recompute MinimumSize from the collapsed state of both split containers, so those two steps must
' stay in that order.
Imports OM
Imports OM.Common
Imports OM.Common.User
Imports OM.Plugin
Imports OM.Common.Canvas
Imports OM.Plugin.User
Imports TortaTro.Forms
Imports OM.Packet.protocol
Imports OM.Client
Imports OM.OMDB
Imports OM.File
Imports OM.AudioCodec
Imports OM.ChatCommands
Imports OM.DragDrop.Form
Imports OM.Plugin.PluginInfo
Imports System.Reflection
Imports Newtonsoft.Json
Imports OM.Common.Template
Imports OM.User

Partial Public Class frmMain
    Inherits frmResize
    Implements OM.Plugin.IPluginHost

#Region "Server Plugin Variables"
#End Region

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '''''''''''''''''''''''''''' SERVER PLUGIN HELPERS '''''''''''''''''''''''''''''''''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    Public Function IncreaseWallPostNotifyCount(ByVal count As Short) As Short Implements OM.Plugin.IPluginHost.IncreaseWallPostNotifyCount
        ' Adds to the Wall icon's bottom badge and returns the count that PluginImage reports. If
        ' no exact PluginImage named "OutputWall" exists, the count passed in is returned
        ' unchanged. The icon is touched directly rather than through BeginInvoke, so this must
        ' run on the UI thread.
        Try
            Dim currentCount As Short = count
            Dim wallPluginIcon As Control = GetControlFromPluginTools("OutputWall")
            ' GetType.Equals matches the exact type only, so a subclass of PluginImage is not
            ' updated.
            If wallPluginIcon IsNot Nothing AndAlso wallPluginIcon.GetType.Equals(GetType(PluginImage)) Then
                currentCount = DirectCast(wallPluginIcon, PluginImage).IncreaseBottomCount(currentCount)
            End If
            Me.ShowToolsBox(True)   ' Show panel icons.
            Return currentCount
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Thin wrapper that sends the Wall's bottom count through the generic bottom-notify path.
    ''' </summary>
    Public Sub AddWallPostNotify(ByVal count As Short)
        Try
            AddSeverPluginBottomNotify("OutputWall", count)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub AddSeverPluginBottomNotify(ByVal pluginName As String, ByVal count As Short) _
        Implements OM.Plugin.IPluginHost.AddSeverPluginBottomNotify
        ' The update runs later on the UI thread through BeginInvoke, so callers on any thread may
        ' use it and it returns before the badge changes.
        Dim invoker As New MethodInvoker(Sub()
                                             Try
                                                 Dim pluginIcon As PluginImage = Nothing
                                                 ' get pluginname icon
                                                 pluginIcon = GetControlFromPluginTools(pluginName)
                                                 If pluginIcon IsNot Nothing Then
                                                     If pluginIcon.GetType().Equals(GetType(PluginImage)) Then
                                                         ' Zero hides the badge, and any other value
                                                         ' (negative included) is passed to SetBottomCount.
                                                         ' This does not call ShowBottomNotification the way
                                                         ' OnWallNotificationCount does.
                                                         If count = 0 Then
                                                             pluginIcon.HideBottomNotification()
                                                         Else
                                                             pluginIcon.SetBottomCount(count)
                                                         End If
                                                     End If
                                                 End If
                                             Catch ex As Exception
                                             End Try
                                         End Sub)
        Try
            Me.BeginInvoke(invoker)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same as IncreaseWallPostNotifyCount, but for the top badge of any named plugin icon. It also
    ''' runs synchronously, so it needs the UI thread, and it returns the input count when the icon
    ''' is missing.
    ''' </summary>
    Public Function IncreaseServerPluginTopNotifyCount(ByVal pluginName As String, ByVal count As Short) As Short Implements OM.Plugin.IPluginHost.IncreaseServerPluginTopNotifyCount
        Try
            Dim currentCount As Short = count
            Dim pluginIcon As Control = GetControlFromPluginTools(pluginName)
            If pluginIcon IsNot Nothing AndAlso pluginIcon.GetType.Equals(GetType(PluginImage)) Then
                currentCount = DirectCast(pluginIcon, PluginImage).IncreaseTopCount(currentCount)
            End If
            Me.ShowToolsBox(True)   ' Show panel icons.
            Return currentCount
        Catch ex As Exception
        End Try
    End Function

    Public Sub AddServerPluginTopNotify(ByVal pluginName As String, ByVal count As Short) Implements OM.Plugin.IPluginHost.AddServerPluginTopNotify
        ' Marshalled to the UI thread like the bottom notify. Here only a positive count shows the
        ' badge; zero or negative hides it.
        Dim invoker As New MethodInvoker(Sub()
                                             Try
                                                 Dim pluginIcon As PluginImage = Nothing
                                                 ' get pluginname icon
                                                 pluginIcon = GetControlFromPluginTools(pluginName)
                                                 If pluginIcon IsNot Nothing AndAlso pluginIcon.GetType.Equals(GetType(PluginImage)) Then
                                                     If count > 0 Then
                                                         ' The badge is made visible before the count is set,
                                                         ' so it appears already holding the new number.
                                                         pluginIcon.ShowTopNotification()
                                                         pluginIcon.SetTopCount(count)
                                                     Else
                                                         pluginIcon.HideTopNotification()
                                                     End If
                                                 End If
                                             Catch ex As Exception
                                             End Try
                                         End Sub)
        Try
            Me.BeginInvoke(invoker)
        Catch ex As Exception
        End Try
    End Sub

    ' Enhancement OMCHAT-15068
    Public Sub AddServerPluginIcon(pluginName As String, plugin As ServerPluginDetails)
        ' Layout is suspended for the whole method, and the Finally block resumes it even on the
        ' early Returns that leave the Desk and Task branches.
        pnlTools.SuspendLayout()
        Try
            Dim newplugin As PluginImage = Nothing

            ' Dispatch on LocalName. "OutputWall" builds its own PluginImage; "OutputDesk" and
            ' "Task" are added through AddPluginToLeftPanel. Any other name jumps to
            ' PassToClickHandler with newplugin still Nothing, so it returns without adding
            ' anything.
            Select Case plugin.LocalName
                Case "OutputWall"
                    Dim NewWall As New PluginImage(My.Resources.wall_unsel2, My.Resources.wall_sel2, Nothing, Nothing, "OutputWall")
                    newplugin = NewWall
                    GoTo PassToClickHandler
                Case "OutputDesk"
                    GoTo DeskIcon
                Case "Task"
                    GoTo TaskIcon
                Case Else
                    GoTo PassToClickHandler
            End Select

DeskIcon:

            ' The Desk icon is added only if a loaded plugin has ListingClassName "OM.Desk.Main";
            ' without it, neither the panel nor EnablePlugin is touched.
            Dim OutputDeskPluginInfo As PluginInfo = _plugins.Where(Function(p) p.ListingClassName = "OM.Desk.Main").FirstOrDefault

            If OutputDeskPluginInfo IsNot Nothing Then
                ' The extra-details string starts as IsAppearOffline passed through CBoolean then
                ' CBit. When MoreDetails is set it gets "||" and MoreDetails appended, e.g.
                ' MoreDetails "abc" gives the CBit value followed by "||abc". The same string goes
                ' to both the panel and EnablePlugin.
                Dim extraDetails As String = OM.Common.Func.CBit(OM.Common.Func.CBoolean(plugin.IsAppearOffline))
                Dim newExtraDetails = extraDetails

                If Not String.IsNullOrEmpty(plugin.MoreDetails) Then
                    newExtraDetails = String.Format("{0}||{1}", extraDetails, plugin.MoreDetails)
                End If

                AddPluginToLeftPanel(OutputDeskPluginInfo, "OutputDesk", plugin.URL, newExtraDetails)

                ServerPluginServices.EnablePlugin(_plugins, pluginName, plugin.URL, newExtraDetails)
            End If

            Return
TaskIcon:

            Dim TaskPluginInfo As PluginInfo = _plugins.Where(Function(p) p.ListingClassName = "OM.Task.TaskList").FirstOrDefault

            If TaskPluginInfo IsNot Nothing Then
                ' The Task icon gets an empty extra-details string in the panel, while
                ' EnablePlugin receives plugin.MoreDetails unchanged.
                AddPluginToLeftPanel(TaskPluginInfo, "Task", plugin.URL, "")

                ServerPluginServices.EnablePlugin(_plugins, pluginName, plugin.URL, plugin.MoreDetails)
            End If

            Return
PassToClickHandler:

            If newplugin Is Nothing Then
                Return
            End If

            ' Handlers go on each child control of the icon, not on the PluginImage itself, so
            ' clicks land on whichever inner control is hit.
            For Each ctrl As Control In newplugin.Controls
                AddHandler ctrl.Click, AddressOf ShowServerPlugin
                AddHandler ctrl.MouseDown, AddressOf RefreshPlugin
            Next

            ' The Name is set to LocalName because every later lookup, badge update and removal
            ' finds the icon by this Name.
            newplugin.Name = plugin.LocalName
            newplugin.Dock = DockStyle.Top
            newplugin.Visible = True
            pnlTools.Controls.Add(newplugin)
            ' BringToFront changes the z-order, which decides where this top-docked icon sits
            ' among the other top-docked controls.
            newplugin.BringToFront()
        Catch ex As Exception
            Func.LogData(ex)
        Finally
            pnlTools.ResumeLayout()
        End Try

    End Sub

    Private Sub RemoveServerPlugins()
        Try
            ' The same three fixed names used by AddServerPluginIcon. Each one is dropped from
            ' ServerPluginServices and has its icon and separator removed from the panel.
            Dim x As String() = {"OutputWall", "OutputDesk", "Task"}
            For Each plugin As String In x
                ServerPluginServices.RemoveServerPlugin(plugin)
                RemoveServerPluginControls(plugin)
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub RemoveServerPluginControls(ByVal pluginName As String)
        Try
            ' Removes both the icon and its separator control, named by appending "Sep", e.g.
            ' "OutputWall" and "OutputWallSep". A missing control is skipped silently.
            RemoveControlInPluginTools(pluginName)
            RemoveControlInPluginTools(String.Format("{0}Sep", pluginName))
        Catch ex As Exception
        End Try
    End Sub

    Public Sub ToggleServerPluginIcon(ByVal pluginName As String)
        Try
            ' Looks up the current server details for the name; a Nothing result makes the
            ' overload below disable the plugin.
            Dim plugin As ServerPluginDetails = ServerPluginServices.GetServerPluginByLocalPluginName(pluginName)
            ToggleServerPluginIcon(pluginName, plugin)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub ToggleServerPluginIcon(ByVal pluginName As String, ByVal serverPlugin As ServerPluginDetails)
        Try
            ' Old controls are removed first, so re-adding cannot leave two icons with the same
            ' Name in pnlTools.
            RemoveServerPluginControls(pluginName)
            If serverPlugin IsNot Nothing Then
                AddServerPluginIcon(pluginName, serverPlugin)
            Else
                ServerPluginServices.DisablePlugin(_plugins, pluginName)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub RemoveControlInPluginTools(ByVal name As String)
        Try
            ' Find is called with searchAllChildren False, so only direct children of pnlTools are
            ' matched and only the first match is removed.
            Dim foundCtrl As Control = pnlTools.Controls.Find(name, False).FirstOrDefault
            If foundCtrl IsNot Nothing Then
                pnlTools.Controls.Remove(foundCtrl)
            End If

        Catch ex As Exception
        End Try
    End Sub

    Private Sub BringToFrontControlInPluginTools(ByVal name As String)
        Try
            Dim foundCtrl As Control = pnlTools.Controls.Find(name, False).FirstOrDefault
            If foundCtrl IsNot Nothing Then
                foundCtrl.BringToFront()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Function GetControlFromPluginTools(ByVal name As String) As Control
        Dim ctrl As Control = Nothing
        Try
            ' Returns Nothing when no direct child of pnlTools has this Name; callers must check
            ' for it.
            ctrl = pnlTools.Controls.Find(name, False).FirstOrDefault
        Catch ex As Exception
        End Try
        Return ctrl
    End Function

    Private Sub HideServerPluginView()
        Me.SuspendLayout()
        Try
            ' Only the active plugin name is cleared. The surrounding Suspend and ResumeLayout
            ' wrap no control changes here.
            If Not String.IsNullOrEmpty(_activePluginName) Then
                _activePluginName = String.Empty
            End If
        Catch ex As Exception
        End Try
        Me.ResumeLayout()
    End Sub

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''''''''''''''''''''''''''''''''' END SERV PLUGIN HELPERS '''''''''''''''''''''''''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    Private Sub AddEventHandlers()
        Try
            ' AddHandler adds a subscription on every call, so calling this method again would
            ' make each event run its handler twice.
            AddHandler EventHandlers.SearchBoxFocus, AddressOf SearchBoxFocus
            AddHandler EventHandlers.SetWallNotificationCount, AddressOf OnWallNotificationCount
            AddHandler EventHandlers.FinishedDownloadFile, AddressOf OnFinishedDownloadFile
            AddHandler ServerPluginServices.OnServerPluginTopNotify, AddressOf AddServerPluginTopNotify
            AddHandler ServerPluginServices.OnServerPluginMessageNotification, AddressOf OnServerPluginMessageNotification

            AddHandler OM.Common.Template.OnThemeChange, AddressOf SetThemeColor
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub SearchBoxFocus(ByVal isAlt As Boolean, ByVal isControl As Boolean, ByVal isShift As Boolean, ByVal keyCode As Keys)
        Try
            ' Only Ctrl+Shift+S is handled; Alt is ignored and other keys fall through the Select
            ' with no action.
            If isControl Then
                If isShift Then
                    Select Case keyCode
                        Case Keys.S
                            ' When the user list is not already showing, the User icon is selected
                            ' and the forms reloaded before the search opens. ShowSearch runs with
                            ' an empty query in both cases.
                            If Not IsUserForm() Then
                                Dim userPlugin As Control = GetControlFromPluginTools("User")
                                If userPlugin IsNot Nothing Then
                                    SetSelectedIcon(userPlugin)
                                End If
                                LoadForms(3, True, False)
                            End If
                            ShowSearch("")
                    End Select
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub OnWallNotificationCount(ByVal wallArg As WallNotificationCountArgs)
        ' Runs on the UI thread through BeginInvoke and does nothing unless an exact PluginImage
        ' named "OutputWall" exists.
        Dim invoker As New MethodInvoker(Sub()
                                             Dim wallControl As Control = GetControlFromPluginTools("OutputWall")
                                             If wallControl IsNot Nothing AndAlso wallControl.GetType().Equals(GetType(PluginImage)) Then
                                                 ' Parent-type counts drive the Wall icon's bottom
                                                 ' badge, where a positive count shows and sets it
                                                 ' and zero or less hides it. Object-type counts are
                                                 ' passed on to the Desk as a
                                                 ' DeskNotificationCountArgs built from the post ID,
                                                 ' count, action code and notification type.
                                                 If wallArg.Type = WallNotificationCountType.Parent Then
                                                     Dim wallImage As PluginImage = DirectCast(wallControl, PluginImage)
                                                     If wallArg.Count > 0 Then
                                                         wallImage.ShowBottomNotification()
                                                         wallImage.SetBottomCount(wallArg.Count)
                                                     Else
                                                         wallImage.HideBottomNotification()
                                                     End If
                                                 ElseIf wallArg.Type = WallNotificationCountType.Object Then
                                                     Func.RaiseEvent_SetDeskWallNotificationCount(New DeskNotificationCountArgs(New DeskNotificationCount(wallArg.PostID, Nothing, "", wallArg.Count, wallArg.Actioncode, wallArg.NotificationType, False)))
                                                 End If
                                             End If
                                         End Sub)
        Try
            Me.BeginInvoke(invoker)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub OnFinishedDownloadFile(ByVal m As OM.Packet.protocol.client.Message)
        Try
            ' A finished download is fed back through OnMessage with no sender, so it takes the
            ' same path as a received message.
            OnMessage(Nothing, m)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub lblUsername_TextChanged(sender As Object, e As EventArgs) Handles lblUsername.TextChanged
        ' must be placed in the TextChanged event!!!
        ' if it being called inside LoadUsername then adjustment size will not work
        AdjustUsernameSize()
    End Sub

    Private Sub OnServerPluginMessageNotification(ByVal message As String, ByVal key As String, ByVal pluginName As String)
        ' The handling runs on the UI thread. Custom-group messages are checked first; otherwise
        ' the message must be longer than 4 characters and start with "CGP|", so a bare "CGP|" is
        ' ignored.
        Dim invoker As New MethodInvoker(Sub()
                                             If ServerPluginServices.IsNotownCustomGroup(message) Then
                                                 Dim groupID As Integer = ServerPluginServices.GetdifferenceGroupID(message)
                                                 Dim actionCode As Integer = ServerPluginServices.getActionCode(message)

                                             ElseIf message.Length > 4 AndAlso message.Substring(0, 4) = "CGP|" Then
                                                 ' Fields are split on "|". For example "CGP|42|1"
                                                 ' gives PostID 42, and the third field, 1, is
                                                 ' compared with the Added and Deleted values of
                                                 ' BOTTOM_NOTIFY_TYPE.
                                                 Dim cgpArr = message.Split("|")
                                                 Dim PostID As Long = cgpArr(1)
                                                 Select Case CInt(cgpArr(2))
                                                     Case CInt(ServerPluginServices.BOTTOM_NOTIFY_TYPE.Added)
                                                     Case CInt(ServerPluginServices.BOTTOM_NOTIFY_TYPE.Deleted)
                                                 End Select
                                             End If
                                         End Sub)
        Try
            Me.BeginInvoke(invoker)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub frmMain_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        Try
            Dim rec As New Rectangle
            rec = rec ' to remove warning
            ' The fill is inset by one pixel on each side, leaving a one-pixel border of the
            ' form's own background. An 800x600 form fills a 798x598 rectangle at (1,1).
            rec = New Rectangle(1, 1, Me.Width - 2, Me.Height - 2)
            Using brush = New SolidBrush(Common.Template.LEFT_HEADER_COLOR)
                e.Graphics.FillRectangle(brush, rec)
            End Using

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub lblUsername_Click(sender As Object, e As EventArgs) Handles lblUsername.Click
        Try
            ' Opens the signed-in user's properties only when that user is present in
            ' UserCollection.
            Dim currentUser As LUser = UserCollection.GetUser(ExClient.Client().UserId)
            If currentUser IsNot Nothing Then Actions.OpenUserProperties(currentUser)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ChecktextboxRTL(ByVal txtbox As TextBox, Optional ByVal isFullRTL As Boolean = False)
        Try
            ' Modcommon.CheckRTL picks the direction from the text, and the textbox is changed
            ' only when that direction differs from its current one.
            Dim rtl As RightToLeft = Modcommon.CheckRTL(txtbox.Text, isFullRTL)
            If Not txtbox.RightToLeft = rtl Then
                ' Changing RightToLeft can leave text selected. The selection length is saved
                ' first so that a selection which did not exist before the switch is cleared
                ' afterwards.
                Dim l As Short = txtbox.SelectionLength
                txtbox.RightToLeft = rtl
                If l = 0 AndAlso txtbox.SelectionLength > 0 Then
                    txtbox.SelectionLength = 0
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub txtPersonalmsg_TextChanged(sender As Object, e As EventArgs) Handles txtPersonalmsg.TextChanged
        Try
            ' Direction is re-checked only when the box is empty or holds one character, so the
            ' first character typed sets the direction and later typing does not change it.
            If txtPersonalmsg.Text.Equals("") OrElse txtPersonalmsg.Text.Length = 1 Then
                ChecktextboxRTL(txtPersonalmsg, False)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

#Region "Full Status Timer"
    Public Sub FullStatusStartTimer()
        Try    ' initialize timer.
            ' A new timer is created only when there is none or the current one is stopped, so
            ' repeated calls while it runs do not restart the countdown.
            If _fullStatusTimer Is Nothing OrElse Not _fullStatusTimer.Enabled Then
                _fullStatusTimer = New Timer
                _fullStatusTimer.Enabled = True
                _fullStatusTimer.Interval = 300000  ' five minutes.
                AddHandler _fullStatusTimer.Tick, AddressOf FullStatusTimerElapsed
            End If
        Catch ex As Exception
            Func.LogData("FullStatusStartTimer", ex)
        End Try
    End Sub

    Public Sub EndFullStatusTimer()
        Try
            ' Stops the timer and drops the reference, so the next FullStatusStartTimer builds a
            ' fresh one.
            If _fullStatusTimer IsNot Nothing Then
                _fullStatusTimer.Enabled = False
                _fullStatusTimer = Nothing
            End If
        Catch ex As Exception
            Func.LogData("EndFullStatusTimer", ex)
        End Try
    End Sub

    Private Sub FullStatusTimerElapsed()
        Try
            ' The timer is one-shot: it is ended first, then a client that is still
            ' unauthenticated five minutes after the start is closed. An authenticated client is
            ' left open.
            EndFullStatusTimer()
            If _xClient IsNot Nothing AndAlso Not _xClient.Authenticated Then
                _xClient.Close()
            End If
        Catch ex As Exception
            Func.LogData("FullStatusTimerElapsed", ex)
        End Try
    End Sub
#End Region

    Public Sub ShowSettingsForm(Optional flagType As String = "", Optional openPresetMessage As Boolean = False)
        Try
            ' Only one settings form exists at a time. A second call while it is open just
            ' restores and raises it, and the flag and preset arguments are ignored.
            If _settingsFrm Is Nothing Then
                _settingsFrm = New frmSettings
            Else
                If _settingsFrm.WindowState = FormWindowState.Minimized Then _settingsFrm.WindowState = FormWindowState.Normal
                _settingsFrm.BringToFront()
                Exit Sub
            End If
            If Not String.IsNullOrEmpty(flagType) Then
                Select Case flagType
                    Case "Display"
                        ' "Display" is the only flag handled; it points the form's flag at its
                        ' display label before it is shown.
                        _settingsFrm.flag = _settingsFrm.lblDisplay
                End Select
            End If
            If openPresetMessage Then
                _settingsFrm.ShowPresetMessagePanel()
                SHOWPRESET = True
            End If
            ' ShowDialog blocks until the form closes. The form is then disposed and the field
            ' reset, so GetSettingsScreen returns Nothing whenever the form is not open.
            _settingsFrm.ShowDialog()

            _settingsFrm.Dispose()
            _settingsFrm = Nothing
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Function GetAddChatroomScreen() As CustomGroupMaster Implements OM.Plugin.IPluginHost.GetAddChatroomScreen
        ' Hands plugins the custom-group form held by frmUsers.
        Return frmUsers.FrmCusgroup
    End Function
    Public Function GetSettingsScreen() As frmSettings Implements OM.Plugin.IPluginHost.GetSettingsScreen
        Return _settingsFrm
    End Function

    Private Function GetMinSizeForCollapsed() As Size
        ' left side only.
        If stcCenter.Panel2Collapsed Then
            Return New Size(350, 500)

        ElseIf Modcommon.IS_EXPAND_RIGHT_SIDE_PLUGIN Then
            Return New Size(700, 500)
        Else
            Return New Size(400, 500)
        End If
    End Function

    Private Function GetMinSizeForExpand() As Size
        ' All four combinations of the two Panel2Collapsed flags are covered, so a size is always
        ' returned. Widths are 350 (both collapsed), 750 (only stcMain.Panel2 open), 800 or 1100
        ' (both open) and 400 or 700 (only stcCenter.Panel2 open). The larger value applies when
        ' the right-side plugin is expanded.
        If stcCenter.Panel2Collapsed AndAlso stcMain.Panel2Collapsed Then
            Return New Size(350, 500)

        ElseIf stcCenter.Panel2Collapsed AndAlso Not stcMain.Panel2Collapsed Then
            Return New Size(750, 500)

        ElseIf Not stcCenter.Panel2Collapsed AndAlso Not stcMain.Panel2Collapsed Then
            If Modcommon.IS_EXPAND_RIGHT_SIDE_PLUGIN Then
                Return New Size(1100, 500)
            Else
                Return New Size(800, 500)
            End If

        ElseIf Not stcCenter.Panel2Collapsed AndAlso stcMain.Panel2Collapsed Then
            If Modcommon.IS_EXPAND_RIGHT_SIDE_PLUGIN Then
                Return New Size(700, 500)
            Else
                Return New Size(400, 500)
            End If
        End If
    End Function

    Private Sub mnuMyProfile_Click(sender As Object, e As EventArgs) Handles mnuMyProfile.Click
        Try
            Dim currentUser As LUser = UserCollection.GetUser(ExClient.Client().UserId)
            If currentUser Is Nothing Then Exit Sub
            Actions.OpenUserProperties(currentUser)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub DockToRight()
        Try
            ' The setting defaults to True. When it is off, the tools panel moves back left, but
            ' only if it currently sits in stcCenter, and the user list is shown (as MoveRightSide does).
            If Not Func.CBoolean(Modcommon.OMDB.GetSettingsValue("IsDockRight", "True", True)) Then
                ' pnlTools' parent is a SplitterPanel, whose parent is the split container, so
                ' comparing that name with stcCenter tells whether the panel is docked on the
                ' right.
                If pnlTools.Parent.Parent.Name = stcCenter.Name Then
                    MoveToolsPanelToLeftSide()
                End If
                ShowPlugin("User", False)
                Exit Sub
            End If

            ' The tools panel is made visible before the move so the right-side layout is built
            ' with it showing.
            If Not pnlTools.Visible Then ShowToolsBox(True)

            MoveRightSide()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub MoveRightSide()
        Try
            ' The saved plugin name, which defaults to empty, is later passed to ShowUsersList to
            ' choose what the right side shows.
            Dim plugName As String = Modcommon.OMDB.GetSettingsValue("RightSidePluginName", "", False)

            IS_EXPAND_RIGHT_SIDE_PLUGIN = GetExpandRightSidePlugin()

            If IS_EXPAND_RIGHT_SIDE_PLUGIN Then
                ExpandRightSidePlugin()
            Else
                CollapseRightSidePlugin()
            End If

            ' The expand and collapse labels live in pnlTools only while it is on the right;
            ' MoveToolsPanelToLeftSide removes them again.
            pnlTools.Controls.Add(lblExpandRightPlugins)
            pnlTools.Controls.Add(lblCollapseRightPlugins)

            ' The User icon is hidden while docked right and shown again by
            ' MoveToolsPanelToLeftSide. Only the first control named "User" is changed.
            For Each ctl As Control In pnlTools.Controls
                If ctl.Name = "User" Then
                    ctl.Visible = False
                    Exit For
                End If
            Next

            pnlSearchContainer.Controls.Remove(lblArrow)
            ' pnlTools is re-parented from stcMain into stcCenter.Panel2 and docked to the right
            ' edge.
            stcMain.Panel2.Controls.Remove(pnlTools)
            stcCenter.Panel2.Controls.Add(pnlTools)

            pnlTools.Dock = DockStyle.Right
            stcMain.Panel1.Dock = DockStyle.None
            If stcMain.Panel2Collapsed Then
                stcCenter.Panel1.Dock = DockStyle.Fill
            Else
                stcCenter.Panel1.Dock = DockStyle.None
            End If

            ' Panel2 must be open before MinimumSize is recomputed, since GetMinSizeForExpand
            ' reads the collapsed flags.
            stcCenter.Panel2Collapsed = False
            MinimumSize = GetMinSizeForExpand()

            ' When stcMain.Panel2 is collapsed, Panel1 is filled while MinimumSize changes and
            ' then set back to no docking afterwards.
            If stcMain.Panel2Collapsed Then
                stcCenter.Panel1.Dock = DockStyle.None
            End If
            SetCenterPanel1MinSize()

            CURRENTRIGHT_FORM = Nothing

            ShowUsersList(plugName)
            AdjustUsernameSize()

            ' The user grid's first column is removed for the right-side layout, and the icon
            ' selection is cleared unless the right-side plugin is expanded.
            frmUsers.RemoveColumninGrid(0)
            SetWindowSize()
            If Not IS_EXPAND_RIGHT_SIDE_PLUGIN Then SetDeselectedIcon()

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Function CheckCenterPanel2Collapsed(ByVal w As Integer) As Integer
        Try
            ' Subtracts the open right panel's width, e.g. w 1000 with Panel2 300 wide gives 700.
            ' If the width read throws, the function ends without a Return and yields 0.
            If Not stcCenter.Panel2Collapsed Then
                Return w - stcCenter.Panel2.Width
            Else
                Return w
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Private Sub MoveToolsPanelToLeftSide()
        Try
            'THis region move pnltool to pnlLeft area
            pnlTools.Controls.Remove(lblExpandRightPlugins)
            pnlTools.Controls.Remove(lblCollapseRightPlugins)

            For Each ctl As Control In pnlTools.Controls
                If ctl.Name = "User" Then
                    ctl.Visible = True
                    Exit For
                End If
            Next

            stcMain.Panel1.SuspendLayout()
            stcCenter.Panel2.Controls.Remove(pnlTools)
            ' The search and company panels are removed and re-added after pnlTools. Their order
            ' in the collection sets docking order, so this keeps the same left-side order on
            ' every move.
            stcMain.Panel1.Controls.Remove(pnlSearchContainer)
            stcMain.Panel1.Controls.Remove(pnlcmptop)
            pnlSearchContainer.Controls.Add(lblArrow)
            pnlTools.Dock = DockStyle.Left
            stcMain.Panel1.Controls.Add(pnlTools)
            stcMain.Panel1.Controls.Add(pnlSearchContainer)
            stcMain.Panel1.Controls.Add(pnlcmptop)
            stcMain.Panel1.ResumeLayout()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub MoveLeftSide()
        Try
            MoveToolsPanelToLeftSide()

            ' Collapsing Panel2 comes before the MinimumSize call because GetMinSizeForCollapsed
            ' reads that flag.
            stcCenter.Panel2Collapsed = True
            MinimumSize = GetMinSizeForCollapsed()

            stcCenter.Panel1.Dock = DockStyle.None
            ' The window only shrinks, never grows. With stcCenter.Panel2 collapsed the minimum is
            ' 350, so a 900-wide window becomes 350 wide, and Panel1 is filled only when
            ' stcMain.Panel2 is open.
            If Me.Width > MinimumSize.Width Then
                Me.Width = MinimumSize.Width
                If Not stcMain.Panel2Collapsed Then
                    stcCenter.Panel1.Dock = DockStyle.Fill
                End If
            End If

            ' Right-side containers are emptied and the open right form closed before the User
            ' list is shown and focused again.
            pnlRightcenter.Controls.Clear()
            pnlRightfrm.Controls.Clear()
            CloseRightPlugin()

            _searchPluginName = String.Empty
            ShowPlugin("User", False)

            frmUsers.FocusUserGrid("")
            SetMinSize()
            SetWindowSize()

            ' With stcMain.Panel2 collapsed, Panel1 is filled at the end so the left content takes
            ' the whole remaining width.
            If stcMain.Panel2Collapsed Then
                stcCenter.Panel1.Dock = DockStyle.Fill
            End If

            AdjustCompanyNameSize(False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub CloseRightPlugin()
        Try
            ' Does nothing when no right form is open. Otherwise the form is closed, disposed and
            ' the field cleared, so later calls see Nothing.
            If CURRENTRIGHT_FORM Is Nothing Then Exit Sub
            CURRENTRIGHT_FORM.Close()
            CURRENTRIGHT_FORM.Dispose()
            CURRENTRIGHT_FORM = Nothing
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


End Class
