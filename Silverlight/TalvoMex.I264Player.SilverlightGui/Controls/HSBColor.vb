' Holds a colour as hue, saturation and brightness in dependency properties and converts it to an
' RGB Color on request. Each property's change callback raises its own event; a hue change also
' raises PropertyChanged for HueColorBrush, so bindings to that brush refresh. ColorFromHSB wraps
' or clamps out-of-range inputs, then builds the colour from six 60-degree hue sectors.
Imports Microsoft.VisualBasic
Imports System
Imports System.Diagnostics
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media


Namespace Controls
	Public Class HsbColor
		Inherits DependencyObject
		Implements System.ComponentModel.INotifyPropertyChanged

#Region "Hue"
		''' <summary>
		''' Defaults 0, 1 and 1 give pure red: hue 0 falls in the first sector with max 1 and min 0,
		''' so the result is (255, 0, 0).
		''' </summary>
		Public Shared ReadOnly HueProperty As DependencyProperty = DependencyProperty.Register("Hue", _
			GetType(Double), GetType(HsbColor), New PropertyMetadata(CDbl(0), AddressOf OnHueChanged))

		Public Shared ReadOnly SaturationProperty As DependencyProperty = DependencyProperty.Register("Saturation", _
			GetType(Double), GetType(HsbColor), New PropertyMetadata(CDbl(1), AddressOf OnSaturationChanged))

		Public Shared ReadOnly BrightnessProperty As DependencyProperty = DependencyProperty.Register("Brightness", _
			GetType(Double), GetType(HsbColor), New PropertyMetadata(CDbl(1), AddressOf OnBrightnessChanged))

		Public Event HueChanged As EventHandler

		''' <summary>
		''' Compares the three components exactly as doubles, so 0.1+0.2 and 0.3 count as different
		''' hues.
		''' </summary>
		Public Overrides Function Equals(obj As Object) As Boolean
			Dim colorObj As HsbColor = TryCast(obj, HsbColor)
			If DirectCast(colorObj, Object) Is Nothing Then
				Return False
			End If

			If Me.Hue <> colorObj.Hue OrElse Me.Saturation <> colorObj.Saturation OrElse Me.Brightness <> colorObj.Brightness Then
				Return False
			End If

			Return True
		End Function

		Private Shared Sub OnBrightnessChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
			Dim source As HsbColor = DirectCast(o, HsbColor)
			If source IsNot Nothing Then
				source.OnBrightnessChanged(CDbl(e.OldValue), CDbl(e.NewValue))
			End If
		End Sub

		''' <summary>
		''' Raises only BrightnessChanged; no PropertyChanged is raised for brightness.
		''' </summary>
		Protected Overridable Sub OnBrightnessChanged(ByVal oldValue As Double, ByVal newValue As Double)
			RaiseEvent BrightnessChanged(Me, EventArgs.Empty)
		End Sub


		Public Property Brightness() As Double
			Get
				Return CDbl(GetValue(BrightnessProperty))
			End Get
			Set(value As Double)
				SetValue(BrightnessProperty, value)
			End Set
		End Property

		Private Shared Sub OnSaturationChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
			Dim source As HsbColor = DirectCast(o, HsbColor)
			If source IsNot Nothing Then
				source.OnSaturationChanged(CDbl(e.OldValue), CDbl(e.NewValue))
			End If
		End Sub

		Protected Overridable Sub OnSaturationChanged(ByVal oldValue As Double, ByVal newValue As Double)
			RaiseEvent SaturationChanged(Me, EventArgs.Empty)
		End Sub


		Public Property Saturation() As Double
			Get
				Return CDbl(GetValue(SaturationProperty))
			End Get
			Set(value As Double)
				SetValue(SaturationProperty, value)
			End Set
		End Property

		Public Event SaturationChanged As EventHandler

		Public Event BrightnessChanged As EventHandler

		Private Shared Sub OnHueChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
			Dim source As HsbColor = DirectCast(o, HsbColor)
			If source IsNot Nothing Then
				source.OnHueChanged(CDbl(e.OldValue), CDbl(e.NewValue))
			End If
		End Sub

		''' <summary>
		''' HueColorBrush depends only on hue, so it is announced through PropertyChanged here and
		''' nowhere else.
		''' </summary>
		Protected Overridable Sub OnHueChanged(ByVal oldValue As Double, ByVal newValue As Double)
			RaiseEvent HueChanged(Me, EventArgs.Empty)

			RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("HueColorBrush"))
		End Sub

		Public Property Hue() As Double
			Get
				Return CDbl(GetValue(HueProperty))
			End Get
			Set(value As Double)
				SetValue(HueProperty, value)
			End Set
		End Property


#End Region

#Region "Static Util Functions"
		Private Shared Function IsValidHue(ByVal value As Double) As Boolean
			' Both ends are inclusive, so 360 is valid and maps to the same red as 0.
			Return 0 <= value AndAlso 360 >= value
		End Function

		Private Shared Function IsValidSaturationOrBrightness(ByVal value As Double) As Boolean
			Return 0 <= value AndAlso 1 >= value
		End Function

		Private Function ColorFromHSB(ByVal hue As Double, ByVal saturation As Double, ByVal brightness As Double) As Color
			Dim alpha As Byte
			Dim red As Double
			Dim green As Double
			Dim blue As Double

			' Resolve hue
			If Not HsbColor.IsValidHue(hue) Then
				Debug.Assert(False, "Invalid hue value.", "Invalid hue value: {0}", hue)
				' Mod keeps the sign of the dividend: 370 becomes 10, while -30 stays -30 and is
				' then shifted to 330.
				hue = hue Mod 360
				If hue < 0 Then
					hue = 360 + hue
				End If
			End If

			If Not HsbColor.IsValidSaturationOrBrightness(saturation) Then
				Debug.Assert(False, "Invalid saturation value.", "Invalid saturation value: {0}", saturation)
				' Out-of-range saturation is clamped, not wrapped: -0.2 becomes 0 and 1.5 becomes
				' 1.
				If saturation < 0 Then
					saturation = 0
				Else
					saturation = 1
				End If
			End If

			If Not HsbColor.IsValidSaturationOrBrightness(brightness) Then
				Debug.Assert(False, "Invalid brightness value.", "Invalid brightness value: {0}", brightness)
				If brightness < 0 Then
					brightness = 0
				Else
					brightness = 1
				End If
			End If

			alpha = 255

			' Resolve saturation
			red = brightness
			green = brightness
			blue = brightness

			' Zero saturation skips the sectors and leaves all three channels at brightness, a
			' grey.
			If saturation <> 0 Then
				Dim maxColorComponentValue As Double = blue
				' Max is the brightness, min is brightness reduced by the saturation share; within
				' each sector one channel ramps linearly between min and max over 60 degrees.
				Dim deltaColorComponentValue As Double = blue * saturation
				Dim minColorComponentValue As Double = blue - deltaColorComponentValue

				If hue < 60 Then
					red = maxColorComponentValue
					green = hue * deltaColorComponentValue / 60 + minColorComponentValue
					blue = minColorComponentValue
				ElseIf hue < 120 Then
					' Example: hue 90 with saturation and brightness 1 gives red = 30 * 1 / 60 + 0
					' = 0.5, green 1 and blue 0, which round to (128, 255, 0).
					red = -(hue - 120) * deltaColorComponentValue / 60 + minColorComponentValue
					green = maxColorComponentValue
					blue = minColorComponentValue
				ElseIf hue < 180 Then
					red = minColorComponentValue
					green = maxColorComponentValue
					blue = (hue - 120) * deltaColorComponentValue / 60 + minColorComponentValue
				ElseIf hue < 240 Then
					red = minColorComponentValue
					green = -(hue - 240) * deltaColorComponentValue / 60 + minColorComponentValue
					blue = maxColorComponentValue
				ElseIf hue < 300 Then
					red = (hue - 240) * deltaColorComponentValue / 60 + minColorComponentValue
					green = minColorComponentValue
					blue = maxColorComponentValue
				ElseIf hue <= 360 Then
					red = maxColorComponentValue
					green = minColorComponentValue
					blue = -(hue - 360) * deltaColorComponentValue / 60 + minColorComponentValue
				Else
					' Reached only when hue is NaN, since every comparison with NaN is false; the
					' channels then stay at brightness.
					Debug.Assert(False, "Shouldn't reach here.")
				End If
			End If

			' Each channel is scaled to 0..255, clamped and rounded with Math.Round's default
			' to-even rule, so 127.5 becomes 128.
			Return Color.FromArgb(alpha, _
				CByte(Math.Round(Math.Min(Math.Max(red * 255, 0), 255))), _
				CByte(Math.Round(Math.Min(Math.Max(green * 255, 0), 255))), _
				CByte(Math.Round(Math.Min(Math.Max(blue * 255, 0), 255))))
		End Function

#End Region

#Region "Color Accessors"
		Public Function ToColor() As Color
			Return ColorFromHSB(Hue, Saturation, Brightness)
		End Function
#End Region

#Region "Brush Accessors"
		Public ReadOnly Property HueColorBrush() As Brush
			Get
				' Full saturation and brightness give the pure hue; a new brush is created on
				' every read.
				Return New SolidColorBrush(ColorFromHSB(Hue, 1, 1))
			End Get
		End Property

#End Region

		' HSB color
		Public Sub New()
		End Sub

		''' <summary>
		''' Going through the properties fires callbacks and events, but only for values that differ
		''' from the defaults 0, 1 and 1.
		''' </summary>
		Public Sub New(ByVal h As Double, ByVal s As Double, ByVal b As Double)
			Hue = h
			Saturation = s
			Brightness = b
		End Sub

		Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
	End Class

End Namespace
