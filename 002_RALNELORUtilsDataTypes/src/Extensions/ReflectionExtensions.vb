' Provides reflection helpers for type tests and property copying. The Is overloads count a type
' as a match when it equals the target, lists the target among its implemented interfaces, or has
' a base class that matches, checking up the base chain recursively. Implements and the generic
' forms all pass through these overloads. Properties lists only the properties declared on an
' object's runtime type, and CopyProperties uses it to copy values between properties that share a
' name.
Imports System.Reflection

Namespace Extensions
Public Module ReflectionExtensions

  <System.Runtime.CompilerServices.Extension()>
  Function [Is](Of T)(ByVal ObjectType As Type) As Boolean
    Dim target = GetType(T)
    Return ObjectType.[Is](target)
  End Function
  <System.Runtime.CompilerServices.Extension()>
  Function [Is](ByVal ObjectType As Type, ByVal Type As Type) As Boolean
    If Type Is Nothing Then Throw New ArgumentNullException("Type")
    ' A Nothing type simply does not match, while a Nothing target is treated as a caller error.
    If ObjectType Is Nothing Then Return False
    Dim interfaces As IEnumerable(Of Type) = ObjectType.GetTypeInfo.ImplementedInterfaces
    Return ObjectType Is Type OrElse interfaces.Any(Function(row) row Is Type) OrElse (ObjectType.GetTypeInfo.BaseType IsNot Nothing AndAlso [Is](ObjectType.GetTypeInfo.BaseType, Type))
  End Function

  <System.Runtime.CompilerServices.Extension()>
  Function CopyProperties(Of T)(ByVal source As T, ByVal target As T) As T
    Dim sProps = source.Properties.ToList
    For Each prop In target.Properties
      ' Matching is by name only; a target property with no source property of the same name keeps
      ' its value.
      Dim fromProp = sProps.Where(Function(row) row.Name = prop.Name).FirstOrDefault
      If fromProp IsNot Nothing Then
        prop.SetValue(target, fromProp.GetValue(source))
      End If
    Next
    Return target
  End Function


  <System.Runtime.CompilerServices.Extension()>
  Function [Is](ByVal obj As Object, ByVal Type As Type) As Boolean
    If Type Is Nothing Then Throw New ArgumentNullException("Type")
    ' obj must not be Nothing, because GetType is called on it before any check.
    Dim oType As Type = obj.GetType
    If oType Is Nothing Then Return False
    Dim interfaces As IEnumerable(Of Type) = oType.GetTypeInfo.ImplementedInterfaces
    Return oType Is Type OrElse interfaces.Any(Function(row) row Is Type) OrElse (oType.GetTypeInfo.BaseType IsNot Nothing AndAlso [Is](oType.GetTypeInfo.BaseType, Type))
  End Function

  <System.Runtime.CompilerServices.Extension()>
  Public Function [Is](Of T)(ByVal obj As Object) As Boolean
    Dim target = GetType(T)
    Return [Is](obj, target)
  End Function

  <System.Runtime.CompilerServices.Extension()>
  Function [Implements](ByVal ObjectType As Type, ByVal [Interface] As Type) As Boolean
    Return ObjectType.[Is]([Interface])
  End Function

  'from 4.5
  <System.Runtime.CompilerServices.Extension()>
  Iterator Function Properties(ByVal obj As Object) As IEnumerable(Of PropertyInfo)
    Dim prop As PropertyInfo
    ' DeclaredProperties leaves out inherited properties, so base-class properties are neither
    ' yielded nor copied by CopyProperties.
    For Each prop In obj.GetType.GetTypeInfo.DeclaredProperties
      Yield prop
    Next
  End Function

End Module
End Namespace
