' Stand-in for MonoTorrent (old 0.x API): the tracker base class that the project's tracker client
' (MonoTorrent.Udt/Client/UdtTrackerClient.vb) derives from, what it announces and what it answers.
Imports MonoTorrent.Client.Encryption
Imports MonoTorrent.Common

Namespace Client.Encryption

    ''' <summary>
    ''' The connection kinds a peer accepts. This engine talks plain text only, so All is that.
    ''' </summary>
    <Flags>
    Public Enum EncryptionTypes
        None = 0
        PlainText = 1
        ''' <summary>
        ''' Unlike MonoTorrent, where All also covers the RC4Header and RC4Full kinds, this stub has
        ''' no RC4 members, so a peer marked All accepts only plain text.
        ''' </summary>
        All = PlainText
    End Enum

End Namespace

Namespace Client

    ''' <summary>
    ''' A peer as a tracker names it: its id and where to connect to it.
    ''' </summary>
    Public Class Peer

        Public ReadOnly Property PeerId As String
        Public ReadOnly Property ConnectionUri As Uri
        Public ReadOnly Property Encryption As EncryptionTypes

        Public Sub New(peerId As String, connectionUri As Uri, encryption As EncryptionTypes)
            Me.PeerId = peerId
            Me.ConnectionUri = connectionUri
            Me.Encryption = encryption
        End Sub

        Public Overrides Function ToString() As String
            Return ConnectionUri.ToString()
        End Function

    End Class

End Namespace

Namespace Client.Tracker

    Public Enum TrackerState
        Unknown
        Ok
        Offline
        InvalidResponse
    End Enum

    Public Class AnnounceParameters
        Public Property Infohash As Byte()
        Public Property PeerId As String
        Public Property Port As Integer
        Public Property SupportsEncryption As Boolean
        Public Property RequireEncryption As Boolean
        Public Property BytesUploaded As Long
        Public Property BytesDownloaded As Long
        Public Property BytesLeft As Long
        Public Property ClientEvent As TorrentEvent
    End Class

    Public Class ScrapeParameters
        Public Property InfoHash As Byte()
    End Class

    Public Class TrackerResponseEventArgs
        Inherits EventArgs

        Public ReadOnly Property Tracker As Tracker
        ''' <summary>
        ''' The state object given to Announce or Scrape.
        ''' </summary>
        Public ReadOnly Property State As Object
        Public ReadOnly Property Successful As Boolean

        Public Sub New(tracker As Tracker, state As Object, successful As Boolean)
            Me.Tracker = tracker
            Me.State = state
            Me.Successful = successful
        End Sub
    End Class

    Public Class AnnounceResponseEventArgs
        Inherits TrackerResponseEventArgs

        Public ReadOnly Property Peers As List(Of Peer)

        Public Sub New(tracker As Tracker, state As Object, successful As Boolean)
            Me.New(tracker, state, successful, New List(Of Peer))
        End Sub

        Public Sub New(tracker As Tracker, state As Object, successful As Boolean, peers As List(Of Peer))
            MyBase.New(tracker, state, successful)
            Me.Peers = peers
        End Sub
    End Class

    Public Class ScrapeResponseEventArgs
        Inherits TrackerResponseEventArgs

        Public Sub New(tracker As Tracker, state As Object, successful As Boolean)
            MyBase.New(tracker, state, successful)
        End Sub
    End Class

    ''' <summary>
    ''' A tracker at Uri. A derived client sends the announce and scrape requests and reports each
    ''' answer through RaiseAnnounceComplete or RaiseScrapeComplete.
    ''' </summary>
    Public MustInherit Class Tracker

        Public Event BeforeAnnounce As EventHandler
        Public Event AnnounceComplete As EventHandler(Of AnnounceResponseEventArgs)
        Public Event BeforeScrape As EventHandler
        Public Event ScrapeComplete As EventHandler(Of ScrapeResponseEventArgs)

        Public ReadOnly Property Uri As Uri
        Public Property CanAnnounce As Boolean
        Public Property CanScrape As Boolean
        Public Property Status As TrackerState
        Public Property FailureMessage As String = ""
        Public Property WarningMessage As String = ""
        Public Property Complete As Integer
        Public Property Incomplete As Integer
        Public Property Downloaded As Integer
        Public Property MinUpdateInterval As TimeSpan = TimeSpan.FromMinutes(3)
        Public Property UpdateInterval As TimeSpan = TimeSpan.FromMinutes(30)

        Protected Sub New(uri As Uri)
            Me.Uri = uri
        End Sub

        Public MustOverride Sub Announce(parameters As AnnounceParameters, state As Object)
        Public MustOverride Sub Scrape(parameters As ScrapeParameters, state As Object)

        Protected Sub RaiseBeforeAnnounce()
            RaiseEvent BeforeAnnounce(Me, EventArgs.Empty)
        End Sub

        Protected Sub RaiseAnnounceComplete(e As AnnounceResponseEventArgs)
            RaiseEvent AnnounceComplete(Me, e)
        End Sub

        Protected Sub RaiseBeforeScrape()
            RaiseEvent BeforeScrape(Me, EventArgs.Empty)
        End Sub

        Protected Sub RaiseScrapeComplete(e As ScrapeResponseEventArgs)
            RaiseEvent ScrapeComplete(Me, e)
        End Sub

        Public Overrides Function ToString() As String
            Return Uri.ToString()
        End Function

    End Class

End Namespace
