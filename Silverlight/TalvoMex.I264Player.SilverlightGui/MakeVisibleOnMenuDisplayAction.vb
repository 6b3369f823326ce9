' Makes a collapsed target ContentControl visible when a menu opens in the associated element, and
' collapses it again on close. It only collapses the target if this action was what made it
' visible. The default trigger is MenuChangedTrigger. A non-null SourceObject in its arguments
' means open, and null means close.
Imports System.Windows
Imports System.Windows.Interactivity
Imports System.Windows.Controls

<DefaultTrigger(GetType(MakeVisibleOnMenuDisplayAction), GetType(MenuChangedTrigger))>
Public Class MakeVisibleOnMenuDisplayAction
    Inherits TargetedTriggerAction(Of ContentControl)

    ''' <summary>
    ''' Set only when this action showed the target, so a target that was already visible is never
    ''' hidden on close.
    ''' </summary>
    Private _hideOnMenuClose As Boolean

    Protected Overrides Sub Invoke(parameter As Object)
        Dim e = TryCast(parameter, MenuChangedEventArgs)
        If e Is Nothing Then
            Debug.Assert(False, "MakeVisibleOnMenuDisplayAction must be triggered by MenuChangedTrigger.")
            Return
        End If

        If Target Is Nothing Then
            Return
        End If

        ' Only menu changes whose container is the associated object count, even if the trigger
        ' passes on broader changes.
        If e.Container IsNot AssociatedObject Then
            Return
        End If

        If e.SourceObject IsNot Nothing AndAlso Target.Visibility = Visibility.Collapsed Then
            _hideOnMenuClose = True
            Target.Visibility = Visibility.Visible
        ElseIf e.SourceObject Is Nothing AndAlso _hideOnMenuClose Then
            _hideOnMenuClose = False
            Target.Visibility = Visibility.Collapsed
        End If
    End Sub
End Class
