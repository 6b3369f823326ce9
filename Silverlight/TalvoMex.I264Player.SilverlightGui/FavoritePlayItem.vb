' A favorite movie, when it was added, and its server Id, -1 until assigned.
Imports System.ComponentModel.DataAnnotations
Imports TalvoMex.I264Player.SilverlightGui.Data

Public Class FavoritePlayItem
    Property Timestamp As DateTimeOffset

    Property Value As MovieItem

    Property Id As Integer = -1
End Class
