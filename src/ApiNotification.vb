Imports System.Globalization
Imports System.Net
Imports OM.Common
Imports OM.User

''' <summary>
''' Builds HTML fragments for notification entries. Display names, assignees, task bodies and
''' project fields pass through WebUtility.HtmlEncode. The message argument is inserted as given, so
''' it is rendered as markup.
''' </summary>
Public Class ApiNotification
    ''' <summary>
    ''' The color and dvID arguments add their attributes only when they are non-empty. For example,
    ''' color "#fff" gives style='background-color:#fff'. When StarredMessagesHelper reports
    ''' messageID as existing, the starred block is appended after the closing container divs.
    ''' </summary>
    Public Shared Function GetNotificationMessage(displayName As String, displayDate As DateTime,
                                           message As String, ByVal color As String, Optional dvID As String = "", Optional displayTime As Boolean = True, Optional ByVal messageID As String = "") As String

        Dim backgroundColor As String = String.Empty
        If Not String.IsNullOrEmpty(color) Then
            backgroundColor = $"background-color:{color}"
        End If

        ' dvID is rewritten in place into a complete id attribute, so an empty value leaves the
        ' outer div without an id.
        If Not String.IsNullOrEmpty(dvID) Then
            dvID = $" id='{dvID}' "
        End If

        Dim isStarred = StarredMessagesHelper.CheckMessageExists(messageID)
        Dim starredHtmlCode As String = String.Empty

        If isStarred Then
            starredHtmlCode = ICHAT_DESIGN.GetStarredMessage(messageID, "")
        End If

        ' The nickname span is omitted for an empty displayName. The time uses an invariant
        ' 12-hour format, so 14:05 shows as "02:05 PM". The body div id is "c_" plus messageID, so
        ' an empty messageID yields "c_".
        Return $"<div {dvID} class='notify_container notify-context' {GetTmArg(displayDate)} {GetUnArg(displayName)}><div class='notify notify-context' style='{backgroundColor}'>" &
                            $"{IIf(String.IsNullOrEmpty(displayName), "", $"<span class='nickname notify-context'>{WebUtility.HtmlEncode(displayName)}: </span>")}" &
                            $"<div class='msg_time'>{IIf(displayTime, displayDate.ToString("hh:mm tt", CultureInfo.InvariantCulture), "")}</div>" &
                            $"<div class='sep'></div><div id='c_{messageID}' class='msg_body msg_notify notify-context' style='clear: both'>{message}" &
                            $"</div></div></div>{starredHtmlCode}" & "<div class='sep'></div>"
    End Function

    ''' <summary>
    ''' Deserializes the task JSON into TaskNotificationMessage and builds a card. The card has a
    ''' header with the title and the current time, then the task body, then due date, assignee and
    ''' project blocks that appear only when their fields are filled. Any exception is logged and
    ''' the function returns Nothing.
    ''' </summary>
    Public Shared Function GetTaskNotificationHtml(apiTitle As String, jsonMessage As String) As String
        Try
            Dim iconTaskPath = HtmlHelper.EmbedImageToSourcePath(My.Resources.task_n2, "task_n2.png")
            Dim taskInfo As TaskNotificationMessage = Modcommon.JsonToObject(Of TaskNotificationMessage)(jsonMessage)
            Dim builder = New Text.StringBuilder()
            builder.Append("<div class='notify_container'>")
            builder.Append($"<div class='notify-detail'>")
            builder.AppendFormat("<div class='notify-header'>{1}<div class='msg_time'>{2}</div></div>", iconTaskPath, apiTitle, ToFullDateTimeFormat(Now))

            builder.Append($"<div class='notify-taskname'>{WebUtility.HtmlEncode(taskInfo.Body)}</div>")
            If Not String.IsNullOrEmpty(taskInfo.DueDate) Then
                ' CDate parses with the current culture before conversion to local time. Dates in
                ' year 1900 or earlier are dropped, so a value parsed as year 0001 shows no Due
                ' Date block.
                Dim dueDate As Date = CDate(taskInfo.DueDate)
                dueDate = dueDate.ToLocalTime()
                If dueDate.Year > 1900 Then
                    builder.Append($"<div class='notify-caption'>Due Date</div>")
                    builder.Append($"<div class='notify-text'>{dueDate}</div>")
                End If
            End If
            If Not String.IsNullOrEmpty(taskInfo.Assignee) Then
                builder.Append($"<div class='notify-caption'>Assignee</div>")
                builder.Append($"<div class='notify-text'>{WebUtility.HtmlEncode(taskInfo.Assignee)}</div>")
            End If

            Dim projectId As String = taskInfo.Project
            If Not String.IsNullOrEmpty(projectId) Then
                Dim projectName As String
                Dim projectPhoto As String
                ' With no Source, Project is treated as a chat room id, and the room supplies the
                ' name and photo; an unknown id gives an empty name. With a Source, the id itself
                ' is shown as the name beside a bundled icon.
                If String.IsNullOrEmpty(taskInfo.Source) Then
                    Dim info = ChatRoom.GetChatRoom(projectId)
                    If info IsNot Nothing Then
                        projectName = info.ChatRoomName
                        projectPhoto = info.PhotoPath
                    Else
                        projectName = String.Empty
                    End If
                Else
                    projectName = projectId
                    projectPhoto = HtmlHelper.EmbedImageToSourcePath(My.Resources.ot_25_g,
                                                                     "ot_25_g.png")
                End If

                builder.Append($"<div class='notify-project'><img src=""{WebUtility.HtmlEncode(projectPhoto)}"" /> {WebUtility.HtmlEncode(projectName)}</div>")
            End If
            builder.Append("</div>")
            builder.Append("</div>")
            Return builder.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
End Class

''' <summary>
''' Public fields filled by Modcommon.JsonToObject. DueDate stays a string and is parsed only while
''' rendering.
''' </summary>
Public Class TaskNotificationMessage
    Public TaskId As String
    Public Project As String
    Public Source As String
    Public Assignee As String
    Public DueDate As String
    Public Body As String
End Class
