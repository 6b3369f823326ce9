' Advanced playback options: an output device chosen from key-value pairs, post-processing, blur
' or sharpening strength, cache size and libass.
Namespace Interfaces
    Public Interface IMPlayerAdvancedSettings
        Property VideoOutputDevice() As String

        ReadOnly Property AvailableVideoOutputDevices() As IEnumerable(Of KeyValuePair(Of String, String))

        Property EnablePostProcessing() As Boolean

        Property BlurOrSharpeningStrength() As Double


        Property CacheSize() As Integer

        Property EnableLibAss() As Boolean

    End Interface

End Namespace
