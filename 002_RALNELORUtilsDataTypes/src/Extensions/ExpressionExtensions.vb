' Builds a dotted member path from a lambda by walking its member-access chain from the outermost
' expression inward. For example, x => x.A.B gives "A.B": the outer B asks for the path of x.A,
' which returns "A." from the empty prefix of x.
Imports System.Linq.Expressions

Namespace Extensions
Module ExpressionExtensions

  <System.Runtime.CompilerServices.Extension()>
  Function PropertyName(expression As LambdaExpression) As String
    ' A Convert node appears when a value-type member is boxed to match the lambda's return type,
    ' so it is unwrapped first. The operand must then be a member access, or the cast throws.
    If TypeOf expression.Body Is UnaryExpression AndAlso expression.Body.NodeType = ExpressionType.Convert Then
      Dim op As MemberExpression = CType(CType(expression.Body, UnaryExpression).Operand, MemberExpression)
      Return op.Expression.PropertyName() & op.Member.Name
    ElseIf TypeOf expression.Body Is MemberExpression Then
      Dim op = CType(expression.Body, MemberExpression)
      Return op.Expression.PropertyName() & op.Member.Name
    Else
      Throw New ArgumentException("Expression.Body is not a MemberExpression")
    End If
  End Function

  <System.Runtime.CompilerServices.Extension()>
  Function PropertyName(expression As Expression) As String
    Dim op = TryCast(expression, MemberExpression)
    If op Is Nothing Then
      Return String.Empty
    End If
    ' Each inner member adds its name plus a dot. Recursion ends with an empty string at the
    ' parameter or at any node that is not a member access.
    Return op.Expression.PropertyName() & op.Member.Name & "."
  End Function

End Module
End Namespace
