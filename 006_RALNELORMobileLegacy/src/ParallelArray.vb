' Keeps two lists that serialize under the data member names k and v; AddPair appends to both so
' that equal indexes stay paired.
Imports System.Runtime.Serialization

<DataContract()>
Public Class ParallelArray(Of T, T1)
    <DataMember(Name:="k")> Public KeyArray As New List(Of T)
    <DataMember(Name:="v")> Public ValueArray As New List(Of T1)
    Public Sub AddPair(key As T, value As T1)
        KeyArray.Add(key)
        ValueArray.Add(value)
    End Sub
End Class
