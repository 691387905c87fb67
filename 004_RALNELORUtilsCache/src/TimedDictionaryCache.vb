''' <summary>
''' A wrapper around the timed cache aiming to abstract that code away
''' </summary>
''' <typeparam name="Key">
''' The key for the cached item
''' </typeparam>
''' <typeparam name="Value">
''' The type that is being cached
''' </typeparam>
''' <remarks></remarks>
Public Class TimedDictionaryCache(Of Key, Value)
    ''' <summary>
    ''' One single-value TimedCache per key; expired ones stay in the dictionary and are only
    ''' reported as missing.
    ''' </summary>
    Private _cache As Dictionary(Of Key, TimedCache(Of Value))

    Public Sub New()
        Me._cache = New Dictionary(Of Key, TimedCache(Of Value))
    End Sub


    Public Sub Add(key As Key, item As Value, slidingExpires As TimeSpan)
        Dim t As New TimedCache(Of Value)
        t.Add(item, slidingExpires)
        Me.Add(key, t)
    End Sub

    Public Sub Add(key As Key, item As Value, absoluteExpire As DateTime)
        Dim t As New TimedCache(Of Value)
        t.Add(item, absoluteExpire)
        Me.Add(key, t)
    End Sub

    Public Sub Add(key As Key, item As Value, slidingExpires As TimeSpan, absoluteExpire As DateTime)
        Dim t As New TimedCache(Of Value)
        t.Add(item, slidingExpires, absoluteExpire)
        Me.Add(key, t)
    End Sub

    ''' <summary>
    ''' Uses indexer assignment, so adding a key again replaces its TimedCache and its deadlines.
    ''' </summary>
    Private Sub Add(key As Key, item As TimedCache(Of Value))
        Me._cache(key) = item
    End Sub

    Default Public ReadOnly Property Item(key As Key) As Value
        Get
            Dim cached As TimedCache(Of Value) = Nothing
            If Me._cache.TryGetValue(key, cached) Then
                Return cached.Item
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' True while the key is present and its entry has not expired.
    ''' </summary>
    Public Function Exists(key As Key) As Boolean
        Dim cached As TimedCache(Of Value) = Nothing
        Return (Me._cache.TryGetValue(key, cached)) AndAlso Not cached.Expired()
    End Function

    ''' <summary>
    ''' item is cleared first so a missing key returns Nothing; the inner TryGetValue renews a
    ''' sliding window on a hit.
    ''' </summary>
    Public Function TryGetValue(key As Key, ByRef item As Value) As Boolean
        Dim cached As TimedCache(Of Value) = Nothing
        item = Nothing
        Return Me._cache.TryGetValue(key, cached) AndAlso cached.TryGetValue(item)
    End Function

End Class


''' <summary>
''' Read-through cache: Get serves a live entry or asks FetchMethod, and stores the result only when
''' the returned flag is True.
''' </summary>
Public Class TimedDictionaryCacheFetch(Of KEY, VALUE)
    Private _Cache As New TimedDictionaryCache(Of KEY, VALUE)
    Public Delegate Function FetchValueDelegate(key As KEY) As (VALUE, Boolean)
    Public FetchMethod As FetchValueDelegate = Function(x)
                                                   Throw New Exception("You must replace this with a fetch method")
                                               End Function

    Public Property AbsoluteExpiresInHoursAhead As Integer = 1
    ''' <summary>
    ''' Called at each insert; with the default of 1, a value added at 9:00 expires at 10:00, and
    ''' entries added here have no sliding window.
    ''' </summary>
    Public GetAbsoluteExpires As Func(Of DateTime) = Function() DateTime.Now.AddHours(AbsoluteExpiresInHoursAhead)

    ''' <summary>
    ''' Checks before and after taking the lock so a live entry is never replaced; the check inside
    ''' the lock covers an Add that got in between.
    ''' </summary>
    Public Sub Add(k As KEY, v As VALUE)
        If Not Me._Cache.Exists(k) Then
            SyncLock Me._Cache
                If Not Me._Cache.Exists(k) Then
                    Me._Cache.Add(k, v, GetAbsoluteExpires.Invoke())
                End If
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' The fetched value is returned even when its flag is False; it is only not cached, so the
    ''' next Get for that key fetches again.
    ''' </summary>
    Public Function [Get](k As KEY) As VALUE
        Dim v As VALUE = Nothing
        If Me._Cache.TryGetValue(k, v) Then Return v
        Dim fetched = FetchMethod.Invoke(k)
        If fetched.Item2 Then
            Me.Add(k, fetched.Item1)
        End If
        Return fetched.Item1
    End Function
End Class
