''' <summary>Represents a collection of objects that keeps track of the number of times an item was added</summary>
Public Class Bag(Of T)
    Implements System.Collections.Generic.ICollection(Of T)

    ''' <summary>
    ''' Maps each distinct item to the number of times it was added. A key stays present only while
    ''' its count is at least one, because RemoveOne drops it at zero. A Dictionary rejects Nothing
    ''' as a key, so Nothing cannot be stored.
    ''' </summary>
    Protected Property Items As Dictionary(Of T, Integer)

    Public Sub New()
        Items = New Dictionary(Of T, Integer)
    End Sub

    ''' <summary>
    ''' Adding an item that is already present raises its count instead of storing a duplicate. For
    ''' example, adding "a" twice leaves one key with a count of 2.
    ''' </summary>
    Public Overloads Sub Add(ByVal item As T) Implements ICollection(Of T).Add
        If Items.ContainsKey(item) Then
            Items(item) += 1
        Else
            Items.Add(item, 1)
        End If
    End Sub

    Public Sub Clear() Implements ICollection(Of T).Clear
        Items.Clear()
    End Sub

    Public Function Contains(ByVal item As T) As Boolean Implements ICollection(Of T).Contains
        SyncLock Items
            Return Items.ContainsKey(item)
        End SyncLock
    End Function

    Public Sub CopyTo(ByVal array() As T, ByVal arrayIndex As Integer) Implements ICollection(Of T).CopyTo
        ' Copies one element per distinct item, not one per addition, so the copied range matches
        ' Count.
        System.Array.Copy(Items.Keys.ToArray, 0, array, arrayIndex, Items.Count)
    End Sub

    Public ReadOnly Property Count() As Integer Implements ICollection(Of T).Count
        Get
            ' Counts distinct items, not total additions: after Add("a") twice and Add("b"), Count
            ' is 2.
            Return Items.Count
        End Get
    End Property

    ''' <summary>
    ''' Returns how many times the item was added, and 0 for an item that is unknown instead of
    ''' throwing.
    ''' </summary>
    Default Public Overridable ReadOnly Property Item(ByVal index As T) As Integer
        Get
            If Items.ContainsKey(index) Then
                Return Items(index)
            End If
            Return 0
        End Get
    End Property

    Public ReadOnly Property IsReadOnly() As Boolean Implements ICollection(Of T).IsReadOnly
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Lowers the count by one and drops the item once its count reaches zero. Returns the
    ''' remaining count (0 once the last copy goes), and -1 when the item is absent.
    ''' </summary>
    Public Function RemoveOne(ByVal item As T) As Integer
        If Items.ContainsKey(item) Then
            Items(item) -= 1
            Dim newval = Items(item)
            If newval = 0 Then
                ' Dropping the key keeps the rule that no zero count is stored, so Contains and
                ' enumeration stop reporting the item.
                Remove(item)
            End If
            Return newval
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Removes the item whatever its count; returns False when it was absent.
    ''' </summary>
    Public Function Remove(ByVal item As T) As Boolean Implements ICollection(Of T).Remove
        Return Items.Remove(item)
    End Function

    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
        ' Yields each distinct item once, regardless of its count.
        Return Items.Keys.GetEnumerator
    End Function

    Public Function GetEnumerator1() As IEnumerator
        Return Items.Keys.GetEnumerator
    End Function

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator1()
    End Function

End Class
