' Two Control extension methods: a test for whether a control is the same as, or an ancestor of,
' another, and a padding-adjusted client rectangle.
Imports System.Runtime.CompilerServices

Public Module Extensions
    <Extension()> _
    Public Function IsSelfOrAncestorOf(ByVal [Me] As System.Windows.Forms.Control, ByVal ctl As System.Windows.Forms.Control) As Boolean
        If [Me] Is Nothing Then Throw New ArgumentNullException("[Me]", "[Me] is null.")
        If ctl Is Nothing Then Throw New ArgumentNullException("ctl", "ctl is null.")

        ' The first pass compares the control itself, so a control counts as its own ancestor. The
        ' loop then climbs the Parent chain until it reaches the top.
        Do
            If [Me] Is ctl Then
                Return True
            End If

            [Me] = [Me].Parent
        Loop While [Me] IsNot Nothing

        Return False
    End Function

    <Extension()> _
    Public Function PaddingClientRectangle(ByVal [Me] As System.Windows.Forms.Control) As System.Drawing.Rectangle

        ' With a 100x50 client area and Padding 5 on every side, this gives (5, 5, 90, 40).
        ' Padding wider than the client area gives a negative width or height.
        Return New System.Drawing.Rectangle([Me].ClientRectangle.Left + [Me].Padding.Left, _
                                           [Me].ClientRectangle.Top + [Me].Padding.Top, _
                                           [Me].ClientRectangle.Width - [Me].Padding.Horizontal, _
                                           [Me].ClientRectangle.Height - [Me].Padding.Vertical)

    End Function
End Module
