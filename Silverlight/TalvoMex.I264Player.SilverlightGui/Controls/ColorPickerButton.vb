' A compact button that expands in place into a ColorPicker. IsExpanded decides which of the two
' template parts is visible. Pressing the select button expands the control and gives it focus.
' Picking a color, or focus moving to something outside the control while no press is in progress,
' collapses it again. Mouse releases on the control and on both parts return focus here, so a
' later click elsewhere produces the LostFocus that closes it.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Namespace Controls
Public Class ColorPickerButton
    Inherits Control

    Private WithEvents _colorPicker As ColorPicker
    Private WithEvents _selectButton As FrameworkElement
    ''' <summary>
    ''' Kept untyped and read only by IsMyChild, which treats it as a Panel when it is one.
    ''' </summary>
    Private _layoutRoot As Object

    ''' <summary>
    ''' Set by a left press that reaches this control and cleared by any release, so LostFocus does
    ''' not collapse the picker in the middle of a click.
    ''' </summary>
    Private _isMouseDown As Boolean

    Public Shared ReadOnly SelectedColorProperty As DependencyProperty = DependencyProperty.Register( _
        "SelectedColor", _
        GetType(Color), _
        GetType(ColorPickerButton), _
        New PropertyMetadata(Colors.Black, New PropertyChangedCallback(AddressOf OnSelectedColorChanged)) _
    )

    Public Shared ReadOnly DefaultHeightProperty As DependencyProperty = _
        DependencyProperty.Register( _
            "DefaultHeight", _
            GetType(Double), _
            GetType(ColorPickerButton), _
            New PropertyMetadata(Double.NaN, New PropertyChangedCallback(AddressOf OnDefaultHeightChanged)) _
        )

    Public Shared ReadOnly ExpandedHeightProperty As DependencyProperty = _
        DependencyProperty.Register( _
            "ExpandedHeight", _
            GetType(Double), _
            GetType(ColorPickerButton), _
            New PropertyMetadata(Double.NaN, New PropertyChangedCallback(AddressOf OnExpandedHeightChanged)) _
        )

    Public Shared ReadOnly IsExpandedProperty As DependencyProperty = _
        DependencyProperty.Register( _
            "IsExpanded", _
            GetType(Boolean), _
            GetType(ColorPickerButton), _
            New PropertyMetadata(False, New PropertyChangedCallback(AddressOf OnIsExpandedChanged)) _
        )

    ''' <summary>
    ''' Either part may be missing. UpdateVisibility runs at once because IsExpanded may have been
    ''' set before the template existed.
    ''' </summary>
    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()

        _colorPicker = TryCast(GetTemplateChild("ColorPicker"), ColorPicker)
        _selectButton = TryCast(GetTemplateChild("SelectButton"), FrameworkElement)
        _layoutRoot = GetTemplateChild("LayoutRoot")
        UpdateVisibility()
    End Sub

    ''' <summary>
    ''' Shows exactly one of the two parts. The null checks allow this to run from the IsExpanded
    ''' callback before the template is applied.
    ''' </summary>
    Private Sub UpdateVisibility()
        If (IsExpanded) Then
            If (Not _colorPicker Is Nothing) Then
                _colorPicker.Visibility = Visibility.Visible
            End If

            If (Not _selectButton Is Nothing) Then
                _selectButton.Visibility = Visibility.Collapsed
            End If
        Else
            If (Not _colorPicker Is Nothing) Then
                _colorPicker.Visibility = Visibility.Collapsed
            End If

            If (Not _selectButton Is Nothing) Then
                _selectButton.Visibility = Visibility.Visible
            End If
        End If
    End Sub

    Private Shared Sub OnIsExpandedChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim picker As ColorPickerButton = CType(o, ColorPickerButton)
        If picker IsNot Nothing Then
            picker.OnIsExpandedChanged( _
                CType(e.OldValue, Boolean), _
                CType(e.NewValue, Boolean) _
            )
        End If
    End Sub

    Protected Overridable Sub OnIsExpandedChanged(ByVal oldValue As Boolean, ByVal newValue As Boolean)
        UpdateVisibility()
    End Sub

    Public Property IsExpanded() As Boolean
        Get
            Return GetValue(IsExpandedProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsExpandedProperty, value)
        End Set
    End Property

    Private Shared Sub OnExpandedHeightChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim picker As ColorPickerButton = CType(o, ColorPickerButton)
        If picker IsNot Nothing Then
            picker.OnExpandedHeightChanged( _
                CType(e.OldValue, Double), _
                CType(e.NewValue, Double) _
            )
        End If
    End Sub

    ''' <summary>
    ''' This hook, and the DefaultHeight and SelectedColor hooks below, do nothing in this class.
    ''' </summary>
    Protected Overridable Sub OnExpandedHeightChanged(ByVal oldValue As Double, ByVal newValue As Double)

    End Sub

    Public Property ExpandedHeight() As Double
        Get
            Return GetValue(ExpandedHeightProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(ExpandedHeightProperty, value)
        End Set
    End Property

    Private Shared Sub OnDefaultHeightChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim picker As ColorPickerButton = CType(o, ColorPickerButton)
        If picker IsNot Nothing Then
            picker.OnDefaultHeightChanged( _
                CType(e.OldValue, Double), _
                CType(e.NewValue, Double) _
            )
        End If
    End Sub

    Protected Overridable Sub OnDefaultHeightChanged(ByVal oldValue As Double, ByVal newValue As Double)

    End Sub

    Public Property DefaultHeight() As Double
        Get
            Return GetValue(DefaultHeightProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(DefaultHeightProperty, value)
        End Set
    End Property

    Private Shared Sub OnSelectedColorChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim picker As ColorPickerButton = CType(o, ColorPickerButton)
        If picker IsNot Nothing Then
            picker.OnSelectedColorChanged( _
                CType(e.OldValue, Color), _
                CType(e.NewValue, Color) _
            )
        End If
    End Sub

    Protected Overridable Sub OnSelectedColorChanged(ByVal oldValue As Color, ByVal newValue As Color)

    End Sub

    ''' <summary>
    ''' Nothing in this class copies this value to or from the inner ColorPicker's SelectedColor.
    ''' </summary>
    Public Property SelectedColor() As Color
        Get
            Return GetValue(SelectedColorProperty)
        End Get
        Set(ByVal value As Color)
            SetValue(SelectedColorProperty, value)
        End Set
    End Property

    Public Sub New()
        MyBase.New()

        Me.DefaultStyleKey = GetType(ColorPickerButton)
    End Sub

    ''' <summary>
    ''' Choosing a color in the inner picker closes it.
    ''' </summary>
    Private Sub _colorPicker_ColorSelected(ByVal sender As Object, ByVal e As EventArgs) Handles _colorPicker.ColorSelected
        IsExpanded = False
    End Sub

    Private Sub _selectButton_MouseLeftButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles _selectButton.MouseLeftButtonDown
        ' Taking focus here is what later allows LostFocus to collapse the picker.
        IsExpanded = True
        Me.Focus()

        ' Marking the press handled stops it from bubbling to this control's own
        ' MouseLeftButtonDown handler, so _isMouseDown stays false for this click.
        e.Handled = True
    End Sub

    '' <summary>
    '' Gets a value indicating whether or not an object is a (nested) child of this picker
    '' </summary>
    Private Function IsMyChild(ByVal obj As DependencyObject) As Boolean
        ' Walks up the visual tree from obj. It returns True on reaching this control, the layout
        ' root, or a direct child of the layout root when that root is a Panel. It returns False
        ' when obj is Nothing or the chain runs out.
        Dim panel As Panel = TryCast(_layoutRoot, Panel)

        While obj IsNot Nothing
            If obj Is Me OrElse obj Is _layoutRoot Then
                Return True
            End If

            If panel IsNot Nothing AndAlso panel.Children.Contains(obj) Then
                Return True
            End If

            obj = VisualTreeHelper.GetParent(obj)
        End While

        Return False
    End Function

    Private Sub ColorPickerButton_LostFocus(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.LostFocus
        ' FocusManager reports the element that now holds focus, which may be Nothing.
        Dim target = FocusManager.GetFocusedElement
        ' Collapses only when focus went outside this control and its template and no press is in
        ' progress.
        If Not _isMouseDown AndAlso Not IsMyChild(TryCast(target, DependencyObject)) Then
            IsExpanded = False
        End If
    End Sub

    Private Sub ColorPickerButton_MouseLeftButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        _isMouseDown = True
    End Sub

    ''' <summary>
    ''' Handled for this control and both parts, so focus comes back here and the press flag is
    ''' cleared wherever the button is released.
    ''' </summary>
    Private Sub ColorPickerButton_MouseLeftButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles Me.MouseLeftButtonUp, _colorPicker.MouseLeftButtonUp, _selectButton.MouseLeftButtonUp
        Me.Focus()
        _isMouseDown = False
    End Sub
End Class
End Namespace
