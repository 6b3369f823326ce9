' Wraps an IMPlayerAdvancedSettings host interface as a settings object. Every property except the
' device list reads and writes straight through to the interface, so no setting value is held
' here. The device list is read once in the constructor. VideoOutputDevice converts between the
' interface's plain device string and a matching key/value pair from that list.
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Host

Public Class MPlayerAdvancedSettings

    ''' <summary>
    ''' Every pass-through property delegates here; the constructor sets it and rejects Nothing, so
    ''' it is never Nothing afterwards.
    ''' </summary>
    Private _settingInterface As IMPlayerAdvancedSettings

    Public Sub New(settingInterface As IMPlayerAdvancedSettings)
        If settingInterface Is Nothing Then
            Throw New ArgumentNullException("settingInterface", "settingInterface is nothing.")
        End If
        Me._settingInterface = settingInterface
        ' Read from the interface only this once; later reads of AvailableVideoOutputDevices
        ' return this same enumerable.
        Me._availableVideoOutputDevices = settingInterface.AvailableVideoOutputDevices
    End Sub

    Private _availableVideoOutputDevices As IEnumerable(Of KeyValuePair(Of String, String))
    Public ReadOnly Property AvailableVideoOutputDevices As IEnumerable(Of KeyValuePair(Of String, String))
        Get
            Return _availableVideoOutputDevices
        End Get
    End Property

    Public Property CacheSize As Integer
        Get
            Return _settingInterface.CacheSize
        End Get
        Set(value As Integer)
            _settingInterface.CacheSize = value
        End Set
    End Property

    Public Property BlurOrSharpeningStrength As Double
        Get
            Return _settingInterface.BlurOrSharpeningStrength
        End Get
        Set(value As Double)
            _settingInterface.BlurOrSharpeningStrength = value
        End Set
    End Property

    Public Property EnablePostProcessing As Boolean
        Get
            Return _settingInterface.EnablePostProcessing
        End Get
        Set(value As Boolean)
            _settingInterface.EnablePostProcessing = value
        End Set
    End Property

    ''' <summary>
    ''' FastMode is the inverse of EnableLibAss, e.g. setting FastMode = True writes EnableLibAss =
    ''' False.
    ''' </summary>
    Public Property FastMode As Boolean
        Get
            Return Not _settingInterface.EnableLibAss
        End Get
        Set(value As Boolean)
            _settingInterface.EnableLibAss = Not value
        End Set
    End Property

    Public Property VideoOutputDevice As KeyValuePair(Of String, String)
        Get
            Dim currentDevice As String = _settingInterface.VideoOutputDevice
            ' Matches against each pair's Value, not its Key; with no match FirstOrDefault returns
            ' a pair whose Key and Value are Nothing.
            Return _availableVideoOutputDevices.FirstOrDefault(Function(pair) pair.Value = currentDevice)
        End Get
        Set(value As KeyValuePair(Of String, String))
            ' Only the Value is written; the Key is not used.
            _settingInterface.VideoOutputDevice = value.Value
        End Set
    End Property
End Class
