' Sets up the preferences window and tears it down again. Load attaches the handlers for the inner
' combo and text boxes, fills the fixed combo choices and the language list, and picks the opening
' panel from the global SHOW* flags. It then runs the option loaders and, behind feature flags,
' the remote desktop, voice and video loaders. FormClosed detaches most of those handlers, stops
' the test chats and clears SHOWLOGIN. VideoDeviceRec fills the camera and sound device combos
' from the dictionaries on OM.RD.RemoteDesktop. picvideo paints the shared RemoteDesktop.VideoBmp
' whenever SendLocalVideoImg invalidates it.
Imports OM.Common
Imports OM.User
Imports OM.OMDB
Imports OM.OMDB.DTO

Imports System.IO
Imports System.Resources
Imports System.ComponentModel
Imports System.IO.Directory
Imports System.IO.IsolatedStorage
Imports System.Net.NetworkInformation

Imports System.IO.File
Imports System.Drawing.Imaging
Imports System.Net.Mail

Imports Microsoft.Win32

Imports OM.UserControls
Imports OM.Utilities
Imports OM.Chat
Imports OM.MenuMaker
Imports TortaTro.MyClass
Imports System.Net.Sockets

Imports AxWMPLib

Partial Public Class frmSettings
    Inherits OM.Plugin.frmBorder

    Private _selectedlabelname As String = ""
    ''' <summary>
    ''' Holds the icon of the panel label currently selected; Load replaces it in each panel-routing
    ''' branch, and this default matches the plain display-options branch.
    ''' </summary>
    Private _selectedlabelimg As Bitmap = My.Resources.DisplayDetails
    Private _video As Boolean = False
    Private _voice As Boolean = False
    Private _masterVolumnTrackbarMouseDown As Boolean = False
    Private _masterVolumnTrackbarScrolling As Boolean = False
    Private _activationLevelTrackbarMouseDown As Boolean = False
    Private _activationLevelTrackbarScrolling As Boolean = False
    Private _isLoadRDSettings As Boolean = False

    ''' <summary>
    ''' Double buffering is turned on for the form, for every child control in one call, and again
    ''' for the settings container, grids, combos and panels one by one to cut flicker on redraw.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Me.DoubleBuffered = True
        Moddoublebuffer.DoubleBufferedToAllControls(Me)
        Moddoublebuffer.DoubleBuffered(stcSettings)
        Moddoublebuffer.DoubleBuffered(dgvStatus)
        Moddoublebuffer.DoubleBuffered(dgvPremsg)
        Moddoublebuffer.DoubleBuffered(cbointerval)
        Moddoublebuffer.DoubleBuffered(cbocolormode)
        Moddoublebuffer.DoubleBuffered(gbxvideodev)
        Moddoublebuffer.DoubleBuffered(gbxvideocode)
        Moddoublebuffer.DoubleBuffered(pctPhoto)
        Moddoublebuffer.DoubleBuffered(PnlButton)
        Moddoublebuffer.DoubleBuffered(pnlchat)
        Moddoublebuffer.DoubleBuffered(PnlCustomStatus)
        Moddoublebuffer.DoubleBuffered(pnldisp1)
        Moddoublebuffer.DoubleBuffered(pnlEscape)
        Moddoublebuffer.DoubleBuffered(pnlGeneral)
        Moddoublebuffer.DoubleBuffered(PnlleftSettings)
        Moddoublebuffer.DoubleBuffered(pnlLinkserver)
        Moddoublebuffer.DoubleBuffered(pnlMsg1)
        Moddoublebuffer.DoubleBuffered(pnlNetworkk)
        Moddoublebuffer.DoubleBuffered(pnlOther)
        Moddoublebuffer.DoubleBuffered(pnlPreset)
        Moddoublebuffer.DoubleBuffered(pnlRemoteDesktop)
        Moddoublebuffer.DoubleBuffered(pnlVoiceChat)
        Moddoublebuffer.DoubleBuffered(pnlVideochat)
        Moddoublebuffer.DoubleBuffered(PnlChatRooms)
        Moddoublebuffer.DoubleBuffered(PnlCustomGroup)
        Moddoublebuffer.DoubleBuffered(pnlHideUser)
        Moddoublebuffer.DoubleBuffered(pnldisplayoptions)
    End Sub

#Region "Form Events"

    ''' <summary>
    ''' Detaches the handlers that Load attached to the inner CBox, Nbox and TBox controls, then
    ''' shuts down the test chats and the theme chooser; any exception is logged so closing always
    ''' completes.
    ''' </summary>
    Private Sub frmSettings_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Try
            RemoveHandler cbointerval.Nbox.ValueChanged, New System.EventHandler(AddressOf Me.cbointerval_ValueChanged)
            RemoveHandler cbointerval.Nbox.KeyPress, New System.Windows.Forms.KeyPressEventHandler(AddressOf Me.cbointerval_KeyPress)
            RemoveHandler cboWindowView.CBox.SelectionChangeCommitted, AddressOf Me.cboWindowView_SelectionChangeCommitted
            RemoveHandler cboChatView.CBox.SelectionChangeCommitted, AddressOf Me.cboChatView_SelectionChangeCommitted
            RemoveHandler cbovdev.CBox.SelectedIndexChanged, AddressOf Me.cbovdev_SelectedIndexChanged
            RemoveHandler cbovcap.CBox.SelectedIndexChanged, AddressOf Me.cbovcap_SelectedIndexChanged
            RemoveHandler cbocolormode.CBox.SelectionChangeCommitted, AddressOf Me.cbocolormode_SelectionChangeCommitted
            RemoveHandler cboChatHistory.CBox.SelectionChangeCommitted, AddressOf Me.cboChatHistory_SelectionChangeCommitted
            RemoveHandler cboPopup.CBox.SelectionChangeCommitted, AddressOf Me.cboPopup_SelectionChangeCommitted
            RemoveHandler cboLanguage.CBox.SelectionChangeCommitted, AddressOf Me.cboLanguage_SelectionChangeCommitted
            RemoveHandler cboSndinput.CBox.SelectionChangeCommitted, AddressOf Me.cboSndinput_SelectionChangeCommitted
            RemoveHandler cboSndoutput.CBox.SelectionChangeCommitted, AddressOf Me.cboSndoutput_SelectionChangeCommitted
            RemoveHandler cboMessageOutputDevices.CBox.SelectionChangeCommitted, AddressOf cboMessageOutputDevices_SelectionChangeCommitted
            RemoveHandler cboIdle.CBox.SelectionChangeCommitted, AddressOf cboIdle_SelectionChangeCommitted
            RemoveHandler cbochatclose.CBox.SelectionChangeCommitted, AddressOf cboChatClose_SelectionChangeCommitted
            RemoveHandler txtLinkserver.TBox.TextChanged, AddressOf Me.txtLinkserver_TextChanged
            RemoveHandler txtReceivedFolderPath.TBox.TextChanged, AddressOf Me.txtReceivedFolderPath_TextChanged
            RemoveHandler txtEmail.TBox.TextChanged, AddressOf Me.txtemail_TextChanged
            RemoveHandler txtPhone.TBox.TextChanged, AddressOf Me.txtphone_TextChanged
            RemoveHandler txtEmail.TBox.LostFocus, AddressOf Me.txtEmail_LostFocus
            RemoveHandler txtLogin.TBox.TextChanged, AddressOf Me.SoundFiles_TextChanged
            RemoveHandler txtLogout.TBox.TextChanged, AddressOf Me.SoundFiles_TextChanged
            RemoveHandler txtMessage.TBox.TextChanged, AddressOf Me.SoundFiles_TextChanged
            RemoveHandler txtRing.TBox.TextChanged, AddressOf Me.SoundFiles_TextChanged
            RemoveHandler txtBuzz.TBox.TextChanged, AddressOf Me.SoundFiles_TextChanged

            ' Test video and voice sessions are stopped before stcSettings is disposed, so they no
            ' longer touch controls that are going away.
            closeTestvideochat()
            CloseTestVoiceChat()
            ' SHOWLOGIN is cleared so the next Load does not route straight to the link server
            ' panel again.
            SHOWLOGIN = False
            stcSettings.Dispose()
            ' _chooseTheme is only closed when it was created; without the null check, closing a
            ' form that never opened the chooser would throw into the catch.
            If _chooseTheme IsNot Nothing Then
                _chooseTheme.Close()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Escape clears SHOWLOGIN and closes the form; e.Handled is set for every key, not only for
    ''' Escape.
    ''' </summary>
    Private Sub frmSettings_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then 'Close
            SHOWLOGIN = False
            Me.Close()
        End If
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Only invalidates picvideo; the frame is drawn later by picvideo_Paint from the shared
    ''' RemoteDesktop.VideoBmp, so callers just need to call this after a new frame is stored.
    ''' </summary>
    Public Sub SendLocalVideoImg()
        Try
            picvideo.Invalidate()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Stretches the shared bitmap over the whole picture box, scaled to its current width and
    ''' height; while VideoBmp is Nothing the box stays blank.
    ''' </summary>
    Private Sub picvideo_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picvideo.Paint
        Try
            If OM.RD.RemoteDesktop.VideoBmp IsNot Nothing Then
                e.Graphics.DrawImage(OM.RD.RemoteDesktop.VideoBmp, 0, 0, picvideo.Width, picvideo.Height)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Check VideoDevices Capabilities"

    ''' <summary>
    ''' Fills the camera list and both sound device lists, restores the saved camera choice, and
    ''' selects the first sound input and output; layout is suspended on the three combos until all
    ''' items are in.
    ''' </summary>
    Public Sub VideoDeviceRec()
        Try
            cboSndinput.SuspendLayout()
            cboSndoutput.SuspendLayout()
            cbovdev.SuspendLayout()

            Try
                Dim s As VideochatOptions
                ' The video device group is enabled only when at least one camera is known; each
                ' entry becomes an ItemData pairing the dictionary value with its string key.
                If OM.RD.RemoteDesktop.VideoDevices.Count > 0 Then
                    If gbxvideodev.Enabled = False Then gbxvideodev.Enabled = True
                    For Each key As String In OM.RD.RemoteDesktop.VideoDevices.Keys
                        cbovdev.CBox.Items.Add(New ItemData(OM.RD.RemoteDesktop.VideoDevices(key), key))
                    Next

                Else
                    gbxvideodev.Enabled = False
                End If

                ' Saved video chat options supply the camera selection (stored as an index string)
                ' and the capture format key that is checked further down.
                s = UserSettings.GetVideoChatOptions()
                'get the last saved selected camera
                Try
                    ' An empty saved camera selects the first item. A non-numeric or out-of-range
                    ' value makes CInt or SelectedIndex throw, and the catch falls back to index
                    ' 0; for example "3" with two cameras ends on item 0.
                    If cbovdev.CBox.Items.Count > 0 Then
                        If String.IsNullOrEmpty(s.camera) Then
                            cbovdev.CBox.SelectedIndex = 0
                        Else
                            cbovdev.CBox.SelectedIndex = CInt(s.camera)
                        End If
                    End If
                Catch ex As Exception
                    cbovdev.CBox.SelectedIndex = 0
                End Try

#Region "Sound Device"
                'Load SoundinputDev
                'REMARK: Sound Input Dev
                cboSndinput.CBox.Items.Clear()
                ' Both sound lists are cleared before refilling, so a reload through this method
                ' does not duplicate sound entries.
                cboSndoutput.CBox.Items.Clear()

                ' Sound input keys are integers and are stored as the ItemData key; the first
                ' device is selected and its display string copied into the combo text.
                For Each key As Integer In OM.RD.RemoteDesktop.SoundinputDev1.Keys
                    cboSndinput.CBox.Items.Add(New ItemData(OM.RD.RemoteDesktop.SoundinputDev1(key), key))
                Next
                If cboSndinput.CBox.Items.Count > 0 Then
                    cboSndinput.CBox.SelectedIndex = 0
                    cboSndinput.CBox.Text = cboSndinput.CBox.Items(cboSndinput.CBox.SelectedIndex).ToString
                End If

                'Load SoundoutputDev
                'REMARK: Sound Output Dev
                For Each key As Integer In OM.RD.RemoteDesktop.SoundoutputDev1.Keys
                    ' Output devices follow the same pattern as inputs: each key becomes an
                    ' ItemData, and the first entry is selected when the list is not empty.
                    cboSndoutput.CBox.Items.Add(New ItemData(OM.RD.RemoteDesktop.SoundoutputDev1(key), key))
                Next
                If cboSndoutput.CBox.Items.Count > 0 Then
                    cboSndoutput.CBox.SelectedIndex = 0
                    cboSndoutput.CBox.Text = cboSndoutput.CBox.Items(cboSndoutput.CBox.SelectedIndex).ToString
                End If

                ' WASAPI is checked every time devices are listed. After this, if cameras exist
                ' and the saved capture format key is empty, the current video settings are saved
                ' as defaults, and voice chat is reloaded when that feature is on.
                rbtWASAPI.Checked = True

#End Region

                'If video device installed, then save default for video settings
                If OM.RD.RemoteDesktop.VideoDevices.Count > 0 AndAlso s.captureformatkey.Equals("") Then
                    'set default video settings in user settings
                    SaveVideoChatSettings()
                End If

                'load voice chat 
                If ENABLE_VOICE_CHAT Then
                    LoadVoiceChat()
                End If

            Catch ex As Exception
                ' The inner catch only logs, so a failure while listing devices still resumes
                ' layout and still loads the output devices below.
                LogData(ex)
            End Try

            cbovdev.ResumeLayout()
            cboSndinput.ResumeLayout()
            cboSndoutput.ResumeLayout()
            ' LoadOutputDevices runs after layout resumes, whether or not the device listing above
            ' succeeded.
            LoadOutputDevices()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region 'END Check VideoDevices Capabilities 

#Region "Settings"

    ''' <summary>
    ''' Builds the form in a fixed order: handlers, combo choices, language texts, panel routing,
    ''' sizing, language list, saved values, option loaders, feature visibility, label placement,
    ''' then the feature loaders. Any exception stops the remaining steps and is logged.
    ''' </summary>
    Private Sub frmSettings_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' The received-folder path cannot be typed into; a white back colour with grey text
            ' keeps it from looking disabled.
            txtReceivedFolderPath.TBox.ReadOnly = True
            txtReceivedFolderPath.TBox.BackColor = Color.White
            txtReceivedFolderPath.TBox.ForeColor = Color.Gray

            Me.Text = PRODUCT_NAME & " - " & ChangeLanguageForText("Preferences")

            'INITIALIZE FORM OBJECTS
            AddHandler cbointerval.Nbox.ValueChanged, New System.EventHandler(AddressOf Me.cbointerval_ValueChanged)
            ' Handlers go on the inner Nbox, CBox and TBox of the custom controls and are attached
            ' here rather than in the designer. Setting values during Load can therefore already
            ' raise them.
            AddHandler cbointerval.Nbox.KeyPress, New System.Windows.Forms.KeyPressEventHandler(AddressOf Me.cbointerval_KeyPress)
            AddHandler cboWindowView.CBox.SelectionChangeCommitted, AddressOf Me.cboWindowView_SelectionChangeCommitted
            AddHandler cboChatView.CBox.SelectionChangeCommitted, AddressOf Me.cboChatView_SelectionChangeCommitted
            AddHandler cbovdev.CBox.SelectedIndexChanged, AddressOf Me.cbovdev_SelectedIndexChanged
            AddHandler cbovcap.CBox.SelectedIndexChanged, AddressOf Me.cbovcap_SelectedIndexChanged
            AddHandler cbocolormode.CBox.SelectionChangeCommitted, AddressOf Me.cbocolormode_SelectionChangeCommitted
            AddHandler cboChatHistory.CBox.SelectionChangeCommitted, AddressOf Me.cboChatHistory_SelectionChangeCommitted
            AddHandler cboPopup.CBox.SelectionChangeCommitted, AddressOf Me.cboPopup_SelectionChangeCommitted
            AddHandler cboLanguage.CBox.SelectionChangeCommitted, AddressOf Me.cboLanguage_SelectionChangeCommitted
            AddHandler cboSndinput.CBox.SelectionChangeCommitted, AddressOf Me.cboSndinput_SelectionChangeCommitted
            AddHandler cboSndoutput.CBox.SelectionChangeCommitted, AddressOf Me.cboSndoutput_SelectionChangeCommitted
            AddHandler cboMessageOutputDevices.CBox.SelectionChangeCommitted, AddressOf Me.cboMessageOutputDevices_SelectionChangeCommitted
            AddHandler cboIdle.CBox.SelectionChangeCommitted, AddressOf cboIdle_SelectionChangeCommitted
            AddHandler cbochatclose.CBox.SelectionChangeCommitted, AddressOf cboChatClose_SelectionChangeCommitted
            AddHandler txtLinkserver.TBox.TextChanged, AddressOf Me.txtLinkserver_TextChanged
            AddHandler txtReceivedFolderPath.TBox.TextChanged, AddressOf Me.txtReceivedFolderPath_TextChanged
            AddHandler txtEmail.TBox.TextChanged, AddressOf Me.txtemail_TextChanged
            AddHandler txtPhone.TBox.TextChanged, AddressOf Me.txtphone_TextChanged
            AddHandler txtEmail.TBox.LostFocus, AddressOf Me.txtEmail_LostFocus
            AddHandler txtLogin.TBox.TextChanged, AddressOf Me.SoundFiles_TextChanged
            AddHandler txtLogout.TBox.TextChanged, AddressOf Me.SoundFiles_TextChanged
            AddHandler txtMessage.TBox.TextChanged, AddressOf Me.SoundFiles_TextChanged
            AddHandler txtRing.TBox.TextChanged, AddressOf Me.SoundFiles_TextChanged
            AddHandler txtBuzz.TBox.TextChanged, AddressOf Me.SoundFiles_TextChanged
            AddHandler txtEscape.TBox.TextChanged, AddressOf txtescape_TextChanged
            AddHandler txtEscape.TBox.KeyPress, AddressOf txtEscape_KeyPress
            AddHandler txtPremsg1.TBox.TextChanged, AddressOf txtPremsg1_TextChanged
            AddHandler txtStatus.TBox.TextChanged, AddressOf txtStatus_TextChanged
            AddHandler txtReplyMsg.TBox.TextChanged, AddressOf txtReplyMsg_TextChanged

            AddHandler txtPremsg1.TBox.PreviewKeyDown, AddressOf txtPremsg1_PreviewKeyDown
            AddHandler cboPreKeys.CBox.PreviewKeyDown, AddressOf cboPreKeys_PreviewKeyDown

            ' The interval box cannot go below 10.
            cbointerval.Nbox.Minimum = 10

            'Combo Value: Window View
            cboWindowView.CBox.SuspendLayout()
            ' The order in which items are added fixes the index of each choice (here Popup is 0
            ' and Tabbed is 1); reordering these calls changes what a stored index means.
            cboWindowView.CBox.Items.Add(ChangeLanguageForText("Popup"))
            cboWindowView.CBox.Items.Add(ChangeLanguageForText("Tabbed"))
            cboWindowView.CBox.ResumeLayout()

            'Combo Value: Chat View
            cboChatView.CBox.SuspendLayout()
            cboChatView.CBox.Items.Add(ChangeLanguageForText("Compact"))
            cboChatView.CBox.Items.Add(ChangeLanguageForText("Bubble"))
            cboChatView.CBox.ResumeLayout()

            'Combo Value: Video Codec
            cbovidcodec.CBox.Items.Add(ChangeLanguageForText("Theora"))

            'Combo Value: Chat History
            cboChatHistory.CBox.SuspendLayout()
            ' Chat history choices run from None at index 0 up to the last 7 days at index 4.
            cboChatHistory.CBox.Items.Add(ChangeLanguageForText("None"))
            cboChatHistory.CBox.Items.Add(ChangeLanguageForText("Today"))
            cboChatHistory.CBox.Items.Add(ChangeLanguageForText("From Yesterday"))
            cboChatHistory.CBox.Items.Add(ChangeLanguageForText("Last 3 Days"))
            cboChatHistory.CBox.Items.Add(ChangeLanguageForText("Last 7 Days"))
            cboChatHistory.CBox.ResumeLayout()

            'Combo Value: Popup Windows
            cboPopup.CBox.SuspendLayout()
            cboPopup.CBox.Items.Add(ChangeLanguageForText("Always on Top"))
            cboPopup.CBox.Items.Add(ChangeLanguageForText("In Minimized State"))
            cboPopup.CBox.Items.Add(ChangeLanguageForText("Non-Disturb Display"))
            cboPopup.CBox.ResumeLayout()

            cboIdle.CBox.SuspendLayout()
            ' Idle and chat-close choices are plain numeric strings, not passed through
            ' ChangeLanguageForText; Load later selects index 0 ("5") for idle and index 1 ("10")
            ' for chat close.
            cboIdle.CBox.Items.Add("5")
            cboIdle.CBox.Items.Add("10")
            cboIdle.CBox.Items.Add("15")
            cboIdle.CBox.Items.Add("20")
            cboIdle.CBox.ResumeLayout()

            cbochatclose.CBox.SuspendLayout()
            cbochatclose.CBox.Items.Add("5")
            cbochatclose.CBox.Items.Add("10")
            cbochatclose.CBox.Items.Add("15")
            cbochatclose.CBox.Items.Add("20")
            cbochatclose.CBox.ResumeLayout()

            cboPreSend.CBox.SuspendLayout()
            cboPreSend.CBox.Items.Add(ChangeLanguageForText("Yes"))
            cboPreSend.CBox.Items.Add(ChangeLanguageForText("No"))
            cboPreSend.CBox.ResumeLayout()

            ' ChangeLanguage is called after the combos have their items.
            ChangeLanguage()

            ' Unless SHOWPRESET is set, pnldisp1 takes the total height of its children and the
            ' message, network and other panels collapse to 25 pixels.
            If Not SHOWPRESET Then
                pnldisp1.Height = GetTotChildControlsHeight(pnldisp1)
                pnlMsg1.Height = 25
                pnlNetworkk.Height = 25
                pnlOther.Height = 25
            End If

            If DISABLE_SIGNOUT = False Then
                ' The link server box is editable only when signing out is allowed.
                txtLinkserver.ReadOnly = False
            Else
                txtLinkserver.ReadOnly = True
            End If

            ToolTip1.SetToolTip(lblChangePhoto, ChangeLanguageForText("Change Photo"))
            ToolTip1.SetToolTip(lblClearPhoto, ChangeLanguageForText("Clear Photo"))
            ToolTip1.SetToolTip(lblRefreshSound, ChangeLanguageForText("Reload Sound Devices"))
            ToolTip1.SetToolTip(lblVideoRefresh, ChangeLanguageForText("Reload Video Devices"))

            ToolTip1.SetToolTip(chkChatidle, ChangeLanguageForText("Show my Status as 'Idle' if I'm inactive for"))

            ' The current user is fetched here, before the option loaders further down run.
            _currentUser = UserServices.GetCurrentUser()

            If CHANGE_PASSWORD Then
                lblChangePassword.Visible = True
            Else
                lblChangePassword.Visible = False
            End If

            If CHANGE_EMAIL_AND_PHONE Then
                txtPhone.ReadOnly = False
                txtEmail.ReadOnly = False
            Else
                txtPhone.ReadOnly = True
                txtEmail.ReadOnly = True
            End If

            Me.DoubleBuffered = True

            If Not SHOWPRESET Then
                ' Panel routing happens only when SHOWPRESET is off, with SHOWLOGIN checked first,
                ' then SHOWCUSTOMSTATUS, then SHOWVIDEO. Each branch opens its section, shows the
                ' sub-panel and records its icon in _selectedlabelimg.
                flag = lblDisplay

                If SHOWLOGIN Then
                    ButtonClick(lblnetwork, Nothing)
                    showpanel(pnlLinkserver, lblLinkserver)
                    _selectedlabelimg = My.Resources.ls_s
                ElseIf SHOWCUSTOMSTATUS Then
                    ButtonClick(lblMessage, Nothing)
                    showpanel(PnlCustomStatus, lblCustomStatus)
                    _selectedlabelimg = My.Resources.status1
                    LoadCustomStatus()
                ElseIf SHOWVIDEO Then
                    ButtonClick(lblOther, Nothing)
                    showpanel(pnlVideochat, lblVideochat)
                    _selectedlabelimg = My.Resources.video_unsel
                    ' Remote desktop initialisation with False is run here only when the form
                    ' opens on the video chat panel.
                    LoadRDInit(False)
                Else
                    showpanel(pnldisplayoptions, lblName)
                    lblName.Image = My.Resources.Display_Details_blue
                    _selectedlabelimg = My.Resources.DisplayDetails
                End If
            End If

            cbocolormode.SuspendLayout()
            cbocolormode.CBox.Items.Add("16-bit colors")
            cbocolormode.CBox.Items.Add("24-bit colors")
            cbocolormode.CBox.Items.Add("32-bit colors")
            cbocolormode.ResumeLayout()
            ' The colour mode defaults to index 2, the 32-bit entry.
            cbocolormode.CBox.SelectedIndex = 2

            cboChat.CBox.SuspendLayout()
            cboChat.CBox.Items.Add(ChangeLanguageForText("Open Normal"))
            cboChat.CBox.Items.Add(ChangeLanguageForText("Minimize"))
            cboChat.CBox.Items.Add(ChangeLanguageForText("Close"))
            cboChat.CBox.ResumeLayout()
            ' The chat combo text is set to the same ChangeLanguageForText result as item 0, so it
            ' shows "Open Normal".
            cboChat.CBox.Text = ChangeLanguageForText("Open Normal")


            Me.SuspendLayout()

            ' At 96 DPI the form is 600 pixels high. Otherwise DPIHelper scales that height, and
            ' the photo box is fixed at 120 by 120.
            If CURRENT_DPI = DPIType.DPI_96 Then
                Me.Height = 600
            Else
                Me.Height = DPIHelper.GetDPIHeight(600)
                pctPhoto.Size = New Size(120, 120)
            End If
            Me.StartPosition = FormStartPosition.CenterScreen
            ' Tag stays "L" from here until it is set back to empty near the end of Load; an
            ' exception in between leaves it at "L", because the catch does not reset it.
            Me.Tag = "L"
            Me.ResumeLayout()

            Try
                ' Failures while sizing the two list views are ignored without logging.
                AdjustListViewWidth(lsvCustomGroup)
                AdjustListViewWidth(lsvChatRooms)
            Catch ex As Exception

            End Try
            lblTitle.Text = PRODUCT_NAME & " - " & ChangeLanguageForText("Preferences")

            Me.HideMinMaxButton()

            cboLanguage.SuspendLayout()
            Try
                Dim ffiles As String()
                ' Language names come from the .txt files in the Languages folder beside the
                ' executable. Mid keeps everything but the last four characters, so "English.txt"
                ' becomes "English", and "Template" is left out. A missing folder or an empty list
                ' throws here, and the error is logged.
                ffiles = IO.Directory.GetFiles(Path.GetDirectoryName(Application.ExecutablePath) & "\Languages\", String.Format("*.txt"))
                For Each cfile In ffiles
                    If Not Mid(IO.Path.GetFileName(cfile), 1, IO.Path.GetFileName(cfile).ToString.Length - 4).Equals("Template") Then
                        cboLanguage.CBox.Items.Add(Mid(IO.Path.GetFileName(cfile), 1, IO.Path.GetFileName(cfile).ToString.Length - 4))
                    End If
                Next
                cboLanguage.CBox.SelectedIndex = 0
            Catch ex As Exception
                LogData("frmSettings_Load2", ex)
            End Try
            cboLanguage.ResumeLayout()

            ' Idle defaults to "5" and chat close to "10".
            cboIdle.CBox.SelectedIndex = 0
            cbochatclose.CBox.SelectedIndex = 1

            ' The link server address is read from the Security registry values with an empty
            ' default, and the value loaded is also kept in Tag.
            txtLinkserver.TBox.Text = CStr(RegistryHelper.GetValue("Security", RegistryKeyword.LinkserverIP, ""))
            txtLinkserver.Tag = txtLinkserver.TBox.Text

            ' The general loaders run after the combos have their items, so any index they set
            ' refers to the entries added above.
            LoadDisplayOptions()
            LoadShortCutKeys()
            LoadGeneralOptions()
            LoadPresetMessages()
            LoadHideUsers()

            ' Photo change and clear links, and the remote desktop, voice and video labels, are
            ' shown or hidden by the feature flags before the labels are placed.
            lblChangePhoto.Visible = CHANGE_PROFILE_PICTURE
            lblClearPhoto.Visible = CHANGE_PROFILE_PICTURE

            lblRemoteDesktop.Visible = ENABLE_REMOTE_DESKTOP
            lblvoicechat.Visible = ENABLE_VOICE_CHAT

            lblVideochat.Visible = ENABLE_VIDEO_CHAT

            'REMARK: DO EVENT BEFORE CALL TO VIDEO CHAT
            Application.DoEvents()
            ' DoEvents runs first so pending messages are processed, then the feature labels are
            ' stacked under the menu to close any gap left by hidden ones.
            ResetOtherControlsLocation()

            'REMARK: REMOTE DESKTOP
            If ENABLE_REMOTE_DESKTOP Then
                ' Each feature loader runs only when its feature is enabled; remote desktop first,
                ' then voice, then video.
                LoadRemoteDesktop()
            End If
            'END REMARKS

            'REMARK: VOICE CHAT
            If ENABLE_VOICE_CHAT Then
                LoadVoiceChat()
            End If
            'END REMARKS

            If ENABLE_VIDEO_CHAT Then
                LoadVideoChat()
            End If

            If SHOWPRESET Then
                ' SHOWPRESET is cleared at the end of Load, so a later open of the form routes
                ' panels normally.
                SHOWPRESET = False
            End If

            Me.Tag = String.Empty
            ' Text direction is checked only after the loaders have put the saved text into these
            ' boxes, since the direction depends on that text.
            CheckSettingsRTL(txtEmail, False)
            CheckSettingsRTL(txtPhone, False)
            CheckSettingsRTL(txtEscape, False)
            CheckSettingsRTL(txtStatus, False)
            CheckSettingsRTL(txtReplyMsg, False)
            CheckSettingsRTL(txtPremsg1, False)

            SetChatWindowBackgroundSettings()
            Actions.GetVoiceCodecSettingsFromServer(Nothing, CType(-1, OM.Common.Commands.CAD), "")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the box's RightToLeft from CheckRTL on its current text, only when it differs.
    ''' Switching direction can leave text selected, so a selection is cleared when none existed
    ''' before; any exception is swallowed.
    ''' </summary>
    Private Sub CheckSettingsRTL(ByVal txtbox As FlatTextBox, Optional ByVal isFullRTL As Boolean = False)
        Try
            Dim d2 As RightToLeft = CheckRTL(txtbox.TBox.Text, isFullRTL)
            If txtbox.TBox.RightToLeft <> d2 Then
                Dim slen As Int16 = txtbox.TBox.SelectionLength
                txtbox.TBox.RightToLeft = d2
                If slen = 0 AndAlso txtbox.TBox.SelectionLength > 0 Then
                    txtbox.TBox.SelectionLength = 0
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Places the video and voice labels in the left menu. The row height is lblGeneral's height,
    ''' and the gap is the space between lblGeneral and lblChat. Video goes in slot 4, or slot 3
    ''' without remote desktop; voice goes in the next slot, or the same slot when video is off.
    ''' </summary>
    Private Sub ResetOtherControlsLocation()
        Dim items_count As Int16 = 4
        Dim locationx As Int16 = lblGeneral.Location.X
        Dim item_height As Integer = lblGeneral.Height
        Dim gap As Integer = lblChat.Location.Y - (lblGeneral.Location.Y + item_height)

        'set vertical location for labels
        If Not ENABLE_REMOTE_DESKTOP Then items_count -= 1
        If ENABLE_VIDEO_CHAT Then
            ' y equals slots times (height plus gap) plus 5; with height 30, gap 10 and remote
            ' desktop on, video lands at 4*40+5 = 165 and voice at 5*40+5 = 205.
            lblVideochat.Location = New Point(locationx, (items_count * item_height + items_count * gap) + 5)
            items_count += 1
        End If
        If ENABLE_VOICE_CHAT Then
            lblvoicechat.Location = New Point(locationx, (items_count * item_height + items_count * gap) + 5)
        End If
    End Sub

    ''' <summary>
    ''' Splits hidden entries into two lists: a UserId of 0 marks a whole group, listed by group
    ''' name; any other id is a single user. Each row keeps the id and group name as subitems.
    ''' </summary>
    Private Sub LoadHideUsers()
        lsvHideGroups.SuspendLayout()
        lsvHideuser.SuspendLayout()
        Try
            Dim item As ListViewItem
            lsvHideuser.Items.Clear()
            Dim hideUsersGroups As List(Of HideUserGroup) = Actions.GetHideUserGroups()
            ' A Nothing result returns early, but the Finally block still resumes layout on both
            ' list views.
            If hideUsersGroups Is Nothing Then Return

            For Each hideuser As HideUserGroup In hideUsersGroups
                item = New ListViewItem()
                If hideuser.UserId = 0 Then
                    item.Text = hideuser.GroupName
                    item.SubItems.Add(hideuser.UserId)
                    item.SubItems.Add(hideuser.GroupName)
                    lsvHideGroups.Items.Add(item)
                Else
                    ' User rows show the name found through UserCollection.GetUser for the stored
                    ' id.
                    item.Text = UserCollection.GetUser(hideuser.UserId).Name
                    item.SubItems.Add(hideuser.UserId)
                    item.SubItems.Add(hideuser.GroupName)
                    lsvHideuser.Items.Add(item)
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        Finally
            lsvHideuser.ResumeLayout()
            lsvHideGroups.ResumeLayout()
        End Try
    End Sub

#End Region

End Class
