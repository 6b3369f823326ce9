' Holds the player's mplayer settings, such as audio and video output device, cache, volume,
' priorities and post-processing, for the configuration UI and JSON persistence. Most properties
' read and write a keyed store inherited from PlayerComponentConfigurationBase through Me(name),
' and the same key constants serve as their JSON names. Subtitle options live in a nested
' SubtitleSettings object that is created lazily. The save, rollback and discard overrides forward
' to that object, so subtitle values are snapshotted and restored together with the base settings.
' ResetToDefault restores base defaults and then sets the video output device explicitly, after
' checking desktop composition through dwmapi.
Imports System.ComponentModel
Imports System.Configuration
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Newtonsoft.Json

Imports TalvoMex.I264Player.Common
Imports TalvoMex.I264Player.Common.Configuration
Imports TalvoMex.I264Player.Common.CollectionExtensions
Imports TalvoMex.I264Player.Common.Interfaces

''' <summary>
''' Associates the ConfigurationUI type with this configuration class.
''' </summary>
<ConfigurationUIAttribute(GetType(ConfigurationUI))> _
Public Class MPlayerConfiguration
    Inherits PlayerComponentConfigurationBase
    Implements IMPlayerAdvancedSettings

#Region "Private Strings"

    ''' <summary>
    ''' Each constant is both the key into the inherited store and the JSON property name, so
    ''' renaming one stops values saved under the old name from being read back.
    ''' </summary>
    Private Const propName_AudioOutputDevice As String = "audioOutputDevice"
    Private Const propName_CacheMinPercentage As String = "cacheMinPercentage"
    Private Const propName_CacheSize As String = "cacheSize"
    Private Const propName_VideoOutputDevice As String = "videoOutputDevice"
    Private Const propName_SubtitleSettings As String = "subtitle"
    Private Const propName_Volume As String = "volume"
    Private Const propName_Muted As String = "muted"
    Private Const propName_MinCacheFill As String = "minCacheFill"
    Private Const propName_MessageLevel As String = "messageLevel"
    Private Const propName_ProcessPriority As String = "processPriority"
    Private Const propName_MPlayerPriority As String = "mplayerPriority"
    Private Const propName_EnablePostProcessing As String = "enablePostProcessing"
    Private Const propName_BlurOrSharpeningStrength As String = "blurOrSharpeningStrength"

#End Region

#Region "Private Members"

    ''' <summary>
    ''' Unlike most settings here, this value lives in a plain field instead of the keyed store
    ''' behind Me(...).
    ''' </summary>
    Private _RotateFlipMode As RotateFlipMode

    ''' <summary>
    ''' Only ever assigned through Interlocked.CompareExchange in the SubtitleSettings getter.
    ''' </summary>
    Private _subtitleSetting As SubtitleSettings

#End Region

#Region "DllImports"

    ''' <summary>
    ''' The returned HRESULT is ignored. If dwmapi cannot be loaded, the call throws, and
    ''' IsAeroEnabledInternalImpl turns that into False.
    ''' </summary>
    Private Declare Function DwmIsCompositionEnabled Lib "dwmapi" ( _
        <Out(), MarshalAs(UnmanagedType.Bool)> ByRef pfEnabled As Boolean) As IntPtr

#End Region

