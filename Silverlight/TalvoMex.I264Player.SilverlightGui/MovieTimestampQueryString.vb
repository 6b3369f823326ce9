Imports TalvoMex.I264Player.Silverlight.InteropContracts.Host
Imports TalvoMex.I264Player.SilverlightGui.Interop

Public NotInheritable Class MovieTimestampQueryString

    Private Sub New()

    End Sub


    ''' <summary>
    ''' Resolved on first use, so the service manager is only queried once a timestamp is first
    ''' needed.
    ''' </summary>
    Private Shared _miscServices As New Lazy(Of IMiscServices)(
                    Function() ServiceManager.GetService(Of IMiscServices)()
                    )


    Private Shared Sub SetTimestamp(ByVal timestamp As Long)
        ' Replaces the whole global query string rather than appending to it; a timestamp of 1234
        ' gives "ts=1234".
        Data.JsonObjectDownloaderGlobalSettings.GlobalAdditionalQueryString = "ts=" & timestamp.ToString
    End Sub

    ''' <summary>
    ''' Gets the current latest video timestamp and updates it as a global query string for all
    ''' JSON query requests. Also fires an asynchronous request to the host server to update the
    ''' current latest video timestamp.
    ''' </summary>
    Public Shared Sub UpdateTimestamp()
        ' Set to current value
        SetTimestamp(_miscServices.Value.RecordedMovieTimestamp)

        ' Request server to get latest timestamp so that we can update the timestamp value if
        ' there are new data.
        _miscServices.Value.UpdateLatestMovieTimestampAsync.Subscribe(
            Sub(ts As Long)
                ' This can run after requests have already gone out with the older value.
                SetTimestamp(ts)
            End Sub,
            Sub(ex As Exception)
                ex.ToString()
            End Sub)
    End Sub

End Class
