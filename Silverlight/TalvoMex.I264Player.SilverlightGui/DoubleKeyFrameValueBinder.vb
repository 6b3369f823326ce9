' Lets a bindable value drive the Value of a DoubleKeyFrame inside a storyboard. The binder is
' attached to a key frame through the Binder attached property; its Value, Offset, MinValue,
' MaxValue and ParentStoryBoard are dependency properties and so can be bound. On attach and on
' each Value change it writes Value + Offset, clamped to MinValue..MaxValue, into the key frame.
' If a storyboard is given, it is then seeked so the animation picks up the new value.
Imports System.Windows
Imports System.Windows.Media.Animation

Public Class DoubleKeyFrameValueBinder
  Inherits FrameworkElement
  ''' <summary>
  ''' The key frame this binder writes to; while it is Nothing, value changes are ignored.
  ''' </summary>
  Private _parentKeyFrame As DoubleKeyFrame

  ''' <summary>
  ''' Set on the key frame itself, with the binder instance as its value.
  ''' </summary>
  Public Shared ReadOnly BinderProperty As DependencyProperty = _
    DependencyProperty.RegisterAttached("Binder", GetType(DoubleKeyFrameValueBinder), GetType(DoubleKeyFrameValueBinder), _
    New PropertyMetadata(Nothing, AddressOf OnBinderChanged))
  Private Shared Sub OnBinderChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs) 
    ' Only a DoubleKeyFrame may carry a binder; clearing the property is allowed on any object.
    If e.NewValue IsNot Nothing AndAlso TypeOf(o) Is DoubleKeyFrame = false Then
      Throw New InvalidOperationException("DoubleKeyFrameValueBinder.Binder can only be set on DoubleKeyFrame.")
    End If
    ' The old binder is detached before the new one attaches. A binder shared by two key frames
    ' follows whichever it was attached to last.
    If e.OldValue IsNot Nothing Then
      CType(e.OldValue, DoubleKeyFrameValueBinder).SetKeyFrame(Nothing)
    End If
    If e.NewValue IsNot Nothing Then
      CType(e.NewValue, DoubleKeyFrameValueBinder).SetKeyFrame(CType(o, DoubleKeyFrame))
    End If
  End Sub
  Public Shared Function GetBinder(ByVal element As DependencyObject) As DoubleKeyFrameValueBinder
    If element Is Nothing Then
      Throw New ArgumentNullException("element")
    End If
    Return CType(element.GetValue(BinderProperty), DoubleKeyFrameValueBinder)
  End Function
  Public Shared Sub SetBinder(ByVal element As DependencyObject, ByVal value As DoubleKeyFrameValueBinder)
    If element Is Nothing Then
      Throw New ArgumentNullException("element")
    End If
    element.SetValue(BinderProperty, value)
  End Sub

  ''' <summary>
  ''' The defaults Double.MaxValue here and Double.MinValue for MinValue leave the value effectively
  ''' unclamped.
  ''' </summary>
  Public Shared ReadOnly MaxValueProperty As DependencyProperty = _
    DependencyProperty.Register("MaxValue", GetType(Double), GetType(DoubleKeyFrameValueBinder), _
    New PropertyMetadata(Double.MaxValue, AddressOf OnMaxValueChanged))
  Private Shared Sub OnMaxValueChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs) 
    Dim obj As DoubleKeyFrameValueBinder = CType(o, DoubleKeyFrameValueBinder)
    If obj IsNot Nothing Then
      obj.OnMaxValueChanged(CDbl(e.OldValue), CDbl(e.NewValue))
    End If
  End Sub
  ''' <summary>
  ''' Changing MinValue, MaxValue, Offset or ParentStoryBoard reaches only empty hooks, so the key
  ''' frame isn't rewritten until the next Value change or attach.
  ''' </summary>
  Protected Overridable Sub OnMaxValueChanged(ByVal oldValue As Double, ByVal newValue As Double)
  End Sub
  Public Property MaxValue() As Double
    Get
      Return CDbl(GetValue(MaxValueProperty))
    End Get
    Set(ByVal value As Double)
      SetValue(MaxValueProperty,value)
    End Set
  End Property

  Public Shared ReadOnly MinValueProperty As DependencyProperty = _
    DependencyProperty.Register("MinValue", GetType(Double), GetType(DoubleKeyFrameValueBinder), _
    New PropertyMetadata(Double.MinValue, AddressOf OnMinValueChanged))
  Private Shared Sub OnMinValueChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs) 
    Dim obj As DoubleKeyFrameValueBinder = CType(o, DoubleKeyFrameValueBinder)
    If obj IsNot Nothing Then
      obj.OnMinValueChanged(CDbl(e.OldValue), CDbl(e.NewValue))
    End If
  End Sub
  Protected Overridable Sub OnMinValueChanged(ByVal oldValue As Double, ByVal newValue As Double)
  End Sub
  Public Property MinValue() As Double
    Get
      Return CDbl(GetValue(MinValueProperty))
    End Get
    Set(ByVal value As Double)
      SetValue(MinValueProperty,value)
    End Set
  End Property

  Public Shared ReadOnly ParentStoryBoardProperty As DependencyProperty = _
    DependencyProperty.Register("ParentStoryBoard", GetType(Storyboard), GetType(DoubleKeyFrameValueBinder), _
    New PropertyMetadata(Nothing, AddressOf OnParentStoryBoardChanged))
  Private Shared Sub OnParentStoryBoardChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs) 
    Dim obj As DoubleKeyFrameValueBinder = CType(o, DoubleKeyFrameValueBinder)
    If obj IsNot Nothing Then
      obj.OnParentStoryBoardChanged(CType(e.OldValue, Storyboard), CType(e.NewValue, Storyboard))
    End If
  End Sub
  Protected Overridable Sub OnParentStoryBoardChanged(ByVal oldValue As Storyboard, ByVal newValue As Storyboard)
  End Sub
  Public Property ParentStoryBoard() As Storyboard
    Get
      Return CType(GetValue(ParentStoryBoardProperty), Storyboard)
    End Get
    Set(ByVal value As Storyboard)
      SetValue(ParentStoryBoardProperty,value)
    End Set
  End Property

  Public Shared ReadOnly OffsetProperty As DependencyProperty = _
    DependencyProperty.Register("Offset", GetType(Double), GetType(DoubleKeyFrameValueBinder), _
    New PropertyMetadata(0.0R, AddressOf OnOffsetChanged))
  Private Shared Sub OnOffsetChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs) 
    Dim obj As DoubleKeyFrameValueBinder = CType(o, DoubleKeyFrameValueBinder)
    If obj IsNot Nothing Then
      obj.OnOffsetChanged(CDbl(e.OldValue), CDbl(e.NewValue))
    End If
  End Sub
  Protected Overridable Sub OnOffsetChanged(ByVal oldValue As Double, ByVal newValue As Double)
  End Sub
  Public Property Offset() As Double
    Get
      Return CDbl(GetValue(OffsetProperty))
    End Get
    Set(ByVal value As Double)
      SetValue(OffsetProperty,value)
    End Set
  End Property

  Public Shared ReadOnly ValueProperty As DependencyProperty = _
    DependencyProperty.Register("Value", GetType(Double), GetType(DoubleKeyFrameValueBinder), _
    New PropertyMetadata(AddressOf OnValueChanged))
  Private Shared Sub OnValueChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs) 
    Dim obj As DoubleKeyFrameValueBinder = CType(o, DoubleKeyFrameValueBinder)
    If obj IsNot Nothing Then
      obj.OnValueChanged(CDbl(e.OldValue), CDbl(e.NewValue))
    End If
  End Sub
  ''' <summary>
  ''' Every Value change pushes the clamped result to the key frame right away.
  ''' </summary>
  Protected Overridable Sub OnValueChanged(ByVal oldValue As Double, ByVal newValue As Double)
    SetKeyFrameValue()
  end sub
  Public Property Value() As Double
    Get
      Return CDbl(GetValue(ValueProperty))
    End Get
    Set(ByVal value As Double)
      SetValue(ValueProperty,value)
    End Set
  End Property

  ''' <summary>
  ''' Example: Value 95, Offset 10, MinValue 0, MaxValue 100 gives Min(100, 105) = 100, then Max(0,
  ''' 100) = 100.
  ''' </summary>
  Private Sub SetKeyFrameValue()
    If _parentKeyFrame IsNot Nothing Then
      _parentKeyFrame.Value = Math.Max(MinValue, Math.Min(MaxValue, Value + Offset))
      If ParentStoryBoard IsNot Nothing Then 
        ' A running storyboard is seeked to its current time so the animation recalculates from
        ' the changed key frame; one in the Filling state is seeked to zero aligned to the last
        ' tick; a stopped one is left alone.
        Select Case ParentStoryBoard.GetCurrentState
          Case ClockState.Active
            ParentStoryBoard.Seek(ParentStoryBoard.GetCurrentTime)
          Case ClockState.Filling
            ParentStoryBoard.SeekAlignedToLastTick(TimeSpan.Zero)
        End Select
      End If
    End If
  End Sub

  ''' <summary>
  ''' Pushes the current value right after attaching, so the frame takes the binder's value without
  ''' waiting for a change; with Nothing it only detaches.
  ''' </summary>
  Private Sub SetKeyFrame(ByVal frame As DoubleKeyFrame)
    _parentKeyFrame = frame
    SetKeyFrameValue()
  End Sub
End Class
