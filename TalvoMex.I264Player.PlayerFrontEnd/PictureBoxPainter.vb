''' <summary>
''' Paints a PictureBox: its background, then its image, stretched over the client area in
''' StretchImage mode and at its own size otherwise.
''' </summary>
Public Class PictureBoxPainter
    Implements IControlPainter

    Public Function CanPaint(ByVal control As Control) As Boolean Implements IControlPainter.CanPaint
        Return TypeOf control Is PictureBox
    End Function

    Public Function NeedBackground(ByVal control As Control) As Boolean Implements IControlPainter.NeedBackground
        Return control.BackColor.A < &HFF
    End Function

    Public Sub Paint(ByVal control As Control, ByVal location As Point, ByVal g As Graphics, ByVal clipRectangle As Rectangle) Implements IControlPainter.Paint
        FrontEndUtils.PaintControlBackground(control, location, g, clipRectangle)

        Dim pictureBox = DirectCast(control, PictureBox)
        If pictureBox.Image Is Nothing Then
            Return
        End If

        Dim size = If(pictureBox.SizeMode = PictureBoxSizeMode.StretchImage, pictureBox.ClientSize, pictureBox.Image.Size)
        g.DrawImage(pictureBox.Image, New Rectangle(location, size))
    End Sub
End Class
