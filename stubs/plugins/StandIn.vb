' Shared by the plugin libraries of this folder (linked into each by Directory.Build.props): the IModule members that
' a plugin kept in memory leaves empty (no paths, database or deferred work, no group chat tabs or information
' entries), which a module overrides where it does more; the round letter badge of the icons, and the filling of a list.
Public MustInherit Class StandInModule
    Implements IModule

    Public Overridable Sub Init(host As IPluginHost, pluginID As String, arg1 As String, arg2 As String) Implements IModule.Init
    End Sub

    Public Overridable Sub Init(filePath As String, dbPath As String, logDbPath As String, emojiPath As String, saveChatLog As Boolean, isLoggedIn As Boolean) Implements IModule.Init
    End Sub

    Public Overridable Sub DelayExecute() Implements IModule.DelayExecute
    End Sub

    Public Overridable Sub MoreDelayExecute() Implements IModule.MoreDelayExecute
    End Sub

    ''' <summary>Forgets what the module keeps in memory.</summary>
    Public MustOverride Sub Close() Implements IModule.Close

    Public Overridable Function GetTabInfo(key As String, includeUsers As Boolean) As PluginTabInfo Implements IModule.GetTabInfo
        Return Nothing
    End Function

    Public Overridable Function GetOtherInfo() As PluginOtherInfo Implements IModule.GetOtherInfo
        Return Nothing
    End Function
End Class

Friend Module StandInControls
    ''' <summary>A 24-pixel round badge of the colour with a white letter.</summary>
    Friend Function Badge(c As Color, letter As String) As Image
        Dim b As New Bitmap(24, 24)
        Using g = Graphics.FromImage(b), f As New Font("Arial", 10, FontStyle.Bold)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            g.FillEllipse(New SolidBrush(c), 1, 1, 22, 22)
            g.DrawString(letter, f, Brushes.White, 5, 4)
        End Using
        Return b
    End Function

    ''' <summary>Shows the items (read under the lock of sync) in a plugin's list, on the list's own thread.</summary>
    Friend Sub ShowItems(list As ListBox, sync As Object, items As Func(Of Object()))
        If list.IsDisposed Then Return
        If list.InvokeRequired Then
            list.BeginInvoke(New MethodInvoker(Sub() ShowItems(list, sync, items)))
            Return
        End If
        SyncLock sync
            list.DataSource = items()
        End SyncLock
    End Sub
End Module
