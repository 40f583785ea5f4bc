' Plugin framework contracts: the module interface, the info a module gives the host, the delegates
' and shared events between the host and plugins.
Namespace Global.OM.Plugin
    ''' <summary>Invoked with the matched text when the user opens a message part that a plugin registered a pattern for.</summary>
    Public Delegate Sub OpenPluginMessage(message As String)
    ''' <summary>Invoked with the reply (a message) of a request that the host made for a plugin.</summary>
    Public Delegate Sub PluginArgDelegate(arg As Object)

    ''' <summary>A non-visual plugin module; it gets the messages stamped with its plugin id through an OnReceived method.</summary>
    Public Interface IModule
        Sub Init(host As IPluginHost, pluginID As String, arg1 As String, arg2 As String)
        Sub Init(filePath As String, dbPath As String, logDbPath As String, emojiPath As String, saveChatLog As Boolean, isLoggedIn As Boolean)
        Sub DelayExecute()
        Sub MoreDelayExecute()
        Sub Close()
        Function GetTabInfo(key As String, includeUsers As Boolean) As PluginTabInfo
        Function GetOtherInfo() As PluginOtherInfo
    End Interface

    ''' <summary>What a plugin group chat tab shows: name, header, subject, users (comma-separated ids) and task details.</summary>
    Public Class PluginTabInfo
        Public Property ChatTabName As String
        Public Property ChatHeader As String
        Public Property ChatSubject As String
        Public Property Users As String
        Public Property Assignee As Long
        Public Property AssigneeName As String
        Public Property TaskStatus As String
        Public Property TaskColor As String
    End Class

    ''' <summary>Other flags of a module ("Information": show its information entries).</summary>
    Public Class PluginOtherInfo
        Public Property Information As String
    End Class

    ''' <summary>Shared events that the host raises for plugins.</summary>
    Public NotInheritable Class PluginEventHandlers
        Public Shared Event AddRecentUser(key As String, isGroupChat As Boolean)
        Public Shared Event RemoveRecentUser(key As String, isGroupChat As Boolean)

        Public Shared Sub RaiseAddRecentUser(key As String, isGroupChat As Boolean)
            RaiseEvent AddRecentUser(key, isGroupChat)
        End Sub

        Public Shared Sub RaiseRemoveRecentUser(key As String, isGroupChat As Boolean)
            RaiseEvent RemoveRecentUser(key, isGroupChat)
        End Sub
    End Class

    Public Enum KnownFolder
        Documents
        Downloads
        LocalAppData
        LocalApplicationDataDirectory
    End Enum

    ''' <summary>Paths of the user's known folders.</summary>
    Public NotInheritable Class KnownFolders
        Public Shared Function GetPath(folder As KnownFolder) As String
            Select Case folder
                Case KnownFolder.Documents
                    Return Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
                Case KnownFolder.Downloads
                    Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "Downloads")
                Case Else ' LocalAppData, LocalApplicationDataDirectory
                    Return Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            End Select
        End Function
    End Class
End Namespace
