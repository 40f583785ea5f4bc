' x extensions: message events and receipts, data forms, delay stamps, vCard photo update.
Imports System.Globalization

Namespace Global.OM.Packet.protocol.x

    ''' <summary>Message event: flags (offline, delivered, displayed, acknowledge ...) for the message with Id.</summary>
    Public Class [Event]
        Inherits Element

        ''' <summary>
        ''' Data and VcardUpdate also use the tag "x", so the three are told apart only by their
        ''' namespace.
        ''' </summary>
        Public Sub New()
            MyBase.New("x")
            [Namespace] = XmlNs.X_EVENT
        End Sub

        ''' <summary>
        ''' Backs all six public flags: a flag counts as on while a child of that name exists,
        ''' whatever that child contains.
        ''' </summary>
        Private Property Flag(name As String) As Boolean
            Get
                Return SelectSingleElement(name) IsNot Nothing
            End Get
            Set(value As Boolean)
                If value Then
                    ' The child is added only when absent, so setting a flag to True twice still
                    ' leaves one child.
                    If SelectSingleElement(name) Is Nothing Then AddChild(New Element(name))
                Else
                    ' Setting a flag to False removes its child, so a flag that is off leaves no
                    ' trace in the packet.
                    RemoveTag(name)
                End If
            End Set
        End Property

        Public Property Id As String
            Get
                ' The message id is kept as the text of an id child, not as an attribute as in
                ' XElement.Id.
                Return GetTag("id")
            End Get
            Set(value As String)
                ' Nothing removes the id child; any other text is written.
                If value Is Nothing Then RemoveTag("id") Else SetTag("id", value)
            End Set
        End Property

        ''' <summary>
        ''' e.g. setting Offline to True adds an empty offline child, and setting it to False
        ''' removes that child again.
        ''' </summary>
        Public Property Offline As Boolean
            Get
                Return Flag("offline")
            End Get
            Set(value As Boolean)
                Flag("offline") = value
            End Set
        End Property

        Public Property Delivered As Boolean
            Get
                Return Flag("delivered")
            End Get
            Set(value As Boolean)
                Flag("delivered") = value
            End Set
        End Property

        ''' <summary>
        ''' serverdelivered is a separate child from delivered, so both can be set at the same time.
        ''' </summary>
        Public Property ServerDelivered As Boolean
            Get
                Return Flag("serverdelivered")
            End Get
            Set(value As Boolean)
                Flag("serverdelivered") = value
            End Set
        End Property

        Public Property Displayed As Boolean
            Get
                Return Flag("displayed")
            End Get
            Set(value As Boolean)
                Flag("displayed") = value
            End Set
        End Property

        ''' <summary>The sender asks the receiver to acknowledge the message.</summary>
        Public Property Acknowledge As Boolean
            Get
                Return Flag("acknowledge")
            End Get
            Set(value As Boolean)
                Flag("acknowledge") = value
            End Set
        End Property

        ''' <summary>The receiver has acknowledged the message.</summary>
        Public Property Acknowledged As Boolean
            Get
                Return Flag("acknowledged")
            End Get
            Set(value As Boolean)
                Flag("acknowledged") = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' form is 0 and is also the value Data.Type falls back to.
    ''' </summary>
    Public Enum XDataFormType
        form
        submit
        cancel
        result
    End Enum

    Public Class Data
        Inherits Element

        Public Sub New()
            MyBase.New("x")
            [Namespace] = XmlNs.X_DATA
        End Sub

        Public Property Type As XDataFormType
            Get
                Dim r As XDataFormType
                ' Enum.TryParse returns False when given Nothing, so a form with no type attribute
                ' reads as form, and so does text that names no member.
                If [Enum].TryParse(GetAttribute("type"), True, r) Then Return r
                Return XDataFormType.form
            End Get
            Set(value As XDataFormType)
                ' The type is always written, form included.
                SetAttribute("type", value.ToString())
            End Set
        End Property

        Public Sub AddField(field As Field)
            ' Each call appends one more field as a child, in call order.
            AddChild(field)
        End Sub
    End Class

    Public Class Field
        Inherits Element

        Public Sub New()
            MyBase.New("field")
        End Sub

        Public Property Var As String
            Get
                Return GetAttribute("var")
            End Get
            Set(value As String)
                SetAttribute("var", value)
            End Set
        End Property

        ''' <summary>Text of the first value child.</summary>
        Public ReadOnly Property FieldValue As String
            Get
                ' Only the first value child is read, so values added by further AddValue calls
                ' are not returned here.
                Dim v As Value = SelectSingleElement(Of Value)()
                Return If(v Is Nothing, Nothing, v.Value)
            End Get
        End Property

        Public Sub AddValue(val As String)
            ' Each call adds another value child and never replaces an earlier one.
            AddChild(New Value(val))
        End Sub
    End Class

    Public Class Value
        Inherits Element

        Public Sub New()
            MyBase.New("value")
        End Sub

        Public Sub New(val As String)
            ' Chains to the parameterless constructor for the tag name, then stores val in the
            ' inherited Value.
            Me.New()
            Me.Value = val
        End Sub
    End Class

    ''' <summary>Delayed delivery: when (UTC stamp) and by whom the packet was first sent.</summary>
    Public Class Delay
        Inherits Element

        Public Sub New()
            MyBase.New("delay")
            ' The delay tag sits in the DELAY namespace.
            [Namespace] = XmlNs.DELAY
        End Sub

        Public Property From As Jid
            Get
                Return GetAttributeJid("from")
            End Get
            Set(value As Jid)
                SetAttribute("from", value)
            End Set
        End Property

        ''' <summary>Local time; written in UTC as yyyy-MM-ddTHH:mm:ssZ.</summary>
        Public Property Stamp As Date
            Get
                Dim d As Date
                ' Text with no zone is taken as UTC, and with AssumeUniversal the parsed date
                ' comes back converted to local time. A missing or unreadable stamp gives
                ' Date.MinValue.
                If Date.TryParse(GetAttribute("stamp"), CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal, d) Then Return d
                Return Date.MinValue
            End Get
            Set(value As Date)
                SetAttribute("stamp", value)
            End Set
        End Property
    End Class

    ''' <summary>Presence child carrying the key (hash) of the user's current photo.</summary>
    Public Class VcardUpdate
        Inherits Element

        Public Sub New()
            MyBase.New("x")
            ' The photo child sits inside an x tag in the VCARD_UPDATE namespace.
            [Namespace] = XmlNs.VCARD_UPDATE
        End Sub

        Public Property Photo As String
            Get
                Return GetTag("photo")
            End Get
            Set(value As String)
                ' Nothing removes the photo child; any other text, even an empty string, is
                ' written.
                If value Is Nothing Then RemoveTag("photo") Else SetTag("photo", value)
            End Set
        End Property
    End Class

End Namespace
