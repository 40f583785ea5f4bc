' Shows the product's information form: the version, the registered company, and links to updates,
' help, recommendations and logs. On load it localizes the captions, fills the version and company
' labels, hides the registration parts when there is no company or product name, applies theme
' colors and subscribes to theme changes. Closing the form unsubscribes again. The log link copies
' the tail of the application log into a separate file and opens that file in Notepad.
Imports System.Threading
Imports System.IO
Imports System.Runtime.InteropServices
Imports OM.Common
Imports OM.Common.Func

Public Class Information

#Region "Private Declaration"


#End Region

    Friend Class LogMutex
        ''' <summary>
        ''' A named mutex is a system-wide object, so every process that opens "LogMutex" shares it;
        ''' it is created without taking ownership.
        ''' </summary>
        Public Shared mutexFile As New Mutex(False, "LogMutex")
    End Class


#Region "Functions"
    Private Sub pnlLine1_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnlLine1.Paint, PnlLine2.Paint
        Dim Line As Panel = CType(sender, Panel)
        Using Line1Pen As New Pen(Template.CONTROL_SEP_COLOR, 1.0F)
            ' Both separator panels share this handler and draw a one-pixel line on their bottom
            ' row; Height - 1 is the last visible row.
            e.Graphics.DrawLine(Line1Pen, 0, Line.Height - 1, Line.Width, Line.Height - 1)
        End Using
    End Sub
    <DllImport("user32.dll", EntryPoint:="ShowWindow")> _
    Protected Shared Function ShowWindow(ByVal hWnd As IntPtr, _
        ByVal flags As Integer) As Boolean
    End Function
    <DllImport("user32.dll", EntryPoint:="SetWindowPos")> _
    Protected Shared Function SetWindowPos(ByVal hWnd As IntPtr, _
        ByVal hWndInsertAfter As Integer, ByVal X As Integer, ByVal Y As Integer, _
        ByVal cx As Integer, ByVal cy As Integer, ByVal uFlags As UInteger) As Boolean
    End Function

    Private Sub ChangeLanguage()
        Try
            ' The captions are written in English and passed as lookup keys, so English needs no
            ' translation.
            If OM_LANGUAGE.Equals("English") Then Exit Sub
            ' Header
            lblInformation.Text = ChangeLanguageForText("Information")
            'title    
            lblReg1.Text = ChangeLanguageForText("Registered to:")
            lblHelp.Text = ChangeLanguageForText("Assistance")
            lblCheckForUpdates.Text = ChangeLanguageForText("Update Client From Server")
            lnkRecommendUS.Text = ChangeLanguageForText("Recommend Us")
            lnkLog.Text = ChangeLanguageForText("Logs")


        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub Information_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ChangeLanguage()

        lblVersion.Text = PRODUCT_NAME + " V" + ToVersionString(My.Application.Info.Version)
        lblCompanyName.Text = COMPANY_NAME
        ' An empty company name hides the whole registration panel, not just the label.
        If String.IsNullOrEmpty(COMPANY_NAME) Then pnlRegis.Visible = False

        ' Without a product name the registration and recommend parts are hidden, and the update
        ' link gets top padding and a fixed height to fill the gap.
        If Not HaveProductName() Then
            pnlCenter.Visible = False
            lblCompanyName.Visible = False
            lblReg1.Visible = False
            lblCheckForUpdates.Padding = New Padding(0, 10, 0, 0)
            lblCheckForUpdates.Height = 25
            lnkRecommendUS.Visible = False
        End If
        SetTemplateColor()
        Call AddHandlers()
    End Sub

    Private Sub SetTemplateColor()
        ' ResumeLayout sits after the Try block, so layout resumes even when a color assignment
        ' throws and is logged.
        SuspendLayout()
        Try
            BackColor = Template.LEFT_BG_COLOR

            pnlTop.BackColor = Template.LEFT_BG_COLOR

            pnlRegis.BackColor = Template.LEFT_BG_COLOR

            pnlCenter.BackColor = Template.LEFT_BG_COLOR

            pnlTitle.BackColor = Template.LEFT_BG_COLOR

            lblVersion.ForeColor = Template.FORE_COLOR

            lblCheckForUpdates.LinkColor = Template.LINK_FORE_COLOR
            lblHelp.LinkColor = Template.LINK_FORE_COLOR
            lnkRecommendUS.LinkColor = Template.LINK_FORE_COLOR
            lnkLog.LinkColor = Template.LINK_FORE_COLOR
        Catch ex As Exception
            LogData(ex)
        End Try
        ResumeLayout()
    End Sub
