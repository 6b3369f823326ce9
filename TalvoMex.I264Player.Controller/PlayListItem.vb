Imports TalvoMex.I264Server.ClientInterfaces

Imports System.Web
Imports TalvoMex.I264Player.Remoting
Imports TalvoMex.I264Player.Update
Imports TalvoMex.I264Player.Common

<Serializable()> _
Friend Class PlayListItem
    Inherits PlayListItemBase

    Private _displayName As String
    Private _initData As Object
    Private _receiverType As Type
    Private _url As String
    Private _trialModeParameters As TrialModeParameters

    Public Overrides ReadOnly Property IsTrialMode() As Boolean
        Get
            Return _trialModeParameters IsNot Nothing AndAlso _trialModeParameters.IsEnabled
        End Get
    End Property

    Public Overrides ReadOnly Property TrialModeParameters() As TrialModeParameters
        Get
            Return _trialModeParameters
        End Get
    End Property

    Public Overrides ReadOnly Property Url() As String
        Get
            Return _url
        End Get
    End Property

    Public Overrides ReadOnly Property ReceiverType() As Type
        Get
            Return _receiverType
        End Get
    End Property

    Public Overrides ReadOnly Property InitData() As Object
        Get
            Return _initData
        End Get
    End Property

    ''' <summary>
    ''' 获取或设置播放列表项的显示名
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Property DisplayName() As String
        Get
            Return _displayName
        End Get
        Set(ByVal value As String)
            _displayName = value
        End Set
    End Property

    ''' <summary>
    ''' 改变播放列表项的Url
    ''' </summary>
    ''' <param name="url">目标Url</param>
    ''' <remarks></remarks>
    Friend Overrides Sub ChangeUrl(ByVal url As String)
        If String.IsNullOrEmpty(url) Then
            Throw New ArgumentException("url is null or empty.", "url")
        End If

        _url = url
    End Sub

    ''' <summary>
    ''' 改变播放列表项的接收器类型
    ''' </summary>
    ''' <param name="receiverType">目标接收器类型</param>
    ''' <param name="initData">目标接收器的初始化数据</param>
    ''' <remarks></remarks>
    Friend Overrides Sub ChangeReceiver(ByVal receiverType As Type, ByVal initData As Object)
        If receiverType Is Nothing Then
            Throw New ArgumentNullException("receiverType", "receiverType is null.")
        End If
        If initData Is Nothing Then
            Throw New ArgumentNullException("initData", "initData is null.")
        End If

        _receiverType = receiverType
        _initData = initData
    End Sub

    ''' <summary>
    ''' 初始化本类实例
    ''' </summary>
    ''' <param name="url">视频地址</param>
    ''' <param name="displayName">播放列表上显示的名字</param>
    ''' <param name="receiverType">视频接收器类型</param>
    ''' <param name="initData">视频接收器的初始化数据</param>
    ''' <remarks></remarks>
    Private Sub SetProperties(ByVal url As String, ByVal displayName As String, ByVal receiverType As Type, ByVal initData As Object, ByVal trialModeParameters As TrialModeParameters)
        _url = url
        _displayName = displayName
        _receiverType = receiverType
        _initData = initData
        _trialModeParameters = trialModeParameters

        ' 在试用模式的视频名称后加上标记
        If Me.IsTrialMode Then
            _displayName &= My.Resources.TrailModeTag
        End If
    End Sub

    ''' <summary>
    ''' 初始化本类实例
    ''' </summary>
    ''' <param name="url">视频地址</param>
    ''' <param name="displayName">播放列表上显示的名字</param>
    ''' <param name="receiverType">视频接收器类型</param>
    ''' <param name="initData">视频接收器的初始化数据</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal url As String, ByVal displayName As String, ByVal receiverType As Type, ByVal initData As Object, ByVal trialModeParameters As TrialModeParameters)
        SetProperties(url, displayName, receiverType, initData, trialModeParameters)
    End Sub

    ''' <summary>
    ''' 供无参的反序列化使用
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub New()
    End Sub


    ''' <summary>
    ''' 获取指示此播放列表项是否可保存的值
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property IsSavable() As Boolean
        Get
            Return (Not Me.IsTrialMode) AndAlso (Not GetType(CryptoTransformStreamMediaReceiver).IsAssignableFrom(_receiverType))
        End Get
    End Property

#Region " CreateFromUrl() "

    ''' <summary>
    ''' 通过URL创建实例
    ''' </summary>
    ''' <param name="url">视频URL</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CreateFromUrl(ByVal url As Uri) As PlayListItem
        Dim instance As New PlayListItem()
        instance.FromUrl(url)
        Return instance
    End Function

    ''' <summary>
    ''' 通过URL初始化播放列表项实例
    ''' </summary>
    ''' <param name="url">视频的URL</param>
    ''' <remarks></remarks>
    Private Sub FromUrl(ByVal url As Uri)
        Dim ub As New UriBuilder(url)
        ub.Scheme = "tcp"
        url = ub.Uri

        If url.Port = -1 Then
            Throw New ArgumentException("The port number is not specified.", "url")
        End If
        If String.IsNullOrEmpty(url.Query) Then
            Throw New ArgumentException("The url is incomplete.", "url")
        End If

        Dim queryValues As Collections.Specialized.NameValueCollection = HttpUtility.ParseQueryString(url.Query.Substring(1))
        If queryValues("id") Is Nothing Then
            Throw New ArgumentException("The video ID is not specified.", "url")
        End If

        '抽取出发送给服务器的参数
        Dim queryParams As New Dictionary(Of String, String)(StringComparer.InvariantCultureIgnoreCase)
        For Each key As String In queryValues.Keys
            If key.IsNullOrEmpty() Then
                Continue For
            End If
            If key.StartsWith("__") Then
                Continue For
            End If
            queryParams(key) = queryValues(key)
        Next

        Dim serverBaseUri As String = url.GetLeftPart(UriPartial.Path)

        Log.InfoFormat("Service URI: {0}", serverBaseUri)

        RemotingHelper.RegisterChannel(True)
        Dim clientService As IClientServices = DirectCast(Activator.GetObject(GetType(IClientServices), serverBaseUri), IClientServices)
        Dim initializationData As ClientInitializationData = clientService.GetInitializationData(queryValues("id"), queryParams, UpdateServices.CurrentVersion)

        '无效ID时返回null
        If initializationData Is Nothing Then
            Throw New ArgumentException(String.Format("The video ID is invalid."), "url")
        End If
        If initializationData.RequiredMinimumVersion > UpdateServices.CurrentVersion Then
            Throw New VersionOutdatedException()
        End If

        If initializationData.LatestVersion > UpdateServices.CurrentVersion Then
            UpdateServices.AsyncDownloadUpdate(clientService)
        End If

        ErrorReportSender.Instance.AsyncSendErrorReports(clientService)

        Dim trialModeParameters As TrialModeParameters = Nothing
        Dim initializationData2 As ClientInitializationData2 = TryCast(initializationData, ClientInitializationData2)
        If initializationData2 IsNot Nothing Then
            trialModeParameters = initializationData2.TrialModeParameters
        End If
        SetProperties(url.ToString, If(queryValues("__name"), initializationData.DisplayName), System.Type.GetType(initializationData.ReceiverTypeName, True, False), initializationData.ReceiverInitData, trialModeParameters)
    End Sub

#End Region

End Class
