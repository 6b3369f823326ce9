' Paints a WinForms Label onto a supplied Graphics at a given offset, for callers working through
' IControlPainter. CanPaint accepts only labels, NeedBackground asks for a background only when
' the back color is not fully opaque, and Paint draws the optional image first and the text over
' it, both inside the padded client rectangle shifted by location. Disabled labels use the
' ControlPaint disabled renderings keyed to the back color.
Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Public Class LabelPainter : Implements IControlPainter

    Public Function CanPaint(ByVal control As System.Windows.Forms.Control) As Boolean Implements IControlPainter.CanPaint
        Return TypeOf control Is Label
    End Function

    Public Function NeedBackground(ByVal control As System.Windows.Forms.Control) As Boolean Implements IControlPainter.NeedBackground
        '' Label needs to have the background only when the control is transparent
        Return control.BackColor.A < &HFF
    End Function

    Public Sub Paint(ByVal control As System.Windows.Forms.Control, ByVal location As System.Drawing.Point, ByVal g As System.Drawing.Graphics, ByVal clipRectangle As System.Drawing.Rectangle) Implements IControlPainter.Paint
        ' Offsetting by location turns control-relative coordinates into the coordinate space of
        ' g.
        Dim r As Rectangle = control.PaddingClientRectangle()
        r.Offset(location)

        ' Padding as large as the control leaves an empty or negative area, and nothing is drawn
        ' then.
        If r.Width <= 0 OrElse r.Height <= 0 Then
            Return
        End If

        Dim label = TryCast(control, Label)
        If label Is Nothing Then
            Throw New ArgumentException("We can only render labels.", NameOf(control))
        End If

        ' The image is drawn before the text, so text overlaps it where both fall.
        If (label.Image IsNot Nothing) Then
            DrawImage(label, g, label.Image, r, label.ImageAlign)
        End If

        If label.Enabled Then
            g.DrawString(label.Text, label.Font, ResPool.GetSolidBrush(label.ForeColor), r, GetStringFormat(label))

        Else
            'Label is disabled, so we should draw a disabled string
            'instead of normally drawing one.
            ControlPaint.DrawStringDisabled(g, label.Text, label.Font, label.BackColor, r, GetStringFormat(label))
        End If
    End Sub

    ''' <summary>
    ''' The format comes from ResPool, keyed on alignment, ellipsis and mnemonic settings.
    ''' </summary>
    Private Function GetStringFormat(ByVal label As Label) As StringFormat
        Return ResPool.GetStringFormat(label.TextAlign, label.AutoEllipsis, label.UseMnemonic)
    End Function

    Private Sub DrawImage(ByVal label As Label, ByVal g As Graphics, ByVal image As Image, ByVal r As Rectangle, ByVal align As ContentAlignment)
        If image IsNot Nothing Then
            If g Is Nothing Then
                Return
            End If

            Dim bounds As Rectangle = CalcImageRenderBounds(image, r, align)

            If label.Enabled Then
                g.DrawImage(image, bounds.X, bounds.Y, bounds.Width, bounds.Height)
            Else
                'Image is disabled, so we should use a drawImageDisabled instead
                'of a normal DrawImage.
                ControlPaint.DrawImageDisabled(g, image, bounds.X, bounds.Y, label.BackColor)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Places the image at its natural size within r by alignment; left and top variants match no
    ''' case and keep r's origin. Example: r = (10,10,100,40), a 20x20 image and MiddleRight give x
    ''' = 10+80 = 90, y = 10+(40-20)\2 = 20. An image larger than r gets negative offsets and spills
    ''' past its left or top edge.
    ''' </summary>
    Private Shared Function CalcImageRenderBounds(ByVal image As Image, ByVal r As Rectangle, ByVal align As ContentAlignment) As Rectangle
        Dim ret As Rectangle = r
        ret.Inflate(-2, -2)

        Dim newX = r.X
        Dim newY = r.Y

        '' Adjust for horizontal alignment
        Select Case (align)
            Case ContentAlignment.TopCenter, ContentAlignment.MiddleCenter, ContentAlignment.BottomCenter
                newX += ((r.Width - image.Width) \ 2)

            Case ContentAlignment.TopRight, ContentAlignment.MiddleRight, ContentAlignment.BottomRight
                newX += (r.Width - image.Width)
        End Select

        '' Adjust for vertical alignment
        Select Case (align)
            Case ContentAlignment.BottomLeft, ContentAlignment.BottomCenter, ContentAlignment.BottomRight
                newY += (r.Height - image.Height)

            Case ContentAlignment.MiddleLeft, ContentAlignment.MiddleCenter, ContentAlignment.MiddleRight
                newY += (r.Height - image.Height) \ 2
        End Select

        '' Setup relative coordinates
        ret.X = newX
        ret.Y = newY
        ret.Width = image.Width
        ret.Height = image.Height

        Return ret

    End Function

End Class
