' Tracks which list the watch-list screen shows and whether a filter is applied; each update
' method sets its fields and then raises one state change.
Namespace ViewModel
''' <summary>
''' View state must not be modified outside of the ViewModel, instead use the methods to update it here.
''' </summary>
Public Class WatchListViewState
    Inherits ViewModelBase

    Public Enum ListModeEnum
        List
        Scan
        Forex
        WatchList
        Portfolio
        Brokerage
        Filter
        ComponentList
        Scans
        PersonaListWL
    End Enum

    Public Property isFilterActive As Boolean

    Public Property FilterId As String

    Public Property FilterName As String

    Public Property WatchlistID As String

    Public Property ListName As String

    Public Property ListMode As ListModeEnum

    Public Sub EnableFilter()
        isFilterActive = True
        RaiseStateChange()
    End Sub
    ''' <summary>
    ''' Returns the flipped value, after listeners have already been notified.
    ''' </summary>
    Public Function ToggleFilter() As Boolean
        isFilterActive = Not isFilterActive
        RaiseStateChange()
        Return isFilterActive
    End Function

    Public Sub UpdateFilter(id As String, name As String)
        FilterId = id
        FilterName = name
        RaiseStateChange()
    End Sub

    ''' <summary>
    ''' All three fields are set before the single notification, so a listener never sees the new
    ''' list ID with the old name or mode.
    ''' </summary>
    Public Sub UpdateActiveList(listID As String, name As String, mode As ListModeEnum)
        WatchlistID = listID
        ListName = name
        ListMode = mode
        RaiseStateChange()
    End Sub
End Class
End Namespace
