' Builds self-referencing delegates. Create passes a stub delegate to d and makes the stub forward
' every call to the delegate that d returns, so a lambda can call itself. For example, d =
' Function(f) Function(n As Integer) If(n <= 1, 1, n * f(n - 1)) yields a factorial; calling it
' with 3 runs 3 * f(2), then 2 * f(1), then 1, giving 6.
Imports System.Reflection
Imports System.Linq.Expressions

Public Class FixedPoint
    Private NotInheritable Class StubCreatorStore(Of TDelegate)
        Public Shared Property Creator As Func(Of Object, TDelegate)

        Private Sub New()
        End Sub
    End Class

    Public Shared Function Create(Of TDelegate)(d As Func(Of TDelegate, TDelegate)) As TDelegate
        If d Is Nothing Then Throw New ArgumentNullException("d", "d is nothing.")

        Dim delegateType = GetType(TDelegate)
        If Not GetType(System.Delegate).IsAssignableFrom(delegateType) Then
            Throw New ArgumentException("d must be a delegate.", "d")
        End If

        Dim suicide = New With {.Original = CObj(Nothing)}

        ' The stub-building expression is compiled once per delegate type and cached; each call
        ' still gets a fresh holder, so stubs never share targets.
        If StubCreatorStore(Of TDelegate).Creator Is Nothing Then
            Dim invokeMethod = delegateType.GetMethod("Invoke", BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance)
            Dim pes = invokeMethod.GetParameters().Select(Function(pi, i) Expression.Parameter(pi.ParameterType, "P" + i.ToString())).ToList()
            Dim paramSuicide = Expression.Parameter(GetType(Object), "P")
            Dim body = Expression.Lambda(Of TDelegate)(Expression.[Call](Expression.Convert(Expression.[Property](Expression.Convert(paramSuicide, suicide.[GetType]()), "Original"),
                GetType(TDelegate)), invokeMethod, pes.[Cast](Of Expression)().ToList()), pes)
            StubCreatorStore(Of TDelegate).Creator = Expression.Lambda(Of Func(Of Object, TDelegate))(body, paramSuicide).Compile()
        End If

        Dim ret = StubCreatorStore(Of TDelegate).Creator.Invoke(suicide)
        ' The stub must exist before d runs so d can capture it; it forwards correctly only after
        ' this assignment.
        suicide.Original = d(ret)
        Return ret
    End Function
End Class
