' Top-level packets (stanzas): message, iq and presence, with their addressing and types.
Namespace Global.OM.Packet.protocol

    ''' <summary>Base of the stanzas: from, to, id and error.</summary>
    Public Class XElement
        Inherits Element

        ''' <summary>
        ''' Passes the tag name on unchanged; Message, IQ and Presence supply "message", "iq" and
        ''' "presence".
        ''' </summary>
        Public Sub New(tagName As String)
            MyBase.New(tagName)
        End Sub

        Public Property From As Jid
            Get
                ' From and To convert the attribute to and from a Jid, while Swap below moves the
                ' raw attribute text without going through Jid.
                Return GetAttributeJid("from")
            End Get
            Set(value As Jid)
                SetAttribute("from", value)
            End Set
        End Property

        ''' <summary>
        ''' The brackets let To, a Visual Basic keyword, be used as the property name.
        ''' </summary>
        Public Property [To] As Jid
            Get
                Return GetAttributeJid("to")
            End Get
            Set(value As Jid)
                SetAttribute("to", value)
            End Set
        End Property

        Public Property Id As String
            Get
                Return GetAttribute("id")
            End Get
            Set(value As String)
                SetAttribute("id", value)
            End Set
        End Property

        ''' <summary>
        ''' Read-only: the error is looked up among the children as a client.Error element, and
        ''' there is no setter here.
        ''' </summary>
        Public ReadOnly Property [Error] As client.Error
            Get
                Return SelectSingleElement(Of client.Error)()
            End Get
        End Property

        ''' <summary>Exchanges from and to, so the packet can go back as the reply.</summary>
        Public Sub Swap()
            ' The old from text has to be saved first because the next line overwrites it; e.g.
            ' from "a", to "b" ends as from "b", to "a".
            Dim f As String = GetAttribute("from")
            SetAttribute("from", GetAttribute("to"))
            SetAttribute("to", f)
        End Sub

        ''' <summary>
        ''' Shared by Message.Type, IQ.Type and Presence.Type: a missing attribute or text that
        ''' names no member gives defaultValue, and matching ignores case, so "Chat" and "CHAT" both
        ''' read as chat. T has to be an enum, since Enum.TryParse rejects other structures.
        ''' </summary>
        Protected Function GetEnumAttribute(Of T As Structure)(name As String, defaultValue As T) As T
            Dim v As String = GetAttribute(name)
            Dim r As T
            If v IsNot Nothing AndAlso [Enum].TryParse(v, True, r) Then Return r
            Return defaultValue
        End Function
    End Class

End Namespace

