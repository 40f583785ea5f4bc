Imports System.Windows.Forms

Imports System.Xml.Linq


Public Class Emojicss

    Public Shared Function GetEmojiMenuCSS() As String
        ' The emoji folder is turned into an absolute URI so the url() values resolve in the
        ' browser. A relative path makes the Uri constructor throw.
        Dim appPath As String = New Uri(Modcommon.EMOJIIMGPATH).AbsoluteUri
        ' The XML literal serves as a multi-line template. Its embedded expressions insert the
        ' folder URI, and Value returns the plain text.
        Dim xString As XElement = <string>
.icon-emoji {
font-size:inherit;height:3ex;width:3.1ex;min-height:22px;min-width:22px;max-height:22px;max-width:22px;display:inline-block;margin:-.2ex .15em .2ex;line-height:normal;vertical-align:middle}img.emojione{ resize: none;width:auto 
}
.emoji-cat-0 {
background-image: url("<%= appPath %>/cat0.png");
}
.emoji-cat-1 {
background-image: url("<%= appPath %>/cat1.png");
}
.emoji-cat-2 {
background-image: url("<%= appPath %>/cat2.png");
}
.emoji-cat-3 {
background-image: url("<%= appPath %>/cat3.png");
}
.emoji-cat-4 {
background-image: url("<%= appPath %>/cat4.png");
}
.icon-emoji{
margin-top:-4px;
}
           </string>
        Return xString.Value
    End Function

    ''' <summary>
    ''' Calls the page's getemojicode script on the HTML. The input is returned unchanged when no
    ''' document is loaded, when the script returns empty, or when it throws.
    ''' </summary>
    Public Shared Function ReplaceEmojiToCode(ByVal htm As String) As String
        Dim htmTemp As String = htm
        Try
            If frmMain.WBrowser.Document IsNot Nothing Then
                htm = frmMain.WBrowser.Document.InvokeScript("getemojicode", New String() {htm})
                If String.IsNullOrEmpty(htm) Then htm = htmTemp
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return htm
    End Function


End Class
