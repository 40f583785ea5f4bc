' One SQLite database file, reached through Mono's own provider (no reference, no native path).
Imports System.Data.Common

Namespace Global.OM.OMDB

    ''' <summary>
    ''' Holds one connection that is opened lazily. Every public command takes _lock. The lock can
    ''' be re-entered on the same thread, so Insert and RunInTransaction can call the other command
    ''' methods while they already hold it.
    ''' </summary>
    Friend Class SqliteDb
        Implements IDisposable

        Friend Const ProviderName As String = "Mono.Data.Sqlite"
        ''' <summary>
        ''' Stays Nothing until the first command runs. Dispose sets it back to Nothing, so a later
        ''' command opens the file again and calls onCreate again, this time with False.
        ''' </summary>
        Private _conn As DbConnection
        ''' <summary>
        ''' Guards _conn and each command, so statements from different threads never interleave on
        ''' the one shared connection.
        ''' </summary>
        Private ReadOnly _lock As New Object
        Private ReadOnly _path As String
        Private ReadOnly _onCreate As Action(Of Boolean)
        Private ReadOnly _onProviderMissing As Action

        ' The file is opened (and made, with its tables, by onCreate(isNewFile)) at the first command.
        ' onProviderMissing runs when the machine's configuration does not give the provider.
        Public Sub New(dbPath As String, onCreate As Action(Of Boolean), Optional onProviderMissing As Action = Nothing)
            _path = dbPath
            _onCreate = onCreate
            _onProviderMissing = onProviderMissing
        End Sub

        Private Function Connection() As DbConnection
            If _conn Is Nothing Then
                Dim dir As String = IO.Path.GetDirectoryName(IO.Path.GetFullPath(_path))
                If Not String.IsNullOrEmpty(dir) AndAlso Not IO.Directory.Exists(dir) Then IO.Directory.CreateDirectory(dir)
                ' Checked before Open, because opening the file creates it if it is missing. Only
                ' a file that did not exist yet makes isNew True.
                Dim isNew As Boolean = Not IO.File.Exists(_path)
                Dim factory As DbProviderFactory
                Try
                    factory = DbProviderFactories.GetFactory(ProviderName)
                Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is Configuration.ConfigurationException
                    If _onProviderMissing IsNot Nothing Then _onProviderMissing()
                    Throw
                End Try
                Dim c As DbConnection = factory.CreateConnection()
                c.ConnectionString = "Data Source=" & _path & ";Version=3;"
                c.Open()
                ' Assigned before onCreate, so commands that onCreate runs reuse this connection
                ' instead of entering this creation branch again.
                _conn = c
                _onCreate(isNew)
            End If
            Return _conn
        End Function

        Private Function NewCommand(sql As String, args() As Object) As DbCommand
            Dim cmd As DbCommand = Connection().CreateCommand()
            cmd.CommandText = sql
            If args IsNot Nothing Then
                For i As Integer = 0 To args.Length - 1
                    Dim p As DbParameter = cmd.CreateParameter()
                    ' Names follow the argument position. The first argument binds to @p0 and the
                    ' second to @p1, so the SQL must refer to exactly these names.
                    p.ParameterName = "@p" & i
                    ' A Nothing argument is sent as DBNull, so it is stored as SQL NULL.
                    p.Value = If(args(i), DBNull.Value)
                    cmd.Parameters.Add(p)
                Next
            End If
            Return cmd
        End Function

        ' Runs a statement with values @p0, @p1, ... and returns the rows changed.
        Public Function Execute(sql As String, ParamArray args() As Object) As Integer
            SyncLock _lock
                Using cmd As DbCommand = NewCommand(sql, args)
                    Return cmd.ExecuteNonQuery()
                End Using
            End SyncLock
        End Function

        ' Runs an INSERT and returns the new row's ID.
        Public Function Insert(sql As String, ParamArray args() As Object) As Long
            SyncLock _lock
                ' Both statements run under one hold of the lock, so no other thread's insert can
                ' change last_insert_rowid in between.
                Execute(sql, args)
                Return CLng(Scalar("SELECT last_insert_rowid()"))
            End SyncLock
        End Function

        Public Function Scalar(sql As String, ParamArray args() As Object) As Object
            SyncLock _lock
                Using cmd As DbCommand = NewCommand(sql, args)
                    Dim v As Object = cmd.ExecuteScalar()
                    ' The caller gets Nothing both for an SQL NULL and when the query returns no
                    ' rows.
                    Return If(v Is DBNull.Value, Nothing, v)
                End Using
            End SyncLock
        End Function

        ' Returns every row as column name -> value (DBNull becomes Nothing).
        Public Function Query(sql As String, ParamArray args() As Object) As List(Of Dictionary(Of String, Object))
            Dim rows As New List(Of Dictionary(Of String, Object))
            SyncLock _lock
                Using cmd As DbCommand = NewCommand(sql, args)
                    Using r As DbDataReader = cmd.ExecuteReader()
                        While r.Read()
                            ' Lookups ignore case, so row("ID") and row("id") give the same value.
                            ' If two result columns share a name, the later one overwrites the
                            ' earlier one.
                            Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                            For i As Integer = 0 To r.FieldCount - 1
                                row(r.GetName(i)) = If(r.IsDBNull(i), Nothing, r.GetValue(i))
                            Next
                            rows.Add(row)
                        End While
                    End Using
                End Using
            End SyncLock
            Return rows
        End Function

        ' Runs several statements in one transaction.
        Public Sub RunInTransaction(work As Action)
            SyncLock _lock
                ' Commit runs only if work returns normally. If work throws, the transaction is
                ' disposed without a commit, which rolls it back. Other threads wait on the lock
                ' until the transaction ends.
                Using tr As DbTransaction = Connection().BeginTransaction()
                    work()
                    tr.Commit()
                End Using
            End SyncLock
        End Sub

        Public Function TableExists(name As String) As Boolean
            ' COUNT comes back as a number, and If(...,0) covers a Nothing result. For example,
            ' one matching table gives 1 and so True.
            Return CLng(If(Scalar("SELECT COUNT(*) FROM sqlite_master WHERE type='table' AND name=@p0", name), 0)) > 0
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            SyncLock _lock
                ' Taken under the lock, so a command already running on another thread finishes
                ' before the connection is closed.
                If _conn IsNot Nothing Then _conn.Dispose()
                _conn = Nothing
            End SyncLock
        End Sub
    End Class

End Namespace
