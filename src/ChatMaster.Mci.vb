' The chat window's sound recorder commands (the audio note): winmm's command strings where the machine has them, else the stand-in recorder.
Partial Public Class ChatMaster
    Private Shared Function mciSendString(command As String, buffer As String, bufferSize As Integer, hwndCallback As IntPtr) As Integer
        Try
            Return winmmSendString(command, buffer, bufferSize, hwndCallback)
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            Return StandInMci.SendString(command)
        End Try
    End Function
End Class
