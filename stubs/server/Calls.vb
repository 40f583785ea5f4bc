' Calls through the chat server stand-in: a client asks for the voice codec settings (mt=5 cmd=122, cmd2 the kind of
' call it is about to request, "to" the user it will call, or no "to" from the settings page) before it sends a call
' request; the stand-in answers with its "voicecodec" setting (empty when users.txt has none) as if from that user,
' cmd2 and arg1 given back. The call requests and answers themselves (cmd 54/55/56) are relayed as any message.
Partial Public Class Server
    Private Function CodecSettings(s As Session, el As XElement, target As UserRecord) As Boolean
        If CStr(el.Attribute("mt")) <> "5" OrElse CStr(el.Attribute("cmd")) <> "122" Then Return False
        Dim reply As New XElement("message", New XAttribute("type", "chat"), New XAttribute("to", s.Jid), New XAttribute("mt", "5"), New XAttribute("cmd", "122"),
                                  New XAttribute("cmd2", If(CStr(el.Attribute("cmd2")), "")), New XElement("body", Setting("voicecodec", "")))
        If target IsNot Nothing Then reply.SetAttributeValue("from", String.Format("{0}@{1}", target.Id, Domain))
        If el.Attribute("arg1") IsNot Nothing Then reply.SetAttributeValue("arg1", CStr(el.Attribute("arg1")))
        s.Send(reply)
        Return True
    End Function
End Class
