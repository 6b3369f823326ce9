Namespace Interfaces.Components
    Public Interface IPlayerFrontEnd
        Inherits IDisposable

        ''' <summary>
        ''' Raised when the front end closes.
        ''' </summary>
        Event Closed As EventHandler

        ''' <summary>
        ''' The front end receives the controller it works through here.
        ''' </summary>
        Sub Initialize(services As IPlayerController)
    End Interface
End Namespace
