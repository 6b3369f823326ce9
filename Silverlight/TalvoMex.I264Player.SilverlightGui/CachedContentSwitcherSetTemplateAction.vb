' Sets a DataTemplate on the target ContentControl through
' CachedContentSwitcher.SetContentTemplate each time its trigger fires. Through the
' ContentProperty attribute, the template can be written as the XAML content of the action. The
' TargetedTriggerAction base chooses the target, defaulting to the associated object.
' OnTemplateChanged is an empty hook for subclasses.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports Microsoft.Expression.Interactivity.Core
Imports System.Windows.Interactivity

''' <summary>
''' Provide an interactivity action to set content template for a CachedContentSwitcher control.
''' </summary>
<ContentProperty("Template")> _
Public Class CachedContentSwitcherSetTemplateAction
    Inherits TargetedTriggerAction(Of ContentControl)
    Public Shared ReadOnly TemplateProperty As DependencyProperty

    Shared Sub New()
        TemplateProperty = DependencyProperty.Register("Template", GetType(DataTemplate), GetType(CachedContentSwitcherSetTemplateAction), New PropertyMetadata(DependencyProperty.UnsetValue, AddressOf OnTemplateChanged))
    End Sub

    Private Shared Sub OnTemplateChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim w As CachedContentSwitcherSetTemplateAction = DirectCast(o, CachedContentSwitcherSetTemplateAction)

        If w IsNot Nothing Then
            w.OnTemplateChanged(DirectCast(e.OldValue, DataTemplate), DirectCast(e.NewValue, DataTemplate))
        End If
    End Sub

    Protected Overridable Sub OnTemplateChanged(oldValue As DataTemplate, newValue As DataTemplate)
    End Sub

    Public Property Template() As DataTemplate
        Get
            Return DirectCast(GetValue(TemplateProperty), DataTemplate)
        End Get
        Set
            SetValue(TemplateProperty, Value)
        End Set
    End Property

    Protected Overrides Sub Invoke(parameter As Object)
        ' Template is read at invoke time, so the value current at each firing is passed on.
        CachedContentSwitcher.SetContentTemplate(Target, Template)
    End Sub
End Class
