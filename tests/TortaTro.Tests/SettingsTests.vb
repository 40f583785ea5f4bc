Imports System.Reflection
Imports System.Windows.Forms
Imports TortaTro

' Settings pages: each is changed in frmSettings, saved with its Save label, and read back by a new frmSettings
' over a reopened database (UserSettings and the settings table, as after a restart).
Public Class SettingsTests
    Implements IDisposable
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own database file.
    ''' </summary>
    Private ReadOnly _db As String = Path.Combine(Path.GetTempPath(), "settings-" & Guid.NewGuid().ToString("N") & ".db3")

    Public Sub New()
        ' Each test starts on a fresh database, with the in-memory settings loaded from it.
        Modcommon.OMDB = New OM.OMDB.OMRepository(_db)
        UserSettings.InitMemorySettings()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Switches off the three features that some tests turn on, so their pages stay hidden in
        ' the tests that follow.
        Modcommon.ENABLE_REMOTE_DESKTOP = False : Modcommon.ENABLE_VOICE_CHAT = False : Modcommon.ENABLE_VIDEO_CHAT = False
    End Sub

    Private Shared Sub Pump(Optional n As Integer = 20)
        ' Each round handles pending messages and then waits 10 ms. The default of 20 rounds gives
        ' timers and late UI work at least 200 ms.
        For i = 1 To n : Application.DoEvents() : Threading.Thread.Sleep(10) : Next
    End Sub

    Private Shared Sub Raise(c As Control, method As String, e As EventArgs)
        ' The exact parameter type e.GetType() selects the overload, so KeyPressEventArgs reaches
        ' OnKeyPress. Without DeclaredOnly, protected methods inherited from base types are found
        ' too.
        c.GetType().GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {e.GetType()}, Nothing).Invoke(c, {e})
        Pump(5)
    End Sub

    Private Shared Sub Pick(cbo As OM.Common.FlatDropDown, text As String)
        ' FindStringExact returns -1 for a missing entry, which clears the selection.
        ' SelectionChangeCommitted is raised by hand because a change made in code does not raise
        ' it.
        cbo.CBox.SelectedIndex = cbo.CBox.FindStringExact(text)
        Raise(cbo.CBox, "OnSelectionChangeCommitted", EventArgs.Empty)
    End Sub

    Private Shared Function Find(Of T As Control)(f As Form, name As String) As T
        ' Searches every nested child and takes the first control with that name; if there is
        ' none, indexing throws.
        Return CType(f.Controls.Find(name, True)(0), T)
    End Function

    Private Function Open() As frmSettings
        Dim f As New frmSettings()
        f.Show()
        ' Forty rounds give the form time to finish loading its pages before the test touches
        ' them.
        Pump(40)
        Return f
    End Function

    ''' <summary>Saves through the form's Save label, then reopens the database and the form.</summary>
    Private Function SaveAndReopen(f As frmSettings) As frmSettings
        Raise(f.lblSaveSettings, "OnClick", EventArgs.Empty)
        ' Saving may close the form itself, so it is closed here only when it is still open.
        If Not f.IsDisposed Then f.Close()
        Modcommon.OMDB = New OM.OMDB.OMRepository(_db)
        UserSettings.InitMemorySettings()
        Return Open()
    End Function

    ''' <summary>Opens Settings as the main menu does (frmMain.ShowSettingsForm, modal) and acts on it once loaded.</summary>
    Private Shared Sub ThroughMainWindow(act As Action(Of frmSettings))
        Dim main As frmMain = TortaTro.My.MyProject.Forms.frmMain
        ' ShowSettingsForm is modal and blocks until the form closes. A WinForms timer still ticks
        ' inside the modal loop, so the action runs from the tick.
        Dim t As New Timer With {.Interval = 300}
        AddHandler t.Tick, Sub()
                               Dim f As frmSettings = main.GetSettingsScreen()
                               ' Ticks are ignored until the screen exists, is visible and has a
                               ' Tag other than "L".
                               If f Is Nothing OrElse Not f.Visible OrElse CStr(f.Tag) = "L" Then Exit Sub
                               ' The timer is stopped before acting, so the action and the save
                               ' run once only.
                               t.Stop()
                               act(f)
                               If Not f.IsDisposed Then Raise(f.lblSaveSettings, "OnClick", EventArgs.Empty)
                           End Sub
        t.Start()
        main.ShowSettingsForm()
        ' Saving closed the modal form, so by the time ShowSettingsForm returns the main window no
        ' longer holds a settings screen.
        Assert.Null(main.GetSettingsScreen())
    End Sub

    <Fact>
    Public Sub GeneralPageOpenedFromTheMainWindowKeepsItsOptionsAndSoundFiles()
        ThroughMainWindow(Sub(f)
                              Raise(f.lblOther, "OnClick", EventArgs.Empty)
                              f.chkGenexit.Checked = True
                              f.chkMessage.Checked = False
                              Pick(f.cboIdle, "15")
                              f.txtLogin.TBox.Text = "/tmp/in.wav"
                          End Sub)
        ' Saving updates the global flag at once, before any reopen.
        Assert.False(Modcommon.IS_MESSAGE_SOUND)
        Modcommon.OMDB = New OM.OMDB.OMRepository(_db)
        ' Reopening the database and reloading the settings reads back only what was saved.
        UserSettings.InitMemorySettings()
        Dim s As frmSettings = Open()
        Raise(s.lblGeneral, "OnClick", EventArgs.Empty)
        Assert.True(s.chkGenexit.Checked)
        Assert.False(s.chkMessage.Checked)
        Assert.Equal("15", s.cboIdle.CBox.Text)
        Assert.Equal("/tmp/in.wav", s.txtLogin.TBox.Text)
        s.Close()
    End Sub

    ' The idle minutes chosen in Settings hold at the next start where the server gives none: that long without
    ' input sets "away".
    <Fact>
    Public Sub SavedIdleMinutesSetAwayAtTheNextStart()
        ' Five idle minutes are set with idle on, and the last input is placed six minutes ago, so
        ' one tick is enough to set "away".
        UserSettings.SetGeneralOptions(New GeneralOptions With {.ShowIdle = True, .IdleMinute = "5"})
        ExClient.Init(New OM.Client.XMPPClient() With {.UserId = 1, .UserStatus = OM.Packet.protocol.client.ShowType.Online})
        SystemIdleTimer.StartTimer(ExClient.Client)
        Try
            ' The private last-input time is moved back, and OnTick is called directly instead of
            ' waiting for the timer.
            GetType(SystemIdleTimer).GetField("_lastInput", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Date.Now.AddMinutes(-6))
            GetType(SystemIdleTimer).GetMethod("OnTick", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {Nothing, EventArgs.Empty})
            Assert.Equal(OM.Packet.protocol.client.ShowType.away, ExClient.Client.UserStatus)
        Finally
            SystemIdleTimer.StopTimer()
        End Try
    End Sub

    <Fact>
    Public Sub NewServerAddressGoesToTheRegistryAndTheConfigFile()
        Dim path As String = ConfigHelper.GetPath()
        Dim backup As String = If(File.Exists(path), File.ReadAllText(path), Nothing)
        ' The current registry value and configuration file are kept so the Finally block can put
        ' both back.
        Dim oldAddress As Object = RegistryHelper.GetValue("Security", RegistryKeyword.LinkserverIP, "")
        Try
            ThroughMainWindow(Sub(f)
                                  Raise(f.lblnetwork, "OnClick", EventArgs.Empty)
                                  f.txtLinkserver.TBox.Text = "127.0.0.1:14999"
                              End Sub)
            Assert.Equal("127.0.0.1:14999", CStr(RegistryHelper.GetValue("Security", RegistryKeyword.LinkserverIP, "")))
            ' The registry keeps the address with its port, while the configuration file's
            ' LinkserverIP holds only the host part.
            Assert.Equal("127.0.0.1", ConfigHelper.Read().LinkserverIP)
        Finally
            RegistryHelper.SetValue("Security", RegistryKeyword.LinkserverIP, oldAddress)
            If backup Is Nothing Then File.Delete(path) Else File.WriteAllText(path, backup)
        End Try
    End Sub

    <Fact>
    Public Sub HiddenDepartmentChosenInHideUsersIsSaved()
        OM.User.UserCollection.Init() : OM.User.GroupCollection.Init()
        ' The department is added to the empty group collection so the hide-users drop-down can
        ' offer it.
        OM.User.GroupCollection.Add("Support", New OM.User.UserGroup With {.Groupname = "Support"})
        ThroughMainWindow(Sub(f)
                              Raise(f.lblFilter, "OnClick", EventArgs.Empty)
                              Raise(f.lblHideGroupAdd, "OnClick", EventArgs.Empty)
                              ' Single also checks that exactly one HideUsers dialog is open.
                              Dim h As HideUsers = Application.OpenForms.OfType(Of HideUsers)().Single()
                              Dim box = Find(Of OM.Common.FlatDropDown)(h, "cboHideGroups").CBox
                              box.SelectedIndex = box.FindStringExact("Support")
                              Raise(Find(Of Label)(h, "lblOkHideGroup"), "OnClick", EventArgs.Empty)
                          End Sub)
        ' With the in-memory list cleared, GetHideUserGroups still returns the department that was
        ' saved.
        Modcommon.HIDE_USER_GROUPS = Nothing
        Assert.Equal("Support", Actions.GetHideUserGroups().Single().GroupName)
    End Sub

    <Fact>
    Public Sub ChatPageKeepsItsOptions()
        Dim f As frmSettings = Open()
        Raise(f.lblChat, "OnClick", EventArgs.Empty)
        f.chkAutocopy.Checked = False
        f.chkChatclose.Checked = True
        Pick(f.cboChatHistory, "Last 7 Days")
        f = SaveAndReopen(f)
        Raise(f.lblChat, "OnClick", EventArgs.Empty)
        Assert.False(f.chkAutocopy.Checked)
        Assert.True(f.chkChatclose.Checked)
        Assert.Equal("Last 7 Days", f.cboChatHistory.CBox.Text)
        f.Close()
    End Sub

    <Fact>
    Public Sub DisplayPageKeepsItsOptions()
        Dim f As frmSettings = Open()
        ' No page label is clicked, so these controls belong to the page that shows when the form
        ' opens.
        f.chkShowPhoto.Checked = False
        f.chkFavouriteUsers.Checked = False
        Pick(f.cboChatView, "Compact")
        f.txtEmail.TBox.Text = "me@example.org"
        f = SaveAndReopen(f)
        Dim o As DisplayOptions = UserSettings.GetDisplayOptions()
        Assert.Equal("me@example.org", o.Email)
        ' Unticking photos is saved as HidePhoto = True, and choosing "Compact" is saved as
        ' CompactView = True.
        Assert.True(o.HidePhoto)
        Assert.False(o.FavouriteUsers)
        Assert.True(o.CompactView)
        f.Close()
    End Sub

    <Fact>
    Public Sub EscapeMessageTypedWithEnterIsKept()
        Dim f As frmSettings = Open()
        Raise(f.lblMessage, "OnClick", EventArgs.Empty)
        Raise(f.lblEscmsg, "OnClick", EventArgs.Empty)
        f.txtEscape.TBox.Text = "brb"
        ' ChrW(13) is the carriage return that Enter produces, so the key press adds the typed
        ' message to the list.
        Raise(f.txtEscape.TBox, "OnKeyPress", New KeyPressEventArgs(ChrW(13)))
        Assert.Equal(1, f.lsvEscape.Items.Count)
        f = SaveAndReopen(f)
        Raise(f.lblMessage, "OnClick", EventArgs.Empty)
        Raise(f.lblEscmsg, "OnClick", EventArgs.Empty)
        Assert.Equal("brb", f.lsvEscape.Items(0).Text)
        f.Close()
    End Sub

    <Fact>
    Public Sub PresetMessageIsKeptWithItsShortcut()
        Dim f As frmSettings = Open()
        Raise(f.lblMessage, "OnClick", EventArgs.Empty)
        f.txtPremsg1.TBox.Text = "On my way"
        ' The shortcut is typed into the box as text rather than picked from the list.
        f.cboPreKeys.CBox.Text = "Ctrl+D"
        Raise(f.lblPresetAdd, "OnClick", EventArgs.Empty)
        f = SaveAndReopen(f)
        Raise(f.lblMessage, "OnClick", EventArgs.Empty)
        Assert.Equal("On my way", f.dgvPremsg.Rows(0).Cells(0).Value)
        Assert.Equal("Ctrl+D", f.dgvPremsg.Rows(0).Cells(1).Value)
        f.Close()
    End Sub

    <Fact>
    Public Sub CustomStatusIsKept()
        Dim f As frmSettings = Open()
        Raise(f.lblMessage, "OnClick", EventArgs.Empty)
        Raise(f.lblCustomStatus, "OnClick", EventArgs.Empty)
        f.txtStatus.TBox.Text = "At lunch"
        f.txtReplyMsg.TBox.Text = "Back at two"
        Raise(f.lblCusAdd, "OnClick", EventArgs.Empty)
        f = SaveAndReopen(f)
        Raise(f.lblMessage, "OnClick", EventArgs.Empty)
        Raise(f.lblCustomStatus, "OnClick", EventArgs.Empty)
        Assert.Equal("At lunch", f.dgvStatus.Rows(0).Cells(0).Value)
        Assert.Equal("Back at two", f.dgvStatus.Rows(0).Cells(1).Value)
        f.Close()
    End Sub

    <Fact>
    Public Sub AudioPageKeepsEchoCancellationVolumeAndDevice()
        ' Voice chat must be enabled for its page to be offered. The extra pumping lets the page
        ' fill its devices.
        Modcommon.ENABLE_VOICE_CHAT = True
        Dim f As frmSettings = Open()
        Raise(f.lblOther, "OnClick", EventArgs.Empty)
        Raise(f.lblvoicechat, "OnClick", EventArgs.Empty)
        Pump(50)
        Find(Of CheckBox)(f, "chkechocancel").Checked = False
        Find(Of TrackBar)(f, "trbvolume").Value = 12000
        f = SaveAndReopen(f)
        Pump(50)
        Dim o As VoiceChatOptions = UserSettings.GetVoiceChatOptions()
        Assert.False(o.echocancel)
        ' The volume is stored as text, and the output device saved is whatever the drop-down
        ' shows after reopening.
        Assert.Equal("12000", o.mastervolume)
        Assert.Equal(Find(Of OM.Common.FlatDropDown)(f, "cboSndoutput").CBox.Text, o.outputdevicename)
        Assert.Equal(12000, Find(Of TrackBar)(f, "trbvolume").Value)
        f.Close()
    End Sub

    <Fact>
    Public Sub VideoPageListsTestsAndKeepsTheCamera()
        Modcommon.ENABLE_VIDEO_CHAT = True
        Dim f As frmSettings = Open()
        Raise(f.lblOther, "OnClick", EventArgs.Empty)
        Raise(f.lblVideochat, "OnClick", EventArgs.Empty)
        Pump(50)
        Assert.True(Find(Of GroupBox)(f, "gbxvideodev").Enabled)
        ' With video enabled, the device box lists the camera named by
        ' RemoteDesktop.StandInCameraName, at 320 x 240.
        Assert.Equal(OM.RD.RemoteDesktop.StandInCameraName, Find(Of OM.Common.FlatDropDown)(f, "cbovdev").CBox.Text)
        Assert.Equal("320 x 240", Find(Of OM.Common.FlatDropDown)(f, "cbovcap").CBox.Text)
        Raise(f.lbltestvideo, "OnClick", EventArgs.Empty)
        Pump(30)
        ' Starting the test shows a preview frame of the chosen size.
        Assert.Equal(New Drawing.Size(320, 240), OM.RD.RemoteDesktop.VideoBmp.Size)
        ' A device refresh while the preview runs, then Stop: the preview stops.
        Raise(f.lblVideoRefresh, "OnClick", EventArgs.Empty)
        Pump(50)
        Raise(f.lbltestvideo, "OnClick", EventArgs.Empty)
        Pump(30)
        ' After a device refresh, the second click on the test label stops the preview, and
        ' VideoBmp is Nothing.
        Assert.Null(OM.RD.RemoteDesktop.VideoBmp)
        f = SaveAndReopen(f)
        Assert.Null(OM.RD.RemoteDesktop.VideoBmp)
        Dim o As VideochatOptions = UserSettings.GetVideoChatOptions()
        ' The camera is saved as its index "0" along with the capture format.
        Assert.Equal({"0", "320 x 240"}, {o.camera, o.captureformat})
        Raise(f.lblOther, "OnClick", EventArgs.Empty)
        Raise(f.lblVideochat, "OnClick", EventArgs.Empty)
        Pump(50)
        Assert.Equal(0, Find(Of OM.Common.FlatDropDown)(f, "cbovdev").CBox.SelectedIndex)
        f.Close()
    End Sub

    <Fact>
    Public Sub RemoteDesktopPageKeepsItsIntervalAndRefusesLessThanTen()
        Modcommon.ENABLE_REMOTE_DESKTOP = True
        Dim f As frmSettings = Open()
        Raise(f.lblOther, "OnClick", EventArgs.Empty)
        Raise(f.lblRemoteDesktop, "OnClick", EventArgs.Empty)
        Find(Of FlatNumericupDown)(f, "cbointerval").Nbox.Value = 250
        ' Raising OnClick on the check box flips its state as a user's click would.
        Raise(Find(Of CheckBox)(f, "chkcontrol"), "OnClick", EventArgs.Empty)
        f = SaveAndReopen(f)
        Dim interval As NumericUpDown = Find(Of FlatNumericupDown)(f, "cbointerval").Nbox
        Assert.Equal(250D, interval.Value)
        Assert.False(Find(Of CheckBox)(f, "chkcontrol").Checked)
        ' NumericUpDown throws ArgumentOutOfRangeException for a value below its Minimum, so the
        ' reopened box refuses 5.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() interval.Value = 5)
        f.Close()
    End Sub
End Class
