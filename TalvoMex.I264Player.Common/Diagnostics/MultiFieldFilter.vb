' Provides a log4net filter that tests an event's level range, logger name and rendered message
' together. Properties are set from configuration, then ActivateOptions compiles the two patterns.
' Decide uses only the compiled regexes, so changes to LoggerMatch or MessageMatch take effect
' only after ActivateOptions runs again. MatchAll picks whether logger and message must both
' match, or either is enough.
Imports System
Imports System.Text.RegularExpressions
Imports log4net.Core
Imports log4net.Filter

Namespace Diagnostics
	''' <summary>
	''' Filter with support to test more than one field in the logged event.
	''' </summary>
	Public Class MultiFieldFilter
		Inherits FilterSkeleton

		''' <summary>
		''' LevelMin is inclusive and LevelMax exclusive; Nothing leaves that side open.
		''' </summary>
		Private _levelMin As Level
		Private _levelMax As Level
		Private _loggerMatch As String
		Private _messageMatch As String
		''' <summary>
		''' Defaults: both patterns must match, and a match denies the event.
		''' </summary>
		Private _matchAll As Boolean = True
		Private _acceptOnMatch As Boolean = False
		Private _messageRegex As Regex
		Private _loggerRegex As Regex

		''' <summary>
		''' Activates the options on this filter.
		''' </summary>
		Public Overrides Sub ActivateOptions()
			MyBase.ActivateOptions()

			If (String.IsNullOrEmpty(_loggerMatch)) Then
				_loggerRegex = Nothing
			Else
				' An empty pattern means the field is not tested.
				_loggerRegex = New Regex(_loggerMatch, (RegexOptions.Compiled Or RegexOptions.Singleline))
			End If

			If (String.IsNullOrEmpty(_messageMatch)) Then
				_messageRegex = Nothing
			Else
				_messageRegex = New Regex(_messageMatch, RegexOptions.Compiled)
			End If
		End Sub

		''' <summary>
		''' Events outside the level range, or without a match, return Neutral so the next filter
		''' decides.
		''' </summary>
		Public Overrides Function Decide(ByVal loggingEvent As LoggingEvent) As FilterDecision
			If (loggingEvent Is Nothing) Then
				Throw New ArgumentNullException("loggingEvent")
			End If

			' Check the level
			If (_levelMin IsNot Nothing AndAlso loggingEvent.Level < _levelMin) Then
				' level too low
			ElseIf (_levelMax IsNot Nothing AndAlso loggingEvent.Level >= _levelMax) Then
				' level too high
			Else
				' With MatchAll, a logger mismatch ends with Neutral. Without it, a logger match
				' decides at once and a mismatch falls through to the message test. For example,
				' with MatchAll off and LoggerMatch "^Trace-", "Trace-Net" is decided immediately
				' while "Player" still gets its message tested.
				If (_loggerRegex IsNot Nothing AndAlso Not _loggerRegex.IsMatch(loggingEvent.LoggerName)) Then
					If (_matchAll) Then
						Return FilterDecision.Neutral
					End If
				Else
					If (Not _matchAll) Then
						If (Not _acceptOnMatch) Then
							Return FilterDecision.Deny
						Else
							Return FilterDecision.Accept
						End If
					End If
				End If

				' A Nothing rendered message always yields Neutral.
				Dim message As String = loggingEvent.RenderedMessage
				If (message IsNot Nothing) Then
					If (_messageRegex IsNot Nothing AndAlso Not _messageRegex.IsMatch(message)) Then
						Return FilterDecision.Neutral
					End If

					' AcceptOnMatch turns a match into Accept; otherwise it is Deny.
					If (Not _acceptOnMatch) Then
						Return FilterDecision.Deny
					Else
						Return FilterDecision.Accept
					End If
				End If
			End If
			Return FilterDecision.Neutral
		End Function

		Public Property AcceptOnMatch() As Boolean
			Get
				Return _acceptOnMatch
			End Get
			Set(ByVal value As Boolean)
				_acceptOnMatch = value
			End Set
		End Property

		Public Property LevelMax() As Level
			Get
				Return _levelMax
			End Get
			Set(ByVal value As Level)
				_levelMax = value
			End Set
		End Property

		Public Property LevelMin() As Level
			Get
				Return _levelMin
			End Get
			Set(ByVal value As Level)
				_levelMin = value
			End Set
		End Property

		Public Property LoggerMatch() As String
			Get
				Return _loggerMatch
			End Get
			Set(ByVal value As String)
				_loggerMatch = value
			End Set
		End Property

		Public Property MatchAll() As Boolean
			Get
				Return _matchAll
			End Get
			Set(ByVal value As Boolean)
				_matchAll = value
			End Set
		End Property

		Public Property MessageMatch() As String
			Get
				Return _messageMatch
			End Get
			Set(ByVal value As String)
				_messageMatch = value
			End Set
		End Property
	End Class
End Namespace
