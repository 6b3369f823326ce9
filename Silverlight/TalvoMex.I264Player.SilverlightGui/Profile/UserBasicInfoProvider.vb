' Holds the signed-in user's basic info and is exported for composition. Session events drive it:
' each login runs LoadInfo, which sends a JSON request carrying the session token, and logout sets
' Info to Nothing. Every change to Info raises PropertyChanged through its notifier and then
' InfoChanged. Dispose detaches the session subscriptions.
Imports System.ComponentModel
Imports System.ComponentModel.Composition

Namespace Profile
    <Export()>
    Public Class UserBasicInfoProvider : Implements INotifyPropertyChanged, IDisposable

        Private ReadOnly _info As ChangeNotifier(Of UserBasicInfo)
        Private _eventSubscription As IDisposable

        Public Sub New()
            ' The notifier must exist before registering, because True makes
            ' RegisterSessionEventPair call LoadInfo at once when a session is already active.
            _info = New ChangeNotifier(Of UserBasicInfo)(Function() Info, AddressOf OnPropertyChanged)

            _eventSubscription = SessionManager.Instance.RegisterSessionEventPair( _
                Sub(sm)
                    LoadInfo()
                End Sub, _
                Sub(sm)
                    Me.Info = Nothing
                End Sub, _
                True)
        End Sub

        Private Sub LoadInfo()

            Dim request As New Data.JsonObjectDownloader(Of UserBasicInfo)(My.Resources.Urls.UserBasicInfo)
            ' This throws when logged off; LoadInfo is reached only from the LoggedIn callback or
            ' the initial call, which both require a token.
            SessionManager.Instance.SetSessionToken(request)
            AddHandler request.DownloadComplete, _
                Sub(sender As Object, e As Data.JsonObjectDownloadCompleteEventArgs(Of UserBasicInfo))
                    If e.Exception IsNot Nothing Then
                        ' On failure Info keeps its previous value, which is Nothing after a
                        ' logout.
                        Debug.WriteLine("Can't load basic info: {0}", e.Exception)
                    Else
                        Info = e.Object
                    End If
                End Sub
            request.Start()
        End Sub

        Public Property Info As UserBasicInfo
            Get
                Return _info
            End Get
            Set(ByVal value As UserBasicInfo)
                ' UserBasicInfo does not override Equals, so this compares references. For
                ' example, clearing Info twice on repeated logouts raises no events the second
                ' time.
                If Object.Equals(Me.Info, value) Then
                    Exit Property
                End If
                _info.Value = value
                RaiseEvent InfoChanged(Me, EventArgs.Empty)
            End Set
        End Property

        Protected Sub OnPropertyChanged(ByVal propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        Public Event InfoChanged As EventHandler

#Region "IDisposable Support"
        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' The disposedValue guard means a second Dispose does not call Dispose on the
            ' subscription field, which is already Nothing.
            If Not Me.disposedValue Then
                If disposing Then
                    _eventSubscription.Dispose()
                    _eventSubscription = Nothing
                End If

            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class
End Namespace
