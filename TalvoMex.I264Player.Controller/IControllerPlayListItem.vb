' Declares the playlist item the controller works with. It extends IPlayListItem with trial-mode
' settings, the source Url, the receiver type with its init data, a media host factory, a start
' position and a download file name, plus methods to replace the Url or the receiver.
Imports TalvoMex.I264Player.Common.Interfaces
Imports TalvoMex.I264Player.Common.Interfaces.Components
Imports TalvoMex.I264Server.ClientInterfaces

Public Interface IControllerPlayListItem
   Inherits IPlayListItem
   ReadOnly Property IsTrialMode() As Boolean
   ReadOnly Property TrialModeParameters() As TrialModeParameters
   ReadOnly Property Url() As String
   ReadOnly Property ReceiverType() As Type
   ReadOnly Property InitData() As Object
   ReadOnly Property MediaHostFactory() As IFactory(Of IMediaHost)
   ReadOnly Property StartPosition() As Double
   ''' <summary>
   ''' The file name offered when the item is downloaded.
   ''' </summary>
   ReadOnly Property ProposedFileName() As String
   Sub ChangeUrl(ByVal url As String)
   ''' <summary>
   ''' The receiver type and its init data are replaced together as one pair.
   ''' </summary>
   Sub ChangeReceiver(ByVal receiverType As Type, ByVal initData As Object)
End Interface
