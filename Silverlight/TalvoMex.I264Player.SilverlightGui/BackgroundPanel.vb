' A templated content control that carries nine image slots for a nine-slice style background:
' four corners, four edges and a centre. Each slot is a dependency property whose static change
' callback forwards to an overridable per-instance hook. For the four edge slots the hook wraps
' the new image in a Fill-stretched ImageBrush and stores it in a companion brush property. The
' corner slots only store the image. A nested helper waits for a BitmapImage to finish opening and
' then writes a number read from it into a dependency property.
Imports Microsoft.VisualBasic
Imports System
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Public Class BackgroundPanel
	Inherits ContentControl
	#Region "TopLeft"
	''' <summary>
	''' Defaults to Nothing, so an unset slot holds no image; the callback runs only when the stored
	''' value actually changes, not when the same image is assigned again.
	''' </summary>
	Public Shared ReadOnly TopLeftProperty As DependencyProperty = DependencyProperty.Register("TopLeft", _
	GetType(ImageSource), GetType(BackgroundPanel), New PropertyMetadata(Nothing, AddressOf OnTopLeftChanged))

	Private Shared Sub OnTopLeftChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
		' DirectCast throws for an object of another type, so the following check only guards
		' against Nothing.
		Dim source = DirectCast(o, BackgroundPanel)
		If source IsNot Nothing Then
			source.OnTopLeftChanged(CType(e.OldValue, ImageSource), CType(e.NewValue, ImageSource))
		End If
	End Sub
	''' <summary>
	''' Overridable hook with no body here; a corner image is stored but no brush is derived from
	''' it.
	''' </summary>
	Protected Overridable Sub OnTopLeftChanged(oldValue As ImageSource, newValue As ImageSource)
	End Sub

	''' <summary>
	''' Bindings and XAML may call SetValue directly and skip this wrapper, so any reaction to a
	''' change must live in the callback, never in the setter.
	''' </summary>
	Public Property TopLeft() As ImageSource
		Get
			Return DirectCast(GetValue(TopLeftProperty), ImageSource)
		End Get
		Set
			SetValue(TopLeftProperty, value)
		End Set
	End Property
	#End Region


	#Region "TopCenter"
	Public Shared ReadOnly TopCenterProperty As DependencyProperty = DependencyProperty.Register("TopCenter", _
	GetType(ImageSource), GetType(BackgroundPanel), New PropertyMetadata(Nothing, AddressOf OnTopCenterChanged))

	Private Shared Sub OnTopCenterChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
		Dim source = DirectCast(o, BackgroundPanel)
		If source IsNot Nothing Then
			source.OnTopCenterChanged(CType(e.OldValue, ImageSource), CType(e.NewValue, ImageSource))
		End If
	End Sub
	
	Protected Overridable Sub OnTopCenterChanged(oldValue As ImageSource, newValue As ImageSource)
		' Derived brush for the top edge; Stretch.Fill scales the image to whatever size the edge
		' area takes, ignoring aspect ratio. Clearing the image (Nothing) also clears the brush,
		' so stale artwork is never kept.
		TopCenterBrush = If(newValue Is Nothing, Nothing, New ImageBrush() With { _
			.ImageSource = newValue, _
			.Stretch = Stretch.Fill _
		})
	End Sub

	Public Property TopCenter() As ImageSource
		Get
			Return DirectCast(GetValue(TopCenterProperty), ImageSource)
		End Get
		Set
			SetValue(TopCenterProperty, value)
		End Set
	End Property
	#End Region


	#Region "TopRight"
	Public Shared ReadOnly TopRightProperty As DependencyProperty = DependencyProperty.Register("TopRight", _
	GetType(ImageSource), GetType(BackgroundPanel), New PropertyMetadata(Nothing, AddressOf OnTopRightChanged))

	Private Shared Sub OnTopRightChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
		Dim source = DirectCast(o, BackgroundPanel)
		If source IsNot Nothing Then
			source.OnTopRightChanged(CType(e.OldValue, ImageSource), CType(e.NewValue, ImageSource))
		End If
	End Sub
	''' <summary>
	''' Like the other corners, no brush is produced; subclasses can override to react.
	''' </summary>
	Protected Overridable Sub OnTopRightChanged(oldValue As ImageSource, newValue As ImageSource)
	End Sub

	Public Property TopRight() As ImageSource
		Get
			Return DirectCast(GetValue(TopRightProperty), ImageSource)
		End Get
		Set
			SetValue(TopRightProperty, value)
		End Set
	End Property
	#End Region


	#Region "MiddleLeft"
	Public Shared ReadOnly MiddleLeftProperty As DependencyProperty = DependencyProperty.Register("MiddleLeft", _
	GetType(ImageSource), GetType(BackgroundPanel), New PropertyMetadata(Nothing, AddressOf OnMiddleLeftChanged))

	Private Shared Sub OnMiddleLeftChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
		Dim source = DirectCast(o, BackgroundPanel)
		If source IsNot Nothing Then
			source.OnMiddleLeftChanged(CType(e.OldValue, ImageSource), CType(e.NewValue, ImageSource))
		End If
	End Sub
	
	Protected Overridable Sub OnMiddleLeftChanged(oldValue As ImageSource, newValue As ImageSource)
		' Same derivation as the top edge: a non-null image becomes a Fill brush and Nothing
		' clears it.
		MiddleLeftBrush = If(newValue Is Nothing, Nothing, New ImageBrush() With { _
			.ImageSource = newValue, _
			.Stretch = Stretch.Fill _
		})
	End Sub

	Public Property MiddleLeft() As ImageSource
		Get
			Return DirectCast(GetValue(MiddleLeftProperty), ImageSource)
		End Get
		Set
			SetValue(MiddleLeftProperty, value)
		End Set
	End Property
	#End Region


	#Region "MiddleRight"
	Public Shared ReadOnly MiddleRightProperty As DependencyProperty = DependencyProperty.Register("MiddleRight", _
	GetType(ImageSource), GetType(BackgroundPanel), New PropertyMetadata(Nothing, AddressOf OnMiddleRightChanged))

	Private Shared Sub OnMiddleRightChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
		Dim source = DirectCast(o, BackgroundPanel)
		If source IsNot Nothing Then
			source.OnMiddleRightChanged(CType(e.OldValue, ImageSource), CType(e.NewValue, ImageSource))
		End If
	End Sub
	
	Protected Overridable Sub OnMiddleRightChanged(oldValue As ImageSource, newValue As ImageSource)
		' Right edge brush follows the same rule, rebuilt as a new brush object on every image
		' change.
		MiddleRightBrush = If(newValue Is Nothing, Nothing, New ImageBrush() With { _
			.ImageSource = newValue, _
			.Stretch = Stretch.Fill _
		})
	End Sub

	Public Property MiddleRight() As ImageSource
		Get
			Return DirectCast(GetValue(MiddleRightProperty), ImageSource)
		End Get
		Set
			SetValue(MiddleRightProperty, value)
		End Set
	End Property
	#End Region


	#Region "BottomLeft"
	Public Shared ReadOnly BottomLeftProperty As DependencyProperty = DependencyProperty.Register("BottomLeft", _
	GetType(ImageSource), GetType(BackgroundPanel), New PropertyMetadata(Nothing, AddressOf OnBottomLeftChanged))

	Private Shared Sub OnBottomLeftChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
		Dim source = DirectCast(o, BackgroundPanel)
		If source IsNot Nothing Then
			source.OnBottomLeftChanged(CType(e.OldValue, ImageSource), CType(e.NewValue, ImageSource))
		End If
	End Sub
	''' <summary>
	''' Empty corner hook; only the image value is kept.
	''' </summary>
	Protected Overridable Sub OnBottomLeftChanged(oldValue As ImageSource, newValue As ImageSource)
		
	End Sub

	Public Property BottomLeft() As ImageSource
		Get
			Return DirectCast(GetValue(BottomLeftProperty), ImageSource)
		End Get
		Set
			SetValue(BottomLeftProperty, value)
		End Set
	End Property
	#End Region


	#Region "BottomCenter"
	Public Shared ReadOnly BottomCenterProperty As DependencyProperty = DependencyProperty.Register("BottomCenter", _
	GetType(ImageSource), GetType(BackgroundPanel), New PropertyMetadata(Nothing, AddressOf OnBottomCenterChanged))

	Private Shared Sub OnBottomCenterChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
		Dim source = DirectCast(o, BackgroundPanel)
		If source IsNot Nothing Then
			source.OnBottomCenterChanged(CType(e.OldValue, ImageSource), CType(e.NewValue, ImageSource))
		End If
	End Sub
	
	Protected Overridable Sub OnBottomCenterChanged(oldValue As ImageSource, newValue As ImageSource)
		' Bottom edge brush, built the same way as the other three edges.
		BottomCenterBrush = If(newValue Is Nothing, Nothing, New ImageBrush() With { _
			.ImageSource = newValue, _
			.Stretch = Stretch.Fill _
		})
	End Sub

	Public Property BottomCenter() As ImageSource
		Get
			Return DirectCast(GetValue(BottomCenterProperty), ImageSource)
		End Get
		Set
			SetValue(BottomCenterProperty, value)
		End Set
	End Property
	#End Region


	#Region "BottomRight"
	Public Shared ReadOnly BottomRightProperty As DependencyProperty = DependencyProperty.Register("BottomRight", _
	GetType(ImageSource), GetType(BackgroundPanel), New PropertyMetadata(Nothing, AddressOf OnBottomRightChanged))

	Private Shared Sub OnBottomRightChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
		Dim source = DirectCast(o, BackgroundPanel)
		If source IsNot Nothing Then
			source.OnBottomRightChanged(CType(e.OldValue, ImageSource), CType(e.NewValue, ImageSource))
		End If
	End Sub
	''' <summary>
	''' Empty corner hook; only the image value is kept.
	''' </summary>
	Protected Overridable Sub OnBottomRightChanged(oldValue As ImageSource, newValue As ImageSource)
	End Sub

	Public Property BottomRight() As ImageSource
		Get
			Return DirectCast(GetValue(BottomRightProperty), ImageSource)
		End Get
		Set
			SetValue(BottomRightProperty, value)
		End Set
	End Property
	#End Region

	#Region "TopCenterBrush"
	''' <summary>
	''' The four brush properties are the output of the edge image callbacks. A value set here
	''' directly is replaced the next time the matching image changes.
	''' </summary>
	Public Shared ReadOnly TopCenterBrushProperty As DependencyProperty = DependencyProperty.Register("TopCenterBrush", _
	GetType(Brush), GetType(BackgroundPanel), New PropertyMetadata(Nothing, AddressOf OnTopCenterBrushChanged))

	Private Shared Sub OnTopCenterBrushChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
		Dim source = DirectCast(o, BackgroundPanel)
		If source IsNot Nothing Then
			source.OnTopCenterBrushChanged(CType(e.OldValue, Brush), CType(e.NewValue, Brush))
		End If
	End Sub
	
	''' <summary>
	''' Overridable hook with no body here; it runs after every brush replacement, including the
	''' clear to Nothing.
	''' </summary>
	Protected Overridable Sub OnTopCenterBrushChanged(oldValue As Brush, newValue As Brush)
	End Sub

	''' <summary>
	''' EditorBrowsable Never hides the property from IntelliSense while it stays public for
	''' template bindings.
	''' </summary>
	<EditorBrowsable(EditorBrowsableState.Never)> _
	Public Property TopCenterBrush() As Brush
		Get
			Return DirectCast(GetValue(TopCenterBrushProperty), Brush)
		End Get
		Set
			SetValue(TopCenterBrushProperty, value)
		End Set
	End Property
	#End Region
	#Region "BottomCenterBrush"
	''' <summary>
	''' Filled only by OnBottomCenterChanged; holds Nothing until a bottom centre image is set.
	''' </summary>
	Public Shared ReadOnly BottomCenterBrushProperty As DependencyProperty = DependencyProperty.Register("BottomCenterBrush", _
	GetType(Brush), GetType(BackgroundPanel), New PropertyMetadata(Nothing, AddressOf OnBottomCenterBrushChanged))

	Private Shared Sub OnBottomCenterBrushChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
		Dim source = DirectCast(o, BackgroundPanel)
		If source IsNot Nothing Then
			source.OnBottomCenterBrushChanged(CType(e.OldValue, Brush), CType(e.NewValue, Brush))
		End If
	End Sub
	
	Protected Overridable Sub OnBottomCenterBrushChanged(oldValue As Brush, newValue As Brush)
	End Sub

	<EditorBrowsableAttribute(EditorBrowsableState.Never)> _
	Public Property BottomCenterBrush() As Brush
		Get
			Return DirectCast(GetValue(BottomCenterBrushProperty), Brush)
		End Get
		Set
			SetValue(BottomCenterBrushProperty, value)
		End Set
	End Property

	#End Region
	#Region "MiddleLeftBrush"
	''' <summary>
	''' Filled only by OnMiddleLeftChanged.
	''' </summary>
	Public Shared ReadOnly MiddleLeftBrushProperty As DependencyProperty = DependencyProperty.Register("MiddleLeftBrush", _
	GetType(Brush), GetType(BackgroundPanel), New PropertyMetadata(Nothing, AddressOf OnMiddleLeftBrushChanged))

	Private Shared Sub OnMiddleLeftBrushChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
		Dim source = DirectCast(o, BackgroundPanel)
		If source IsNot Nothing Then
			source.OnMiddleLeftBrushChanged(CType(e.OldValue, Brush), CType(e.NewValue, Brush))
		End If
	End Sub
	
	Protected Overridable Sub OnMiddleLeftBrushChanged(oldValue As Brush, newValue As Brush)
	End Sub

	<EditorBrowsableAttribute(EditorBrowsableState.Never)> _
	Public Property MiddleLeftBrush() As Brush
		Get
			Return DirectCast(GetValue(MiddleLeftBrushProperty), Brush)
		End Get
		Set
			SetValue(MiddleLeftBrushProperty, value)
		End Set
	End Property

	#End Region
	#Region "MiddleRightBrush"
	''' <summary>
	''' Filled only by OnMiddleRightChanged.
	''' </summary>
	Public Shared ReadOnly MiddleRightBrushProperty As DependencyProperty = DependencyProperty.Register("MiddleRightBrush", _
	GetType(Brush), GetType(BackgroundPanel), New PropertyMetadata(Nothing, AddressOf OnMiddleRightBrushChanged))

	Private Shared Sub OnMiddleRightBrushChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
		Dim source = DirectCast(o, BackgroundPanel)
		If source IsNot Nothing Then
			source.OnMiddleRightBrushChanged(CType(e.OldValue, Brush), CType(e.NewValue, Brush))
		End If
	End Sub
	
	Protected Overridable Sub OnMiddleRightBrushChanged(oldValue As Brush, newValue As Brush)
	End Sub

	<EditorBrowsableAttribute(EditorBrowsableState.Never)> _
	Public Property MiddleRightBrush() As Brush
		Get
			Return DirectCast(GetValue(MiddleRightBrushProperty), Brush)
		End Get
		Set
			SetValue(MiddleRightBrushProperty, value)
		End Set
	End Property

	#End Region

	Public Sub New()
		' Makes Silverlight look up the default template for this control under its own type in
		' the theme resources, instead of the ContentControl style.
		DefaultStyleKey = GetType(BackgroundPanel)
	End Sub

	''' <summary>
	''' Delays writing a value until a BitmapImage has loaded: after Init subscribes, the
	''' ImageOpened handler computes getter(image), for example a pixel size, and stores it in the
	''' given property on the given object.
	''' </summary>
	Private Class ImageChangedHandler
		Private _getter As Func(Of BitmapImage, Int32)
		Private _image As BitmapImage
		Private _source As DependencyObject
		Private _property As DependencyProperty
		''' <summary>
		''' The constructor does not subscribe; Init must be called once afterwards or the value is
		''' never written.
		''' </summary>
		Public Sub Init()
			AddHandler _image.ImageOpened, AddressOf OnImageOpened
		End Sub
		''' <summary>
		''' All four arguments are required; each Nothing raises ArgumentNullException before any
		''' field is set.
		''' </summary>
		Public Sub New(image As BitmapImage, source As DependencyObject, [property] As DependencyProperty, getter As Func(Of BitmapImage, Int32))
			If image Is Nothing Then
				Throw New ArgumentNullException("image", "image is null.")
			End If
			If source Is Nothing Then
				Throw New ArgumentNullException("source", "source is null.")
			End If
			If [property] Is Nothing Then
				Throw New ArgumentNullException("[property]", "[property] is null.")
			End If
			If getter Is Nothing Then
				Throw New ArgumentNullException("getter", "getter is null.")
			End If
			Me._getter = getter
			Me._image = image
			Me._source = source
			Me._property = [property]
		End Sub
		
		Private Sub OnImageOpened(sender As Object, e As RoutedEventArgs)
			' Unsubscribing first makes the write happen once per Init, and drops the image's
			' reference to this handler.
			RemoveHandler _image.ImageOpened, AddressOf OnImageOpened
			' getter runs only now, because a BitmapImage's pixel data and sizes are known only
			' after it has opened.
			_source.SetValue(_property, _getter(_image))
		End Sub
	End Class
End Class
