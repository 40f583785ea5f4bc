' Text helpers of the chat pages: escaping, HTML <-> text conversions, reply JSON, mentions, search strings, UTC dates.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq
Imports OM.Common

Public Module StringHelper
    Public Const UTC_DATE_FORMAT As String = "yyyy-MM-ddTHH:mm:ss.fffZ"
    Private ReadOnly BrRegex As New Regex("<br\s*/?>", RegexOptions.IgnoreCase)
    Private ReadOnly TagRegex As New Regex("<[^>]+>")
    Private ReadOnly ReplyRegex As New Regex("<div class=""reply_container""[\s\S]*?<!--reply_end--></div>", RegexOptions.IgnoreCase)
    Private ReadOnly EmojiImgRegex As New Regex("<img[^>]*class=""?[^"">]*emoji[^>]*>", RegexOptions.IgnoreCase)
    Private ReadOnly TitleRegex As New Regex("title=""([^""]*)""|title='([^']*)'|title=([^\s>]+)", RegexOptions.IgnoreCase)

#Region "Escaping"
    ''' <summary>Escapes ' and \ for a JavaScript string literal in single quotes.</summary>
    Public Function EscapeSingleQuotes(value As String) As String
        If String.IsNullOrEmpty(value) Then Return String.Empty
        Return value.Replace("\", "\\").Replace("'", "\'")
    End Function

    Public Function DecodeEscapeSingleQuotes(value As String) As String
        If String.IsNullOrEmpty(value) Then Return String.Empty
        Return value.Replace("\'", "'").Replace("\\", "\")
    End Function

    ''' <summary>Escapes every &amp; that does not start an entity.</summary>
    Public Function ReplaceAMP(value As String) As String
        If String.IsNullOrEmpty(value) Then Return String.Empty
        Return Regex.Replace(value, "&(?!#?\w+;)", "&amp;")
    End Function

    Public Function ReplaceAmpLT(value As String) As String
        If String.IsNullOrEmpty(value) Then Return String.Empty
        Return value.Replace("<", "&lt;")
    End Function

    Public Function ReplaceAmpGT(value As String) As String
        If String.IsNullOrEmpty(value) Then Return String.Empty
        Return value.Replace(">", "&gt;")
    End Function

    Public Function ReplaceLTamp(value As String) As String
        If String.IsNullOrEmpty(value) Then Return String.Empty
        Return value.Replace("&lt;", "<").Replace("&LT;", "<")
    End Function

    Public Function ReplaceGTamp(value As String) As String
        If String.IsNullOrEmpty(value) Then Return String.Empty
        Return value.Replace("&gt;", ">").Replace("&GT;", ">")
    End Function

    ''' <summary>&lt;br&gt; to new lines and &amp;amp; / &amp;nbsp; back to characters.</summary>
    Public Function ReplaceBRamp(value As String) As String
        If String.IsNullOrEmpty(value) Then Return String.Empty
        Return BrRegex.Replace(value, vbCrLf).Replace("&nbsp;", " ").Replace("&amp;", "&")
    End Function

    Public Function ReplaceRegisteredSign(value As String) As String
        If String.IsNullOrEmpty(value) Then Return String.Empty
        Return value.Replace("®", "&reg;").Replace("©", "&copy;").Replace("™", "&trade;")
    End Function
#End Region

#Region "New lines and tags"
    Public Function ReplaceNewlineToBR(value As String) As String
        If String.IsNullOrEmpty(value) Then Return String.Empty
        Return value.Replace(vbCrLf, "<br>").Replace(vbLf, "<br>").Replace(vbCr, "<br>")
    End Function

    Public Function ReplaceBRToNewline(value As String) As String
        If String.IsNullOrEmpty(value) Then Return String.Empty
        Return BrRegex.Replace(value, vbCrLf)
    End Function

    Public Function ReplaceVblfToVbcrlf(value As String) As String
        If String.IsNullOrEmpty(value) Then Return String.Empty
        Return Regex.Replace(value, "(?<!\r)\n", vbCrLf)
    End Function

    ''' <summary>Removes carriage returns, leaving line feeds.</summary>
    Public Function ReplaceVBCRLF(value As String) As String
        If String.IsNullOrEmpty(value) Then Return String.Empty
        Return value.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
    End Function

    ''' <summary>The message text in a &lt;pre&gt; with the text style; right to left when isRTL.</summary>
    Public Function ReplaceToPRE(message As String, style As String, Optional isRTL As Boolean = False) As String
        Return String.Format("<pre style=""{0}""{1}>{2}</pre>", style, If(isRTL, " dir=""rtl""", ""), message)
    End Function

    Public Function ReplacePREToEmpty(value As String) As String
        If String.IsNullOrEmpty(value) Then Return String.Empty
        Return Regex.Replace(value, "</?pre[^>]*>", "", RegexOptions.IgnoreCase)
    End Function

    Public Function ReplaceParagraphTagInMail(value As String) As String
        If String.IsNullOrEmpty(value) Then Return String.Empty
        value = Regex.Replace(value, "<p[^>]*>", "", RegexOptions.IgnoreCase)
        Return Regex.Replace(value, "</p>", "<BR>", RegexOptions.IgnoreCase)
    End Function

    Public Function RemoveHighlightSpanTag(value As String) As String
        If String.IsNullOrEmpty(value) Then Return String.Empty
        Return Regex.Replace(value, "<span[^>]*id=""?highlight_span[^>]*>([\s\S]*?)</span>", "$1", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>Anchors replaced by their href (the address the link stood for).</summary>
    Public Function ReplaceLinksToUrl(value As String) As String
        If String.IsNullOrEmpty(value) Then Return String.Empty
        Return Regex.Replace(value, "<a[^>]*href=[""']?([^""'\s>]+)[""']?[^>]*>[\s\S]*?</a>", "$1", RegexOptions.IgnoreCase)
    End Function

    Public Function HtmlToPlainText(html As String) As String
        If String.IsNullOrEmpty(html) Then Return String.Empty
        Dim text As String = ReplaceBRToNewline(html)
        text = ReplaceEmojiImgToSymbol(text)
        text = TagRegex.Replace(text, "")
        Return Net.WebUtility.HtmlDecode(text)
    End Function

    ''' <summary>Message HTML to plain text: no reply quote, no tags, new lines kept.</summary>
    Public Function FullReplaceMessage(content As String) As String
        If String.IsNullOrEmpty(content) Then Return String.Empty
        Return HtmlToPlainText(ReplaceReplyMessageToEmpty(ReplaceLinksToUrl(content))).Trim()
    End Function

    ''' <summary>The HTML of a body (inner part of &lt;body&gt; when the text is a whole page), normalised to one string.</summary>
    Public Function GetHtmlDocument(html As String) As String
        If String.IsNullOrEmpty(html) Then Return String.Empty
        Dim m As Match = Regex.Match(html, "<body[^>]*>([\s\S]*)</body>", RegexOptions.IgnoreCase)
        If m.Success Then Return m.Groups(1).Value
        Return html
    End Function

    ''' <summary>Value of the named group of the first match of pattern in input; empty when none.</summary>
    Public Function GetRegexValue(input As String, pattern As String, groupName As String) As String
        If String.IsNullOrEmpty(input) Then Return String.Empty
        Dim m As Match = Regex.Match(input, pattern, RegexOptions.IgnoreCase)
        If Not m.Success Then Return String.Empty
        Return m.Groups(groupName).Value
    End Function

    ''' <summary>The class attribute of the first tag of the HTML.</summary>
    Public Function GetClassnameFromHTML(html As String) As String
        Return GetRegexValue(html, "class=[""']?(?<cls>[^""'\s>]+)", "cls")
    End Function

    Public Function GetSrcInImgTag(html As String) As String
        Return GetRegexValue(html, "<img[^>]*src=[""'](?<src>[^""']*)[""']", "src")
    End Function

    Public Function GetFirstPreTag(element As HtmlElement) As HtmlElement
        If element Is Nothing Then Return Nothing
        If element.TagName.Equals("PRE", StringComparison.OrdinalIgnoreCase) Then Return element
        Dim pres As HtmlElementCollection = element.GetElementsByTagName("pre")
        If pres.Count > 0 Then Return pres(0)
        Return Nothing
    End Function

    Public Function GetFirstPreTagInnerText(element As HtmlElement) As String
        Dim pre As HtmlElement = GetFirstPreTag(element)
        If pre Is Nothing Then Return String.Empty
        Return If(pre.InnerText, String.Empty)
    End Function

    Public Function GetFirstPreTagInnerHtml(element As HtmlElement) As String
        Dim pre As HtmlElement = GetFirstPreTag(element)
        If pre Is Nothing Then Return String.Empty
        Return If(pre.InnerHtml, String.Empty)
    End Function
#End Region

#Region "Emoji"
    ''' <summary>Emoji images replaced by their code (the title of the image).</summary>
    Public Function ReplaceEmojiImgToSymbol(html As String) As String
        If String.IsNullOrEmpty(html) Then Return String.Empty
        Return EmojiImgRegex.Replace(html, Function(m As Match)
                                               Dim t As Match = TitleRegex.Match(m.Value)
                                               If Not t.Success Then Return String.Empty
                                               Return t.Groups(1).Value & t.Groups(2).Value & t.Groups(3).Value
                                           End Function)
    End Function

    Public Function ReplaceEmojiToEmpty(html As String) As String
        If String.IsNullOrEmpty(html) Then Return String.Empty
        Return EmojiImgRegex.Replace(html, "")
    End Function

    ''' <summary>Emoji codes to Unicode, by the emoji script of the main window's page; unchanged when there is no page.</summary>
    Public Function ReplaceEmojiCodeToUniCode(html As String) As String
        Dim original As String = html
        Try
            If frmMain.WBrowser.Document IsNot Nothing Then
                html = frmMain.WBrowser.Document.InvokeScript("getemojiunicode", New String() {html})
                If String.IsNullOrEmpty(html) Then html = original
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return html
    End Function
#End Region

#Region "Reply"
    ''' <summary>The reply quote block (class reply_container) of a message's HTML.</summary>
    Public Function GetReplyMessage(html As String) As String
        If String.IsNullOrEmpty(html) Then Return String.Empty
        Dim m As Match = ReplyRegex.Match(html)
        Return If(m.Success, m.Value, String.Empty)
    End Function

    Public Function GetReplyMessageForBubble(html As String) As String
        Return GetReplyMessage(html)
    End Function

    Public Function ReplaceReplyMessageToEmpty(html As String) As String
        If String.IsNullOrEmpty(html) Then Return String.Empty
        Return ReplyRegex.Replace(html, "")
    End Function

    ''' <summary>Id of the quoted message (attribute rid of the reply block).</summary>
    Public Function GetReplyMessageID(replyHtml As String) As String
        Return GetRegexValue(replyHtml, "class=""reply_container""[^>]*\srid=""(?<id>[^""]*)""", "id")
    End Function

    ''' <summary>
    ''' Details of the quoted message read from the reply block; position gets its pos attribute ("1" = the quote
    ''' stands after the message). Nothing when html has no reply block.
    ''' </summary>
    Public Function GetReplyMessageDetails(replyHtml As String, ByRef position As String) As JsonMessageDetails
        Dim block As String = GetReplyMessage(replyHtml)
        If String.IsNullOrEmpty(block) Then Return Nothing
        position = GetRegexValue(block, "class=""reply_container""[^>]*\spos=""(?<p>[^""]*)""", "p")
        Dim details As New JsonMessageDetails
        details.Displayname = Net.WebUtility.HtmlDecode(GetRegexValue(block, "<span class=""reply_name""[^>]*>(?<v>[\s\S]*?)</span>", "v"))
        details.Date = GetRegexValue(block, "\sdt=""(?<v>[^""]*)""", "v")
        details.Message = GetRegexValue(block, "<div class=""reply_message""[^>]*>(?<v>[\s\S]*?)</div>", "v")
        details.IsFile = If(GetRegexValue(block, "\sisfile=""(?<v>[^""]*)""", "v") = "1", "1", "0")
        Return details
    End Function

    ''' <summary>Body of a reply message: JSON with the new text and the details of the quoted message.</summary>
    Public Function GetReplyJsonMessage(message As String, displayName As String, messageDate As String, replyMessage As String,
                                        isFile As String, fileKey As String, parentHash As String, parentKey As String,
                                        isHtml As Boolean, privateKey As String) As String
        Dim reply As New JObject From {
            {"Displayname", displayName}, {"Date", messageDate}, {"Message", replyMessage}, {"IsFile", isFile},
            {"FileKey", fileKey}, {"ParentHash", parentHash}, {"ParentKey", parentKey}, {"IsHtml", isHtml},
            {"PrivateKey", privateKey}}
        Dim json As New JObject From {{"Message", message}, {"Reply", reply}}
        Return json.ToString(Newtonsoft.Json.Formatting.None)
    End Function
