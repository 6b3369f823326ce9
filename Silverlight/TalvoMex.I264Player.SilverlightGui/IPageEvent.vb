''' <summary>
''' Declares four callbacks, run before and after a page switches out or in.
''' </summary>
Public Interface IPageEvent
    Sub OnBeforeSwitchOut()
    Sub OnAfterSwitchOut()
    Sub OnBeforeSwitchIn()
    Sub OnAfterSwitchIn()
End Interface
