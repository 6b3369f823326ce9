Imports System.Collections.Generic
Imports TalvoMex.I264Player.Common.Configuration
Imports TalvoMex.I264Player.Common.Interfaces
Imports TalvoMex.I264Player.Common
Imports TalvoMex.I264Player.Silverlight.Hosting

Friend Class MPlayerAdvancedSettingsWrapper
    Inherits DispatchObjectImplementerBase
    Implements IMPlayerAdvancedSettings

#Region "Private Fields"

    ''' <summary>
    ''' Current configuration object that all properties read from and write to; it is replaced
    ''' whenever the configuration is updated.
    ''' </summary>
    Private _inner As IMPlayerAdvancedSettings
    ''' <summary>
    ''' Supplies the current settings object; called once during construction and again on every
    ''' configuration update.
    ''' </summary>
    Private _getter As Func(Of IMPlayerAdvancedSettings)

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Swapping the reference means later reads and writes go to the object the getter returns
    ''' after the update, not to the one held before.
    ''' </summary>
    Private Sub UpdateConfigurationObject()
        Me._inner = Me._getter()
    End Sub

    Private Sub OnConfigurationUpdated(ByVal sender As Object, ByVal e As System.EventArgs)
        UpdateConfigurationObject()
    End Sub

#End Region

#Region "Protected Methods"

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ' Removes the subscription added in the constructor, so ConfigurationManager stops
            ' calling back into this disposed wrapper.
            RemoveHandler ConfigurationManager.ConfigurationUpdated, AddressOf OnConfigurationUpdated
        End If

        MyBase.Dispose(disposing)
    End Sub

#End Region

    ''' <summary>
    ''' getter must not be Nothing, and because it is invoked during construction it must already be
    ''' able to return a settings object.
    ''' </summary>
    Public Sub New(ByVal getter As Func(Of IMPlayerAdvancedSettings))
        If getter Is Nothing Then
            Throw New ArgumentNullException("getter", "getter is nothing.")
        End If
        Me._getter = getter

        ' Subscribing before the first fetch means an update raised between the two still
        ' refreshes _inner.
        AddHandler ConfigurationManager.ConfigurationUpdated, AddressOf OnConfigurationUpdated
        UpdateConfigurationObject()
    End Sub

    ''' <summary>
    ''' Pass-through like every member below: nothing is cached, so each access reflects the current
    ''' _inner.
    ''' </summary>
    Public ReadOnly Property AvailableVideoOutputDevices() As System.Collections.Generic.IEnumerable(Of System.Collections.Generic.KeyValuePair(Of String, String)) Implements Interfaces.IMPlayerAdvancedSettings.AvailableVideoOutputDevices
        Get
            Return Me._inner.AvailableVideoOutputDevices
        End Get
    End Property

    Public Property BlurOrSharpeningStrength() As Double Implements Interfaces.IMPlayerAdvancedSettings.BlurOrSharpeningStrength
        Get
            Return Me._inner.BlurOrSharpeningStrength
        End Get
        Set(ByVal value As Double)
            Me._inner.BlurOrSharpeningStrength = value
        End Set
    End Property

    Public Property CacheSize() As Integer Implements Interfaces.IMPlayerAdvancedSettings.CacheSize
        Get
            Return Me._inner.CacheSize
        End Get
        Set(ByVal value As Integer)
            Me._inner.CacheSize = value
        End Set
    End Property

    Public Property EnablePostProcessing() As Boolean Implements Interfaces.IMPlayerAdvancedSettings.EnablePostProcessing
        Get
            Return Me._inner.EnablePostProcessing
        End Get
        Set(ByVal value As Boolean)
            Me._inner.EnablePostProcessing = value
        End Set
    End Property

    Public Property VideoOutputDevice() As String Implements Interfaces.IMPlayerAdvancedSettings.VideoOutputDevice
        Get
            Return Me._inner.VideoOutputDevice
        End Get
        Set(ByVal value As String)
            Me._inner.VideoOutputDevice = value
        End Set
    End Property

    Public Property EnableLibAss() As Boolean Implements Interfaces.IMPlayerAdvancedSettings.EnableLibAss
        Get
            Return Me._inner.EnableLibAss
        End Get
        Set(ByVal value As Boolean)
            Me._inner.EnableLibAss = value
        End Set
    End Property
End Class
