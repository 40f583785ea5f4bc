Imports System.Reflection
Imports Form = System.Windows.Forms.Form
Imports Button = System.Windows.Forms.Button
Imports Application = System.Windows.Forms.Application
Imports TortaTro
Imports OM.User
Imports OM.Packet
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.iq

' Calls, remote desktop, screen clipper, sounds and spell check, run against the device stand-ins.
Public Class DeviceTests

    ' Signs "Me" (id 1) in with Ann (id 2) in the roster, with the program's chat views.
    Private Shared Sub SignIn()
        ' Forms left open by earlier tests are closed and disposed, so the Single lookups below
        ' see only this test's popups.
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If TypeOf f Is Notification Then f.Close() ' as the program ends its popups: their close timer stops
            f.Dispose()
        Next
        Util.ChatForms.Clear()
        TempDatabases("devices")
        ' The shared client is a fresh XMPPClient that never connected but is already marked as
        ' having its presence and roster, so the program acts as signed in.
        ExClient.Init(New OM.Client.XMPPClient() With {.UserId = 1, .Displayname = "Me", .MyJid = New Jid("1@chat.local/pc"), .ReceivedPresense = True, .IsRosterEnd = True})
        Roster("chat.local/pc", "1|Me", "2|Ann")
        ' The chat view is rebuilt and the call flags cleared, because all of them are shared
        ' between tests.
        Modcommon.DEFAULTVIEW = False : Modcommon.ICHAT_DESIGN = Nothing
        Modcommon.SetChatView()
        BrowserChatCollection.Init()
        Modcommon.CALLREQUEST = False : Modcommon.VOICECALL = False : Modcommon.VIDEOCALL = False
    End Sub

    ' A call packet from Ann (cmd 56 voice, 54 desktop), handed to the program's dispatcher as the connection does.
    Private Shared Function Receive(ParamArray attrs As String()) As ExtendsChatArgs
        ' Without a cmd the packet is a voice call.
        Return Receive(56, attrs)
    End Function

    Private Shared Function Receive(cmd As Integer, ParamArray attrs As String()) As ExtendsChatArgs
        Dim m As New Message With {.Type = MessageType.chat, .From = New Jid("2@chat.local/pc"), .To = New Jid("1@chat.local/pc")}
        m.SetAttribute("mt", 2)
        m.SetAttribute("cmd", cmd)
        ' attrs alternate name and value: ("R", "1", "K", "chan-a") sets R=1 and K=chan-a.
        For i As Integer = 0 To attrs.Length - 1 Step 2
            m.SetAttribute(attrs(i), attrs(i + 1))
        Next
        Actions.ProcessMessage(ExClient.Client, m)
        ' DoEvents lets the forms' queued work run before the chat tab's state is read.
        Application.DoEvents()
        Return Modcommon.ICHAT_TABS.GetExtendsArg("2@chat.local")
    End Function

    <Fact>
    Public Sub VoiceCallIsAcceptedInThePopupAndEndsWhenTheCallerCloses()
        SignIn()
        ' A voice request shows a VoipNotification; accepting it sets the tag G and keeps the
        ' request's channel.
        Receive("R", "1", "K", "chan-a")
        Dim popup As Form = Application.OpenForms.OfType(Of VoipNotification)().Single()
        CType(popup.Controls.Find("btnAccept", True).Single(), Button).PerformClick()
        Dim xArg As ExtendsChatArgs = Modcommon.ICHAT_TABS.GetExtendsArg("2@chat.local")
        Assert.Equal("G", xArg.VoiceChatTag)
        Assert.Equal("chan-a", xArg.RDVC.Jchannel)
        Assert.True(Modcommon.VOICECALL)
        ' C on the same channel ends the call: its object is cleared, VOICECALL goes off and the
        ' popup closes.
        Receive("C", "1", "K", "chan-a")
        Assert.Null(xArg.RDVC)
        Assert.False(Modcommon.VOICECALL)
        Assert.Empty(Application.OpenForms.OfType(Of VoipNotification)())
    End Sub

    <Fact>
    Public Sub CallerWithdrawingTheRequestStopsTheRinging()
        SignIn()
        ' While the request is unanswered the tag is R and CALLREQUEST is on; C clears both.
        Dim xArg As ExtendsChatArgs = Receive("R", "1", "K", "chan-b")
        Assert.Equal("R", xArg.VoiceChatTag)
        Assert.True(Modcommon.CALLREQUEST)
        Receive("C", "1", "K", "chan-b")
        Assert.Equal("", xArg.VoiceChatTag)
        Assert.False(Modcommon.CALLREQUEST)
    End Sub

    <Fact>
    Public Sub TheCallersRequestBecomesACallOnA1AndEndsOnA0()
        SignIn()
        Dim chat As ChatMaster = Actions.OpenChatWindow(UserCollection.GetUser(2), True, False)
        Dim xArg As ExtendsChatArgs = chat.GetExtendsArg()
        ' The first click sends a request on a new channel with tag R; A=1 on that channel turns
        ' it into a call with tag G and sets the start time.
        chat.Voicechat_click(xArg)
        Assert.Equal("R", xArg.VoiceChatTag)
        Dim channel As String = xArg.RDVC.Jchannel
        Receive("A", "1", "K", channel)
        Assert.Equal("G", xArg.VoiceChatTag)
        Assert.True(Modcommon.VOICECALL)
        Assert.True(xArg.CallStartTime.Year > 1900)
        ' A second click ends the call and logs "Call to Ann" with the minutes and seconds in this
        ' month's table.
        chat.Voicechat_click(xArg)
        Assert.False(Modcommon.VOICECALL)
        Assert.Matches("^Call to Ann \(\d\d:\d\d\)$", Modcommon.OMLOGDB.GetLogofUser(Modcommon.OMLOGDB.CTableName(Now), 2).Last().Message)
        ' A third click requests again, and A=0 on its channel clears the tag, the call object and
        ' CALLREQUEST.
        chat.Voicechat_click(xArg)
        Receive("A", "0", "K", xArg.RDVC.Jchannel)
        Assert.Equal("", xArg.VoiceChatTag)
        Assert.Null(xArg.RDVC)
        Assert.False(Modcommon.CALLREQUEST)
    End Sub

    <Fact>
    Public Sub VideoCallIsAcceptedInThePopupAndItsToolIconComesBackWhenItEnds()
        SignIn()
        ' ENABLE_VIDEO_CHAT is shared and is set before the video request arrives.
        Modcommon.ENABLE_VIDEO_CHAT = True
        Receive(55, "R", "1", "K", "video-a")
        Application.OpenForms.OfType(Of VoipNotification)().Single().Controls.Find("btnAccept", True).Cast(Of Button)().Single().PerformClick()
        Dim chat As ChatMaster = Modcommon.ICHAT_TABS.GetChatForm("2@chat.local")
        Dim xArg As ExtendsChatArgs = chat.GetExtendsArg()
        Assert.True(Modcommon.VIDEOCALL)
        Assert.Equal("video-a", xArg.RDV.Jchannel)
        ' During the call the video icon sits in the tool container, and when the call ends it
        ' goes back to the panel of more icons.
        Assert.Same(chat.pnlChatToolContainer, chat.picVideoChat.Parent)
        Receive(55, "C", "1", "K", "video-a")
        Assert.Null(xArg.RDV)
        Assert.False(Modcommon.VIDEOCALL)
        Assert.Same(chat.pnlMoreIcons, chat.picVideoChat.Parent)
    End Sub

    ' The server's codec answer (mt=5 cmd=122, as from the peer) sends the request its cmd2 names.
    <Theory>
    <InlineData(56, True, False, False)>
    <InlineData(55, False, True, False)>
    <InlineData(54, False, False, True)>
    Public Sub TheServersCodecAnswerSendsTheRequestOfTheKindItNames(cmd2 As Integer, voice As Boolean, video As Boolean, desktop As Boolean)
        SignIn()
        Dim chat As ChatMaster = Actions.OpenChatWindow(UserCollection.GetUser(2), True, False)
        ' The attribute pairs are set after Receive sets mt=2, so mt is overwritten with 5.
        Receive(122, "mt", "5", "cmd2", cmd2.ToString())
        Dim xArg As ExtendsChatArgs = chat.GetExtendsArg()
        Assert.Equal({voice, video, desktop}, {xArg.RDVC IsNot Nothing, xArg.RDV IsNot Nothing, xArg.RD IsNot Nothing})
        ' Exactly one of the three objects is set, and it is on the sending side; CloseRD then
        ' ends it.
        Assert.True(If(xArg.RDVC, If(xArg.RDV, xArg.RD)).Senderr)
        chat.CloseRD(xArg, "")
    End Sub

    <Fact>
    Public Sub ARequestNobodyAnswersEndsAsAMissedCall()
        SignIn()
        Dim chat As ChatMaster = Actions.OpenChatWindow(UserCollection.GetUser(2), True, False)
        Dim xArg As ExtendsChatArgs = chat.GetExtendsArg()
        chat.Voicechat_click(xArg)
        ' The request timer is shortened to 50 ms, so the unanswered request ends within the 5 s
        ' loop and logs "Call to Ann" with no duration.
        chat._tmrvoicerequest.Interval = 50
        Dim until As Date = Now.AddSeconds(5)
        ' DoEvents lets the request timer tick on this thread.
        While xArg.VoiceChatTag = "R" AndAlso Now < until
            Application.DoEvents()
        End While
        Assert.False(Modcommon.CALLREQUEST)
        Assert.Equal("Call to Ann", Modcommon.OMLOGDB.GetLogofUser(Modcommon.OMLOGDB.CTableName(Now), 2).Last().Message)
    End Sub

    <Fact>
    Public Sub SharedDesktopIsViewedOnRequestAndStopsWhenTheSharerStops()
        SignIn()
        ' A desktop request from the other side opens a viewing session on its channel, with this
        ' side not the sender.
        Dim xArg As ExtendsChatArgs = Receive(54, "R", "1", "K", "desk-a")
        Assert.True(xArg.RD.RemoteDesktop)
        Assert.Equal("desk-a", xArg.RD.Jchannel)
        Assert.False(xArg.RD.Senderr)
        ' The close packet from the sharer clears the session.
        Receive(54, "C", "1", "B", "0")
        Assert.Null(xArg.RD)
    End Sub

    <Fact>
    Public Sub CtrlSClipsAScreenAreaAndTheEditorsSendHandsThePictureToTheChat()
        SignIn()
        Modcommon.SCREENSHOT_PATH = Path.Combine(Modcommon.TEMP_PATH, "Screenshots")
        Dim chat As ChatMaster = Actions.OpenChatWindow(UserCollection.GetUser(2), True, False)
        ' The clipper exists only while the Ctrl+S handler runs, so a timer started before the key
        ' press drags the area from inside that handler.
        Dim drag As New System.Windows.Forms.Timer With {.Interval = 50}
        AddHandler drag.Tick, Sub()
                                  Dim clip As Form = Application.OpenForms.OfType(Of OM.Snip.ScreenClipper)().FirstOrDefault()
                                  If clip Is Nothing Then Return
                                  drag.Stop()
                                  For Each ev As String In {"OnMouseDown", "OnMouseMove", "OnMouseUp"}
                                      ' Down at (10,10) and up at (90,60) select an area 80 wide
                                      ' and 50 high, which becomes the saved picture's size.
                                      GetType(System.Windows.Forms.Control).GetMethod(ev, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(clip, {New System.Windows.Forms.MouseEventArgs(System.Windows.Forms.MouseButtons.Left, 1, If(ev = "OnMouseDown", 10, 90), If(ev = "OnMouseDown", 10, 60), 0)})
                                  Next
                              End Sub
        drag.Start()
        ' txtsend_KeyDown is private, so reflection calls it with Ctrl+S as the key.
        GetType(ChatMaster).GetMethod("txtsend_KeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(chat, {chat.txtSend, New System.Windows.Forms.KeyEventArgs(System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.S)})
        Dim editor As Form = Application.OpenForms.OfType(Of OM.Snip.ImageEditor)().Single()
        editor.Controls.Find("btnSend", True).Cast(Of Button)().Single().PerformClick()
        Application.DoEvents()
        ' Sending saves the picture as the only PNG in the screenshot folder and closes the
        ' editor.
        Dim shot As String = Directory.GetFiles(Modcommon.SCREENSHOT_PATH, "*.png").Single()
        Assert.Equal(New System.Drawing.Size(80, 50), System.Drawing.Image.FromFile(shot).Size)
        Assert.Empty(Application.OpenForms.OfType(Of OM.Snip.ImageEditor)())
    End Sub

    <Fact>
    Public Sub SpellCheckFindsTheMisspeltWordInTheSendBoxOnlyWhileTheOptionIsOn()
        ' The spell checker is set up with a main window before the chat window's extender uses
        ' it.
        NHunspellExtender.ModuleCommon.Init(New frmMain())
        Dim chat As New ChatMaster()
        chat.txtSend.Text = "Please send the reprot today, it's 5pm"
        Modcommon.SPELL_CHECK = True
        ' Each pair is a start and a length: "reprot" starts at index 16 and has 6 letters, and
        ' "it's" and "5pm" are not reported.
        Assert.Equal({New KeyValuePair(Of Integer, Integer)(16, 6)}, chat.NHunspellTextBoxExtender1.GetMisspeltWords(chat.txtSend))
        Modcommon.SPELL_CHECK = False
        ' With SPELL_CHECK off the same text reports nothing.
        Assert.Empty(chat.NHunspellTextBoxExtender1.GetMisspeltWords(chat.txtSend))
    End Sub

    <Fact>
    Public Sub ANamedOutputDeviceGetsTheCustomPlayerAndTheDefaultNameTheDefaultOne()
        Assert.IsType(Of CustomDeviceSound)(Modcommon.GetSoundDeviceInterface(StandInWaveOut.OutputDeviceName))
        Assert.IsType(Of DefaultDeviceSound)(Modcommon.GetSoundDeviceInterface("Default Output Device"))
        Assert.IsType(Of DefaultDeviceSound)(Modcommon.GetSoundDeviceInterface(""))
    End Sub
End Class
