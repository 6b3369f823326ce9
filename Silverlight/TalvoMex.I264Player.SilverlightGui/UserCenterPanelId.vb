' Identifies five user center panels, numbered from zero in declaration order.
Imports System.Windows.Markup

Public Enum UserCenterPanelId
    UserInfo
    ChangePassword
    DownloadManager
    WatchHistory
    Favorites
End Enum
