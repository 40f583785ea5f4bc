' Packet element model: nodes, elements with attributes and children, XML text form.
Imports System.Text
Imports System.Xml
Imports System.Security

Namespace Global.OM.Packet.protocol

    Public Enum NodeType
        Element
        Text
    End Enum

    ''' <summary>
    ''' Node forms a tree. AddChild and Remove keep each child's parent link and its parent's
    ''' ChildNodes list in step, so a node sits in at most one parent at a time.
    ''' </summary>
    Public MustInherit Class Node
        Private _parent As Node
        Private ReadOnly _childNodes As New NodeList()

        Public MustOverride ReadOnly Property NodeType As NodeType

        Public MustOverride ReadOnly Property Name As String

        Public ReadOnly Property Parent As Node
            Get
                Return _parent
            End Get
        End Property

        ''' <summary>
        ''' This is the live list. Adding to it directly does not set the child's Parent, but
        ''' AddChild does, and EffectiveNamespace and Remove both rely on Parent.
        ''' </summary>
        Public ReadOnly Property ChildNodes As NodeList
            Get
                Return _childNodes
            End Get
        End Property

        Public Overridable Property Value As String
            Get
                ' The getter joins only the direct text children and skips element children. For
                ' example, <a>x<b>y</b>z</a> gives "xz".
                Dim sb As New StringBuilder
                For Each n As Node In _childNodes
                    If n.NodeType = NodeType.Text Then sb.Append(n.Value)
                Next
                Return sb.ToString()
            End Get
            Set(value As String)
                ' The loop runs backwards so each RemoveAt does not shift the positions still to
                ' be visited. Element children are kept, and the new text is appended after them.
                For i As Integer = _childNodes.Count - 1 To 0 Step -1
                    If _childNodes(i).NodeType = NodeType.Text Then _childNodes(i)._parent = Nothing : _childNodes.RemoveAt(i)
                Next
                If Not String.IsNullOrEmpty(value) Then AddChild(New TextNode(value))
            End Set
        End Property

        ''' <summary>
        ''' Nothing is ignored. A node that already has a parent is first detached from it, so
        ''' adding moves the node rather than sharing it between two parents.
        ''' </summary>
        Public Sub AddChild(e As Node)
            If e Is Nothing Then Return
            If e._parent IsNot Nothing Then e.Remove()
            e._parent = Me
            _childNodes.Add(e)
        End Sub

        Public Sub Remove()
            If _parent Is Nothing Then Return
            ' List.Remove takes out the first entry equal to this node. Node types do not override
            ' Equals, so that match is by reference.
            _parent._childNodes.Remove(Me)
            _parent = Nothing
        End Sub

        ''' <summary>
        ''' The parent links are cleared before the list is emptied, so the former children can be
        ''' added elsewhere without Remove touching this list.
        ''' </summary>
        Friend Sub RemoveAllChildNodes()
            For Each n As Node In _childNodes
                n._parent = Nothing
            Next
            _childNodes.Clear()
        End Sub
    End Class

    Public Class NodeList
        Inherits List(Of Node)
    End Class

    Public Class TextNode
        Inherits Node
        Private _text As String

        Public Sub New(text As String)
            _text = text
        End Sub

        Public Overrides ReadOnly Property NodeType As NodeType
            Get
                Return NodeType.Text
            End Get
        End Property

        Public Overrides ReadOnly Property Name As String
            Get
                Return "#text"
            End Get
        End Property

        Public Overrides Property Value As String
            Get
                Return _text
            End Get
            Set(value As String)
                _text = value
            End Set
        End Property

        Public Overrides Function ToString() As String
            ' SecurityElement.Escape replaces &, <, >, double quotes and apostrophes with
            ' entities. Nothing text is written as an empty string.
            Return SecurityElement.Escape(If(_text, ""))
        End Function
    End Class

    Public Class Element
        Inherits Node
        Private _tagName As String
        Private _namespace As String
        ''' <summary>
        ''' Attributes are kept in a list rather than a dictionary so they are written in the order
        ''' they were first set. Replacing a value keeps its position.
        ''' </summary>
        Private ReadOnly _attributes As New List(Of KeyValuePair(Of String, String))

        Public Sub New()
        End Sub

        Public Sub New(tagName As String)
            _tagName = tagName
        End Sub

        Public Overrides ReadOnly Property NodeType As NodeType
            Get
                Return NodeType.Element
            End Get
        End Property

        Public Overrides ReadOnly Property Name As String
            Get
                Return _tagName
            End Get
        End Property

        Public Property TagName As String
            Get
                Return _tagName
            End Get
            Set(value As String)
                _tagName = value
            End Set
        End Property

        ''' <summary>The xmlns this element declares; empty means it takes its parent's.</summary>
        Public Property [Namespace] As String
            Get
                Return _namespace
            End Get
            Set(value As String)
                _namespace = value
            End Set
        End Property

        Friend ReadOnly Property EffectiveNamespace As String
            Get
                ' The lookup walks up the parents until one declares a namespace. For a group
                ' under an item under a query in jabber:iq:roster, the result is jabber:iq:roster.
                ' A root with no namespace gives an empty string.
                If Not String.IsNullOrEmpty(_namespace) Then Return _namespace
                Dim p As Element = TryCast(Parent, Element)
                Return If(p Is Nothing, String.Empty, p.EffectiveNamespace)
            End Get
        End Property

#Region "Attributes"
        ''' <summary>
        ''' The search is linear. SetAttribute replaces a value rather than adding a second entry,
        ''' so each name occurs at most once.
        ''' </summary>
        Private Function IndexOfAttribute(name As String) As Integer
            For i As Integer = 0 To _attributes.Count - 1
                If _attributes(i).Key = name Then Return i
            Next
            Return -1
        End Function

        ''' <summary>
        ''' This returns a new dictionary each time. Code can therefore remove attributes while
        ''' looping over it, as GetElement does, and changing the dictionary does not change the
        ''' element.
        ''' </summary>
        Friend ReadOnly Property Attributes As Dictionary(Of String, String)
            Get
                Dim d As New Dictionary(Of String, String)
                For Each kv As KeyValuePair(Of String, String) In _attributes
                    d(kv.Key) = kv.Value
                Next
                Return d
            End Get
        End Property

        ''' <summary>
        ''' A Nothing value removes the attribute. An existing name keeps its place with the new
        ''' value, and a new name is appended at the end.
        ''' </summary>
        Public Sub SetAttribute(name As String, value As String)
            Dim i As Integer = IndexOfAttribute(name)
            If value Is Nothing Then
                If i >= 0 Then _attributes.RemoveAt(i)
                Return
            End If
            If i >= 0 Then
                _attributes(i) = New KeyValuePair(Of String, String)(name, value)
            Else
                _attributes.Add(New KeyValuePair(Of String, String)(name, value))
            End If
        End Sub

        Public Sub SetAttribute(name As String, value As Integer)
            ' The invariant culture keeps numbers free of culture-specific formatting such as
            ' group separators.
            SetAttribute(name, value.ToString(Globalization.CultureInfo.InvariantCulture))
        End Sub

        Public Sub SetAttribute(name As String, value As Long)
            SetAttribute(name, value.ToString(Globalization.CultureInfo.InvariantCulture))
        End Sub

        Public Sub SetAttribute(name As String, value As Boolean)
            ' Boolean.ToString writes "True" or "False" with a capital letter.
            SetAttribute(name, value.ToString())
        End Sub

        ''' <summary>Dates are written in UTC, ISO 8601.</summary>
        Public Sub SetAttribute(name As String, value As Date)
            SetAttribute(name, util.Time.ISO_8601Date(value))
        End Sub

        Public Sub SetAttribute(name As String, value As Jid)
            SetAttribute(name, If(value Is Nothing, Nothing, value.ToString()))
        End Sub

        Public Function GetAttribute(name As String) As String
            Dim i As Integer = IndexOfAttribute(name)
            ' A missing attribute gives Nothing, while an attribute that is present but empty
            ' gives an empty string.
            Return If(i >= 0, _attributes(i).Value, Nothing)
        End Function

        Public Function GetAttributeInt(name As String) As Integer
            Dim v As Integer
            ' If parsing fails, v keeps its default of zero. A missing attribute, "abc" and an
            ' out-of-range number all give 0, while "12" gives 12.
            Integer.TryParse(GetAttribute(name), v)
            Return v
        End Function

        Public Function GetAttributeJid(name As String) As Jid
            Dim v As String = GetAttribute(name)
            Return If(v Is Nothing, Nothing, New Jid(v))
        End Function

        Public Function HasAttribute(name As String) As Boolean
            Return IndexOfAttribute(name) >= 0
        End Function

        Public Sub RemoveAttribute(name As String)
            Dim i As Integer = IndexOfAttribute(name)
            If i >= 0 Then _attributes.RemoveAt(i)
        End Sub
#End Region

#Region "Children"
        Public ReadOnly Property FirstChild As Element
            Get
                For Each n As Node In ChildNodes
                    ' Text nodes are skipped, so this is the first element child even when text
                    ' comes before it.
                    If n.NodeType = NodeType.Element Then Return DirectCast(n, Element)
                Next
                Return Nothing
            End Get
        End Property

        Public Function SelectSingleElement(tagName As String) As Element
            For Each n As Node In ChildNodes
                Dim e As Element = TryCast(n, Element)
                ' Only the tag name is compared; namespace is ignored. The first match in document
                ' order wins.
                If e IsNot Nothing AndAlso e.TagName = tagName Then Return e
            Next
            Return Nothing
        End Function

        Public Function SelectSingleElement(type As Type) As Element
            For Each n As Node In ChildNodes
                ' IsInstanceOfType also matches subclasses, so asking for a base type returns the
                ' first child of any derived type.
                If type.IsInstanceOfType(n) Then Return DirectCast(n, Element)
            Next
            Return Nothing
        End Function

        Public Function SelectSingleElement(Of T As Element)() As T
            Return DirectCast(SelectSingleElement(GetType(T)), T)
        End Function

        Public Function SelectElements(Of T As Element)() As List(Of T)
            Dim l As New List(Of T)
            For Each n As Node In ChildNodes
                ' Only direct children are searched, not deeper descendants. Each call returns a
                ' new list.
                If TypeOf n Is T Then l.Add(DirectCast(n, T))
            Next
            Return l
        End Function

        Public Function HasTag(type As Type) As Boolean
            Return SelectSingleElement(type) IsNot Nothing
        End Function

        ''' <summary>Text of the first child with this tag, Nothing when there is none.</summary>
        Public Function GetTag(tagName As String) As String
            Dim e As Element = SelectSingleElement(tagName)
            ' A matching child that has no text gives an empty string rather than Nothing.
            Return If(e Is Nothing, Nothing, e.Value)
        End Function

        ''' <summary>Sets the text of the child with this tag, adding the child when missing.</summary>
        Public Function SetTag(tagName As String, tagText As String) As Element
            Dim e As Element = SelectSingleElement(tagName)
            If e Is Nothing Then
                ' The new child gets no namespace of its own, so it takes the namespace of this
                ' element. Setting the text to Nothing still leaves the child in place, but empty.
                e = New Element(tagName)
                AddChild(e)
            End If
            e.Value = tagText
            Return e
        End Function

        Public Sub RemoveTag(tagName As String)
            Dim e As Element = SelectSingleElement(tagName)
            ' Only the first child with this tag is removed; any later ones stay.
            If e IsNot Nothing Then e.Remove()
        End Sub

        Public Sub RemoveTag(type As Type)
            Dim e As Element = SelectSingleElement(type)
            If e IsNot Nothing Then e.Remove()
        End Sub

        ''' <summary>Replaces the first child of type T (if any) with the given element.</summary>
        Protected Sub ReplaceChild(Of T As Element)(e As T)
            RemoveTag(GetType(T))
            ' The new element is appended at the end, not put at the position of the child it
            ' replaces.
            If e IsNot Nothing Then AddChild(e)
        End Sub
