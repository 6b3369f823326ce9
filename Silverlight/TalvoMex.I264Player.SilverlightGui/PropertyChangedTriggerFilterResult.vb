''' <summary>
''' Three results a property-changed filter can return: accept, deny or neutral.
''' </summary>
Public Enum PropertyChangedTriggerFilterResult
    Accept
    Deny
    Neutral
End Enum
