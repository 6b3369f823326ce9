Namespace Client
    ''' <summary>
    ''' A tracker request dropped because too many were waiting for the tracker.
    ''' </summary>
    Public Class RequestQueueOverflowedException
        Inherits Exception

        Public Sub New()
            MyBase.New("Too many tracker requests are waiting; the request was dropped.")
        End Sub
    End Class
End Namespace
