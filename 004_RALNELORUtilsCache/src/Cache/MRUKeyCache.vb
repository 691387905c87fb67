' Keeps up to MaxCacheSize key/value pairs and evicts the least recently used key when a new key
' arrives at the limit. A Dictionary maps each key to a CacheEntry that holds the value and that
' key's node in a LinkedList of keys, ordered from most to least recently used. Add and GetValue
' move a key's node to the front, and TrimCacheSize drops nodes from the back. Members that change
' both collections lock on the dictionary, so the list and the dictionary change together, and the
' overridable OnItem hooks run inside that lock.
Imports RALNELOR.Utils.Cache.Interfaces


Namespace Cache
    ''' <summary>
    ''' An MRU cache which uses a Key to lookup cached values
    ''' </summary>
    ''' <typeparam name="KEY">
    ''' The key that uniquely identifies the value.
    ''' </typeparam>
    ''' <typeparam name="VALUE">
    ''' The type that is being holde within the cache
    ''' </typeparam>
    ''' <remarks></remarks>
    Public Class MRUKeyCache(Of KEY, VALUE)
        Implements ICacheContainer(Of KEY, VALUE)

        ''' <summary>
        ''' The front node is the most recently added or read key and the back node is the next one
        ''' to evict; each node is the same object held in that key's CacheEntry.
        ''' </summary>
        Private mruList As LinkedList(Of KEY)
        Private mCache As Dictionary(Of KEY, CacheEntry(Of KEY, VALUE))
        ''' <summary>
        ''' Changing this later does not trim at once; the next Add of a new key trims down to the
        ''' new limit.
        ''' </summary>
        Public Property MaxCacheSize As Integer

        Public Sub New(max As Integer)
            Me.New()
            _MaxCacheSize = max
        End Sub

        Public Sub New()
            mruList = New LinkedList(Of KEY)
            mCache = New Dictionary(Of KEY, CacheEntry(Of KEY, VALUE))
            Me.MaxCacheSize = 1000
        End Sub

        Protected Overridable Sub OnItemAdded(key As KEY, item As VALUE)
        End Sub

        Protected Overridable Sub OnItemRemoved(key As KEY, item As VALUE)
        End Sub

        Protected Overridable Sub OnItemUpdated(key As KEY, item As VALUE)
        End Sub

        ''' <summary>
        ''' Goes through Add one pair at a time, so trimming, updates of existing keys and the hooks
        ''' all apply as usual.
        ''' </summary>
        Public Sub SetItems(value As System.Collections.Generic.Dictionary(Of KEY, VALUE))
            For Each k In value.Keys
                Me.Add(k, value(k))
            Next
        End Sub


        ''' <summary>
        ''' Returns a snapshot, and the copy follows dictionary order, not the MRU order that Keys
        ''' and Values use.
        ''' </summary>
        Public Function GetItems() As Dictionary(Of KEY, VALUE)
            '' Lets make a copy
            Dim res = New Dictionary(Of KEY, VALUE)
            SyncLock mCache
                For Each k In mCache.Keys
                    res.Add(k, mCache(k).Value)
                Next
            End SyncLock
            Return res
        End Function

        Public ReadOnly Property Item(key As KEY) As VALUE
            Get
                Return Me.GetValue(key)
            End Get
        End Property

        ''' <summary>
        ''' Copied under the lock, most recently used key first.
        ''' </summary>
        Public Function Keys() As IEnumerable(Of KEY) Implements ICacheContainer(Of KEY, VALUE).Keys
            Dim res As New List(Of KEY)
            SyncLock mCache
                res.AddRange(Me.mruList)
            End SyncLock
            Return res
        End Function

        Public Function Values() As IEnumerable(Of VALUE) Implements ICacheContainer(Of KEY, VALUE).Values
            Dim res As New List(Of VALUE)
            SyncLock mCache
                For Each key In Me.mruList
                    res.Add(Me.mCache(key).Value)
                Next
            End SyncLock

            Return res
        End Function

        ''' <summary>
        ''' A new key at or over the limit first triggers a trim; an existing key is updated in
        ''' place with no trim.
        ''' </summary>
        Public Sub Add(key As KEY, value As VALUE) Implements ICacheContainer(Of KEY, VALUE).Add
            If key Is Nothing Then
                Throw New ArgumentException("Key cannot be null", "key")
            End If
            SyncLock Me.mCache
                '' Check cache size....
                If Me.mCache.Count >= Me.MaxCacheSize AndAlso Not Me.mCache.ContainsKey(key) Then
                    TrimCacheSize()
                End If
                If Not mCache.ContainsKey(key) Then
                    Dim entry As New CacheEntry(Of KEY, VALUE)
                    entry.Node = mruList.AddFirst(key)
                    entry.Value = value
                    mCache.Add(key, entry)
                    OnItemAdded(key, value)
                Else
                    ' CacheEntry is a structure, so this is a copy; writing it back stores the new
                    ' value, while its Node still points at the same list node.
                    Dim entry = mCache(key)
                    entry.Value = value
                    mCache(key) = entry
                    MoveToFront(entry)
                    OnItemUpdated(key, value)
                End If
            End SyncLock
        End Sub

        Public ReadOnly Property CacheSize() As Integer
            Get
                Return mCache.Count
            End Get
        End Property

        ''' <summary>
        ''' Fires OnItemRemoved before the node is unlinked, and returns False when the key is
        ''' absent.
        ''' </summary>
        Public Function Remove(key As KEY) As Boolean Implements ICacheContainer(Of KEY, VALUE).Remove
            SyncLock mCache
                Dim entry As CacheEntry(Of KEY, VALUE) = Nothing
                If mCache.TryGetValue(key, entry) Then
                    mCache.Remove(key)
                    OnItemRemoved(key, entry.Value)
                    mruList.Remove(entry.Node)
                    Return True
                End If
            End SyncLock
            Return False
        End Function


        ''' <summary>
        ''' Re-links the same node object rather than making a new one, so the Node held in the
        ''' key's CacheEntry stays valid.
        ''' </summary>
        Private Sub MoveToFront(entry As CacheEntry(Of KEY, VALUE))
            If mruList.First Is entry.Node Then
                '' Nothing to do....
                Return
            End If
            '' Remove the entry from the mroList
            mruList.Remove(entry.Node)
            '' And add the node....
            mruList.AddFirst(entry.Node)
        End Sub

        ''' <summary>
        ''' A read counts as a use and moves the key to the front; a missing key falls through and
        ''' returns the default of VALUE.
        ''' </summary>
        Public Function GetValue(key As KEY) As VALUE Implements ICacheContainer(Of KEY, VALUE).Value
            SyncLock mCache
                Dim entry As CacheEntry(Of KEY, VALUE) = Nothing
                If mCache.TryGetValue(key, entry) Then
                    MoveToFront(entry)
                    Return entry.Value
                End If
            End SyncLock
        End Function


        Public Function Exists(key As KEY) As Boolean Implements ICacheContainer(Of KEY, VALUE).Exists
            SyncLock mCache
                Return mCache.ContainsKey(key)
            End SyncLock
        End Function

        ''' <summary>
        ''' Clear the cache
        ''' </summary>
        Public Sub Clear() Implements ICacheContainer(Of KEY, VALUE).Clear
            ' Empties both collections without calling OnItemRemoved.
            SyncLock mCache
                mCache.Clear()
                mruList.Clear()
            End SyncLock
        End Sub

        Private Sub TrimCacheSize()
            SyncLock mCache
                ' Removes Count - MaxCacheSize + 1 keys from the back so the coming add fits: with
                ' 1000 entries and a limit of 1000 it removes one, and if the limit was lowered to
                ' 800 it removes 201, leaving 799 before the add.
                For i = 0 To Me.mCache.Count - Me.MaxCacheSize
                    Dim key As KEY = Me.mruList.Last.Value
                    Me.mruList.RemoveLast()
                    Dim value As VALUE = Me.mCache(key).Value
                    Me.mCache.Remove(key)
                    Me.OnItemRemoved(key, value)
                Next i
            End SyncLock
        End Sub

    End Class

    ''' <summary>
    ''' The cache entry
    ''' </summary>
    ''' <remarks>Value and Key are used within the internal cache collections.</remarks>
    Public Structure CacheEntry(Of Key, VAL)
        ''' <summary>
        ''' The cached value
        ''' </summary>
        ''' <remarks></remarks>
        Public Property Value As VAL
        ''' <summary>
        ''' The reference to the LinkedList node relating to the cache entries most recent use
        ''' </summary>
        ''' <remarks></remarks>
        Public Property Node As LinkedListNode(Of Key)
    End Structure


End Namespace
