' Pairs a UI element that hosts video with a flag saying whether it is the main video region, and
' exposes both read-only through IVideoRegionProvider. Both values are fixed when the object is
' constructed.
Imports System.Windows


Public Class VideoRegionProvider
    Implements IVideoRegionProvider

    Public Sub New(ByVal videoRegion As FrameworkElement, ByVal isMainVideoRegion As Boolean)
        ' Rejects a missing element up front, so VideoRegion never returns Nothing.
        If videoRegion Is Nothing Then Throw New ArgumentNullException("videoRegion", "videoRegion is nothing.")
        _VideoRegion = videoRegion
        _IsMainVideoRegion = isMainVideoRegion
    End Sub

#Region "Property"

    Private _VideoRegion As FrameworkElement
    Public ReadOnly Property VideoRegion As FrameworkElement Implements IVideoRegionProvider.VideoRegion
        Get
            Return _VideoRegion
        End Get
    End Property

    Private ReadOnly _IsMainVideoRegion As Boolean
    Public ReadOnly Property IsMainVideoRegion As Boolean Implements IVideoRegionProvider.IsMainVideoRegion
        Get
            Return _IsMainVideoRegion
        End Get
    End Property


#End Region


End Class
