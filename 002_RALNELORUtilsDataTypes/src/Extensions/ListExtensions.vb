' Adds collection helpers: inRange checks an index against 0 through Count minus one, and
' AddAndReturn adds an item and hands that same item back so calls can be chained.
Namespace Extensions
Public Module ListExtensions

  <System.Runtime.CompilerServices.Extension()>
  Public Function inRange(ByVal list As ICollection, ByVal index As Integer) As Boolean
    Return index >= 0 AndAlso index <= list.Count - 1
  End Function

  <System.Runtime.CompilerServices.Extension()>
  Public Function inRange(ByVal list As IList, ByVal index As Integer) As Boolean
    Return index >= 0 AndAlso index <= list.Count - 1
  End Function

  <System.Runtime.CompilerServices.Extension()>
  Public Function AddAndReturn(Of T)(ByVal Collection As ICollection(Of T), ByVal Item As T) As T
    If (Collection Is Nothing) Then
      Throw New ArgumentNullException("Collection")
    End If
    ' Nothing items are rejected before the add; when T is a value type, this test is always
    ' false.
    If Item Is Nothing Then
      Throw New ArgumentNullException("Item")
    End If
    Collection.Add(Item)
    Return Item
  End Function

End Module
End Namespace
