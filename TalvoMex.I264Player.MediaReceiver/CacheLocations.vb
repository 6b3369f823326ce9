''' <summary>
''' Lists the places a cache can be kept, including a caller-chosen custom location.
''' </summary>
Public Enum CacheLocations
    ApplicationDirectory
    ProfileDirectory
    Custom
End Enum
