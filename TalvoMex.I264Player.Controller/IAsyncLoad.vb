''' <summary>
''' Contract for work started by BeginLoad whose outcome is reported through the LoadComplete event.
''' </summary>
Interface IAsyncLoad
    Event LoadComplete As EventHandler(Of OperationResultEventArgs)
    Sub BeginLoad()
End Interface
