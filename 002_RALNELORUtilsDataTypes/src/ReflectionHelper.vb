' Keeps a shared list of assembly-name prefixes, seeded in the shared constructor; okToReflect
' returns False for any assembly whose full name starts with one of them. FilterAssemblies returns
' the live list itself.
Imports System
Imports System.Collections.Generic
Imports System.Reflection

Public Class ReflectionHelper
    Private Shared mFilterAssembly As List(Of String)
    Shared Sub New()
        mFilterAssembly = New List(Of String)
        mFilterAssembly.Add("Microsoft")
        mFilterAssembly.Add("mscorlib")
        mFilterAssembly.Add("xunit")
        mFilterAssembly.Add("System")
    End Sub
    Public Shared Function FilterAssemblies() As List(Of String)
        Return mFilterAssembly
    End Function

    Public Shared Sub AddFilterAssemblyNameStartsWith(name As String)
        mFilterAssembly.Add(name)
    End Sub

    Public Shared Function okToReflect(ass As Assembly) As Boolean
        For Each f In mFilterAssembly
            If ass.FullName.StartsWith(f) Then
                Return False
            End If
        Next
        Return True
    End Function

End Class
