' Shows a MachingConfigFixMessage when OMDB raises OnModifyMachineConfig. The handler unsubscribes
' itself first, so the message appears at most once.
Imports OM.Common

Friend NotInheritable Class MachineConfigFix

  Public Shared Sub Init()
    AddHandler OMDB.OnModifyMachineConfig, AddressOf OnConfigFix
  End Sub

  Private Shared Sub OnConfigFix()
    Try
      RemoveHandler OMDB.OnModifyMachineConfig, AddressOf OnConfigFix
      Dim msg As Control = New MachingConfigFixMessage()
      msg.Show()
      msg.BringToFront()
      Application.DoEvents()
    Catch ex As Exception
      LogData("OnConfigFix: " & ex.Message)
    End Try
  End Sub
End Class
