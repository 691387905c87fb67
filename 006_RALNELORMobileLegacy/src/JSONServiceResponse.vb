''' <summary>
''' Wraps a payload of type T with err, asOf and feed strings, pgN and pgs integers, a marketOpen
''' flag and a RowCount.
''' </summary>
Public Class JSONServiceResponse(Of T)
    Public Property data As T
    Public Property err As String
    Public Property asOf As String
    Public Property feed As String
    Public Property pgN As Integer
    Public Property pgs As Integer
    Public Property marketOpen As Boolean
    Public Property RowCount As Integer
End Class
