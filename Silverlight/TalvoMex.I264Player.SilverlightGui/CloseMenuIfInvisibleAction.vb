' Closes the menu named by MenuId through MenuService.CloseMenu when fired while the target
' control is collapsed. By default it sits on a PropertyChangedTrigger for Visibility, so it runs
' on every visibility change; with no MenuId set it does nothing.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Interactivity

''' <summary>
''' Close a menu when the target control is invisible.
''' </summary>
<DefaultTrigger(GetType(CloseMenuIfInvisibleAction), GetType(PropertyChangedTrigger), "Visibility")> _
Public Class CloseMenuIfInvisibleAction
    Inherits System.Windows.Interactivity.TargetedTriggerAction(Of ContentControl)
    Public Sub New()
    End Sub

    Protected Overrides Sub Invoke(o As Object)
        If MenuId Is Nothing Then
            Return
        End If

        ' Only Collapsed closes the menu; a change to Visible leaves it open.
        If Target.Visibility = Visibility.Collapsed Then
            MenuService.CloseMenu(MenuId)
        End If
    End Sub

    Private _menuId As String
    Public Property MenuId() As String
        Get
            Return _menuId
        End Get
        Set(value As String)
            _menuId = value
        End Set
    End Property
End Class
