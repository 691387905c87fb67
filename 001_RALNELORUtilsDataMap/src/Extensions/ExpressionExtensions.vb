' Turns a member-access lambda such as x => x.A.B into the dotted path "A.B". A Convert node,
' which boxes a value-type member to Object, is unwrapped before the member chain is read.
Imports System.Linq.Expressions

Namespace Extensions
    Friend Module ExpressionExtensions
        Public Function PropertyName(expression As LambdaExpression) As String
            If TypeOf expression.Body Is UnaryExpression AndAlso expression.Body.NodeType = ExpressionType.Convert Then
                Dim memberExpression = DirectCast(DirectCast(expression.Body, UnaryExpression).Operand, MemberExpression)
                ' The Convert operand is assumed to be the member access itself, and its name is
                ' appended after its parent path.
                Return PropertyName(memberExpression.Expression) & memberExpression.Member.Name
            ElseIf TypeOf expression.Body Is MemberExpression Then
                Dim memberExpression = DirectCast(expression.Body, MemberExpression)
                Return PropertyName(memberExpression.Expression) & memberExpression.Member.Name
            Else
                Throw New ArgumentException("Expression.Body is not a MemberExpression")
            End If
        End Function

        Public Function PropertyName(expression As Expression) As String
            Dim memberExpression = TryCast(expression, MemberExpression)
            If memberExpression Is Nothing Then Return String.Empty
            ' Recurses toward the lambda parameter, which is not a MemberExpression and yields an
            ' empty string, so x.A.B produces "" & "A." and the caller then appends "B" to give
            ' "A.B".
            Return PropertyName(memberExpression.Expression) & memberExpression.Member.Name & "."
        End Function
    End Module
End Namespace
