' A color picker control that keeps one HSB color and one RGB SelectedColor in step in both
' directions. Dragging on the template's hue bar sets Hue, and dragging on its
' saturation/brightness area sets Saturation and Brightness on the current Hsb object. The
' component-change events of that object then recompute SelectedColor. Writing SelectedColor from
' outside converts it back into a new HsbColor. A guard flag stops the internal write from
' converting back again. Pressing the selected-color display raises ColorSelected.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Namespace Controls
Public Class ColorPicker
    Inherits Control
    Implements INotifyPropertyChanged

#Region "Events"
    ''' <summary>
    ''' Raised only when the left button is pressed on the selected-color display part, not on every
    ''' color change.
    ''' </summary>
    Public Event ColorSelected As EventHandler
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
#End Region

#Region "Private variables"
    ''' <summary>
    ''' Mirrors the Hsb dependency property through OnHsbChanged, so assigning a new HsbColor moves
    ''' the component-change handlers to that object.
    ''' </summary>
    Private WithEvents _hsb As HsbColor
    ''' <summary>
    ''' True only while SelectedColor is being written from Hsb, so OnSelectedColorChanged does not
    ''' rebuild Hsb from the color that was just derived from it.
    ''' </summary>
    Private _updatingSelectedColorFromInternal As Boolean = False

    Private WithEvents _targetPicker As FrameworkElement
    Private WithEvents _huePicker As FrameworkElement
    Private WithEvents _selectedColorDisplay As FrameworkElement

    ''' <summary>
    ''' Drag flags are set on press and cleared on release, and move events update the color only
    ''' while the matching flag is set.
    ''' </summary>
    Private _huePickerMouseButtonDown As Boolean = False
    Private _targetPickerMouseButtonDown As Boolean = False
#End Region

#Region "Dependency properties"
    ''' <summary>
    ''' The NaN default and empty change hooks mean this class itself never reads HueBarWidth or
    ''' SelectedColorBarHeight.
    ''' </summary>
    Public Shared ReadOnly HueBarWidthProperty As DependencyProperty = _
        DependencyProperty.Register( _
            "HueBarWidth", _
            GetType(Double), _
            GetType(ColorPicker), _
            New PropertyMetadata(Double.NaN, New PropertyChangedCallback(AddressOf OnHueBarWidthChanged)) _
        )

    Public Shared ReadOnly SelectedColorBarHeightProperty As DependencyProperty = _
        DependencyProperty.Register( _
            "SelectedColorBarHeight", _
            GetType(Double), _
            GetType(ColorPicker), _
            New PropertyMetadata(Double.NaN, New PropertyChangedCallback(AddressOf OnSelectedColorBarHeightChanged)) _
        )

    ''' <summary>
    ''' The Red default is replaced in the constructor by whatever a fresh HsbColor converts to.
    ''' </summary>
    Public Shared ReadOnly SelectedColorProperty As DependencyProperty = DependencyProperty.Register( _
        "SelectedColor", _
        GetType(Color), _
        GetType(ColorPicker), _
        New PropertyMetadata(Colors.Red, New PropertyChangedCallback(AddressOf OnSelectedColorChanged)) _
    )

    Public Shared ReadOnly HsbProperty As DependencyProperty = DependencyProperty.Register( _
        "Hsb", _
        GetType(HsbColor), _
        GetType(ColorPicker), _
        New PropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf OnHsbChanged)) _
    )
#End Region

    Private Shared Sub OnHsbChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim picker As ColorPicker = CType(o, ColorPicker)
        If Not picker Is Nothing Then
            picker.OnHsbChanged( _
                 CType(e.OldValue, HsbColor), _
                 CType(e.NewValue, HsbColor) _
            )
        End If
    End Sub

    ''' <summary>
    ''' This only re-points the WithEvents field and does not recompute SelectedColor, so
    ''' SetHsbFromColor can assign Hsb without looping back into itself.
    ''' </summary>
    Protected Overridable Sub OnHsbChanged(ByVal oldValue As HsbColor, ByVal newValue As HsbColor)
        _hsb = newValue
    End Sub

#Region "Dependency property CLR accessors"
    Public Property Hsb() As HsbColor
        Get
            Return GetValue(HsbProperty)
        End Get
        Set(ByVal value As HsbColor)
            SetValue(HsbProperty, value)
        End Set
    End Property
#End Region

    Private Shared Sub OnSelectedColorChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim picker As ColorPicker = CType(o, ColorPicker)
        If picker IsNot Nothing Then
            picker.OnSelectedColorChanged( _
                CType(e.OldValue, Color), _
                CType(e.NewValue, Color) _
            )
        End If
    End Sub

    ''' <summary>
    ''' External writes are converted into a new HsbColor, while internal ones skip that step. The
    ''' brush notification fires for both, because SelectedColorBrush is computed and has no change
    ''' callback of its own.
    ''' </summary>
    Protected Overridable Sub OnSelectedColorChanged(ByVal oldValue As Color, ByVal newValue As Color)
        If (Not _updatingSelectedColorFromInternal) Then
            SetHsbFromColor(newValue)
        End If

        OnPropertyChanged("SelectedColorBrush")
    End Sub

