''' <summary>
''' Holds string keys naming panel templates; the private constructor blocks instantiation.
''' </summary>
Public Class PanelTemplateIds

    Public Const UserCenter As String = "PanelTemplate_UserCenter"
    Public Const HomeButtons As String = "PanelTemplate_HomeButtons"

    Private Sub New()
    End Sub

End Class
