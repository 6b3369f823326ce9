Namespace Structures

    ''' <summary>
    ''' A point in pixels, as it crosses between host and script (as JSON).
    ''' </summary>
    Public Structure Point
        Public X As Int32
        Public Y As Int32

        Public Sub New(ByVal x As Int32, ByVal y As Int32)
            Me.X = x
            Me.Y = y
        End Sub
    End Structure

End Namespace
