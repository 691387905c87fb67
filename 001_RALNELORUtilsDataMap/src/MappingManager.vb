' Keeps one TypeMapping per ordered pair of types and hands back the same instance on every later
' Map call, creating and storing it on first use.
Imports RALNELOR.Utils.DataMap.Interfaces
Imports RALNELOR.Utils.DataTypes.Extensions

Public Class MappingManager
    Public Overridable Property Mappings As New Dictionary(Of Tuple(Of Type, Type), ITypeMapping)

    Public Overridable Function Map(Of Left, Right)() As TypeMapping(Of Left, Right)
        Dim key = New Tuple(Of Type, Type)(GetType(Left), GetType(Right))
        ' The key is ordered, so Map(Of A, B) and Map(Of B, A) are separate, unrelated entries.
        If Not Mappings.ContainsKey(key) Then Return Mappings.AddAndReturn(New KeyValuePair(Of Tuple(Of Type, Type), ITypeMapping)(key, New TypeMapping(Of Left, Right))).Value
        Return Mappings(key)
    End Function
End Class
