' Stand-in data classes of the content server's contracts (see IClientServices.vb).

''' <summary>What the server answers for a movie id.</summary>
<Serializable()>
Public Class ClientInitializationData
    ''' <summary>The name shown in the play list.</summary>
    Public Property DisplayName As String
    ''' <summary>Assembly-qualified name of the IMediaDataReceiver that receives the movie.</summary>
    Public Property ReceiverTypeName As String
    ''' <summary>What the receiver is initialized with.</summary>
    Public Property ReceiverInitData As Object
    ''' <summary>The oldest player version the server still serves.</summary>
    Public Property RequiredMinimumVersion As Version
    ''' <summary>The newest player version.</summary>
    Public Property LatestVersion As Version
End Class

''' <summary>Initialization data with trial mode parameters.</summary>
<Serializable()>
Public Class ClientInitializationData2
    Inherits ClientInitializationData
    Public Property TrialModeParameters As TrialModeParameters
End Class

''' <summary>How much of a movie may be played in trial mode.</summary>
<Serializable()>
Public Class TrialModeParameters
    Public Property IsEnabled As Boolean
    ''' <summary>Minutes of playing time allowed.</summary>
    Public Property MinutesLimit As Double
End Class

''' <summary>Where an update package is received from.</summary>
<Serializable()>
Public Class UpdateData
    ''' <summary>The version the package updates to.</summary>
    Public Property Version As Version
    ''' <summary>Assembly-qualified name of the IMediaDataReceiver that receives the package.</summary>
    Public Property ReceiverTypeName As String
    ''' <summary>What the receiver is initialized with.</summary>
    Public Property InitData As Object
End Class
