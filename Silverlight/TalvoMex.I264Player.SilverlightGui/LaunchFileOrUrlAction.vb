' Trigger action that passes the FileOrUrl string to LaunchFileOrUrl on the inherited Service of
' type IMiscServices. The string is handed over unchanged and the trigger parameter is ignored.
' FileOrUrl is a dependency property so it can be bound, and its change hook is empty.
Imports System.Windows
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Host

Public Class LaunchFileOrUrlAction
    Inherits InteropAction(Of IMiscServices)

    Public Shared ReadOnly FileOrUrlProperty As DependencyProperty =
      DependencyProperty.Register("FileOrUrl", GetType(String), GetType(LaunchFileOrUrlAction),
        New PropertyMetadata(DependencyProperty.UnsetValue, AddressOf OnFileOrUrlChanged))

    Private Shared Sub OnFileOrUrlChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim ctl = DirectCast(o, LaunchFileOrUrlAction)
        If ctl IsNot Nothing Then
            ctl.OnFileOrUrlChanged(CStr(e.OldValue), CStr(e.NewValue))
        End If
    End Sub

    ''' <summary>
    ''' Empty hook that subclasses can override to react when FileOrUrl changes.
    ''' </summary>
    Protected Overridable Sub OnFileOrUrlChanged(oldValue As String, newValue As String)
    End Sub

    Public Property FileOrUrl() As String
        Get
            Return CType(GetValue(FileOrUrlProperty), String)
        End Get

        Set(value As String)
            SetValue(FileOrUrlProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Reads FileOrUrl at invoke time, so the latest bound value is used.
    ''' </summary>
    Protected Overrides Sub Invoke(parameter As Object)
        Service.LaunchFileOrUrl(FileOrUrl)
    End Sub
End Class
