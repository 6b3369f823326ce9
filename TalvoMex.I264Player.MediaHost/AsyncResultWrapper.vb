''' <summary>
''' Wraps an IAsyncResult so that a Begin call can return an object that carries its own callback
''' and a target object; SimpleHttpListener.BeginGetContext uses it with the TcpListener as the
''' target. The wrapper exists before the inner Begin call returns, so CallbackHandler may run, or a
''' caller may read the IAsyncResult members, before ActualResult is assigned. Each of those members
''' first spins until the field is non-Nothing, yielding with Sleep(0) on one processor and
''' SpinWait(10) otherwise. CallbackHandler ignores the inner result and invokes the stored callback
''' with the wrapper itself, so the matching End call can reach TargetObject and ActualResult.
''' </summary>
Class AsyncResultWrapper(Of TTargetObject)
    Implements IAsyncResult

    Private _actualResult As IAsyncResult
    Private _callback As AsyncCallback
    Private _targetObject As TTargetObject

    Private Sub EnsureActualResult()
        ' In case events are raised before ActualResult is set
        If _actualResult Is Nothing Then
            While Threading.Interlocked.CompareExchange(Of IAsyncResult)(_actualResult, Nothing, Nothing) Is Nothing
                If (Environment.ProcessorCount = 1) Then
                    Threading.Thread.Sleep(0)
                Else
                    Threading.Thread.SpinWait(10)
                End If
            End While
        End If
    End Sub

    Public Property ActualResult As IAsyncResult
        Get
            EnsureActualResult()
            Return _actualResult
        End Get
        Set(ByVal value As IAsyncResult)
            Threading.Interlocked.Exchange(_actualResult, value)
            _actualResult = value
        End Set
    End Property

    Public ReadOnly Property AsyncState As Object Implements IAsyncResult.AsyncState
        Get
            EnsureActualResult()
            Return _actualResult.AsyncState
        End Get
    End Property

    Public ReadOnly Property AsyncWaitHandle As System.Threading.WaitHandle Implements IAsyncResult.AsyncWaitHandle
        Get
            EnsureActualResult()
            Return _actualResult.AsyncWaitHandle
        End Get
    End Property

    Friend ReadOnly Property Callback As AsyncCallback
        Get
            Return _callback
        End Get
    End Property

    Public ReadOnly Property CompletedSynchronously As Boolean Implements IAsyncResult.CompletedSynchronously
        Get
            EnsureActualResult()
            Return _actualResult.CompletedSynchronously
        End Get
    End Property

    Friend Sub CallbackHandler(ByVal ar As IAsyncResult)
        Callback.Invoke(Me)
    End Sub

    Public ReadOnly Property IsCompleted As Boolean Implements IAsyncResult.IsCompleted
        Get
            EnsureActualResult()
            Return _actualResult.IsCompleted
        End Get
    End Property

    Public Sub New(ByVal callback As AsyncCallback, ByVal targetObject As TTargetObject)
        _callback = callback
        _targetObject = targetObject
    End Sub

    Public ReadOnly Property TargetObject As TTargetObject
        Get
            Return _targetObject
        End Get
    End Property
End Class
