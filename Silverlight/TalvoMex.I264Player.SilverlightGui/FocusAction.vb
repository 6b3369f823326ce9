' Moves keyboard focus to the targeted control whenever an attached trigger fires.
Imports System.Windows
Imports System.Windows.Interactivity
Imports Blacklight.Controls

Imports System.Windows.Controls

Public Class FocusAction
	Inherits TargetedTriggerAction(Of Control)

	Protected Overrides Sub Invoke(ByVal parameter As Object)
		Target.Focus()
	End Sub
End Class
