' Server discovery message of the sign-in screen: its name is the datagram that asks the link server on the
' local network to answer with its address.
Partial Public Class frmLogin

    Private Enum MessageType
        IAMLINKSERVER
    End Enum

End Class
