' Decides which plugin screen the main form shows. It covers the PluginImage icons in pnlTools,
' the list form hosted in the right-hand panels, the office wall output plugin, and detail forms,
' which open either as tabs in ICHAT_TABS or as separate top-level windows depending on
' DEFAULTVIEW. Icon highlighting always goes through SetDeselectedIcon, which resets every icon
' before one is marked selected. _pluginList holds the current list form, and a replacement is
' created before the old one is closed and disposed. The right-side plugin name, dock flag and
' splitter widths are persisted through Modcommon.OMDB and the save helpers. Most methods catch
' every exception and log it, and a few swallow it silently.
Imports System.Collections.Generic
Imports System.Data
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Web
Imports OM
Imports OM.Common.Func
Imports OM.Client
Imports OM.Win.Msg
Imports OM.Game
Imports OM.Snip
Imports OM.RD
Imports System.Net.Mail
Imports OM.OMDB
Imports System.Drawing.Drawing2D
Imports OM.Plugin
Imports OM.Delegates
Imports OM.Structs
Imports OM.Database
Imports OM.Packet
Imports OM.Enums
Imports OM.DragDrop
Imports OM.File.OMFile
Partial Public Class frmMain : Inherits frmResize : Implements IPluginHost


#Region "Variables"
#End Region

#Region "Controls"
#End Region

