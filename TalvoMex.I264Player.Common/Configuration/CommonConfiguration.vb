Imports System.ComponentModel
Imports Newtonsoft.Json

Namespace Configuration
''' <summary>
''' Defines the common settings of player and its components.
''' </summary>
<Serializable()>
Public Class CommonConfiguration
    Inherits PlayerComponentConfigurationBase

#Region "Properties names"

    ''' <summary>
    ''' These names are both the JSON keys and the keys into Item, so renaming one changes the
    ''' stored settings format.
    ''' </summary>
    Private Const propName_ConfigurationFileName As String = "appConfigFileName"
    Private Const propName_LogFilePattern As String = "logFilePattern"
    Private Const propName_LoggingInstanceIdSeparator As String = "loggingInstanceIdSeparator"
    Private Const propName_LogPathSuffix As String = "logPathSuffix"
    Private Const propName_ProfileDirectorySuffix As String = "profileDirSuffix"

#End Region

    Public Overrides Sub ResetToDefault()
        MyBase.ResetToDefault()

        ' ProfileDirectorySuffix has no DefaultValue attribute, so its default is the product name
        ' set here. It is assigned after the base reset so the base call cannot leave another
        ' value in place.
        Me.ProfileDirectorySuffix = My.Application.Info.ProductName
    End Sub

#Region "Properties"

    ''' <summary>
    ''' Gets or sets the name of the configuration file.
    ''' </summary>
    <JsonProperty(propName_ConfigurationFileName), _
    DefaultValue("i264player.config")> _
    Public Property ConfigurationFileName() As String
        Get
            ' ToString throws if the item is Nothing, while the getters using CStr return Nothing
            ' instead.
            Return Item(propName_ConfigurationFileName).ToString()
        End Get
        Set(ByVal value As String)
            Item(propName_ConfigurationFileName) = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the pattern to match log files.
    ''' </summary>
    <JsonProperty(propName_LogFilePattern), _
    DefaultValue("log_*.csv")> _
    Public Property LogFilePattern() As String
        Get
            Return CStr(Item(propName_LogFilePattern))
        End Get
        Set(ByVal value As String)
            Item(propName_LogFilePattern) = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets a string for separating at different arguments when aggregates
    ''' id for logging.
    ''' </summary>
    <JsonProperty(propName_LoggingInstanceIdSeparator), _
    DefaultValue(",")> _
    Public Property LoggingInstanceIdSeparator() As String
        Get
            Return CStr(Item(propName_LoggingInstanceIdSeparator))
        End Get
        Set(ByVal value As String)
            Item(propName_LoggingInstanceIdSeparator) = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets suffix of the log path.
    ''' </summary>
    <JsonProperty(propName_LogPathSuffix), _
    DefaultValue("log")> _
    Public Property LogPathSuffix() As String
        Get
            Return CStr(Item(propName_LogPathSuffix))
        End Get
        Set(ByVal value As String)
            Item(propName_LogPathSuffix) = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets suffix of the profile directory.
    ''' </summary>
    <JsonProperty(propName_ProfileDirectorySuffix)> _
    Public Property ProfileDirectorySuffix() As String
        Get
            ' Like ConfigurationFileName, this throws if no value is stored.
            Return Item(propName_ProfileDirectorySuffix).ToString()
        End Get
        Set(ByVal value As String)
            Item(propName_ProfileDirectorySuffix) = value
        End Set
    End Property

#End Region

End Class
End Namespace
