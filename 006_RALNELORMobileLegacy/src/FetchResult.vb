''' <summary>
''' Pairs a fetched value of type T with the FetchSource it came from.
''' </summary>
Public Class FetchResult(Of T)    
    Public Property data As T
    Public Property Source As FetchSource    
End Class
