' Stand-in for the advertisement service: adverts are an outside service and are not rebuilt here.
' The advert is the clip that AdvertisementConfiguration names (by default advert.y4m beside this
' assembly, a grey clip of 2.5 s: ADWrapper samples the position each second and takes a
' position below the last one as the clip's end, which a clip of exactly one second never shows).
Imports System.IO
Imports Newtonsoft.Json
Imports TalvoMex.I264Player.Common.Configuration

''' <summary>
''' Supplies the advert that ADWrapper plays before a stream.
''' </summary>
Public NotInheritable Class AdvertisementData
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Opens the configured clip; a relative path is taken from this assembly's folder.
    ''' </summary>
    Public Shared Function GetADStream() As Stream
        Dim clipPath = ConfigurationManager.GetConfiguration(Of AdvertisementConfiguration)().ClipPath
        Return File.OpenRead(Path.Combine(Path.GetDirectoryName(GetType(AdvertisementData).Assembly.Location), clipPath))
    End Function
End Class

''' <summary>
''' Names the advert clip.
''' </summary>
<Serializable()> _
Public Class AdvertisementConfiguration
    Inherits PlayerComponentConfigurationBase

    Private Const propName_ClipPath As String = "clipPath"

    <JsonProperty(propName_ClipPath)> _
    Public Property ClipPath As String
        Get
            Return CType(Me(propName_ClipPath), String)
        End Get
        Set(value As String)
            Me(propName_ClipPath) = value
        End Set
    End Property
End Class
