' Implements a BitTorrent tracker client that sends announce and scrape requests to a server
' through a per-endpoint request processor, then parses the bencoded replies into peer lists and
' swarm counts. Announce and Scrape first resolve the tracker endpoint with CheckServerEndPoint,
' build a key/value request, and hand it to EnqueueRequest. The reply comes back later through
' AnnounceReceived or ScrapeReceived, which raise the completion events. The processor cache and
' the random generator are shared by all instances, while the tracker id and endpoint belong to
' one instance and persist between requests.
Imports System.Text
Imports MonoTorrent.BEncoding
Imports System.Net
Imports MonoTorrent.Common
Imports System.Linq
Imports MonoTorrent.Client
Imports MonoTorrent.Client.Encryption
Imports MonoTorrent.Client.Tracker
Imports System.Web

Namespace Client
    Public Class UdtTrackerClient
        Inherits Global.MonoTorrent.Client.Tracker.Tracker

#Region "Member Variables"

        ''' <summary>
        ''' Empty until an announce reply carries "tracker id"; from then on it is echoed as
        ''' "trackerid" on every later announce.
        ''' </summary>
        Private _trackerId As String
        ''' <summary>
        ''' Resolved on first use by CheckServerEndPoint and kept for the life of the instance; it
        ''' is also the key into the shared processor cache.
        ''' </summary>
        Private _serverEndPoint As IPEndPoint
        Private _key As String
        ''' <summary>
        ''' One generator shared by all instances, so every use of it is locked.
        ''' </summary>
        Private Shared ReadOnly _random As New Random

        ' Cache for request processors of trackers
        Private Shared _processors As New Dictionary(Of IPEndPoint, UdtTrackerClientProcessor)

#End Region

#Region "Properties"

        ''' <summary>
        ''' Shared by all instances; when False, any "tcp peers" entry in an announce reply is
        ''' skipped.
        ''' </summary>
        Public Shared Property AllowTcpPeers As Boolean = True

        ''' <summary>
        ''' Generated once per instance and sent unchanged with every announce.
        ''' </summary>
        Public Property Key As String
            Get
                Return _key
            End Get
            Private Set(value As String)
                _key = value
            End Set
        End Property

