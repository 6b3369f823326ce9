' Stand-in for the content server's contracts (TalvoMex.I264Server.ClientInterfaces): the product's
' server and its contract assembly can't be had, so this holds only the members the player calls.
' The server serves IClientServices over .NET Remoting; the data classes travel by value.

''' <summary>The content server's services for the player.</summary>
Public Interface IClientServices

    ''' <summary>What the player needs to play the movie <paramref name="id"/>; Nothing for an unknown id.</summary>
    ''' <param name="parameters">The URL's query values (those not starting with "__").</param>
    ''' <param name="clientVersion">The player's version.</param>
    Function GetInitializationData(ByVal id As String, ByVal parameters As Dictionary(Of String, String), ByVal clientVersion As Version) As ClientInitializationData

    ''' <summary>Where to receive the newest update package from, for a player of <paramref name="clientVersion"/>.</summary>
    Function GetUpdateData(ByVal clientVersion As Version) As UpdateData

    ''' <summary>Hands the server one error report file (its name and its bytes).</summary>
    Sub SubmitErrorReport(ByVal fileName As String, ByVal content As Byte())

End Interface
