' Defines an attached Play property that drives AutoPlay on a Blacklight LoadingAnimation from
' XAML. Changes are ignored in design mode.
Imports Blacklight.Controls
Imports System.Windows
Imports System

Public Class LoadingAnimationExtension
    Public Shared ReadOnly PlayProperty As DependencyProperty = _
                           DependencyProperty.RegisterAttached("Play", GetType(Boolean), GetType(LoadingAnimationExtension), _
                                                               New PropertyMetadata(False, New PropertyChangedCallback(AddressOf OnPlayChanged)))
    Private Shared Sub OnPlayChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        If Utils.IsDesignMode Then
            Return
        End If
        Dim x As LoadingAnimation = TryCast(o, LoadingAnimation)
        ' Setting Play on any other element type asserts and throws NotSupportedException.
        If x Is Nothing Then
            Debug.Assert(False)
            Throw New System.NotSupportedException()
        End If

        ' The callback runs only when the value actually changes, so setting False on a fresh
        ' element leaves AutoPlay untouched.
        x.AutoPlay = CType(e.NewValue, Boolean)
    End Sub

    ''' <summary>
    ''' This is the standard attached-property getter used by XAML, and it rejects a null element.
    ''' </summary>
    Public Shared Function GetPlay(ByVal element As DependencyObject) As Boolean
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        Return CType(element.GetValue(PlayProperty), Boolean)
    End Function

    Public Shared Sub SetPlay(ByVal element As DependencyObject, ByVal value As Boolean)
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        element.SetValue(PlayProperty, value)
    End Sub
End Class
