' Throws ArgumentNullException naming paramName when the given object is Nothing.
Namespace Extensions
Public Module ObjectHelper
  Public Sub NullArgument(ByVal obj As Object, ByVal paramName As String)
    If obj Is Nothing Then
      Throw New ArgumentNullException(paramName)
    End If
  End Sub
End Module
End Namespace
