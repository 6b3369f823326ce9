Public Class DisposableCollection
  Inherits List(Of IDisposable)
  Implements IDisposable

  Private disposedValue As Boolean        ' To detect redundant calls

  ' IDisposable
  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    ' Items are disposed in list order and then removed. Any later Dispose call does nothing.
    If Not Me.disposedValue Then
      If disposing Then
        Me.ForEach(Sub(d) d.Dispose)
        Me.Clear()
      End If
    End If
    Me.disposedValue = True
  End Sub

#Region " IDisposable Support "
  ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
    Me.Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
#End Region

End Class
