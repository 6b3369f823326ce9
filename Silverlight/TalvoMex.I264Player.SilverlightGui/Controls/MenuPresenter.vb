' Implements a templated content control that hosts a menu and adds a return button taken from its
' control template. OnApplyTemplate finds the template part named ReturnButton and stores it in a
' WithEvents field, so its Click handler is wired automatically. A click passes MenuId to
' MenuService.ReturnToPreviousLevel. Two style dependency properties send their changes through
' shared callbacks to overridable instance hooks that subclasses can extend.
Imports System.Windows.Controls
Imports System.Windows

Namespace Controls
	<TemplatePart(Name:="ReturnButton", Type:=GetType(Button))> _
	Public Class MenuPresenter
		Inherits ContentControl
		Private WithEvents _returnButton As Button
		Public Shared ReadOnly ReturnButtonStyleProperty As DependencyProperty = DependencyProperty.Register("ReturnButtonStyle", GetType(Style), GetType(MenuPresenter), New PropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf OnReturnButtonStyleChanged)))
		Public Shared ReadOnly ScrollViewerStyleProperty As DependencyProperty = DependencyProperty.Register("ScrollViewerStyle", GetType(Style), GetType(MenuPresenter), New PropertyMetadata(DependencyProperty.UnsetValue, New PropertyChangedCallback(AddressOf OnScrollViewerStyleChanged)))
		Public Property MenuId As String
		Public Property MenuSource As DependencyObject
		Public Overrides Sub OnApplyTemplate()
			MyBase.OnApplyTemplate()
			' TryCast leaves the field Nothing when the template has no Button named ReturnButton;
			' assigning the WithEvents field moves the Click handler to the new button.
			_returnButton = TryCast(Me.GetTemplateChild("ReturnButton"), Button)
		End Sub

		Private Sub _returnButton_Click(sender As Object, e As RoutedEventArgs) Handles _returnButton.Click
			' _menuId is the backing field of the MenuId auto-property, because Visual Basic names
			' are case-insensitive.
			MenuService.ReturnToPreviousLevel(_menuId)
		End Sub
		Public Sub New()
			' Makes the default style defined for MenuPresenter supply its template.
			Me.DefaultStyleKey = GetType(MenuPresenter)
		End Sub

		Private Shared Sub OnReturnButtonStyleChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
			Dim controlMenuPresenter As MenuPresenter = CType(o, MenuPresenter)
			If controlMenuPresenter IsNot Nothing Then
				controlMenuPresenter.OnReturnButtonStyleChanged(CType(e.OldValue, Style), CType(e.NewValue, Style))
			End If
		End Sub
		''' <summary>
		''' Empty hook; override it to react when the return button style changes.
		''' </summary>
		Protected Overridable Sub OnReturnButtonStyleChanged(oldValue As Style, newValue As Style)
		End Sub

		Public Property ReturnButtonStyle As Style
			Get
				Return GetValue(ReturnButtonStyleProperty)
			End Get
			Set(value As Style)
				SetValue(ReturnButtonStyleProperty, value)
			End Set
		End Property

		Public Property ScrollViewerStyle As Style
			Get
				Return GetValue(ScrollViewerStyleProperty)
			End Get
			Set(value As Style)
				SetValue(ScrollViewerStyleProperty, value)
			End Set
		End Property

		Private Shared Sub OnScrollViewerStyleChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
			Dim controlMenuPresenter As MenuPresenter = CType(o, MenuPresenter)
			If controlMenuPresenter IsNot Nothing Then
				controlMenuPresenter.OnScrollViewerStyleChanged(CType(e.OldValue, Style), CType(e.NewValue, Style))
			End If
		End Sub
		Protected Overridable Sub OnScrollViewerStyleChanged(oldValue As Style, newValue As Style)
		End Sub
	End Class
End Namespace
