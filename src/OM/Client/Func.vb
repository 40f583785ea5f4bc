' OM.Client.Func: small helpers of the client library (byte conversion, its own error log file).
Imports System.IO
Imports System.Text

Namespace Global.OM.Client.Func

    Public Module ClientFunc
        Private ReadOnly _logLock As New Object

        Public Function StringToBytes(s As String) As Byte()
            Return Encoding.UTF8.GetBytes(If(s, String.Empty))
        End Function

        ''' <summary>Appends the error with its time to the client library's log file in the temp folder.</summary>
        Public Sub AppendFile(ex As Exception)
            Try
                SyncLock _logLock
                    IO.File.AppendAllText(Path.Combine(Path.GetTempPath(), "OMClient.log"), String.Format("{0:yyyy-MM-dd HH:mm:ss} {1}{2}", Now, ex, Environment.NewLine))
                End SyncLock
            Catch
                ' Logging must never throw into the caller.
            End Try
        End Sub
    End Module

End Namespace

Namespace Global.OM.Client.Constants

    Public Module ClientConstants
        ' The whole connection to the server runs over SSL.
        Public IS_FULL_SSL As Boolean = True
    End Module

End Namespace
