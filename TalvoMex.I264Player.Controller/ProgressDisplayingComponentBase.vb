Imports TalvoMex.I264Player.Common

''' <summary>
''' Base of the components whose transfer progress is shown to the user: the size, speed and
''' amount received, and whether the shown state has changed (Dirty).
''' </summary>
<Serializable()> _
Public MustInherit Class ProgressDisplayingComponentBase
    Inherits LoggableClass
    Implements IDisposable

    Protected disposed As Boolean

    ''' <summary>
    ''' Set when the component's state changed in a way that the display must show again.
    ''' </summary>
    Public Property Dirty As Boolean

    Public MustOverride ReadOnly Property TotalSize As Long

    Public MustOverride ReadOnly Property TransferSpeed As Integer

    Public MustOverride ReadOnly Property ReceivedData As UInt64

    Protected Overridable Sub Dispose(disposing As Boolean)
        disposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
