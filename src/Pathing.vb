' Links in message text: web addresses, local/network paths and @mentions become clickable; paths to network (UNC) form.
Imports System.Text.RegularExpressions
Imports OM.Common

Public NotInheritable Class Pathing
    Private Shared ReadOnly UrlRegex As New Regex("(?<![""'=>/\w])((https?|ftp)://|www\.)[^\s<>""']*[^\s<>""'.,;:!?)]", RegexOptions.IgnoreCase)
    Private Shared ReadOnly HttpRegex As New Regex("(?<![""'=>/\w])(https?|ftp)://[^\s<>""']*[^\s<>""'.,;:!?)]", RegexOptions.IgnoreCase)
    Private Shared ReadOnly LocalPathRegex As New Regex("(?<![""'=>\w/])([A-Za-z]:\\[^\s<>""'*?|]*|\\\\[\w.$-]+\\[^\s<>""'*?|]*)")
    Private Shared ReadOnly AnchorRegex As New Regex("<a\b[^>]*>([\s\S]*?)</a>", RegexOptions.IgnoreCase)

    Private Shared Function UrlLink(m As Match) As String
        Dim url As String = m.Value
        Dim target As String = If(url.StartsWith("www.", StringComparison.OrdinalIgnoreCase), "http://" & url, url)
        Return String.Format("<a href=""{0}"" onclick=""window.external.OpenInNewTab('{1}');return false;"">{2}</a>", target, StringHelper.EscapeSingleQuotes(target), url)
    End Function

    ''' <summary>Web addresses (http, https, ftp, www.) as links that open in the browser.</summary>
    Public Shared Function ConvertUrlsToLinks(html As String) As String
        If String.IsNullOrEmpty(html) Then Return String.Empty
        Return UrlRegex.Replace(html, AddressOf UrlLink)
    End Function

    ''' <summary>Only full http/https/ftp addresses as links (texts of notifications and subjects).</summary>
    Public Shared Function ConvertUrl(html As String) As String
        If String.IsNullOrEmpty(html) Then Return String.Empty
        Return HttpRegex.Replace(html, AddressOf UrlLink)
    End Function

    ''' <summary>Local and network paths as links that open the folder/file.</summary>
    Public Shared Function ConvertLocalPath(html As String) As String
        If String.IsNullOrEmpty(html) Then Return String.Empty
        Return LocalPathRegex.Replace(html, Function(m As Match) String.Format("<a href=""#"" onclick=""window.external.OpenPath('{0}');return false;"">{1}</a>", StringHelper.EscapeSingleQuotes(Net.WebUtility.HtmlDecode(m.Value)), m.Value))
    End Function

    ''' <summary>Local drive paths rewritten to their network (UNC) form.</summary>
    Public Shared Function ConvertUNCPath(text As String) As String
        If String.IsNullOrEmpty(text) Then Return String.Empty
        Return Regex.Replace(text, "(?<![\w\\])[A-Za-z]:\\[^\s<>""'*?|]*", Function(m As Match) UNCHelper.GetUNCPath(m.Value))
    End Function

    ''' <summary>True when the text is one path of an existing file or folder.</summary>
    Public Shared Function IsLocalPath(text As String) As Boolean
        If String.IsNullOrEmpty(text) Then Return False
        Dim t As String = text.Trim().Trim(""""c)
        If t.Contains(vbLf) Then Return False
        Return LocalPathRegex.Match(t).Value = t AndAlso (IO.File.Exists(t) OrElse IO.Directory.Exists(t))
    End Function

    ''' <summary>A pasted path in its network form, in quotes when it holds spaces.</summary>
    Public Shared Function CopyLocalPath(text As String) As String
        Dim path As String = UNCHelper.GetUNCPath(text.Trim().Trim(""""c))
        Return If(path.Contains(" "), """" & path & """", path)
    End Function

    Public Shared Function RemoveAnchorTag(html As String) As String
        If String.IsNullOrEmpty(html) Then Return String.Empty
        Return AnchorRegex.Replace(html, "$1")
    End Function

    ''' <summary>@Name of a known user (longest name first) as a link that opens a chat with the user.</summary>
    Public Shared Function ConvertNameToLink(html As String) As String
        If String.IsNullOrEmpty(html) OrElse Not html.Contains("@") Then Return If(html, String.Empty)
        For Each name As String In UserNames()
            Dim encoded As String = Net.WebUtility.HtmlEncode(name)
            html = Regex.Replace(html, "(?<![\w>])@" & Regex.Escape(encoded) & "(?!\w)", String.Format("<a href=""#"" class=""atname"" onclick=""window.external.OpenChatWindow('{0}');return false;"">@{1}</a>", StringHelper.EscapeSingleQuotes(name), encoded), RegexOptions.IgnoreCase)
        Next
        Return html
    End Function

    ''' <summary>Comma separated ids of the users named as @Name in the text; empty when none.</summary>
    Public Shared Function GetUserIdsFromAtName(text As String) As String
        If String.IsNullOrEmpty(text) OrElse Not text.Contains("@") Then Return String.Empty
        Dim ids As New List(Of String)
        Dim rest As String = text
        For Each u As OM.User.UserInfo In OM.User.UserCollection.GetUsers().OrderByDescending(Function(x) If(x.Name, "").Length)
            If String.IsNullOrEmpty(u.Name) Then Continue For
            Dim pattern As String = "(?<!\w)@" & Regex.Escape(u.Name) & "(?!\w)"
            If Regex.IsMatch(rest, pattern, RegexOptions.IgnoreCase) Then
                ids.Add(u.UserId.ToString())
                rest = Regex.Replace(rest, pattern, "", RegexOptions.IgnoreCase)
            End If
        Next
        Return String.Join(",", ids)
    End Function

    Private Shared Function UserNames() As IEnumerable(Of String)
        Return OM.User.UserCollection.GetUsers().Select(Function(u) u.Name).Where(Function(n) Not String.IsNullOrEmpty(n)).OrderByDescending(Function(n) n.Length)
    End Function
End Class
