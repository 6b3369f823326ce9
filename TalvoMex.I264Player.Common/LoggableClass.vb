' Gives subclasses a lazily created per-instance logger named after their runtime type; it is
' excluded from serialization and rebuilt on next use.
Imports log4net
Imports TalvoMex.I264Player.Common.Diagnostics

<Serializable()>
Public MustInherit Class LoggableClass
	<NonSerialized()>
	Private _log As ILog

	Protected Sub New()
	End Sub

	Protected ReadOnly Property Log() As ILog
		Get
			If _log Is Nothing Then
				_log = LoggingUtils.GetLog(Me.GetType())
			End If
			Return _log
		End Get
	End Property
End Class
