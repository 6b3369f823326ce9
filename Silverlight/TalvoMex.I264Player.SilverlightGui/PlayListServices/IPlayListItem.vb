' Declares getting an item's URL, given a caller-supplied state object.
Namespace PlayListServices
    Public Interface IPlayListItem
        Function TryGetUrl(ByVal userState As Object) As String
    End Interface
End Namespace
