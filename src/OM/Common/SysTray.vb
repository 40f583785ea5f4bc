' The plugin alert marks of the tool panel and the tray, as frmMain's IPluginHost.SetAlertIcon and
' RemoveAlertIcon use them.
Namespace Global.OM.Common.SysTray
    Public Module SysTrayAlerts

        ''' <summary>Names of the plugins whose icon shows an alert.</summary>
        Public Alerts As New List(Of String)
        Public IsScreenSharing As Boolean

        Private Function FindPluginImage(tools As Control, pluginName As String) As Global.TortaTro.PluginImage
            For Each c As Control In tools.Controls
                Dim img = TryCast(c, Global.TortaTro.PluginImage)
                If img IsNot Nothing AndAlso (img.Name = pluginName OrElse img.PluginName = pluginName) Then Return img
            Next
            Return Nothing
        End Function

        ''' <summary>Marks the plugin's icon and gives the tray's alert icon in alertIcon.</summary>
        Public Sub SetPluginAlertIcon(tools As Control, withoutAttention As Boolean, pluginName As String, client As OM.Client.XMPPClient, maxTag As String, ByRef alertIcon As Icon, alertList As List(Of String))
            If Not alertList.Contains(pluginName) Then alertList.Add(pluginName)
            Dim img = FindPluginImage(tools, pluginName)
            If img IsNot Nothing Then img.ShowTopNotification()
            alertIcon = Global.TortaTro.My.Resources.om_mail
            If Not withoutAttention Then Global.TortaTro.My.MyProject.Forms.frmMain.SetSystemTrayIcon(alertIcon)
        End Sub

        ''' <summary>Clears the plugin's mark; with no alert left the tray gets the overlay image.</summary>
        Public Sub RemovePluginAlertIcon(tools As Control, pluginName As String, saveNotificationCount As Boolean, client As OM.Client.XMPPClient, maxTag As String, overlay As Image)
            Alerts.Remove(pluginName)
            Dim img = FindPluginImage(tools, pluginName)
            If img IsNot Nothing Then img.HideTopNotification()
            If Alerts.Count = 0 Then Global.TortaTro.My.MyProject.Forms.frmMain.SetSystemTrayIcon(Icon.FromHandle(New Bitmap(overlay).GetHicon()))
        End Sub
    End Module
End Namespace
