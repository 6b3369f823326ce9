' Makes Button's protected OnClick callable, so code can raise a click as a user would.
Imports Microsoft.VisualBasic
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Namespace Controls
Public Class CodeClickableButton
	Inherits Button


	Public Sub DoClick()
		Me.OnClick()
	End Sub
End Class
End Namespace
