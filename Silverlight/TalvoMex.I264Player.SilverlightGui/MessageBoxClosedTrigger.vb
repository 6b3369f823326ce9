' Provides the event data for a closed message box, which carries the button that closed it. Also
' provides a trigger that listens to the MessageBoxClosed event on a ShowMessageBoxAction and
' fires only when that button equals its Result property. EventTriggerBase subscribes to the event
' named by GetEventName. OnEvent filters first and then hands over to the base, which runs the
' actions.
Imports System.Windows
Imports System.Windows.Interactivity

Public Class MessageBoxClosedEventArgs
    Inherits EventArgs
    ''' <summary>
    ''' Stores the button that closed the box. The value cannot change afterwards.
    ''' </summary>
    Public Sub New(result As MessageBoxButtons)
        _result = result
    End Sub
    Private _result As MessageBoxButtons
    Public ReadOnly Property Result As MessageBoxButtons
        Get
            Return _result
        End Get
    End Property
End Class

Public Class MessageBoxResultTrigger
    Inherits EventTriggerBase(Of ShowMessageBoxAction)

#Region "Result"
    Public Shared ReadOnly ResultProperty As DependencyProperty =
      DependencyProperty.Register("Result", GetType(MessageBoxButtons), GetType(MessageBoxResultTrigger),
        New PropertyMetadata(DependencyProperty.UnsetValue, AddressOf OnResultChanged))
    Private Shared Sub OnResultChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim ctl = DirectCast(o, MessageBoxResultTrigger)
        If ctl IsNot Nothing Then
            ctl.OnResultChanged(CType(e.OldValue, MessageBoxButtons), CType(e.NewValue, MessageBoxButtons))
        End If
    End Sub

    Protected Overridable Sub OnResultChanged(oldValue As MessageBoxButtons, newValue As MessageBoxButtons)
    End Sub

    ''' <summary>
    ''' The button this trigger waits for. Other results pass by without firing.
    ''' </summary>
    Public Property Result() As MessageBoxButtons
        Get
            Return CType(GetValue(ResultProperty), MessageBoxButtons)
        End Get

        Set(value As MessageBoxButtons)
            SetValue(ResultProperty, value)
        End Set
    End Property
#End Region


    Protected Overrides Function GetEventName() As String
        Return "MessageBoxClosed"
    End Function

    ''' <summary>
    ''' The arguments are cast directly, so an event raised with any other EventArgs type throws
    ''' InvalidCastException. If Result is one button and the box closed with another, nothing
    ''' fires.
    ''' </summary>
    Protected Overrides Sub OnEvent(eventArgs As EventArgs)
        If DirectCast(eventArgs, MessageBoxClosedEventArgs).Result = Me.Result Then
            MyBase.OnEvent(eventArgs)
        End If
    End Sub
End Class
