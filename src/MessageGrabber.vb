' Routes incoming elements to callbacks registered per plugin ID: OnElement reads the "pluginid"
' attribute and invokes the matching delegate. Add keeps the first delegate for a key. After
' RemoveAll sets the table to Nothing, registration and dispatch stop for good.
Imports OM.Common
Imports OM.Packet.protocol

Friend NotInheritable Class MessageGrabber
  Friend Shared m_grabbing As New Hashtable()
  Public Delegate Sub ElementDelegate(ByVal msg As Element)

  Public Shared Sub Add(ByVal key As String, ByVal funDelegate As ElementDelegate)

    Dim table As Hashtable = m_grabbing
    If table Is Nothing Then
      Return
    End If
    SyncLock table
      If table.ContainsKey(key) Then
        Return
      End If
      table.Add(key, funDelegate)
    End SyncLock
  End Sub

  Public Shared Sub Remove(ByVal key As String)
    If m_grabbing IsNot Nothing Then
      SyncLock m_grabbing
        If m_grabbing.ContainsKey(key) Then
          m_grabbing.Remove(key)
        End If
      End SyncLock
    End If
  End Sub

  Public Shared Sub RemoveAll()
    If m_grabbing IsNot Nothing Then
      SyncLock m_grabbing
        m_grabbing.Clear()
        ' After this, Add, Remove and OnElement do nothing.
        m_grabbing = Nothing
      End SyncLock
    End If
  End Sub

  Public Shared Sub OnElement(ByVal msg As Element)
    ' The local copy makes the null check and the SyncLock use the same table.
    Dim table As Hashtable = m_grabbing
    If msg Is Nothing OrElse table Is Nothing Then
      Return
    End If
    SyncLock table
      If msg.HasAttribute("pluginid") Then
        ' The Hashtable indexer yields Nothing for an unknown ID, so such elements are ignored.
        ' The delegate runs while the table lock is held.
        Dim m_delegate As ElementDelegate = CType(table(msg.GetAttribute("pluginid")), ElementDelegate)
        If m_delegate IsNot Nothing Then
          m_delegate.Invoke(msg)
        End If
      End If
    End SyncLock
  End Sub
End Class
