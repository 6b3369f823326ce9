' Exposes subtitle settings to the hosting layer through one fixed object, while the settings
' object behind it can be swapped. A caller-supplied getter returns the current ISubtitleSettings.
' It is called once during construction and again each time the configuration manager raises
' ConfigurationUpdated. Every property, method and metadata value is then read from or written to
' whichever object the latest call returned. Disposing the wrapper detaches it from the
' configuration event.
Imports TalvoMex.I264Player.Common.Interfaces
Imports TalvoMex.I264Player.Common.Configuration
Imports System.ComponentModel
Imports TalvoMex.I264Player.Common


Friend Class SubtitleSettingsWrapper
    Inherits Silverlight.Hosting.DispatchObjectImplementerBase
    Implements ISubtitleSettings
    Implements ISubtitleSettingsMetadata

    ''' <summary>
    ''' The settings object every member forwards to. It is replaced whole on each configuration
    ''' update, so values set on the previous object are not copied across.
    ''' </summary>
    Private _inner As ISubtitleSettings
    ''' <summary>
    ''' Kept so the settings object can be fetched again whenever configuration changes, instead of
    ''' being captured once.
    ''' </summary>
    Private _getter As Func(Of ISubtitleSettings)

    Private Sub UpdateConfigurationObject()

        _inner = _getter.Invoke()

    End Sub

    Private Sub OnConfigurationUpdated(sender As Object, e As EventArgs)

        UpdateConfigurationObject()

    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)

        If (disposing) Then
            ' Without this removal, the configuration manager's event would keep a reference to
            ' the wrapper and keep fetching settings after disposal.
            RemoveHandler Configuration.ConfigurationManager.ConfigurationUpdated, AddressOf OnConfigurationUpdated
        End If

        MyBase.Dispose(disposing)
    End Sub

    Public Sub New(getter As Func(Of ISubtitleSettings))

        ' A null getter is rejected here because every later member depends on calling it.
        If (getter Is Nothing) Then
            Throw New ArgumentNullException("getter", "getter is nothing.")
        End If

        _getter = getter

        AddHandler Configuration.ConfigurationManager.ConfigurationUpdated, AddressOf OnConfigurationUpdated

        ' The first fetch runs inside the constructor, so _inner is set before any member can be
        ' used.
        UpdateConfigurationObject()

    End Sub


    Public Property Alignment As SubtitleAlignment Implements ISubtitleSettings.Alignment
        Get
            Return _inner.Alignment
        End Get
        Set(ByVal value As SubtitleAlignment)
            ' Writes go to the object held now; after a configuration update they must be made
            ' again to reach the new object.
            _inner.Alignment = value
        End Set
    End Property

    Public Sub ApplySettings() Implements ISubtitleSettings.ApplySettings
        ' Applies only the object fetched last, not any object fetched earlier.
        _inner.ApplySettings()
    End Sub

    Public Property BorderColor As String Implements ISubtitleSettings.BorderColor
        Get
            Return _inner.BorderColor
        End Get
        Set(ByVal value As String)
            _inner.BorderColor = value
        End Set
    End Property

    Public Property BorderThickness As Integer Implements ISubtitleSettings.BorderThickness
        Get
            Return _inner.BorderThickness
        End Get
        Set(ByVal value As Integer)
            _inner.BorderThickness = value
        End Set
    End Property

    Public Property Color As String Implements ISubtitleSettings.Color
        Get
            Return _inner.Color
        End Get
        Set(ByVal value As String)
            _inner.Color = value
        End Set
    End Property

    Public Property Font As String Implements ISubtitleSettings.Font
        Get
            Return _inner.Font
        End Get
        Set(ByVal value As String)
            _inner.Font = value
        End Set
    End Property

    ''' <summary>
    ''' Returning the wrapper itself, rather than _inner.MetaData, makes each bound be looked up on
    ''' every read, so the bounds follow the object swapped in by a configuration update.
    ''' </summary>
    Public ReadOnly Property MetaData As ISubtitleSettingsMetadata Implements ISubtitleSettings.MetaData
        Get
            Return Me
        End Get
    End Property

    Public Property Position As Integer Implements ISubtitleSettings.Position
        Get
            Return _inner.Position
        End Get
        Set(ByVal value As Integer)
            _inner.Position = value
        End Set
    End Property

    Public Property Shadow As Integer Implements ISubtitleSettings.Shadow
        Get
            Return _inner.Shadow
        End Get
        Set(ByVal value As Integer)
            _inner.Shadow = value
        End Set
    End Property

    Public Property ShadowColor As String Implements ISubtitleSettings.ShadowColor
        Get
            Return _inner.ShadowColor
        End Get
        Set(ByVal value As String)
            _inner.ShadowColor = value
        End Set
    End Property

    Public Property Size As Double Implements ISubtitleSettings.Size
        Get
            Return _inner.Size
        End Get
        Set(ByVal value As Double)
            _inner.Size = value
        End Set
    End Property

    Public ReadOnly Property BorderThicknessMax As Integer Implements ISubtitleSettingsMetadata.BorderThicknessMax
        Get
            ' Each bound is read through _inner.MetaData at call time; for example,
            ' BorderThicknessMax read after an update comes from the new settings object's
            ' metadata.
            Return _inner.MetaData.BorderThicknessMax
        End Get
    End Property

    Public ReadOnly Property BorderThicknessMin As Integer Implements ISubtitleSettingsMetadata.BorderThicknessMin
        Get
            Return _inner.MetaData.BorderThicknessMin
        End Get
    End Property

    Public ReadOnly Property PositionMax As Integer Implements ISubtitleSettingsMetadata.PositionMax
        Get
            Return _inner.MetaData.PositionMax
        End Get
    End Property

    Public ReadOnly Property PositionMin As Integer Implements ISubtitleSettingsMetadata.PositionMin
        Get
            Return _inner.MetaData.PositionMin
        End Get
    End Property

    Public ReadOnly Property ShadowMax As Integer Implements ISubtitleSettingsMetadata.ShadowMax
        Get
            Return _inner.MetaData.ShadowMax
        End Get
    End Property

    Public ReadOnly Property ShadowMin As Integer Implements ISubtitleSettingsMetadata.ShadowMin
        Get
            Return _inner.MetaData.ShadowMin
        End Get
    End Property

    Public ReadOnly Property SizeMax As Double Implements ISubtitleSettingsMetadata.SizeMax
        Get
            Return _inner.MetaData.SizeMax
        End Get
    End Property

    Public ReadOnly Property SizeMin As Double Implements ISubtitleSettingsMetadata.SizeMin
        Get
            Return _inner.MetaData.SizeMin
        End Get
    End Property

    Public Sub ResetToDefault() Implements ISubtitleSettings.ResetToDefault
        ' Resets only the current object; a later configuration update may replace it with one
        ' that was never reset.
        _inner.ResetToDefault()
    End Sub

    ''' <summary>
    ''' Script reaches no event through the wrapper; the settings object raises its own.
    ''' </summary>
    Public Event PropertyChanged As EventHandler Implements ISubtitleSettings.PropertyChanged

    Public Function GetAlignmentValue() As Integer Implements ISubtitleSettings.GetAlignmentValue
        Return _inner.GetAlignmentValue()
    End Function
End Class
