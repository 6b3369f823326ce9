''' <summary>
''' Holds serializable start-up values: a NAT traversal server address and port, raw torrent bytes
''' and tracker addresses. Equality and hashing look only at the torrent bytes, so two instances
''' with different addresses still compare equal. The hash is computed on first request and cached.
''' </summary>
<Serializable> _
Public Class UdtBitTorrentMediaReceiverInitData


    Public Property NatTraversalServerAddress As String
    Public Property NatTraversalServerPort As Integer

    Dim _torrentData As Byte()
    Public Property TorrentData As Byte()
        Get
            Return _torrentData
        End Get
        Set(value As Byte())
            _torrentData = value
            ' Reassigning the bytes clears the cached hash so it is rebuilt, but changing bytes
            ' inside the existing array does not clear it.
            _hashCode = Nothing
        End Set
    End Property


    Public Property TrackerAddresses As String()


    Public Overrides Function Equals(obj As Object) As Boolean
        Dim data As UdtBitTorrentMediaReceiverInitData = TryCast(obj, UdtBitTorrentMediaReceiverInitData)
        If data Is Nothing Then
            Return False
        End If
        If TorrentData Is Nothing Then
            Return data.TorrentData Is Nothing
        End If
        If data.TorrentData Is Nothing Then
            Return False
        End If
        ' A length check lets arrays of different sizes fail before the byte-by-byte comparison.
        If TorrentData.Length <> data.TorrentData.Length Then
            Return False
        End If
        Return TorrentData.SequenceEqual(data.TorrentData)
    End Function

    Dim _hashCode As Integer?

    Private Sub EnsureHashCode()
        If _hashCode.HasValue Then Return

        If TorrentData Is Nothing Then
            _hashCode = 0
        Else
            Dim index As Integer = -1

            ' Aggregate without a seed uses the first byte as its starting value and folds each
            ' later byte in by Xor, so an empty array throws here.
            _hashCode = TorrentData.Aggregate(Function(seed As Byte, b As Byte)
                                                  index += 1
                                                  Return seed Xor (b << (index Mod 4) * 8)
                                              End Function)
        End If

    End Sub

    Public Overrides Function GetHashCode() As Integer
        EnsureHashCode()

        Return _hashCode.Value
    End Function


End Class
