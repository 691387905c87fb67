' Holds app-wide view state in a shared Instance, created once by the static constructor, carrying
' the watch-list view state and an initialization flag.
Namespace ViewModel
Public Class AppStateModel
    Public Property WatchListState As WatchListViewState
    Public Property Initialized As Boolean

    Public Sub New()
        Me.WatchListState = New WatchListViewState
        Initialized = False
    End Sub

    Public Shared Instance As AppStateModel

    Shared Sub New()
        If Instance Is Nothing Then
            Instance = New AppStateModel
        End If
    End Sub
End Class
End Namespace
