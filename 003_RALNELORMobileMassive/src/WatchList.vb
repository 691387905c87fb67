' Serializable description of a watch list; two members use the short wire names sforl and plid
' instead of their property names.
Imports System.Runtime.Serialization
<DataContract> Public Class WatchList
    <DataMember> Public Property ID As String
    <DataMember> Public Property Name As String
    <DataMember> Public Property GroupName As String
    <DataMember(Name:="sforl")> Public Property SymbolIDForList As Integer
    <DataMember(Name:="plid")> Public Property ParentListID As Integer


    Public Sub New()

    End Sub

End Class
