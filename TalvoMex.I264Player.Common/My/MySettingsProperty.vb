Imports System.Diagnostics
Imports System.Runtime.CompilerServices

Namespace My
	''' <summary>
	''' HideModuleName lets callers write My.Settings without naming this module, and keeps the
	''' module out of IntelliSense member lists.
	''' </summary>
	<HideModuleName()> _
	<DebuggerNonUserCodeAttribute()> _
	<CompilerGenerated()> _
	Friend Module MySettingsProperty

		''' <summary>
		''' Backs My.Settings with the shared MySettings.Default instance.
		''' </summary>
		<Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")> _
		Friend ReadOnly Property Settings() As Global.TalvoMex.I264Player.Common.My.MySettings
			Get
				' No instance is created here; each read returns whatever MySettings.Default
				' holds.
				Return Global.TalvoMex.I264Player.Common.My.MySettings.Default
			End Get
		End Property
	End Module
End Namespace
