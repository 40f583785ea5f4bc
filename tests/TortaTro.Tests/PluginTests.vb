Imports System.Reflection
Imports System.Reflection.Emit
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.Plugin
Imports TortaTro

' The plugin host: which classes of the DLLs in the plugins folder are taken, and messages routed by plugin id; the
' Office Wall that the server offers at sign-in, opened from its icon, and its count; the tools docked left.
Public Class PluginTests

    ''' <summary>Where the emitted plugin's OnReceived hands its messages.</summary>
    Public NotInheritable Class Sink
        ''' <summary>
        ''' The emitted OnReceived can only reach test state through a static call, so received
        ''' messages collect in this shared list. Tests clear it before they use it.
        ''' </summary>
        Public Shared ReadOnly Received As New List(Of Element)
        Public Shared Sub Record(msg As Element)
            Received.Add(msg)
        End Sub
    End Class

    ' Writes a plugin DLL like the ones the program loads: a listing with a subclass, an abstract listing, a detail
    ' form with a non-public one, and a module whose OnReceived goes to Sink.
    Private Shared Function WritePlugin(dir As String, fileName As String) As String
        ' A new assembly name on each call lets several plugins be emitted into one AppDomain
        ' without their names clashing.
        Dim name As New AssemblyName("Sample" & Guid.NewGuid().ToString("N"))
        ' Save access builds the assembly only to write it into the folder, where FindPlugins
        ' later finds it as a file.
        Dim ab = AppDomain.CurrentDomain.DefineDynamicAssembly(name, AssemblyBuilderAccess.Save, dir)
        Dim mb = ab.DefineDynamicModule(name.Name, fileName)
        Dim lst = mb.DefineType("Sample.PList", TypeAttributes.Public, GetType(List))
        lst.DefineDefaultConstructor(MethodAttributes.Public)
        ' PList is completed before PDeepList derives from it. The tests expect PList, not its
        ' subclass, to be reported as the listing class.
        lst.CreateType()
        Dim deep = mb.DefineType("Sample.PDeepList", TypeAttributes.Public, lst)
        deep.DefineDefaultConstructor(MethodAttributes.Public)
        ' An abstract List subclass with no constructor, which cannot be created; it is not the
        ' one expected as the listing.
        mb.DefineType("Sample.PAbstractList", TypeAttributes.Public Or TypeAttributes.Abstract, GetType(List)).CreateType()
        Dim dtl = mb.DefineType("Sample.PDetail", TypeAttributes.Public, GetType(Details))
        dtl.DefineDefaultConstructor(MethodAttributes.Public)
        ' A non-public Details subclass; the detail class expected is the public PDetail.
        mb.DefineType("Sample.PHiddenDetail", TypeAttributes.NotPublic, GetType(Details)).CreateType()
        Dim modl = mb.DefineType("Sample.PModule", TypeAttributes.Public)
        modl.AddInterfaceImplementation(GetType(IModule))
        ' Each IModule method gets a body that only returns, loading null first when the method
        ' returns a value. DefineMethodOverride ties each body to its interface method.
        For Each m In GetType(IModule).GetMethods()
            Dim impl = modl.DefineMethod(m.Name, MethodAttributes.Public Or MethodAttributes.Virtual Or MethodAttributes.Final Or MethodAttributes.HideBySig Or MethodAttributes.NewSlot,
                                         m.ReturnType, m.GetParameters().Select(Function(p) p.ParameterType).ToArray())
            Dim il = impl.GetILGenerator()
            If m.ReturnType IsNot GetType(Void) Then il.Emit(OpCodes.Ldnull)
            il.Emit(OpCodes.Ret)
            modl.DefineMethodOverride(impl, m)
        Next
        ' OnReceived is not part of IModule; it is an ordinary public method that the host looks
        ' up by name. Ldarg_1 passes the Element, because argument 0 is the instance.
        Dim onReceived = modl.DefineMethod("OnReceived", MethodAttributes.Public, GetType(Void), {GetType(Element)}).GetILGenerator()
        onReceived.Emit(OpCodes.Ldarg_1)
        onReceived.Emit(OpCodes.Call, GetType(Sink).GetMethod("Record"))
        onReceived.Emit(OpCodes.Ret)
        modl.DefineDefaultConstructor(MethodAttributes.Public)
        ' The derived types are completed only after all of them are defined, and PDeepList only
        ' after its base PList is done.
        For Each t In {deep, dtl, modl}
            t.CreateType()
        Next
        ab.Save(fileName)
        ' Save wrote the file into the folder given to DefineDynamicAssembly, so the full path is
        ' that folder plus the file name.
        Return IO.Path.Combine(dir, fileName)
    End Function

    Private Shared Function NewPluginsFolder() As String
        Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), "plugins" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        ' FindPlugins scans PLUGIN_PATH, so each test gets a new, empty folder.
        Modcommon.PLUGIN_PATH = dir
        Return dir
    End Function

    <Fact>
    Public Sub APluginInTheFolderIsFoundAndItsModuleGetsTheMessagesWithItsPluginId()
        WritePlugin(NewPluginsFolder(), "Sample.dll")
        ' Assert.Single also proves that exactly one plugin was found in the folder.
        Dim p As PluginInfo = Assert.Single(PluginServices.FindPlugins())
        Assert.Equal("Sample.PList", p.ListingClassName)
        Assert.Equal("Sample.PDetail", p.DetailClassName)
        Assert.Equal("Sample.PModule", p.IModuleClassName)
        ' As frmMain.AddPluginToLeftPanel joins a module: id from the DLL's name, its OnReceived registered.
        Dim m = DirectCast(PluginServices.CreateInstance(p.AssemblyPath, p.IModuleClassName), IModule)
        ' The plugin id comes from the DLL's file name without its extension, "Sample" here.
        Dim id As String = PluginServices.GetPluginID(IO.Path.GetFileNameWithoutExtension(p.AssemblyPath))
        MessageGrabber.Add(id, PluginServices.GetMethod(m, "OnReceived"))
        Dim mine As New Message(), other As New Message()
        mine.SetAttribute("pluginid", id)
        other.SetAttribute("pluginid", PluginServices.GetPluginID("Other"))
        Sink.Received.Clear()
        MessageGrabber.OnElement(mine)
        MessageGrabber.OnElement(other)
        MessageGrabber.OnElement(New Message())
        ' Only the message whose pluginid matches reaches Sink. A message with another id or with
        ' no id at all is dropped without error.
        Assert.Equal(New Element() {mine}, Sink.Received.ToArray())
    End Sub

    <Fact>
    Public Sub FindPluginsSkipsExcludedBrokenAndPlainDllsAndAddsThePeerServerLast()
        Dim dir = NewPluginsFolder()
        Dim sample = WritePlugin(dir, "Sample.dll")
        ' A copy of the working plugin under this name is still expected to be skipped, so the
        ' name alone keeps it out.
        IO.File.Copy(sample, IO.Path.Combine(dir, "om.client.dll"))
        IO.File.WriteAllText(IO.Path.Combine(dir, "Broken.dll"), "not an assembly")
        ' The xUnit assembly loads fine but contains no plugin types.
        IO.File.Copy(GetType(Assert).Assembly.Location, IO.Path.Combine(dir, "Plain.dll"))
        ' An empty file under the peer server's name still appears in the results, last, with
        ' PeerListener as its server class.
        IO.File.WriteAllText(IO.Path.Combine(dir, "OM.PeerServer.dll"), "")
        Dim found = PluginServices.FindPlugins()
        ' Two entries remain: Sample's module and the peer server, in that order.
        Assert.Equal(2, found.Count)
        Assert.Equal("Sample.PModule", found(0).IModuleClassName)
        Assert.Equal("OM.PeerServer.PeerListener", found(1).IServerClassName)
    End Sub

    <Fact>
    Public Sub TheFirstHandlerOfAnIdWinsAndAModuleWithoutOnReceivedIsIgnored()
        Dim bound As New List(Of String)
        Dim id As String = PluginServices.GetPluginID("First" & Guid.NewGuid().ToString("N"))
        MessageGrabber.Add(id, Sub(el) bound.Add("first"))
        ' A second registration for the same id is ignored; the expected output contains "first"
        ' only.
        MessageGrabber.Add(id, Sub(el) bound.Add("second"))
        ' A module without a fitting OnReceived gets no handler: GetMethod gives Nothing, which is registered as such.
        Dim wrongId As String = PluginServices.GetPluginID("Wrong" & Guid.NewGuid().ToString("N"))
        ' ModuleWithoutHandler's OnReceived takes a String rather than an Element, so the lookup
        ' returns Nothing.
        Dim wrong = PluginServices.GetMethod(New ModuleWithoutHandler(), "OnReceived")
        Assert.Null(wrong)
        MessageGrabber.Add(wrongId, wrong)
        For Each key In {id, wrongId}
            Dim m As New Message()
            m.SetAttribute("pluginid", key)
            ' Dispatching to the id registered with Nothing must not throw, and it adds nothing to
            ' the list.
            MessageGrabber.OnElement(m)
        Next
        Assert.Equal({"first"}, bound.ToArray())
    End Sub

    <Fact>
    Public Sub TheOfficeWallOffered_OpensStandAloneAndTheServersCountReachesItsIcon()
        ' The offered plugin is named "Output Wall", with a space, while every lookup below uses
        ' the key "OutputWall" without one.
        ServerPluginServices.SetPlugins("{""Token"":""t1"",""Plugins"":[{""Name"":""Output Wall"",""URL"":""http://127.0.0.1:9/wall""}]}")
        Dim console0 = Console.Out, out As New IO.StringWriter()
        Console.SetOut(out) ' OutputPlugin.LoadURL writes the address it opens
        PluginServices.OpenWallStandAlonePlugin("OutputWall", True)
        Console.SetOut(console0)
        Dim wall = PluginServices.GetPlugin("OutputWall")
        Try
            ' The opened address is the plugin's URL plus noheader=1, the token from SetPlugins,
            ' and new_window=1 for a stand-alone window.
            Assert.Contains("http://127.0.0.1:9/wall?noheader=1&token=t1&new_window=1", out.ToString())
            Assert.IsType(Of OfficeWall)(wall)
            ' Opened stand-alone, the wall is a top-level window of its own and is registered as a
            ' stand-alone plugin.
            Assert.True(wall.TopLevel)
            Assert.True(PluginServices.CheckExistsStandAlonePlugin("OutputWall"))
        Finally
            PluginServices.ClosePlugin("OutputWall")
            PluginServices.ClearStandAlonePlugins()
        End Try
        Dim counts As New List(Of String)
        ' The handler records each notice as "name=count".
        Dim h As ServerPluginServices.OnServerPluginTopNotifyEventHandler = Sub(n, c) counts.Add(n & "=" & c)
        AddHandler ServerPluginServices.OnServerPluginTopNotify, h
        Try
            For Each name In {"Output Wall", "Output Desk"}
                Dim m As New Message()
                m.SetAttribute("splugin", name)
                m.SetAttribute("count", "3")
                ' Both messages are accepted, but the expected result shows that "Output Desk",
                ' which was never offered, raises no notice.
                Assert.True(ServerPluginServices.ProcessMessage(m))
            Next
            ' A message without an splugin attribute is not taken, so ProcessMessage returns
            ' False.
            Assert.False(ServerPluginServices.ProcessMessage(New Message()))
        Finally
            RemoveHandler ServerPluginServices.OnServerPluginTopNotify, h
            ServerPluginServices.SetPlugins(Nothing)
        End Try
        Assert.Equal({"OutputWall=3"}, counts.ToArray())
    End Sub

    ' The main window shown without its start-up work (Load starts the client and the plugins), as MainWindowTests does.
    Private Shared Function ShownMain(ByRef wasShown As Boolean) As frmMain
        ' Mirrors OpenMain, but it reports whether the window was already visible so the caller
        ' can hide it again only if it was hidden before.
        Dim main As frmMain = TortaTro.My.MyProject.Forms.frmMain
        RemoveHandler main.Load, DirectCast([Delegate].CreateDelegate(GetType(EventHandler), main, GetType(frmMain).GetMethod("frmMain_Load", BindingFlags.Instance Or BindingFlags.NonPublic)), EventHandler)
        main.NotifyIcon1.Visible = False
        wasShown = main.Visible
        main.Show()
        Return main
    End Function

    ' The stand-in (built by .ci/run) on free loopback ports, its web API on the second; the caller kills it.
    Private Shared Function StartServer(ByRef webPort As Integer) As Process
        ' Each listener binds to port 0, so the operating system picks a free port. Both are
        ' started before either stops, so the two ports differ. Stopping them frees the ports for
        ' the server process.
        Dim ports = Enumerable.Range(0, 2).Select(Function(i) New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)).ToArray()
        Dim p = ports.Select(Function(l)
                                 l.Start()
                                 Return CType(l.LocalEndpoint, Net.IPEndPoint).Port
                             End Function).ToArray()
        Array.ForEach(ports, Sub(l) l.Stop())
        ' The server reads users.txt from its build folder, listens on the first port, and serves
        ' its web API on the second.
        Dim server = StandInServer(IO.Path.Combine(ServerFolder(), "bin", "Debug", "net48", "users.txt"), p(0), more:="--web " & p(1))
        webPort = p(1)
        Return server
    End Function

    <Fact>
    Public Sub TheOfficeWallOfferedAtSignInOpensFromItsIconOnTheServersPageAndItsIconShowsTheCount()
        ' WEB_API_PORT is passed ByRef, so StartServer writes the web port straight into the
        ' global the client reads.
        Dim server = StartServer(Modcommon.WEB_API_PORT)
        ExClient.Init(New OM.Client.XMPPClient() With {.ServerIP = "127.0.0.1", .UserId = 1})
        Modcommon.OMDB = New OM.OMDB.OMRepository(IO.Path.Combine(IO.Path.GetTempPath(), "wall" & Guid.NewGuid().ToString("N") & ".db3"))
        Dim wasShown As Boolean
        Dim main As frmMain = ShownMain(wasShown)
        Dim console0 = Console.Out, out As New IO.StringWriter()
        Try
            ' Icons appear only after the server answers, so the loop pumps messages for up to ten
            ' seconds until the wall's icon is found. If none appears, icon stays Nothing and the
            ' NotNull check fails.
            ServerPluginServices.SignInPlugins(Nothing) ' as at sign-in: the server's plugins, then their icons
            Dim icon As PluginImage = Nothing, until = Date.Now.AddSeconds(10)
            While icon Is Nothing AndAlso Date.Now < until
                Windows.Forms.Application.DoEvents()
                icon = DirectCast(main.GetControlFromPluginTools("OutputWall"), PluginImage)
            End While
            Assert.NotNull(icon)
            Console.SetOut(out)
            ' Opened from its icon, the wall is embedded in the main window rather than top-level,
            ' and it becomes the active plugin.
            main.ShowServerPlugin(icon.Controls(0), EventArgs.Empty) ' a click on the icon's picture
            Console.SetOut(console0)
            Assert.False(PluginServices.GetPlugin("OutputWall").TopLevel)
            Assert.Equal("OutputWall", main.ActivePluginName)
            Dim url = out.ToString().Trim()
            ' The printed address must carry the token from the sign-in, and downloading it proves
            ' the server serves the page.
            Assert.Contains("/wall?noheader=1&token=" & ServerPluginServices.GetPluginToken(), url)
            Using wc As New Net.WebClient()
                Assert.Contains("Wall of Alice Adams", wc.DownloadString(url))
            End Using
            ' A count of 4 turns the icon's alert on, and a count of 0 turns it off again.
            For Each count As Short In {4, 0}
                main.AddServerPluginTopNotify("OutputWall", count)
                Windows.Forms.Application.DoEvents()
                Assert.Equal(count > 0, icon.IsAlertNotification())
            Next
        Finally
            ' Console output is restored again here in case an assertion failed while it was still
            ' captured.
            Console.SetOut(console0)
            server.Kill()
            PluginServices.ClosePlugin("OutputWall")
            main.RemoveServerPluginControls("OutputWall")
            If Not wasShown Then main.Hide()
            ServerPluginServices.SetPlugins(Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub APluginsAlertShowsAndClearsItsAlertImageWithoutAHover()
        Dim normal As New Drawing.Bitmap(20, 20), alert As New Drawing.Bitmap(20, 20)
        ' The images are compared by reference with Assert.Same, so separate bitmaps for the
        ' normal and alert states are enough to tell which one is showing.
        Dim img As New PluginImage(normal, normal, alert, alert, "Sample"), tools As New Windows.Forms.Panel()
        tools.Controls.Add(img)
        Dim trayIcon As Drawing.Icon = Nothing
        ' SetPluginAlertIcon finds the icon in the panel by its name "Sample" and switches it to
        ' the alert image.
        OM.Common.SysTray.SetPluginAlertIcon(tools, True, "Sample", Nothing, "", trayIcon, New List(Of String))
        Assert.True(img.IsAlertNotification())
        Assert.Same(alert, img.picPlugin.Image)
        img.HideTopNotification() ' as RemovePluginAlertIcon does
        Assert.Same(normal, img.picPlugin.Image)
    End Sub

    ''' <summary>
    ''' Implements every IModule member as empty. Its OnReceived has the wrong parameter type, so it
    ''' counts as a module with no handler.
    ''' </summary>
    Public Class ModuleWithoutHandler
        Implements IModule
        Public Sub OnReceived(text As String)
        End Sub
        Public Sub Init(host As IPluginHost, pluginID As String, arg1 As String, arg2 As String) Implements IModule.Init
        End Sub
        Public Sub Init(filePath As String, dbPath As String, logDbPath As String, emojiPath As String, saveChatLog As Boolean, isLoggedIn As Boolean) Implements IModule.Init
        End Sub
        Public Sub DelayExecute() Implements IModule.DelayExecute
        End Sub
        Public Sub MoreDelayExecute() Implements IModule.MoreDelayExecute
        End Sub
        Public Sub Close() Implements IModule.Close
        End Sub
        Public Function GetTabInfo(key As String, includeUsers As Boolean) As PluginTabInfo Implements IModule.GetTabInfo
            Return Nothing
        End Function
        Public Function GetOtherInfo() As PluginOtherInfo Implements IModule.GetOtherInfo
            Return Nothing
        End Function
    End Class
End Class
