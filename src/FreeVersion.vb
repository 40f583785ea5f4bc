' Shows a notice that a feature needs the paid version, translating label text when the language
' setting isn't English; clicking the Ok label closes and disposes the form.
Imports OM.Common.Func

Public Class FreeVersion

    Private Sub ChangeLanguage()
        Try
            ' With English set, the labels keep their existing text untranslated.
            If (OM_LANGUAGE.Equals("English"))
                Exit Sub
            End If
            lblOk.Text = ChangeLanguageForText("Ok")
            lblFreeVersion.Text = ChangeLanguageForText("Please upgrade to Paid version to avail this feature")
        Catch ex As Exception
            ' A translation failure is logged and not rethrown, so the form still opens.
            LogData(ex)
        End Try
    End Sub

    Private Sub CloseForm()
        Me.Close()
        Me.Dispose(true)
    End Sub

    Private Sub lblOk_Click(sender As System.Object, e As System.EventArgs) Handles lblOk.Click
        CloseForm()
    End Sub
End Class
