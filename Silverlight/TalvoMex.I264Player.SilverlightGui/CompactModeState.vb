' Exposes a process-wide compact-mode flag to bindings through the per-instance IsEnabled
' property. Setting the shared IsEnabledInternal raises a shared event. Every instance still alive
' turns that event into a PropertyChanged for IsEnabled, so every bound view refreshes from one
' assignment.
Imports System.Windows.Threading
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media.Animation
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports Microsoft.Expression.Interactivity.Core
Imports System.Windows.Interactivity
Imports System.Windows.Automation.Peers
Imports System.Windows.Automation.Provider

''' <summary>
''' Provide access to Compact Mode settings and commands for UI.
''' </summary>
Public Class CompactModeState
    Implements INotifyPropertyChanged


    Private Shared _isEnabledInternal As Boolean

    Friend Shared Property IsEnabledInternal() As Boolean
        Get
            Return _isEnabledInternal
        End Get
        Set(value As Boolean)
            ' Equal values return early, so a set that changes nothing raises no notification.
            If _isEnabledInternal = value Then
                Return
            End If
            _isEnabledInternal = value
            RaiseEvent IsEnabledInternalChanged(Nothing, EventArgs.Empty)
        End Set
    End Property


    Public ReadOnly Property IsEnabled() As Boolean
        Get
            Return IsEnabledInternal
        End Get
    End Property


    Public Sub New()
        ' The handler captures only this weak reference and itself, not Me, so the shared event
        ' does not keep the instance alive.
        Dim weakSelf As New WeakReference(Me)
        Dim handler As IsEnabledInternalChangedEventHandler = Nothing
        handler = Sub(sender As Object, e As EventArgs)
                      Dim target = TryCast(weakSelf.Target, CompactModeState)
                      If target Is Nothing Then
                          ' After the instance is collected, the next change removes this handler
                          ' from the shared event, so dead instances are pruned lazily.
                          RemoveHandler IsEnabledInternalChanged, handler
                      Else
                          target.RaiseIsEnabledChanged()
                      End If
                  End Sub
        AddHandler IsEnabledInternalChanged, handler
    End Sub

    Private Sub RaiseIsEnabledChanged()
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsEnabled"))
    End Sub

    Private Shared Event IsEnabledInternalChanged(sender As Object, e As EventArgs)
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