#End Region

        Public Sub New(ByVal uri As Uri)
            MyBase.New(uri)

            ' Always announce & scrape
            CanAnnounce = True
            CanScrape = True

            ' Generate uniqe key
            Dim keyValue As Byte() = New Byte(7) {}
            ' The lock is needed because Random is not safe for concurrent use and constructors
            ' may run on several threads.
            SyncLock _random
                _random.NextBytes(keyValue)
            End SyncLock
            ' Eight random bytes are URL-encoded, so non-printable bytes become percent escapes
            ' and the key is between 8 and 24 characters long.
            Me.Key = HttpUtility.UrlEncode(keyValue)
        End Sub

        ''' <summary>
        ''' Returns True at once if an endpoint is already cached. A literal IP in the URI host is
        ''' used directly; otherwise DNS is queried. Failures are not cached, so a later call tries
        ''' again.
        ''' </summary>
        Public Function CheckServerEndPoint() As Boolean
            If _serverEndPoint IsNot Nothing Then
                Return True
            End If

            ' Try to parse ip address from uri
            Dim address As IPAddress = Nothing
            If IPAddress.TryParse(Uri.Host, address) Then
                _serverEndPoint = New IPEndPoint(address, Uri.Port)
                Return True
            Else
                ' Try to resolve host name
                Try
                    For Each ipAddress As IPAddress In Dns.GetHostEntry(Uri.Host).AddressList
                        ' Only the first IPv4 address is taken; a host with only IPv6 addresses
                        ' leaves the endpoint unset and returns False without changing Status.
                        If ipAddress.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                            ' Prefer IPv4
                            _serverEndPoint = New IPEndPoint(ipAddress, Uri.Port)
                            Exit For
                        End If
                    Next

                    If _serverEndPoint Is Nothing Then
                        Return False
                    End If
                Catch ex As Exception
                    ' Status and FailureMessage are set only when the DNS lookup throws, not when
                    ' it finds no usable address.
                    Me.Status = TrackerState.Offline
                    Me.FailureMessage = "Couldn't resolve server ip address"

                    Return False
                End Try
            End If

            Return True
        End Function

        ''' <summary>
        ''' Every instance that targets the same server endpoint shares one processor. Lookup and
        ''' insert happen under one lock so two threads cannot both create a processor. Callers must
        ''' resolve _serverEndPoint first because a dictionary key cannot be Nothing.
        ''' </summary>
        Private Sub EnqueueRequest(ByVal state As UdtTrackerRequestState)
            Dim processor As UdtTrackerClientProcessor = Nothing
            SyncLock _processors
                If (Not _processors.TryGetValue(Me._serverEndPoint, processor)) Then
                    processor = New UdtTrackerClientProcessor(Me._serverEndPoint)
                    _processors.Add(Me._serverEndPoint, processor)
                End If
            End SyncLock
            ' The request is handed over outside the lock so a slow enqueue does not block other
            ' trackers.
            processor.EnqueueRequest(state)
        End Sub

        ''' <summary>
        ''' When the endpoint cannot be resolved, a failed completion event is raised at once.
        ''' Otherwise the result arrives asynchronously through AnnounceReceived.
        ''' </summary>
        Public Overrides Sub Announce(ByVal parameters As AnnounceParameters, ByVal state As Object)
            RaiseBeforeAnnounce()

            ' Resolve server addr
            If Not CheckServerEndPoint() Then
                RaiseAnnounceComplete(New AnnounceResponseEventArgs(Me, state, False))
                Return
            End If

            ' Prepare request
            Dim requestState As New UdtTrackerRequestState With {.Callback = AddressOf AnnounceReceived, .State = state, .IsScrape = False}
            With requestState.RequestData
                ' The raw info hash bytes are URL-encoded; the scrape path encodes them the same
                ' way.
                .Add("info_hash", HttpUtility.UrlEncode(parameters.Infohash))
                .Add("peer_id", parameters.PeerId)
                .Add("port", parameters.Port.ToString)
                If (parameters.SupportsEncryption) Then
                    .Add("supportcrypto", "1")
                End If
                If (parameters.RequireEncryption) Then
                    .Add("requirecrypto", "1")
                End If
                .Add("uploaded", parameters.BytesUploaded.ToString)
                .Add("downloaded", parameters.BytesDownloaded.ToString)
                .Add("left", parameters.BytesLeft.ToString)
                .Add("compact", "1")
                ' Always asks for up to 100 peers, regardless of the parameters.
                .Add("numwant", "100")
                .Add("key", Me.Key)
                If parameters.ClientEvent <> TorrentEvent.None Then
                    ' The enum name is lower-cased, so Started is sent as "started"; None sends no
                    ' event key.
                    .Add("event", parameters.ClientEvent.ToString.ToLower)
                End If

                If Not String.IsNullOrEmpty(_trackerId) Then
                    .Add("trackerid", _trackerId)
                End If
            End With

            ' Enqueue request
            EnqueueRequest(requestState)
        End Sub

        ''' <summary>
        ''' Follows the same resolve, build and enqueue order as Announce, but sends only the info
        ''' hash.
        ''' </summary>
        Public Overrides Sub Scrape(ByVal parameters As ScrapeParameters, ByVal state As Object)
            RaiseBeforeScrape()

            ' Resolve server addr
            If Not CheckServerEndPoint() Then
                RaiseScrapeComplete(New ScrapeResponseEventArgs(Me, state, False))
                Return
            End If

            ' Prepare request
            Dim requestState As New UdtTrackerRequestState With {.Callback = AddressOf ScrapeReceived, .State = state, .IsScrape = True}
            With requestState.RequestData
                .Add("info_hash", HttpUtility.UrlEncode(parameters.InfoHash))
            End With

            ' Enqueue request
            EnqueueRequest(requestState)
        End Sub

        ''' <summary>
        ''' Both messages are cleared first, so success is judged only by what this reply sets. A
        ''' "failure reason" in a well-formed reply leaves Status Ok but still reports failure. If
        ''' parsing throws partway, the peers decoded so far are still passed to the event.
        ''' </summary>
        Private Sub AnnounceReceived(state As UdtTrackerRequestState)
            Me.FailureMessage = String.Empty
            Me.WarningMessage = String.Empty
            Dim peers As New List(Of Peer)
            If state.Exception IsNot Nothing Then
                ' Set the appropriate error for failure.
                Me.FailureMessage = String.Format("Error occured while announcing: {0}", state.Exception.ToString())
                Me.Status = TrackerState.Offline
            Else
                Try
                    HandleAnnounce(state.Response, peers)

                    Me.Status = TrackerState.Ok
                Catch ex As Exception
                    Me.FailureMessage = "Invalid response data"
                    Me.Status = TrackerState.InvalidResponse
                End Try
            End If

            'Raise the complete event.
            RaiseAnnounceComplete(New AnnounceResponseEventArgs(Me, state.State, String.IsNullOrEmpty(Me.FailureMessage), peers))
        End Sub

        ''' <summary>
        ''' Fails on a transport exception, a missing "files" key, or any cast or conversion error.
        ''' The counts of each torrent entry overwrite the previous ones, so when "files" holds
        ''' several entries the last one wins.
        ''' </summary>
        Private Sub ScrapeReceived(state As UdtTrackerRequestState)
            Dim failed = False
            If state.Exception IsNot Nothing Then
                failed = True
            ElseIf state.Response.ContainsKey("files") = False Then
                failed = True
            Else
                Try
                    Dim dict = DirectCast(state.Response("files"), BEncodedDictionary)
                    For Each torrentInfoPair As KeyValuePair(Of BEncodedString, BEncodedValue) In dict
                        Dim torrentInfo = DirectCast(torrentInfoPair.Value, BEncodedDictionary)
                        ' Each dictionary key in 'torrentInfo' is statistical information
                        ' about the torrent. For the moment Monotorrent only looks at
                        ' Complete, downloaded, incomplete
                        For Each keypair As KeyValuePair(Of BEncodedString, BEncodedValue) In torrentInfo

                            ' Keys other than these three are ignored.
                            Select Case keypair.Key.ToString()
                                Case "complete"
                                    ' CInt throws on values outside Int32 range, which marks the
                                    ' scrape as failed.
                                    Complete = CInt(DirectCast(keypair.Value, BEncodedNumber).Number)
                                Case "downloaded"
                                    Downloaded = CInt(DirectCast(keypair.Value, BEncodedNumber).Number)
                                Case "incomplete"
                                    Incomplete = CInt(DirectCast(keypair.Value, BEncodedNumber).Number)
                            End Select
                        Next
                    Next
                Catch ex As Exception
                    failed = True
                End Try
            End If

            ' Raise the complete event.
            RaiseScrapeComplete(New ScrapeResponseEventArgs(Me, state.State, Not failed))
        End Sub

        ''' <summary>
        ''' Accepts a list (of dictionaries or compact strings) or a single compact string. Any
        ''' other value type throws; in HandleAnnounce that reaches AnnounceReceived and marks the
        ''' reply invalid. When highPriority is set, the new peers go before the existing ones.
        ''' </summary>
        Private Shared Sub DecodePeers(ByVal peers As List(Of Peer), ByVal keypair As KeyValuePair(Of BEncodedString, BEncodedValue), ByVal protocol As String, ByVal highPriority As Boolean)
            Dim newPeers As IList(Of Peer)
            If TypeOf keypair.Value Is BEncodedList Then
                newPeers = DecodePeers(DirectCast(keypair.Value, BEncodedList), protocol)
            ElseIf TypeOf keypair.Value Is BEncodedString Then
                newPeers = DecodePeers(DirectCast(keypair.Value, BEncodedString), protocol)
            Else
                Throw New ArgumentException("keypair.Value must be either a BEncodedList or a BEncodedString", "keypair")
            End If

            If highPriority Then
                peers.InsertRange(0, newPeers)
            Else
                peers.AddRange(newPeers)
            End If
        End Sub

        ''' <summary>
        ''' Numbers are parsed from their text form, so a value that is not an integer throws and
        ''' the whole reply is treated as invalid. Intervals are in seconds: "interval" 1800 gives
        ''' an UpdateInterval of 30 minutes.
        ''' </summary>
        Private Sub HandleAnnounce(ByVal dict As BEncodedDictionary, ByVal peers As List(Of Peer))
            Dim tcpPeers As New List(Of Peer) ' We build this collection in case we need/want to prefer TCP peers when returning data
            For Each keypair As KeyValuePair(Of BEncodedString, BEncodedValue) In dict
                Select Case keypair.Key.Text
                    Case "complete"
                        Me.Complete = Convert.ToInt32(keypair.Value.ToString())
                    Case "incomplete"
                        Me.Incomplete = Convert.ToInt32(keypair.Value.ToString())
                    Case "downloaded"
                        Me.Downloaded = Convert.ToInt32(keypair.Value.ToString())
                    Case "tracker id"
                        _trackerId = keypair.Value.ToString()
                    Case "min interval"
                        MinUpdateInterval = TimeSpan.FromSeconds(Integer.Parse(keypair.Value.ToString()))
                    Case "interval"
                        UpdateInterval = TimeSpan.FromSeconds(Integer.Parse(keypair.Value.ToString()))
                    Case "peers"
                        ' Entries in the main list use the default peer scheme from UdtSupport.
                        DecodePeers(peers, keypair, UdtSupport.DEFAULT_PROTOCOL_SCHEME_FOR_PEERS, False)
                    Case "tcp peers"
                        If (AllowTcpPeers) Then
                            DecodePeers(tcpPeers, keypair, "tcp", False)
                        End If
                    Case "failure reason"
                        Me.FailureMessage = keypair.Value.ToString()
                    Case "warning message"
                        Me.WarningMessage = keypair.Value.ToString()
                End Select
            Next

            If tcpPeers.Count > 0 Then
                ' If we have at least one peer from the tcp list, remove all peers for that address from the main list
                ' and prepend it to the main list
                peers.RemoveAll(Function(p) tcpPeers.Exists(Function(p2) p2.ConnectionUri.Authority.Equals(p.ConnectionUri.Authority)))
                peers.InsertRange(0, tcpPeers)
            End If
        End Sub

        ''' <summary>
        ''' Malformed entries are dropped one at a time, so one bad entry does not discard the
        ''' others. Values that are neither dictionaries nor strings are skipped silently.
        ''' </summary>
        Friend Shared Function DecodePeers(ByVal peers As BEncodedList, ByVal protocol As String) As MonoTorrentCollection(Of Peer)
            Dim newPeers As MonoTorrentCollection(Of Peer) = New MonoTorrentCollection(Of Peer)(peers.Count)
            For Each value As BEncodedValue In peers
                Try
                    If TypeOf value Is BEncodedDictionary Then
                        newPeers.Add(DecodeFromDict(DirectCast(value, BEncodedDictionary), protocol))
                    ElseIf TypeOf value Is BEncodedString Then
                        For Each peer As Peer In DecodePeers(DirectCast(value, BEncodedString), protocol)
                            newPeers.Add(peer)
                        Next
                    End If

                Catch ex As Exception
                    'Ignore the malformed entry
                End Try
            Next

            Return newPeers
        End Function

        Private Shared Function DecodeFromDict(ByVal dict As BEncodedDictionary, ByVal protocol As String) As Peer
            Dim connectionUri As Uri
            Dim peerId As String
            If dict.ContainsKey("peer id") Then
                peerId = dict("peer id").ToString()
            ElseIf dict.ContainsKey("peer_id") Then
                peerId = dict("peer_id").ToString()
            Else
                peerId = String.Empty
            End If
            connectionUri = New Uri(String.Format("{2}://{0}:{1}", dict("ip"), dict("port"), protocol))
            Return New Peer(peerId, connectionUri, EncryptionTypes.All)
        End Function

        ''' <summary>
        ''' Compact form: each peer takes 6 bytes, four IPv4 octets followed by a 2-byte big-endian
        ''' port. The capacity estimate Length \ 6 + 1 covers every complete record.
        ''' </summary>
        Private Shared Function DecodePeers(ByVal peers As BEncodedString, ByVal protocol As String) As MonoTorrentCollection(Of Peer)
            Dim peersBytes As Byte() = peers.TextBytes
            Dim byteOffset As Integer = 0
            Dim sb As New StringBuilder(27)
            Dim newPeers As MonoTorrentCollection(Of Peer) = New MonoTorrentCollection(Of Peer)(peersBytes.Length \ 6 + 1)
            Dim port As UInt16

            ' Runs only while a full 6-byte record remains; 13 bytes yield two peers and the last
            ' byte is ignored.
            While (byteOffset + 5 < peersBytes.Length)
                ' One builder is cleared and reused for each record.
                sb.Remove(0, sb.Length)
                sb.Append(String.Format("{0}://", protocol))

                sb.Append(peersBytes(byteOffset))
                byteOffset += 1
                sb.Append("."c)

                sb.Append(peersBytes(byteOffset))
                byteOffset += 1
                sb.Append("."c)

                sb.Append(peersBytes(byteOffset))
                byteOffset += 1
                sb.Append("."c)

                sb.Append(peersBytes(byteOffset))
                byteOffset += 1

                ' BitConverter reads in machine order, and NetworkToHostOrder swaps the bytes into
                ' network order. The mask turns the signed value into 0 to 65535, so bytes 0x1A
                ' 0xE1 give port 6881 on either byte order.
                port = CUShort(IPAddress.NetworkToHostOrder(BitConverter.ToInt16(peersBytes, byteOffset)) And &HFFFF)
                byteOffset += 2
                sb.Append(":"c)
                sb.Append(port)

                Dim connectionUri As New Uri(sb.ToString)
                ' The compact form carries no peer id, so it is left empty.
                newPeers.Add(New Peer("", connectionUri, EncryptionTypes.All))
            End While
            Return newPeers
        End Function
    End Class
End Namespace