#End Region

    Private Sub lblCheckForUpdates_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lblCheckForUpdates.LinkClicked
        Try

            ' The update window is shown before the check runs and is then brought to the front,
            ' so it stays visible above this form.
            UpdateVersion.Show()

            UpdateVersion.CheckUpdateVersion()

            UpdateVersion.BringToFront()

            ' Adds a RequestLatestVersionNumber task under the "CHECKUPDATES" key, then clears the
            ' stored last-synced message IDs for messages and chat rooms.
            ToDoIntervalTask.Add("CHECKUPDATES", AddressOf AutoUpdateClient.RequestLatestVersionNumber, 1)
            ClearLastSyncMessageID()
            ClearChatRoomLastSyncMessageID()
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Public Sub HideTitle(ByVal hide As Boolean)
        Try
            If hide = True Then
                Me.lblInformation.Visible = False
            Else
                Me.lblInformation.Visible = True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblWebsite_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblWebsite.Click
        OpenURL("https://www.vendor.example")
    End Sub

    Private Sub lblHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblHelp.Click
        OpenURL("https://vendor.example/")
    End Sub



    Private Sub lnkRecommendUS_LinkClicked(sender As System.Object, e As LinkLabelLinkClickedEventArgs) Handles lnkRecommendUS.LinkClicked
        OpenURL("https://www.vendor.example/")
    End Sub

    Public Sub AddHandlers()
        Try
            ' Each call adds one more subscription, so calling this twice makes each theme change
            ' run twice.
            AddHandler Template.OnThemeChange, AddressOf OnThemeChange
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub RemoveHandlers()
        Try
            RemoveHandler Template.OnThemeChange, AddressOf OnThemeChange
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnThemeChange()
        ' This suspend nests with the one inside SetTemplateColor; layout resumes only at the
        ' outer ResumeLayout.
        SuspendLayout()
        Try
            SetTemplateColor()
        Catch ex As Exception
            LogData(ex)
        End Try
        ResumeLayout()
    End Sub

    Private Sub Information_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        ' Dropping the subscription stops theme changes from reaching this closed form and ends
        ' the event's reference to it.
        RemoveHandlers()
    End Sub

    Private Sub lnkLog_LinkClicked(sender As System.Object, e As LinkLabelLinkClickedEventArgs) Handles lnkLog.LinkClicked
        Try
            Dim fullPath As String = OM.Plugin.KnownFolders.GetPath(OM.Plugin.KnownFolder.LocalAppData)
            Dim logPath As String = Path.Combine(fullPath, PRODUCT_FOLDER_NAME, My.Application.Info.ProductName & ".log")
            Dim recentLogPath As String = Path.Combine(fullPath, PRODUCT_FOLDER_NAME, My.Application.Info.ProductName & "Recent.log")
            ' A missing main log shows a localized message and stops; no recent file is created.
            If File.Exists(logPath) = False Then
                MessageBox.Show(ChangeLanguageForText("Log file does not exist!"), PRODUCT_NAME)
                Exit Sub
            End If
            Dim lines As List(Of String)
            If File.Exists(recentLogPath) = True Then
                DeleteFile(recentLogPath)
            End If
            lines = File.ReadAllLines(logPath).Reverse().Take(50).Reverse().ToList()
            File.WriteAllLines(recentLogPath, lines)

            ' Notepad opens the trimmed copy, not the full log.
            System.Diagnostics.Process.Start("notepad.exe", recentLogPath)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
