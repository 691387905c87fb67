''' <summary>
''' Uses a nullable TimeSpan to specify the expiration (if it is not null)
''' </summary>
''' <remarks></remarks>
Public Class TimedCache(Of Value)
    ''' <summary>
    ''' The one held value; Item hands it out only while Expired is False.
    ''' </summary>
    Private cache As Value
    Public Property slidingExpire As Nullable(Of TimeSpan)
    ''' <summary>
    ''' The time at which the value lapses, moved forward by UpdateSliding; on a new instance it is
    ''' DateTime.MinValue, so Expired is True until an Add sets it.
    ''' </summary>
    Public Property Expires As DateTime
    Public Property AbsoluteExpire As DateTime

    Public Sub New()
        ' MaxValue means no fixed cutoff, so only Expires decides.
        AbsoluteExpire = DateTime.MaxValue
    End Sub


    Public Sub Add(item As Value, slidingExpires As TimeSpan)
        Me.cache = item
        Me.slidingExpire = slidingExpires
        ' No fixed cutoff in this form, whatever an earlier add set.
        Me.AbsoluteExpire = DateTime.MaxValue
        Me.UpdateSliding()
    End Sub

    ''' <summary>
    ''' Absolute only: both deadlines get the same time and slidingExpire is cleared, so reads never
    ''' push it back; with 10:00 the value is expired from 10:00 on, since Now &gt;= Expires.
    ''' </summary>
    Public Sub Add(item As Value, absoluteExpire As DateTime)
        Me.cache = item
        Me.slidingExpire = Nothing
        Me.Expires = absoluteExpire
        Me.AbsoluteExpire = absoluteExpire
    End Sub

    ''' <summary>
    ''' Sliding within a hard cap: with 5 minutes and 10:00, a read at 9:58 moves Expires to 10:03,
    ''' yet AbsoluteExpire &lt; Now makes the value expired just after 10:00.
    ''' </summary>
    Public Sub Add(item As Value, slidingExpires As TimeSpan, absoluteExpire As DateTime)
        Me.cache = item
        Me.slidingExpire = slidingExpires
        Me.AbsoluteExpire = absoluteExpire
        Me.UpdateSliding()
    End Sub

    Private Sub UpdateSliding()
        '' Do we expire on sliding??
        If Me.slidingExpire.HasValue Then
            Expires = DateTime.Now.Add(Me.slidingExpire.Value)
        End If
    End Sub

    Public Function TryGetValue(ByRef item As Value) As Boolean
        ' Goes through Item, so a successful read also renews the sliding window. An expired
        ' value and a stored Nothing give False.
        Dim hit = Not Me.Expired()
        item = Me.Item
        Return hit AndAlso item IsNot Nothing
    End Function

    Public ReadOnly Property Item As Value
        Get
            If Not Me.Expired() Then
                '' Update sliding
                UpdateSliding()
                Return Me.cache
            End If
            Return Nothing
        End Get
    End Property


    ''' <summary>
    ''' The absolute check uses a strict &lt; while the sliding one uses &gt;=.
    ''' </summary>
    Public Function Expired() As Boolean
        If AbsoluteExpire < DateTime.Now Then Return True
        Return DateTime.Now >= Me.Expires
    End Function

End Class

''' <summary>
''' Keyed form: each key has its own CachedObject, and expired entries are removed lazily when
''' Exists or Item meets them.
''' </summary>
Public Class TimedCache(Of Key, Value)
    Protected mItems As Dictionary(Of Key, CachedObject)

    Public Sub New()
        mItems = New Dictionary(Of Key, CachedObject)
    End Sub

    ''' <summary>
    ''' Each Add builds a fresh CachedObject and overwrites any entry for the key, so earlier
    ''' deadlines do not carry over.
    ''' </summary>
    Public Sub Add(key As Key, item As Value, slidingExpires As TimeSpan)
        Dim cache = New CachedObject()
        cache.Item = item
        cache.slidingExpire = slidingExpires
        UpdateSliding(cache)
        mItems(key) = cache
    End Sub

    Public Sub Add(key As Key, item As Value, absoluteExpire As DateTime)
        Dim cache = New CachedObject()
        cache.Item = item
        cache.Expires = absoluteExpire
        '' Set absolute incase it has already been set
        cache.AbsoluteExpire = absoluteExpire
        mItems(key) = cache
    End Sub

    Public Sub Add(key As Key, item As Value, slidingExpires As TimeSpan, absoluteExpire As DateTime)
        Dim cache = New CachedObject()
        cache.Item = item
        cache.slidingExpire = slidingExpires
        cache.AbsoluteExpire = absoluteExpire
        '' Set Sliding expire
        UpdateSliding(cache)
        mItems(key) = cache
    End Sub

    ''' <summary>
    ''' Only acts on a live entry, since Exists evicts an expired one; CachedObject is a class, so
    ''' changing existing changes the stored entry with no write-back.
    ''' </summary>
    Public Sub Update(key As Key, item As Value)
        If Exists(key) Then
            Dim existing = mItems(key)
            existing.Item = item
            '' Update sliding
            UpdateSliding(existing)
        End If
    End Sub

    Private Function Expired(item As CachedObject) As Boolean
        If item.AbsoluteExpire < DateTime.Now Then Return True
        Return DateTime.Now >= item.Expires
    End Function

    Private Sub UpdateSliding(item As CachedObject)
        '' Do we expire on sliding??
        If item.slidingExpire.HasValue Then
            item.Expires = DateTime.Now.Add(item.slidingExpire.Value)
        End If
    End Sub

    ''' <summary>
    ''' Clear the cache
    ''' </summary>
    Public Sub Clear()
        Me.mItems.Clear()
    End Sub

    Private Sub Expire(key As Key)
        If mItems.ContainsKey(key) Then
            mItems.Remove(key)
        End If
    End Sub

    ''' <summary>
    ''' Not a pure check: an expired entry is removed here.
    ''' </summary>
    Public Function Exists(key As Key) As Boolean
        If mItems.ContainsKey(key) Then
            Dim item As CachedObject = mItems(key)
            If Not Expired(item) Then
                Return True
            Else
                '' Expire...
                Expire(key)
                Return False
            End If
        Else
            Return False
        End If
    End Function

    Public Sub Remove(key As Key)
        Me.Expire(key)
    End Sub


    ''' <summary>
    ''' Exists runs first and evicts an expired entry, so Item then returns Nothing; a stored
    ''' Nothing also yields False.
    ''' </summary>
    Public Function TryGetValue(key As Key, ByRef item As Value) As Boolean
        Dim hit = Exists(key)
        item = Me.Item(key)
        Return hit AndAlso item IsNot Nothing
    End Function


    ''' <summary>
    ''' Default property, so cache(key) reads here; a hit renews the sliding window, and a missing
    ''' or expired key gives Nothing.
    ''' </summary>
    Default Public ReadOnly Property Item(key As Key) As Value
        Get
            If mItems.ContainsKey(key) Then
                Dim entry As CachedObject = mItems(key)
                If Not Expired(entry) Then
                    '' Update sliding
                    UpdateSliding(entry)
                    Return entry.Item
                Else
                    '' Expire...
                    Expire(key)
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        End Get
    End Property

    Protected Class CachedObject
        Public Property Item As Value
        Public Property slidingExpire As Nullable(Of TimeSpan)
        Public Property Expires As DateTime
        Public Property AbsoluteExpire As DateTime

        Public Sub New()
            AbsoluteExpire = DateTime.MaxValue
        End Sub
    End Class
End Class
