''' <summary>
''' Passes sound, remote desktop and video setting changes, tagged with an OM.RD.UpdateRDType,
''' straight to the shared Modcommon.ICHAT_TABS without adding any logic.
''' </summary>
Friend Class RDHelper
    Public Shared Sub UpdateSoundSettings(rdType As OM.RD.UpdateRDType, value As Short)
        Modcommon.ICHAT_TABS.UpdateSoundSettings(rdType, value)
    End Sub

    Public Shared Sub UpdateRemoteDesktopSettings(rdType As OM.RD.UpdateRDType, value As String)
        Modcommon.ICHAT_TABS.UpdateRemoteDesktopSettings(rdType, value)
    End Sub
    Public Shared Sub UpdateVideoSettings(rdType As OM.RD.UpdateRDType, value As String)
        Modcommon.ICHAT_TABS.UpdateVideoSettings(rdType, value)
    End Sub

End Class
