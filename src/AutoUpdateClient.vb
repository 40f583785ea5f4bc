Imports System.Diagnostics.Process
Imports System.IO
Imports System.Reflection.Assembly
Imports System.Security.Principal
Imports OM.Common
Imports OM.Common.Func
Imports Environment = System.Environment

''' <summary>
''' Client side of self-update. It asks the server for the latest patch, sending the patch file
''' name, and compares the reply with the running assembly version. It then shows UpdateVersion or
''' reports that nothing needs updating. Update later launches OM.AutoUpdate.exe with the downloaded
''' file and exits, and MoveAutoUpdate copies files staged in an AutoUpdate folder beside the
''' executable.
''' </summary>
Friend NotInheritable Class AutoUpdateClient
    Dim Shared _mainForm As frmMain
    Public Shared Event DisposeEvent()
    Public Shared Sub Update(ByVal filename As String)
        Try
            ' The patch comes in on the transfer's thread: the program closes down on its main window's thread.
            Dim main = Windows.Forms.Application.OpenForms.OfType(Of frmMain)().FirstOrDefault()
            If main IsNot Nothing AndAlso main.InvokeRequired Then
                main.BeginInvoke(Sub() Update(filename))
                Return
            End If
            ' Subscribers are told to let go before the updater starts and the application exits.
            RaiseEvent DisposeEvent() 'FOR REMOVE FROM CRITICAL SECTION.
            Dim woking = Path.GetDirectoryName(Windows.Forms.Application.ExecutablePath)
            Dim updatePath = Path.Combine(woking, "OM.AutoUpdate.exe")

            Dim pr As New ProcessStartInfo

            ' Elevation through the "runas" verb is requested only on OS major version 6 or later,
            ' and only when the executable's folder is not writable.
            If (Environment.OSVersion.Version.Major >= 6) Then
                If (Not Func.IsDirectoryWritable(woking, False)) Then pr.Verb = "runas"
            End If

            pr.FileName = updatePath
            pr.Arguments = (New Uri(filename)).AbsoluteUri
            pr.WindowStyle = ProcessWindowStyle.Hidden
            Start(pr)

            Application.Exit()
        Catch ex As Exception
            LogData("UpdateClient: " & ex.Message)
        End Try
    End Sub

    Public Shared Sub MoveAutoUpdate()
        Try
            ' Looks in the AutoUpdate folder next to the executable. The folder is deleted after
            ' the copy even if MoveFiles logged a failure, because MoveFiles handles its own
            ' exceptions.
            Dim cd = Path.Combine(Path.GetDirectoryName(Windows.Forms.Application.ExecutablePath), "AutoUpdate")
            If (Directory.Exists(cd)) Then
                MoveFiles(cd)
                Directory.Delete(cd, True)
            End If
        Catch ex As Exception
            LogData("MoveAutoUpdate", ex)
        End Try
    End Sub

    Private Shared Sub MoveFiles(ByVal sourcePath As String)
        Try
            ' The destination is the folder of the executing assembly, taken from its CodeBase.
            ' The overwrite flag True replaces existing files.
            Dim startPath = Path.GetDirectoryName(New Uri(GetExecutingAssembly().CodeBase).LocalPath)
            My.Computer.FileSystem.CopyDirectory(sourcePath, startPath, True)
        Catch ex As Exception
            LogData("MoveFiles", ex)
        End Try
    End Sub


    ''' <summary>
    ''' REQUEST TO SERVER CHECK THE NEWEST VERSION
    ''' REPONSE BY SERVER, BEGIN DOWNLOAD NEW AUTOUPDATE AND AUTOUPDATE WILL DO UPDATE TASK
    ''' </summary>
    Public Shared Sub CheckLatestVersion(ByVal m As OM.Packet.protocol.client.Message)
        ' A newer version opens the update window, passing along whether the reply carried an
        ' "offline" attribute. Otherwise the server is told there is nothing to update (cmd 52),
        ' but only while a "RequestChatRoom" task exists.
        Try
            Dim latestVersion As Version
            If (IsLatestVersion(m, latestVersion)) Then
                UpdateVersion.SetVersionInfo(latestVersion.ToString(), m.HasAttribute("offline"))
                UpdateVersion.Show()
                UpdateVersion.BringToFront()
                MakeWindowTop(UpdateVersion.Handle.ToInt64)
                Flash(UpdateVersion.Handle, FLASH_COUNT)
            Else
                If Not ToDoTask.CheckTaskExists("RequestChatRoom") Then Return
                ResponseNoVersionToUpdate()
            End If
        Catch ex As Exception
            LogData("CheckVersion", ex)
        End Try
    End Sub

    Public Shared Function IsLatestVersion(ByVal m As OM.Packet.protocol.client.Message, ByRef latestVersion As Version) As Boolean
        Try
            Dim parts = m.Body.Split("_")
            If (parts.Length < 2) Then Return False

            Dim value = m.GetAttribute("manual")
            If (Not String.IsNullOrEmpty(value)) Then
                If (value.Equals("1")) Then
                    If (Environment.Is64BitProcess) Then
                        If (parts.Length <= 3) Then Return False
                    Else
                        If (parts.Length > 3) Then Return False
                    End If
                End If
            End If

            If (Not parts(1).Equals("wpatch")) Then Return False
            latestVersion = ToVersion(parts(2))
            Dim currentVersion = My.Application.Info.Version
            If (latestVersion.CompareTo(currentVersion) > 0) Then Return True
            Return False
        Catch ex As Exception
            LogData("IsLatestVersion", ex)
        End Try
    End Function

    ''' <summary>
    ''' Request the newest om_wpatch_version
    ''' </summary>
    Public Shared Sub RequestLatestVersionNumber()
        ' Same message shape as RequestLatestVersion but with cmd 53. Both carry the patch file
        ' name and set bit64 for a 64-bit process.
        Try
            Dim mLatestVersion As New OM.Packet.protocol.client.Message
            mLatestVersion.Type = OM.Packet.protocol.client.MessageType.normal
            mLatestVersion.From = Client().MyJid
            mLatestVersion.Body = GetPatchFileName()
            mLatestVersion.SetAttribute("mt", 5)
            mLatestVersion.SetAttribute("cmd", 53) 'Query LatestWPatch version
            If (Environment.Is64BitProcess) Then
                mLatestVersion.SetAttribute("bit64", "1")
            End If
            Client.Send(mLatestVersion)
        Catch ex As Exception
            LogData("RequestLatestVersionNumber", ex)
        End Try
    End Sub

    ''' <summary>
    ''' REQUEST FOR DOWNLOAD NEWEST VERSION WHEN USER CLICK UPDATE NOW
    ''' RESPONSE BY SERVER (SEE CheckLatestVersion)
    ''' THEN USER CLICK ON POPUP
    ''' </summary>
    Public Shared Sub RequestLatestVersion()
        Try
            Dim mLatestVersion As New OM.Packet.protocol.client.Message
            mLatestVersion.Type = OM.Packet.protocol.client.MessageType.normal
            mLatestVersion.From = Client().MyJid
            mLatestVersion.Body = GetPatchFileName()
            mLatestVersion.SetAttribute("mt", 5)
            mLatestVersion.SetAttribute("cmd", 41) 'Query LatestWPatch
            If (Environment.Is64BitProcess) Then
                mLatestVersion.SetAttribute("bit64", "1")
            End If
            Client.Send(mLatestVersion)
        Catch ex As Exception
            LogData("RequestLatestVersion", ex)
        End Try
    End Sub

    Private Shared Function GetPatchFileName() As String
        Dim patchName = $"om_wpatch_{My.Application.Info.Version.ToString}"
        Return If(HaveProductName(), patchName, $"{PRODUCT_NAME.Replace(" ", "")}_wpatch_{My.Application.Info.Version.ToString}")
    End Function

    ''' <summary>
    ''' Sends cmd 52 with no body, as the reply when no newer version applies.
    ''' </summary>
    Public Shared Sub ResponseNoVersionToUpdate()
        Try
            Dim currentVersion = My.Application.Info.Version
            Dim mLatestVersion As New OM.Packet.protocol.client.Message
            mLatestVersion.Type = OM.Packet.protocol.client.MessageType.normal
            mLatestVersion.From = Client().MyJid
            mLatestVersion.SetAttribute("mt", 5)
            mLatestVersion.SetAttribute("cmd", 52)
            Client.Send(mLatestVersion)
        Catch ex As Exception
            LogData("RequestLatestVersion", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores UpdateClient "1" in the user settings; any failure is only logged.
    ''' </summary>
    Public Shared Sub SetAutoUpdateOnRestart()
        Try
            UserSettings.SetUpdateClientOptions(New OM.Common.DTO.UpdateClientOptions With {.UpdateClient = "1"})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
