Imports TalvoMex.I264Player.Common.Diagnostics
Imports log4net

Namespace Configuration
''' <summary>
''' Base for configuration editor controls. It holds one configuration object from
''' SetConfigurationObject until SaveChanges or RollbackChanges, and follows that object across
''' reloads.
''' </summary>
Public Class ConfigurationUIBase
    Inherits UserControl

    Protected ReadOnly Log As ILog

    Protected Sub New()
        Log = LoggingUtils.GetLog(Me.GetType())
    End Sub

    Private _configurationObject As PlayerComponentConfigurationBase
    Public Property ConfigurationObject() As PlayerComponentConfigurationBase
        Get
            Return _configurationObject
        End Get
        Private Set(ByVal Value As PlayerComponentConfigurationBase)
            _configurationObject = Value
        End Set
    End Property

    ''' <summary>
    ''' A reload clears and rebuilds the provider's cache, so the editor unsubscribes and rebinds to
    ''' the current object of the same type, which also takes a new snapshot.
    ''' </summary>
    Private Sub OnConfigurationUpdated(ByVal sender As Object, ByVal e As EventArgs)
        DisconnectFromConfigurationObject()
        SetConfigurationObject(ConfigurationManager.GetConfiguration(ConfigurationObject.GetType()))
    End Sub

    ''' <summary>
    ''' Stores the object, snapshots its state for a later rollback and subscribes to
    ''' ConfigurationUpdated; config must not be Nothing.
    ''' </summary>
    Public Overridable Sub SetConfigurationObject(ByVal config As PlayerComponentConfigurationBase)
        ConfigurationObject = config
        config.SaveState()
        AddHandler ConfigurationManager.ConfigurationUpdated, AddressOf OnConfigurationUpdated
    End Sub

    ''' <summary>
    ''' Keeps the edits by dropping the snapshot. It must follow SetConfigurationObject, because
    ''' afterwards ConfigurationObject is Nothing.
    ''' </summary>
    Public Overridable Sub SaveChanges()
        DisconnectFromConfigurationObject()
        ConfigurationObject.DiscardSavedState()
        ConfigurationObject = Nothing
    End Sub

    ''' <summary>
    ''' Like SaveChanges, but restores the snapshot instead of dropping it.
    ''' </summary>
    Public Overridable Sub RollbackChanges()
        DisconnectFromConfigurationObject()
        ConfigurationObject.RollbackState()
        ConfigurationObject = Nothing
    End Sub

    Protected Overridable Sub DisconnectFromConfigurationObject()
        RemoveHandler ConfigurationManager.ConfigurationUpdated, AddressOf OnConfigurationUpdated
    End Sub

    Private _title As String
    Public Overridable Property Title() As String
        Get
            Return _title
        End Get
        Set(ByVal Value As String)
            _title = Value
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return Title
    End Function
End Class
End Namespace
