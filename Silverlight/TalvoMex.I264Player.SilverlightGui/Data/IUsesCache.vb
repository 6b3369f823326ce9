' Declares a single ClearCache operation for types that hold cached data.
Namespace Data
    Public Interface IUsesCache
        Sub ClearCache()
    End Interface
End Namespace
