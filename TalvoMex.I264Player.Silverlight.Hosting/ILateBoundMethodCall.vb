''' <summary>
''' Calls made by member name, as DispatchObject forwards them from script. Property accessors
''' are reached under their accessor names, such as get_Volume and set_Volume.
''' </summary>
Public Interface ILateBoundMethodCall
    Function HasMethod(ByVal methodName As String) As Boolean

    ''' <summary>
    ''' Throws MissingMemberException when no member of that name takes args.Length arguments.
    ''' </summary>
    Function InvokeMethod(ByVal methodName As String, ByVal args As Object()) As Object

    ReadOnly Property IsDisposed() As Boolean

    ''' <summary>
    ''' Raised once, when the implementer is disposed. DispatchObject then stops forwarding calls.
    ''' </summary>
    Event Disposed As EventHandler
End Interface
