' Asks the host's IApplicationWindow service to close, minimize, toggle maximized or toggle
' topmost, as chosen by Action, whenever its trigger fires.
Imports System.Windows.Interactivity
Imports System.Windows
Imports System.Linq.Expressions


Public Class ControlWindowStateAction
    Inherits TriggerAction(Of DependencyObject)
    Public Sub New()

    End Sub

    ''' <summary>
    ''' This is a plain CLR property, not a dependency property, so it can be set in XAML but not
    ''' bound. Its default of None makes Invoke do nothing.
    ''' </summary>
    Private _action As WindowStateActions = WindowStateActions.None
    Public Property Action() As WindowStateActions
        Get
            Return _action
        End Get
        Set(ByVal value As WindowStateActions)
            _action = value
        End Set
    End Property

    Protected Overrides Sub Invoke(ByVal o As Object)
        ' The work runs on a later dispatcher pass, so an unlisted Action throws
        ' NotImplementedException there rather than to the trigger.
        Dispatcher.BeginInvoke(
        Sub()
            Dim window = Interop.ServiceManager.GetService(Of TalvoMex.I264Player.Silverlight.InteropContracts.Host.IApplicationWindow)

            Select Case Action
                Case WindowStateActions.None
                Case WindowStateActions.Close
                    window.Close()
                Case WindowStateActions.Minimize
                    window.Minimize()
                Case WindowStateActions.ToggleMaximize
                    window.ToggleMaximized()
                Case WindowStateActions.ToggleTopMost
                    window.ToggleTopMost()
                Case Else
                    Throw New NotImplementedException
            End Select
        End Sub)
    End Sub
End Class
