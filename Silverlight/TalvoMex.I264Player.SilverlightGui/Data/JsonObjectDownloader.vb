' Fetches text from a URL through WebUtils.MakeRequestAsync and deserializes it into a T with
' Json.NET, reporting the result through DownloadComplete. A caller sets headers, body and user
' state, then calls Start. A request error or a parse error both arrive as the same event, which
' carries either the object or the exception, plus UserState. The shared Download overloads wrap a
' one-use instance in a Subject, so callers get an IObservable that yields the object then
' completes, or reports the error. A global query string is appended to every request URL.
Imports Newtonsoft.Json
Imports System.Text
Imports System.Windows
Imports TalvoMex.I264Player.SilverlightGui.WebUtils
Imports TalvoMex.I264Player.SilverlightGui.Profile
Imports System
Imports System.Collections.Generic

Namespace Data

    Public Class JsonObjectDownloader(Of T)
        Inherits DependencyObject

        Public Event DownloadComplete As EventHandler(Of JsonObjectDownloadCompleteEventArgs(Of T))

        Private _url As String
        Private _encoding As Encoding
        Private _isDownloading As Boolean


        Public Sub New(ByVal url As String)
            Me.New(url, Encoding.UTF8)

        End Sub

        Public Sub New(ByVal url As String, ByVal encoding As Encoding)
            If String.IsNullOrEmpty(url) Then
                Throw New ArgumentException("url is nothing or empty.", "url")
            End If

            If encoding Is Nothing Then
                Throw New ArgumentNullException("encoding", "encoding is nothing.")
            End If

            _url = url
            _encoding = encoding
        End Sub

        Public Shared Function Download(ByVal url As String) As IObservable(Of T)
            Return Download(url, False)
        End Function

        Public Shared Function Download(ByVal url As String, ByVal includeSessionToken As Boolean) As IObservable(Of T)
            Return Download(url, Encoding.UTF8, includeSessionToken)
        End Function

        ''' <summary>
        ''' Each call builds its own downloader and attaches the handler before Start, so a
        ''' completion cannot arrive before anyone is listening.
        ''' </summary>
        Public Shared Function Download(ByVal url As String, ByVal encoding As Encoding, ByVal includeSessionToken As Boolean) As IObservable(Of T)
            Dim downloader As New JsonObjectDownloader(Of T)(url, encoding)
            If includeSessionToken Then
                SessionManager.Instance.SetSessionToken(downloader)
            End If
            Dim subject As New Subject(Of T)
            Dim handler As EventHandler(Of JsonObjectDownloadCompleteEventArgs(Of T)) = _
                Sub(sender, e)
                    If e.Exception IsNot Nothing Then
                        subject.OnError(e.Exception)
                    Else
                        subject.OnNext(e.Object)
                        subject.OnCompleted()
                    End If
                End Sub
            AddHandler downloader.DownloadComplete, handler

            downloader.Start()
            Return subject
        End Function

        Public Sub Start()
            ' In design mode this returns without raising DownloadComplete, so listeners never
            ' hear back.
            If Utils.IsDesignMode Then
                'Web calls shouldn't be made in design mode.
                Return
            End If

            ' OnDownloadComplete clears the flag, so a downloader that has finished can be started
            ' again.
            If _isDownloading Then
                Throw New InvalidOperationException("Download is already started.")
            End If
            _isDownloading = True

            Dim url = _url
            ' With global "v=2", "a/list?x=1" becomes "a/list?x=1&v=2" and "a/list" becomes
            ' "a/list?v=2". A value that is empty or only whitespace is ignored.
            If Not String.IsNullOrWhiteSpace(JsonObjectDownloaderGlobalSettings.GlobalAdditionalQueryString) Then
                url = String.Format("{0}{1}{2}", url, If(url.Contains("?"), "&", "?"), JsonObjectDownloaderGlobalSettings.GlobalAdditionalQueryString)
            End If

            ' Headers, Body and the encoding are read here, so they must be set before Start.
            WebUtils.WebUtils.MakeRequestAsync(url, AdditionalHeaders, Body, _encoding) _
                .Subscribe(
                    Sub(resp)
                        Dim obj As T
                        ' A JSON failure is caught and reported through the event rather than
                        ' thrown out of the response callback.
                        Try
                            obj = JsonConvert.DeserializeObject(Of T)(resp)
                        Catch ex As Exception
                            OnDownloadComplete(Nothing, ex)
                            Return
                        End Try

                        OnDownloadComplete(obj, Nothing)
                    End Sub,
                    Sub(ex)
                        OnDownloadComplete(Nothing, ex)
                    End Sub)
        End Sub

        Private _additionalHeaders As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Public ReadOnly Property AdditionalHeaders As Dictionary(Of String, String)
            Get
                Return _additionalHeaders
            End Get
        End Property

        Private _body As String
        Public Property Body As String
            Get
                Return _body
            End Get
            Set(ByVal value As String)
                _body = value
            End Set
        End Property

        Public ReadOnly Property Url As String
            Get
                Return _url
            End Get
        End Property


        ''' <summary>
        ''' The flag is cleared before the event is raised, so a handler may call Start again.
        ''' </summary>
        Protected Overridable Sub OnDownloadComplete(ByVal [object] As T, ByVal exception As Exception)
            _isDownloading = False
            RaiseEvent DownloadComplete(Me, _
                    New JsonObjectDownloadCompleteEventArgs(Of T)(exception, [object], UserState))
        End Sub

        Private _userState As Object
        Public Property UserState As Object
            Get
                Return _userState
            End Get
            Set(ByVal value As Object)
                _userState = value
            End Set
        End Property
    End Class

    Public Class JsonObjectDownloadCompleteEventArgs(Of T)
        Inherits EventArgs

        ''' <summary>
        ''' On success exception is Nothing. On failure [object] is the default of T.
        ''' </summary>
        Public Sub New(ByVal exception As Exception, ByVal [object] As T, ByVal userState As Object)
            _exception = exception
            _object = [object]
            _userState = userState
        End Sub

        Private _userState As Object
        Public ReadOnly Property UserState As Object
            Get
                Return _userState
            End Get
        End Property

        Private _exception As Exception
        Public ReadOnly Property Exception As Exception
            Get
                Return _exception
            End Get
        End Property

        Private _object As T
        Public ReadOnly Property [Object] As T
            Get
                Return _object
            End Get
        End Property
    End Class

    Public NotInheritable Class JsonObjectDownloaderGlobalSettings
        ''' <summary>
        ''' Read on each Start, so a change affects every download started afterwards.
        ''' </summary>
        Public Shared Property GlobalAdditionalQueryString As String
        Private Sub New()

        End Sub
    End Class
End Namespace
