' Builds outgoing message-event packets (displayed, delivered, acknowledge, acknowledged), sends
' them through ExClient.Client and updates read state in OMLOGDB. The string-addressed overloads
' first send through the Jid overload, then mark the IDs in the unread tables. While the client is
' not authenticated, they also store offline read records. The Message-based overloads derive the
' target, message ID and table from an incoming message. UpdateAcknowledgement and
' ClearAcknowledgement keep AckUnreadMessageCollection and the recent-tab highlighting in step.
Imports OM.Common
Imports OM.OMDB.DTO
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.x

Public Class MessageAcknowledgement
  ''' <summary>
  ''' Sends one displayed report per table and OTR state for every unread message of the key, then
  ''' drops the key from UnreadMessageCollection.
  ''' </summary>
  Public Shared Sub SendDisplayedReport(key As String)
    Try
      Dim user As UnreadUser = UnreadMessageCollection.GetUser(key)
      If user IsNot Nothing AndAlso user.GetTableCount() > 0 Then
        Dim tables As UnreadUserTable() = user.GetTables()
        For index As Integer = 0 To tables.Length - 1
          Dim tbl As UnreadUserTable = tables(index)
          ' OrderBy is stable and puts non-OTR first. Example: m1 (plain), m2 (OTR), m3 (plain)
          ' become "m1,m3" sent as non-OTR, then "m2" sent as OTR.
          Dim messageList = (From xmsg In tbl.MessageList Order By xmsg.IsOTR).ToList()
          If messageList.Count > 0 Then
            Dim isOTR As Boolean = False
            Dim mList As New Text.StringBuilder
            For Each xmsg As UnreadUserMessage In messageList
              ' A change of OTR state flushes the IDs gathered so far. When the first message is
              ' already OTR, the builder is empty and nothing is sent.
              If isOTR <> xmsg.IsOTR Then
                If mList.Length > 0 Then
                  ' Drops the trailing comma left by the Append below.
                  mList.Remove(mList.Length - 1, 1)
                  SendDisplayedReport(key, mList.ToString, tbl.TableKey, isOTR)
                End If
                mList = New Text.StringBuilder
              End If
              mList.Append(xmsg.MessageID).Append(",")
              isOTR = xmsg.IsOTR
            Next

            If mList.Length > 0 Then
              mList.Remove(mList.Length - 1, 1)
              SendDisplayedReport(key, mList.ToString, tbl.TableKey, isOTR)
            End If
          End If
        Next
        UnreadMessageCollection.Remove(key)
      End If
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' A conference address leaves userID at 0. The IDs are still marked read, but no offline records
  ''' are queued.
  ''' </summary>
  Public Shared Sub SendDisplayedReport([to] As String, mid As String, tableName As String, Optional isOTR As Boolean = False)
    Try
      Dim userID As Long
      SendDisplayedReport(New Jid([to]), mid, tableName, isOTR)
      If Not [to].Contains("conference.") Then
        userID = Modcommon.UserID([to])
      End If

      Dim ids As String() = mid.Split(",")
      OMLOGDB.UpdateUnreadMessages(tableName, userID, ids, False)

      If Not ExClient.Client.Authenticated AndAlso userID > 0 Then
        Dim oList As List(Of OfflineReadMessageIds) = New List(Of OfflineReadMessageIds)
        For Each id As String In ids
          ' Each ID becomes its own offline record, stamped with the local time now.
          oList.Add(New OfflineReadMessageIds With {.UserID = userID, .MessageID = id, .MessageReadDate = Now, .TableName = tableName})
        Next

        If oList.Count > 0 Then
          OMLOGDB.AddOfflineReadMessageIds(oList)
        End If
      End If
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  Public Shared Sub SendDisplayedReport([to] As Jid, mid As String, Optional tableName As String = "", Optional isOTR As Boolean = False)
    Try
      Dim msg As New protocol.client.Message
      ' The message type follows the address: a bare JID containing "conference." is sent as
      ' groupchat.
      If Not [to].Bare.Contains("conference.") Then
        msg.Type = MessageType.chat
      Else
        msg.Type = MessageType.groupchat
      End If
      msg.To = [to]
      msg.From = ExClient.Client.MyJid
      If Not String.IsNullOrEmpty(tableName) Then
        msg.SetAttribute("mtable", tableName)
      End If

      If isOTR Then
        msg.SetAttribute("otr", "1")
      End If

      msg.XEvent = New protocol.x.Event
      msg.XEvent.Displayed = True
      msg.XEvent.Id = mid
      ExClient.Client.Send(msg)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' The message type comes from the caller's flags rather than the address, and chatroom="1" is
  ''' set only for chat rooms.
  ''' </summary>
  Public Shared Sub SendAcknowledgeReport([to] As Jid, mid As String, Optional tableName As String = "", Optional isOTR As Boolean = False, Optional isGroupChat As Boolean = False, Optional isChatroom As Boolean = False)
    Try
      Dim msg As New protocol.client.Message
      If isChatroom OrElse isGroupChat Then
        msg.Type = MessageType.groupchat
        If (isChatroom) Then
          msg.SetAttribute("chatroom", "1")
        End If
      Else
        msg.Type = MessageType.chat
      End If

      msg.To = [to]
      msg.From = ExClient.Client.MyJid
      If Not String.IsNullOrEmpty(tableName) Then
        msg.SetAttribute("mtable", tableName)
      End If

      If isOTR Then
        msg.SetAttribute("otr", "1")
      End If

      msg.XEvent = New protocol.x.Event
      msg.XEvent.Acknowledge = True
      msg.XEvent.Id = mid
      ExClient.Client.Send(msg)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  Public Shared Sub SendAcknowledgedReport([to] As String, mid As String, tableName As String, Optional isOTR As Boolean = False, Optional isChatRoom As Boolean = False)
    Try
      Dim userID As Long
      Dim groupChatKey As String = String.Empty
      ' isManualSend is always False from here, so these packets never carry sack="1".
      SendAcknowledgedReport(New Jid([to]), mid, tableName, isOTR, False, isChatRoom)
      If Not [to].Contains("conference.") Then
        userID = Modcommon.UserID([to])
      End If

      ' A zero ID, from a conference address or an unresolved one, makes the address itself the
      ' group chat key of the offline record.
      If userID = 0 Then
        groupChatKey = [to]
      End If

      Dim ids As String() = mid.Split(",")
      OMLOGDB.UpdateUnreadMessages(tableName, userID, ids, False, True, True)

      If Not isOTR AndAlso Not ExClient.Client.Authenticated Then
        ' Unlike the displayed path, the whole comma-joined mid goes into one offline record, and
        ' OTR acknowledgements are not stored.
        SaveOfflineMessageIDs(userID, mid, tableName, IsAcknowledged:=True, groupChatKey:=groupChatKey,
                              isChatRoom:=isChatRoom, type:="")
      End If

    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  Public Shared Sub SaveOfflineMessageIDs(userID As String, messageID As String, tableName As String,
                                          Optional isAcknowledge As Boolean = False,
                                          Optional isAcknowledged As Boolean = False,
                                          Optional groupChatKey As String = "",
                                          Optional isChatRoom As Boolean = False,
                                          Optional type As String = "")

    Try
      OMLOGDB.AddOfflineReadMessageIds(New OfflineReadMessageIds With {.UserID = userID, .MessageID = messageID, .MessageReadDate = Now, .TableName = tableName,
                                     .IsAcknowledge = isAcknowledge, .IsAcknowledged = isAcknowledged, .GroupChatKey = groupChatKey,
                                     .IsChatRoom = isChatRoom, .Type = type})
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub


  Public Shared Sub SendAcknowledgedReport([to] As Jid, mid As String, Optional tableName As String = "", Optional isOTR As Boolean = False, Optional isManualSend As Boolean = False, Optional isChatRoom As Boolean = False)
    Try
      Dim msg As New protocol.client.Message
      ' Conference detection looks at the server part here, not the bare JID.
      If [to].Server.Contains("conference.") Then
        msg.Type = MessageType.groupchat
        If isChatRoom Then
          msg.SetAttribute("chatroom", "1")
        End If
        [to] = New Jid(String.Format("{0}/{1}", [to].Bare, ExClient.Client.Displayname))
      Else
        msg.Type = MessageType.chat
      End If

      msg.To = [to]
      msg.From = ExClient.Client.MyJid
      If Not String.IsNullOrEmpty(tableName) Then
        msg.SetAttribute("mtable", tableName)
      End If

      If isOTR Then
        msg.SetAttribute("otr", "1")
      End If


      If isManualSend Then
        msg.SetAttribute("sack", "1")
      End If

      msg.XEvent = New protocol.x.Event
      msg.XEvent.Acknowledged = True
      msg.XEvent.Id = mid
      ExClient.Client.Send(msg)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Bodiless messages get no displayed report.
  ''' </summary>
  Public Shared Sub SendDisplayedReport(msg As protocol.client.Message)
    Try
      If msg.Body Is Nothing Then
        Return
      End If
      Dim tableName As String = String.Empty
      If msg.HasAttribute("dt") Then
        ' A "dt" timestamp wins over "mtable": it is parsed as UTC, converted to local time and
        ' mapped to a table name. With neither attribute, the table stays empty and no mtable
        ' attribute is sent.
        tableName = OMLOGDB.CTableName(StringHelper.UTCFormatDate(msg.GetAttribute("dt")).ToLocalTime)
      ElseIf msg.HasAttribute("mtable") Then
        tableName = msg.GetAttribute("mtable")
      End If

      Dim [to] As Jid = msg.From
      ' A sender without a server part is resolved to the known user's JKey. An unknown user
      ' leaves the original From as target.
      If msg.From.Server Is Nothing Then
        Dim user As OM.User.User = UserCollection.GetUser(Modcommon.UserID(msg.From))
        If user IsNot Nothing Then
          [to] = user.JKey
        End If
      End If

      Dim isOTR As Boolean
      If msg.HasAttribute("otr") AndAlso msg.GetAttribute("otr") = "1" Then
        isOTR = True
      End If
      SendDisplayedReport([to], Actions.GetMessageID(msg), tableName, isOTR)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub


  Public Shared Sub SendDeliveryReport([to] As Jid, mid As String, Optional tableName As String = "")
    Try
      Dim msg As New protocol.client.Message
      msg.Type = MessageType.chat
      msg.To = [to]
      msg.From = ExClient.Client.MyJid
      If Not String.IsNullOrEmpty(tableName) Then
        msg.SetAttribute("mtable", tableName)
      End If
      msg.XEvent = New protocol.x.Event
      msg.XEvent.Delivered = True
      msg.XEvent.Id = mid
      ExClient.Client.Send(msg)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  Public Shared Sub SendDeliveryReport(msg As protocol.client.Message)
    Try
      ' AndAlso binds tighter than OrElse, so only chat or barejid messages that have a body get a
      ' delivery report.
      If msg.Type <> MessageType.chat AndAlso msg.Type <> MessageType.barejid OrElse msg.Body Is Nothing Then
        Return
      End If

      Dim mid As String
      ' For a corrected message, the replaced message's ID is acknowledged, not the correction's
      ' own ID.
      If msg.SelectSingleElement("replace") IsNot Nothing Then
        mid = msg.SelectSingleElement("replace").GetAttribute("id")
      Else
        mid = msg.Id
      End If

      Dim tableName As String = String.Empty
      If msg.HasAttribute("dt") Then
        tableName = OMLOGDB.CTableName(StringHelper.UTCFormatDate(msg.GetAttribute("dt")).ToLocalTime)
      ElseIf msg.HasAttribute("mtable") Then
        tableName = msg.GetAttribute("mtable")
      End If

      Dim [to] As Jid = msg.From
      If msg.From.Server Is Nothing Then
        Dim user As OM.User.User = UserCollection.GetUser(Modcommon.UserID(msg.From))
        If user IsNot Nothing Then
          [to] = user.JKey
        End If
      End If

      SendDeliveryReport([to], mid, tableName)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Removes one pending acknowledgement. When none remain for the key, it resets the recent-tab
  ''' row, its orange highlight and the tab colour. Exceptions are swallowed.
  ''' </summary>
  Public Shared Sub UpdateAcknowledgement(cMaster As ChatMaster, xArg As ExtendsChatArgs, messageID As String, tableName As String, Optional isSetSeenMessage As Boolean = True)
    Try
      AckUnreadMessageCollection.RemoveMessage(xArg.Key, messageID, tableName)
      If isSetSeenMessage Then
        cMaster.SetSeenMessage(xArg, messageID)
      End If

      If Not AckUnreadMessageCollection.CheckUserExists(xArg.Key) Then
        frmUsers.ChangeRecentTabUserGrid(xArg.Key, True, String.Empty, xArg.IsGroupChat, xArg.IsChatRoom, False, False, "", False, "", False, "", False, False, Nothing)
        frmUsers.ClearRecentTabOrangecolor(xArg.Key, xArg.IsGroupChat, xArg.IsChatRoom)
        cMaster.SetTabColor(xArg)
      End If
    Catch ex As Exception

    End Try
  End Sub

  Public Shared Sub ClearAcknowledgement(cMaster As ChatMaster, xArg As ExtendsChatArgs)
    Try
      AckUnreadMessageCollection.Remove(xArg.Key)
      ' Checked after the Remove, so the highlight clears once the key has no pending entries.
      If Not AckUnreadMessageCollection.CheckUserExists(xArg.Key) Then
        frmUsers.ClearRecentTabOrangecolor(xArg.Key, xArg.IsGroupChat, xArg.IsChatRoom)
      End If
    Catch ex As Exception
    End Try
  End Sub

End Class
