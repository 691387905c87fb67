''' <summary>
''' Holds the strings S and C and an integer ID.
''' </summary>
Public Class SymbSearchItem
    Public S As String
    Public C As String
    Public ID As Integer

End Class
