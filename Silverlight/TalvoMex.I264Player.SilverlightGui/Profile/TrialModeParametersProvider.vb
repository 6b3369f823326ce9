' Keeps the bindable Parameter dependency property filled with trial mode settings downloaded as
' JSON, and fetches them again on every login and logout. Each refresh first resets Parameter to a
' disabled value. It then sets the downloaded object, or another disabled value if the download
' fails, so an older enabled setting never lingers while a request is pending. Subclasses react to
' changes by overriding OnParameterChanged.
Imports System.Windows

Namespace Profile
    Public Class TrialModeParametersProvider
        Inherits DependencyObject

        Public Shared ReadOnly ParameterProperty As DependencyProperty = _
            DependencyProperty.Register("Parameter", GetType(TrialModeParameters), GetType(TrialModeParametersProvider), _
            New PropertyMetadata(DependencyProperty.UnsetValue, AddressOf OnParameterChanged))

        ''' <summary>
        ''' The shared property-changed callback forwards to the overridable instance method with
        ''' typed old and new values.
        ''' </summary>
        Private Shared Sub OnParameterChanged(ByVal o As System.Windows.DependencyObject, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
            Dim self = DirectCast(o, TrialModeParametersProvider)
            If self IsNot Nothing Then
                self.OnParameterChanged(DirectCast(e.OldValue, TrialModeParameters), DirectCast(e.NewValue, TrialModeParameters))
            End If
        End Sub

        Protected Overridable Sub OnParameterChanged(ByVal oldValue As TrialModeParameters, ByVal newValue As TrialModeParameters)

        End Sub

        Public Property Parameter As TrialModeParameters
            Get
                Return GetValue(ParameterProperty)
            End Get
            Set(ByVal value As TrialModeParameters)
                SetValue(ParameterProperty, value)
            End Set
        End Property

        Public Sub New()
            ' The returned subscription is not kept, so both handlers stay attached to the
            ' singleton's events for as long as it exists; False skips the immediate call because
            ' the next line refreshes anyway.
            SessionManager.Instance.RegisterSessionEventPair(Sub() UpdateParameterAsync(), Sub() UpdateParameterAsync(), False)
            UpdateParameterAsync()
        End Sub

        Public Sub UpdateParameterAsync()
            ' Disables trial mode until the download answers.
            Parameter = New TrialModeParameters With {.Enabled = False}
            ' The current logged-on state is passed along with the URL on every refresh, so the
            ' request reflects the session state at that moment.
            Data.JsonObjectDownloader(Of TrialModeParameters).Download(My.Resources.Urls.TrialModeParameters, SessionManager.Instance.IsLoggedOn) _
                .Subscribe( _
                    Sub(o)
                        Parameter = o
                    End Sub, _
                    Sub(ex)
                        Debug.WriteLine("Failed to get trial mode parameters: {0}", ex)
                        ' Falls back to disabled so that a failed fetch never leaves trial mode
                        ' switched on.
                        Parameter = New TrialModeParameters With {.Enabled = False}
                    End Sub)
        End Sub
    End Class
End Namespace
