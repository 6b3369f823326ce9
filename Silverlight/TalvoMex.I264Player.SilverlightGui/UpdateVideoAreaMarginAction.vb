' Trigger action that asks the page's view model to recompute the video area margin. It can first
' force a layout pass, controlled by the Forced dependency property.
Imports System
Imports System.Windows

Public Class UpdateVideoAreaMarginAction : Inherits PlayerPageAction

    Public Shared ReadOnly ForcedProperty As DependencyProperty =
        DependencyProperty.Register("Forced", GetType(Boolean), GetType(UpdateVideoAreaMarginAction), _
            New PropertyMetadata(False, AddressOf OnForcedChanged))

    ''' <summary>
    ''' Forwards the old and new values to the overridable instance hook, which is empty here.
    ''' </summary>
    Private Shared Sub OnForcedChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim a = DirectCast(o, UpdateVideoAreaMarginAction)
        If (a IsNot Nothing) Then
            a.OnForcedChanged(CBool(e.OldValue), CBool(e.NewValue))
        End If
    End Sub

    Protected Overridable Sub OnForcedChanged(ByVal oldValue As Boolean, ByVal newValue As Boolean)
    End Sub

    Public Property Forced() As Boolean
        Get
            Return CBool(GetValue(ForcedProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(ForcedProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Does nothing in the designer or before the page has a view model. With Forced set,
    ''' Page.UpdateLayout runs first, so the margin is computed after layout is refreshed.
    ''' </summary>
    Protected Overrides Sub Invoke(ByVal parameter As Object)
        If (Utils.IsDesignMode) Then
            Return
        End If

        If (Page.ViewModel Is Nothing) Then
            Return
        End If

        If (Forced) Then
            Page.UpdateLayout()
        End If

        Page.ViewModel.UpdateVideoAreaMargin()
    End Sub
End Class
