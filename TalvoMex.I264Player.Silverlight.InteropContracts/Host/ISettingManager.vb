' Host contract with a single Save call that takes no arguments and returns nothing.
Namespace Host
    Public Interface ISettingManager
        Sub Save()
    End Interface
End Namespace
