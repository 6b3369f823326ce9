''' <summary>
''' Exposes a settable default side bar object for the implementing type.
''' </summary>
Public Interface IHasSideBar
    Property DefaultSideBar() As Object
End Interface
