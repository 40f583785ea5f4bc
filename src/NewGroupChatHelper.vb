' Keeps a shared, duplicate-free list of group chat names and later reopens each of them, filling
' the reopened windows with stored log entries. AddGroup, RemoveGroup and ClearGroup maintain the
' list. OpenGroupChat marks the listed groups in the log database, then, on the UI thread, creates
' each group chat, appends its matching logs and empties the list.
Imports OM.Common
Imports OM.OMDB.DTO
Imports OM.Packet

Public Class NewGroupChatHelper
    ''' <summary>
    ''' Group names waiting to be reopened; AddGroup keeps each name at most once.
    ''' </summary>
    Private Shared _groups As New List(Of String)

    Public Shared Function CheckGroupExists(group As String) As Boolean
        Try
            ' Exact name match; on an exception, the function falls through to its default False.
            Return _groups.Where(Function(g) g = group).Count > 0
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Sub RemoveGroup(group As String)
        Try
            ' Removes the single occurrence if present; an absent name is a no-op.
            _groups.Remove(group)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub ClearGroup()
        _groups.Clear()
    End Sub

    Public Shared Sub AddGroup(group As String)
        Try
            If Not CheckGroupExists(group) Then
                _groups.Add(group)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub OpenGroupChat(uLogs As List(Of UserLog))
        Try
            ' During sync time or with an empty list, nothing happens and the list is left as it
            ' is.
            If Actions.IsSyncTime() Then Return
            If _groups.Count = 0 Then Return
            Modcommon.OMLOGDB.UpdateGroupChatExit(_groups.ToArray, False)
            ' The loop runs later on the UI thread, so it reads the list as it is at that moment,
            ' not as it was passed to the database call.
            frmMain.BeginInvoke(New MethodInvoker(
                                Sub()

                                    For Each group As String In _groups
                                        If Not String.IsNullOrEmpty(group) Then
                                            frmMain.CreatGroupChat(New Jid(group), True, True, "")
                                            Dim chatForm As ChatMaster = Modcommon.ICHAT_TABS.GetGroupChatForm(group)
                                            If chatForm IsNot Nothing Then
                                                Dim chatArgs As ExtendsChatArgs = Modcommon.ICHAT_TABS.GetExtendsArg(chatForm, group)
                                                ' Logs are appended only when CHATLOG_SAVE is off;
                                                ' for example, a log whose GroupChatKey is "team"
                                                ' goes only to the "team" window.
                                                If chatArgs IsNot Nothing AndAlso Not Modcommon.CHATLOG_SAVE Then
                                                    Dim groupLogs As List(Of UserLog) = uLogs.Where(Function(log) log.GroupChatKey = group).ToList()
                                                    If groupLogs IsNot Nothing AndAlso groupLogs.Count > 0 Then
                                                        chatForm.AppendLogsToHtml(chatArgs, groupLogs)
                                                    End If
                                                End If
                                            End If

                                        End If

                                    Next
                                    ' Emptying the list after the loop makes the next
                                    ' OpenGroupChat start from only newly added groups.
                                    ClearGroup()
                                End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
