' Object for scripting of the emoji picker page: the page calls these through window.external.
Imports OM.Common
<System.Runtime.InteropServices.ComVisible(True)>
Public Class EmojiScriptHelper
    Private ReadOnly _emoji As Emoji

    Public Sub New(emojiForm As Emoji)
        _emoji = emojiForm
    End Sub

    ''' <summary>
    ''' Inserts the picked character at the caret of the chat form's send box, replacing any
    ''' selection there; an empty string or no chat form only closes the picker, and it closes in
    ''' both cases.
    ''' </summary>
    Public Sub ConvertEmoji(unicode As String, ckey As String)
        Try
            Dim fchat As ChatMaster = _emoji.fchat
            If fchat IsNot Nothing AndAlso Not String.IsNullOrEmpty(unicode) Then
                fchat.txtSend.SelectedText = unicode
            End If
            _emoji.CloseEmoji()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub GetIEVersion(version As Object)
        Try
            _emoji.SetIEVersion(CStr(version))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hands the page the recent-emoji list kept in RECENTEMOJIPATH, or an empty string when the
    ''' file is missing or cannot be read; setStorge overwrites the same file with what the page
    ''' sends.
    ''' </summary>
    Public Function getStorge() As String
        Try
            If IO.File.Exists(RECENTEMOJIPATH) Then Return IO.File.ReadAllText(RECENTEMOJIPATH)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return ""
    End Function

    Public Sub setStorge(str As String)
        Try
            IO.File.WriteAllText(RECENTEMOJIPATH, str)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
End Class
