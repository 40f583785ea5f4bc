' General helpers of the framework: the log file, conversions, files and folders, ids, text direction and encryption.
Imports System.Globalization
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Text

Namespace Global.OM.Common

    Public Module Func

        Private ReadOnly _logLock As New Object
        Private Const LOG_MAX_SIZE As Long = 5 * 1024 * 1024

        ' Raised when the wall plugin reports a count for one object (post) of the desk.
        Public Event SetDeskWallNotificationCount(ByVal args As DeskNotificationCountArgs)

        Public Sub RaiseEvent_SetDeskWallNotificationCount(ByVal args As DeskNotificationCountArgs)
            RaiseEvent SetDeskWallNotificationCount(args)
        End Sub

#Region "Log"

        ''' <summary>The log file: local application data\product folder\product name.log. A full log is moved to ...Recent.log.</summary>
        Private ReadOnly Property LogFilePath As String
            Get
                Dim folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), Modcommon.PRODUCT_FOLDER_NAME)
                Return Path.Combine(folder, Application.ProductName & ".log")
            End Get
        End Property

        Public Sub LogData(ByVal message As String)
            Try
                Dim file As String = LogFilePath
                SyncLock _logLock
                    Directory.CreateDirectory(Path.GetDirectoryName(file))
                    Dim fi As New FileInfo(file)
                    If fi.Exists AndAlso fi.Length > LOG_MAX_SIZE Then
                        Dim recent As String = Path.Combine(fi.DirectoryName, Application.ProductName & "Recent.log")
                        If IO.File.Exists(recent) Then IO.File.Delete(recent)
                        IO.File.Move(file, recent)
                    End If
                    IO.File.AppendAllText(file, String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} {1}{2}", Now, message, Environment.NewLine))
                End SyncLock
            Catch
                ' Logging must never break the caller.
            End Try
        End Sub

        <Extension>
        Public Sub LogData(ByVal ex As Exception)
            If ex Is Nothing Then Return
            LogData(ex.ToString)
        End Sub

        Public Sub LogData(ByVal source As String, ByVal ex As Exception)
            LogData(String.Format("{0}: {1}", source, If(ex Is Nothing, String.Empty, ex.ToString)))
        End Sub

#End Region

#Region "Conversion"

        ''' <summary>"1", "true", "yes" or "on" (any case) are True.</summary>
        Public Function CBoolean(ByVal value As Object) As Boolean
            If value Is Nothing OrElse IsDBNull(value) Then Return False
            If TypeOf value Is Boolean Then Return CBool(value)
            Select Case value.ToString.Trim.ToLower
                Case "1", "true", "yes", "on", "-1"
                    Return True
            End Select
            Return False
        End Function

        Public Function CBit(ByVal value As Boolean) As String
            Return If(value, "1", "0")
        End Function

        ''' <summary>Date from a Date or a stored date text (see Modcommon.ToDateTime).</summary>
        Public Function CToDateTime(ByVal value As Object) As DateTime
            Return Modcommon.ToDateTime(value)
        End Function

        Public Function ToStandardDateString(ByVal dt As DateTime) As String
            Return dt.ToString("s", CultureInfo.InvariantCulture)
        End Function

        Public Function StringToBytes(ByVal value As String) As Byte()
            Return Encoding.UTF8.GetBytes(If(value, String.Empty))
        End Function

        ''' <summary>Hexadecimal form of the UTF-8 bytes of a text.</summary>
        Public Function HexCode(ByVal value As String) As String
            Return String.Concat(StringToBytes(value).Select(Function(b) b.ToString("X2")))
        End Function

        ''' <summary>Readable size: 512 B, 1.5 KB, 2.25 MB, ...</summary>
        Public Function HRSize(ByVal bytes As Long) As String
            Dim units As String() = {"B", "KB", "MB", "GB", "TB"}
            Dim size As Double = bytes
            Dim i As Integer = 0
            While size >= 1024 AndAlso i < units.Length - 1
                size /= 1024
                i += 1
            End While
            Return String.Format(CultureInfo.InvariantCulture, "{0:0.##} {1}", size, units(i))
        End Function

        ''' <summary>Characters that break a quoted HTML attribute are written as character references.</summary>
        Public Function ConvertCharacterToHTML(ByVal value As String) As String
            If String.IsNullOrEmpty(value) Then Return value
            Return value.Replace("'", "&#39;").Replace("’", "&#8217;").Replace("%E2%80%99", "&#8217;")
        End Function

        ''' <summary>A group label "Name (n)" gives the group name "Name".</summary>
        Public Function ConvertToGroupName(ByVal label As String) As String
            If String.IsNullOrEmpty(label) Then Return label
            Dim pos As Integer = label.LastIndexOf(" (")
            Return If(pos > 0, label.Substring(0, pos), label).Trim
        End Function

        Public Function GetUniqueAlphaNumericID() As String
            Return Guid.NewGuid.ToString("N")
        End Function

#End Region

#Region "Files"

        Public Sub CreateDir(ByVal folder As String)
            If Not String.IsNullOrEmpty(folder) AndAlso Not Directory.Exists(folder) Then Directory.CreateDirectory(folder)
        End Sub

        Public Sub DeleteDir(ByVal folder As String)
            Try
                If Not String.IsNullOrEmpty(folder) AndAlso Directory.Exists(folder) Then Directory.Delete(folder, True)
            Catch ex As Exception
                LogData(ex)
            End Try
        End Sub

        Public Sub DeleteFile(ByVal file As String)
            Try
                If Not String.IsNullOrEmpty(file) AndAlso IO.File.Exists(file) Then IO.File.Delete(file)
            Catch ex As Exception
                LogData(ex)
            End Try
        End Sub

        ''' <summary>True when a file can be created in the folder; otherwise False, or the error when throwIfFails.</summary>
        Public Function IsDirectoryWritable(ByVal folder As String, ByVal throwIfFails As Boolean) As Boolean
            Try
                Dim probe As String = Path.Combine(folder, Path.GetRandomFileName())
                Using fs As FileStream = IO.File.Create(probe, 1, FileOptions.DeleteOnClose)
                End Using
                Return True
            Catch
                If throwIfFails Then Throw
                Return False
            End Try
        End Function

        ''' <summary>The file name of the path, or "name (n).ext" with the first n that is not taken in its folder.</summary>
        Public Function CheckFilename(ByVal filePath As String) As String
            Dim folder As String = Path.GetDirectoryName(filePath)
            Dim name As String = Path.GetFileNameWithoutExtension(filePath)
            Dim ext As String = Path.GetExtension(filePath)
            Dim result As String = Path.GetFileName(filePath)
            Dim n As Integer = 1
            While IO.File.Exists(Path.Combine(folder, result))
                result = String.Format("{0} ({1}){2}", name, n, ext)
                n += 1
            End While
            Return result
        End Function

#End Region

#Region "Text direction"

        Private Function IsRTLChar(ByVal c As Char) As Boolean
            Dim code As Integer = AscW(c)
            Return (code >= &H590 AndAlso code <= &H8FF) OrElse (code >= &HFB1D AndAlso code <= &HFDFF) OrElse (code >= &HFE70 AndAlso code <= &HFEFF)
        End Function

        ''' <summary>True when the current input language is written right to left.</summary>
        Public Function IsRTL() As Boolean
            Return InputLanguage.CurrentInputLanguage.Culture.TextInfo.IsRightToLeft
        End Function

        ''' <summary>True when the first letter of the text is a right-to-left letter.</summary>
        Public Function IsRTL(ByVal content As String) As Boolean
            For Each c As Char In content
                If IsRTLChar(c) Then Return True
                If Char.IsLetter(c) Then Return False
            Next
            Return False
        End Function

        ''' <summary>True when the text has right-to-left letters and no other letters.</summary>
        Public Function IsFullRTL(ByVal content As String) As Boolean
            Dim letters = content.Where(Function(c) Char.IsLetter(c)).ToList()
            Return letters.Count > 0 AndAlso letters.All(Function(c) IsRTLChar(c))
        End Function

