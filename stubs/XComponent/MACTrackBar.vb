' Stand-in for XComponent.SliderBar.MACTrackBar, a third-party Windows Forms slider that no
' registry serves. A small working horizontal slider with the members the project calls
' (TalvoMex.I264Player.PlayerCore/ConfigurationUI.Designer.vb,
' TalvoMex.I264Player.PlayerFrontEnd/MACTrackBarEx.vb): Value within Minimum..Maximum, the
' Scroll event when the user moves it, ValueChanged (which also drives data binding of Value),
' and the colours and sizes it is painted with.
Imports System.ComponentModel

''' <summary>
''' A horizontal slider drawn by the control itself. Value is always clamped into Minimum..Maximum,
''' and setting either bound clamps it again. ValueChanged fires on every effective change, while
''' Scroll fires only when a left-button drag or a mouse-wheel step moves the value. Pixels map
''' linearly to values across the track, which lies between the tracker's half widths inside
''' IndentWidth, and a position is rounded to the nearest value.
''' </summary>
Public Class MACTrackBar
    Inherits Control

    Private _value As Integer
    Private _minimum As Integer
    Private _maximum As Integer = 10
    Private _dragging As Boolean

    Public Event Scroll As EventHandler
    Public Event ValueChanged As EventHandler

    Public Sub New()
        SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.ResizeRedraw Or ControlStyles.SupportsTransparentBackColor Or ControlStyles.Selectable, True)
        Size = New Size(200, 30)
    End Sub

    <Bindable(True)>
    Public Property Value As Integer
        Get
            Return _value
        End Get
        Set(value As Integer)
            value = Math.Max(_minimum, Math.Min(_maximum, value))
            If value <> _value Then
                _value = value
                Invalidate()
                OnValueChanged(EventArgs.Empty)
            End If
        End Set
    End Property

    Public Property Minimum As Integer
        Get
            Return _minimum
        End Get
        Set(value As Integer)
            _minimum = value
            If _maximum < value Then _maximum = value
            Me.Value = _value
            Invalidate()
        End Set
    End Property

    Public Property Maximum As Integer
        Get
            Return _maximum
        End Get
        Set(value As Integer)
            _maximum = value
            If _minimum > value Then _minimum = value
            Me.Value = _value
            Invalidate()
        End Set
    End Property

    Public Property BorderColor As Color = SystemColors.ActiveBorder
    Public Property TickColor As Color = Color.DarkGray
    Public Property TrackerColor As Color = Color.SteelBlue
    Public Property TrackLineColor As Color = Color.DimGray
    Public Property TrackerSize As Size = New Size(12, 12)
    Public Property TrackLineHeight As Integer = 3
    Public Property IndentWidth As Integer
    Public Property IndentHeight As Integer
    Public Property TickFrequency As Integer = 1
    Public Property TickHeight As Integer = 4
    Public Property TickStyle As TickStyle = TickStyle.None
    ' Kept for the designer; tick labels are not drawn.
    Public Property TextTickStyle As TickStyle = TickStyle.None

    Protected Overridable Sub OnValueChanged(e As EventArgs)
        RaiseEvent ValueChanged(Me, e)
    End Sub

    Protected Overridable Sub OnScroll(e As EventArgs)
        RaiseEvent Scroll(Me, e)
    End Sub

    ' The track runs between the tracker's half widths inside the indent.
    Private ReadOnly Property TrackLeft As Integer
        Get
            Return IndentWidth + TrackerSize.Width \ 2
        End Get
    End Property

    Private ReadOnly Property TrackWidth As Integer
        Get
            Return Math.Max(1, Width - 2 * TrackLeft - 1)
        End Get
    End Property

    Private Function ValueToX(v As Integer) As Integer
        If _maximum = _minimum Then Return TrackLeft
        Return TrackLeft + CInt(CLng(v - _minimum) * TrackWidth \ (_maximum - _minimum))
    End Function

    Private Sub ScrollTo(v As Integer)
        Dim old As Integer = _value
        Value = v
        If _value <> old Then OnScroll(EventArgs.Empty)
    End Sub

    Private Sub ScrollToX(x As Integer)
        ScrollTo(_minimum + CInt(Math.Round((x - TrackLeft) * (_maximum - _minimum) / TrackWidth)))
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim g As Graphics = e.Graphics
        Dim middle As Integer = IndentHeight + (Height - 2 * IndentHeight) \ 2
        Using b As New SolidBrush(TrackLineColor)
            g.FillRectangle(b, TrackLeft, middle - TrackLineHeight \ 2, TrackWidth, Math.Max(1, TrackLineHeight))
        End Using
        If TickStyle <> TickStyle.None AndAlso TickFrequency > 0 Then
            Using p As New Pen(TickColor)
                For v As Integer = _minimum To _maximum Step TickFrequency
                    Dim x As Integer = ValueToX(v)
                    If TickStyle <> TickStyle.BottomRight Then g.DrawLine(p, x, middle - TrackerSize.Height \ 2 - TickHeight, x, middle - TrackerSize.Height \ 2)
                    If TickStyle <> TickStyle.TopLeft Then g.DrawLine(p, x, middle + TrackerSize.Height \ 2, x, middle + TrackerSize.Height \ 2 + TickHeight)
                Next
            End Using
        End If
        Dim tracker As New Rectangle(ValueToX(_value) - TrackerSize.Width \ 2, middle - TrackerSize.Height \ 2, TrackerSize.Width, TrackerSize.Height)
        Using b As New SolidBrush(If(Enabled, TrackerColor, SystemColors.ControlDark))
            g.FillRectangle(b, tracker)
        End Using
        Using p As New Pen(BorderColor)
            g.DrawRectangle(p, tracker)
        End Using
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button = MouseButtons.Left Then
            _dragging = True
            Capture = True
            ScrollToX(e.X)
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If _dragging Then ScrollToX(e.X)
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        _dragging = False
        Capture = False
    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        ScrollTo(_value + Math.Sign(e.Delta))
    End Sub

    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        MyBase.OnEnabledChanged(e)
        Invalidate()
    End Sub
End Class
