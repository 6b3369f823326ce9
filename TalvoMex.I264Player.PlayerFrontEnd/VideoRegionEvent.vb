' Turns mouse movement over a video region control into an observable stream of points. MouseMove
' creates one observable per instance on first use and hooks the control's MouseMove event to push
' each cursor position into it. It also registers a matching unhook on a private Disposing event,
' which Dispose raises.
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Host
Imports TalvoMex.I264Player.PlayerFrontEnd.Frame
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Structures
Imports TalvoMex.I264Player.Silverlight.Hosting

Public Class VideoRegionEvent
    Inherits DispatchObjectImplementerBase
    Implements IVideoRegionEvent

    Private _videoRegion As Control
    Public Sub New(videoRegion As Control)

        If videoRegion Is Nothing Then
            Throw New ArgumentNullException("videoRegion", "videoRegion is nothing.")
        End If

        _videoRegion = videoRegion
    End Sub

    Private Event Disposing As EventHandler

    Public Function MouseMove() As System.IObservable(Of Silverlight.InteropContracts.Structures.Point) Implements IVideoRegionEvent.MouseMove
        ' A Static local in an instance method lives per instance, so repeated calls return the
        ' same observable and attach only one handler to the control.
        Static _mouseMove As GenericObservable(Of Silverlight.InteropContracts.Structures.Point)
        If _mouseMove Is Nothing Then
            _mouseMove = New GenericObservable(Of Silverlight.InteropContracts.Structures.Point)

            ' Each move sends e.X and e.Y as a new Point; for example, a move at (120, 45) emits
            ' Point(120, 45).
            Dim moveHandler As MouseEventHandler = Sub(s, e) _mouseMove.SendNext(New Silverlight.InteropContracts.Structures.Point(e.X, e.Y))
            AddHandler _videoRegion.MouseMove, moveHandler
            AddHandler Me.Disposing, Sub()
                                         RemoveHandler _videoRegion.MouseMove, moveHandler
                                     End Sub
        End If

        Return _mouseMove

    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The IsDisposed check keeps a repeated Dispose from raising Disposing again once the base
        ' has marked the object disposed.
        If (Not IsDisposed) Then

            If (disposing) Then
                RaiseEvent Disposing(Me, EventArgs.Empty)
            End If
        End If


        MyBase.Dispose(disposing)
    End Sub

    Public ReadOnly Property VideoRegion As Control
        Get
            Return _videoRegion
        End Get
    End Property
End Class
