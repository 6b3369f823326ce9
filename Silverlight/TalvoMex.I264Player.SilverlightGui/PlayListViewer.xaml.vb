' Binds this play list view to the shared play list's collection view.
Imports TalvoMex.I264Player.SilverlightGui.PlayListServices

Partial Public Class PlayListViewer

    Public Sub New()
        Me.InitializeComponent()
        Me.DataContext = PlayList.Instance.CollectionView
    End Sub

End Class
