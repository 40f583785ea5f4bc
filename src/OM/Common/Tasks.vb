' Pending work of the client: packets kept until something they wait for arrives (ToDoTask), delayed calls
' (ToDoIntervalTask) and callbacks that wait for a server answer (ToDoDelegateArgTask).
Imports System.Threading
Imports OM.Client
Imports OM.Packet.protocol

Namespace Global.OM.Common

    Public Delegate Sub TaskArgDelegate(ByVal m As OM.Packet.protocol.client.Message)
    Public Delegate Sub IntervalTaskDelegate()
    Public Delegate Sub IntervalTaskArgDelegate(ByVal args As String())

    ''' <summary>A packet kept under a key until ToDoTask.DoTask runs it (or its delay runs out).</summary>
    Public Class TaskInfo
        Public Property Key As String
        Public Property Client As XMPPClient
        Public Property Packet As Element
        ' The task waits for a user's roster entry (its key is the user's JID).
        Public Property WaitForUser As Boolean
        ' When run, the packet is sent to the server instead of being handled as received.
        Public Property SendToServer As Boolean
        ' Seconds after which the task runs by itself; 0 waits for DoTask.
        Public Property Delay As Short
        Public Property Arg1 As String
    End Class

    Public NotInheritable Class ToDoTask

        Private Shared ReadOnly _tasks As New List(Of TaskInfo)
        Private Shared ReadOnly _delayTimers As New HashSet(Of Timer)
        Private Shared ReadOnly _lock As New Object

        Private Sub New()
        End Sub

        ''' <summary>Starts a new session with no tasks.</summary>
        Public Shared Sub Init()
            SyncLock _lock
                _tasks.Clear()
            End SyncLock
        End Sub

        Public Shared Sub Dispose()
            Init()
        End Sub

        Public Shared Sub Add(ByVal client As XMPPClient, ByVal key As Object, ByVal packet As Element, Optional ByVal waitForUser As Boolean = False, Optional ByVal sendToServer As Boolean = False, Optional ByVal delay As Short = 0)
            Dim task As New TaskInfo With {.Key = key.ToString, .Client = client, .Packet = packet, .WaitForUser = waitForUser, .SendToServer = sendToServer, .Delay = delay}
            SyncLock _lock
                _tasks.Add(task)
                If delay > 0 Then
                    Dim t As Timer = Nothing
                    t = New Timer(Sub()
                                      SyncLock _lock
                                          _delayTimers.Remove(t)
                                      End SyncLock
                                      t.Dispose()
                                      If TakeTask(task) Then Run(task)
                                  End Sub, Nothing, Timeout.Infinite, Timeout.Infinite)
                    _delayTimers.Add(t)
                    t.Change(delay * 1000, Timeout.Infinite)
                End If
            End SyncLock
        End Sub

        Public Shared Function CheckTaskExists(ByVal key As String) As Boolean
            SyncLock _lock
                Return _tasks.Any(Function(t) t.Key = key)
            End SyncLock
        End Function

        Public Shared Function GetTask(ByVal key As String) As TaskInfo
            SyncLock _lock
                Return _tasks.FirstOrDefault(Function(t) t.Key = key)
            End SyncLock
        End Function

        Public Shared Function GetTasksCount() As Integer
            SyncLock _lock
                Return _tasks.Count
            End SyncLock
        End Function

        ''' <summary>True when a message is kept under the id (an answer to a request that is being waited for).</summary>
        Public Shared Function IsNewMessageTask(ByVal id As String) As Boolean
            SyncLock _lock
                Return _tasks.Any(Function(t) t.Key = id AndAlso TypeOf t.Packet Is OM.Packet.protocol.client.Message)
            End SyncLock
        End Function

        Public Shared Sub Remove(ByVal key As String)
            SyncLock _lock
                _tasks.RemoveAll(Function(t) t.Key = key)
            End SyncLock
        End Sub

        ''' <summary>Runs (and forgets) every task kept under the key, in the order they were added.</summary>
        Public Shared Sub DoTask(ByVal key As String)
            Dim list As List(Of TaskInfo)
            SyncLock _lock
                list = _tasks.Where(Function(t) t.Key = key).ToList()
                _tasks.RemoveAll(Function(t) t.Key = key)
            End SyncLock
            For Each task In list
                Run(task)
            Next
        End Sub

        Public Shared Sub DoAllTask()
            Dim list As List(Of TaskInfo)
            SyncLock _lock
                list = _tasks.ToList()
                _tasks.Clear()
            End SyncLock
            For Each task In list
                Run(task)
            Next
        End Sub

        Private Shared Function TakeTask(task As TaskInfo) As Boolean
            SyncLock _lock
                Return _tasks.Remove(task)
            End SyncLock
        End Function

        ''' <summary>A kept packet is sent, or handled again as received with the attribute todotask="1".</summary>
        Private Shared Sub Run(task As TaskInfo)
            Try
                If task.Client Is Nothing OrElse task.Packet Is Nothing Then Return
                If task.SendToServer Then
                    task.Client.Send(task.Packet)
                    Return
                End If
                If Not task.Packet.HasAttribute("todotask2") Then task.Packet.SetAttribute("todotask", "1")
                task.Client.HandleReceived(task.Packet)
            Catch ex As Exception
                LogData(ex)
            End Try
        End Sub

    End Class

    ''' <summary>Calls made once after a number of seconds; adding a key again starts its wait anew.</summary>
    Public NotInheritable Class ToDoIntervalTask

        Private Shared ReadOnly _timers As New Dictionary(Of String, Timer)
        Private Shared ReadOnly _lock As New Object

        Private Sub New()
        End Sub

        Public Shared Sub Add(ByVal key As String, ByVal task As IntervalTaskDelegate, ByVal seconds As Integer)
            Schedule(key, Sub() task(), seconds)
        End Sub

        Public Shared Sub Add(ByVal key As String, ByVal task As IntervalTaskArgDelegate, ByVal seconds As Integer, ByVal args As String())
            Schedule(key, Sub() task(args), seconds)
        End Sub

        Private Shared Sub Schedule(key As String, work As Action, seconds As Integer)
            SyncLock _lock
                RemoveTimer(key)
                Dim t As Timer = Nothing
                t = New Timer(Sub()
                                  SyncLock _lock
                                      Dim current As Timer = Nothing
                                      If Not _timers.TryGetValue(key, current) OrElse current IsNot t Then Return
                                      _timers.Remove(key)
                                  End SyncLock
                                  t.Dispose()
                                  Try
                                      work()
                                  Catch ex As Exception
                                      LogData(key, ex)
                                  End Try
                              End Sub, Nothing, Timeout.Infinite, Timeout.Infinite)
                _timers(key) = t
                t.Change(Math.Max(0, seconds) * 1000, Timeout.Infinite)
            End SyncLock
        End Sub

        Private Shared Sub RemoveTimer(key As String)
            Dim t As Timer = Nothing
            If _timers.TryGetValue(key, t) Then
                _timers.Remove(key)
                t.Dispose()
            End If
        End Sub

        Public Shared Sub RemoveTask(ByVal key As String)
            SyncLock _lock
                RemoveTimer(key)
            End SyncLock
        End Sub

        Public Shared Function CheckTaskExists(ByVal key As String) As Boolean
            SyncLock _lock
                Return _timers.ContainsKey(key)
            End SyncLock
        End Function

    End Class

    ''' <summary>Callbacks kept under a request id until the answer arrives.</summary>
    Public NotInheritable Class ToDoDelegateArgTask

        Private Shared ReadOnly _tasks As New Dictionary(Of String, TaskArgDelegate)
        Private Shared ReadOnly _pluginTasks As New Dictionary(Of String, OM.Plugin.PluginArgDelegate)
        Private Shared ReadOnly _lock As New Object

        Private Sub New()
        End Sub

        Public Shared Sub Add(ByVal key As String, ByVal task As TaskArgDelegate)
            SyncLock _lock
                _tasks(key) = task
            End SyncLock
        End Sub

        Public Shared Sub AddPluginDelegate(ByVal key As String, ByVal task As OM.Plugin.PluginArgDelegate)
            SyncLock _lock
                _pluginTasks(key) = task
            End SyncLock
        End Sub

        Public Shared Function CheckTaskExists(ByVal key As String) As Boolean
            SyncLock _lock
                Return _tasks.ContainsKey(key) OrElse _pluginTasks.ContainsKey(key)
            End SyncLock
        End Function

        Public Shared Sub Remove(ByVal key As String)
            SyncLock _lock
                _tasks.Remove(key)
                _pluginTasks.Remove(key)
            End SyncLock
        End Sub

        ''' <summary>Calls (once) the callback kept under the key with the answer.</summary>
        Public Shared Sub DoTask(ByVal key As String, ByVal m As OM.Packet.protocol.client.Message)
            Dim task As TaskArgDelegate = Nothing
            Dim pluginTask As OM.Plugin.PluginArgDelegate = Nothing
            SyncLock _lock
                If _tasks.TryGetValue(key, task) Then _tasks.Remove(key)
                If _pluginTasks.TryGetValue(key, pluginTask) Then _pluginTasks.Remove(key)
            End SyncLock
            If task IsNot Nothing Then task(m)
            If pluginTask IsNot Nothing Then pluginTask(m)
        End Sub

    End Class

