' Drives the settings window's navigation, captions and saving. Category labels sit on panels
' inside TableLayoutPanel1. ButtonClick picks a category, sets _animatedPanel and turns on
' tmrIncrease or tmrDecrease, whose ticks grow or shrink that panel 25 pixels at a time. Item
' labels call showpanel, which brings one page to the front and restyles the previous item label.
' Each handler sets _selectedlabelimg after showpanel returns, and that image is put back on the
' label when another page is picked. The other routines translate captions for non-English
' languages and store settings, preset and escape messages, and the server address.
Imports NAudio
Imports NAudio.CoreAudioApi
Imports OM.Common.Func
Imports OM.OMDB
Imports OM.OMDB.DTO
Imports OM.User
Imports TortaTro.Common
Imports TortaTro.OMIMClient
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Security
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization
Imports System.Net.Http


Partial Public Class frmSettings
    Inherits OM.Plugin.frmBorder

#Region "Functions/Subs"

    ''' <summary>
    ''' Change the language
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ChangeLanguage()
        Try
            ' With English the designer captions stay as they are. Any other language sends each
            ' caption through ChangeLanguageForText.
            If OM_LANGUAGE.Equals("English") Then
                Exit Sub
            End If
            ' Seven spaces go in front of the navigation item captions, which also carry an image,
            ' so the translated text keeps its offset from that image.
            Dim aftertext As String = "       "

            lblResetFolder.Text = ChangeLanguageForText("Reset")
            ToolTip1.SetToolTip(lblRefreshCusGroup, ChangeLanguageForText("Sync"))
            lblTitle.Text = ChangeLanguageForText(PRODUCT_NAME & " - Preferences")
            chkGenexit.Text = ChangeLanguageForText("Always ask me confirmation, when exit out of Messenger.")
            chkGenpopup.Text = ChangeLanguageForText("Show popup message when a user enters or exits.")
            chkSignOut.Text = ChangeLanguageForText("Sign out of all devices")
            chkStatusPopup.Text = ChangeLanguageForText("Show notification pop-up message for status other than online.")
            chkStartup.Text = ChangeLanguageForText("Load at Windows startup (recommended).")
            chkPath.Text = ChangeLanguageForText("Convert Local path to Network path while Sending messages.")
            ' The translated idle caption is compacted to the checkbox's width and font, because a
            ' translation can be longer than the space the designer gave it.
            chkIdle.Text = CompactString(ChangeLanguageForText("Show my Status as 'Idle' if I'm inactive for"), chkIdle.Width, chkIdle.Font)
            lblCusStatus.Text = ChangeLanguageForText("Custom Status")
            lblcus1.Text = ChangeLanguageForText("Enter Custom Status:")
            lblCus3.Text = ChangeLanguageForText("Reply Message for this Status:")
            lblCus2.Text = ChangeLanguageForText("Chat Window")
            lblEscapeTitle.Text = ChangeLanguageForText("Escape Messages")
            lblEscape2.Text = ChangeLanguageForText("IM Chat window will not open for the below defined messages. Instead, they will be displayed at right bottom screen.")
            lblEscape3.Text = ChangeLanguageForText("Message:")
            lblGeneralTitle.Text = ChangeLanguageForText("General")
            lblIdlemin.Text = ChangeLanguageForText("minutes")
            lblLanguage.Text = ChangeLanguageForText("Language:")
            lblDisplayTitle.Text = ChangeLanguageForText("Display Options")
            lblDisplay3.Text = ChangeLanguageForText("Specify your details.")
            lblDisplayname.Text = ChangeLanguageForText("Display Name:")
            lblGroup.Text = ChangeLanguageForText("Department:")
            lblEmail.Text = ChangeLanguageForText("Email:")
            lblPhone.Text = ChangeLanguageForText("Phone:")
            lbldispPhoto.Text = ChangeLanguageForText("Photo:")
            chkShowPhoto.Text = ChangeLanguageForText("Show Profile Picture in Contacts List")
            chkFavouriteUsers.Text = ChangeLanguageForText("Show My User List Tab")
            chkRecentUsers.Text = ChangeLanguageForText("Show Recent User List Tab")
            lblChatView.Text = ChangeLanguageForText("Chat View")
            chkOfflineUser.Text = ChangeLanguageForText("Show offline users in a separate department")
            lnkChatBackground.Text = ChangeLanguageForText("Background")
            lblWindowView.Text = ChangeLanguageForText("Window View:")
            lblDisplay.Text = aftertext & ChangeLanguageForText("Display Details")
            lblName.Text = aftertext & ChangeLanguageForText("Display Options")
            lblFilter.Text = aftertext & ChangeLanguageForText("Hide Users/Departments")
            lblCustomGroup.Text = aftertext & ChangeLanguageForText("Groups")
            lblMessage.Text = aftertext & ChangeLanguageForText("Messages")
            lblEscmsg.Text = aftertext & ChangeLanguageForText("Escape Messages")
            lblPremsg.Text = aftertext & ChangeLanguageForText("Preset Messages")
            lblRemoteDesktop.Text = aftertext & ChangeLanguageForText("Remote Desktop")
            lblCustomStatus.Text = aftertext & ChangeLanguageForText("Custom Status")
            lblOther.Text = aftertext & ChangeLanguageForText("Other Options")
            lblGeneral.Text = aftertext & ChangeLanguageForText("General")
            lblChat.Text = aftertext & ChangeLanguageForText("Chat")
            lblnetwork.Text = aftertext & ChangeLanguageForText("Network")
            lblLinkserver.Text = aftertext & ChangeLanguageForText("Server Service")
            lblChatTitle.Text = ChangeLanguageForText("Chat")
            chkChatidle.Text = ChangeLanguageForText("Minimize chat window while I'm 'Idle'")
            chkSpellCheck.Text = ChangeLanguageForText("Enable Spell Checker")
            chkClickChat.Text = ChangeLanguageForText("Single click on the user to chat")
            chkAutocopy.Text = ChangeLanguageForText("AutoCopy the selected text in received box to clipboard.")
            lblPopup.Text = ChangeLanguageForText("New Chat window should popup")
            chkBottom.Text = ChangeLanguageForText("Show new messages at the right bottom of the screen.")
            ChkLeaveGC.Text = ChangeLanguageForText("Leave from all Group Chat, while exiting messenger.")
            chkAddOffline.Text = ChangeLanguageForText("Include Offline Users while starting a Group chat")
            chkAutoSwitchNewTab.Text = ChangeLanguageForText("Auto switch to unread chat tab on focus")
            chkSaveLog.Text = ChangeLanguageForText("Don't store chat logs in local")
            lblSaveLogNote.Text = ChangeLanguageForText("(Note: Enabling this, will affect performance & some workings)")
            lnkDownloadLogs.Text = ChangeLanguageForText("Download History")
            chkChatclose.Text = ChangeLanguageForText("Automatically close the chat window, if inactive for")
            lblChatHistory1.Text = ChangeLanguageForText("Chat History default days")
            lblChatTitle.Text = ChangeLanguageForText("Chat")
            lblchatclosemin.Text = ChangeLanguageForText("minutes")
            lblChatRooms.Text = aftertext & ChangeLanguageForText("Chat Rooms")
            lblVideochat.Text = aftertext & ChangeLanguageForText("Video")
            lblvoicechat.Text = aftertext & ChangeLanguageForText("Audio")
            lblSaveSettings.Text = ChangeLanguageForText("Save")
            lblCancelSettings.Text = ChangeLanguageForText("Cancel")
            lblChangePassword.Text = ChangeLanguageForText("Change Password")

            lblVideochat1.Text = ChangeLanguageForText("Video Call")
            gbxvideodev.Text = ChangeLanguageForText("Video Devices")
            lblvcap.Text = ChangeLanguageForText("Capture Format")
            gbxvideocode.Text = ChangeLanguageForText("Video Codec")
            lblvcode.Text = ChangeLanguageForText("Codec")
            lblvquality.Text = ChangeLanguageForText("Quality")
            lblvbit.Text = ChangeLanguageForText("Bit Rate (KBits)")
            lblvbit2.Text = ChangeLanguageForText("0 = VBR")
            Label4.Text = ChangeLanguageForText("Chat Rooms")
            lblStoragefolder.Text = ChangeLanguageForText("Storage Folder")
            lblChangeFolder.Text = ChangeLanguageForText("Change")
            lblOpenFolder.Text = ChangeLanguageForText("Open")
            lblResetFolder.Text = ChangeLanguageForText("Reset")
            lblRecFolderPath.Text = ChangeLanguageForText("Your chat history, settings and received files are stored In this folder.")
            lblCRoom1.Text = "           " & ChangeLanguageForText("Manage Chat Rooms For communication")
            lblFilterTitle.Text = ChangeLanguageForText("Hide Users")
            Label3.Text = ChangeLanguageForText("Hide Departments")
            lblHide1.Text = ChangeLanguageForText("List Of users you wish To hide In your display list.")
            lblHide2.Text = ChangeLanguageForText("List of departments you wish to hide in your display list.")
            lblRemoteDesktop1.Text = ChangeLanguageForText("Remote Desktop")
            lblcolormode.Text = ChangeLanguageForText("Color mode")
            lblUpdateinterval.Text = ChangeLanguageForText("Update Interval")
            chksharecursor.Text = ChangeLanguageForText("Share desktop cursor")
            chkcontrol.Text = ChangeLanguageForText("Allow remote users To control my desktop")
            grbSound.Text = ChangeLanguageForText("Sound Files")
            chkSlogin.Text = ChangeLanguageForText("Login")
            chkSLogout.Text = ChangeLanguageForText("Logout")
            chkMessage.Text = ChangeLanguageForText("Message")
            chkRing.Text = ChangeLanguageForText("Ring")
            chkBuzz.Text = ChangeLanguageForText("Buzz")
            lblRestoreDefault.Text = ChangeLanguageForText("Restore Default")
            lblVoiceChat1.Text = ChangeLanguageForText("Voice Call")
            chkechocancel.Text = ChangeLanguageForText("Enable echo cancellation (remove echo from speakers)")
            grbInput.Text = ChangeLanguageForText("Sound Input Control")
            Label6.Text = ChangeLanguageForText("Input devices")
            label2.Text = ChangeLanguageForText("Voice Activation Level")
            grbOutput.Text = ChangeLanguageForText("Sound Output Control")
            Label7.Text = ChangeLanguageForText("Output devices")
            Label8.Text = ChangeLanguageForText("Master Volume")
            rbtWASAPI.Text = ChangeLanguageForText("Windows Audio Session")
            rdbdsound.Text = ChangeLanguageForText("DirectSound")
            rdbwinmm.Text = ChangeLanguageForText("Windows Standard")
            Label1.Text = ChangeLanguageForText("Gain Input")
            label5.Text = ChangeLanguageForText("Gain Output")
            lblPresetTitle.Text = ChangeLanguageForText("Preset Messages")
            lblPresetMsg1.Text = ChangeLanguageForText("Preset Messages are the user defined messages For Chatting. Build your own preset messages And its relevant shortcut Keys.")
            lblPremsg1.Text = ChangeLanguageForText("Preset Message")
            lblPremsg2.Text = ChangeLanguageForText("Shortcut")
            lblPremsg3.Text = ChangeLanguageForText("Instant Send")
            ' A header's current text is the input for its translation, so these loops expect
            ' headers to still hold their designer text when ChangeLanguage runs.
            For Each Dc As DataGridViewColumn In dgvPremsg.Columns
                Dc.HeaderText = ChangeLanguageForText(Dc.HeaderText)
            Next
            For Each Dc1 As DataGridViewColumn In dgvStatus.Columns
                Dc1.HeaderText = ChangeLanguageForText(Dc1.HeaderText)
            Next

            lblCustomGroup1.Text = ChangeLanguageForText("Groups")
            lblCustomGroup2.Text = "         " & ChangeLanguageForText("Manage your own group Of users For communication")
            lblLSTitle.Text = ChangeLanguageForText("Server Service")
            lblLS2.Text = ChangeLanguageForText("Provide the IP Address where the Server Service is running.")
            lblLinkserver4.Text = ChangeLanguageForText("Server IP Address/Host Name")
            lblvdev.Text = ChangeLanguageForText("Video Capture Device")
            lblmsec.Text = ChangeLanguageForText("msec")
            chkDarkTheme.Text = ChangeLanguageForText("Dark Mode")
            lblTestVoiceChat.Text = ChangeLanguageForText("Test Voice")

        Catch ex As System.Exception
            ' The first caption that throws stops the sequence, and every caption after it keeps
            ' its previous text.
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Buttonclick, it will open panel views or change the backcolor
    ''' </summary>
    ''' <param name="sender">label</param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ButtonClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblOther.Click, lblDisplay.Click, lblMessage.Click, lblnetwork.Click
        ' Besides the four Handles labels, ShowPresetMessagePanel, ShowdisplayPanel and the video
        ' and voice methods call this with a label and Nothing for e. The CType means sender must
        ' be a Label.
        Dim lbl As Label = CType(sender, Label)
        ' While SHOWLOGIN is True, only the Network category responds.
        If SHOWLOGIN = True AndAlso lbl.Name.Equals("lblnetwork") = False Then Exit Sub
        ' The grey 217 backcolor marks the open category. Clicking it again only opens a voice or
        ' video page that was asked for.
        If lbl.BackColor = Color.FromArgb(217, 217, 217) Then
            If lbl.Equals(lblOther) Then ShowRequestedCallPanel()
            Exit Sub
        End If
        ' The open category is marked with the minus image and grey 217. The collapsed look is
        ' add_n with grey 248, as set on flag below.
        lbl.Image = My.Resources.minus
        lbl.BackColor = Color.FromArgb(217, 217, 217)
        _selectedlabelname = lbl.Name
        Try
            ' flag is the category label that was expanded last. Its look is reset to collapsed.
            ' If it is this same label, the method stops after that reset.
            If flag IsNot Nothing Then
                flag.Image = My.Resources.add_n
                flag.BackColor = Color.FromArgb(248, 248, 248)
                If flag.Equals(lbl) Then Exit Sub
            End If
        Catch ex As Exception
            LogData("ButtonClick1", ex)
        End Try
        ' The clicked label's parent is its category panel. Hidden item labels are shown again so
        ' their heights count toward the expanded height.
        Dim pane1 As Panel = CType(lbl.Parent, Panel)
        If lbl.Equals(lblOther) Then
            For Each ctrl As Control In pane1.Controls
                If ctrl.Visible = False Then
                    Select Case ctrl.Name
                        ' Remote desktop, voice and video items are shown only when their ENABLE_
                        ' switches are on. Any other hidden item is always shown.
                        Case lblRemoteDesktop.Name
                            ctrl.Visible = ENABLE_REMOTE_DESKTOP
                        Case lblvoicechat.Name
                            ctrl.Visible = ENABLE_VOICE_CHAT
                        Case lblVideochat.Name
                            ctrl.Visible = ENABLE_VIDEO_CHAT
                        Case Else
                            ctrl.Visible = True
                    End Select
                End If
            Next
        Else
            For Each ctrl As Control In pane1.Controls
                If ctrl.Visible = False Then
                    ctrl.Visible = True
                End If
            Next
        End If
        ' Each category opens its first page. _selectedlabelimg gets that page's plain icon, and
        ' the blue icon goes on the label now shown.
        If lbl.Equals(lblDisplay) Then
            showpanel(pnldisplayoptions, lblName)
            lblName.Image = My.Resources.Display_Details_blue
            _selectedlabelimg = My.Resources.DisplayDetails
        ElseIf lbl.Equals(lblMessage) Then
            showpanel(pnlPreset, lblPremsg)
            lblPremsg.Image = My.Resources.Preset_blue
            _selectedlabelimg = My.Resources.Preset
        ElseIf lbl.Equals(lblVideochat) Then
            showpanel(pnlVideochat, lblVideochat)
            lblVideochat.Image = My.Resources.video_unsel_blue
            _selectedlabelimg = My.Resources.video_unsel
            LoadRDInit(False)
        ElseIf lbl.Equals(lblOther) Then
            ' Other Options opens a requested voice or video page if one is pending, and General
            ' otherwise.
            If Not ShowRequestedCallPanel() Then
                showpanel(pnlGeneral, lblGeneral)
                _selectedlabelimg = My.Resources.General
                lblGeneral.Image = My.Resources.General_blue_1_
            End If
        ElseIf lbl.Equals(lblnetwork) Then
            showpanel(pnlLinkserver, lblLinkserver)
            _selectedlabelimg = My.Resources.ls_s
            lblLinkserver.Image = My.Resources.ls_1__blue
        End If
        ' Each child of TableLayoutPanel1 is cast to Panel, so a child of any other type would
        ' throw here. A clicked panel at 415 shrinks; one at any other height grows and flag
        ' becomes this label.
        For Each pnl As Panel In TableLayoutPanel1.Controls
            If pnl.Equals(pane1) Then
                If pnl.Height = 415 Then
                    ' _animatedPanel is the panel the timers act on. It must be set before the
                    ' timer is enabled.
                    _animatedPanel = pnl
                    tmrIncrease.Enabled = False
                    tmrDecrease.Enabled = True
                Else
                    _animatedPanel = pnl
                    tmrDecrease.Enabled = False
                    tmrIncrease.Enabled = True
                    flag = lbl
                End If
            ElseIf pnl.Height = 25 AndAlso lbl.Equals(lblnetwork) Then
                _animatedPanel = pane1
                tmrDecrease.Enabled = False
                tmrIncrease.Enabled = True
            Else
                ' Every other panel collapses at once with no animation. For example, clicking
                ' Display while Other Options is open snaps the Other panel to 25 and grows the
                ' Display panel tick by tick.
                pnl.Height = 25
            End If
        Next

    End Sub

    ''' <summary>
    ''' Get Total contentheight of the panel
    ''' </summary>
    ''' <param name="parentControl"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetTotChildControlsHeight(ByVal parentControl As Control) As Int16
        ' Adds 11 pixels of margin to each visible child's height. Children of 25, 120 and 40 give
        ' 36 + 131 + 51 = 218. A control reports Visible as False while its parent is hidden, so a
        ' hidden panel sums to 0.
        Dim _totalheight As Int16

        For Each child As Control In parentControl.Controls
            If child.Visible = True Then
                _totalheight += (child.Height + 11) ' +11 for child controls margin(except linklabel) 
            End If
        Next
        Return _totalheight
    End Function

    ''' <summary>
    ''' Increase the panel height
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub increaseheight()
        ' The target height is the total of the visible children. A panel with exactly two
        ' controls gets 5 pixels more.
        Dim actualheight As Int16 = GetTotChildControlsHeight(_animatedPanel)

        If _animatedPanel.Controls.Count = 2 Then
            actualheight += 5
        End If


        ' The panel grows 25 pixels per tick until the next step would pass the target. Then it
        ' snaps to the target and the timer stops. From 25 toward 218 it goes 50, 75 … 200, then
        ' 225 would pass, so 218 is set. A step that lands exactly on the target leaves the timer
        ' on for one more tick, which sets the same height and stops it.
        Dim incheight As Int16 = _animatedPanel.Height + 25
        If incheight > actualheight Then
            _animatedPanel.Height = actualheight
            tmrIncrease.Enabled = False
        Else
            _animatedPanel.Height = incheight
        End If
        RefreshControlHeight()
    End Sub

    ''' <summary>
    ''' Decrease the panel height
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub decreaseheight()
        Dim actualheight As Int16 = GetTotChildControlsHeight(_animatedPanel)

        If _animatedPanel.Controls.Count = 2 Then
            actualheight += 5
        End If

        ' The panel shrinks 25 pixels per tick and never goes below 25, the collapsed height
        ' ButtonClick also uses. From 218 it goes 193 … 43, then 18 would fall below, so 25 is set
        ' and the timer stops.
        Dim decheight As Int16 = _animatedPanel.Height - 25
        If decheight < 25 Then
            _animatedPanel.Height = 25
            tmrDecrease.Enabled = False
        Else
            _animatedPanel.Height = decheight
        End If

    End Sub

    ''' <summary>
    ''' Both timers act on _animatedPanel, so ButtonClick must assign it before enabling either one.
    ''' </summary>
    Private Sub tmrIncrease_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrIncrease.Tick
        increaseheight()
    End Sub

    Private Sub tmrDecrease_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrDecrease.Tick
        decreaseheight()
    End Sub

    ''' <summary>
    ''' Item label handlers call showpanel first and then set _selectedlabelimg. showpanel puts the
    ''' earlier value back on the previous label, so this order makes the value stored here the one
    ''' restored when the user later moves to another page.
    ''' </summary>
    Private Sub lblname_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblName.Click
        showpanel(pnldisplayoptions, lblName)
        _selectedlabelimg = My.Resources.DisplayDetails
    End Sub

    Private Sub lblfilter_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblFilter.Click
        showpanel(pnlHideUser, lblFilter)
        _selectedlabelimg = My.Resources.Filters
    End Sub

    Private Sub lblpremsg_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblPremsg.Click
        showpanel(pnlPreset, lblPremsg)
        _selectedlabelimg = My.Resources.Preset
        ' The preset list is loaded after the page is already in front.
        LoadPresetMessages()

    End Sub

    Public Sub ShowvidPanel()
        ' ShowvideoPanel already sets the video icon through ShowRequestedCallPanel, and the same
        ' image is assigned again here.
        ShowvideoPanel()
        _selectedlabelimg = My.Resources.video_unsel
    End Sub
    Public Sub ShowPresetMessagePanel()
        ' Going through ButtonClick expands the Messages category as well as opening its page. e
        ' is Nothing, which ButtonClick never reads.
        ButtonClick(lblMessage, Nothing)
        _selectedlabelimg = My.Resources.Preset
    End Sub

    Public Sub ShowdisplayPanel()
        ButtonClick(lblDisplay, Nothing)
        _selectedlabelimg = My.Resources.DisplayDetails
    End Sub

    Public Sub ShowvideoPanel()
        ' The request must be set before ButtonClick. That method consumes it through
        ' ShowRequestedCallPanel, either in the already-open branch or the Other Options branch.
        _video = True
        ButtonClick(lblOther, Nothing)
    End Sub

    Public Sub ShowvoicePanel()
        _voice = True
        ButtonClick(lblOther, Nothing)
    End Sub

    ''' <summary>
    ''' _video and _voice are one-shot requests from ShowvideoPanel and ShowvoicePanel: the page
    ''' asked for is opened and the request cleared, so a later plain click on Other Options opens
    ''' General. False when neither was asked for.
    ''' </summary>
    Private Function ShowRequestedCallPanel() As Boolean
        ' Video wins when both requests are set. The voice request then stays pending for the next
        ' click on Other Options.
        If _video Then
            _video = False
            showpanel(pnlVideochat, lblVideochat)
            lblVideochat.Image = My.Resources.video_unsel_blue
            _selectedlabelimg = My.Resources.video_unsel
        ElseIf _voice Then
            _voice = False
            showpanel(pnlVoiceChat, lblvoicechat)
            lblvoicechat.Image = My.Resources.voice_chat1_blue
            _selectedlabelimg = My.Resources.voice_chat1
        Else
            Return False
        End If
        Return True
    End Function

    Private Sub lblCustomStatus_Click(sender As Object, e As EventArgs) Handles lblCustomStatus.Click
        showpanel(PnlCustomStatus, lblCustomStatus)
        _selectedlabelimg = My.Resources.status1
        LoadCustomStatus()
    End Sub

    Private Sub lblEscmsg_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblEscmsg.Click
        showpanel(pnlEscape, lblEscmsg)
        _selectedlabelimg = My.Resources.Escape
        LoadEscapeMessages()
    End Sub

    ''' <summary>
    ''' Show Panel views for some labels
    ''' </summary>
    ''' <param name="pnl"></param>
    ''' <param name="lbl"></param>
    ''' <remarks></remarks>
    Private Sub showpanel(ByVal pnl As Panel, ByVal lbl As Label)
        Try
            ' A running video test, marked by Tag "S", is closed before any page switch. A running
            ' voice test is recognised by its caption matching the translated "Stop Test Voice".
            If lbltestvideo.Tag = "S" Then
                closeTestvideochat()
            End If

            If Not lblTestVoiceChat.Text = ChangeLanguageForText("Stop Test Voice") Then
            Else
                CloseTestVoiceChat()
            End If

            ' A label already blue (20, 99, 158) whose name matches _selectedlabelname is the page
            ' on show, so nothing changes. The test closing above still runs in that case.
            If lbl.ForeColor = Color.FromArgb(20, 99, 158) AndAlso _selectedlabelname.Equals(lbl.Name) Then Exit Sub
            If Not pnl.Visible Then
                pnl.Visible = True
            End If
            _selectedlabelname = lbl.Name
            lbl.ForeColor = Color.FromArgb(20, 99, 158)
            pnl.BringToFront()
            ' The previous label goes back to grey 85 and gets _selectedlabelimg. That field still
            ' holds the image its own handler set after it was selected.
            If _selectedLabel IsNot Nothing Then
                _selectedLabel.ForeColor = Color.FromArgb(85, 85, 85)
                _selectedLabel.Image = _selectedlabelimg
            End If
            _selectedLabel = lbl
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Private Sub lblgeneral_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblGeneral.Click
        showpanel(pnlGeneral, lblGeneral)
        _selectedlabelimg = My.Resources.General
        LoadGeneralOptions()
    End Sub

    Private Sub lblchat_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblChat.Click
        showpanel(pnlchat, lblChat)
        _selectedlabelimg = My.Resources.chat
        LoadChatOptions()
    End Sub

    Private Sub lbllinkserver_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblLinkserver.Click
        showpanel(pnlLinkserver, lblLinkserver)
        _selectedlabelimg = My.Resources.ls_s
    End Sub

    ''' <summary>
    ''' Save Settings to the DB 
    ''' </summary>
    ''' <param name="type"></param>
    ''' <param name="value"></param>
    ''' <remarks></remarks>
    Private Sub SaveSettings(ByVal type As String, ByVal value As String)
        ' Wraps one key/value pair in a Settings DTO for OMDB.SaveSettings. A failure is only
        ' logged, so the caller cannot tell that nothing was saved.
        Try
            Dim objs As New OM.OMDB.DTO.Settings
            objs.Type = type
            objs.Value = value
            OMDB.SaveSettings(objs)
            objs = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Save preset message to DB
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub AddPresetMessageToDB()
        Try
            ' Each grid row is read by position: cell 0 is the message, cell 1 the shortcut and
            ' cell 2 the instant-send value. Cell 2 is passed through ChangeEnglishText before it
            ' is stored.
            For Each row As DataGridViewRow In dgvPremsg.Rows
                Dim objPresetMessage As New OM.OMDB.DTO.PresetMessage
                objPresetMessage.PresetMsg = CStr(row.Cells(0).Value)
                objPresetMessage.ShortcutKey = CStr(row.Cells(1).Value)
                objPresetMessage.InstantSend = ChangeEnglishText(CStr(row.Cells(2).Value))
                OMDB.AddPresetMsg(objPresetMessage)
                objPresetMessage = Nothing
            Next
            ' The cached preset list is set to Nothing before Actions.GetPresetMessages is called,
            ' so the old list is not kept once the new rows are stored.
            CHAT_PRESET_MESSAGES = Nothing
            Actions.GetPresetMessages()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Save escape message to DB
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub AddEscapeMessageToDB()
        Try
            ' Each ListView item's text is stored as one escape message. The cache is then cleared
            ' the same way as for preset messages.
            For Each row As ListViewItem In lsvEscape.Items
                Dim EscapeMsg As New OM.OMDB.DTO.EscapeMessage
                EscapeMsg.EscapeMsg = row.Text
                OMDB.AddEscapeMsg(EscapeMsg)
                EscapeMsg = Nothing
            Next
            CHAT_ESCAPE_MESSAGES = Nothing
            Actions.GetEscapeMessages()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Save Link Server Settings
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SaveLinkServerSettings()
        Try
            ' An empty box gets back the address held in Tag, so saving a blank never replaces the
            ' server address.
            If txtLinkserver.TBox.Text.Trim.Equals("") Then
                txtLinkserver.TBox.Text = CStr(txtLinkserver.Tag)
            End If
            pnlLinkserver.Tag = String.Empty

            ' If the trimmed text equals Tag, the address is unchanged and nothing else runs.
            If txtLinkserver.TBox.Text.Trim.Equals(txtLinkserver.Tag) Then
                Exit Sub
            End If
            ' When connected, the current user's id is kept on frmMain before sign-off.
            If IsConnected() Then
                frmMain.loginuserid = _currentUser.UserId
            End If

            ' The new address is written to the registry and the config before the timer stops,
            ' the client closes and the user is signed off. This order means the address is
            ' already stored when a reconnect runs.
            RegistryHelper.SetValue("Security", RegistryKeyword.LinkserverIP, txtLinkserver.TBox.Text)
            frmMain.EndTimer()
            ConfigHelper.Save(txtLinkserver.TBox.Text)
            frmMain.lblServer.Tag = "S"
            frmMain._xClient.Close()
            frmMain.Signoff()
            ' A reconnect starts only when the registry says the password was saved. Otherwise
            ' none is started here.
            If RegistryHelper.GetValue("Security", RegistryKeyword.SavePassword, False) = True Then
                frmMain._frmlogin.ServerConnect()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' show offline user separately in a same group
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ShowOfflineusersinSameGroup()
        Try
            ' Any open search results are closed first. When the Recent tab is selected and shown,
            ' the list is left alone.
            If frmUsers.dgvFilterUsers.Visible Then frmMain.HideSearch(False, True, False, False)
            If RECENT_TAB_SELECTED AndAlso SHOW_RECENT_USERS Then Exit Sub

            Dim users() As UserInfo = OM.User.UserCollection.GetUsers()
            frmUsers.ClearUsers()
            For Each user As UserInfo In users
                ' The signed-in user's own entry is skipped, so the rebuilt grid lists only other
                ' users before chat rooms are added.
                If user.UserId = ExClient.Client().UserId Then Continue For
                frmUsers.AddUsersToGrid(user, False, True)
            Next
            frmUsers.AddChatRooms()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


#End Region


End Class
