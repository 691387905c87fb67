' Declares two cache contracts, one over single items and one over key/value pairs; MRUKeyCache
' implements the second, with GetValue standing in for Value.
Namespace Interfaces
    Public Interface ICacheContainer(Of T)
        Sub Clear()
        Sub Remove(item As T)
        Function Exists(item As T) As Boolean
        Sub Add(item As T)
        Function Values() As IEnumerable(Of T)
    End Interface

    Public Interface ICacheContainer(Of KeyType, ValueType)
        Sub Clear()
        Sub Add(key As KeyType, value As ValueType)
        Function Remove(key As KeyType) As Boolean
        Function Exists(key As KeyType) As Boolean

        Function Value(key As KeyType) As ValueType
        Function Keys() As IEnumerable(Of KeyType)

        Function Values() As IEnumerable(Of ValueType)

    End Interface


End Namespace
