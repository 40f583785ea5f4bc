' Packet helpers: date text as used in packets and packet-related files.
Imports System.Globalization

Namespace Global.OM.Packet.util

    Public NotInheritable Class Time
        ''' <summary>The date in UTC as ISO 8601 text: yyyy-MM-ddTHH:mm:ssZ.</summary>
        Public Shared Function ISO_8601Date(dt As Date) As String
            Return dt.ToUniversalTime().ToString("yyyy-MM-dd'T'HH:mm:ss'Z'", CultureInfo.InvariantCulture)
        End Function
    End Class

End Namespace