#End Region

#Region "Mentions"
    Private Const NAME_HTML_PATTERN As String = "<span[^>]*class=""?(currentusernickname|nickname|name_container)""?[\s\S]*?</span>"

    ''' <summary>The display-name markup (name and time) at the start of a message's HTML.</summary>
    Public Function GetNameHtml(html As String) As String
        If String.IsNullOrEmpty(html) Then Return String.Empty
        Dim m As Match = Regex.Match(html, NAME_HTML_PATTERN, RegexOptions.IgnoreCase)
        Return If(m.Success, m.Value, String.Empty)
    End Function

    Public Function IsContainsNameHtml(html As String) As Boolean
        Return Not String.IsNullOrEmpty(GetNameHtml(html))
    End Function

    ''' <summary>True while the text before the caret ends in an @mention being typed.</summary>
    Public Function IsValidAtCommand(textBeforeCaret As String) As Boolean
        If String.IsNullOrEmpty(textBeforeCaret) Then Return False
        Return Regex.IsMatch(textBeforeCaret, "(^|\s)@[^\s@]*$")
    End Function
#End Region

#Region "Dates and search"
    ''' <summary>A date as UTC text (UTC_DATE_FORMAT).</summary>
    Public Function UTCFormatDate(value As Date) As String
        Return value.ToUniversalTime().ToString(UTC_DATE_FORMAT, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>A date as UTC text; empty when there is no date.</summary>
    Public Function UTCFormatDate(value As Date?) As String
        Return If(value.HasValue, UTCFormatDate(value.Value), String.Empty)
    End Function

    ''' <summary>UTC text to a date of kind Utc; text without a zone is taken as UTC.</summary>
    Public Function UTCFormatDate(value As String) As Date
        Return Date.Parse(value, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal)
    End Function

    Public Function FormatDate(value As Date) As String
        Return value.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Dates of a custom range "(start-end)" (short date pattern; "/" separates when the culture uses "-").</summary>
    Public Sub GetCustomDateRange(content As String, ByRef fromDate As Date, ByRef toDate As Date)
        Dim inner As String = GetRegexValue(content, "\((?<r>[^)]*)\)", "r")
        If String.IsNullOrEmpty(inner) Then inner = content
        Dim separator As Char = If(CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator = "-", "/"c, "-"c)
        Dim parts() As String = inner.Split(separator)
        If parts.Length <> 2 Then Throw New FormatException("Not a date range: " & content)
        Dim pattern As String = CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern
        fromDate = Date.ParseExact(parts(0).Trim(), pattern, CultureInfo.CurrentCulture)
        toDate = Date.ParseExact(parts(1).Trim(), pattern, CultureInfo.CurrentCulture)
    End Sub

    ''' <summary>
    ''' Parses a log search string: "@name", "From:name", "To:name" (a name of several words in parentheses),
    ''' "days:N" or "days:(start-end)", "is:File|Announcement|Groupchat|Starred"; the remaining words are the message.
    ''' </summary>
    Public Function GetAdvancedSearchAttributes(search As String, isCentralLog As Boolean) As AdvancedSearchAttributes
        Dim attrib As New AdvancedSearchAttributes
        If String.IsNullOrEmpty(search) Then Return attrib
        Dim rest As String = Regex.Replace(search, "(?<p>@|from:|to:)(\((?<n>[^)]*)\)|(?<n>\S+))", Function(m As Match)
                                                                                                       Dim p As String = m.Groups("p").Value.ToLower()
                                                                                                       attrib.DisplayName = m.Groups("n").Value
                                                                                                       attrib.Type = If(p = "from:", "R", If(p = "to:", "S", ""))
                                                                                                       Return ""
                                                                                                   End Function, RegexOptions.IgnoreCase)
        rest = Regex.Replace(rest, "days:(?<d>\([^)]*\)|\S+)", Function(m As Match)
                                                                   attrib.Days = m.Groups("d").Value
                                                                   Return ""
                                                               End Function, RegexOptions.IgnoreCase)
        rest = Regex.Replace(rest, "is:(?<t>\S+)", Function(m As Match)
                                                       Select Case m.Groups("t").Value.ToLower()
                                                           Case "file" : attrib.IsFile = True
                                                           Case "announcement" : attrib.IsAnnoucement = True
                                                           Case "groupchat" : attrib.IsGroupChat = True
                                                           Case "starred" : attrib.IsStarredMsg = True
                                                       End Select
                                                       Return ""
                                                   End Function, RegexOptions.IgnoreCase)
        attrib.Message = Regex.Replace(rest, "\s+", " ").Trim()
        If Not String.IsNullOrEmpty(attrib.DisplayName) Then
            Dim u = OM.User.UserCollection.GetUserByName(attrib.DisplayName)
            If u IsNot Nothing Then attrib.UserKey = u.Key
        End If
        Return attrib
    End Function
#End Region
End Module
