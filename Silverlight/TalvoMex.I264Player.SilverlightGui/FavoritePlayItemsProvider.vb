' Exposes the shared FavoritePlayItems singleton through an instance property of this class.
Imports TalvoMex.I264Player.SilverlightGui.Profile
Imports System.ComponentModel.Composition

Public Class FavoritePlayItemsProvider
    ReadOnly Property Instance As FavoritePlayItems
        Get
            Return FavoritePlayItems.Instance
        End Get
    End Property
End Class
