' iq payloads: roster, vCard (with photo), version, room admin items, invitations.
Imports System.Drawing
Imports System.Drawing.Imaging

Namespace Global.OM.Packet.protocol

    ''' <summary>A roster group name (child "group" of a roster item).</summary>
    Public Class Group
        Inherits Element

        ''' <summary>
        ''' The element gets no namespace of its own, so it takes the namespace of the element it
        ''' sits in. When it is written under a roster item, no xmlns is output for it.
        ''' </summary>
        Public Sub New()
            MyBase.New("group")
        End Sub

        ''' <summary>
        ''' Setting Value replaces any text children. If the name is Nothing or empty, no text node
        ''' is added, and Name then returns an empty string.
        ''' </summary>
        Public Sub New(name As String)
            Me.New()
            Value = name
        End Sub

        ''' <summary>
        ''' Shadows hides Node.Name without overriding it. Code that holds this object as a Node or
        ''' Element still gets the tag name "group" from Name, not the group text.
        ''' </summary>
        Public Shadows ReadOnly Property Name As String
            Get
                Return Value
            End Get
        End Property
    End Class

End Namespace

Namespace Global.OM.Packet.protocol.iq

    ''' <summary>
    ''' The member names match the subscription attribute values. [to] is bracketed only because To
    ''' is a keyword, and its ToString gives "to". RosterItem falls back to none when the attribute
    ''' is missing or does not parse.
    ''' </summary>
    Public Enum SubscriptionType
        none
        [to]
        from
        both
        remove
    End Enum

    ''' <summary>
    ''' None is the fallback when a role attribute is missing or does not parse. Because the setter
    ''' lower-cases the name, None is written as "none" and reads back as None.
    ''' </summary>
    Public Enum RoomRole
        None
        visitor
        participant
        moderator
    End Enum

    ''' <summary>
    ''' ElementFactory maps "query" in jabber:iq:roster to this class and "item" in that namespace
    ''' to RosterItem. Because of that, Items finds the items of a parsed roster, and not only the
    ''' ones built in code.
    ''' </summary>
    Public Class Roster
        Inherits Element

        Public Sub New()
            MyBase.New("query")
            [Namespace] = XmlNs.IQ_ROSTER
        End Sub

        ''' <summary>
        ''' Each call builds a new list of the direct RosterItem children. Adding to or removing
        ''' from that list does not change the element; AddChild and Remove do.
        ''' </summary>
        Public ReadOnly Property Items As List(Of RosterItem)
            Get
                Return SelectElements(Of RosterItem)()
            End Get
        End Property
    End Class

    Public Class RosterItem
        Inherits Element

        Public Sub New()
            MyBase.New("item")
        End Sub

        ''' <summary>
        ''' Each read parses the attribute into a new Jid, so changing the returned object does not
        ''' change the attribute unless it is assigned back. Assigning Nothing removes the
        ''' attribute.
        ''' </summary>
        Public Property Jid As Jid
            Get
                Return GetAttributeJid("jid")
            End Get
            Set(value As Jid)
                SetAttribute("jid", value)
            End Set
        End Property

        Public Shadows Property Name As String
            Get
                Return GetAttribute("name")
            End Get
            Set(value As String)
                SetAttribute("name", value)
            End Set
        End Property

        ''' <summary>
        ''' The name is parsed with case ignored, so "Both" and "both" both give
        ''' SubscriptionType.both. A missing attribute reaches TryParse as Nothing, which fails, so
        ''' the result is none.
        ''' </summary>
        Public Property Subscription As SubscriptionType
            Get
                Dim r As SubscriptionType
                If [Enum].TryParse(GetAttribute("subscription"), True, r) Then Return r
                Return SubscriptionType.none
            End Get
            Set(value As SubscriptionType)
                ' The enum names are already lower case, so ToString writes the usual wire values,
                ' for example "to" or "both".
                SetAttribute("subscription", value.ToString())
            End Set
        End Property

        ''' <summary>
        ''' There is no duplicate check. Calling this twice with "Friends" gives two group children,
        ''' and GetGroups returns both of them.
        ''' </summary>
        Public Sub AddGroup(name As String)
            AddChild(New Group(name))
        End Sub

        ''' <summary>
        ''' Only Group instances match. A plain Element tagged "group" does not, but groups built by
        ''' AddGroup or parsed under the roster namespace do.
        ''' </summary>
        Public Function GetGroups() As List(Of Group)
            Return SelectElements(Of Group)()
        End Function
    End Class

    Public Class RosterIq
        Inherits client.IQ

        Public Sub New()
            MyBase.New()
            Query = New Roster()
        End Sub
    End Class

    Public Class Vcard
        Inherits Element

        Public Sub New()
            MyBase.New("vCard")
            [Namespace] = XmlNs.VCARD
        End Sub

        ''' <summary>
        ''' This is the text of the first NICKNAME child, or Nothing when there is no such child. No
        ''' setter exists here, so the nickname can only be read.
        ''' </summary>
        Public ReadOnly Property Nickname As String
            Get
                Return GetTag("NICKNAME")
            End Get
        End Property

        ''' <summary>
        ''' Only a Photo instance matches. A PHOTO child added as a plain Element through SetTag
        ''' would not be found, but a parsed PHOTO in vcard-temp is a Photo.
        ''' </summary>
        Public ReadOnly Property Photo As Photo
            Get
                Return SelectSingleElement(Of Photo)()
            End Get
        End Property
    End Class

    ''' <summary>vCard photo: TYPE (mime) and BINVAL (base64 image).</summary>
    Public Class Photo
        Inherits Element

        Public Sub New()
            MyBase.New("PHOTO")
        End Sub

        ''' <summary>
        ''' A missing or empty BINVAL gives Nothing. Bad base64 or image data that cannot be decoded
        ''' is logged and also gives Nothing. The MemoryStream is left open because a GDI+ image
        ''' needs its source stream for as long as the image is used.
        ''' </summary>
        Public ReadOnly Property Image As Image
            Get
                Dim b64 As String = GetTag("BINVAL")
                If String.IsNullOrEmpty(b64) Then Return Nothing
                Try
                    Dim ms As New IO.MemoryStream(Convert.FromBase64String(b64))
                    Return Image.FromStream(ms)
                Catch ex As Exception
                    OM.Common.Func.LogData(ex)
                    Return Nothing
                End Try
            End Get
        End Property

        Public ReadOnly Property ImageFormat As ImageFormat
            Get
                ' The TYPE text is compared with case ignored, so "IMAGE/PNG" gives Png. A missing
                ' TYPE, image/jpeg, or any other mime type all give Jpeg.
                Select Case If(GetTag("TYPE"), "").ToLowerInvariant()
                    Case "image/png" : Return ImageFormat.Png
                    Case "image/gif" : Return ImageFormat.Gif
                    Case "image/bmp" : Return ImageFormat.Bmp
                    Case Else : Return ImageFormat.Jpeg
                End Select
            End Get
        End Property

        ''' <summary>
        ''' The mime type is chosen by comparing the format against Png, Gif and Bmp. Any other
        ''' format is written with TYPE image/jpeg, while the bytes are saved in the format that was
        ''' passed in.
        ''' </summary>
        Public Sub SetImage(img As Image, format As ImageFormat)
            Dim mime As String = "image/jpeg"
            If format.Equals(ImageFormat.Png) Then
                mime = "image/png"
            ElseIf format.Equals(ImageFormat.Gif) Then
                mime = "image/gif"
            ElseIf format.Equals(ImageFormat.Bmp) Then
                mime = "image/bmp"
            End If
            ' The image is saved before either tag is touched. If img.Save throws, the existing
            ' TYPE and BINVAL stay as they were.
            Using ms As New IO.MemoryStream()
                img.Save(ms, format)
                SetTag("TYPE", mime)
                SetTag("BINVAL", Convert.ToBase64String(ms.ToArray()))
            End Using
        End Sub
    End Class

    Public Class VcardIq
        Inherits client.IQ

        Public Sub New()
            MyBase.New()
            ' A new VcardIq always carries an empty vCard child, so the Vcard property is not
            ' Nothing.
            AddChild(New Vcard())
        End Sub

        ''' <summary>Wraps a received vCard IQ: same attributes and children.</summary>
        Public Sub New(iq As client.IQ)
            MyBase.New()
            ' The id is removed first, so the only id left is the one copied from the received iq.
            ' If that iq has no id, the wrapper has none either.
            RemoveAttribute("id")
            ' Attributes returns a copy, so every attribute of the received iq is copied as text
            ' into this one. Any attribute set by the base constructor with the same name is
            ' overwritten.
            For Each kv As KeyValuePair(Of String, String) In iq.Attributes
                SetAttribute(kv.Key, kv.Value)
            Next
            [Namespace] = iq.Namespace
            ' AddChild detaches each node from its old parent, so the children are moved, not
            ' copied, and the received iq is left with no children. The ToList snapshot keeps the
            ' loop from enumerating a list that shrinks while it runs.
            For Each n As Node In iq.ChildNodes.ToList()
                AddChild(n)
            Next
            ' This ensures the Vcard property is not Nothing even when the received iq carried no
            ' vCard.
            If Vcard Is Nothing Then AddChild(New Vcard())
        End Sub

        Public ReadOnly Property Vcard As Vcard
            Get
                Return SelectSingleElement(Of Vcard)()
            End Get
        End Property
    End Class

    Public Class Version
        Inherits Element

        Public Sub New()
            MyBase.New("query")
            [Namespace] = XmlNs.IQ_VERSION
        End Sub

        ''' <summary>
        ''' This Name shadows Node.Name. It returns the text of the "name" child, not the tag name,
        ''' which is still "query".
        ''' </summary>
        Public Shadows Property Name As String
            Get
                Return GetTag("name")
            End Get
            Set(value As String)
                SetTag("name", value)
            End Set
        End Property

        ''' <summary>
        ''' As with the other tag setters, assigning Nothing leaves an empty "version" child in
        ''' place rather than removing it.
        ''' </summary>
        Public Property Ver As String
            Get
                Return GetTag("version")
            End Get
            Set(value As String)
                SetTag("version", value)
            End Set
        End Property

        Public Property Os As String
            Get
                Return GetTag("os")
            End Get
            Set(value As String)
                SetTag("os", value)
            End Set
        End Property
    End Class

    ''' <summary>Room administration query (kick, roles) holding AdminItems.</summary>
    Public Class Admin
        Inherits Element

        Public Sub New()
            MyBase.New("query")
            [Namespace] = XmlNs.MUC_ADMIN
        End Sub

        ''' <summary>
        ''' If the item already sits in another element, AddChild moves it here.
        ''' </summary>
        Public Sub AddItem(item As AdminItem)
            AddChild(item)
        End Sub
    End Class

    ''' <summary>
    ''' ElementFactory registers this class for "item" in both muc#admin and muc#user, so the same
    ''' type reads items in both places.
    ''' </summary>
    Public Class AdminItem
        Inherits Element

        Public Sub New()
            MyBase.New("item")
        End Sub

        Public Property Nickname As String
            Get
                Return GetAttribute("nick")
            End Get
            Set(value As String)
                SetAttribute("nick", value)
            End Set
        End Property

        Public Property Role As RoomRole
            Get
                Dim r As RoomRole
                If [Enum].TryParse(GetAttribute("role"), True, r) Then Return r
                Return RoomRole.None
            End Get
            Set(value As RoomRole)
                ' The role is written in lower case, for example "moderator". The getter ignores
                ' case, so it also reads values written in other casing.
                SetAttribute("role", value.ToString().ToLowerInvariant())
            End Set
        End Property

        Public Property Reason As String
            Get
                Return GetTag("reason")
            End Get
            Set(value As String)
                SetTag("reason", value)
            End Set
        End Property
    End Class

    ''' <summary>Who did a room action (kick, role change).</summary>
    Public Class RoomActor
        Inherits Element

        Public Sub New()
            MyBase.New("actor")
        End Sub

        ''' <summary>
        ''' The getter returns a new Jid on each read, or Nothing when the jid attribute is missing.
        ''' </summary>
        Public ReadOnly Property Jid As Jid
            Get
                Return GetAttributeJid("jid")
            End Get
        End Property
    End Class

    ''' <summary>Room invitation (child of a muc#user x).</summary>
    Public Class Invite
        Inherits Element

        Public Sub New()
            MyBase.New("invite")
        End Sub

        ''' <summary>
        ''' A new Jid is built from the attribute on each read. Assigning Nothing removes the "from"
        ''' attribute.
        ''' </summary>
        Public Property From As Jid
            Get
                Return GetAttributeJid("from")
            End Get
            Set(value As Jid)
                SetAttribute("from", value)
            End Set
        End Property

        Public Property Reason As String
            Get
                Return GetTag("reason")
            End Get
            Set(value As String)
                SetTag("reason", value)
            End Set
        End Property
    End Class

End Namespace
