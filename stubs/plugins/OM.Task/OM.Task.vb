' Stand-in for the maker's task plugin (OM.Task, not to be had here): only what the program calls by class name.
' TaskModule receives what the program sends it (SendMessageToPlugin: "createtask"/"autocreatetask" make a task
' from a chat message, cmd 116 asks for a refresh) and answers the tab info of a task group chat ("OT<n>" keys);
' TaskList lists the tasks. Tasks are kept in memory while the program runs.
Imports OM.Packet.protocol.client

Namespace Global.OM.Task
    Public Class TaskItem
        Public Property Key As String
        Public Property Title As String
        Public Property Project As String
        Public Property Users As String
        Public Overrides Function ToString() As String
            Return String.Format("{0}  {1}{2}", Key, Title, If(String.IsNullOrEmpty(Project), "", "  [" & Project & "]"))
        End Function
    End Class

    Public Class TaskModule
        Inherits StandInModule

        Friend Shared ReadOnly Tasks As New List(Of TaskItem)
        Friend Shared Event TasksChanged()

        ' The stand-in keeps its tasks in memory: no host calls, paths, database or deferred work.
        Public Overrides Sub Close()
            SyncLock Tasks
                Tasks.Clear()
            End SyncLock
        End Sub

        ''' <summary>The task whose key ends the group chat key (the server prefix "server_" may lead it); Nothing for another key.</summary>
        Public Overrides Function GetTabInfo(key As String, includeUsers As Boolean) As PluginTabInfo
            Dim t As TaskItem
            SyncLock Tasks
                t = Tasks.FirstOrDefault(Function(x) key = x.Key OrElse If(key, "").EndsWith("_" & x.Key))
            End SyncLock
            If t Is Nothing Then Return Nothing
            Return New PluginTabInfo With {.ChatTabName = t.Title, .ChatHeader = t.Project, .ChatSubject = t.Title, .Users = If(includeUsers, t.Users, Nothing)}
        End Function

        ''' <summary>Information "False": this stand-in takes no time-tracking notifications.</summary>
        Public Overrides Function GetOtherInfo() As PluginOtherInfo
            Return New PluginOtherInfo With {.Information = "False"}
        End Function

        Public Sub OnReceived(msg As OM.Packet.protocol.Element)
            Dim m = TryCast(msg, Message)
            If m Is Nothing Then Return
            If m.HasAttribute("createtask") OrElse m.HasAttribute("autocreatetask") Then
                SyncLock Tasks
                    Tasks.Add(New TaskItem With {.Key = "OT" & (Tasks.Count + 1), .Title = m.Body, .Project = m.GetAttribute("projectname"),
                              .Users = String.Join(",", {m.From?.User, m.To?.User}.Where(Function(u) Not String.IsNullOrEmpty(u)))})
                End SyncLock
            End If
            RaiseEvent TasksChanged()
        End Sub
    End Class

    Public Class TaskList
        Inherits List

        Private ReadOnly lstTasks As New ListBox With {.Dock = DockStyle.Fill, .IntegralHeight = False}

        Public Sub New()
            PluginName = "Task"
            ToolTipText = "Task"
            Text = "Task"
            Icon = Badge(Color.SlateGray, "T")
            SelectedIcon = Badge(Color.DarkOrange, "T")
            Controls.Add(lstTasks)
            AddHandler TaskModule.TasksChanged, AddressOf Fill
            Fill()
        End Sub

        Private Sub Fill()
            ShowItems(lstTasks, TaskModule.Tasks, Function() TaskModule.Tasks.ToArray())
        End Sub

        Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
            RemoveHandler TaskModule.TasksChanged, AddressOf Fill
            MyBase.OnFormClosed(e)
        End Sub
    End Class
End Namespace
