''' <summary>
''' Holds two string properties, n and i, with no logic.
''' </summary>
Public Class NameIDPair
    Public Property n As String
    Public Property i As String
End Class
