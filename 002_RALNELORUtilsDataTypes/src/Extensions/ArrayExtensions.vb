' Adds inRange, which is true only for indexes from 0 through Length minus one.
Namespace Extensions
Public Module ArrayExtensions

  <System.Runtime.CompilerServices.Extension()>
  Public Function inRange(ByVal array As Array, ByVal index As Integer) As Boolean
    Return index >= 0 AndAlso index < array.Length
  End Function

End Module
End Namespace
