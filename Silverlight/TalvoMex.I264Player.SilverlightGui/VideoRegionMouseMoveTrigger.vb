' Fires its actions with the mouse position each time the host's IVideoRegionEvent reports
' movement over the video region. The subscription opens on attach and is disposed on detach.
Imports System.Windows.Interactivity, TalvoMex.I264Player.Silverlight.InteropContracts, TalvoMex.I264Player.Silverlight.InteropContracts.Host, TalvoMex.I264Player.Silverlight.InteropContracts.Structures
Imports TalvoMex.I264Player.SilverlightGui.Interop
Imports System
Imports System.Reactive, System.Reactive.Linq

''' <summary>
''' Triggers when the mouse moves through the video region
''' </summary>
Public Class VideoRegionMouseMoveTrigger
    Inherits TriggerBase(Of System.Windows.DependencyObject)

    Private _token As IDisposable

    Protected Overrides Sub OnAttached()
        MyBase.OnAttached()

        ' GetService throws unless the host provider is already set, so attaching requires a ready
        ' ServiceManager.
        Me._token = ServiceManager.GetService(Of IVideoRegionEvent).MouseMove.Subscribe(AddressOf OnEventReceived)
    End Sub
    Protected Overrides Sub OnDetaching()
        ' Disposing the token ends the subscription, so no actions fire after detach.
        Me._token.Dispose()
        Me._token = Nothing

        MyBase.OnDetaching()
    End Sub
    Private Sub OnEventReceived(p As Point)
        ' The reported Point becomes the parameter passed to every action.
        Me.InvokeActions(p)
    End Sub
End Class
