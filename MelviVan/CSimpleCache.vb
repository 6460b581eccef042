' Keeps a limited number of key/value pairs in a Hashtable and evicts the least recently used once
' there are more. Each entry records when it was added or last read through Item. Add and the
' Capacity setter both call PurgeExpiredItems, which scans every entry and removes the oldest,
' repeating until the count fits.
Option Strict On
Option Explicit On

Public Class CSimpleCache
    Private miCapacity As Integer
    Private mclsCache As Hashtable

    Public Sub New(ByVal iCapacity As Integer)
        miCapacity = iCapacity
        mclsCache = New Hashtable(iCapacity)
    End Sub

    Public Property Capacity() As Integer
        Get
            Return miCapacity
        End Get
        Set(ByVal value As Integer)
            miCapacity = value
            ' Lowering the capacity evicts at once; a capacity of zero empties the cache.
            PurgeExpiredItems()
        End Set
    End Property

    Public Sub Add(ByVal objKey As Object, ByVal objValue As Object)
        Dim clsItem As CCacheItem

        clsItem = New CCacheItem(objValue, objKey)
        ' Hashtable.Add throws on a duplicate or Nothing key before any eviction runs.
        mclsCache.Add(objKey, clsItem)
        PurgeExpiredItems()
    End Sub

    Default Public ReadOnly Property Item(ByVal objKey As Object) As Object
        Get
            Dim clsItem As CCacheItem

            ' A missing key returns Nothing, which looks the same as a stored Nothing value. A hit
            ' refreshes the entry's time, which protects it from eviction.
            If mclsCache.ContainsKey(objKey) Then
                clsItem = CType(mclsCache(objKey), CCacheItem)
                clsItem.LastAccessed = Date.Now
                Return clsItem.Value
            End If

            Return Nothing
        End Get
    End Property

    Private Sub PurgeExpiredItems()
        Dim lastAccessed As Date
        Dim oldestKey As Object
        Dim clsItem As CCacheItem

        ' Each pass is a full scan. Ties on time go to whichever entry the Hashtable enumerates
        ' first, which is not insertion order.
        While mclsCache.Count > miCapacity
            lastAccessed = Date.MaxValue
            oldestKey = Nothing
            For Each clsItem In mclsCache.Values
                If clsItem.LastAccessed < lastAccessed Then
                    lastAccessed = clsItem.LastAccessed
                    oldestKey = clsItem.Key
                End If
            Next clsItem
            If oldestKey IsNot Nothing Then
                mclsCache.Remove(oldestKey)
            End If
        End While
    End Sub

    Private Class CCacheItem
        ''' <summary>
        ''' The key is kept so the purge can remove the entry it finds while scanning the values.
        ''' </summary>
        Public Key As Object
        Public Value As Object
        Public LastAccessed As Date

        Public Sub New(ByVal objValue As Object, ByVal objKey As Object)
            Value = objValue
            Key = objKey
            LastAccessed = Date.Now
        End Sub
    End Class
End Class
