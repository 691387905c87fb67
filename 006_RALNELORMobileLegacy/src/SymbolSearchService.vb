''' <summary>
''' Builds an authenticated symbol-search URL, passing the term as parameter "s" through URLBuilder
''' after the service name.
''' </summary>
Public Class SymbolSearchService
    Inherits ServiceBase

    Public Sub New()
        MyBase.New()
    End Sub

    Public Function GetSearchURL(searchTerm As String) As String
        Dim url As New URLBuilder
        url.Append("s", searchTerm)
        Return Me.getURL("SYMSEARCHWITHDATA" & url.getURL, True)
    End Function

End Class
