' Badge members of a plugin icon that the main window calls: the top alert mark and the bottom count.
Partial Public Class PluginImage

    Public Sub ShowTopNotification()
        ShowNotification()
        picPlugin.Image = GetImage() ' the alert image at once, not at the next hover
    End Sub

    ''' <summary>Hides the top alert mark and forgets its count.</summary>
    Public Sub HideTopNotification()
        _totTopCount = 0
        HideNotification()
        picPlugin.Image = GetImage()
    End Sub

    Public Sub ShowBottomNotification()
        Try
            lblBottomNotification.Visible = True
            AdjustBottomNotificationPosition()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>Hides the bottom count and resets it to 0.</summary>
    Public Sub HideBottomNotification()
        SetBottomCount(0)
    End Sub

End Class
