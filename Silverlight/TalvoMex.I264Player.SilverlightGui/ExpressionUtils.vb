' Turns a member-access lambda such as Function(p) p.Name into the member name, here "Name".
Imports System.Linq.Expressions

Public Class ExpressionUtils
    Public Shared Function GetPropertyNameFromExpression(expression As LambdaExpression) As String
        If expression.NodeType <> ExpressionType.Lambda Then
            Throw New ArgumentException("Value must be a lamda expression", "expression")
        End If

        Dim body As Expression = expression.Body
        ' A value-type member used where Object is expected is wrapped in a Convert node, as in
        ' Function(p) CObj(p.Age); unwrapping it still yields "Age".
        If TypeOf body Is UnaryExpression Then
            body = DirectCast(body, UnaryExpression).Operand
        End If

        If Not TypeOf body Is MemberExpression Then
            Throw New ArgumentException("The body of the expression must be a MemberExpression, not a " & body.GetType().Name, "expression")
        End If

        Return DirectCast(body, MemberExpression).Member.Name
    End Function
End Class
