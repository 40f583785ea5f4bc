' Discovers plugin assemblies in the plugins folder by reflection. It records which public classes
' derive from the listing or details base types or implement IModule, and later creates those
' classes and binds module methods as message delegates. FindPlugins skips the dependency names in
' _exceptionList and hands every other DLL to ExamineAssembly; it then adds the peer server entry
' by hand, so that assembly's types are never scanned. Open output plugin windows live in
' Util.PluginForms, keyed by name, while _standAlonePlugins tracks which names were opened
' standalone. Task, desk and wall features are reached only when ServerPluginServices reports the
' matching server plugin.
Imports OM.Packet.protocol.client
Imports OM.Plugin

Friend NotInheritable Class PluginServices

#Region "Variables"
    ''' <summary>
    ''' File name of the peer server assembly. It sits in _exceptionList so the scan skips it, and
    ''' FindPlugins then registers it with a fixed listener class name.
    ''' </summary>
    Private Shared _peerServerDLL As String = "OM.PeerServer.dll"

    ''' <summary>
    ''' Assemblies in the plugins folder that are dependencies rather than plugins. FindPlugins
    ''' compares file names against this list ignoring case, so these are never loaded for
    ''' inspection.
    ''' </summary>
    Private Shared _exceptionList() As String = { _
        "System.Data.SQLite.dll", _
        "System.Data.SQLite.Linq.dll", _
        "OM.Packet.dll", _
        "EntityFramework.dll", _
        "HtmlEditor.dll", _
        "OM.Client.dll", _
        "OM.Common.dll", _
        "OM.File.dll", _
        "OM.OMDB.dll", _
        "OM.Plugin.dll", _
        "OM.Tab.dll", _
        "OM.User.dll", _
        "OM.RD.dll", _
        "TeamTalk4Pro.dll", _
        "TeamTalk4Pro.NET.dll", _
        "Newtonsoft.Json.dll", _
        "NHunspell.dll", _
        "NHunspellExtender.dll", _
        PluginServices._peerServerDLL, _
        "System.Data.SQLite.EF6.dll", _
        "System.Net.Http.dll", _
        "TeamTalk5Pro.NET.dll", _
        "TeamTalk5Pro.dll", _
        "OM.FileReader.dll"}

    ''' <summary>
    ''' Names of plugins opened as standalone windows. AddStandAlonePlugin keeps the entries unique,
    ''' and OpenStandAlonePlugins empties the list before reopening.
    ''' </summary>
    Private Shared _standAlonePlugins As New List(Of String)
#End Region

#Region "PluginID"
    ''' <summary>
    ''' Derives the id from the plugin name by passing it to OM.Common.Func.Encrypt with a fixed
    ''' key; SendMessageToPlugin stamps the result on messages as the pluginid attribute.
    ''' </summary>
    Public Shared Function GetPluginID(pluginName As String) As String
        Return OM.Common.Func.Encrypt(pluginName, "PLUGIN_ID_KEY")
    End Function
#End Region

#Region "Find DLL"
    ''' <summary>
    ''' Returns one PluginInfo for each DLL in PLUGIN_PATH that contains a matching type, plus the
    ''' peer server entry when its file exists. A DLL that fails to load or to be examined is logged
    ''' and skipped, so one bad file does not stop the scan.
    ''' </summary>
    Public Shared Function FindPlugins() As List(Of PluginInfo)
        Dim list As New List(Of PluginInfo)
        Dim plugin As PluginInfo
        ' Lists only the top level of the folder; subfolders are not searched.
        Dim files() As String = IO.Directory.GetFileSystemEntries(PLUGIN_PATH, "*.dll")
        For i As Integer = 0 To files.Length - 1
            Try
                ' Only the file name part is compared, so "Plugins\om.common.dll" matches
                ' "OM.Common.dll" whatever its case.
                If _exceptionList.Contains(IO.Path.GetFileName(files(i)), StringComparer.CurrentCultureIgnoreCase) Then
                    Continue For
                End If
                ' The loaded assembly stays in the process whether or not it qualifies;
                ' ExamineAssembly returns Nothing when no public concrete type matches.
                plugin = ExamineAssembly(System.Reflection.Assembly.UnsafeLoadFrom(files(i)))
                If plugin IsNot Nothing Then
                    list.Add(plugin)
                End If
            Catch ex As Exception
                OM.Common.Func.LogData("FindPlugins", ex)
            End Try
        Next

        ' The peer server DLL is excluded from the scan above and registered here with only
        ' AssemblyPath and IServerClassName set, so its listing, detail and module names stay
        ' Nothing.
        Dim peerserverdll As String = IO.Path.Combine(PLUGIN_PATH, _peerServerDLL)
        If IO.File.Exists(peerserverdll) Then
            plugin = New PluginInfo
            plugin.AssemblyPath = peerserverdll
            plugin.IServerClassName = "OM.PeerServer.PeerListener"
            list.Add(plugin)
        End If

        Return list
    End Function

    ''' <summary>
    ''' Fills a single PluginInfo from the assembly's public, non-abstract classes. A class whose
    ''' direct base is OM.Plugin.List sets ListingClassName, one whose direct base is Details sets
    ''' DetailClassName, and one implementing IModule sets IModuleClassName. Indirect subclasses are
    ''' not matched, and if several classes match one role the last one wins. Returns Nothing when
    ''' nothing matches.
    ''' </summary>
    Private Shared Function ExamineAssembly(ByVal oDLL As System.Reflection.Assembly) As PluginInfo
        Dim info As PluginInfo
        info = Nothing
        Dim baseType As Type = GetType(OM.Plugin.List)
        Dim detaiType As Type = GetType(OM.Plugin.Details)
        Dim imoduleType As Type = GetType(IModule)
        Try
            ' If GetTypes throws, for example because a referenced assembly cannot be resolved,
            ' the loop never starts and the method logs the error and returns Nothing.
            For Each type As Type In oDLL.GetTypes
                If type.IsPublic Then
                    ' This is a bitwise test of the Abstract flag. Interfaces carry that flag too,
                    ' so they are skipped here.
                    If (type.Attributes And System.Reflection.TypeAttributes.Abstract) <> System.Reflection.TypeAttributes.Abstract Then
                        ' Object has no BaseType, and this check also gates the IModule scan
                        ' below.
                        If type.BaseType IsNot Nothing Then
                            If type.BaseType.Equals(baseType) Then
                                If info Is Nothing Then info = New PluginInfo
                                info.AssemblyPath = oDLL.Location
                                info.ListingClassName = type.FullName
                            ElseIf type.BaseType.Equals(detaiType) Then
                                If info Is Nothing Then info = New PluginInfo
                                info.AssemblyPath = oDLL.Location
                                info.DetailClassName = type.FullName
                            End If

                            ' This runs independently of the base-type test, so one class can fill
                            ' both a listing or detail role and the module role.
                            For Each interfaceType As Type In type.GetInterfaces()
                                ' Matching is by Type identity, so only the IModule type loaded in
                                ' this process counts; a separately loaded copy of that interface
                                ' is a distinct Type.
                                If interfaceType Is imoduleType Then
                                    If info Is Nothing Then info = New PluginInfo
                                    info.AssemblyPath = oDLL.Location
                                    info.IModuleClassName = type.FullName
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            OM.Common.Func.LogData("ExamineAssembly: " & oDLL.FullName, ex)
        End Try
        Return info
    End Function

#Region "Create"
    ''' <summary>
    ''' Creates className with its parameterless constructor. It returns Nothing for an empty class
    ''' name, for a class that Assembly.CreateInstance cannot find, or when any exception occurs,
    ''' which is logged.
    ''' </summary>
    Public Shared Function CreateInstance(assemblePath As String, className As String) As Object
        Dim result As Object = Nothing
        Try
            'Gets correct Dependent Assembly by attempting to load the class
            If Not String.IsNullOrEmpty(className) Then
                Dim dll As Reflection.Assembly = Reflection.Assembly.UnsafeLoadFrom(assemblePath)
                If dll IsNot Nothing Then
                    result = dll.CreateInstance(className)
                End If
                dll = Nothing
            End If
        Catch ex As Exception
            OM.Common.Func.LogData("CreateInstance", ex)
            result = Nothing
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Passes arg1 as the only constructor argument. If GetType finds no such class,
    ''' Activator.CreateInstance throws on the Nothing type, and the error is logged and gives
    ''' Nothing.
    ''' </summary>
    Public Shared Function CreateInstance(assemblePath As String, className As String, arg1 As String) As Object
        Dim result As Object
        Try
            result = Activator.CreateInstance(Reflection.Assembly.UnsafeLoadFrom(assemblePath).GetType(className), New Object() {arg1})
        Catch ex As Exception
            OM.Common.Func.LogData("CreateInstance2", ex)
            result = Nothing
        End Try
        Return result
    End Function
#End Region
#End Region

    ''' <summary>
    ''' Finds the first public method on the module's runtime type whose name equals methodName
    ''' (case-sensitive) and binds it to the module as an ElementDelegate. Returns Nothing when no
    ''' method has that name or the first one found does not fit the delegate signature.
    ''' </summary>
    Public Shared Function GetMethod(ByVal iModule As IModule, methodName As String) As MessageGrabber.ElementDelegate
        Dim eMethod As MessageGrabber.ElementDelegate = Nothing
        Try
            Dim mi() As Reflection.MethodInfo = iModule.GetType.GetMethods
            For Each m As Reflection.MethodInfo In mi
                If m.Name.Equals(methodName) Then
                    ' With throwOnBindFailure set to False, CreateDelegate returns Nothing instead
                    ' of throwing when the signature does not fit.
                    Dim d As [Delegate] = [Delegate].CreateDelegate(GetType(MessageGrabber.ElementDelegate), iModule, m, False)

                    ' The search stops at the first name match even when binding fails, so a later
                    ' overload is not tried.
                    If d Is Nothing Then Exit For

                    eMethod = CType(d, MessageGrabber.ElementDelegate)
                    Exit For
                End If
            Next
        Catch ex As Exception
            OM.Common.Func.LogData("GetMethod", ex)
            Return Nothing
        End Try

        Return eMethod
    End Function

    ''' <summary>
    ''' Sets the shared PLUGIN_PATH to rootPath\Plugins, the folder FindPlugins scans, and creates
    ''' that folder through OM.Common.Func.CreateDir.
    ''' </summary>
    Public Shared Sub CopyDefaultPluginFiles(rootPath As String)
        Dim files() As String = {
            "EntityFramework.dll",
            "OM.Client.dll",
            "OM.Common.dll",
            "OM.File.dll",
            "OM.OMDB.dll",
            "OM.Packet.dll",
            "OM.Plugin.dll",
            "OM.User.dll",
            "System.Data.SQLite.dll"
        }
        PLUGIN_PATH = IO.Path.Combine(rootPath, "Plugins")
        OM.Common.Func.CreateDir(PLUGIN_PATH)
    End Sub

    ''' <summary>
    ''' Rebuilds the standalone list from scratch and opens the wall window only when both the user
    ''' setting and the server plugin allow it; errors are logged, not raised.
    ''' </summary>
    Public Shared Sub OpenStandAlonePlugins()
        Try
            ClearStandAlonePlugins()
            If IsWallStandAlone() Then
                OpenWallStandAlonePlugin("OutputWall")
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when standalone output settings exist, their OutputWallStandAlone value
    ''' converts to True, and the server reports an "Output Wall" plugin. Every other path,
    ''' including a logged exception, falls off the end and yields the Boolean default of False.
    ''' </summary>
    Public Shared Function IsWallStandAlone() As Boolean
        Try
            Dim s = UserSettings.GetStandAloneOutputPlugins()
            If s IsNot Nothing Then
                Dim sp = ServerPluginServices.GetServerPlugin("Output Wall")
                If OM.Common.Func.CBoolean(s.OutputWallStandAlone) AndAlso sp IsNot Nothing Then
                    Return True
                End If
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Creates and registers the wall window only if no form is stored under this name yet, so a
    ''' second call does nothing. The name goes into both the standalone list and Util.PluginForms
    ''' before LoadWall runs.
    ''' </summary>
    Public Shared Sub OpenWallStandAlonePlugin(plugin As String, Optional needHidden As Boolean = True)
        Try
            ' GetPlugin yields Nothing when no form is stored under the name or the lookup fails,
            ' and either case leads to a new window.
            Dim fPlugin As OfficeWall = GetPlugin(plugin)
            If fPlugin Is Nothing Then
                fPlugin = New OfficeWall
                AddStandAlonePlugin(plugin)
                AddPlugin(plugin, fPlugin)
                fPlugin.LoadWall(True, "new_window=1")
                fPlugin.StandAloneOpenAndHidden(needHidden)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Dispatches msg through MessageGrabber.OnElement once for each loaded module whose runtime
    ''' type name is OM.Task.TaskModule, and only while the server reports the "Output Task" plugin.
    ''' The message object itself receives the pluginid attribute.
    ''' </summary>
    Public Shared Sub SendMessageToPlugin(pluginName As String, msg As Message)
        For Each iModule As OM.Plugin.IModule In Modcommon.PLUGIN_MODULES
            Try
                ' Matching is by the full type name string, so any class with that exact name
                ' qualifies.
                If iModule.GetType().ToString() = "OM.Task.TaskModule" Then
                    If ServerPluginServices.GetServerPlugin("Output Task") Is Nothing Then Continue For
                    Dim pluginId As String = PluginServices.GetPluginID("OM.Task")
                    msg.SetAttribute("pluginid", pluginId)
                    MessageGrabber.OnElement(msg)
                End If
            Catch ex As Exception
                OM.Common.Func.LogData(ex)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Maps the plugin name to a module type name and to the server plugin that must be enabled,
    ''' then asks the first matching loaded module for tab info about key. "Task" and "OutputDesk"
    ''' are recognised; for any other name moduleName stays Nothing, no type name equals it, and the
    ''' result is Nothing. Nothing is also returned when the server plugin is missing or GetTabInfo
    ''' throws.
    ''' </summary>
    Public Shared Function GetPluginTabInfo(pluginName As String, key As String, Optional includeUsers As Boolean = False) As OM.Plugin.PluginTabInfo
        Dim result As PluginTabInfo
        Dim moduleName As String
        Dim serverName As String

        Select Case pluginName
            Case "Task"
                moduleName = "OM.Task.TaskModule"
                serverName = "Output Task"
            Case "OutputDesk"
                moduleName = "OM.Desk.DeskModule"
                serverName = "Output Desk"
        End Select

        For Each iModule As OM.Plugin.IModule In Modcommon.PLUGIN_MODULES
            Try
                If iModule.GetType().ToString() = moduleName Then
                    ' Once the module is found, a disabled server plugin ends the search with
                    ' Nothing instead of looking further.
                    If ServerPluginServices.GetServerPlugin(serverName) Is Nothing Then Exit For
                    result = iModule.GetTabInfo(key, includeUsers)
                    Exit For
                End If
            Catch ex As Exception
                OM.Common.Func.LogData(ex)
            End Try
        Next

        Return result
    End Function

    ''' <summary>
    ''' Works like GetPluginTabInfo, but only "Task" is recognised. It returns the Task module's
    ''' GetOtherInfo when the "Output Task" server plugin is present, and Nothing otherwise.
    ''' </summary>
    Public Shared Function GetPluginOtherInfo(pluginName As String) As OM.Plugin.PluginOtherInfo
        Dim result As PluginOtherInfo
        Dim moduleName As String
        Dim serverName As String

        Select Case pluginName
            Case "Task"
                moduleName = "OM.Task.TaskModule"
                serverName = "Output Task"
            Case Else
        End Select

        For Each iModule As OM.Plugin.IModule In Modcommon.PLUGIN_MODULES
            Try
                If iModule.GetType().ToString() = moduleName Then
                    If ServerPluginServices.GetServerPlugin(serverName) Is Nothing Then Exit For
                    result = iModule.GetOtherInfo()
                    Exit For
                End If
            Catch ex As Exception
                OM.Common.Func.LogData(ex)
            End Try
        Next
        Return result
    End Function

    ''' <summary>
    ''' If the server lookup throws, the error is logged and the function returns the default False.
    ''' </summary>
    Public Shared Function IsTaskPluginEnabled() As Boolean
        Try
            Return ServerPluginServices.GetServerPlugin("Output Task") IsNot Nothing
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' As with IsTaskPluginEnabled, an exception is logged and gives False.
    ''' </summary>
    Public Shared Function IsVideoConferencePluginEnabled() As Boolean
        Try
            Return ServerPluginServices.GetServerPlugin("Video Conference Integration") IsNot Nothing
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Strips the server prefix, then maps keys starting with "OT" or "OUT" to "Task"; any other
    ''' key, or an error, gives Nothing. Example: with server "srv", "srv_OT12" becomes "OT12" and
    ''' returns "Task".
    ''' </summary>
    Public Shared Function GetPluginNameFromKey(key As String) As String
        Dim moduleName As String
        Try
            key = ReplaceGroupChatKey(key)
            If key.StartsWith("OT") OrElse key.StartsWith("OUT") Then
                moduleName = "Task"
            End If

            Return moduleName
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Uses the same prefix test as GetPluginNameFromKey but returns a Boolean; a Nothing or empty
    ''' key becomes an empty string and gives False.
    ''' </summary>
    Public Shared Function IsPluginGroupChat(key As String) As Boolean
        Try
            key = ReplaceGroupChatKey(key)
            Return key.StartsWith("OT") OrElse key.StartsWith("OUT")
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Removes every occurrence of "&lt;server&gt;_", where the server comes from the current
    ''' client's JID, not just a leading one. Nothing or empty keys come back as String.Empty, so
    ''' the callers' StartsWith never receives Nothing.
    ''' </summary>
    Private Shared Function ReplaceGroupChatKey(gKey As String) As String
        If String.IsNullOrEmpty(gKey) Then
            Return String.Empty
        End If
        Return gKey.Replace($"{ExClient.Client().MyJid.Server}_", "")
    End Function

