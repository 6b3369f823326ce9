''' <summary>
''' Lists window actions, with None as the default zero value.
''' </summary>
Public Enum WindowStateActions
    None
    Close
    ToggleMaximize
    Minimize
    ToggleTopMost
End Enum
