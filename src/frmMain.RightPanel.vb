' Drives the main window's right-hand plugin area and its theme: it answers the plugin host's
' query about which plugin sits on the right, switches docking from a context menu, tracks the
' centre splitter, expands or collapses the right panel, and paints theme colours and images.
' Shared state includes CURRENTRIGHT_FORM, _pluginList, _prevCenterSplitterDistance,
' _iscenterSplitterMoving, IS_EXPAND_RIGHT_SIDE_PLUGIN and IS_DARK_THEME. The splitter handlers
' depend on order: SplitterMoving sets a flag that SplitterMoved reads and then clears. Expand and
' collapse save the choice to OMDB settings before changing the layout. A short one-shot timer
' defers AfterActivate after a file drag.
Imports OM.Common
Imports OM.Common.Template
Imports OM.Packet.protocol
Imports OM.Packet.protocol.server
Imports OM.OMDB
Imports OM.Plugin
Imports OM.User
Imports OM.FileControl
Imports OM.ClientPort
Imports OM.Packet.protocol.client
Imports Newtonsoft.Json

Partial Public Class frmMain
    Inherits frmResize
    Implements IPluginHost

    ''' <summary>
    ''' Returns True only when a form is on the right and the current plugin's name matches st once
    ''' both are lowercased. For example, "Notes" against "notes" gives True. Any exception, such as
    ''' st being Nothing, is logged and the function returns False.
    ''' </summary>
    Public Function GetPluginRightSide(st As String) As Boolean Implements IPluginHost.GetPluginRightSide
        Try
            If (CURRENTRIGHT_FORM IsNot Nothing AndAlso _pluginList IsNot Nothing AndAlso _pluginList.PluginName.ToLower.Equals(st.ToLower)) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' A right-click opens the dock menu at the pointer. Its text offers the opposite of the
    ''' current state: "Dock Left" while a right-hand form exists, otherwise "Dock Right".
    ''' </summary>
    Private Sub pnlTools_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles pnlTools.MouseDown
        Try
            If e.Button = Windows.Forms.MouseButtons.Right Then
                If (CURRENTRIGHT_FORM IsNot Nothing) Then
                    mnuDockRight.Text = ChangeLanguageForText("Dock Left")
                Else
                    mnuDockRight.Text = ChangeLanguageForText("Dock Right")
                End If
                mnuPluginsDock.Show(pnlTools, New Point(e.X, e.Y))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Chooses the direction from the menu's current text. That text must be the same translated
    ''' string pnlTools_MouseDown put there, or the check falls to the left branch. The choice is
    ''' saved before the panel moves.
    ''' </summary>
    Private Sub mnuDockRight_Click(sender As Object, e As System.EventArgs) Handles mnuDockRight.Click
        Try
            If mnuDockRight.Text.Contains(ChangeLanguageForText("Dock Right")) Then
                SaveIsDockRight(True)
                MoveRightSide()
            Else
                SaveIsDockRight(False)
                MoveLeftSide()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Acts only while the form is visible and a user drag is in progress, so setting
    ''' SplitterDistance from code does not trigger this. If the splitter moved left of its last
    ''' position, for example from 600 to 550, stcMain fixes Panel1 and its splitter distance is
    ''' recomputed. The new position is always recorded and saved.
    ''' </summary>
    Private Sub stcCenter_SplitterMoved(sender As Object, e As System.Windows.Forms.SplitterEventArgs) Handles stcCenter.SplitterMoved
        Try
            If Visible AndAlso _iscenterSplitterMoving Then
                If _prevCenterSplitterDistance > e.SplitX Then
                    If Not stcMain.FixedPanel = FixedPanel.Panel1 Then
                        stcMain.FixedPanel = FixedPanel.Panel1
                    End If
                    SetMainSplitterDistance()

                End If
                _prevCenterSplitterDistance = stcCenter.SplitterDistance
                SaveCenterSplitterDistance()
                AdjustCompanyNameSize(False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        ' Cleared outside the Try so that a failure above still leaves later programmatic moves
        ' unflagged.
        _iscenterSplitterMoving = False
    End Sub
    ''' <summary>
    ''' Marks a drag by the user. stcCenter_SplitterMoved reads this flag and resets it.
    ''' </summary>
    Private Sub stcCenter_SplitterMoving(sender As Object, e As System.Windows.Forms.SplitterCancelEventArgs) Handles stcCenter.SplitterMoving
        Try
            _iscenterSplitterMoving = True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns early while a timer is already running, so repeated calls inside the interval create
    ''' only one timer. Its tick, about 50 ms later, runs DragFileTimerElapsed.
    ''' </summary>
    Public Sub StartDragFileTimer()
        Try
            If _dragFileTimer IsNot Nothing AndAlso _dragFileTimer.Enabled Then
                Return
            End If
            _dragFileTimer = New Timer
            _dragFileTimer.Enabled = True
            _dragFileTimer.Interval = 50
            AddHandler _dragFileTimer.Tick, AddressOf DragFileTimerElapsed
        Catch ex As Exception
            LogData("FullStatusStartTimer", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Disables the timer and drops the reference, so the next StartDragFileTimer builds a new one.
    ''' </summary>
    Public Sub StopDragFileTimer()
        Try
            If _dragFileTimer Is Nothing Then Return
            _dragFileTimer.Enabled = False
            _dragFileTimer = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Stopping the timer first makes the tick fire once. AfterActivate runs only when FCHAT_KEY
    ''' holds a value.
    ''' </summary>
    Private Sub DragFileTimerElapsed()
        Try
            StopDragFileTimer()
            If Not String.IsNullOrEmpty(FCHAT_KEY) Then
                AfterActivate()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub stcMain_SizeChanged(sender As Object, e As System.EventArgs) Handles stcMain.SizeChanged
        Try
            AdjustUsernameSize()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Records the splitter position after a resize. The next drag in stcCenter_SplitterMoved then
    ''' compares against where the splitter really is, not a stale value.
    ''' </summary>
    Private Sub stcCenter_SizeChanged(sender As Object, e As System.EventArgs) Handles stcCenter.SizeChanged
        Try
            AdjustUsernameSize()
            _prevCenterSplitterDistance = stcCenter.SplitterDistance
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Saves the collapsed state first. It then lowers Panel2's minimum to 35 and fixes the
    ''' splitter before the splitter distance and window sizes are recalculated.
    ''' </summary>
    Private Sub lblCollapseRightPlugins_Click(sender As Object, e As System.EventArgs) Handles lblCollapseRightPlugins.Click
        Try
            SaveExpandRightSidePlugin(False)
            CollapseRightSidePlugin()
            SetCenterSplitterDistance()
            SetWindowMinimumSize()
            SetWindowSize()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Runs nearly the reverse of collapse: it saves the state and sets the window and splitter
    ''' sizes before ExpandRightSidePlugin raises Panel2's minimum to 270.
    ''' </summary>
    Private Sub lblExpandRightPlugins_Click(sender As Object, e As System.EventArgs) Handles lblExpandRightPlugins.Click
        Try
            SaveExpandRightSidePlugin(True)
            SetWindowMinimumSize()
            SetWindowSize()
            SetCenterSplitterDistance()
            ExpandRightSidePlugin()
            ' When called from code with Nothing as sender, it expands without selecting a plugin
            ' icon.
            If sender IsNot Nothing Then
                SelectRightSidePluginIcon()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Keeps the in-memory flag and the stored setting "IsExpandRightSidePlugin" in step.
    ''' </summary>
    Private Sub SaveExpandRightSidePlugin(val As Boolean)
        Try
            IS_EXPAND_RIGHT_SIDE_PLUGIN = val
            OMDB.SaveSettingstoDB("IsExpandRightSidePlugin", val)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Reads the same key SaveExpandRightSidePlugin writes and converts it with CBoolean. If an
    ''' exception is logged, the function ends without a Return and yields False, the Boolean
    ''' default.
    ''' </summary>
    Private Function GetExpandRightSidePlugin() As Boolean
        Try
            Return CBoolean(OMDB.GetSettingsValue("IsExpandRightSidePlugin", True, False))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Hides both arrows so the caller can then show exactly one.
    ''' </summary>
    Private Sub ResetExpandArrows()
        lblExpandRightPlugins.Visible = False
        lblCollapseRightPlugins.Visible = False
    End Sub
    ''' <summary>
    ''' Uses the name of the form on the right, or the first plugin's name when that is empty. It
    ''' highlights the matching icon in the tools panel only if a control is found.
    ''' </summary>
    Private Sub SelectRightSidePluginIcon()
        Try
            Dim pluginName As String
            If CURRENTRIGHT_FORM IsNot Nothing Then pluginName = CURRENTRIGHT_FORM.Name
            If String.IsNullOrEmpty(pluginName) Then
                pluginName = GetFirstPluginName()
            End If
            Dim pi As Control = GetControlFromPluginTools(pluginName)
            If pi IsNot Nothing Then
                SetSelectedIcon(pi)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Shows the collapse arrow, allows Panel2 down to 270 pixels and lets the user drag the
    ''' splitter. CollapseRightSidePlugin mirrors this with 35 pixels, a fixed splitter and a
    ''' deselected icon.
    ''' </summary>
    Private Sub ExpandRightSidePlugin()
        Try
            ResetExpandArrows()
            lblCollapseRightPlugins.Visible = True
            stcCenter.Panel2MinSize = 270
            stcCenter.IsSplitterFixed = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub CollapseRightSidePlugin()
        Try
            ResetExpandArrows()
            lblExpandRightPlugins.Visible = True
            stcCenter.Panel2MinSize = 35
            stcCenter.IsSplitterFixed = True
            SetDeselectedIcon()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' SetSearchBGColor runs after SetTemplateColor so its focus-dependent border and images
    ''' replace the unfocused defaults that SetTemplateColor just set.
    ''' </summary>
    Private Sub SetThemeColor()
        Try
            SetTemplateColor()
            SetSearchBGColor()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Layout stays suspended for all the property changes. It is resumed after the Try, even when
    ''' an exception was logged, and the form is repainted once.
    ''' </summary>
    Private Sub SetTemplateColor()
        Me.SuspendLayout()
        Try
            lblTopRest.BackColor = RIGHT_BG_COLOR
            lblTopSep.BackColor = PANEL_SPLIT_COLOR
            stcMain.BackColor = RIGHT_BG_COLOR
            stcMain.Panel2.BackColor = RIGHT_BG_COLOR
            stcCenter.BackColor = RIGHT_BG_COLOR
            stcCenter.Panel1.BackColor = LEFT_BG_COLOR
            stcCenter.Panel2.BackColor = RIGHT_BG_COLOR
            pnlRightfrm.BackColor = LEFT_BG_COLOR
            pnlStatus.BackColor = LEFT_BG_COLOR
            pnlRightcenter.BackColor = LEFT_BG_COLOR
            lblPluginTitle.BackColor = LEFT_BG_COLOR
            pnlTools.BackColor = LEFT_MENU_COLOR
            lblOMicon.BackColor = LEFT_HEADER_COLOR
            lblCmpname.BackColor = LEFT_HEADER_COLOR
            lblMin.BackColor = LEFT_HEADER_COLOR
            lblMax.BackColor = LEFT_HEADER_COLOR
            lblClose.BackColor = LEFT_HEADER_COLOR

            pnlPersonalMsg.BackColor = USER_NAME_BG_COLOR
            pnltxtPersonalMsg.BackColor = USER_NAME_BG_COLOR
            pnlcmptop.BackColor = USER_NAME_BG_COLOR
            lblUsername.BackColor = USER_NAME_BG_COLOR
            lblPersonalmsg.BackColor = USER_NAME_BG_COLOR
            lblPMArrow.BackColor = USER_NAME_BG_COLOR

            pnlSearch.BackColor = USER_NAME_BG_COLOR
            lblArrow.BackColor = USER_NAME_BG_COLOR
            lblArrow.OpacityColor = USER_NAME_BG_COLOR
            lblArrow.OrgBackColor = USER_NAME_BG_COLOR
            lblPersonalMsgBottom.BackColor = LINE_SEP_COLOR


            ' Picks the dark or light image set. The maximise button shows the restore image while
            ' the window is maximised, matching GetMaxImg and GetRestoreImg.
            If (IS_DARK_THEME) Then
                picSearchL.Image = My.Resources.search_left_new_dark
                picSearchR.Image = My.Resources.search_right_new_dark
                lblMin.Image = My.Resources.min2
                If WindowState = FormWindowState.Maximized Then
                    lblMax.Image = My.Resources.restore2
                Else
                    lblMax.Image = My.Resources.max2
                End If

                lblClose.Image = My.Resources.close2

                PicRetryIcon.Image = My.Resources.load_20_2

                lblCloseSearch.Image = My.Resources.closegc2
            Else
                picSearchL.Image = My.Resources.search_left_new3
                picSearchR.Image = My.Resources.search_right_new3

                lblMin.Image = My.Resources.min3
                If WindowState = FormWindowState.Maximized Then
                    lblMax.Image = My.Resources.restore3
                Else
                    lblMax.Image = My.Resources.max3
                End If

                lblClose.Image = My.Resources.close3

                lblCloseSearch.Image = My.Resources.closegc
                PicRetryIcon.Image = My.Resources.loader_20
            End If

            pnlSearchBorder.BackColor = SEARCH_BOX_COLOR
            picSearchC.BackColor = SEARCH_BOX_COLOR
            lblSearch.BackColor = SEARCH_BOX_COLOR
            lblCloseSearch.BackColor = SEARCH_BOX_COLOR
            txtSearch.BackColor = SEARCH_BOX_COLOR


            lblCmpname.ForeColor = HEADER_FORE_COLOR
            lblUsername.ForeColor = HEADER_FORE_COLOR2
            lblPersonalmsg.ForeColor = PERSONAL_MESSAGE_FORE_COLOR
            txtPersonalmsg.BackColor = PERSONAL_MESSAGE_BG_COLOR
            txtPersonalmsg.ForeColor = HEADER_FORE_COLOR
            txtSearch.ForeColor = HEADER_FORE_COLOR2
            lblStatus.ForeColor = HEADER_FORE_COLOR2
            ' The argument is False when the arrow's Tag is "LeftArrow" and True for any other
            ' tag.
            ToggleArrowColor((Not lblArrow.Tag.Equals("LeftArrow")))
        Catch ex As Exception
            LogData(ex)
        End Try
        Me.ResumeLayout()
        Me.Refresh()
    End Sub
    ''' <summary>
    ''' Returns the maximise image for the current theme. GetRestoreImg does the same for the
    ''' restore image, so callers can swap lblMax without repeating the theme check.
    ''' </summary>
    Private Function GetMaxImg() As Image
        If IS_DARK_THEME Then
            Return My.Resources.max2
        Else
            Return My.Resources.max3
        End If
    End Function
    Private Function GetRestoreImg() As Image
        If IS_DARK_THEME Then
            Return My.Resources.restore2
        Else
            Return My.Resources.restore3
        End If
    End Function
    ''' <summary>
    ''' A focused search box gets the active border colour. Only the dark theme also swaps in active
    ''' edge images; the light theme uses the same images in both states.
    ''' </summary>
    Private Sub SetSearchBGColor()
        Try
            If txtSearch.Focused Then
                pnlSearchBorder.BackColor = PLUGIN_SEARCH_BOX_ACTIVE_BORDER_COLOR
                If (IS_DARK_THEME) Then
                    picSearchL.Image = My.Resources.search_left_new_active_dark
                    picSearchR.Image = My.Resources.search_right_new_active_dark
                Else
                    picSearchL.Image = My.Resources.search_left_new3
                    picSearchR.Image = My.Resources.search_right_new3
                End If
            Else
                pnlSearchBorder.BackColor = SEARCH_BOX_COLOR
                If (IS_DARK_THEME) Then
                    picSearchL.Image = My.Resources.search_left_new_dark
                    picSearchR.Image = My.Resources.search_right_new_dark
                Else
                    picSearchL.Image = My.Resources.search_left_new3
                    picSearchR.Image = My.Resources.search_right_new3
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Places the caret after the last character with nothing selected. For text "abc",
    ''' SelectionStart becomes 3.
    ''' </summary>
    Public Sub MoveCursorToEnd()
        Try
            txtSearch.SelectionStart = txtSearch.Text.Length
            txtSearch.SelectionLength = 0
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Each hover/leave pair below swaps the label's image to a blue variant on hover and back on
    ''' leave.
    ''' </summary>
    Private Sub lblPMArrow_MouseHover(sender As Object, e As System.EventArgs) Handles lblPMArrow.MouseHover
        lblPMArrow.Image = My.Resources.arrow2s_blue
    End Sub
    Private Sub lblPMArrow_MouseLeave(sender As Object, e As System.EventArgs) Handles lblPMArrow.MouseLeave
        lblPMArrow.Image = My.Resources.arrow2s
    End Sub
    Private Sub lblImgstatus_MouseHover(sender As Object, e As System.EventArgs) Handles lblImgstatus.MouseHover
        lblImgstatus.Image = My.Resources.arrow2s_blue
    End Sub
    Private Sub lblImgstatus_MouseLeave(sender As Object, e As System.EventArgs) Handles lblImgstatus.MouseLeave
        lblImgstatus.Image = My.Resources.arrow2
    End Sub
    Private Sub lblArrow_MouseHover(sender As Object, e As System.EventArgs) Handles lblArrow.MouseHover
        lblArrow.Image = My.Resources.leftmenu_blue
    End Sub
    Private Sub lblArrow_MouseLeave(sender As Object, e As System.EventArgs) Handles lblArrow.MouseLeave
        lblArrow.Image = My.Resources.leftmenu
    End Sub
    Private Sub lblCollapseRightPlugins_MouseHover(sender As Object, e As System.EventArgs) Handles lblCollapseRightPlugins.MouseHover
        lblCollapseRightPlugins.Image = My.Resources.double_arrow_left_13_blue
    End Sub
    Private Sub lblCollapseRightPlugins_MouseLeave(sender As Object, e As System.EventArgs) Handles lblCollapseRightPlugins.MouseLeave
        lblCollapseRightPlugins.Image = My.Resources.double_arrow_left_13
    End Sub
    Private Sub lblExpandRightPlugins_MouseHover(sender As Object, e As System.EventArgs) Handles lblExpandRightPlugins.MouseHover
        lblExpandRightPlugins.Image = My.Resources.double_arrow_right_13_blue
    End Sub
    Private Sub lblExpandRightPlugins_MouseLeave(sender As Object, e As System.EventArgs) Handles lblExpandRightPlugins.MouseLeave
        lblExpandRightPlugins.Image = My.Resources.double_arrow_right_13
    End Sub
End Class
