' Address of a user, room or server: user@server/resource.
Namespace Global.OM.Packet

    Public Class Jid
        ''' <summary>
        ''' Absent parts are held as Nothing. The constructors turn empty input into Nothing, but
        ''' the property setters store whatever they are given.
        ''' </summary>
        Private _user As String
        Private _server As String
        Private _resource As String

        ''' <summary>
        ''' When the string is Nothing or empty, Parse returns at once and all three parts stay
        ''' Nothing.
        ''' </summary>
        Public Sub New(jid As String)
            Parse(jid)
        End Sub

        Public Sub New(user As String, server As String, resource As String)
            _user = If(String.IsNullOrEmpty(user), Nothing, user)
            _server = If(String.IsNullOrEmpty(server), Nothing, server)
            _resource = If(String.IsNullOrEmpty(resource), Nothing, resource)
        End Sub

        Private Sub Parse(jid As String)
            If String.IsNullOrEmpty(jid) Then Return
            Dim rest As String = jid
            Dim slash As Integer = rest.IndexOf("/"c)
            If slash >= 0 Then
                _resource = rest.Substring(slash + 1)
                If _resource.Length = 0 Then _resource = Nothing
                rest = rest.Substring(0, slash)
            End If
            Dim at As Integer = rest.IndexOf("@"c)
            If at >= 0 Then
                _user = rest.Substring(0, at)
                If _user.Length = 0 Then _user = Nothing
                rest = rest.Substring(at + 1)
            End If
            _server = If(rest.Length = 0, Nothing, rest)
        End Sub

        Public Property User As String
            Get
                Return _user
            End Get
            Set(value As String)
                _user = value
            End Set
        End Property

        Public Property Server As String
            Get
                Return _server
            End Get
            Set(value As String)
                _server = value
            End Set
        End Property

        Public Property Resource As String
            Get
                Return _resource
            End Get
            Set(value As String)
                _resource = value
            End Set
        End Property

        Public ReadOnly Property HasResource As Boolean
            Get
                Return Not String.IsNullOrEmpty(_resource)
            End Get
        End Property

        ''' <summary>user@server without the resource.</summary>
        Public ReadOnly Property Bare As String
            Get
                ' With no user, Bare is the server alone, or an empty string when the server is
                ' also missing. With a user but no server, it gives "user@".
                If String.IsNullOrEmpty(_user) Then Return If(_server, String.Empty)
                Return _user & "@" & _server
            End Get
        End Property

        Public ReadOnly Property BareJid As Jid
            Get
                Return New Jid(_user, _server, Nothing)
            End Get
        End Property

        Public Overrides Function ToString() As String
            If HasResource Then Return Bare & "/" & _resource
            Return Bare
        End Function

        ''' <summary>
        ''' Comparison uses the full ToString form, including the resource, with ordinal case
        ''' ignored. A string argument is compared the same way, so a Jid for a@b/r equals "A@B/R"
        ''' but not "a@b".
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            If obj Is Nothing Then Return False
            If TypeOf obj Is Jid OrElse TypeOf obj Is String Then Return String.Equals(ToString(), obj.ToString(), StringComparison.OrdinalIgnoreCase)
            Return False
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' The text is lower-cased before hashing so that Jids equal under the case-ignoring
            ' Equals usually hash alike.
            Return ToString().ToLowerInvariant().GetHashCode()
        End Function

        Public Shared Widening Operator CType(jid As String) As Jid
            ' Nothing converts to Nothing, not to an empty Jid, so passing Nothing to a Jid
            ' attribute setter still removes the attribute.
            Return If(jid Is Nothing, Nothing, New Jid(jid))
        End Operator

        Public Shared Narrowing Operator CType(jid As Jid) As String
            Return If(jid Is Nothing, Nothing, jid.ToString())
        End Operator
    End Class

    ''' <summary>Packet ids: a prefix and a running number, unique for this run.</summary>
    Public NotInheritable Class Id
        ''' <summary>
        ''' Interlocked.Increment gives each caller its own value even when calls run at the same
        ''' time. The first id of a run ends in "_1".
        ''' </summary>
        Private Shared _counter As Long
        ''' <summary>
        ''' The prefix is the first six hex digits of a GUID made once per process, so ids from
        ''' different runs are unlikely to collide.
        ''' </summary>
        Private Shared ReadOnly _prefix As String = "om_" & Guid.NewGuid().ToString("N").Substring(0, 6) & "_"

        Public Shared Function GetNextId() As String
            Return _prefix & Threading.Interlocked.Increment(_counter).ToString()
        End Function
    End Class

End Namespace
