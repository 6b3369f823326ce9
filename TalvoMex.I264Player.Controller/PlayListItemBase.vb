Imports System.Web
Imports TalvoMex.I264Player.Remoting
Imports TalvoMex.I264Server.ClientInterfaces
Imports TalvoMex.I264Player.Common
Imports System.Collections.Specialized
Imports TalvoMex.I264Player.Update

''' <summary>
''' 控制器层播放列表项的基类
''' </summary>
''' <remarks></remarks>
<Serializable()> _
Friend MustInherit Class PlayListItemBase
    Inherits LoggableClass
    Implements IControllerPlayListItem

    Private _query As NameValueCollection
    Private _syncRoot As New Object()

    ''' <summary>
    ''' 用于创建媒体宿主的工厂
    ''' </summary>
    ''' <remarks></remarks>
    Private _mediaHostFactory As Common.Interfaces.IFactory(Of Common.Interfaces.Components.IMediaHost)

    ''' <summary>
    ''' 获取或设置播放列表项的显示名
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public MustOverride Property DisplayName() As String Implements IControllerPlayListItem.DisplayName

    ''' <summary>
    ''' 改变播放列表项的接收器类型
    ''' </summary>
    ''' <param name="receiverType">目标接收器类型</param>
    ''' <param name="initData">目标接收器的初始化数据</param>
    ''' <remarks></remarks>
    Friend MustOverride Sub ChangeReceiver(ByVal receiverType As Type, ByVal initData As Object) Implements IControllerPlayListItem.ChangeReceiver

    ''' <summary>
    ''' 改变播放列表项的Url
    ''' </summary>
    ''' <param name="url">目标Url</param>
    ''' <remarks></remarks>
    Friend MustOverride Sub ChangeUrl(ByVal url As String) Implements IControllerPlayListItem.ChangeUrl

    ''' <summary>
    ''' 获取指示此播放列表项是否可保存的值
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public MustOverride ReadOnly Property IsSavable() As Boolean Implements IControllerPlayListItem.IsSavable

    ''' <summary>
    ''' 获取接收器初始化数据
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public MustOverride ReadOnly Property InitData() As Object Implements IControllerPlayListItem.InitData

    ''' <summary>
    ''' 获取一个值，表示是否处于试用模式
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public MustOverride ReadOnly Property IsTrialMode() As Boolean Implements IControllerPlayListItem.IsTrialMode

    ''' <summary>
    ''' 获取接收器类型
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public MustOverride ReadOnly Property ReceiverType() As Type Implements IControllerPlayListItem.ReceiverType

    ''' <summary>
    ''' 获取试用模式参数
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public MustOverride ReadOnly Property TrialModeParameters() As TrialModeParameters Implements IControllerPlayListItem.TrialModeParameters

    ''' <summary>
    ''' 获取视频URL
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public MustOverride ReadOnly Property Url() As String Implements IControllerPlayListItem.Url

    ''' <summary>
    ''' 获取本节目用于播放的初始位置(秒)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property StartPosition As Double = 0

    ''' <summary>
    ''' 获取用于创建媒体宿主的工厂
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property MediaHostFactory() As Common.Interfaces.IFactory(Of Common.Interfaces.Components.IMediaHost)
        Get
            Return _mediaHostFactory
        End Get
        Set(ByVal value As Common.Interfaces.IFactory(Of Common.Interfaces.Components.IMediaHost))
            _mediaHostFactory = value
        End Set
    End Property

    ''' <summary>
    ''' 获取解析Url的Query
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property Query() As NameValueCollection
        Get
            If _query Is Nothing Then
                SyncLock _syncRoot
                    If _query Is Nothing Then
                        Dim parsedUrl As New Uri(Me.Url)
                        If parsedUrl.Query.IsNullOrEmpty Then
                            _query = New NameValueCollection()
                        Else
                            _query = New NameValueCollection(System.Web.HttpUtility.ParseQueryString(parsedUrl.Query.Substring(1)))
                        End If
                    End If
                End SyncLock
            End If

            Return _query
        End Get
    End Property

#Region " IEquatable "

    Private Overloads Function Equals(ByVal other As PlayListItemBase) As Boolean
        Dim id As String = Me.Query("id")
        Dim otherId As String = other.Query("id")
        If id.IsNullOrEmpty AndAlso otherId.IsNullOrEmpty Then
            Return Me.Url.Equals(other.Url)
        End If
        Return Object.Equals(id, otherId)
    End Function

    ''' <summary>
    ''' Indicates whether the current object is equal to another object of the same type.
    ''' </summary>
    ''' <returns>
    ''' true if the current object is equal to the <paramref name="other"/> parameter; otherwise, false.
    ''' </returns>
    ''' <param name="other">An object to compare with this object.</param>
    Public Overridable Overloads Function Equals(ByVal other As IControllerPlayListItem) As Boolean
        If other Is Nothing Then
            Return False
        End If

        Dim otherBase As PlayListItemBase = TryCast(other, PlayListItemBase)
        If otherBase Is Nothing Then
            Return Me.Url.Equals(other.Url)
        End If

        Return Me.Equals(otherBase)
    End Function

    ''' <summary>
    ''' Determines whether the specified object is equal to the current object.
    ''' </summary>
    ''' <returns>
    ''' true if the specified object  is equal to the current object; otherwise, false.
    ''' </returns>
    ''' <param name="obj">The object to compare with the current object. </param>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim item As IControllerPlayListItem = TryCast(obj, IControllerPlayListItem)
        If item IsNot Nothing Then
            Return Me.Equals(item)
        End If
        Return False
    End Function

    Public Overrides Function GetHashCode() As Integer
        Dim id As String = Me.Query("id")
        If id.IsNullOrEmpty Then
            Return Me.Url.GetHashCode()
        Else
            Return id.GetHashCode()
        End If
    End Function

#End Region

    Private ReadOnly Property MediaHostFactory1 As Interfaces.IFactory(Of Interfaces.Components.IMediaHost) Implements IControllerPlayListItem.MediaHostFactory
        Get
            Return Me._mediaHostFactory
        End Get
    End Property

    Private ReadOnly Property ProposedFileName As String Implements IControllerPlayListItem.ProposedFileName
        Get
            Return Me.DisplayName
        End Get
    End Property

    Private ReadOnly Property StartPosition1 As Double Implements IControllerPlayListItem.StartPosition
        Get
            Return Me.StartPosition
        End Get
    End Property
End Class
