' The plugins the chat server offers (SERVER_PLUGINS): lookup by name, local name mapping, icons at sign-in, and the
' plugin notifications; the plugin sign-on protocol (tokens, enabling a module) is a later piece of work.
Imports Newtonsoft.Json
Imports OM.Common

Public NotInheritable Class ServerPluginServices
    Public Enum BOTTOM_NOTIFY_TYPE
        Added = 1
        Deleted = 2
    End Enum

    ''' <summary>Settings key under which the server's plugin list is kept (JSON list of ServerPluginDetails).</summary>
    Public Const SETTINGS_KEY As String = "ServerPlugins"

    Public Shared Event OnServerPluginTopNotify(pluginName As String, count As Short)
    Public Shared Event OnServerPluginMessageNotification(message As String, key As String, pluginName As String)

    Private Shared Function Plugins() As List(Of ServerPluginDetails)
        If SERVER_PLUGINS Is Nothing Then SERVER_PLUGINS = New List(Of ServerPluginDetails)
        Return SERVER_PLUGINS
    End Function

    ''' <summary>Reads the plugin list kept in the settings table into SERVER_PLUGINS.</summary>
    Public Shared Sub LoadPluginsFromDB()
        Try
            Dim json As String = Modcommon.OMDB.GetSettingsValue(SETTINGS_KEY, String.Empty, True)
            SERVER_PLUGINS = If(String.IsNullOrEmpty(json), New List(Of ServerPluginDetails), JsonConvert.DeserializeObject(Of List(Of ServerPluginDetails))(json))
        Catch ex As Exception
            Func.LogData(ex)
            SERVER_PLUGINS = New List(Of ServerPluginDetails)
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

    ''' <summary>Shows the icon of every plugin the server offers.</summary>
    Public Shared Sub SignInPlugins(localPlugins As Object)
        For Each sp As ServerPluginDetails In Plugins().ToList()
            frmMain.ToggleServerPluginIcon(sp.LocalName, sp)
        Next
    End Sub

    ''' <summary>At sign-out: closes the window of every plugin the server offered.</summary>
    Public Shared Sub SignOffPlugins(localPlugins As Object)
        For Each sp As ServerPluginDetails In Plugins().ToList()
            DisablePlugin(localPlugins, sp.LocalName)
        Next
    End Sub

    Public Shared Sub EnablePlugin(localPlugins As Object, pluginName As String, url As String, details As String)
        Throw New NotImplementedException("Server plugin sign-on is not available yet.")
    End Sub

    ''' <summary>Closes the plugin's window when the server no longer offers it.</summary>
    Public Shared Sub DisablePlugin(localPlugins As Object, pluginName As String)
        If PluginServices.CheckPluginExists(pluginName) Then PluginServices.ClosePlugin(pluginName)
    End Sub

    Public Shared Function GetPluginToken(Optional pluginName As String = "") As String
        Throw New NotImplementedException("Server plugin sign-on is not available yet.")
    End Function

    Public Shared Function IsNotownCustomGroup(message As String) As Boolean
        Throw New NotImplementedException("Server plugin notifications are not available yet.")
    End Function

    Public Shared Function GetdifferenceGroupID(message As String) As Integer
        Throw New NotImplementedException("Server plugin notifications are not available yet.")
    End Function

    Public Shared Function getActionCode(message As String) As Integer
        Throw New NotImplementedException("Server plugin notifications are not available yet.")
    End Function
End Class
