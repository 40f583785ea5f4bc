' Advanced extensions: file offer (SI), bytestreams, pubsub, message correction, chat states.
Namespace Global.OM.Packet.protocol.advanced

    ''' <summary>Stream initiation: a file offer carried by an IQ.</summary>
    Public Class SI
        Inherits Element

        Public Sub New()
            MyBase.New("si")
            [Namespace] = XmlNs.SI
        End Sub

        Public ReadOnly Property File As File
            Get
                Return SelectSingleElement(Of File)()
            End Get
        End Property
    End Class

    ''' <summary>The offered file: name and size.</summary>
    Public Class File
        Inherits Element

        Public Sub New()
            MyBase.New("file")
            [Namespace] = XmlNs.SI_FILE_TRANSFER
        End Sub

        Public Shadows Property Name As String
            Get
                Return GetAttribute("name")
            End Get
            Set(value As String)
                SetAttribute("name", value)
            End Set
        End Property

    End Class

    ''' <summary>Bytestream query of a file transfer session (sid).</summary>
    Public Class ByteStream
        Inherits Element

        Public Sub New()
            MyBase.New("query")
            [Namespace] = XmlNs.BYTESTREAMS
        End Sub

        Public ReadOnly Property Sid As String
            Get
                Return GetAttribute("sid")
            End Get
        End Property
    End Class

    Public Class Pubsub
        Inherits Element

        Public Sub New()
            MyBase.New("pubsub")
            [Namespace] = XmlNs.PUBSUB
        End Sub
    End Class

    ''' <summary>Marks a message as the corrected version of the message with Id.</summary>
    Public Class MessageReplace
        Inherits Element

        Public Sub New()
            MyBase.New("replace")
            [Namespace] = XmlNs.MESSAGE_CORRECT
        End Sub

        Public Property Id As String
            Get
                Return GetAttribute("id")
            End Get
            Set(value As String)
                SetAttribute("id", value)
            End Set
        End Property
    End Class

End Namespace

Namespace Global.OM.Packet.protocol.advanced.chatstates

    Public Enum Chatstate
        None
        active
        composing
        paused
        inactive
        gone
    End Enum

End Namespace
