' Holds the one login session for the whole application. Login posts form-encoded credentials to a
' token URL and keeps the token that comes back. A 30-minute dispatcher timer then posts that
' token to a renewal URL. Login and renewal share one WebClient, so its single completion handler
' uses _loginInProgress and IsLoggedOn to decide whether a reply installs a token or clears the
' session. Token and user-name changes go through notifier fields that raise PropertyChanged.
' Other code stamps the token onto requests with SetSessionToken and follows login and logout
' through RegisterSessionEventPair.
Imports System.ComponentModel
Imports System.Windows.Browser
Imports System.Windows.Threading

Namespace Profile
    Public Class SessionManager
        Implements IDisposable
        Implements INotifyPropertyChanged
        ''' <summary>
        ''' Request header name that both SetSessionToken overloads use to carry the token.
        ''' </summary>
        Public Const SESSION_TOKEN_HEADER_NAME As String = "X-SessionToken"

        ''' <summary>
        ''' Created eagerly, and the constructor is private, so every caller shares this one object
        ''' through Instance.
        ''' </summary>
        Private Shared ReadOnly _instance As SessionManager = New SessionManager()
        ''' <summary>
        ''' The notifier is given selectors for both Token and IsLoggedOn because the logged-on
        ''' state is derived entirely from this value.
        ''' </summary>
        Private ReadOnly _token As MultiplePropertyChangeNotifier(Of String)
        ''' <summary>
        ''' True from the moment a login upload is sent until its reply is handled. It lets the
        ''' completion handler tell a login reply from a renewal reply, and it makes repeated Login
        ''' calls return early.
        ''' </summary>
        Private _loginInProgress As Boolean
        Private ReadOnly _userName As ChangeNotifier(Of String)


        ''' <summary>
        ''' Created only by StartTimer and cleared by DisposeTimer; WithEvents re-attaches the Tick
        ''' handler whenever this field is reassigned.
        ''' </summary>
        Private WithEvents _renewTimer As DispatcherTimer
        ''' <summary>
        ''' Carries both login and renewal uploads; a WebClient runs one request at a time, which is
        ''' why Login and the Tick handler check IsBusy.
        ''' </summary>
        Private WithEvents _webClient As Net.WebClient

        Private Sub New()
            _token = New MultiplePropertyChangeNotifier(Of String)(Function() Token, AddressOf OnPropertyChanged, Function() IsLoggedOn)
            _userName = New ChangeNotifier(Of String)(Function() UserName, AddressOf OnPropertyChanged)
            _webClient = New Net.WebClient()
        End Sub

        Public Shared ReadOnly Property Instance As SessionManager
            Get
                Return _instance
            End Get
        End Property

        Public ReadOnly Property IsLoggedOn As Boolean
            Get
                ' An empty token counts as logged off, just like Nothing.
                Return Not String.IsNullOrEmpty(_token)
            End Get
        End Property

        ''' <summary>
        ''' LoggingOut fires while the token is still set, so its handlers can still make
        ''' authenticated calls; LoggedOut fires after the token, the user name and the timer are
        ''' gone.
        ''' </summary>
        Public Sub Logout()
            RaiseEvent LoggingOut(Me, EventArgs.Empty)
            Token = Nothing
            UserName = Nothing
            DisposeTimer()
            RaiseEvent LoggedOut(Me, EventArgs.Empty)
        End Sub

        Public Sub ForceLogin(ByVal userName As String, ByVal token As String)
            ForceLogin(userName, token, False)
        End Sub

        ''' <summary>
        ''' Installs a session without contacting the server. The user name is set before the token,
        ''' so handlers reacting to the token change already see the name. LoggedIn is raised only
        ''' when triggerEvent is True, and the two-argument overload passes False.
        ''' </summary>
        Public Sub ForceLogin(ByVal userName As String, ByVal token As String, ByVal triggerEvent As Boolean)
            If String.IsNullOrEmpty(userName) Then
                Throw New ArgumentException("userName is nothing or empty.", "userName")
            End If
            If String.IsNullOrEmpty(token) Then
                Throw New ArgumentException("token is nothing or empty.", "token")
            End If

            Me.UserName = userName
            Me.Token = token
            StartTimer()
            If triggerEvent Then
                RaiseEvent LoggedIn(Me, EventArgs.Empty)
            End If
        End Sub

        Public Sub Login(ByVal userName As String, ByVal passWord As String)
            If String.IsNullOrEmpty(userName) Then
                Throw New ArgumentException("userName is nothing or empty.", "userName")
            End If
            If String.IsNullOrEmpty(passWord) Then
                Throw New ArgumentException("passWord is nothing or empty.", "passWord")
            End If
            ' Login must not replace an existing session; callers are expected to call Logout
            ' first.
            If Me.IsLoggedOn Then
                Throw New InvalidOperationException("We have already logged on.")
            End If
            If Me._loginInProgress Then
                'Do nothing if thing is already in progress.

                Return
            End If


            ' A busy client is usually running a renewal. That upload is cancelled and Login is
            ' retried from its completion, and the handler receives itself as self so it can
            ' detach after running once. The class's own completion handler ignores the cancelled
            ' result.
            If _webClient.IsBusy Then
                'Cancel the ongoing operation and do it later
                AddHandler _webClient.UploadStringCompleted, FixedPoint.Create(Of Net.UploadStringCompletedEventHandler)(
                    Function(self)
                        Return Sub()
                                   RemoveHandler _webClient.UploadStringCompleted, self
                                   Login(userName, passWord)
                               End Sub
                    End Function)
                _webClient.CancelAsync()
            Else
                ' This one-shot handler runs when the reply is processed. Only if a token was
                ' installed does it store the lowercased user name and raise LoggedIn; on failure
                ' nothing but LoginProcessCompleted is raised. The token is therefore set briefly
                ' before the user name is.
                AddHandler LoginProcessCompleted, FixedPoint.Create(Of EventHandler)(
                    Function(self)
                        Return Sub()
                                   RemoveHandler LoginProcessCompleted, self
                                   If IsLoggedOn Then
                                       Me.UserName = userName.ToLower()
                                       RaiseEvent LoggedIn(Me, EventArgs.Empty)
                                   End If
                               End Sub
                    End Function)
                ' Set before the upload starts so that the completion handler treats the reply as
                ' a login and accepts its token.
                Me._loginInProgress = True
                _webClient.Headers(Net.HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
                ' Both values are URL-encoded so that reserved characters cannot break the form
                ' fields; for example, a password of p@ss&x is sent as password=p%40ss%26x.
                _webClient.UploadStringAsync(New Uri(My.Resources.Urls.GetSessionToken), String.Format("userName={0}&password={1}", HttpUtility.UrlEncode(userName), HttpUtility.UrlEncode(passWord)))
            End If

        End Sub

        Public Property Token As String
            Get
                Return _token
            End Get
            Private Set(ByVal value As String)
                ' The setter is private; assigning through the notifier is what raises
                ' PropertyChanged for Token and IsLoggedOn.
                _token.Value = value
            End Set
        End Property

        Public Property UserName As String
            Get
                Return _userName
            End Get
            Private Set(ByVal value As String)
                _userName.Value = value
            End Set
        End Property

        ''' <summary>
        ''' Skips the tick while any upload is in flight and when logged off. Otherwise it posts the
        ''' current token as plain text, and the shared completion handler either installs the
        ''' returned token or clears the session.
        ''' </summary>
        Private Sub _renewTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _renewTimer.Tick
            If _webClient.IsBusy Then
                Exit Sub
            End If
            If Not Me.IsLoggedOn Then
                Exit Sub
            End If
            _webClient.Headers(Net.HttpRequestHeader.ContentType) = "text/plain"
            _webClient.UploadStringAsync(New Uri(My.Resources.Urls.RenewSessionToken), Me._token)
        End Sub

        Public Sub SetSessionToken(ByVal client As Net.WebClient)
            If client Is Nothing Then
                Throw New ArgumentNullException("client", "client is nothing.")
            End If
            If Not Me.IsLoggedOn Then
                Throw New InvalidOperationException("Not logged on")
            End If
            ' Throws when logged off rather than sending a request with no token.
            client.Headers(SESSION_TOKEN_HEADER_NAME) = Me._token
        End Sub

        Public Sub SetSessionToken(Of T)(ByVal client As Data.JsonObjectDownloader(Of T))
            If client Is Nothing Then
                Throw New ArgumentNullException("client", "client is nothing.")
            End If
            If Not Me.IsLoggedOn Then
                Throw New InvalidOperationException("Not logged on")
            End If
            client.AdditionalHeaders(SESSION_TOKEN_HEADER_NAME) = Me._token
        End Sub

        Private Sub DisposeTimer()
            If _renewTimer IsNot Nothing Then
                _renewTimer.Stop()
                _renewTimer = Nothing
            End If
        End Sub

        Private Sub StartTimer()
            ' Creating the timer only when none exists makes repeated calls after each renewal
            ' harmless, so the 30-minute cycle is not restarted.
            If _renewTimer Is Nothing Then
                _renewTimer = New DispatcherTimer()
                _renewTimer.Interval = TimeSpan.FromMinutes(30)
                _renewTimer.Start()
            End If
        End Sub

        Private Sub _webClient_UploadStringCompleted(ByVal sender As Object, ByVal e As System.Net.UploadStringCompletedEventArgs) Handles _webClient.UploadStringCompleted
            ' A cancelled upload only makes way for a retried Login, so it leaves the session
            ' state untouched.
            If e.Cancelled Then
                Exit Sub
            End If
            ' A successful reply is accepted only for a pending login or a live session; a reply
            ' that arrives after Logout falls through and leaves the session cleared.
            If e.Error Is Nothing AndAlso (_loginInProgress OrElse IsLoggedOn) Then
                Token = e.Result
                Debug.Assert(Not String.IsNullOrEmpty(_token), "Server returned nothing with no error code.")
                StartTimer()

            Else
                ' Any error, including a failed renewal, ends the session here without raising
                ' LoggingOut or LoggedOut. The timer keeps running, but its ticks exit early while
                ' logged off.
                Token = Nothing
                UserName = Nothing
            End If
            ' The flag is cleared before the event is raised so that the one-shot handler from
            ' Login sees the finished state.
            If _loginInProgress Then
                _loginInProgress = False
                RaiseEvent LoginProcessCompleted(Me, EventArgs.Empty)
            End If
        End Sub

        ''' <summary>
        ''' Registers the callbacks that should be executed when the user logs in and logs out.
        ''' </summary>
        ''' <param name="onLoggedIn">The callback to be executed when the user logs in.</param>
        ''' <param name="onLoggingOut">The callback to be executed when the user logs out.</param>
        ''' <param name="callOnInitialIfLoggedIn">The flag used to indicate whether the callback should be executed if the user has already logged in.</param>
        ''' <returns>
        ''' The <see cref="IDisposable"/> object used to unregister the callbacks.
        ''' </returns>
        ''' <exception cref="ArgumentNullException">
        ''' <i>onLoggedIn</i> or <i>onLoggingOut</i> is null.
        ''' </exception>
        Public Function RegisterSessionEventPair(ByVal onLoggedIn As Action(Of SessionManager), ByVal onLoggingOut As Action(Of SessionManager), ByVal callOnInitialIfLoggedIn As Boolean) As IDisposable
            If onLoggedIn Is Nothing Then
                Throw New ArgumentNullException("onLoggedIn", "onLoggedIn is nothing.")
            End If
            If onLoggingOut Is Nothing Then
                Throw New ArgumentNullException("onLoggingOut", "onLoggingOut is nothing.")
            End If

            ' Both subscriptions are collected so that disposing the result detaches both.
            ' onLoggingOut is tied to LoggedOut, so it runs after the token and user name are
            ' cleared.
            Dim result As New DisposableCollection()
            result.Add(Observable.FromEvent(
                           Sub(h As EventHandler)
                               AddHandler LoggedIn, h
                           End Sub,
                           Sub(h As EventHandler)
                               RemoveHandler LoggedIn, h
                           End Sub).Subscribe(Sub() onLoggedIn(Me)))
            result.Add(Observable.FromEvent(
                           Sub(h As EventHandler)
                               AddHandler LoggedOut, h
                           End Sub,
                           Sub(h As EventHandler)
                               RemoveHandler LoggedOut, h
                           End Sub).Subscribe(Sub() onLoggingOut(Me)))
            ' Lets a late subscriber catch up on a session that already exists; without this,
            ' onLoggedIn would wait for the next login.
            If callOnInitialIfLoggedIn AndAlso IsLoggedOn Then
                onLoggedIn(Me)
            End If
            Return result
        End Function

        ''' <summary>
        ''' Hidden from the editor because its main consumer is the one-shot handler that Login
        ''' attaches.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Event LoginProcessCompleted As EventHandler
        Public Event LoggedIn As EventHandler
        Public Event LoggedOut As EventHandler
        Public Event LoggingOut As EventHandler

        ''' <summary>
        ''' The notifier fields call this back with the name of each changed property.
        ''' </summary>
        Protected Sub OnPropertyChanged(ByVal propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

#Region "IDisposable Support"
        Private disposedValue As Boolean ' To detect redundant calls


        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' The disposing branch only stops the renewal timer.
            If Not Me.disposedValue Then
                If disposing Then
                    DisposeTimer()
                End If

            End If
            Me.disposedValue = True
        End Sub

#End Region
        Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    End Class
End Namespace
