' Exposes the current ActualWidth, ActualHeight and a matching rectangle anchored at the origin
' for another FrameworkElement, all as change-notifying properties, so bindings can follow that
' element's rendered size. Assigning Element removes any earlier SizeChanged subscription and
' creates a new one through a WeakEventListener, and this proxy keeps only a WeakReference to that
' listener. A size change, an Element change and Dispose each end in NotifyPropChange, which
' announces all three derived properties together.
Imports System.ComponentModel
Imports System.Windows

Public Class ActualSizePropertyProxy
    Inherits FrameworkElement
    Implements INotifyPropertyChanged, IDisposable

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' May be Nothing, or its Target may already have been collected; OnElementChanged handles both
    ''' cases.
    ''' </summary>
    Private _eventListenerReference As WeakReference


    ''' <summary>
    ''' Every change, including setting Nothing, goes through OnElementPropertyChanged to rewire the
    ''' size subscription.
    ''' </summary>
    Public Shared ReadOnly ElementProperty As DependencyProperty =
            DependencyProperty.Register("Element", GetType(FrameworkElement), GetType(ActualSizePropertyProxy), New PropertyMetadata(Nothing, AddressOf OnElementPropertyChanged))

    Public Sub New()
        MyBase.New()
    End Sub


    Public Property Element As FrameworkElement
        Get
            Return CType(GetValue(ElementProperty), FrameworkElement)
        End Get
        Set(ByVal value As FrameworkElement)
            SetValue(ElementProperty, value)
        End Set
    End Property

    Public ReadOnly Property ActualHeightValue As Double
        Get
            If Element IsNot Nothing Then
                Return Element.ActualHeight
            End If
            ' Nothing converts to 0.0 for a Double, so with no element both size properties read
            ' as zero.
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ActualWidthValue As Double
        Get
            If Element IsNot Nothing Then
                Return Element.ActualWidth
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Builds a new RectangleGeometry on every read; for a 320 by 240 element the Rect is
    ''' 0,0,320,240, and with no element it is 0,0,0,0.
    ''' </summary>
    Public ReadOnly Property ElementArea As System.Windows.Media.RectangleGeometry
        Get
            Dim geo As New System.Windows.Media.RectangleGeometry
            geo.Rect = New Rect(0, 0, ActualWidthValue, ActualHeightValue)
            Return geo
        End Get
    End Property

    Private Shared Sub OnElementPropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        CType(d, ActualSizePropertyProxy).OnElementChanged(e)
    End Sub

    Private Sub OnElementChanged(ByVal e As DependencyPropertyChangedEventArgs)

        Dim oldValue As FrameworkElement = CType(e.OldValue, FrameworkElement)
        Dim newValue As FrameworkElement = CType(e.NewValue, FrameworkElement)
        ' The old listener is detached first so the previous element stops notifying this proxy;
        ' if it was already collected, only the reference is cleared.
        If _eventListenerReference IsNot Nothing Then
            Dim listener As WeakEventListener(Of ActualSizePropertyProxy, FrameworkElement, System.Windows.SizeChangedEventArgs) = CType(_eventListenerReference.Target, WeakEventListener(Of ActualSizePropertyProxy, FrameworkElement, System.Windows.SizeChangedEventArgs))
            If listener IsNot Nothing Then
                listener.Detach()
            End If
            _eventListenerReference = Nothing
        End If
        If newValue IsNot Nothing Then

            Dim listener As New WeakEventListener(Of ActualSizePropertyProxy, FrameworkElement, System.Windows.SizeChangedEventArgs)(Me, newValue)
            AddHandler newValue.SizeChanged, AddressOf listener.OnEvent
            ' The callback reaches the proxy through its instance argument rather than capturing
            ' Me, so this delegate holds no direct reference to the proxy.
            listener.OnEventAction = Sub(instance As ActualSizePropertyProxy, sender As Object, ea As System.Windows.SizeChangedEventArgs) instance.Element_SizeChanged(sender, ea)
            listener.OnDetachAction = Sub(l As WeakEventListener(Of ActualSizePropertyProxy, FrameworkElement, System.Windows.SizeChangedEventArgs), source As FrameworkElement) RemoveHandler source.SizeChanged, AddressOf l.OnEvent
            _eventListenerReference = New WeakReference(listener)

        End If
        ' Raised even when the new element is Nothing, so bound targets fall back to the zero
        ' values.
        NotifyPropChange()
    End Sub

    Private Sub Element_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs)
        NotifyPropChange()
    End Sub

    ''' <summary>
    ''' The proxy has no visual content; both layout passes return Size.Empty whatever size is
    ''' offered.
    ''' </summary>
    Protected Overrides Function ArrangeOverride(ByVal finalSize As System.Windows.Size) As System.Windows.Size
        Return Size.Empty
    End Function

    Protected Overrides Function MeasureOverride(ByVal availableSize As System.Windows.Size) As System.Windows.Size
        Return Size.Empty
    End Function

    Private Sub NotifyPropChange()
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ActualWidthValue"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ActualHeightValue"))
        ' ElementArea depends on both dimensions, so it is announced together with them.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ElementArea"))
    End Sub

    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Clearing Element runs OnElementChanged, which detaches the size listener and
                ' raises the notifications.
                Element = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