#Region "Public Properties"

    Public Property RotateFlipMode() As RotateFlipMode
        Get
            Return _RotateFlipMode
        End Get

        Set(ByVal value As RotateFlipMode)
            _RotateFlipMode = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Only RotateFlipMode is initialised here. The other settings come from the inherited store.
    ''' </summary>
    Public Sub New()
        With Me
            .RotateFlipMode = RotateFlipMode.Normal
        End With
    End Sub

#Region "Overriden Methods"

    ''' <summary>
    ''' Reading SubtitleSettings creates the nested object if it does not exist yet, so the forward
    ''' call always has a target.
    ''' </summary>
    Public Overrides Sub SaveState()
        MyBase.SaveState()

        SubtitleSettings.SaveState()
    End Sub


    ''' <summary>
    ''' Restores the nested subtitle snapshot together with the base one, keeping both in step.
    ''' </summary>
    Public Overrides Sub RollbackState()
        MyBase.RollbackState()

        SubtitleSettings.RollbackState()
    End Sub


    ''' <summary>
    ''' Drops the nested snapshot too, so a later rollback cannot restore stale subtitle values.
    ''' </summary>
    Public Overrides Sub DiscardSavedState()
        MyBase.DiscardSavedState()

        SubtitleSettings.DiscardSavedState()
    End Sub

#End Region

#Region "Public Properties"

    <JsonProperty(propName_BlurOrSharpeningStrength)> _
    <BrowsableAttribute(False)> _
    Public Property BlurOrSharpeningStrength() As Double Implements IMPlayerAdvancedSettings.BlurOrSharpeningStrength
        Get
            ' The stored value goes through an implicit conversion to Double, because the
            ' indexer's result is not cast explicitly.
            Return Me(propName_BlurOrSharpeningStrength)
        End Get

        Set(ByVal value As Double)
            Me(propName_BlurOrSharpeningStrength) = value
        End Set
    End Property

    <JsonProperty(propName_EnablePostProcessing)> _
    <DefaultValue(False)> _
    <BrowsableAttribute(False)> _
    Public Property EnablePostProcessing() As Boolean Implements IMPlayerAdvancedSettings.EnablePostProcessing
        Get
            Return Me(propName_EnablePostProcessing)
        End Get
        Set(ByVal value As Boolean)
            Me(propName_EnablePostProcessing) = value
        End Set
    End Property

    ''' <summary>
    ''' No JsonProperty or key of its own, so this value is persisted only as part of the subtitle
    ''' object.
    ''' </summary>
    <DefaultValue(True)> _
    <BrowsableAttribute(False)> _
    Public Property EnableLibAss() As Boolean Implements IMPlayerAdvancedSettings.EnableLibAss
        Get
            Return Me.SubtitleSettings.EnableLibass
        End Get
        Set(ByVal value As Boolean)
            Me.SubtitleSettings.EnableLibass = value
        End Set
    End Property

    <JsonProperty(propName_MPlayerPriority)> _
    <DefaultValue("Normal")> _
    Public Property MPlayerPriority() As String
        Get
            Return Me(propName_MPlayerPriority)
        End Get
        Set(ByVal value As String)
            Me(propName_MPlayerPriority) = value
        End Set
    End Property

    <JsonProperty(propName_ProcessPriority)> _
    <DefaultValue("Normal")> _
    Public Property ProcessPriority() As String
        Get
            Return Me(propName_ProcessPriority)
        End Get
        Set(ByVal value As String)
            Me(propName_ProcessPriority) = value
        End Set
    End Property

    ''' <summary>
    ''' The declared range is -1 to 9, and the default is 5.
    ''' </summary>
    <JsonProperty(propName_MessageLevel)> _
    <IntegerValidator(MinValue:=-1, MaxValue:=9)> _
    <DefaultValue(5)> _
    Public Property MessageLevel() As Integer
        Get
            Return Me(propName_MessageLevel)
        End Get
        Set(ByVal value As Integer)
            Me(propName_MessageLevel) = value
        End Set
    End Property

    ''' <summary>
    ''' The declared range is 0 to 100 percent.
    ''' </summary>
    <JsonProperty(propName_MinCacheFill)> _
    <IntegerValidator(MinValue:=0, MaxValue:=100)> _
    <DefaultValue(5)> _
    Public Property MinCacheFill() As Integer
        Get
            Return Me(propName_MinCacheFill)
        End Get
        Set(ByVal value As Integer)
            Me(propName_MinCacheFill) = value
        End Set
    End Property

    <JsonProperty(propName_Muted)> _
    <DefaultValue(False)> _
    Public Property Muted() As Boolean
        Get
            Return Me(propName_Muted)
        End Get
        Set(ByVal value As Boolean)
            Me(propName_Muted) = value
        End Set
    End Property

    <JsonProperty(propName_Volume)> _
    <DefaultValue(100)> _
    <IntegerValidator(MinValue:=0, MaxValue:=100)> _
    Public Property Volume() As Integer
        Get
            Return Me(propName_Volume)
        End Get
        Set(ByVal value As Integer)
            Me(propName_Volume) = value
        End Set
    End Property

    ''' <summary>
    ''' Reuse makes Json.NET fill the instance returned by the getter instead of assigning a new
    ''' one, which a read-only property could not accept.
    ''' </summary>
    <JsonProperty(propName_SubtitleSettings, ObjectCreationHandling:=ObjectCreationHandling.Reuse)> _
    Public ReadOnly Property SubtitleSettings() As SubtitleSettings
        Get
            ' Two threads may both see Nothing and each build an instance. CompareExchange stores
            ' only the first, and both callers return that stored one.
            If _subtitleSetting Is Nothing Then
                Interlocked.CompareExchange(_subtitleSetting, New SubtitleSettings, Nothing)
            End If

            Return _subtitleSetting
        End Get
    End Property

    <JsonProperty(propName_AudioOutputDevice)> _
    <DefaultValue("dsound")> _
    Public Property AudioOutputDevice() As String
        Get
            Return Me.Item(propName_AudioOutputDevice)
        End Get

        Set(ByVal value As String)
            Me.Item(propName_AudioOutputDevice) = value
        End Set
    End Property

    ''' <summary>
    ''' Declared range is 1 to 99, so neither an empty nor a full cache is a valid threshold.
    ''' </summary>
    <JsonProperty(propName_CacheMinPercentage)> _
    <IntegerValidator(MinValue:=1, MaxValue:=99)> _
    <DefaultValue(10)> _
    Public Property CacheMinPercentage() As Integer
        Get
            Return Me.Item(propName_CacheMinPercentage)
        End Get

        Set(ByVal value As Integer)
            Me.Item(propName_CacheMinPercentage) = value
        End Set
    End Property

    <JsonProperty(propName_CacheSize)> _
    <BrowsableAttribute(False)> _
    Public Property CacheSize() As Integer Implements IMPlayerAdvancedSettings.CacheSize

        Get
            Return Me(propName_CacheSize)
        End Get

        Set(ByVal value As Integer)
            Me(propName_CacheSize) = value
        End Set
    End Property

    <JsonProperty(propName_VideoOutputDevice)> _
    Public Property VideoOutputDevice() As String Implements IMPlayerAdvancedSettings.VideoOutputDevice
        Get
            ' This is the only getter here that converts through ToString instead of an implicit
            ' cast.
            Return Me(propName_VideoOutputDevice).ToString
        End Get

        Set(ByVal value As String)
            Me(propName_VideoOutputDevice) = value
        End Set
    End Property

    ''' <summary>
    ''' The base reset runs first, so the explicit assignment below overrides whatever value it
    ''' restored for VideoOutputDevice.
    ''' </summary>
    Public Overrides Sub ResetToDefault()
        Log.Debug("ResetToDefault is called")
        MyBase.ResetToDefault()

        ' The composition check result is written to the debug log before the device is chosen.
        Dim isAero As Boolean = IsAeroEnabled()
        Log.DebugFormat("IsAeroEnabled: {0}", isAero)
        If isAero Then
            ' Direct3D is for using DirectX7 calls into DirectX9 (ReactOS), which doesn't work on my Vista32 box.
            VideoOutputDevice = "directx"
        Else
            VideoOutputDevice = "directx"
        End If
    End Sub

    Private Function IsAeroEnabled() As Boolean
        Return IsAeroEnabledInternal()
    End Function

    ''' <summary>
    ''' Any exception from the implementation, including a failure to load dwmapi, yields False.
    ''' </summary>
    Private Function IsAeroEnabledInternal() As Boolean
        Try
            Return IsAeroEnabledInternalImpl()
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function IsAeroEnabledInternalImpl() As Boolean
        Try
            Dim aeroEnabled As Boolean
            DwmIsCompositionEnabled(aeroEnabled)
            Return aeroEnabled
        Catch ex As Exception
            Return False
        End Try
    End Function

    <BrowsableAttribute(False)> _
    Public ReadOnly Property AvailableVideoOutputDevices() As IEnumerable(Of KeyValuePair(Of String, String)) Implements IMPlayerAdvancedSettings.AvailableVideoOutputDevices
        Get
            ' Each pair maps localized display text from the resources (Key) to the device string
            ' in the same form VideoOutputDevice holds (Value), such as "directx". A new array is
            ' built on every read.
            Return New KeyValuePair(Of String, String)() { _
                New KeyValuePair(Of String, String)(My.Resources.DirectX, "directx"), _
                New KeyValuePair(Of String, String)(My.Resources.DirectXNoAccel, "directx:noaccel"), _
                New KeyValuePair(Of String, String)(My.Resources.Direct3D, "direct3d"), _
                New KeyValuePair(Of String, String)(My.Resources.OpenGL, "gl:yuv=4"), _
                New KeyValuePair(Of String, String)(My.Resources.OpenGL2, "gl:yuv=2") _
                }
        End Get
    End Property

#End Region
End Class
