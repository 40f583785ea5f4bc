' Shows a popup emoji picker inside a WebBrowser control and ties it to the chat window passed to
' the constructor. On load it writes a blank page holding an emoji-box div and attaches the script
' helper as the page's scripting object. It then injects styles and script from EmojiMenu and
' calls the page's emojishow and refresh functions; resizing calls refresh again. A panel paints a
' rounded border and a highlight cell worked out from the last mouse position. Losing focus,
' deactivation and Escape all lead to CloseEmoji, which closes the form and hands focus back to
' the chat's text box.
Imports OM.Common

Public Class Emoji
    Dim xpvista As Boolean = False

    Dim _htmlDocument As mshtml.IHTMLDocument2
    
    Public EmojiScript As EmojiScriptHelper
    
    ''' <summary>
    ''' This is the height of one grid cell; GetRectangle uses a fixed width of 25.
    ''' </summary>
    Const IMG_SIZE As Integer = 26 ' IMAGE HEIGHT WITH PADDING
    Dim _currentPos As Point ' MOUSE LOCATION
    ''' <summary>
    ''' This holds a grid column and row, not pixels.
    ''' </summary>
    Dim _selectedPos As Point ' SELECTED EMOJI LOCATION
    Public fchat As ChatMaster

    Sub New(ByVal frm As ChatMaster)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        fchat = frm
        ' The helper is created here so it exists before Load assigns it as ObjectForScripting.
        EmojiScript = New EmojiScriptHelper(Me)
        ' The position comes from the chat window, using this form's designer size.
        Me.Location = frm.GetChatToolLocation(Me.Width, Me.Height)
    End Sub

    Private Sub Emoji_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try

            Me.KeyPreview = True
            Me.webEmoji.IsWebBrowserContextMenuEnabled = False

            ' The page is built and scripted only when no document exists yet, so a repeated Load
            ' does not inject the script twice.
            If (Me.webEmoji.Document Is Nothing) Then

                BrowserControlDocumentWrite()
                If Me.webEmoji.ObjectForScripting Is Nothing Then
                    Me.webEmoji.ObjectForScripting = EmojiScript
                End If

                ' This must follow the write above, because AssignStyleSheet looks up the page's
                ' head element.
                AssignStyleSheet(Me.webEmoji)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub BrowserControlDocumentWrite()
        Try
            If (Me.webEmoji.Document Is Nothing) Then
                Me.webEmoji.DocumentText = "<html><head><meta http-equiv='X-UA-Compatible' content='IE=edge'></head><body><div id='emoji-box'></div></body></html>"

                Me.webEmoji.Document.Write(("<html><head><meta http-equiv='X-UA-Compatible' content='IE=edge'></head><body><div id='emoji-box'></div></body></html>"))
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub AssignStyleSheet(ByVal wBrowser As WebBrowser)
        Try

            ' The style sheet is created through mshtml's IHTMLDocument2, and its cssText is set
            ' late-bound on the IHTMLStyleSheet2 cast.
            CObj(CType(
                CType(wBrowser.Document.DomDocument,
                      mshtml.IHTMLDocument2).createStyleSheet(String.Empty, 0), mshtml.IHTMLStyleSheet2)).cssText = _
            EmojiMenu.GetStyles

            Dim headElement As HtmlElement = wBrowser.Document.GetElementsByTagName("head")(0)
            Dim scriptElement As HtmlElement = wBrowser.Document.CreateElement("script")
            Dim element As mshtml.IHTMLScriptElement = CType(scriptElement.DomElement, mshtml.IHTMLScriptElement)


            ' The script text is set first and then appended to head, so emojishow and refresh are
            ' defined before the InvokeScript calls below.
            element.text = EmojiMenu.GetJavascript
            headElement.AppendChild(scriptElement)
            If wBrowser.Document IsNot Nothing Then
                ' emojishow receives the chat's send key Bare value as its only argument.
                wBrowser.Document.InvokeScript("emojishow", New String() {fchat._sendKey.Bare})
                wBrowser.Document.InvokeScript("refresh")
                ' When IE_VERSION is below 8, the picker page is replaced with a plain notice
                ' page.
                If IE_VERSION < 8 Then
                    Me.webEmoji.DocumentText = "<html><head><meta http-equiv='X-UA-Compatible' content='IE=edge'></head><body scroll='no'><div style='overflow:hidden;text-align: center;margin-top: 60px; color: #8F8F8F;font-size:14px;font-family:Segoe UI'>Internet Explorer 9 browser is required for Smiley Picker</div></body></html>"
                    Me.webEmoji.Document.Write(("<html><head><meta http-equiv='X-UA-Compatible' content='IE=edge'></head><body scroll='no'><div style='overflow:hidden;text-align: center;margin-top: 60px; color: #8F8F8F;font-size:14px;font-family:Segoe UI'>Internet Explorer 9 browser is required for Smiley Picker</div></body></html>"))
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub SetIEVersion(ByVal st As String)

    End Sub

    Private Sub Emoji_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
        Try
            If Me.webEmoji.Document IsNot Nothing Then
                Me.webEmoji.Document.InvokeScript("refresh")
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Example: a mouse at (60, 80) gives column 60\25=2 and row 80\26=3, stored in _selectedPos.
    ''' The clamps keep the grid at most 8 columns by 6 rows. The pixel origin (50, 78) plus the 5
    ''' gap gives a 25 by 26 rectangle at (55, 83).
    ''' </summary>
    Private Function GetRectangle() As Rectangle

        Dim x As Integer = _currentPos.X
        Dim y As Integer = _currentPos.Y
        Dim gap As Integer = 5
        Dim spos As Point
        spos.X = x \ 25
        spos.Y = y \ IMG_SIZE
        If spos.X > 7 Then
            spos.X = 7
        End If
        If spos.Y > 5 Then
            spos.Y = 5
        End If
        _selectedPos = spos
        spos.X = spos.X * 25
        spos.Y = spos.Y * IMG_SIZE
        Dim pos As New Point
        pos.X = spos.X + gap
        pos.Y = spos.Y + gap

        Return New Rectangle(pos, New Size() With {.Width = 25, .Height = IMG_SIZE})
    End Function
    
    Private Sub Panel1_Paint(sender As Object, e As PaintEventArgs) Handles Panel1.Paint
        ' DRAWS ROUND-EDGED BORDER FOR MAIN POPUP
        Using borderPen As New Pen(Color.LightBlue, 1.0F)
            GraphicsHelper.DrawRoundedRectangle(e.Graphics, borderPen, Me.Panel1.ClientRectangle, 2)
        End Using
        ' DRAWS ROUND-EDGED BORDER FOR HIGHLIGHTER
        Using highlightPen As New Pen(Color.LightBlue, 1.0F)
            GraphicsHelper.DrawRoundedRectangleByAddArc(e.Graphics, highlightPen, GetRectangle, 5)
        End Using
    End Sub

    Private Sub Panel1_MouseMove(sender As Object, e As MouseEventArgs) Handles Panel1.MouseMove
        ' Only the stored position changes here; GetRectangle reads it when the panel is next
        ' painted.
        _currentPos = e.Location
    End Sub

    Public Sub CloseEmoji()
        Try
            ClearAutoSwitchNewTabKey()
            Me.Close()
            Me.Dispose(True)
            If fchat IsNot Nothing Then
                ' Focus moves to webChat first and then to txtSend, so the text box ends up with
                ' focus.
                fchat.webChat.Focus()
                fchat.txtSend.Focus()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub Emoji_LostFocus(sender As Object, e As EventArgs) Handles MyBase.LostFocus
        ' LostFocus and Deactivate both close the picker, so clicking anywhere outside it
        ' dismisses it.
        CloseEmoji()
    End Sub

    Private Sub Emoji_Deactivate(sender As Object, e As EventArgs) Handles MyBase.Deactivate
        CloseEmoji()
    End Sub

    Private Sub webEmoji_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles webEmoji.PreviewKeyDown
        ' Escape is caught in the browser's PreviewKeyDown because key presses go to the browser
        ' control while it has focus.
        If e.KeyCode = Keys.Escape Then
            CloseEmoji()
        End If
    End Sub


End Class
