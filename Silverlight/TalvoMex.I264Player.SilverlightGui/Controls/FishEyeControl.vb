' Lays out its items as FishEyeItem containers and magnifies them as the mouse moves. Items under
' the pointer grow to MaxScale, others grow less the farther they are from it, and all return to
' scale 1 when the mouse leaves. Item generation wraps each plain item in a FishEyeItem styled by
' ItemContainerStyle. Both mouse handlers then walk every generated container by index and pass a
' target scale to its AnimateScale method. MaxScale is checked on every change and is read by
' every scale computation.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Input

Namespace Controls
Public Class FishEyeControl
    Inherits ItemsControl

    Public Sub New()
        MyBase.New()
    End Sub

#Region "public double MaxScale"
    ''' <summary>
    ''' Defaults to 3.0, meaning a hovered item is drawn at three times its size; values below 1 are
    ''' rejected by the instance change hook.
    ''' </summary>
    Public Shared ReadOnly MaxScaleProperty As DependencyProperty =
        DependencyProperty.Register(
            "MaxScale",
            GetType(Double),
            GetType(FishEyeControl),
            New PropertyMetadata(3.0, AddressOf OnMaxScaleChanged))

    Private Shared Sub OnMaxScaleChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim control As FishEyeControl = CType(o, FishEyeControl)
        If control IsNot Nothing Then control.OnMaxScaleChanged(CDbl(e.OldValue), CDbl(e.NewValue))
    End Sub

    ''' <summary>
    ''' A value below 1 is first replaced by 1.0 and then reported by the exception, so after the
    ''' throw the property holds 1. The nested change that SetValue triggers sees 1.0 and passes the
    ''' check.
    ''' </summary>
    Protected Overridable Sub OnMaxScaleChanged(oldValue As Double, newValue As Double)
        If newValue < 1.0 Then
            MaxScale = 1.0
            Throw New ArgumentException("MaxScale can't be smaller than 1.", "MaxScale")
        End If
    End Sub

    Public Property MaxScale As Double
        Get
            Return CDbl(GetValue(MaxScaleProperty))
        End Get
        Set(value As Double)
            SetValue(MaxScaleProperty, value)
        End Set
    End Property
#End Region

#Region "public Style ItemContainerStyle"

    Public Shared ReadOnly ItemContainerStyleProperty As DependencyProperty =
        DependencyProperty.Register(
        "ItemContainerStyle",
        GetType(Style),
        GetType(FishEyeControl),
        New PropertyMetadata(Nothing, AddressOf OnItemContainerStyleChanged))

    Private Shared Sub OnItemContainerStyleChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim control As FishEyeControl = CType(o, FishEyeControl)
        If control IsNot Nothing Then _
            control.OnItemContainerStyleChanged(CType(e.OldValue, Style), CType(e.NewValue, Style))
    End Sub

    ''' <summary>
    ''' Empty, so a new style reaches only containers created afterwards; existing FishEyeItems keep
    ''' the style they were given.
    ''' </summary>
    Protected Overridable Sub OnItemContainerStyleChanged(oldValue As Style, newValue As Style)

    End Sub


    ''' <summary>
    ''' The ItemContainerStyle for the fisheye items.
    ''' </summary>
    Public Property ItemContainerStyle As Style
        Get
            Return CType(GetValue(ItemContainerStyleProperty), Style)
        End Get
        Set(value As Style)
            SetValue(ItemContainerStyleProperty, value)
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Creates or identifies the element that is used to display the given item.
    ''' </summary>
    ''' <returns>The element that is used to display the given item.</returns>
    Protected Overrides Function GetContainerForItemOverride() As DependencyObject
        ' The style is applied once, at creation, and only when one is set, so an unset style
        ' leaves the item's own default.
        Dim item As FishEyeItem = New FishEyeItem
        If ItemContainerStyle IsNot Nothing Then item.Style = ItemContainerStyle
        Return item
    End Function

    ''' <summary>
    ''' Determines if the specified item is (or is eligible to be) its own container.
    ''' </summary>
    ''' <param name="item">The item to check.</param>
    ''' <returns>True if the item is (or is eligible to be) its own container, otherwise false.</returns>
    Protected Overrides Function IsItemItsOwnContainerOverride(item As Object) As Boolean
        ' Items that already are FishEyeItems are used directly as containers and skip
        ' GetContainerForItemOverride, so ItemContainerStyle is not applied to them.
        Return TypeOf item Is FishEyeItem
    End Function

    ''' <summary>
    ''' Invoked before an System.Windows.UIElement.MouseLeave event occurs.
    ''' </summary>
    ''' <param name="e">The data for the event.</param>
    Protected Overrides Sub OnMouseLeave(e As System.Windows.Input.MouseEventArgs)
        MyBase.OnMouseLeave(e)
        ' Every container, hovered or not, is animated back to its natural size.
        For i As Integer = 0 To Items.Count - 1
            Dim item As FishEyeItem = CType(ItemContainerGenerator.ContainerFromIndex(i), FishEyeItem)
            item.AnimateScale(1)
        Next
    End Sub

    ''' <summary>
    ''' Invoked before an System.Windows.UIElement.MouseMove event occurs.
    ''' </summary>
    ''' <param name="e">The data for the event.</param>
    Protected Overrides Sub OnMouseMove(e As System.Windows.Input.MouseEventArgs)
        MyBase.OnMouseMove(e)

        ' The pointer position and each item's bounds below are both expressed in this control's
        ' coordinates, so they can be compared directly.
        Dim mousePosition As Point = e.GetPosition(Me)

        For i As Integer = 0 To Items.Count - 1

            Dim item As FishEyeItem = CType(ItemContainerGenerator.ContainerFromIndex(i), FishEyeItem)
            ' The item's bounds are mapped into this control's space so that any layout offset is
            ' taken into account in the hit test and the centre calculation.
            Dim transform As GeneralTransform = item.TransformToVisual(Me)
            Dim bounds As New Rect(0, 0, item.ActualWidth, item.ActualHeight)
            Dim targetBounds As Rect = transform.TransformBounds(bounds)

            Dim newScale As Double
            If targetBounds.Contains(mousePosition) Then
                newScale = MaxScale
            Else
                Dim center As New Point((targetBounds.Left + targetBounds.Right) / 2.0, (targetBounds.Top + targetBounds.Bottom) / 2.0)
                ' dx becomes the horizontal offset divided by the room between the item's centre
                ' and the control edge on the pointer's side: center.X to the left, ActualWidth
                ' minus center.X to the right. Inside the control this gives 0 to 1. For example,
                ' width 400, centre 100, pointer 300 gives 200/300 ≈ 0.667. A Left-aligned item
                ' ignores pointer offsets to its left, and a Right-aligned one ignores offsets to
                ' its right.
                Dim dx As Double = mousePosition.X - center.X
                If dx < 0 Then
                    dx = If(item.HorizontalAlignment = HorizontalAlignment.Left, 0, -dx / center.X)
                Else
                    dx = If(item.HorizontalAlignment = HorizontalAlignment.Right, 0, dx / (ActualWidth - center.X))
                End If

                Dim dy As Double
                ' Same normalisation vertically, using center.Y and ActualHeight; Top and Bottom
                ' alignment ignore offsets above and below respectively.
                dy = mousePosition.Y - center.Y
                If dy < 0 Then
                    dy = If(item.VerticalAlignment = VerticalAlignment.Top, 0, -dy / (center.Y))
                Else
                    dy = If(item.VerticalAlignment = VerticalAlignment.Bottom, 0, dy / (ActualHeight - center.Y))
                End If

                ' d is the normalised distance; about 0 next to the item and 1 at the far control
                ' edge.
                Dim d As Double = Math.Sqrt(dx * dx + dy * dy)

                ' The cubic falloff keeps the boost close to the item. With MaxScale 3 and d 0.5:
                ' (1-0.5)^3 = 0.125, and 2*0.125+1 = 1.25. With d 0.667: 0.037, giving 1.074. For
                ' d of 1 or more the cube is 0 or negative, so Math.Max holds it at 0.01 and the
                ' scale settles at 1.02 rather than dropping below 1.
                newScale = (MaxScale - 1.0) * Math.Max(0.01, Math.Pow((1.0 - d), 3.0)) + 1.0
            End If

            item.AnimateScale(newScale)
        Next
    End Sub

End Class
End Namespace
