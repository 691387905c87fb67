' Describes one symbol list together with the sort and paging state used when requesting it. The
' copy constructor and Clone copy every property. SetSortBy reverses the direction when the same
' column is chosen again; otherwise it switches column and picks that column's default direction.
Imports System
Imports System.Collections.Generic
Imports RALNELOR.Mobile.Interfaces.Network
Public Class ListData
    Public Property ListID As String
    Public Property Name As String
    Public Property Symbols As New List(Of SymbolDataJsonReturn)
    Public Property StartingIndex As Integer = 0
    Public Property sort As String = "perc"
    Public Property dir As String = "desc"
    Public Property mode As String  'intraday, five day, etc
    Public Property page As Integer = 1
    Public Property BrokerageAccountID As Integer

    Public Sub New()

    End Sub
    Public Sub New(existing As ListData)
        ListID = existing.ListID
        Name = existing.Name
        ' Only the reference is copied, so a clone and its source share one Symbols list, and
        ' edits through either show in both.
        Symbols = existing.Symbols
        StartingIndex = existing.StartingIndex
        sort = existing.sort
        dir = existing.dir
        mode = existing.mode
        page = existing.page
        BrokerageAccountID = existing.BrokerageAccountID
    End Sub

    Public Function Count() As Integer
        ' Symbols can be assigned Nothing through its setter, in which case Count reports 0.
        If Symbols IsNot Nothing Then
            Return Symbols.Count
        End If
        Return 0
    End Function

    Public Function isPersonalList() As Boolean
        Dim id As System.Guid = New Guid()

        ' Only a ListID that parses as a GUID counts as personal; Nothing or a numeric ID such as
        ' "42" returns False.
        Return Guid.TryParse(ListID, id)
    End Function

    Public Sub SetSortBy(sort As String)
        ' we need to swap directions if the sort is the same
        If Me.sort = sort Then
            ReverseDir()

        Else
            ' default directions
            Me.sort = sort

            ' Starting from perc/desc, SetSortBy("price") gives price/asc and a second call gives
            ' price/desc. An unlisted column such as "vol" keeps whatever direction was set
            ' before.
            Select Case sort
                Case "price"
                    dir = "asc"
                    Exit Select
                Case "percent", "perc"
                    dir = "desc"
                    Exit Select
                Case "sym"
                    dir = "asc"
                    Exit Select
            End Select
        End If

    End Sub

    Public Sub ReverseDir()
        ' Any value other than "desc", including Nothing, becomes "desc".
        If dir = "desc" Then
            dir = "asc"
        Else
            dir = "desc"
        End If
    End Sub

    Public Function Clone() As ListData
        Return New ListData(Me)
    End Function
End Class
