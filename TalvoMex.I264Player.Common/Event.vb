''' <summary>
''' Provides data for the PlayerStateChanged event.
''' </summary>
<Serializable()> _
Public Class PlayerStateChangedEventArgs
	Inherits EventArgs

	Public ReadOnly Property OldState() As PlayerState
		Get
			Return _oldState
		End Get
	End Property

	Public ReadOnly Property NewState() As PlayerState
		Get
			Return _newState
		End Get
	End Property

	''' <summary>
	''' Both states are stored as given, with no check that they differ, so handlers may see
	''' OldState equal to NewState.
	''' </summary>
	Public Sub New(oldState As PlayerState, newState As PlayerState)
		Me._oldState = oldState
		Me._newState = newState
	End Sub

	Private _newState As PlayerState

	Private _oldState As PlayerState
End Class

''' <summary>
''' Provides data for the PlayListUpdated event.
''' </summary>
<Serializable()> _
Public Class PlayListUpdatedEventArgs
	Inherits EventArgs

	''' <summary>
	''' The index is not range-checked here, so handlers must check it against the current
	''' playlist.
	''' </summary>
	Public Sub New(preferredItemIndex As Integer, autoPlay As Boolean)
		Me._preferredItemIndex = preferredItemIndex
		Me._autoPlay = autoPlay
	End Sub

	''' <summary>
	''' The preferred playlist item index.
	''' </summary>
	Public ReadOnly Property PreferredItemIndex() As Integer
		Get
			Return _preferredItemIndex
		End Get
	End Property

	''' <summary>
	''' Indicated if there should be some beginning-of-play checking.
	''' </summary>
	Public ReadOnly Property AutoPlay() As Boolean
		Get
			Return _autoPlay
		End Get
	End Property

	Private _preferredItemIndex As Integer

	Private _autoPlay As Boolean
End Class
