' Lets the signed-in user change their account password from a small form. Clicking OK or pressing
' Enter runs Validate, which checks the fields in a fixed order and stops at the first failure. If
' every check passes, SendChangePassword builds an XMPP register query holding the username and
' the new password and hands it to the client's IqGrabber. The form then closes at once, without
' waiting for the server. The reply arrives later in ChangePasswordResult, which applies the new
' password only if the server accepted it.
Imports OM.Packet.protocol
Imports OM.Common

Public Class ChangePassword

    Private Sub ChangePassword_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Me.HideMinMaxButton()
        Me.txtOldPassword.TBox.Text = String.Empty
        Me.txtNewPassword.TBox.Text = String.Empty
        Me.txtConfirmPassword.TBox.Text = String.Empty
        Me.txtOldPassword.Focus()
        ChangeLanguage()
    End Sub

    Private Sub ChangeLanguage()
        Try
            ' For English the labels keep the text set on the designer, so none of the translation
            ' calls run.
            If OM_LANGUAGE.Equals("English") Then
                Exit Sub
            End If
            Me.lblTitle.Text = ChangeLanguageForText("Change Password" & " - " & PRODUCT_NAME)
            Me.lblOldPassword.Text = ChangeLanguageForText("Old Password")
            Me.lblNewPassword.Text = ChangeLanguageForText("New Password")
            Me.lblConfirmPassword.Text = ChangeLanguageForText("Confirm Password")
            Me.lblOkPassword.Text = ChangeLanguageForText("Ok")
            Me.lblCancelPassword.Text = ChangeLanguageForText("Cancel")
        Catch ex As Exception
            ' A failed lookup is only logged; later labels keep their designer text and the form
            ' still opens.
            LogData(ex)
        End Try
    End Sub

    Private Sub ChangePassword_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        Select Case e.KeyCode
            Case Keys.Enter
                ' Enter follows the same path as clicking OK. The null sender and arguments are
                ' harmless because the click handler never reads them.
                lblOkPassword_Click(Nothing, Nothing)
            Case Keys.Escape
                Me.Close()
        End Select
    End Sub

    Private Sub ChangePassword_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        Me.txtOldPassword.Focus()
    End Sub

    Private Sub lblCancelPassword_Click(sender As System.Object, e As System.EventArgs) Handles lblCancelPassword.Click
        Me.Close()
    End Sub

    Private Sub lblOkPassword_Click(sender As System.Object, e As System.EventArgs) Handles lblOkPassword.Click
        If Validate() Then
            SendChangePassword()
        End If
    End Sub

    Private Function Validate()
        ' bCan guards every later check through AndAlso, so only the first failing rule shows a
        ' message and takes focus. For example, an empty old password shows only "Old Password is
        ' required!" and never also "Invalid Old Password!".
        Dim bCan As Boolean = True
        If String.IsNullOrEmpty(txtOldPassword.TBox.Text) Then
            MsgBox(ChangeLanguageForText("Old Password is required!"))
            Me.txtOldPassword.Focus()
            bCan = False
        End If

        ' The old password is checked locally against the password held by the connected client,
        ' not by the server.
        If bCan AndAlso Not Me.txtOldPassword.TBox.Text.Equals(ExClient.Client.Password) Then
            MsgBox(ChangeLanguageForText("Invalid Old Password!"))
            Me.txtOldPassword.Focus()
            Me.txtOldPassword.TBox.SelectAll()
            bCan = False
        End If

        If bCan AndAlso String.IsNullOrEmpty(txtNewPassword.TBox.Text) Then
            MsgBox(ChangeLanguageForText("New Password is required!"))
            Me.txtNewPassword.Focus()
            bCan = False
        End If

        If bCan AndAlso String.IsNullOrEmpty(txtConfirmPassword.TBox.Text) Then
            MsgBox(ChangeLanguageForText("Confirm Password is required!"))
            Me.txtConfirmPassword.Focus()
            bCan = False
        End If

        ' String.Equals compares ordinally, so "Abc" and "abc" count as a mismatch.
        If bCan AndAlso Not Me.txtNewPassword.TBox.Text.Equals(txtConfirmPassword.TBox.Text) Then
            MsgBox(ChangeLanguageForText("Password Mismatch!"))
            Me.txtNewPassword.Focus()
            Me.txtNewPassword.TBox.SelectAll()
            bCan = False
        End If
        Return bCan
    End Function

    Private Sub SendChangePassword()
        Dim iqPacket As New client.IQ
        iqPacket.Type = OM.Packet.protocol.client.IqType.[set]
        iqPacket.Id = GetUniqueAlphaNumericID()
        iqPacket.Query = New Element("query")
        ' This is the standard XMPP in-band registration namespace, which carries a username and
        ' password pair.
        iqPacket.Query.Namespace = "jabber:iq:register"
        Dim uname As New Element("username")
        uname.Value = ExClient.Client.Username
        iqPacket.Query.AddChild(uname)
        Dim pw As New Element("password")
        pw.Value = txtNewPassword.TBox.Text
        iqPacket.Query.AddChild(pw)
        If ExClient.Client.Authenticated Then
            ' The new password is passed as state so the callback can apply it after this form has
            ' closed.
            ExClient.Client.IqGrabber.SendIq(iqPacket, AddressOf ChangePasswordResult, txtNewPassword.TBox.Text)
            Me.Close()
        Else
            ' Nothing is sent while unauthenticated, and the form stays open so the user can
            ' retry.
            MsgBox(ChangeLanguageForText("Connection to Server has failed"))
        End If
    End Sub

    ''' <summary>
    ''' The new password is kept only once the server has accepted it, so a refused change leaves
    ''' the client and the saved copy on the old one.
    ''' </summary>
    Private Shared Sub ChangePasswordResult(sender As Object, resultIq As client.IQ, newPassword As Object)
        ' An error or any other reply type returns here without showing a message.
        If resultIq.Type <> OM.Packet.protocol.client.IqType.result Then Return
        If CBool(RegistryHelper.GetValue("Security", RegistryKeyword.SavePassword, False)) Then
            ' The saved copy is written only when password saving is turned on, and it goes
            ' through Func.ProtectForUser rather than being stored as typed.
            RegistryHelper.SetValue("Security", RegistryKeyword.LinkserverPassword, Func.ProtectForUser(CStr(newPassword)))
        End If
        ' A reopened dialog checks against the new value.
        CType(sender, OM.Client.XMPPClient).Password = CStr(newPassword)
    End Sub

End Class
