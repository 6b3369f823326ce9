''' <summary>
''' Carries the player state before and after a transition to handlers of a state change; both
''' values are fixed at construction.
''' </summary>
Public Class PlayerCoreStateChangedEventArgs
    Inherits EventArgs
    Private _oldState As Silverlight.InteropContracts.PlayerState
    Private _newState As Silverlight.InteropContracts.PlayerState

    ''' <summary>
    ''' Both states are stored as given, with no check that they differ.
    ''' </summary>
    Sub New(oldState As Silverlight.InteropContracts.PlayerState, newState As Silverlight.InteropContracts.PlayerState)
        _oldState = oldState
        _newState = newState
    End Sub

    Public ReadOnly Property OldState As Silverlight.InteropContracts.PlayerState
        Get
            Return _oldState
        End Get
    End Property

    Public ReadOnly Property NewState As Silverlight.InteropContracts.PlayerState
        Get
            Return _newState
        End Get
    End Property
End Class
