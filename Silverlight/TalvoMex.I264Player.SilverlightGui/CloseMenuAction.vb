' Closes the menu named by MenuId through MenuService.CloseMenu when its trigger fires. With no
' MenuId set it does nothing, and the target control is not used.
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Expression.Interactivity.Core

''' <summary>
''' Provide an interactivity action to close a menu.
''' </summary>
Public Class CloseMenuAction
    Inherits System.Windows.Interactivity.TargetedTriggerAction(Of ContentControl)
    Public Sub New()
    End Sub

    Protected Overrides Sub Invoke(o As Object)
        If MenuId Is Nothing Then
            Return
        End If

        MenuService.CloseMenu(MenuId)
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
