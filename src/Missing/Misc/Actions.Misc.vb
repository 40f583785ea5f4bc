' Members of Actions that its files call: file transfer key, long file name trimming and the incoming message dispatcher.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports OM.Client
Imports OM.Packet
Imports OM.Packet.protocol.client

Partial Friend NotInheritable Class Actions

    Private Const TRIM_FILE_NAME_LENGTH As Integer = 50

    ''' <summary>Key of a file transfer made from the IQ id and both addresses (MD5, hex), for transfers whose IQ carries no "filekey".</summary>
    Friend Shared Function BuildHash(id As String, fromJid As Jid, toJid As Jid) As String
        Dim text As String = String.Format("{0}|{1}|{2}", id, Convert.ToString(fromJid), Convert.ToString(toJid)).ToLowerInvariant()
        Using md5 As MD5 = MD5.Create()
            Dim sb As New StringBuilder()
            For Each b As Byte In md5.ComputeHash(Encoding.UTF8.GetBytes(text))
                sb.Append(b.ToString("x2"))
            Next
            Return sb.ToString()
        End Using
    End Function

    ''' <summary>A base name over 50 characters is cut to 50, followed by count (may be empty) and the extension; shorter names are returned unchanged.</summary>
    Friend Shared Function GetTrimFileName(fname As String, count As String) As String
        Dim baseName As String = Path.GetFileNameWithoutExtension(fname)
        If baseName.Length <= TRIM_FILE_NAME_LENGTH Then Return fname
        Return String.Concat(Left(baseName, TRIM_FILE_NAME_LENGTH), count, Path.GetExtension(fname))
    End Function

    ''' <summary>What follows the first 50 characters of the base name of a trimmed file name (empty when there is nothing).</summary>
    Friend Shared Function GetPostAppendOfTrimFileName(fname As String) As String
        Dim baseName As String = Path.GetFileNameWithoutExtension(fname)
        If baseName.Length <= TRIM_FILE_NAME_LENGTH Then Return String.Empty
        Return baseName.Substring(TRIM_FILE_NAME_LENGTH)
    End Function

    ''' <summary>Dispatches an incoming message to its handler by type and its mt/cmd attributes.</summary>
    Public Shared Sub ProcessMessage(xClient As XMPPClient, msg As Message)
        ' The routing table of the mt/cmd codes belongs to the message protocol work.
        Throw New NotImplementedException()
    End Sub

End Class
