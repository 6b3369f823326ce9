Namespace Structures

    ''' <summary>
    ''' A size in pixels, as it crosses between host and script (as JSON).
    ''' </summary>
    Public Structure Size
        Public Width As Int32
        Public Height As Int32

        Public Sub New(ByVal width As Int32, ByVal height As Int32)
            Me.Width = width
            Me.Height = height
        End Sub
    End Structure

End Namespace
