' Manages the main window's layout across two split containers: stcMain, whose Panel2 is what
' HideChatPanel collapses, and stcCenter, whose Panel2 is a right-side area that can be expanded.
' HideChatPanel and ChangeDefaultView change which panels are collapsed. They then call
' SetWindowSize, SetCenterPanel1MinSize (which runs SetCenterSplitterDistance) and
' SetSplitterDistance in that order, so the form size, panel minimums and splitter positions are
' recomputed for the new state. Shared state lives in Modcommon fields such as WINDOW_VIEW,
' DEFAULTVIEW, IS_EXPAND_RIGHT_SIDE_PLUGIN, the saved MAIN_* sizes and
' RESTORE_WIDTH/RESTORE_CHANGE, plus _prevWidth and _isResizeStarted, which the Resize handlers
' keep. Nearly every method catches its own exceptions, logging them or dropping them silently, so
' a failing step leaves the layout partly updated instead of stopping the caller.
Imports OM.Plugin
Partial Public Class frmMain
    Inherits frmResize
    Implements IPluginHost
#Region " Variables "
#End Region

    ''' <summary>
    ''' Lets ICHAT_TABS reload its own tabs first, then passes every form stored in the mail,
    ''' announcement, reminder, notes and desk dictionaries to ShowFormInTab. ChangeDefaultView
    ''' calls this last when switching into the tabbed view.
    ''' </summary>
    Public Sub LoadTabbedChildForms()
        If (Modcommon.ICHAT_TABS IsNot Nothing) _
            Then Modcommon.ICHAT_TABS.LoadTabbedChildForms()

        Dim fDetails As Details

        ' Each dictionary has its own Try with a distinct log tag. A failure, such as a value that
        ' is not a Details and so makes CType throw, abandons only the rest of that dictionary,
        ' and the later ones still load.
        Try
            For Each ky As Object In Util.MailForms.Keys
                fDetails = CType(Util.MailForms(ky), Details)
                ShowFormInTab(fDetails)
            Next
        Catch ex As Exception
            OM.Common.Func.LogData("LoadTabChildForms3", ex)
        End Try

        Try
            For Each ky As Object In Util.AnnouncementForms.Keys
                fDetails = CType(Util.AnnouncementForms(ky), Details)
                ShowFormInTab(fDetails)
            Next
        Catch ex As Exception
            OM.Common.Func.LogData("LoadTabChildForms4", ex)
        End Try

        Try
            For Each ky As Object In Util.ReminderForms.Keys
                fDetails = CType(Util.ReminderForms(ky), Details)
                ShowFormInTab(fDetails)
            Next
        Catch ex As Exception
            OM.Common.Func.LogData("LoadTabChildForms5", ex)
        End Try

        Try
            For Each ky As Object In Util.NotesForms.Keys
                fDetails = CType(Util.NotesForms(ky), Details)
                ShowFormInTab(fDetails)
            Next
        Catch ex As Exception
            OM.Common.Func.LogData("LoadTabChildForms6", ex)
        End Try

        Try
            For Each ky As Object In Util.DeskForms.Keys
                fDetails = CType(Util.DeskForms(ky), Details)
                ShowFormInTab(fDetails)
            Next
        Catch ex As Exception
            OM.Common.Func.LogData("LoadTabChildForms-Desk", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Set minimum Window width
    ''' </summary>    
    Private Sub SetMinSize()
        Try
            ' Popup view keeps its own sizing, so only the tab view adjusts. In that view the
            ' current collapse state of stcMain's Panel2 is passed on as isMin.
            If Modcommon.WINDOW_VIEW = Modcommon.WindowViewType.Popup Then Exit Sub
            'Tab View
            SetMinSize(stcMain.Panel2Collapsed)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Set windows Minimum Size
    ''' </summary>
    ''' <param name="isMin">Window State</param>
    ''' <remarks></remarks>
    Private Sub SetMinSize(ByVal isMin As Boolean)
        ' Each branch compares the current minimum width with the width expected for that layout,
        ' and only reassigns MinimumSize when they differ. Expected widths with the chat panel
        ' collapsed are 350 (right side collapsed), 700 (right side expanded plugin) or 400. With
        ' it shown they are 750, 1100 or 800. The same figures serve as floors in SetWindowSize.
        Try
            If isMin Then
                If stcCenter.Panel2Collapsed Then
                    If MinimumSize.Width <> 350 Then
                        MinimumSize = GetMinSizeForCollapsed()
                    End If
                End If
                If Not stcCenter.Panel2Collapsed Then
                    If Modcommon.IS_EXPAND_RIGHT_SIDE_PLUGIN Then
                        ' Example: isMin True, right panel shown, expand flag off, and a minimum
                        ' width of 800 left over from the expanded layout. 800 differs from 400,
                        ' so GetMinSizeForCollapsed supplies a new minimum.
                        If MinimumSize.Width <> 700 Then
                            MinimumSize = GetMinSizeForCollapsed()
                        End If
                    Else
                        If MinimumSize.Width <> 400 Then
                            MinimumSize = GetMinSizeForCollapsed()
                        End If
                    End If
                End If
            Else
                If stcCenter.Panel2Collapsed Then
                    If MinimumSize.Width <> 750 Then
                        MinimumSize = GetMinSizeForExpand()
                    End If
                End If
                If Not stcCenter.Panel2Collapsed Then
                    If Modcommon.IS_EXPAND_RIGHT_SIDE_PLUGIN Then
                        If MinimumSize.Width <> 1100 Then
                            MinimumSize = GetMinSizeForExpand()
                        End If
                    Else
                        If MinimumSize.Width <> 800 Then
                            MinimumSize = GetMinSizeForExpand()
                        End If
                    End If
                End If
            End If
            ' Every branch ends here, so a changed minimum is followed by pulling the window back
            ' onto the virtual screen if it no longer fits.
            CheckWindowLocation()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The minimum size is updated before HideChatPanel resizes the form, because a Form cannot be
    ''' sized below its MinimumSize.
    ''' </summary>
    Public Sub HideChatPanelWithMinSize(hide As Boolean)
        Try
            SetMinSize(hide)
            HideChatPanel(hide)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Shows or hides stcMain's Panel2 in the tab view and rebuilds the dependent sizes, splitters
    ''' and focus. Popup view is left untouched.
    ''' </summary>
    Public Sub HideChatPanel(ByVal hide As Boolean)
        Try
            If Modcommon.WINDOW_VIEW = Modcommon.WindowViewType.Popup Then Exit Sub
            stcMain.Panel1.Dock = DockStyle.None

            'Check active main window
            Dim isActive = WinMod.IsActiveMainWindow()

            If hide Then
                Dim panel1Width = stcMain.Panel1.Width
                ' The width of Panel1 is read before collapsing Panel2. With the right side
                ' collapsed, Panel1 is then docked to fill the space Panel2 gave up.
                stcMain.Panel2Collapsed = True
                If Not stcCenter.Panel2Collapsed Then
                    If stcMain.Panel1.Width > panel1Width Then
                    End If
                Else
                    'Tab 1 collapsed
                    stcMain.Panel1.Dock = DockStyle.Fill
                End If
            Else
                ' When showing Panel2 with the right side collapsed, stcCenter's Panel1 is set to
                ' fill first, then Panel2 is uncollapsed.
                If stcCenter.Panel2Collapsed Then
                    'tab 1 collapsed
                    stcCenter.Panel1.Dock = DockStyle.Fill
                End If
                stcMain.Panel2Collapsed = False
            End If
            ' Recomputes the form size and position from the saved dimensions, now that the
            ' collapse state has changed.
            SetWindowSize()
            If hide Then
                stcMain.Dock = DockStyle.Fill
                If stcCenter.Panel2Collapsed Then
                    'tabView 1 collapsed
                    stcCenter.Panel1.Dock = DockStyle.Fill
                End If
                ' A collapsed Panel2 gets a zero minimum. When it is shown, the 340 minimum is
                ' applied only to a form wider than 340, so the splitter is never asked for a
                ' minimum the form cannot hold.
                stcMain.Panel2MinSize = 0
            Else
                stcMain.Dock = DockStyle.Fill
                Try
                    If Me.Width > 340 Then
                        stcMain.Panel2MinSize = 340
                    End If

                    If stcMain.Panel2.Width > 0 Then
                        If Not stcCenter.Panel2Collapsed Then
                            If Me.WindowState = FormWindowState.Maximized Then
                                If stcCenter.Panel2.Width > stcCenter.Panel2MinSize Then
                                End If
                            End If
                        End If
                    Else

                        If Not stcCenter.Panel2Collapsed Then

                            If Me.WindowState = FormWindowState.Maximized Then
                                Dim collapseWidth As Integer = stcCenter.Panel2.Width
                                Dim minimumWidth As Integer = stcCenter.Panel2MinSize
                            End If

                        End If
                    End If
                Catch ex As Exception
                    OM.Common.Func.LogData("HideChatPanel2", ex)
                End Try
            End If

            ' The center panel's minimum and splitter are set before stcMain's splitter, because
            ' SetCenterPanel1MinSize derives its value from stcMain's panel minimums.
            SetCenterPanel1MinSize()
            SetSplitterDistance()
            ' The splitter distance is saved only when the saved default-view width exceeds the
            ' main width by less than Panel2's minimum. Example: values of 1000 and 700 give 300,
            ' which is under 340, so it is saved.
            If ((DEFAULT_VIEW_WIDTH - MAIN_WIDTH) < stcMain.Panel2MinSize) Then
                SaveSplitterDistance()
            End If
            ' Focus is moved only if this window was active before the change and no chat tab
            ' exists. Without a plugin list, focus goes to the user grid. With one, the list gets
            ' focus only when there are zero tab pages.
            If Modcommon.ICHAT_TABS IsNot Nothing Then
                If isActive Then
                    If Not Modcommon.ICHAT_TABS.IsTabExists() Then
                        If _pluginList Is Nothing Then
                            frmUsers.FocusUserGrid("")
                        Else
                            If Modcommon.ICHAT_TABS.GetTabPagesCount = 0 Then
                                _pluginList.RaiseEvent_FocusList()
                            End If
                        End If
                    End If
                End If

            End If
            ' A maximized form keeps its width while the splitter moves, so the top label width is
            ' recomputed here.
            If Me.WindowState = FormWindowState.Maximized Then
                Me.AdjustCompanyNameSize(False)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Chooses the minimum only from stcMain's Panel2 collapse state. Any dependence on the right
    ''' side lies inside the two GetMinSize functions.
    ''' </summary>
    Private Sub SetWindowMinimumSize()
        Try
            If stcMain.Panel2Collapsed Then
                MinimumSize = GetMinSizeForCollapsed()
            Else
                MinimumSize = GetMinSizeForExpand()
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Picks the target size for the current layout, then places the form at its saved location,
    ''' clamped to the virtual screen. If a saved value does not parse as an Int16 (including values
    ''' over 32767), TryParse leaves 0 and the floors below take over.
    ''' </summary>
    Public Sub SetWindowSize()
        Try
            Dim winWidth As Int16, winHeight As Int16

            If Not stcMain.Panel2Collapsed Then
                'Tab view 2
                Int16.TryParse(DEFAULT_VIEW_WIDTH, winWidth)
                ' With the chat panel shown, the default-view width is used, with floors of 750,
                ' 1100 or 800. Example: a value of 600 with the right panel shown and not expanded
                ' is raised to 750, then to 800.
                If winWidth < 750 Then winWidth = 750
                If Not stcCenter.Panel2Collapsed Then
                    If Modcommon.IS_EXPAND_RIGHT_SIDE_PLUGIN Then
                        If (winWidth < 1100) Then winWidth = 1100
                    Else
                        If (winWidth < 800) Then winWidth = 800
                    End If

                End If
            Else
                'Tab view 1 
                Int16.TryParse(MAIN_WIDTH, winWidth)
                If winWidth < 350 Then winWidth = 350
                If Not stcCenter.Panel2Collapsed Then
                    If Modcommon.IS_EXPAND_RIGHT_SIDE_PLUGIN Then
                        ' When the right side is expanded, MAIN_RIGHT_WIDTH replaces the
                        ' MAIN_WIDTH value just read, with a floor of 700.
                        Int16.TryParse(MAIN_RIGHT_WIDTH, winWidth)
                        If winWidth < 700 Then winWidth = 700
                    Else
                        If winWidth < 400 Then winWidth = 400
                    End If
                End If
            End If

            Int16.TryParse(MAIN_HEIGHT, winHeight)

            If winHeight < 500 Then winHeight = 500

            ' The minimum is recomputed only when the target width is at or below it, so the
            ' assignment to Size just below is not clamped to a stale larger minimum.
            If winWidth <= Me.MinimumSize.Width Then
                SetWindowMinimumSize()
            End If

            ' A maximized form cannot take the new width now. The width is parked in RESTORE_WIDTH
            ' and applied by the Resize handler when the window returns to Normal.
            If Me.WindowState = FormWindowState.Maximized Then
                If stcMain.Panel2Collapsed Then
                    RESTORE_WIDTH = winWidth
                    RESTORE_CHANGE = True
                End If
            End If

            Me.Size() = New Size(winWidth, winHeight)
            Dim defaultLoc As New Point(MAIN_LOCATIONX, MAIN_LOCATIONY)
            Dim virtualScreenHeight As Int16 = OM.Common.Modcommon.SystemVirtualScreenHeight
            Dim virtualScreenWidth As Int16 = OM.Common.Modcommon.SystemVirtualScreenWidth
            ' The saved location is pulled back so the right and bottom edges fit within the
            ' virtual screen. Example: X 1800, width 800 and screen width 1920 give X = 1120.
            If (defaultLoc.X + Me.Width > virtualScreenWidth) Then defaultLoc.X = virtualScreenWidth - Me.Width
            If (defaultLoc.Y + Me.Height > virtualScreenHeight) Then defaultLoc.Y = virtualScreenHeight - Me.Height

            Dim screenRect As Rectangle = New Rectangle(defaultLoc.X, defaultLoc.Y, virtualScreenWidth, virtualScreenHeight)

            ' If the position is still judged invalid, only negative coordinates are corrected, by
            ' moving them to 0.
            If OM.Common.Modcommon.IsValidWindowPosition(defaultLoc.X, defaultLoc.Y, virtualScreenWidth, virtualScreenHeight) = False Then
                If defaultLoc.X < 0 Then
                    defaultLoc.X = 0
                End If

                If defaultLoc.Y < 0 Then
                    defaultLoc.Y = 0
                End If
            End If

            Me.Location = defaultLoc
        Catch ex As Exception
            OM.Common.Func.LogData("SetWindowSize", ex)
        End Try
    End Sub

    ''' <summary>
    ''' With the chat panel collapsed the minimum is a fixed 350. Otherwise it is the sum of
    ''' stcMain's two panel minimums and its splitter width. Example: 300 + 340 + 4 = 644.
    ''' </summary>
    Private Sub SetCenterPanel1MinSize()
        Try
            If stcMain.Panel2Collapsed Then
                stcCenter.Panel1MinSize = 350
            Else
                stcCenter.Panel1MinSize = (stcMain.Panel1MinSize + stcMain.Panel2MinSize + stcMain.SplitterWidth)
            End If

            SetCenterSplitterDistance()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs only while the right side is shown. splitterDist is the width left for the right panel:
    ''' GetCenterSplitterWidth when expanded, otherwise a fixed 40. Example: a 1000-wide form that
    ''' is not expanded gives a distance of 960.
    ''' </summary>
    Private Sub SetCenterSplitterDistance()
        Try
            If Not stcCenter.Panel2Collapsed Then
                Dim splitterDist As Integer = Actions.GetCenterSplitterWidth
                If Not Modcommon.IS_EXPAND_RIGHT_SIDE_PLUGIN Then
                    splitterDist = 40
                End If
                Dim Tab1Width As Integer = Me.Width - splitterDist
                ' When maximized, a left part of 350 or less is replaced by leaving 350 for the
                ' right side instead.
                If Me.WindowState = FormWindowState.Maximized Then
                    If Tab1Width <= 350 Then
                        Tab1Width = Me.Width - 350
                    End If
                End If
                Dim sum As Integer = Tab1Width + splitterDist

                ' The fallback of Width − 350 is used if the left part is negative, if the two
                ' parts overrun the form, or if stcMain's minimums plus the right width exceed the
                ' form. Example: 300 + 340 + 500 = 1140 against a 1100-wide form triggers it.
                If Tab1Width < 0 OrElse sum > Me.Width OrElse
                (Not stcMain.Panel2Collapsed AndAlso stcMain.Panel1MinSize + stcMain.Panel2MinSize + splitterDist > Me.Width) Then
                    Tab1Width = Me.Width - 350
                End If

                If Tab1Width > 0 Then
                    ' A value exactly equal to Panel1MinSize is moved one splitter width further.
                    ' Non-positive results are never assigned.
                    If Tab1Width = stcCenter.Panel1MinSize Then
                        Tab1Width = Tab1Width + stcCenter.SplitterWidth
                    End If
                    stcCenter.SplitterDistance = Tab1Width
                End If
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub CheckWindowLocation()
        Try
            ' A location that already fits is left alone. Otherwise the saved default location is
            ' corrected and applied, and its return value is ignored.
            If IsValidWinLocation(Me.Location) Then Exit Sub
            IsValidWinLocation(New Point(MAIN_LOCATIONX, MAIN_LOCATIONY), True)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the location needed no correction. With setLocation, it moves the
    ''' form to the corrected point. If an exception is caught, the function ends without Return and
    ''' yields False, the Boolean default.
    ''' </summary>
    Private Function IsValidWinLocation(mLocation As Point, Optional setLocation As Boolean = False) As Boolean
        Try

            Dim screenWidth As Int16 = OM.Common.Modcommon.SystemVirtualScreenWidth
            Dim screenHeight As Int16 = OM.Common.Modcommon.SystemVirtualScreenHeight
            ' These assignments replace the Modcommon values just read, so the bounds come from
            ' SystemInformation.VirtualScreen, narrowed to Int16.
            screenWidth = SystemInformation.VirtualScreen.Width
            screenHeight = SystemInformation.VirtualScreen.Height
            Dim isDefault As Boolean = False
            If (mLocation.X + Me.Width > screenWidth) Then
                mLocation.X = screenWidth - Me.Width
                isDefault = True
            End If
            If (mLocation.Y + Me.Height > screenHeight) Then
                mLocation.Y = screenHeight - Me.Height
                isDefault = True
            End If

            If OM.Common.Modcommon.IsValidWindowPosition(mLocation.X, mLocation.Y, Me.Width, Me.Height) = False Then
                If mLocation.X < 0 Then
                    mLocation.X = 0
                    isDefault = True
                End If
                If mLocation.Y < 0 Then
                    mLocation.Y = 0
                    isDefault = True
                End If
            End If

            If isDefault Then
                If setLocation Then Me.Location = mLocation
            End If

            Return Not isDefault
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Toggles DEFAULTVIEW. Turning it off collapses the chat panel and loads the child forms as
    ''' separate windows. Turning it on rebuilds the split layout and loads them as tabs.
    ''' ICHAT_TABS.Init runs in both directions, just before the forms are reloaded.
    ''' </summary>
    Public Sub ChangeDefaultView()
        Try
            If Modcommon.DEFAULTVIEW Then
                Modcommon.DEFAULTVIEW = False
                ' The collapse and minimum changes are made between SuspendLayout and
                ' ResumeLayout, so the splitter lays out once with the final values.
                stcMain.SuspendLayout()
                ' The width of Panel2 must be read before it is collapsed. With the right side
                ' shown, the form then shrinks by exactly that amount. With the right side
                ' collapsed, it returns to MAIN_WIDTH.
                Dim collapsewidth = stcMain.Panel2.Width
                stcMain.Panel2Collapsed = True
                MinimumSize = GetMinSizeForCollapsed()
                stcMain.Panel2MinSize = 0
                SetCenterPanel1MinSize()
                stcMain.ResumeLayout()
                If stcCenter.Panel2Collapsed Then
                    stcMain.Panel1.Dock = DockStyle.Fill
                    Width = Modcommon.MAIN_WIDTH
                Else
                    Width = Width - collapsewidth
                End If
                If Modcommon.ICHAT_TABS IsNot Nothing Then
                    Modcommon.ICHAT_TABS.Init()
                End If
                LoadSeparateChildForms()
            Else
                Modcommon.DEFAULTVIEW = True
                stcMain.Dock = DockStyle.Fill
                ' The chat panel is shown only when tabs exist. With no ICHAT_TABS or zero pages,
                ' it stays collapsed through the same path HideChatPanel uses.
                If Modcommon.ICHAT_TABS Is Nothing OrElse Modcommon.ICHAT_TABS.GetTabPagesCount = 0 Then
                    HideChatPanelWithMinSize(True)
                Else
                    stcMain.Panel2Collapsed = False
                End If

                MinimumSize = GetMinSizeForExpand()

                ' The 340 minimum for Panel2 applies only when the panel ended up shown.
                If Not stcMain.Panel2Collapsed Then
                    stcMain.Panel2MinSize = 340
                End If

                If stcCenter.Panel2Collapsed Then
                    stcMain.Panel1.Dock = DockStyle.None
                End If
                SetCenterPanel1MinSize()
                SetSplitterDistance()
                If Modcommon.ICHAT_TABS IsNot Nothing Then
                    Modcommon.ICHAT_TABS.Init()
                End If
                LoadTabbedChildForms()
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub ChangePhotoBorder()
    End Sub

    ''' <summary>
    ''' Tracks window-state changes. lblMax.Tag records "Min", "Max" or "Restore", and later passes
    ''' read it to detect a return from maximized.
    ''' </summary>
    Private Sub frmMain_Resize(sender As System.Object, e As System.EventArgs) Handles Me.Resize
        Try
            If Me.WindowState = FormWindowState.Minimized AndAlso mnuHideWhenMinimized.Checked Then
                Me.WindowState = FormWindowState.Minimized
                lblMax.Tag = "Min"
                ' HIDE_MIN suppresses a single hide: it is cleared the first time it is seen, so
                ' the next minimize hides the form again.
                If Not Modcommon.HIDE_MIN Then
                    Hide()
                Else
                    Modcommon.HIDE_MIN = False
                End If
            ElseIf (Me.WindowState = FormWindowState.Maximized) Then
                lblMax.Tag = "Max"
                ' While maximized, the right panel and stcMain's Panel1 keep their widths, and
                ' extra space goes to the other panels. The center distance is saved once, when
                ' the fixed panel first changes.
                If Not stcCenter.Panel2Collapsed Then
                    If stcCenter.FixedPanel <> FixedPanel.Panel2 Then
                        stcCenter.FixedPanel = FixedPanel.Panel2
                        SetAndSaveCenterSplitterDistance()
                    End If
                End If

                If Not stcMain.Panel2Collapsed Then
                    If stcMain.FixedPanel <> FixedPanel.Panel1 Then stcMain.FixedPanel = FixedPanel.Panel1
                End If
            ElseIf Me.WindowState = FormWindowState.Normal Then
                ' Form is being restored or resized to normal mode

                If Not stcCenter.Panel2Collapsed AndAlso _isResizeStarted Then

                    ' Shrinking is detected by comparing with _prevWidth. Example: 1200 then 1000.
                    ' The logic runs only after the user has begun a resize.
                    If _prevWidth > Me.Width Then ' resize smaller
                        ' When shrinking with the right side expanded and the left part already at
                        ' its minimum, the left part is fixed so the right side absorbs the loss.
                        If Modcommon.IS_EXPAND_RIGHT_SIDE_PLUGIN AndAlso stcCenter.Panel1.Width = stcCenter.Panel1MinSize Then
                            If stcCenter.FixedPanel <> FixedPanel.Panel1 Then stcCenter.FixedPanel = FixedPanel.Panel1
                        Else
                            If stcCenter.FixedPanel <> FixedPanel.Panel2 Then stcCenter.FixedPanel = FixedPanel.Panel2
                        End If

                    Else ' restoring
                        If stcCenter.FixedPanel <> FixedPanel.Panel2 Then stcCenter.FixedPanel = FixedPanel.Panel2
                    End If

                End If

                If Not stcMain.Panel2Collapsed AndAlso _isResizeStarted Then
                    If _prevWidth > Me.Width Then ' resize smaller
                        ' When shrinking, the wider of stcMain's two panels is allowed to give up
                        ' space, because the other panel is the one fixed.
                        If stcMain.Panel1.Width > stcMain.Panel2.Width Then
                            If stcMain.FixedPanel <> FixedPanel.Panel2 Then stcMain.FixedPanel = FixedPanel.Panel2
                        Else
                            If stcMain.FixedPanel <> FixedPanel.Panel1 Then stcMain.FixedPanel = FixedPanel.Panel1
                        End If
                    Else ' restoring
                        If stcMain.FixedPanel <> FixedPanel.Panel1 Then stcMain.FixedPanel = FixedPanel.Panel1
                    End If
                End If

                If Not stcCenter.Panel2Collapsed Then

                    ' If the center splitter has been left past the form width minus the right
                    ' panel's minimum, or the right panel overruns the form, the splitter is
                    ' recomputed.
                    If stcCenter.SplitterDistance > Me.Width - stcCenter.Panel2MinSize Then
                        SetCenterSplitterDistance()
                    End If

                    If stcCenter.Panel2.Width > Me.Width - stcCenter.SplitterDistance Then
                        SetCenterSplitterDistance()
                        If stcCenter.FixedPanel <> FixedPanel.Panel2 Then stcCenter.FixedPanel = FixedPanel.Panel2

                    End If
                End If

                Me.SetMainSplitterDistance()

                ' A "Max" tag here means the window has just come back from maximized. A width
                ' parked by SetWindowSize is applied once, and the flag is cleared.
                If lblMax.Tag = "Max" Then

                    lblMax.Tag = "Restore"
                    If RESTORE_CHANGE Then
                        Me.SuspendLayout()
                        RESTORE_CHANGE = False
                        Me.Width = RESTORE_WIDTH
                        Me.ResumeLayout()
                    End If
                    Me.ChangeResizeImage()
                End If

                ' Once the form exists, only the active main window goes on to reset the drag-drop
                ' panel and focus the active tab.
                If Me.Created AndAlso Not WinMod.IsActiveMainWindow Then Exit Sub
                DragDropfilePanel(True, False)
                CheckActiveTab()

            ElseIf (Me.WindowState = FormWindowState.Minimized) Then

                DragDropfilePanel(False, True)
            End If

            ' Updated on every pass, minimized included, so the next Resize compares against the
            ' latest width.
            _prevWidth = Me.Width

        Catch ex As Exception
            OM.Common.Func.LogData("frmMain_Resize", ex)
        End Try
    End Sub

    Private Sub frmMain_ResizeBegin(sender As System.Object, e As System.EventArgs) Handles Me.ResizeBegin
        Try
            ' Enables the fixed-panel logic in the Resize handler. Before the first user resize,
            ' programmatic size changes leave FixedPanel alone.
            _isResizeStarted = True
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps stcMain's splitter inside its limits. The upper bound is stcCenter's Panel1 width
    ''' minus Panel2's minimum. Example: 900 − 340 = 560, so a distance of 600 becomes 560 and is
    ''' saved. A distance under Panel1's minimum is raised to it without saving.
    ''' </summary>
    Private Sub SetMainSplitterDistance()
        Try
            If stcMain.Panel2Collapsed Then Exit Sub


            If stcMain.SplitterDistance > stcCenter.Panel1.Width - stcMain.Panel2MinSize Then
                Dim splitterDistance As Integer = stcCenter.Panel1.Width - stcMain.Panel2MinSize
                If splitterDistance > 0 Then
                    stcMain.SplitterDistance = splitterDistance
                    SaveSplitterDistance()
                End If

            ElseIf (stcMain.SplitterDistance < stcMain.Panel1MinSize) Then
                stcMain.SplitterDistance = stcMain.Panel1MinSize
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub CheckTaskBarTitle()
        Try
            ' Acts only in the tabbed view, when the active key contains "conference." and is
            ' already tracked by TitlebarChatCount. A minimized window is skipped.
            If DEFAULTVIEW AndAlso Modcommon.ICHAT_TABS IsNot Nothing AndAlso Modcommon.ICHAT_TABS.IsTabExists() Then
                If TitlebarChatCount.CheckUserExists(Modcommon.ICHAT_TABS.GetActiveChatKey()) AndAlso Modcommon.ICHAT_TABS.GetActiveChatKey().Contains("conference.") Then
                    If Me.WindowState <> FormWindowState.Minimized Then 'OM 1.9.44
                        'Update form caption
                        TitlebarChatCount.ReplaceUser(Modcommon.ICHAT_TABS.GetActiveChatKey())
                        ChangeTitleInTaskBar(True)
                    End If
                End If
            End If
        Catch ex As Exception
            OM.Common.Func.LogData("CheckTaskBarTitle", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the active tab could be activated. A key containing "conference." is
    ''' looked up as a group chat, and any other key as a single chat. If neither form exists, the
    ''' key is mapped through PluginKey to a desk form.
    ''' </summary>
    Public Function CheckActiveTab() As Boolean
        Dim ckey As String
        Try
            If DEFAULTVIEW Then
                If Modcommon.ICHAT_TABS Is Nothing OrElse (Not Modcommon.ICHAT_TABS.IsTabExists()) Then Exit Function
                Dim activePage As ChatMaster
                ckey = Modcommon.ICHAT_TABS.GetActiveChatKey()
                If ckey.Contains("conference.") Then
                    If Modcommon.ICHAT_TABS.IsGroupChatFormExsits(ckey) Then
                        activePage = Modcommon.ICHAT_TABS.GetGroupChatForm(ckey)

                    End If
                Else
                    If Modcommon.ICHAT_TABS.IsChatFormExsits(ckey) Then
                        activePage = Modcommon.ICHAT_TABS.GetChatForm(ckey)
                    End If
                End If
                ' activePage starts as Nothing, so a key with no matching form falls through to
                ' the desk-form lookup. A disposed send box ends the function with False.
                If activePage IsNot Nothing Then
                    If activePage.txtSend.IsDisposed Then Exit Function
                    ' A usable send box receives focus. Otherwise the page only checks for new
                    ' messages, and True is still returned.
                    If activePage.txtSend.Visible AndAlso activePage.txtSend.Enabled Then
                        activePage.SetSendFocus(True)
                    Else
                        activePage.CheckNewMessageExists()
                    End If
                    Return True
                Else


                    Dim plKey As String = Modcommon.PluginKey(ckey)
                    If Util.DeskForms.ContainsKey(plKey) Then
                        CType(Util.DeskForms(plKey), Details).RaiseActivePluginForm(plKey)
                        Return True
                    End If
                End If
            End If
            ' A Nothing key makes Contains throw. The catch logs it, and the function ends with
            ' False.
            Return False
        Catch ex As Exception
            OM.Common.Func.LogData("CheckActiveTab", ex)
        End Try
    End Function

    ''' <summary>
    ''' Divides the personal-message panel between the user name and the message. Measured widths
    ''' are Singles converted into Int16. If both texts fit, the name label gets its text width plus
    ''' 30. If not and the name is wider, it gets panel width − 125 − 20, so a 400-wide panel gives
    ''' 255.
    ''' </summary>
    Public Sub AdjustUsernameSize()
        Try
            Dim parentWidth As Int16 = pnlPersonalMsg.Width
            Dim maxCount As Int16 = 125

            Dim nameLbl As SizeF = GetTextSize(lblUsername.Text)
            Dim msgLbl As SizeF = GetTextSize(lblPersonalmsg.Text)
            Dim nLength As Int16 = nameLbl.Width + msgLbl.Width

            If nLength <= parentWidth Then
                lblUsername.Width = nameLbl.Width + 30
            ElseIf (nLength > parentWidth) Then
                If nameLbl.Width > msgLbl.Width Then
                    lblUsername.Width = (parentWidth - maxCount) - 20
                Else
                    lblUsername.Width = nameLbl.Width + 30
                End If
            End If

            ' A message label narrower than 125 also forces the name to that size. A non-positive
            ' result falls back to 125. Errors are dropped without logging.
            If lblPersonalmsg.Width < maxCount Then lblUsername.Width = (parentWidth - maxCount) - 20
            If lblUsername.Width <= 0 Then lblUsername.Width = 125

            AdjustCompanyNameSize(False)

        Catch ex As Exception
            'L.I.D : 4666
        End Try

    End Sub

    ''' <summary>
    ''' lblTopRest and lblTopSep are shown only with the chat panel visible. lblTopRest takes
    ''' whatever width is left after stcMain's Panel1, the three caption buttons, the splitter and
    ''' the left padding. Example: 1000 − 600 − 3×30 − 4 − 2 = 304.
    ''' </summary>
    Private Sub AdjustCompanyNameSize(Optional resize As Boolean = False)
        Try
            Dim splitterdistanceW As Int16 = stcMain.SplitterDistance

            lblTopRest.Visible = Not stcMain.Panel2Collapsed
            lblTopSep.Visible = lblTopRest.Visible
            lblTopRest.Width = Me.Width - stcMain.Panel1.Width - lblMin.Width - lblMax.Width - lblClose.Width - stcMain.SplitterWidth - Me.Padding.Left
            ChangeCloseMinMaxBg()
        Catch ex As Exception
            'L.I.D : 6241 
            OM.Common.Func.LogData(ex)
        End Try
    End Sub


End Class
