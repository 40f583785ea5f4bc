' The plugins the chat server offers (SERVER_PLUGINS): asked from the server's web API at sign-in
' (GET <web api>/oapi/plugins?uid=<user id>, answer {"Token":..., "Plugins":[ServerPluginDetails...]}) and kept in
' the settings table; lookup by name, icons, enabling a plugin's module, tokens, and the notifications that the
' server sends for a plugin (a message with a "splugin" attribute).
Imports Newtonsoft.Json
Imports OM.Common

Public NotInheritable Class ServerPluginServices
    Public Enum BOTTOM_NOTIFY_TYPE
        Added = 1
        Deleted = 2
    End Enum

    ''' <summary>Settings key under which the server's last answer is kept.</summary>
    Public Const SETTINGS_KEY As String = "ServerPlugins"

    Public Shared Event OnServerPluginTopNotify(pluginName As String, count As Short)
    Public Shared Event OnServerPluginMessageNotification(message As String, key As String, pluginName As String)

    ''' <summary>The server's answer: the user's plugin token and the plugins offered.</summary>
    Public Class ServerPluginList
        Public Property Token As String
        Public Property Plugins As List(Of ServerPluginDetails)
    End Class

    Private Shared _token As String = String.Empty

    Private Shared Function Plugins() As List(Of ServerPluginDetails)
        If SERVER_PLUGINS Is Nothing Then SERVER_PLUGINS = New List(Of ServerPluginDetails)
        Return SERVER_PLUGINS
    End Function

    ''' <summary>Takes the server's answer (JSON) as the current list; an empty or unreadable answer gives no plugins.</summary>
    Public Shared Sub SetPlugins(json As String)
        Dim list As ServerPluginList = Nothing
        Try
            If Not String.IsNullOrEmpty(json) Then list = JsonConvert.DeserializeObject(Of ServerPluginList)(json)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        _token = If(list?.Token, String.Empty)
        SERVER_PLUGINS = If(list?.Plugins, New List(Of ServerPluginDetails))
        SERVER_PLUGINS.RemoveAll(Function(p) p Is Nothing OrElse String.IsNullOrEmpty(p.Name))
        For Each p In SERVER_PLUGINS
            If String.IsNullOrEmpty(p.LocalName) Then p.LocalName = TrimPluginName(p.Name)
        Next
    End Sub

    ''' <summary>Reads the list kept in the settings table into SERVER_PLUGINS.</summary>
    Public Shared Sub LoadPluginsFromDB()
        Try
            SetPlugins(Modcommon.OMDB.GetSettingsValue(SETTINGS_KEY, String.Empty, True))
        Catch ex As Exception
            Func.LogData(ex)
            SetPlugins(Nothing)
        End Try
    End Sub

    Public Shared Function GetServerPlugin(name As String) As ServerPluginDetails
        Return Plugins().FirstOrDefault(Function(p) String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Shared Function GetServerPluginByLocalPluginName(localName As String) As ServerPluginDetails
        Return Plugins().FirstOrDefault(Function(p) String.Equals(p.LocalName, localName, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Shared Sub RemoveServerPlugin(localName As String)
        Plugins().RemoveAll(Function(p) String.Equals(p.LocalName, localName, StringComparison.OrdinalIgnoreCase))
    End Sub

    ''' <summary>The plugin name without spaces ("Output Wall" gives "OutputWall").</summary>
    Public Shared Function TrimPluginName(name As String) As String
        Return If(name, String.Empty).Replace(" ", String.Empty)
    End Function

    ''' <summary>Plugin name of a plugin list form's class: its namespace part (OM.Task.TaskList gives Task).</summary>
    Public Shared Function GetPluginNameFromPluginListName(listClassName As String) As String
        Dim parts() As String = If(listClassName, String.Empty).Split("."c)
        Return If(parts.Length > 2, parts(parts.Length - 2), listClassName)
    End Function

    ''' <summary>Asks the server for its plugins in the background (the kept list when it can't be reached), then shows their icons.</summary>
    Public Shared Sub SignInPlugins(localPlugins As Object)
        Dim url As String = String.Format("{0}/oapi/plugins?uid={1}", GetWebApiUrl(), ExClient.Client().UserId)
        Dim main As frmMain = frmMain ' the form's default instance belongs to this (the UI) thread
        Threading.Tasks.Task.Run(
            Sub()
                Try
                    Using wc As New Net.WebClient With {.Encoding = Text.Encoding.UTF8}
                        Dim json As String = wc.DownloadString(url)
                        Modcommon.OMDB.SaveSettingstoDB(SETTINGS_KEY, json)
                        SetPlugins(json)
                    End Using
                Catch ex As Exception
                    Func.LogData("SignInPlugins: " & url, ex)
                    LoadPluginsFromDB()
                End Try
                main.BeginInvoke(New MethodInvoker(
                    Sub()
                        For Each sp As ServerPluginDetails In Plugins().ToList()
                            main.ToggleServerPluginIcon(sp.LocalName, sp)
                        Next
                        PluginServices.OpenStandAlonePlugins()
                    End Sub))
            End Sub)
    End Sub

    ''' <summary>At sign-out: closes the window of every plugin the server offered.</summary>
    Public Shared Sub SignOffPlugins(localPlugins As Object)
        For Each sp As ServerPluginDetails In Plugins().ToList()
            DisablePlugin(localPlugins, sp.LocalName)
        Next
    End Sub

    ''' <summary>The server offers the plugin: its module (loaded from the plugins folder) gets the signed-in user's paths.</summary>
    Public Shared Sub EnablePlugin(localPlugins As Object, pluginName As String, url As String, details As String)
        Dim className As String = If(pluginName = "OutputDesk", "OM.Desk.DeskModule", If(pluginName = "Task", "OM.Task.TaskModule", Nothing))
        For Each m As OM.Plugin.IModule In Modcommon.PLUGIN_MODULES.Where(Function(x) x.GetType().FullName = className)
            Try
                m.Init(FILE_PATH, IO.Path.Combine(ToDbPath(FILE_PATH), "OM.db3"), IO.Path.Combine(ToDbPath(LOG_PATH), "OMLog.db3"), EMOJIIMGPATH, CHATLOG_SAVE, True)
            Catch ex As Exception
                Func.LogData(ex)
            End Try
        Next
    End Sub

    ''' <summary>Closes the plugin's window when the server no longer offers it.</summary>
    Public Shared Sub DisablePlugin(localPlugins As Object, pluginName As String)
        If PluginServices.CheckPluginExists(pluginName) Then PluginServices.ClosePlugin(pluginName)
    End Sub

    ''' <summary>The user's plugin token from the server; a named plugin's own token where it has one.</summary>
    Public Shared Function GetPluginToken(Optional pluginName As String = "") As String
        Dim p = If(String.IsNullOrEmpty(pluginName), Nothing, Plugins().FirstOrDefault(Function(x) TrimPluginName(x.Name) = pluginName OrElse x.LocalName = pluginName))
        Return If(String.IsNullOrEmpty(p?.Token), _token, p.Token)
    End Function

    ''' <summary>
    ''' A message from the server for one of its plugins ("splugin" = the plugin's name): "count" sets the icon's
    ''' notification count, a body is raised as the plugin's message. False when the message is not one of these.
    ''' </summary>
    Public Shared Function ProcessMessage(msg As OM.Packet.protocol.client.Message) As Boolean
        If msg Is Nothing OrElse Not msg.HasAttribute("splugin") Then Return False
        Dim sp = GetServerPlugin(msg.GetAttribute("splugin"))
        If sp Is Nothing Then Return True
        Dim count As Short
        If Short.TryParse(msg.GetAttribute("count"), count) Then RaiseEvent OnServerPluginTopNotify(sp.LocalName, count)
        If Not String.IsNullOrEmpty(msg.Body) Then RaiseEvent OnServerPluginMessageNotification(msg.Body, msg.Id, sp.LocalName)
        Return True
    End Function

    ' Custom group notices of a plugin: "CG|<group id>|<action code>|<id of the user who acted>".
    Private Shared Function CustomGroupNotice(message As String) As String()
        Dim parts() As String = If(message, String.Empty).Split("|"c)
        Return If(parts.Length = 4 AndAlso parts(0) = "CG", parts, Nothing)
    End Function

    Public Shared Function IsNotownCustomGroup(message As String) As Boolean
        Dim parts = CustomGroupNotice(message)
        Return parts IsNot Nothing AndAlso parts(3) <> CStr(ExClient.Client().UserId)
    End Function

    Public Shared Function GetdifferenceGroupID(message As String) As Integer
        Return CInt(CustomGroupNotice(message)(1))
    End Function

    Public Shared Function getActionCode(message As String) As Integer
        Return CInt(CustomGroupNotice(message)(2))
    End Function
End Class
