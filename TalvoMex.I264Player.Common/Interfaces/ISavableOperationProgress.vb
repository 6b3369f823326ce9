Namespace Interfaces
    ''' <summary>
    ''' An operation whose result can be saved to a file; SaveComplete reports the file written.
    ''' </summary>
    Public Interface ISavableOperationProgress
        Inherits ICancellableOperationProgress

        Sub StartSave(path As String)

        ReadOnly Property SaveSupported() As Boolean

        Event SaveComplete(sender As Object, e As EventArgs, info As IO.FileInfo)
    End Interface
End Namespace