#Region "Dependency property CLR accessors"
    ''' <summary>
    ''' Builds a new brush from the current SelectedColor on every read.
    ''' </summary>
    Public ReadOnly Property SelectedColorBrush() As Brush
        Get
            Return New SolidColorBrush(Me.SelectedColor())
        End Get
    End Property

    Public Property SelectedColor() As Color
        Get
            Return GetValue(SelectedColorProperty)
        End Get
        Set(ByVal value As Color)
            SetValue(SelectedColorProperty, value)
        End Set
    End Property
#End Region

    Private Sub UpdateSelectedColor()
        SelectedColor = Hsb.ToColor()
    End Sub

    ''' <summary>
    ''' Converts 0–255 channels to hue in degrees [0, 360), saturation 0–1 and brightness 0–1, then
    ''' replaces Hsb as a whole. For example, (255, 0, 0) gives hue 0, saturation 1 and brightness
    ''' 1.
    ''' </summary>
    Private Sub SetHsbFromColor(ByVal value As Color)
        Dim r As Double = value.R
        Dim g As Double = value.G
        Dim b As Double = value.B

        Dim h As Double
        Dim s As Double
        Dim v As Double

        Dim max As Double = System.Math.Max(r, _
            System.Math.Max(g, b))
        Dim min As Double = System.Math.Min(r, _
            System.Math.Min(g, b))

        Dim delta As Double = max - min

        ' When all channels are equal (gray), hue has no meaning and is set to 0.
        If max > min Then
            ' Green is tested first, so a tie with red such as yellow (255, 255, 0) gives
            ' (0-255)/255*60+120 = 60. When red is the maximum and blue exceeds green, the result
            ' wraps into 300–360: (255, 0, 128) gives -128/255*60+360 ≈ 329.9.
            If g = max Then
                h = (b - r) / delta * 60.0 + 120.0
            ElseIf b = max Then
                h = (r - g) / delta * 60.0 + 240.0
            ElseIf b > g Then
                h = (g - b) / delta * 60.0 + 360.0
            Else
                h = (g - b) / delta * 60.0
            End If

            If h < 0.0 Then
                h = h + 360.0
            End If
        Else
            h = 0.0
        End If

        ' For black, max is 0, so saturation is forced to 0 instead of dividing by zero.
        If max > 0.0 Then
            s = delta / max
        Else
            s = 0.0
        End If

        ' Brightness is the largest channel scaled to 0–1, so (128, 64, 0) gives about 0.502.
        v = max / 255.0

        Hsb = New HsbColor(h, s, v)
    End Sub

    Private Shared Sub OnSelectedColorBarHeightChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim picker As ColorPicker = CType(o, ColorPicker)
        If picker IsNot Nothing Then
            picker.OnSelectedColorBarHeightChanged( _
                CType(e.OldValue, Double), _
                CType(e.NewValue, Double) _
            )
        End If
    End Sub

    Protected Overridable Sub OnSelectedColorBarHeightChanged(ByVal oldValue As Double, ByVal newValue As Double)
    End Sub

    Public Property SelectedColorBarHeight() As Double
        Get
            Return GetValue(SelectedColorBarHeightProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(SelectedColorBarHeightProperty, value)
        End Set
    End Property

    Private Shared Sub OnHueBarWidthChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim picker As ColorPicker = CType(o, ColorPicker)
        If picker IsNot Nothing Then
            picker.OnHueBarWidthChanged( _
                CType(e.OldValue, Double), _
                CType(e.NewValue, Double) _
            )
        End If
    End Sub

    Protected Overridable Sub OnHueBarWidthChanged(ByVal oldValue As Double, ByVal newValue As Double)

    End Sub

    Public Property HueBarWidth() As Double
        Get
            Return GetValue(HueBarWidthProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(HueBarWidthProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Hsb must be assigned first so _hsb is hooked up before its color is pushed into
    ''' SelectedColor under the guard.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Me.DefaultStyleKey = GetType(ColorPicker)

        Hsb = New HsbColor()
        UpdateSelectedColorInternal()
    End Sub

    Private Sub UpdateSelectedColorInternal()
        _updatingSelectedColorFromInternal = True
        UpdateSelectedColor()
        _updatingSelectedColorFromInternal = False
    End Sub

    ''' <summary>
    ''' One handler serves all three components, so any edit to the current Hsb object, including
    ''' mouse drags, recomputes SelectedColor.
    ''' </summary>
    Private Sub _hsb_ComponentChanged(ByVal sender As Object, ByVal e As EventArgs) Handles _hsb.SaturationChanged, _hsb.HueChanged, _hsb.BrightnessChanged
        UpdateSelectedColorInternal()
    End Sub

    ''' <summary>
    ''' Assigning the WithEvents fields attaches the mouse handlers to the named template parts. A
    ''' missing SelectedColorDisplay only means ColorSelected is never raised.
    ''' </summary>
    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()

        _selectedColorDisplay = TryCast(GetTemplateChild("SelectedColorDisplay"), FrameworkElement)
        _huePicker = TryCast(GetTemplateChild("HuePicker"), FrameworkElement)
        _targetPicker = TryCast(GetTemplateChild("TargetPicker"), FrameworkElement)

        Debug.Assert(_huePicker IsNot Nothing)
        Debug.Assert(_targetPicker IsNot Nothing)
    End Sub

    Private Sub OnPropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    Private Sub _selectedColorDisplay_MouseLeftButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles _selectedColorDisplay.MouseLeftButtonDown
        RaiseEvent ColorSelected(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Divides value by reference, clamps the ratio to 0–1 and writes it to the given property. For
    ''' example, X=150 on a width of 100 gives 1.5, stored as 1, and X=-20 gives 0.
    ''' </summary>
    Private Sub SetRatioValue(ByVal value As Double, ByVal reference As Double, ByVal target As DependencyObject, ByVal prop As DependencyProperty)
        If target Is Nothing Then
            Throw New ArgumentNullException("target", "target is nothing.")
        End If

        If prop Is Nothing Then
            Throw New ArgumentNullException("prop", "prop is nothing.")
        End If

        Dim ratio As Double = System.Math.Max(0.0, System.Math.Min(1.0, value / reference))

        target.SetValue(prop, ratio)
    End Sub

    Private Sub _huePicker_MouseLeftButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles _huePicker.MouseLeftButtonDown
        ' Capturing the mouse keeps move and release events coming while the drag leaves the bar.
        CType(sender, UIElement).CaptureMouse()
        _huePickerMouseButtonDown = True

        UpdateHueFromMousePosition(e)
    End Sub

    Private Sub _huePicker_MouseLeftButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles _huePicker.MouseLeftButtonUp
        CType(sender, UIElement).ReleaseMouseCapture()
        _huePickerMouseButtonDown = False
    End Sub

    Private Sub UpdateHueFromMousePosition(ByVal e As MouseEventArgs)
        Dim pos As Point = e.GetSafePosition(_huePicker)

        ' The top of the bar maps to hue 0 and the bottom to 360. For example, Y=50 on a 200-high
        ' bar gives 90.
        Hsb.Hue = System.Math.Max(0.0, System.Math.Min(360.0, pos.Y / _huePicker.ActualHeight * 360.0))
    End Sub

    Private Sub _huePicker_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles _huePicker.MouseMove
        If _huePickerMouseButtonDown Then
            UpdateHueFromMousePosition(e)
        End If
    End Sub

    Private Sub _targetPicker_MouseLeftButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles _targetPicker.MouseLeftButtonDown
        ' Capture is taken here for the same reason as on the hue bar.
        CType(sender, UIElement).CaptureMouse()
        _targetPickerMouseButtonDown = True

        UpdateSaturationAndBrightnessFromMousePosition(e)
    End Sub

    Private Sub _targetPicker_MouseLeftButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles _targetPicker.MouseLeftButtonUp
        CType(sender, UIElement).ReleaseMouseCapture()
        _targetPickerMouseButtonDown = False
    End Sub

    Private Sub _targetPicker_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles _targetPicker.MouseMove
        If (_targetPickerMouseButtonDown) Then
            UpdateSaturationAndBrightnessFromMousePosition(e)
        End If
    End Sub

    Private Sub UpdateSaturationAndBrightnessFromMousePosition(ByVal e As MouseEventArgs)
        Dim pos As Point = e.GetSafePosition(_targetPicker)

        ' Saturation grows from left to right. Brightness is measured from the bottom, so with a
        ' height of 100, Y=25 gives (100-25)/100 = 0.75.
        SetRatioValue(pos.X, _targetPicker.ActualWidth, Hsb, HsbColor.SaturationProperty)
        SetRatioValue(_targetPicker.ActualHeight - pos.Y, _targetPicker.ActualHeight, Hsb, HsbColor.BrightnessProperty)
    End Sub
End Class
End Namespace
