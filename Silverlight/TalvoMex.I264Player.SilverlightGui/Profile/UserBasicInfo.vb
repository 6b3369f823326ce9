' Data shape for the signed-in user's basic profile, which the provider fills from a JSON
' download.
Namespace Profile
    Public Class UserBasicInfo
        Public Property UserName As String
        Public Property EMail As String
        Public Property Coin As Integer
        Public Property PromotionUrl As String
        Public Property DownloadCost As Int32
    End Class
End Namespace
