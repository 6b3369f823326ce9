' Exposes the BitTorrent receiver's settings as typed properties over the string-keyed indexer of
' PlayerComponentConfigurationBase, keeping each key in a constant so one name serves both the
' stored setting and its JSON property. DefaultValue and IntegerValidator attributes declare
' defaults and ranges, but the getters and setters only convert and store values and check nothing
' themselves. Properties without a validator accept any value of their type, and the two
' LastNatTraversalServer properties have no declared default.
Imports System.Configuration
Imports TalvoMex.I264Player.Common.Configuration
Imports System.ComponentModel
Imports Newtonsoft.Json

<Serializable()> _
Public Class UdtBitTorrentConfiguration
    Inherits PlayerComponentConfigurationBase

    ''' <summary>
    ''' Each constant is both the indexer key and the JSON name, so renaming one changes the stored
    ''' key and the serialized field together.
    ''' </summary>
    Private Const propName_HighPrioritySetSize As String = "highPrioritySetSize"
    Private Const propName_maxConnections As String = "maxConnections"
    Private Const propName_maxDownloadKBPS As String = "maxDownloadKBPS"
    Private Const propName_maxPacketSize As String = "maxPacketSize"
    Private Const propName_MaxTasks As String = "maxTasks"
    Private Const propName_maxUploadKBPS As String = "maxUploadKBPS"
    Private Const propName_MediumToHighRatio As String = "mediumToHighRatio"
    Private Const propName_natTraversalServer As String = "natTraversalServer"
    Private Const propName_port As String = "port"
    Private Const propName_PreferEncryption As String = "preferEncryption"
    Private Const propName_UseTcpForServerConnections As String = "useTcpForServerConnections"
    Private Const propName_maxHalfOpenConnections As String = "maxHalfOpenConnections"
    Private Const propName_LastNatTraversalServerAddress As String = "lastNatTraversalServerAddress"
    Private Const propName_LastNatTraversalServerPort As String = "lastNatTraversalServerPort"
    Private Const propName_UploadSlots As String = "uploadSlots"

    <DefaultValue(4)> _
    <IntegerValidator(MinValue:=2, MaxValue:=99)> _
    <JsonProperty(propName_UploadSlots)> _
    Public Property UploadSlots() As Integer
        Get
            ' CInt converts whatever the indexer holds, so a stored numeric string such as "7"
            ' reads back as 7, while a value outside 2 to 99 is returned unchanged because nothing
            ' here applies the validator.
            Return CInt(Me(propName_UploadSlots))
        End Get
        Set(ByVal value As Integer)
            Me(propName_UploadSlots) = value
        End Set
    End Property

    ''' <summary>
    ''' Port of the last used NAT Traversal Server, if used. 
    ''' </summary>
    <JsonProperty(propName_LastNatTraversalServerPort)> _
    Public Property LastNatTraversalServerPort() As UShort
        Get
            ' CUShort throws OverflowException for a stored number above 65535 or below 0, and
            ' turns Nothing into 0.
            Return CUShort(Me(propName_LastNatTraversalServerPort))
        End Get
        Set(ByVal value As UShort)
            Me(propName_LastNatTraversalServerPort) = value
        End Set
    End Property

    ''' <summary>
    ''' Address of the last used NAT Traversal Server, if used. 
    ''' </summary>
    <JsonProperty(propName_LastNatTraversalServerAddress)> _
    Public Property LastNatTraversalServerAddress() As String
        Get
            ' Returned through implicit conversion, so Nothing stays Nothing rather than becoming
            ' an empty string.
            Return Me(propName_LastNatTraversalServerAddress)
        End Get
        Set(ByVal value As String)
            Me(propName_LastNatTraversalServerAddress) = value
        End Set
    End Property

    ''' <summary>
    ''' No validator is declared here, so zero or negative values are stored and returned as given;
    ''' the same holds for HighPrioritySetSize and MediumToHighRatio.
    ''' </summary>
    <DefaultValue(5)> _
    <JsonProperty(propName_maxHalfOpenConnections)> _
    Public Property MaxHalfOpenConnections() As Integer
        Get
            Return CInt(Me(propName_maxHalfOpenConnections))
        End Get
        Set(ByVal value As Integer)
            Me(propName_maxHalfOpenConnections) = value
        End Set
    End Property

    <DefaultValue(False)> _
    <JsonProperty(propName_UseTcpForServerConnections)> _
    Public Property UseTcpForServerConnections() As Boolean
        Get
            ' The indexer's value converts to Boolean implicitly; Nothing gives False and strings
            ' such as "True" are parsed.
            Return Me(propName_UseTcpForServerConnections)
        End Get
        Set(ByVal value As Boolean)
            Me(propName_UseTcpForServerConnections) = value
        End Set
    End Property

    <DefaultValue(True)> _
    <JsonProperty(propName_PreferEncryption)> _
    Public Property PreferEncryption() As Boolean
        Get
            Return Me(propName_PreferEncryption)
        End Get
        Set(ByVal value As Boolean)
            Me(propName_PreferEncryption) = value
        End Set
    End Property

    <DefaultValue(3)> _
    <JsonProperty(propName_HighPrioritySetSize)> _
    Public Property HighPrioritySetSize() As Integer
        Get
            Return CInt(Me(propName_HighPrioritySetSize))
        End Get
        Set(ByVal value As Integer)
            Me(propName_HighPrioritySetSize) = value
        End Set
    End Property

    ''' <summary>
    ''' Default 100 sits above the declared minimum of 10; setting a smaller number is not rejected
    ''' by this setter.
    ''' </summary>
    <DefaultValue(100)> _
    <IntegerValidator(MinValue:=10, MaxValue:=Integer.MaxValue)> _
    <JsonProperty(propName_maxConnections)> _
    Public Property MaxConnections() As Integer
        Get
            Return CInt(Me(propName_maxConnections))
        End Get
        Set(ByVal value As Integer)
            Me(propName_maxConnections) = value
        End Set
    End Property

    ''' <summary>
    ''' Zero is both the default and the lowest allowed value; the same bounds apply to
    ''' MaxUploadKBPS.
    ''' </summary>
    <DefaultValue(0)> _
    <IntegerValidator(MinValue:=0, MaxValue:=Integer.MaxValue)> _
    <JsonProperty(propName_maxDownloadKBPS)> _
    Public Property MaxDownloadKBPS() As Integer
        Get
            Return CInt(Me(propName_maxDownloadKBPS))
        End Get
        Set(ByVal value As Integer)
            Me(propName_maxDownloadKBPS) = value
        End Set
    End Property

    ''' <summary>
    ''' Attribute order has no effect; the default 1024 lies inside the 576 to 1500 range.
    ''' </summary>
    <DefaultValue(1024)> _
    <JsonProperty(propName_maxPacketSize)> _
    <IntegerValidator(MinValue:=576, MaxValue:=1500)> _
    Public Property MaxPacketSize() As Integer
        Get
            Return CInt(Me(propName_maxPacketSize))
        End Get
        Set(ByVal value As Integer)
            Me(propName_maxPacketSize) = value
        End Set
    End Property

    <DefaultValue(6)> _
    <IntegerValidator(MinValue:=3, MaxValue:=Integer.MaxValue)> _
    <JsonProperty(propName_MaxTasks)> _
    Public Property MaxTasks() As Integer
        Get
            Return CInt(Me(propName_MaxTasks))
        End Get
        Set(ByVal value As Integer)
            Me(propName_MaxTasks) = value
        End Set
    End Property

    <DefaultValue(0)> _
    <IntegerValidator(MinValue:=0, MaxValue:=Integer.MaxValue)> _
    <JsonProperty(propName_maxUploadKBPS)> _
    Public Property MaxUploadKBPS() As Integer
        Get
            Return CInt(Me(propName_maxUploadKBPS))
        End Get
        Set(ByVal value As Integer)
            Me(propName_maxUploadKBPS) = value
        End Set
    End Property

    <DefaultValue(4)> _
    <JsonProperty(propName_MediumToHighRatio)> _
    Public Property MediumToHighRatio() As Integer
        Get
            Return CInt(Me(propName_MediumToHighRatio))
        End Get
        Set(ByVal value As Integer)
            Me(propName_MediumToHighRatio) = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as Integer with a 0 to 65535 validator, unlike LastNatTraversalServerPort which gets
    ''' the same range from its UShort type.
    ''' </summary>
    <DefaultValue(0)> _
    <IntegerValidator(MinValue:=0, MaxValue:=65535)> _
    <JsonProperty(propName_port)> _
    Public Property Port() As Integer
        Get
            Return CInt(Me(propName_port))
        End Get
        Set(ByVal value As Integer)
            Me(propName_port) = value
        End Set
    End Property
End Class
