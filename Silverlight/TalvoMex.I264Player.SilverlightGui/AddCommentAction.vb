' Posts a new comment for a movie and then runs one of two nested action lists, depending on the
' outcome. Content and MovieId are bindable dependency properties that are read when the trigger
' fires. Invoke trims the text, wraps both values in a request body serialized to JSON, and starts
' a JsonObjectDownloader aimed at the AddComment URL resource. Two private DummyTrigger instances
' hold the SuccessActions and FailActions collections, and they are attached to the same element
' as this action. When the download completes without an exception, the element's MovieItem data
' context reloads its comments before the success actions fire.
Imports System.Windows.Interactivity
Imports System.Windows
Imports TalvoMex.I264Player.SilverlightGui.Data
Imports TalvoMex.I264Player.SilverlightGui.Profile
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.Diagnostics
Imports System.Windows.Controls
Imports System.ComponentModel

Public Class AddCommentAction
    Inherits TriggerAction(Of FrameworkElement)

    ' Methods
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Both properties start unset. Their change callbacks only forward to the overridable instance
    ''' hooks below, which do nothing here, so a new value takes effect only at the next Invoke.
    ''' </summary>
    Public Shared ReadOnly ContentProperty As DependencyProperty = DependencyProperty.Register("Content", GetType(System.String), GetType(AddCommentAction), New PropertyMetadata(DependencyProperty.UnsetValue, New PropertyChangedCallback(AddressOf OnContentChanged)))
    Public Shared ReadOnly MovieIdProperty As DependencyProperty = DependencyProperty.Register("MovieId", GetType(System.Int32), GetType(AddCommentAction), New PropertyMetadata(DependencyProperty.UnsetValue, New PropertyChangedCallback(AddressOf OnMovieIdChanged)))

    ' Properties
    Public Property MovieId() As System.Int32
        Get
            Return GetValue(MovieIdProperty)
        End Get
        Set(ByVal value As System.Int32)
            SetValue(MovieIdProperty, value)
        End Set
    End Property

    Public Property Content() As System.String
        Get
            Return GetValue(ContentProperty)
        End Get
        Set(ByVal value As System.String)
            SetValue(ContentProperty, value)
        End Set
    End Property

    ' Methods
    Private Shared Sub OnMovieIdChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim item = DirectCast(o, AddCommentAction)
        If item IsNot Nothing Then
            item.OnMovieIdChanged(CType(e.OldValue, Integer), CType(e.NewValue, Integer))
        End If
    End Sub

    Private Shared Sub OnContentChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim item = DirectCast(o, AddCommentAction)
        If item IsNot Nothing Then
            item.OnContentChanged(CType(e.OldValue, String), CType(e.NewValue, String))
        End If
    End Sub

    Protected Overridable Sub OnMovieIdChanged(ByVal oldValue As Integer, ByVal newValue As Integer)
    End Sub

    Protected Overridable Sub OnContentChanged(ByVal oldValue As String, ByVal newValue As String)
    End Sub

    ''' <summary>
    ''' Json.NET serializes this through its public properties, so MovieId 5 and Content "Nice"
    ''' become {"MovieId":5,"Content":"Nice"} in the request body.
    ''' </summary>
    <DebuggerDisplay("\{ MovieId = {MovieId}, Content = {Content} \}")> _
    Public NotInheritable Class AddCommentRequestBody
        Public Sub New(ByVal movieId As Integer, ByVal content As String)
            Me._movieId = movieId
            Me._content = content
        End Sub
        Public Overrides Function ToString() As String
            Return String.Format("{{ MovieId = {0}, Content = {1} }}", Me._movieId, Me._content)
        End Function
        Private _movieId As Integer
        Public Property MovieId() As Integer
            Get
                Return Me._movieId
            End Get
            Set(ByVal value As Integer)
                Me._movieId = value
            End Set
        End Property
        Private _content As String
        Public Property Content() As String
            Get
                Return Me._content
            End Get
            Set(ByVal value As String)
                Me._content = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' These triggers are fired from the download callback in Invoke, and the two collections
    ''' exposed below are their Actions.
    ''' </summary>
    Private _successTrigger As New DummyTrigger
    Private _failTrigger As New DummyTrigger

    Public ReadOnly Property SuccessActions As TriggerActionCollection
        Get
            Return _successTrigger.Actions
        End Get
    End Property

    Public ReadOnly Property FailActions As TriggerActionCollection
        Get
            Return _failTrigger.Actions
        End Get
    End Property

    ''' <summary>
    ''' Attaching both inner triggers to AssociatedObject gives the nested actions the same element
    ''' this action is attached to.
    ''' </summary>
    Protected Overrides Sub OnAttached()
        MyBase.OnAttached()
        _successTrigger.Attach(AssociatedObject)
        _failTrigger.Attach(AssociatedObject)
    End Sub
    ''' <summary>
    ''' The inner triggers are detached before the base detach, which is the reverse of the attach
    ''' order.
    ''' </summary>
    Protected Overrides Sub OnDetaching()
        _successTrigger.Detach()
        _failTrigger.Detach()
        MyBase.OnDetaching()
    End Sub

    Protected Overrides Sub Invoke(ByVal parameter As Object)

        ' Null or empty Content stops here with a debug assertion and sends no request.
        ' Whitespace-only text passes this check and is sent as an empty string after the trim
        ' below.
        If String.IsNullOrEmpty(Content) Then
            Debug.Assert(False, "Content is empty!")
            Return
        End If

        Dim commentText = Me.Content
        commentText = commentText.Trim
        Dim downloader = New I264Player.SilverlightGui.Data.JsonObjectDownloader(Of JObject)(My.Resources.Urls.AddComment)
        ' The session token is added only for a logged-on user; otherwise the request goes out
        ' without one.
        If Profile.SessionManager.Instance.IsLoggedOn Then
            Profile.SessionManager.Instance.SetSessionToken(downloader)
        End If
        downloader.Body = JsonConvert.SerializeObject(New AddCommentRequestBody(Me.MovieId, commentText))

        ' The handler is registered before Start, so completion is observed even if the downloader
        ' reports it right away.
        AddHandler downloader.DownloadComplete,
            Sub(sender As Object, e As Data.JsonObjectDownloadCompleteEventArgs(Of JObject))
                If e.Exception Is Nothing Then
                    ' DataContext must be a MovieItem. Any other value makes DirectCast throw
                    ' inside this handler, and then no action list runs.
                    DirectCast(AssociatedObject.DataContext, MovieItem).ForceReloadComments()
                    _successTrigger.Fire()
                Else
                    Debug.Assert(False, e.Exception.ToString)
                    _failTrigger.Fire()
                End If
            End Sub
        downloader.Start()
    End Sub

End Class
