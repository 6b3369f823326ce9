' Shifts a ContextMenu away from its opening point according to two alignment properties. With the
' Left/Top defaults the menu stays where it opens. Any other combination makes the Opened handler
' hide the menu and wait for its first SizeChanged to learn its actual size. It then moves
' HorizontalOffset and VerticalOffset by all or half of that size and restores the opacity. Both
' alignment properties reject Stretch by restoring the old value and throwing.
Imports System.Windows.Interactivity
Imports System.Windows.Controls
Imports System.Windows

Namespace Behaviors
    Public Class ContextMenuAlignmentBehavior
        Inherits Behavior(Of ContextMenu)
        ''' <summary>
        ''' Defaults to Left, which means no horizontal shift.
        ''' </summary>
        Public Shared ReadOnly HorizontalAlignmentProperty As DependencyProperty = DependencyProperty.Register("HorizontalAlignment", GetType(HorizontalAlignment), GetType(ContextMenuAlignmentBehavior), New PropertyMetadata(HorizontalAlignment.Left, New PropertyChangedCallback(AddressOf OnHorizontalAlignmentChanged)))
        Private Shared Sub OnVerticalAlignmentChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            Dim c As ContextMenuAlignmentBehavior = DirectCast(o, ContextMenuAlignmentBehavior)
            If c IsNot Nothing Then
                c.OnVerticalAlignmentChanged(CType(e.OldValue, VerticalAlignment), CType(e.NewValue, VerticalAlignment))
            End If
        End Sub
        ''' <summary>
        ''' Writing oldValue back re-enters this callback with a value that is not Stretch, so that
        ''' nested call returns quietly. The ArgumentException then reaches whoever set Stretch.
        ''' </summary>
        Protected Overridable Sub OnVerticalAlignmentChanged(ByVal oldValue As VerticalAlignment, ByVal newValue As VerticalAlignment)
            If newValue = VerticalAlignment.Stretch Then
                Me.VerticalAlignment = oldValue
                Throw New ArgumentException("VerticalAlignment can't be set to Stretch.")
            End If
        End Sub

        Public Property VerticalAlignment() As VerticalAlignment
            Get
                Return GetValue(VerticalAlignmentProperty)
            End Get
            Set(ByVal value As VerticalAlignment)
                SetValue(VerticalAlignmentProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Defaults to Top, which means no vertical shift.
        ''' </summary>
        Public Shared ReadOnly VerticalAlignmentProperty As DependencyProperty = DependencyProperty.Register("VerticalAlignment", GetType(VerticalAlignment), GetType(ContextMenuAlignmentBehavior), New PropertyMetadata(VerticalAlignment.Top, New PropertyChangedCallback(AddressOf OnVerticalAlignmentChanged)))
        Private Shared Sub OnHorizontalAlignmentChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            Dim c As ContextMenuAlignmentBehavior = DirectCast(o, ContextMenuAlignmentBehavior)
            If c IsNot Nothing Then
                c.OnHorizontalAlignmentChanged(CType(e.OldValue, HorizontalAlignment), CType(e.NewValue, HorizontalAlignment))
            End If
        End Sub

        ''' <summary>
        ''' This follows the same rule as the vertical case: Stretch is undone and reported as an
        ''' ArgumentException.
        ''' </summary>
        Protected Overridable Sub OnHorizontalAlignmentChanged(ByVal oldValue As HorizontalAlignment, ByVal newValue As HorizontalAlignment)
            If newValue = HorizontalAlignment.Stretch Then
                Me.HorizontalAlignment = oldValue
                Throw New ArgumentException("HorizontalAlignment can't be set to Stretch.")
            End If
        End Sub


        Public Property HorizontalAlignment() As HorizontalAlignment
            Get
                Return GetValue(HorizontalAlignmentProperty)
            End Get
            Set(ByVal value As HorizontalAlignment)
                SetValue(HorizontalAlignmentProperty, value)
            End Set
        End Property

        Private Sub OnContextMenuOpen(ByVal sender As Object, ByVal e As EventArgs)
            ' With both defaults the menu opens unchanged and no size handler is hooked.
            Dim align = VerticalAlignment <> VerticalAlignment.Top OrElse HorizontalAlignment <> HorizontalAlignment.Left
            If Not align Then
                Return
            End If

            ' Opacity is saved and set to zero so the menu is not seen at its unshifted position.
            ' The size handler restores the saved value after moving it.
            Dim opacity = AssociatedObject.Opacity
            AssociatedObject.Opacity = 0

            ' The handler removes self on its first run, so each opening shifts the menu once,
            ' using the size measured after it opened.
            AddHandler AssociatedObject.SizeChanged, FixedPoint.Create(Of SizeChangedEventHandler)(
                Function(self As SizeChangedEventHandler) As SizeChangedEventHandler
                    Return Sub()
                               RemoveHandler AssociatedObject.SizeChanged, self
                               ' For example, an ActualWidth of 120 gives a HorizontalOffset of
                               ' -120 for Right and -60 for Center. Left sets nothing.
                               Select Case Me.HorizontalAlignment
                                   Case HorizontalAlignment.Right
                                       Me.AssociatedObject.HorizontalOffset = -AssociatedObject.ActualWidth
                                   Case HorizontalAlignment.Center
                                       Me.AssociatedObject.HorizontalOffset = -AssociatedObject.ActualWidth / 2
                                   Case HorizontalAlignment.Left
                               End Select
                               ' Likewise, an ActualHeight of 80 gives a VerticalOffset of -80 for
                               ' Bottom and -40 for Center. Top sets nothing.
                               Select Case Me.VerticalAlignment
                                   Case VerticalAlignment.Bottom
                                       Me.AssociatedObject.VerticalOffset = -AssociatedObject.ActualHeight
                                   Case VerticalAlignment.Center
                                       Me.AssociatedObject.VerticalOffset = -AssociatedObject.ActualHeight / 2
                                   Case VerticalAlignment.Top
                               End Select
                               AssociatedObject.Opacity = opacity
                           End Sub
                End Function)

        End Sub

        Protected Overrides Sub OnAttached()
            MyBase.OnAttached()
            AddHandler AssociatedObject.Opened, AddressOf OnContextMenuOpen
        End Sub

        Protected Overrides Sub OnDetaching()
            RemoveHandler AssociatedObject.Opened, AddressOf OnContextMenuOpen
            MyBase.OnDetaching()
        End Sub


    End Class
End Namespace