Namespace Global.OM.Packet.protocol.client

    ''' <summary>
    ''' The members from normal to VideoCall are numbered 0 to 19, so chat is 2 and groupchat is 3;
    ''' the four aliases at the end reuse those two values and add no new one.
    ''' </summary>
    Public Enum MessageType
        normal
        [error]
        chat
        groupchat
        headline
        sealchat
        sealgroupchat
        OTRChatMessage
        OTRChatGroupMessage
        ACKNOWLEDGEMENT_MESSAGE
        ALIVE_OR_BUSY
        TYPING
        Announcement
        availability
        barejid
        iq
        loadroster
        NonChatContent
        system
        VideoCall
        ' Other names the program uses for a one-to-one chat and a group chat.
        Group = groupchat
        GroupMessage = groupchat
        SingleChatMessage = chat
        ChatMessage = chat
    End Enum

    ''' <summary>
    ''' The setter writes these with ToString, so the bracketed names go out as "get", "set",
    ''' "result" and "error".
    ''' </summary>
    Public Enum IqType
        [get]
        [set]
        result
        [error]
    End Enum

    ''' <summary>available, none, nothing and unknown all mean: no type attribute.</summary>
    Public Enum PresenceType
        ''' <summary>
        ''' available is 0 and is also the value Presence.Type returns when there is no type
        ''' attribute.
        ''' </summary>
        available
        subscribe
        subscribed
        unsubscribe
        unsubscribed
        unavailable
        invisible
        [error]
        probe
        none
        [nothing]
        unknown
        PersonalMessageChanged
    End Enum

    ''' <summary>nothing, NONE and NULL mean: no show child.</summary>
    Public Enum ShowType
        ''' <summary>
        ''' nothing is -1, so a ShowType variable left at its default of 0 holds NONE, not nothing;
        ''' this is why the Show getter returns nothing explicitly.
        ''' </summary>
        [nothing] = -1
        NONE
        away
        chat
        dnd
        xa
        Online
        Offline
        Busy
        Hidden
        mobile
        normal
        NULL
        om_dnd
    End Enum

    Public Class Message
        Inherits XElement

        ''' <summary>
        ''' A new message has no type attribute, so it reads as normal until Type is set.
        ''' </summary>
        Public Sub New()
            MyBase.New("message")
            [Namespace] = XmlNs.CLIENT
        End Sub

        ''' <summary>The "type" attribute; no attribute means normal.</summary>
        Public Property Type As MessageType
            Get
                ' Text that names no member, like a missing attribute, reads as normal.
                Return GetEnumAttribute("type", MessageType.normal)
            End Get
            Set(value As MessageType)
                Select Case value
                    ' normal is stored as no attribute at all, so the default stays implicit and
                    ' still reads back as normal.
                    Case MessageType.normal : RemoveAttribute("type")
                    ' chat and groupchat are written as fixed text because their aliases make
                    ' ToString ambiguous.
                    Case MessageType.chat : SetAttribute("type", "chat")
                    Case MessageType.groupchat : SetAttribute("type", "groupchat")
                    ' Other members go out under their member name, e.g. headline gives "headline"
                    ' and VideoCall gives "VideoCall"; reading back ignores case.
                    Case Else : SetAttribute("type", value.ToString())
                End Select
            End Set
        End Property

        Public Property Body As String
            Get
                Return GetTag("body")
            End Get
            Set(value As String)
                ' Nothing removes the body child, while any other text, even an empty string, is
                ' written through SetTag.
                If value Is Nothing Then RemoveTag("body") Else SetTag("body", value)
            End Set
        End Property

        Public ReadOnly Property Subject As String
            Get
                Return GetTag("subject")
            End Get
        End Property

        ''' <summary>
        ''' The message-event flags from x.Event travel as this child of the message.
        ''' </summary>
        Public Property XEvent As x.Event
            Get
                Return SelectSingleElement(Of x.Event)()
            End Get
            Set(value As x.Event)
                ReplaceChild(value)
            End Set
        End Property

        Public Property XReplace As advanced.MessageReplace
            Get
                Return SelectSingleElement(Of advanced.MessageReplace)()
            End Get
            Set(value As advanced.MessageReplace)
                ReplaceChild(value)
            End Set
        End Property
    End Class

    Public Class IQ
        Inherits XElement

        ''' <summary>A new IQ gets a fresh id.</summary>
        Public Sub New()
            MyBase.New("iq")
            [Namespace] = XmlNs.CLIENT
            ' Id here is the inherited property, so the new value lands in the id attribute; the
            ' fully qualified OM.Packet.Id names the class that hands out the value, not this
            ' property.
            Id = OM.Packet.Id.GetNextId()
        End Sub

        Public Property Type As IqType
            Get
                ' A missing or unreadable type reads as get.
                Return GetEnumAttribute("type", IqType.get)
            End Get
            Set(value As IqType)
                ' Every type is written, including get, so the attribute is always present once
                ' Type is set.
                SetAttribute("type", value.ToString())
            End Set
        End Property

        Public Property Query As Element
            Get
                ' The query is found by its tag name "query", not by its type.
                Return SelectSingleElement("query")
            End Get
            Set(value As Element)
                ' The existing query is removed first and value is added only when it is not
                ' Nothing, so assigning Nothing leaves the IQ with no query.
                RemoveTag("query")
                If value IsNot Nothing Then AddChild(value)
            End Set
        End Property
    End Class

    Public Class Presence
        Inherits XElement

        Public Sub New()
            MyBase.New("presence")
            [Namespace] = XmlNs.CLIENT
        End Sub

        ''' <summary>The "type" attribute; no attribute reads as available.</summary>
        Public Property Type As PresenceType
            Get
                ' A missing or unreadable type reads as available.
                Return GetEnumAttribute("type", PresenceType.available)
            End Get
            Set(value As PresenceType)
                Select Case value
                    ' All four stand for "no type attribute", so assigning any of them removes it;
                    ' e.g. setting none and then reading Type gives available.
                    Case PresenceType.available, PresenceType.none, PresenceType.nothing, PresenceType.unknown
                        RemoveAttribute("type")
                    Case Else
                        ' Written under the member name, e.g. subscribe gives "subscribe" and
                        ' PersonalMessageChanged gives "PersonalMessageChanged".
                        SetAttribute("type", value.ToString())
                End Select
            End Set
        End Property

        ''' <summary>The "show" child; no child reads as nothing.</summary>
        Public Property Show As ShowType
            Get
                Dim v As String = GetTag("show")
                Dim r As ShowType
                ' Same rule as GetEnumAttribute, but applied to the text of the show child:
                ' missing or unknown text gives nothing.
                If v IsNot Nothing AndAlso [Enum].TryParse(v, True, r) Then Return r
                Return ShowType.nothing
            End Get
            Set(value As ShowType)
                Select Case value
                    ' All three mean "no show child"; e.g. setting NULL and then reading Show
                    ' gives nothing.
                    Case ShowType.nothing, ShowType.NONE, ShowType.NULL
                        RemoveTag("show")
                    Case Else
                        ' Written under the member name, e.g. dnd gives "dnd" and Online gives
                        ' "Online".
                        SetTag("show", value.ToString())
                End Select
            End Set
        End Property

        Public Property Status As String
            Get
                Return GetTag("status")
            End Get
            Set(value As String)
                ' Same rule as Body: Nothing removes the status child, and any other text is
                ' written.
                If value Is Nothing Then RemoveTag("status") Else SetTag("status", value)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' This inherits Element rather than XElement, so it has no from, to or id; stanzas reach it
    ''' through XElement.Error.
    ''' </summary>
    Public Class [Error]
        Inherits Element

        Public Sub New()
            MyBase.New("error")
        End Sub

        Public ReadOnly Property Code As Integer
            Get
                ' Read-only: the numeric code attribute is read through GetAttributeInt.
                Return GetAttributeInt("code")
            End Get
        End Property
    End Class

End Namespace
