Imports System.ComponentModel
Imports Newtonsoft.Json
Imports TalvoMex.I264Player.Common.Configuration

''' <summary>
''' NewMovieChecker's settings, shared by the player and the service host through the
''' configuration file.
''' </summary>
Public Class NewMovieCheckerConfiguration
    Inherits PlayerComponentConfigurationBase

    Private Const propName_Enabled = "enabled"
    Private Const propName_LatestMoviesUrl = "latestMoviesUrl"
    Private Const propName_RecordedTimestamp = "recordedTimestamp"

    <DefaultValue(True)> _
    <JsonProperty(PropertyName:=propName_Enabled)> _
    Public Property Enabled() As Boolean
        Get
            Return CBool(Item(propName_Enabled))
        End Get
        Set(ByVal value As Boolean)
            Item(propName_Enabled) = value
        End Set
    End Property

    ''' <summary>
    ''' The catalogue's address that answers its newest movies as a JSON array of MovieItem.
    ''' </summary>
    <JsonProperty(PropertyName:=propName_LatestMoviesUrl)> _
    Public Property LatestMoviesUrl() As String
        Get
            Return CStr(Item(propName_LatestMoviesUrl))
        End Get
        Set(ByVal value As String)
            Item(propName_LatestMoviesUrl) = value
        End Set
    End Property

    ''' <summary>
    ''' The newest movie time seen so far; only movies after it are announced.
    ''' </summary>
    <JsonProperty(PropertyName:=propName_RecordedTimestamp)> _
    Public Property RecordedTimestamp() As Long
        Get
            Return CLng(Item(propName_RecordedTimestamp))
        End Get
        Set(ByVal value As Long)
            Item(propName_RecordedTimestamp) = value
        End Set
    End Property
End Class
