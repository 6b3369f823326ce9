' Exposes a player page's video area, its view model and a layout refresh.
Imports System.Security.Permissions
Public Interface IPlayerPage
    ReadOnly Property VideoArea() As UIElement
    ReadOnly Property ViewModel() As PlayerCoreViewModelBehavior
    Sub UpdateLayout()
End Interface
