''' <summary>
''' Exposes a video region element and whether it is the main video region.
''' </summary>
Public Interface IVideoRegionProvider
    ReadOnly Property VideoRegion() As FrameworkElement
    ReadOnly Property IsMainVideoRegion() As Boolean
End Interface