#Region "Function"
    ''' <summary>
    ''' Display Plugin List and Personal message screen
    ''' </summary>
    ''' <param name="pluginName"></param>
    ''' <remarks></remarks>
    Private Sub ShowUsersList(Optional ByVal pluginName As String = "")
        Try
            ' Because the name is cleared here, the condition below hides the search box only when
            ' a list form is already loaded.
            _searchPluginName = String.Empty
            If Not _pluginList Is Nothing OrElse Not String.IsNullOrEmpty(_searchPluginName) Then
                'hide
                If txtSearch.Visible Then
                    HideSearch(True, True, False, False)
                End If
            End If

            ' With a list form loaded, the user filter is hidden. Otherwise a non-empty active
            ' plugin name replaces the caller's argument: ShowUsersList("X") with
            ' _activePluginName "OutputWall" goes on with "OutputWall".
            If Not _pluginList Is Nothing Then
                frmUsers.HideFilterUsers()
            ElseIf (Not _activePluginName Is Nothing AndAlso Not _activePluginName.Equals(String.Empty)) Then
                pluginName = _activePluginName
            End If

            ' Remove Preset Msg in grid and Show Preset msg in menu
            frmUsers.RemoveColumninGrid(0)
            frmUsers.ShowPresetMsgInMenu()
            ' Search controls and the user-list header labels are made visible before the User
            ' icon is selected and the users form is loaded.
            SearchControlsVisibleToggle(True)

            lblArrow.Visible = True
            lblPersonalmsg.Visible = True
            lblPMArrow.Visible = True
            lblUsername.Visible = True
            lblStatus.Visible = True
            lblImgstatus.Visible = True

            ' The users form is loaded into the main area first, and only then is the right-hand
            ' center panel emptied to be refilled below.
            ShowPlugin("User", True)
            frmUsers.FocusUserGrid("")
            pnlRightcenter.Controls.Clear()

            ' With no name given, the fallback is the loaded list form's PluginName, then
            ' GetFirstPluginName. If both are empty, the right side stays empty.
            If String.IsNullOrEmpty(pluginName) Then
                If Not _pluginList Is Nothing Then
                    pluginName = _pluginList.PluginName
                Else
                    pluginName = GetFirstPluginName()
                End If

            End If

            If String.IsNullOrEmpty(pluginName) = False Then
                Dim img As PluginImage
                Dim info2 As PluginInfo
                ' Exit For in every case means at most one action runs, taken on the first
                ' PluginImage that matches.
                For Each item As Control In pnlTools.Controls

                    img = TryCast(item, PluginImage)
                    If img IsNot Nothing Then
                        ' "Information" and "OutputWall" are tested before the per-icon case, so
                        ' for those names the action runs on the first PluginImage reached,
                        ' whichever icon it is.
                        Select Case pluginName
                            Case "Information"
                                SetDeselectedIcon()
                                CType(item, PluginImage).SetSelectedImage(Nothing)
                                LoadForms(FrmType.Information, True, False)
                                Exit For
                            Case "OutputWall"
                                ShowPlugin(pluginName)
                                Exit For
                            ' This case matches the icon whose own PluginName equals the requested
                            ' name. Its Tag must hold a PluginInfo, or CType throws and the outer
                            ' Catch silently ends the method.
                            Case img.PluginName
                                info2 = CType(item.Tag, PluginInfo)
                                SetDeselectedIcon()
                                CType(item, PluginImage).SetSelectedImage(Nothing)
                                ShowListRightSideScreen(img.PluginName, info2, False, False)
                                Exit For
                        End Select
                    End If
                Next
            End If

            ' Set only when nothing above threw, since it sits inside the Try.
            CURRENTMAIN_FORM = frmUsers

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Maps a clicked control to its PluginImage: the icon itself, or the parent of an inner
    ''' PictureBox or Label. The exact GetType match means a subclass of those types selects
    ''' nothing, although every icon has still been reset.
    ''' </summary>
    Private Sub SetSelectedIcon(ByVal sender As Object)
        Try
            Dim img As PluginImage = Nothing
            SetDeselectedIcon()
            Select Case sender.GetType()
                Case GetType(PluginImage)
                    img = CType(sender, PluginImage)
                Case GetType(PictureBox)
                    img = CType(CType(sender, PictureBox).Parent, PluginImage)
                Case GetType(Label)
                    img = CType(CType(sender, Label).Parent, PluginImage)
            End Select
            If Not img Is Nothing Then
                img.SetSelectedImage(Nothing)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Marks the icon titled exactly "User" as selected and every other PluginImage as normal, in a
    ''' single pass.
    ''' </summary>
    Private Sub SetUserAsSelected()
        Try
            Dim item As Control
            Dim img As PluginImage
            For Each item In pnlTools.Controls
                If item.GetType.Equals(GetType(PluginImage)) Then
                    img = CType(item, PluginImage)
                    If Not String.IsNullOrEmpty(img.Title) AndAlso img.Title.Equals("User") Then
                        img.SetSelectedImage(Nothing)
                    Else
                        img.SetNormalImage()
                    End If
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Puts every PluginImage in the tool panel back to its normal image. Other control types are
    ''' skipped by the exact type test.
    ''' </summary>
    Private Sub SetDeselectedIcon()
        Try
            Dim item As Control
            For Each item In pnlTools.Controls
                If item.GetType.Equals(GetType(PluginImage)) Then
                    CType(item, PluginImage).SetNormalImage()
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Show the settings form on the Display page
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ShowSettingsPlugin(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            ShowSettingsForm("Display", False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Order: highlight the clicked icon, load the information form, hide search, then open the
    ''' right-side plugin area by calling its expander's click handler when that area is collapsed.
    ''' </summary>
    Private Sub ShowInformation(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            SetSelectedIcon(sender)
            LoadForms(FrmType.Information, True, False)
            If txtSearch.Visible Then
                HideSearch(False, True, False, False)
            End If
            If Not Modcommon.IS_EXPAND_RIGHT_SIDE_PLUGIN Then
                lblExpandRightPlugins_Click(Nothing, Nothing)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Acts only on a right-button click. The sender's parent control name is the plugin key,
    ''' resolved late-bound because sender is Object. Errors are swallowed without logging.
    ''' </summary>
    Private Sub RefreshPlugin(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Try
            If e.Button = System.Windows.Forms.MouseButtons.Right Then
                Dim pName As String = sender.parent.name
                Dim rs As OutputPlugin = GetPlugin(pName)
                If Not rs Is Nothing Then
                    rs.RefreshUrl()
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Three outcomes. With no loaded plugin but an existing standalone one, the standalone wall
    ''' opens and the method stops. With a loaded plugin that is top-level, its output window is
    ''' shown, AddWallPostNotify gets 0 and the method stops. Otherwise the plugin is embedded
    ''' through the Control overload.
    ''' </summary>
    Public Sub ShowServerPlugin(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim pluginName As String = sender.parent.name
            Dim rs As OutputPlugin = GetPlugin(pluginName)
            If rs Is Nothing Then
                If CheckExistsStandAlonePlugin(pluginName) Then
                    OpenWallStandAlonePlugin(pluginName, False)
                    Exit Sub
                End If
            Else
                If rs.TopLevel Then
                    rs.ShowOutputWindow()
                    AddWallPostNotify(0)
                    Exit Sub
                End If
            End If
            ' The icon container (the sender's parent) is passed on, and its Name picks the case
            ' in the Control overload.
            ShowServerPlugin(sender.parent)
            If Not Modcommon.IS_EXPAND_RIGHT_SIDE_PLUGIN Then
                lblExpandRightPlugins_Click(Nothing, Nothing)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' An unknown name exits without touching the icons. Only "User" and "OutputWall" do more than
    ''' highlight their icon.
    ''' </summary>
    Public Sub ShowPlugin(ByVal name As String, Optional rightside As Boolean = False)
        Try

            Dim item As Control = GetControlFromPluginTools(name)
            If item Is Nothing Then Exit Sub
            SetSelectedIcon(item)
            Select Case name
                Case "User"
                    _searchPluginName = String.Empty
                    LoadForms(FrmType.Users, True, rightside)
                Case "OutputWall"
                    ShowServerPlugin(item)
                    ShowMainWindow()
            End Select
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Maps the form type to a plugin key ("OutputWall", "OutputDesk", "Task"); any other FrmType
    ''' leaves the key Nothing. The key becomes both the active and the search plugin name.
    ''' </summary>
    Private Sub OpenServerPlugin(ByVal fType As FrmType, Optional ByVal focusList As Boolean = True)
        Try
            Dim pName As String = Nothing
            Select Case fType
                Case FrmType.OfficeWall
                    pName = "OutputWall"
                Case FrmType.Desk
                    pName = "OutputDesk"
                Case FrmType.OutputTask
                    pName = "Task"
            End Select
            Me._activePluginName = pName
            Me._searchPluginName = pName

            Dim rs As OutputPlugin = GetPlugin(pName)
            ' A new instance is created here only for OfficeWall. An already registered plugin
            ' instead gets AddSeverPluginBottomNotify called with 0.
            If rs Is Nothing Then
                Select Case fType
                    Case FrmType.OfficeWall
                        rs = New OfficeWall
                End Select
                AddPlugin(pName, rs)
            Else
                AddSeverPluginBottomNotify(pName, 0)
            End If
            ' A collapsed right panel of stcCenter means the plugin takes the main area; otherwise
            ' it goes to the right panel.
            If stcCenter.Panel2Collapsed Then
                ChangeMainForm(rs, False)
            Else
                ChangeRightForm(rs)
            End If
            Select Case fType
                Case FrmType.OfficeWall
                    ' The wall is loaded only after it has been placed in its host panel.
                    CType(rs, OfficeWall).LoadWall(True, "")

            End Select
            If focusList Then
                rs.Focus()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing when there is no OutputWall icon. A wall already floating as a top-level window
    ''' is reopened through OpenPlugin instead of being embedded again.
    ''' </summary>
    Public Sub ShowWall(ByVal chatKey As String)
        Try
            Dim item As Control = GetControlFromPluginTools("OutputWall")
            If item Is Nothing Then
                Exit Sub
            End If
            Dim rs As OutputPlugin = GetPlugin("OutputWall")
            If Not rs Is Nothing AndAlso rs.TopLevel Then
                rs.OpenPlugin()
                Exit Sub
            End If
            ShowServerPlugin(item)
            ShowMainWindow()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ShowServerPlugin(ByVal wallControl As Control)
        ' Layout is suspended so the panel changes apply together. ResumeLayout sits outside the
        ' Try, so it runs even after a logged exception.
        Me.SuspendLayout()
        Try
            ShowToolsBox(True)
            Me.SetSelectedIcon(wallControl)

            Select Case wallControl.Name
                Case "OutputWall"
                    ' OutputWall is remembered as the right-side plugin only while the right panel
                    ' is showing.
                    If Not stcCenter.Panel2Collapsed Then
                        SaveRightSidePlugin("OutputWall")
                    End If
                    LoadForms(FrmType.OfficeWall, True, False)
                    lblPluginTitle.Text = ChangeLanguageForText("Office Wall")
            End Select
            If txtSearch.Visible Then
                HideSearch(False, True, False, False)
            End If
        Catch ex As Exception
            LogData(ex)

        End Try
        Me.ResumeLayout()
    End Sub

    Private Sub SaveRightSidePlugin(ByVal pluginName As String)
        Try
            ' Stored under the settings key "RightSidePluginName", the same key
            ' ShowListRightSideScreen writes.
            Modcommon.OMDB.SaveSettingstoDB("RightSidePluginName", pluginName)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SaveIsDockRight(ByVal val As Boolean)
        Try
            ' CStr of a Boolean stores the text "True" or "False".
            Modcommon.OMDB.SaveSettingstoDB("IsDockRight", CStr(val))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Function GetlastPluginInfo(ByVal listClassName As String) As PluginInfo
        ' Returns the first plugin whose ListingClassName equals the argument, or Nothing. Entries
        ' with no listing class never match, and with duplicates the order of _plugins decides.
        Return _plugins.Where(Function(i) Not i.ListingClassName Is Nothing AndAlso i.ListingClassName = listClassName).FirstOrDefault
    End Function

    Public Function GetPluginInfo(ByVal detailClassName As String) As PluginInfo
        ' Same lookup as GetlastPluginInfo, but keyed on DetailClassName.
        Return _plugins.Where(Function(i) Not i.DetailClassName Is Nothing AndAlso i.DetailClassName = detailClassName).FirstOrDefault
    End Function

    Private Sub ShowListScreen(ByVal pInfo As PluginInfo, Optional ByVal focusList As Boolean = True)
        Try
            ' Exits when the plugin has no list form, or when the loaded list form is already of
            ' that type. The comparison uses the full type name from GetType().ToString(), so
            ' ListingClassName must be namespace-qualified.
            If pInfo.ListingClassName Is Nothing Then Exit Sub
            If Not _pluginList Is Nothing AndAlso _pluginList.GetType().ToString() = pInfo.ListingClassName Then Exit Sub
            ' The new form is created before the old one is disposed, so a failed creation or a
            ' wrong type leaves the current list form in place.
            Dim frm As OM.Plugin.List = TryCast(CreateInstance(pInfo.AssemblyPath, pInfo.ListingClassName), OM.Plugin.List)
            If frm Is Nothing Then Exit Sub
            If Not _pluginList Is Nothing Then
                _pluginList.Close()
                _pluginList.Dispose()
                _pluginList = Nothing
            End If
            _pluginList = frm

            frm.Dock = DockStyle.Fill
            ' TopLevel must be False before a Form can be added to another control's collection;
            ' WinForms throws otherwise.
            frm.TopLevel = False
            frm.Init(Me, DEFAULTVIEW, FILE_PATH)
            frm.Show()
            pnlRightfrm.Controls.Clear()
            pnlRightfrm.Controls.Add(frm)
            If focusList Then _pluginList.RaiseEvent_FocusList()
            If txtSearch.Visible Then HideSearch(True, True, False, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ShowListRightSideScreen(ByVal pluginName As String, ByVal pInfo As PluginInfo, Optional ByVal focusList As Boolean = True, Optional ByVal isManual As Boolean = False)
        Try
            ' A manual open expands the right-side plugin area first.
            If isManual Then
                If Not Modcommon.IS_EXPAND_RIGHT_SIDE_PLUGIN Then
                    lblExpandRightPlugins_Click(Nothing, Nothing)
                End If
            End If

            If pInfo.ListingClassName Is Nothing Then Exit Sub
            ' The plugin name is saved even when the method then exits because that list is
            ' already showing.
            SaveRightSidePlugin(pluginName)
            'Fix form open twice
            Dim mName() As String = pInfo.ListingClassName.Split(".")
            Dim cName As String = String.Empty
            If Not CURRENTRIGHT_FORM Is Nothing Then
                cName = CURRENTRIGHT_FORM.GetType().ToString()
            End If

            ' For example, with ListingClassName "A.B.ListForm" and a right form of type
            ' A.B.ListForm already showing, nothing is reloaded.
            If cName = pInfo.ListingClassName Then Exit Sub

            Dim frm As OM.Plugin.List
            frm = _pluginList
            ' An existing _pluginList of the matching type (loaded elsewhere) is reused. Otherwise
            ' a new one is created, and the old one is disposed only after creation succeeds.
            If _pluginList Is Nothing OrElse pInfo.ListingClassName <> _pluginList.GetType().ToString() Then
                frm = TryCast(CreateInstance(pInfo.AssemblyPath, pInfo.ListingClassName), OM.Plugin.List)
                If frm Is Nothing Then Exit Sub
                If Not _pluginList Is Nothing Then
                    _pluginList.Close()
                    _pluginList.Dispose()
                    _pluginList = Nothing
                End If
            End If
            _pluginList = frm
            CURRENTRIGHT_FORM = frm

            frm.Dock = DockStyle.Fill
            frm.TopLevel = False
            ' Init runs on every call, including when the existing list form is reused.
            frm.Init(Me, DEFAULTVIEW, FILE_PATH)
            frm.Show()
            pnlRightcenter.Controls.Clear()
            ' The title moves to lblPluginTitle and the form's own title is hidden.
            lblPluginTitle.Text = ChangeLanguageForText(frm.PluginName)
            frm.RaiseEvent_HideTitle()
            pnlRightcenter.Controls.Add(frm)

            If focusList Then _pluginList.RaiseEvent_FocusList()
            If txtSearch.Visible Then HideSearch(True, True, False, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub RemovePluginDetailHandler()

    End Sub

    ''' <summary>
    ''' Builds the detail form from the plugin's assembly path and detail class name. TryCast gives
    ''' Nothing when the object is not OM.Plugin.Details. isTryToChat and isBlink are always False
    ''' from here.
    ''' </summary>
    Public Sub ShowDetailScreen(ByVal pInfo As PluginInfo, ByVal userKey As String, ByVal tag As String)
        Try
            If pInfo.DetailClassName Is Nothing Then Exit Sub
            RemovePluginDetailHandler()
            Dim dtl As OM.Plugin.Details = TryCast(CreateInstance(pInfo.AssemblyPath, pInfo.DetailClassName), OM.Plugin.Details)
            ShowDetailScreen(dtl, userKey, tag, False, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ShowDetailScreen(ByVal pInfo As PluginInfo, ByVal userKey As String, ByVal tag As String, ByVal arg1 As String)
        Try
            If pInfo.DetailClassName Is Nothing Then Exit Sub
            RemovePluginDetailHandler()
            ' Like the overload above, but arg1 is passed on to CreateInstance as an extra
            ' argument.
            Dim dtl As OM.Plugin.Details = TryCast(CreateInstance(pInfo.AssemblyPath, pInfo.DetailClassName, arg1), OM.Plugin.Details)
            ShowDetailScreen(dtl, userKey, tag, False, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ShowDetailScreen(ByVal frm As OM.Plugin.Details, Optional ByVal userKey As String = "", Optional ByVal tag As String = "", Optional ByVal isTryToChat As Boolean = False, Optional ByVal isBlink As Boolean = False)
        Try
            ' DEFAULTVIEW True opens details as tabs in ICHAT_TABS; False opens separate top-level
            ' windows. In window mode, an already existing form for this tag ends the call here.
            If Modcommon.DEFAULTVIEW = False AndAlso CheckFormExists(frm, tag) Then Exit Sub
            ' Captured before any window change and used at the end to decide whether the chat
            ' panel is expanded.
            Dim isMainChatVisible = IsActiveMainWindow()
            ' In tab mode, when the main window is not active and the chat panel is collapsed, the
            ' window is un-minimized and the chat panel shown so the new tab has a visible host.
            If Modcommon.DEFAULTVIEW AndAlso isMainChatVisible = False AndAlso stcMain.Panel2Collapsed Then
                If WindowState = FormWindowState.Minimized Then SetMinSize(False)
                HideChatPanel(False)
            End If

            RemovePluginDetailHandler()
            Dim dtl As OM.Plugin.Details = TryCast(frm, OM.Plugin.Details)
            If dtl Is Nothing Then Exit Sub
            frm.Text = dtl.Text
            dtl.Dock = DockStyle.Fill

            If Not String.IsNullOrEmpty(tag) Then dtl.Tag = tag
            ' Captured before any Show call and passed to ChangeWindowStateAfterShow in the
            ' window-state branches.
            Dim handle As Integer = GetForegroundwindowHandle()


            If DEFAULTVIEW Then
                ' The splitter layout is applied only when the first tab is about to be added.
                If ICHAT_TABS.GetTabPagesCount() = 0 Then
                    SetSplitterDistance()
                End If

                dtl.Init(Me, _pluginList, DEFAULTVIEW, FILE_PATH, userKey)
                dtl.TopLevel = False

                ICHAT_TABS.AddNewTab(dtl, isTryToChat, isBlink)

            Else
                ' Setting TopLevel is wrapped on its own, so a failure is logged under
                ' "ShowDetailScreen1" and the window setup continues.
                Try
                    dtl.TopLevel = True
                Catch ex As Exception
                    LogData("ShowDetailScreen1", ex)
                End Try

                dtl.showborder(DEFAULTVIEW, ChangeLanguageForText(dtl.Text))

                ' Reminder windows are fixed at a 450x300 minimum and size. Other non-chat windows
                ' get a 450x400 minimum and a 450x500 size. Chat windows keep their own size.
                If dtl.Text.Contains("Reminder") Then
                    dtl.MinimumSize = New Size(450, 300)
                    dtl.Size = New Size(450, 300)
                ElseIf IsChatWindow(dtl) = False Then
                    dtl.MinimumSize = New Size(450, 400)
                    dtl.Size = New Size(450, 500)
                End If

                ' The window starts at the main form's location and is then moved by
                ' AdjustFormPosition. Init runs only after sizing and positioning in this mode.
                dtl.StartPosition = FormStartPosition.Manual
                dtl.Location = Me.Location
                AdjustFormPosition(dtl)

                dtl.Init(Me, _pluginList, DEFAULTVIEW, FILE_PATH, userKey)
            End If
            If IsChatWindow(dtl) OrElse dtl.TaskbarNotification Then
                ' The "- Chat" suffix in the title is replaced with its translated word.
                dtl.lblTitle.Text = dtl.lblTitle.Text.Replace("- Chat", "- " & ChangeLanguageForText("Chat"))

                Dim argsF As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(dtl, dtl.Key)

                ' Plain-open path: not blinking, not a taskbar notification, and no default
                ' message in the chat arguments.
                If isBlink = False AndAlso dtl.TaskbarNotification = False AndAlso argsF.DefaultMessage Is Nothing Then


                    ' One-to-one frmChat windows (not group chats, not chat rooms), or any chat
                    ' whose arguments say Open, are shown directly. All others go through
                    ' ChangeWindowState.
                    If (dtl.GetType.Equals(GetType(frmChat)) AndAlso Not argsF.IsGroupChat AndAlso Not argsF.IsChatRoom) OrElse argsF.Open Then
                        ' In tab mode with the main window hidden, the main window is shown
                        ' without focus according to CHAT_POPUP, compared case-insensitively
                        ' through ToUpper.
                        If DEFAULTVIEW AndAlso Me.Visible = False Then
                            ' A negative X or Y location is reset by SetWindowSize first.
                            If Me.Location.X < 0 OrElse Me.Location.Y < 0 Then
                                SetWindowSize()
                            End If


                            If CHAT_POPUP.ToUpper.Equals("In Minimized State".ToUpper) Then
                                ExShowWindow(Me.Handle, AppWinStyle.MinimizedNoFocus)
                            ElseIf CHAT_POPUP.ToUpper.Equals("Non-Disturb Display".ToUpper()) Then
                                ' A user who is not Busy gets a minimized window. A Busy user gets
                                ' a normal window only when IDLECOUNT is within both bounds,
                                ' inclusive: with bounds 5 and 10, IDLECOUNT 7 shows normal and 12
                                ' stays minimized.
                                Dim u = User.UserServices.GetCurrentUser()
                                If u.UserStatus <> User.UserStatus.Busy Then
                                    ExShowWindow(Me.Handle, AppWinStyle.MinimizedNoFocus)
                                Else
                                    If IDLECOUNT >= NON_DISTURB_MINIMUM_TIME AndAlso IDLECOUNT <= NON_DISTURB_MAXIMUM_TIME Then
                                        ExShowWindow(Me.Handle, AppWinStyle.NormalNoFocus)
                                    Else
                                        ExShowWindow(Me.Handle, AppWinStyle.MinimizedNoFocus)
                                    End If
                                End If
                            Else
                                ExShowWindow(Me.Handle, AppWinStyle.NormalNoFocus)
                            End If
                            Me.Visible = True
                        End If
                        ' Show is skipped on a disposed form, since showing one throws
                        ' ObjectDisposedException.
                        If dtl.IsDisposed = False Then
                            dtl.Show()
                            dtl.BringToFront()
                        End If

                    Else
                        ' The window state is changed before Show, and the after-show adjustment
                        ' runs only while _xClient.IsActive.
                        ChangeWindowState(dtl)
                        dtl.Show()
                        If _xClient.IsActive Then
                            ChangeWindowStateAfterShow(dtl, handle)
                        End If
                    End If

                Else
                    ChangeWindowState(dtl)
                    dtl.Show()
                    If _xClient.IsActive Then
                        ChangeWindowStateAfterShow(dtl, handle)
                    End If
                End If


            Else
                ' AndAlso binds tighter than OrElse, so this reads as (window mode and blinking
                ' and a desk window) or a new-mail window. New-mail windows take this path in
                ' either view.
                If DEFAULTVIEW = False AndAlso isBlink AndAlso IsDeskWindow(dtl) OrElse IsNewMailWindow(dtl) Then
                    ChangeWindowState(dtl)
                    dtl.Show()
                    If _xClient.IsActive Then
                        ChangeWindowStateAfterShow(dtl, handle)
                    End If
                Else
                    dtl.Show()
                End If
            End If

            ' Raised once after whichever Show path ran.
            dtl.RaiseAfterShown()

            If DEFAULTVIEW Then
                ' The chat panel is expanded again only if the main window was active when the
                ' call began.
                If isMainChatVisible Then ExpandChatPanel()
            End If

        Catch ex As Exception
            LogData("ShowDetailScreen", ex)
        End Try
    End Sub

    ''' <summary>
    ''' No-op outside DEFAULTVIEW or when the chat panel is already expanded.
    ''' </summary>
    Public Sub ExpandChatPanel()
        Try
            If Not DEFAULTVIEW Then Exit Sub
            If stcMain.Panel2Collapsed Then
                HideChatPanel(False)
                SetMinSize()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Call this method for show default
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetSplitterDistance()
        Try
            ' The left panel minimum is 350 less the horizontal padding: padding 5 and 5 gives
            ' 340.
            stcMain.Panel1MinSize = 350 - (Me.Padding.Left + Me.Padding.Right)
            SetMainSplitterDistance()
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Call this method for optimize
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SaveSplitterDistance()
        Try
            ' Stores the splitter distance plus the padding, undoing the offset above: 340 + 10
            ' saves 350. A sum above 32767 overflows CShort, and the exception is ignored.
            SaveWindowWidth(CShort(stcMain.SplitterDistance + (Me.Padding.Left + Me.Padding.Right)))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub SetAndSaveCenterSplitterDistance()
        Try
            ' Set before save, so the stored value reflects the new distance.
            SetCenterSplitterDistance()
            SaveCenterSplitterDistance()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SaveCenterSplitterDistance()
        Try
            ' Saves the width to the right of the center splitter: a form width of 1000 with the
            ' splitter at 700 stores 300. Any exception, including a CShort overflow, is ignored.
            SaveCenterSplitterWidth(CShort(Me.Width - stcCenter.SplitterDistance))
        Catch ex As Exception
        End Try
    End Sub
#End Region

End Class
