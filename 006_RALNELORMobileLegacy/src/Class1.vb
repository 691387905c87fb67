''' <summary>
''' An empty class with no members; nothing in it runs.
''' </summary>
Public Class Class1

End Class
