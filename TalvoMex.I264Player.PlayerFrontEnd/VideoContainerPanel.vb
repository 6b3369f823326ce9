''' <summary>
''' The panel the player engine draws the video into (its window handle is handed to the engine).
''' </summary>
Public Class VideoContainerPanel
    Inherits Panel
End Class
