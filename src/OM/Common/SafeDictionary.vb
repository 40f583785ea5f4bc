' Dictionary whose members lock, for use from several threads.
Namespace Global.OM.Common

    ''' <summary>
    ''' Wraps a private Dictionary so that every member takes the same lock before touching it,
    ''' letting several threads add, read, replace and remove entries. Keys and Copy build new lists
    ''' while holding the lock, so callers can loop over them while other threads change the
    ''' dictionary.
    ''' </summary>
    Public Class SafeDictionary(Of TKey, TValue)

        Private ReadOnly _items As New Dictionary(Of TKey, TValue)
        Private ReadOnly _lock As New Object

        Public Sub Add(key As TKey, value As TValue)
            SyncLock _lock
                ' A duplicate key throws here, as in Dictionary.Add; the indexer's setter replaces
                ' the value instead.
                _items.Add(key, value)
            End SyncLock
        End Sub

        Public Function Remove(key As TKey) As Boolean
            SyncLock _lock
                Return _items.Remove(key)
            End SyncLock
        End Function

        Public Function ContainsKey(key As TKey) As Boolean
            SyncLock _lock
                Return _items.ContainsKey(key)
            End SyncLock
        End Function

        Public Sub Clear()
            SyncLock _lock
                _items.Clear()
            End SyncLock
        End Sub

        Public Function Count() As Integer
            SyncLock _lock
                Return _items.Count
            End SyncLock
        End Function

        Default Public Property Item(key As TKey) As TValue
            Get
                SyncLock _lock
                    ' A missing key throws KeyNotFoundException, whereas Remove just returns
                    ' False.
                    Return _items(key)
                End SyncLock
            End Get
            Set(value As TValue)
                SyncLock _lock
                    _items(key) = value
                End SyncLock
            End Set
        End Property

        Public ReadOnly Property Keys As List(Of TKey)
            Get
                SyncLock _lock
                    ' ToList copies the keys under the lock, so later additions or removals don't
                    ' change the returned list.
                    Return _items.Keys.ToList()
                End SyncLock
            End Get
        End Property

        ''' <summary>A snapshot of the values.</summary>
        Public Function Copy() As List(Of TValue)
            SyncLock _lock
                Return _items.Values.ToList()
            End SyncLock
        End Function

    End Class

End Namespace
