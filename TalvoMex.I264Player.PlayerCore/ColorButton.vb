' A button whose face is a solid bitmap in its chosen color. Clicking opens a color dialog seeded
' with the current color, and accepting applies the new color. Each color change and each layout
' pass rebuilds the bitmap through UpdateColorImage, which frees the previous image first. Text is
' forced empty so only the swatch shows.
Imports System.Windows.Forms.Control
Imports System.Drawing.Imaging

Partial Public Class ColorButton : Inherits Button
#Region "Initialization Code"
    Public Sub New()
        Me.InitializeComponent()
        ' If the button has no size yet, this returns without drawing, and a later layout pass
        ' builds the swatch.
        Me.UpdateColorImage()
    End Sub

#End Region

    '*****************************************************************
    'Form Property Definitions
    '*****************************************************************
    Private _color As Color = Color.Black
    Public Property Color() As Color
        Get
            Return _color
        End Get
        Set(ByVal value As Color)
            ' Setting the same color again skips allocating a new bitmap and repainting.
            If value.Equals(Me._color) Then
                Exit Property
            End If
            _color = value
            UpdateColorImage()
        End Set
    End Property

    '*****************************************************************
    'Form User Defined Methods
    '*****************************************************************
    Private Sub UpdateColorImage()
        ' A bitmap cannot have a zero or negative dimension, so an unsized button gets no image.
        If Me.Width <= 0 OrElse Me.Height <= 0 Then
            Exit Sub
        End If
        If (Me.Image IsNot Nothing) Then
            Me.Image.Dispose()
        End If
        ' The bitmap is sized to the whole button, so it has to be rebuilt whenever the size
        ' changes.
        ' libgdiplus draws no 24-bit image that fills the whole button, so Mono takes 32 bits.
        Dim NewImage As New Bitmap(Me.Width, Me.Height, If(Common.Utils.IsRunningOnMono, PixelFormat.Format32bppRgb, PixelFormat.Format24bppRgb))
        Using g = Graphics.FromImage(NewImage)
            g.Clear(Me.Color)
        End Using
        Me.Image = NewImage
        Me.Invalidate()
    End Sub

    '*****************************************************************
    'Form Event Methods
    '*****************************************************************
    Private Sub ColorButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click
        Me.ColorDialog1.Color = Me.Color
        ' Cancelling keeps the old color, and accepting the same color redraws nothing because of
        ' the setter's equality check.
        If Me.ColorDialog1.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
            Me.Color = Me.ColorDialog1.Color
        End If
    End Sub

    Private Sub ColorButton_Layout(ByVal sender As Object, ByVal e As LayoutEventArgs) Handles Me.Layout
        UpdateColorImage()
    End Sub


    ''' <summary>
    ''' The getter always returns an empty string and the setter discards its value, so no caption
    ''' covers the swatch.
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never), System.ComponentModel.Browsable(False)> _
    Public Overrides Property Text() As String
        Get
            Return ""
        End Get
        Set(ByVal value As String)
            MyBase.Text = ""
        End Set
    End Property
End Class