#End Region

#Region "Xml"
        Public Overrides Function ToString() As String
            Dim sb As New StringBuilder
            ' Nothing is passed as the parent namespace, so the root always writes its own xmlns
            ' when it has one.
            WriteXml(sb, Nothing)
            Return sb.ToString()
        End Function

        Private Sub WriteXml(sb As StringBuilder, parentNs As String)
            sb.Append("<"c).Append(_tagName)
            ' The xmlns is written only when it differs from the namespace in scope. For example,
            ' a query in jabber:iq:roster writes its xmlns, but an item under it that also holds
            ' jabber:iq:roster does not.
            If Not String.IsNullOrEmpty(_namespace) AndAlso _namespace <> parentNs Then
                sb.Append(" xmlns=""").Append(SecurityElement.Escape(_namespace)).Append(""""c)
            End If
            For Each kv As KeyValuePair(Of String, String) In _attributes
                ' Attribute values are escaped, but attribute and tag names are written exactly as
                ' stored.
                sb.Append(" "c).Append(kv.Key).Append("=""").Append(SecurityElement.Escape(kv.Value)).Append(""""c)
            Next
            ' An element with no children at all is written in the self-closing form, for example
            ' <query xmlns="..."/>.
            If ChildNodes.Count = 0 Then
                sb.Append("/>")
                Return
            End If
            sb.Append(">"c)
            ' Children are given this element's own namespace when it has one, otherwise the
            ' namespace inherited from above, so the omit rule applies at every depth.
            Dim ns As String = If(String.IsNullOrEmpty(_namespace), parentNs, _namespace)
            For Each n As Node In ChildNodes
                If n.NodeType = NodeType.Element Then
                    DirectCast(n, Element).WriteXml(sb, ns)
                Else
                    sb.Append(n.ToString())
                End If
            Next
            sb.Append("</").Append(_tagName).Append(">"c)
        End Sub
#End Region
    End Class

    ''' <summary>Builds typed elements (Message, IQ, Field ...) from XML by tag name and namespace.</summary>
    Public NotInheritable Class ElementFactory
        ''' <summary>
        ''' The key is the namespace, a "|" and the tag name. A second Add with the same key
        ''' replaces the first type.
        ''' </summary>
        Private Shared ReadOnly _types As New Dictionary(Of String, Type)
        Private Shared ReadOnly _lock As New Object

        ''' <summary>
        ''' The same tag maps to different types depending on its namespace. For example, "query"
        ''' becomes Roster, Version, Admin or ByteStream, and "x" becomes Data, Event or
        ''' VcardUpdate.
        ''' </summary>
        Shared Sub New()
            Add("message", XmlNs.CLIENT, GetType(client.Message))
            Add("iq", XmlNs.CLIENT, GetType(client.IQ))
            Add("presence", XmlNs.CLIENT, GetType(client.Presence))
            Add("error", XmlNs.CLIENT, GetType(client.Error))
            Add("x", XmlNs.X_DATA, GetType(x.Data))
            Add("field", XmlNs.X_DATA, GetType(x.Field))
            Add("value", XmlNs.X_DATA, GetType(x.Value))
            Add("x", XmlNs.X_EVENT, GetType(x.Event))
            Add("delay", XmlNs.DELAY, GetType(x.Delay))
            Add("x", XmlNs.VCARD_UPDATE, GetType(x.VcardUpdate))
            Add("vCard", XmlNs.VCARD, GetType(iq.Vcard))
            Add("PHOTO", XmlNs.VCARD, GetType(iq.Photo))
            Add("query", XmlNs.IQ_ROSTER, GetType(iq.Roster))
            Add("item", XmlNs.IQ_ROSTER, GetType(iq.RosterItem))
            Add("group", XmlNs.IQ_ROSTER, GetType(Group))
            Add("query", XmlNs.IQ_VERSION, GetType(iq.Version))
            Add("query", XmlNs.MUC_ADMIN, GetType(iq.Admin))
            Add("item", XmlNs.MUC_ADMIN, GetType(iq.AdminItem))
            Add("item", XmlNs.MUC_USER, GetType(iq.AdminItem))
            Add("actor", XmlNs.MUC_ADMIN, GetType(iq.RoomActor))
            Add("actor", XmlNs.MUC_USER, GetType(iq.RoomActor))
            Add("invite", XmlNs.MUC_USER, GetType(iq.Invite))
            Add("si", XmlNs.SI, GetType(advanced.SI))
            Add("file", XmlNs.SI_FILE_TRANSFER, GetType(advanced.File))
            Add("pubsub", XmlNs.PUBSUB, GetType(advanced.Pubsub))
            Add("replace", XmlNs.MESSAGE_CORRECT, GetType(advanced.MessageReplace))
            Add("query", XmlNs.BYTESTREAMS, GetType(advanced.ByteStream))
        End Sub

        Private Shared Sub Add(tagName As String, ns As String, type As Type)
            SyncLock _lock
                _types(ns & "|" & tagName) = type
            End SyncLock
        End Sub

        ''' <summary>
        ''' Each read takes the lock, so lookups do not overlap with Add.
        ''' </summary>
        Private Shared Function GetElement(tagName As String, ns As String) As Element
            Dim t As Type = Nothing
            SyncLock _lock
                ' Stanzas written without a namespace are taken as jabber:client.
                If Not _types.TryGetValue(ns & "|" & tagName, t) AndAlso String.IsNullOrEmpty(ns) Then _types.TryGetValue(XmlNs.CLIENT & "|" & tagName, t)
            End SyncLock
            Dim e As Element
            ' Tags that are not registered become plain Elements, so unknown extensions keep their
            ' attributes and children when they are parsed.
            If t Is Nothing Then
                e = New Element()
            Else
                e = DirectCast(Activator.CreateInstance(t), Element)
                ' Typed constructors may add children or attributes of their own. These are
                ' stripped so the element holds only what the XML has. The namespace set by a
                ' constructor is overwritten later by ReadElement.
                e.RemoveAllChildNodes()
                ' Attributes returns a copy, so removing attributes inside this loop is allowed.
                For Each kv As KeyValuePair(Of String, String) In e.Attributes
                    e.RemoveAttribute(kv.Key)
                Next
            End If
            ' The tag name is taken from the XML, replacing the one the constructor set. This
            ' matters for types that are registered under more than one tag.
            e.TagName = tagName
            Return e
        End Function

        ''' <summary>Reads the element the reader stands on (with its children) into typed elements.</summary>
        Public Shared Function ReadElement(reader As XmlReader, Optional parentNs As String = Nothing) As Element
            ' MoveToContent skips a declaration, comments and whitespace to reach the next content
            ' node.
            If reader.NodeType <> XmlNodeType.Element Then reader.MoveToContent()
            Dim ns As String = reader.NamespaceURI
            Dim e As Element = GetElement(reader.LocalName, ns)
            ' The namespace is stored only when it differs from the parent's. For example, an item
            ' inside a roster query gets Nothing, takes the namespace back through
            ' EffectiveNamespace, and is written without xmlns.
            e.Namespace = If(ns = parentNs, Nothing, ns)
            If reader.HasAttributes Then
                While reader.MoveToNextAttribute()
                    ' Namespace declarations are skipped because the namespace is held separately.
                    ' Other attributes, prefixed ones included, are stored under their qualified
                    ' name.
                    If reader.Name = "xmlns" OrElse reader.Prefix = "xmlns" Then Continue While
                    e.SetAttribute(reader.Name, reader.Value)
                End While
                ' The reader is moved back from the attributes to the element itself so that
                ' IsEmptyElement reports on the element.
                reader.MoveToElement()
            End If
            If reader.IsEmptyElement Then
                ' The reader moves past the empty element, leaving it on the next node for the
                ' caller's loop.
                reader.Read()
                Return e
            End If
            reader.Read()
            While Not reader.EOF
                Select Case reader.NodeType
                    Case XmlNodeType.Element
                        ' The recursive call leaves the reader just past the child's end tag, so
                        ' the loop continues without its own Read. An extra Read there would skip
                        ' a node.
                        e.AddChild(ReadElement(reader, ns))
                        Continue While
                    Case XmlNodeType.Text, XmlNodeType.CDATA, XmlNodeType.SignificantWhitespace, XmlNodeType.Whitespace
                        e.AddChild(New TextNode(reader.Value))
                    Case XmlNodeType.EndElement
                        ' The reader moves past this element's own end tag before leaving, so the
                        ' caller sees the next node. Comments and processing instructions match no
                        ' case here and are passed over.
                        reader.Read()
                        Exit While
                End Select
                reader.Read()
            End While
            ' Layout whitespace between child elements is not content.
            If e.FirstChild IsNot Nothing Then
                ' Whitespace-only text is dropped only when there is an element child. So "<a>
                ' <b/> </a>" loses both spaces, while "<a>  </a>" keeps its text. ToList is needed
                ' because Remove changes the list being read.
                For Each n As Node In e.ChildNodes.ToList()
                    If n.NodeType = NodeType.Text AndAlso String.IsNullOrWhiteSpace(n.Value) Then n.Remove()
                Next
            End If
            Return e
        End Function
    End Class

    ''' <summary>
    ''' These constants are the namespace URIs that ElementFactory and the typed elements use to
    ''' tell the protocol extensions apart.
    ''' </summary>
    Friend NotInheritable Class XmlNs
        Public Const CLIENT As String = "jabber:client"
        Public Const X_DATA As String = "jabber:x:data"
        Public Const X_EVENT As String = "jabber:x:event"
        Public Const DELAY As String = "urn:xmpp:delay"
        Public Const VCARD As String = "vcard-temp"
        Public Const VCARD_UPDATE As String = "vcard-temp:x:update"
        Public Const IQ_ROSTER As String = "jabber:iq:roster"
        Public Const IQ_VERSION As String = "jabber:iq:version"
        Public Const MUC As String = "http://jabber.org/protocol/muc"
        Public Const MUC_USER As String = "http://jabber.org/protocol/muc#user"
        Public Const MUC_ADMIN As String = "http://jabber.org/protocol/muc#admin"
        Public Const MUC_OWNER As String = "http://jabber.org/protocol/muc#owner"
        Public Const SI As String = "http://jabber.org/protocol/si"
        Public Const SI_FILE_TRANSFER As String = "http://jabber.org/protocol/si/profile/file-transfer"
        Public Const BYTESTREAMS As String = "http://jabber.org/protocol/bytestreams"
        Public Const PUBSUB As String = "http://jabber.org/protocol/pubsub"
        Public Const MESSAGE_CORRECT As String = "urn:xmpp:message-correct:0"
    End Class

End Namespace
