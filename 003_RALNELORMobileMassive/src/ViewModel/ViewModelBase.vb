' Base for view models that lets subclasses raise either a named property change carrying its new
' value or a general state change to any subscribed handlers.
Namespace ViewModel
Public Class ViewModelBase
    Public Delegate Sub OnPropertyChangeEventHandler(prop As String, newValue As Object)
    Public Delegate Sub OnStateChangeEventHandler()
    Public Event OnPropertyChange As OnPropertyChangeEventHandler

    Public Event OnStateChange As OnStateChangeEventHandler

    Protected Sub RaisePropertyChange(prop As String, newValue As Object)
        RaiseEvent OnPropertyChange(prop, newValue)
    End Sub

    Protected Sub RaiseStateChange()
        RaiseEvent OnStateChange()
    End Sub

End Class
End Namespace