#Region "OutputPlugins"
    ''' <summary>
    ''' Any exception is swallowed, and the function then returns False.
    ''' </summary>
    Public Shared Function CheckPluginExists(name As String) As Boolean
        Try
            Return Util.PluginForms.Contains(name)
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' A failed lookup or cast is swallowed and yields Nothing.
    ''' </summary>
    Public Shared Function GetPlugin(name As String) As OutputPlugin
        Try
            Return DirectCast(Util.PluginForms(name), OutputPlugin)
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' An existing entry is replaced rather than raising a duplicate-key error; the old form is
    ''' dropped from the table but is not closed or disposed.
    ''' </summary>
    Public Shared Sub AddPlugin(name As String, fPlugin As OutputPlugin)
        Try
            If CheckPluginExists(name) Then
                Util.PluginForms.Remove(name)
            End If
            Util.PluginForms.Add(name, fPlugin)
        Catch ex As Exception

        End Try
    End Sub

    Public Shared Sub RemovePlugin(name As String)
        Try
            Util.PluginForms.Remove(name)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Hides the tray icon, removes the entry, then closes and disposes the form, so the table
    ''' never holds a closed form. A missing form exits early, and any exception is swallowed.
    ''' </summary>
    Public Shared Sub ClosePlugin(name As String)
        Try
            Dim plugin As OutputPlugin = DirectCast(Util.PluginForms(name), OutputPlugin)
            If plugin Is Nothing Then Exit Sub

            plugin.ToggleSystemTrayIcon(False)

            Util.PluginForms.Remove(name)

            plugin.Close()
            plugin.Dispose()
            plugin = Nothing
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Closes the first key until the table is empty. RemovePlugin after ClosePlugin removes the
    ''' key even when ClosePlugin exits early on a Nothing entry, which would otherwise repeat the
    ''' same key forever.
    ''' </summary>
    Public Shared Sub ClearPlugins()
        Try
            Do While Util.PluginForms.Keys.Count > 0
                Dim key As String = CStr(Util.PluginForms.Keys(0))
                ClosePlugin(key)
                RemovePlugin(key)
            Loop
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "Stand Alone Plugins"
    Public Shared Sub AddStandAlonePlugin(plugin As String)
        Try
            If Not CheckExistsStandAlonePlugin(plugin) Then
                _standAlonePlugins.Add(plugin)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' List.Remove deletes only the first match and ignores absent names; because
    ''' AddStandAlonePlugin keeps names unique, one call removes the name completely.
    ''' </summary>
    Public Shared Sub RemoveStandAlonePlugin(plugin As String)
        Try
            _standAlonePlugins.Remove(plugin)
        Catch ex As Exception

        End Try
    End Sub

    Public Shared Function CheckExistsStandAlonePlugin(plugin As String) As Boolean
        Try
            Return _standAlonePlugins.Contains(plugin)
        Catch ex As Exception

        End Try
    End Function

    Public Shared Sub ClearStandAlonePlugins()
        Try
            _standAlonePlugins.Clear()
        Catch ex As Exception

        End Try
    End Sub
#End Region
End Class

''' <summary>
''' Describes one discovered plugin: the assembly path plus the full class name found for each role.
''' A role with no matching class leaves its property Nothing, and only the peer server entry sets
''' IServerClassName.
''' </summary>
Public Class PluginInfo
#Region "Properties"
    Private _AssemblyPath As String
    Public Property AssemblyPath() As String
        Get
            Return Me._AssemblyPath
        End Get
        Set(value As String)
            Me._AssemblyPath = value
        End Set
    End Property

    Private _ListingClassName As String
    Public Property ListingClassName() As String
        Get
            Return Me._ListingClassName
        End Get
        Set(value As String)
            Me._ListingClassName = value
        End Set
    End Property

    Private _DetailClassName As String
    Public Property DetailClassName() As String
        Get
            Return Me._DetailClassName
        End Get
        Set(value As String)
            Me._DetailClassName = value
        End Set
    End Property

    Private _IModuleClassName As String
    Public Property IModuleClassName() As String
        Get
            Return Me._IModuleClassName
        End Get
        Set(value As String)
            Me._IModuleClassName = value
        End Set
    End Property

    Private _IServerClassName As String
    Public Property IServerClassName() As String
        Get
            Return Me._IServerClassName
        End Get
        Set(value As String)
            Me._IServerClassName = value
        End Set
    End Property
#End Region
End Class