#End Region

#Region "Encryption"

        Private Function CreateAes(ByVal key As String) As Aes
            Dim aes As Aes = Aes.Create()
            Using sha As SHA256 = SHA256.Create(), md5 As MD5 = MD5.Create()
                aes.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(key))
                aes.IV = md5.ComputeHash(Encoding.UTF8.GetBytes(key))
            End Using
            Return aes
        End Function

        ''' <summary>AES encryption with a key derived from the pass phrase; Base64 text.</summary>
        Public Function Encrypt(ByVal text As String, ByVal key As String) As String
            Using aes As Aes = CreateAes(key), enc As ICryptoTransform = aes.CreateEncryptor()
                Dim data As Byte() = Encoding.UTF8.GetBytes(If(text, String.Empty))
                Return Convert.ToBase64String(enc.TransformFinalBlock(data, 0, data.Length))
            End Using
        End Function

        Public Function Decrypt(ByVal text As String, ByVal key As String) As String
            If String.IsNullOrEmpty(text) Then Return String.Empty
            Using aes As Aes = CreateAes(key), dec As ICryptoTransform = aes.CreateDecryptor()
                Dim data As Byte() = Convert.FromBase64String(text)
                Return Encoding.UTF8.GetString(dec.TransformFinalBlock(data, 0, data.Length))
            End Using
        End Function

        ''' <summary>Protects a saved password for the signed-in user of this machine (Windows data protection); Base64 text.</summary>
        Public Function ProtectForUser(ByVal text As String) As String
            Return Convert.ToBase64String(ProtectedData.Protect(Encoding.UTF8.GetBytes(If(text, String.Empty)), Nothing, DataProtectionScope.CurrentUser))
        End Function

        ''' <summary>Reads a value that ProtectForUser made; one saved before, under the old key, is still read.</summary>
        Public Function UnprotectForUser(ByVal text As String, ByVal oldKey As String) As String
            If String.IsNullOrEmpty(text) Then Return String.Empty
            Try
                Return Encoding.UTF8.GetString(ProtectedData.Unprotect(Convert.FromBase64String(text), Nothing, DataProtectionScope.CurrentUser))
            Catch ex As CryptographicException
                Return Decrypt(text, oldKey)
            End Try
        End Function

#End Region

    End Module

    Public Class DeskNotificationCount
        Public Property PostID As String
        Public Property Data As Object
        Public Property Message As String
        Public Property Count As Integer
        Public Property ActionCode As String
        Public Property NotificationType As String
        Public Property IsRead As Boolean

        Public Sub New(postID As String, data As Object, message As String, count As Integer, actionCode As String, notificationType As String, isRead As Boolean)
            Me.PostID = postID : Me.Data = data : Me.Message = message : Me.Count = count
            Me.ActionCode = actionCode : Me.NotificationType = notificationType : Me.IsRead = isRead
        End Sub
    End Class

    Public Class DeskNotificationCountArgs
        Inherits EventArgs
        Public ReadOnly Property Notification As DeskNotificationCount

        Public Sub New(notification As DeskNotificationCount)
            Me.Notification = notification
        End Sub
    End Class

End Namespace