End Namespace

Namespace Global.OM.Common

    ''' <summary>A message (and its files) to forward to users grouped by server.</summary>
    Public Class TaskFileInfo
        Public Property CurrentUserKey As String
        ' One Collection of user keys per server key.
        Public Property ServerList As Collection
        Public Property Files As String()
        Public Property UserMessage As OM.Packet.protocol.client.Message
    End Class

    ''' <summary>Forwarding of messages and files to many users.</summary>
    Public NotInheritable Class ToDoFileTask

        Private Sub New()
        End Sub

        ''' <summary>Offers the forwarded file to every user of each server (a FileTransfer each, under the file key of the message), then sends them the message.</summary>
        Public Shared Sub Add(ByVal currentUserKey As String, ByVal serverList As Collection, ByVal filePath As String, ByVal message As OM.Packet.protocol.client.Message)
            Dim fileKey As String = String.Empty
            Try
                fileKey = CStr(Newtonsoft.Json.Linq.JObject.Parse(message.Body)("Reply")("FileKey"))
            Catch ex As Exception
                LogData(ex)
            End Try
            For Each uKey As String In UserKeys(serverList)
                Dim ft As New OM.File.FileTransfer
                ft.Init(New OM.Packet.Jid(uKey), filePath, "", False, message.Id, False, "", "", 1, "", True, "", False, "", "", "", "", False, False, False, False, False, False, False, True, #1/1/1900#, fileKey, "", "", False, "", False,
                        TortaTro.ServerKey(uKey) <> TortaTro.ServerKey(currentUserKey))
            Next
            SendForwardMessage(New TaskFileInfo With {.CurrentUserKey = currentUserKey, .ServerList = serverList, .Files = {filePath}, .UserMessage = message})
        End Sub

        ''' <summary>Sends the forwarded message to every user of each server (a fresh id each) and keeps it in the sent log of the chat with that user.</summary>
        Public Shared Sub SendForwardMessage(ByVal task As TaskFileInfo)
            Dim m As OM.Packet.protocol.client.Message = task.UserMessage
            For Each uKey As String In UserKeys(task.ServerList)
                Try
                    m.To = New OM.Packet.Jid(uKey)
                    m.Id = GetUniqueAlphaNumericID()
                    TortaTro.ExClient.Client.Send(m)
                    Dim u As OM.User.UserInfo = OM.User.UserCollection.GetUser(TortaTro.UserID(uKey))
                    TortaTro.Actions.SaveLog(Now, TortaTro.UserID(uKey), "S", If(u Is Nothing, uKey, u.Name), TortaTro.ExClient.Client.Displayname, m.Id, m.Body, isFile:=task.Files IsNot Nothing,
                                             replyMessageID:=m.GetAttribute("rid"), isthreadsave:=False)
                Catch ex As Exception
                    LogData(ex)
                End Try
            Next
        End Sub

        ' The user keys of the per-server collections, each once.
        Private Shared Function UserKeys(serverList As Collection) As List(Of String)
            Dim keys As New List(Of String)
            If serverList Is Nothing Then Return keys
            For Each users As Collection In serverList
                For Each uKey As String In users
                    If Not String.IsNullOrEmpty(uKey) AndAlso Not keys.Contains(uKey) Then keys.Add(uKey)
                Next
            Next
            Return keys
        End Function

    End Class

End Namespace
