' Office Wall of the chat server stand-in: the server's web API on this machine (the port the sign-in reply names,
' --web P, 14125 by default). GET /oapi/plugins?uid=N gives the user's plugin token and the plugins offered
' ({"Token":..,"Plugins":[{"Name":"Output Wall","URL":".../wall"}]}); /wall?token=T shows the wall's posts (kept in
' memory, newest first) with a form and a button that asks the program for its own window (window.external), and a
' POST of token and text adds a post; the page's onActive and onmessage, which the program calls, show the posts
' again. Each signed-in user gets the number of posts not yet seen as <message splugin='Output Wall' count='N'/>
' after each post; opening the wall sees all (count 0).
Imports System.Net

Partial Public Class Server
    Public WebPort As Integer = 14125
    Private ReadOnly _wallTokens As New Dictionary(Of String, UserRecord)
    Private ReadOnly _wallPosts As New List(Of Tuple(Of String, String, Date))
    Private ReadOnly _wallSeen As New Dictionary(Of Integer, Integer)

    Private Sub ServeWall()
        Dim http As New HttpListener()
        http.Prefixes.Add(String.Format("http://127.0.0.1:{0}/", WebPort))
        Try
            http.Start()
        Catch ex As Exception
            Console.WriteLine("web API not served on port {0}: {1}", WebPort, ex.Message)
            Return
        End Try
        Dim t As New Threading.Thread(Sub()
                                          Do
                                              Dim c = http.GetContext()
                                              Try
                                                  AnswerWeb(c)
                                              Catch ex As Exception
                                                  Console.WriteLine("web request failed: {0}", ex.Message)
                                              End Try
                                              c.Response.Close()
                                          Loop
                                      End Sub) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Sub AnswerWeb(c As HttpListenerContext)
        Dim q = c.Request.QueryString, path = c.Request.Url.AbsolutePath
        Console.WriteLine("web {0} {1}", c.Request.HttpMethod, path)
        If c.Request.HttpMethod = "POST" Then
            q = New Specialized.NameValueCollection()
            Using r As New IO.StreamReader(c.Request.InputStream)
                For Each pair In r.ReadToEnd().Split("&"c).Select(Function(x) x.Split("="c))
                    q(Uri.UnescapeDataString(pair(0))) = Uri.UnescapeDataString(If(pair.Length > 1, pair(1), "").Replace("+", " "))
                Next
            End Using
        End If
        Dim body As String, type = "text/html; charset=utf-8"
        If path = "/oapi/plugins" Then
            Dim u = _users.FirstOrDefault(Function(x) x.Id.ToString() = q("uid"))
            If u Is Nothing Then c.Response.StatusCode = 404 : Return
            Dim token As String
            SyncLock _wallTokens
                token = _wallTokens.FirstOrDefault(Function(k) k.Value Is u).Key
                If token Is Nothing Then token = Guid.NewGuid().ToString("N") : _wallTokens(token) = u
            End SyncLock
            type = "application/json"
            ' Desk and Task as the client names them ("Output Desk" is OutputDesk, "Output Task" has local name Task); their
            ' lists and modules are the client's plugins, which ask no page of the server.
            body = String.Format("{{""Token"":""{0}"",""Plugins"":[{{""Name"":""Output Wall"",""URL"":""http://127.0.0.1:{1}/wall""}}," &
                                 "{{""Name"":""Output Desk""}},{{""Name"":""Output Task"",""LocalName"":""Task""}}]}}", token, WebPort)
        ElseIf path = "/wall" Then
            Dim u As UserRecord = Nothing
            SyncLock _wallTokens
                _wallTokens.TryGetValue(If(q("token"), ""), u)
            End SyncLock
            If u Is Nothing Then c.Response.StatusCode = 403 : Return
            Dim posts As Tuple(Of String, String, Date)()
            Dim posted = c.Request.HttpMethod = "POST" AndAlso Not String.IsNullOrWhiteSpace(q("text"))
            SyncLock _wallPosts
                If posted Then _wallPosts.Add(Tuple.Create(u.Display, q("text").Trim, Date.Now))
                posts = _wallPosts.ToArray()
                _wallSeen(u.Id) = posts.Length
            End SyncLock
            SendWallCounts(u, posted)
            body = String.Format("<html><head><title>Wall</title><script>" & WallScript & "</script></head><body><h3>Wall of {0}</h3><form method='post' action='/wall'><input type='hidden' name='token' value='{1}'/><textarea name='text'></textarea><input type='submit' value='Post'/></form><button onclick='window.external.togglewindow(""1"")'>Own window</button>{2}</body></html>",
                WebUtility.HtmlEncode(u.Display), q("token"), String.Concat(posts.Reverse().Select(Function(p) String.Format("<div class='post'><b>{0}</b> <i>{1:yyyy-MM-dd HH:mm}</i><p>{2}</p></div>", WebUtility.HtmlEncode(p.Item1), p.Item3, WebUtility.HtmlEncode(p.Item2)))))
        Else
            c.Response.StatusCode = 404 : Return
        End If
        Dim b = Text.Encoding.UTF8.GetBytes(body)
        c.Response.ContentType = type
        c.Response.OutputStream.Write(b, 0, b.Length)
    End Sub

    ' The wall page's functions that the program calls: onActive (the wall is shown) and onmessage(message, hidden) show the
    ' posts again (a GET, which sees them all) unless another plugin hides the wall.
    Private Const WallScript As String =
        "function showwall() {{ location.replace('/wall?noheader=1&token=' + document.getElementsByName('token')[0].value); }}" &
        "function onActive() {{ showwall(); }}" &
        "function onmessage(message, hidden) {{ if (hidden != 'true') showwall(); }}"

    ' Sends each signed-in user (all of them after a post, else the viewer) the number of posts not yet seen.
    Private Sub SendWallCounts(viewer As UserRecord, posted As Boolean)
        For Each s In Sessions().Where(Function(x) x.Available AndAlso (posted OrElse x.User Is viewer))
            Dim seen As Integer
            SyncLock _wallPosts
                _wallSeen.TryGetValue(s.User.Id, seen)
                seen = _wallPosts.Count - seen
            End SyncLock
            s.Send(New XElement("message", New XAttribute("to", s.Jid), New XAttribute("splugin", "Output Wall"), New XAttribute("count", seen)))
        Next
    End Sub
End Class
