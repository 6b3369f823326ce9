' Extends the standard slider so that a click on either side of the track jumps the value to the
' clicked point, and so that the thumb's drag events become public events of the slider.
' OnApplyTemplate looks up three named template parts. Because the fields are WithEvents,
' assigning them attaches the track and thumb handlers, so those handlers only run once a template
' has been applied. Several extra dependency properties expose sizes for styling, each with an
' empty overridable change hook.
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Input

Public Class CustomizableSlider
    Inherits Slider

    ''' <summary>
    ''' Template parts held WithEvents: assigning a new element moves the Handles subscriptions to
    ''' it, and Nothing leaves that part unhandled.
    ''' </summary>
    Private WithEvents _thumb As Primitives.Thumb
    Private WithEvents _leftTrack As FrameworkElement
    Private WithEvents _rightTrack As FrameworkElement

    ' Note: These events are defined and raised here because the Slider version
    ' is private in the Silverlight framework.
    Public Shadows Event DragStarted As Primitives.DragStartedEventHandler
    Public Shadows Event DragDelta As Primitives.DragDeltaEventHandler
    Public Shadows Event DragCompleted As Primitives.DragCompletedEventHandler

    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()

        ' TryCast leaves a field at Nothing when the template lacks the named part or it has
        ' another type, rather than failing.
        _thumb = TryCast(Me.GetTemplateChild("HorizontalThumb"), Primitives.Thumb)
        _leftTrack = TryCast(Me.GetTemplateChild("LeftTrack"), FrameworkElement)
        _rightTrack = TryCast(Me.GetTemplateChild("RightTrack"), FrameworkElement)
    End Sub

    ''' <summary>
    ''' One handler serves both track halves, because the new value depends only on the click
    ''' position, not on which half was hit.
    ''' </summary>
    Private Sub _leftTrack_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) _
        Handles _leftTrack.MouseLeftButtonDown, _rightTrack.MouseLeftButtonDown

        If Not IsMoveToPointEnabled Then Return

        Dim mousePos As Point = e.GetSafePosition(Me)

        Dim newValue As Double, zoom As Double
        Dim thumbActualWidth As Double = If(_thumb Is Nothing, 0, _thumb.ActualWidth)

        ' The thumb's centre can only travel over the width minus one thumb width, so that span is
        ' the scale of the mapping.
        zoom = Me.ActualWidth - thumbActualWidth
        ' The click is shifted by half a thumb so that a click lands on the thumb's centre.
        ' Example: width 215, thumb 15, range 0 to 100, click at 107.5 gives (107.5-7.5)/200*100+0
        ' = 50. Clicks within half a thumb of either end give values past Minimum or Maximum here.
        newValue = (mousePos.X - thumbActualWidth / 2) / zoom * (Maximum - Minimum) + Minimum
        ' Mirrors the value within the range: with 0 to 100, a computed 30 becomes 70.
        If Me.IsDirectionReversed Then newValue = Maximum - newValue + Minimum

        ' do nothing to DragStarted, etc events. _thumb. can handle it
        Me.Value = newValue
    End Sub

    ''' <summary>
    ''' The thumb's events are re-raised with the slider as sender and the thumb's own event
    ''' arguments passed through unchanged.
    ''' </summary>
    Private Sub _thumb_DragCompleted(sender As Object, e As Primitives.DragCompletedEventArgs) Handles _thumb.DragCompleted
        RaiseEvent DragCompleted(Me, e)
    End Sub

    Private Sub _thumb_DragDelta(sender As Object, e As Primitives.DragDeltaEventArgs) Handles _thumb.DragDelta
        RaiseEvent DragDelta(Me, e)
    End Sub

    Private Sub _thumb_DragStarted(sender As Object, e As Primitives.DragStartedEventArgs) Handles _thumb.DragStarted
        RaiseEvent DragStarted(Me, e)
    End Sub

    Public Property IsMoveToPointEnabled() As Boolean
        Get
            Return CBool(GetValue(IsMoveToPointEnabledProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsMoveToPointEnabledProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Defaults to True, so a track click moves the value unless this is switched off.
    ''' </summary>
    Public Shared ReadOnly IsMoveToPointEnabledProperty As DependencyProperty =
         DependencyProperty.Register(
             "IsMoveToPointEnabled",
             GetType(Boolean),
             GetType(CustomizableSlider),
             New PropertyMetadata(True, AddressOf OnIsMoveToPointEnabledChanged))

    ''' <summary>
    ''' CType fails on a non-slider object, so the Nothing check only guards a missing target; the
    ''' same pattern is repeated for each property below.
    ''' </summary>
    Private Shared Sub OnIsMoveToPointEnabledChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim Slider As CustomizableSlider = CType(o, CustomizableSlider)
        If Slider IsNot Nothing Then Slider.OnIsMoveToPointEnabledChanged(CBool(e.OldValue), CBool(e.NewValue))
    End Sub

    Protected Overridable Sub OnIsMoveToPointEnabledChanged(oldValue As Boolean, newValue As Boolean)
        ' -- nothing 
    End Sub

    ' Expose thimb size so as to control the control manually
    Public Property ThumbWidth() As Double
        Get
            Return CDbl(GetValue(ThumbWidthProperty))
        End Get
        Set(value As Double)
            SetValue(ThumbWidthProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The thumb size properties default to 15. Nothing in this class reads them, and the
    ''' drag-to-point calculation uses the thumb's ActualWidth instead of ThumbWidth.
    ''' </summary>
    Public Shared ReadOnly ThumbWidthProperty As DependencyProperty =
         DependencyProperty.Register(
             "ThumbWidth",
             GetType(Double),
             GetType(CustomizableSlider),
             New PropertyMetadata(15.0, AddressOf OnThumbWidthChanged))

    Private Shared Sub OnThumbWidthChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim Slider As CustomizableSlider = CType(o, CustomizableSlider)
        If Slider IsNot Nothing Then Slider.OnThumbWidthChanged(CDbl(e.OldValue), CDbl(e.NewValue))
    End Sub

    Protected Overridable Sub OnThumbWidthChanged(oldValue As Double, newValue As Double)
        ' -- nothing 
    End Sub

    Public Property ThumbHeight() As Double
        Get
            Return CDbl(GetValue(ThumbHeightProperty))
        End Get
        Set(value As Double)
            SetValue(ThumbHeightProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ThumbHeightProperty As DependencyProperty =
         DependencyProperty.Register(
             "ThumbHeight",
             GetType(Double),
             GetType(CustomizableSlider),
             New PropertyMetadata(15.0, AddressOf OnThumbHeightChanged))

    Private Shared Sub OnThumbHeightChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim Slider As CustomizableSlider = CType(o, CustomizableSlider)
        If Slider IsNot Nothing Then Slider.OnThumbHeightChanged(CDbl(e.OldValue), CDbl(e.NewValue))
    End Sub

    Protected Overridable Sub OnThumbHeightChanged(oldValue As Double, newValue As Double)
        ' -- nothing 
    End Sub

    ' Heights
    Public Property FillHeight() As Double
        Get
            Return CDbl(GetValue(FillHeightProperty))
        End Get
        Set(value As Double)
            SetValue(FillHeightProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' FillHeight defaults to 2.0 and BarHeight to 2.8. Like the thumb sizes, they are only stored
    ''' here for styling to use.
    ''' </summary>
    Public Shared ReadOnly FillHeightProperty As DependencyProperty =
         DependencyProperty.Register(
             "FillHeight",
             GetType(Double),
             GetType(CustomizableSlider),
             New PropertyMetadata(2.0, AddressOf OnFillHeightChanged))

    Private Shared Sub OnFillHeightChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim Slider As CustomizableSlider = CType(o, CustomizableSlider)
        If Slider IsNot Nothing Then Slider.OnFillHeightChanged(CDbl(e.OldValue), CDbl(e.NewValue))
    End Sub

    Protected Overridable Sub OnFillHeightChanged(oldValue As Double, newValue As Double)
        ' -- nothing 
    End Sub

    Public Property BarHeight() As Double
        Get
            Return CDbl(GetValue(BarHeightProperty))
        End Get
        Set(value As Double)
            SetValue(BarHeightProperty, value)
        End Set
    End Property

    Public Shared ReadOnly BarHeightProperty As DependencyProperty =
         DependencyProperty.Register(
             "BarHeight",
             GetType(Double),
             GetType(CustomizableSlider),
             New PropertyMetadata(2.8, AddressOf OnBarHeightChanged))

    Private Shared Sub OnBarHeightChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim Slider As CustomizableSlider = CType(o, CustomizableSlider)
        If Slider IsNot Nothing Then Slider.OnBarHeightChanged(CDbl(e.OldValue), CDbl(e.NewValue))
    End Sub

    Protected Overridable Sub OnBarHeightChanged(oldValue As Double, newValue As Double)
        ' -- nothing 
    End Sub
    Public Sub New()
        MyBase.New()
        ' Points default-style lookup at this type instead of Slider, so the control gets its own
        ' template, which must supply the named parts OnApplyTemplate looks for.
        DefaultStyleKey = GetType(CustomizableSlider)
    End Sub
End Class
