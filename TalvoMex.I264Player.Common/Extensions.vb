' Adds a ForEach extension that runs an action on every item, in order.
Imports System.Runtime.CompilerServices

Public Module Extensions
	<Extension()>
	Public Sub ForEach(Of T)(ByVal items As IEnumerable(Of T), ByVal action As Action(Of T))
		For Each item As T In items
			action.Invoke(item)
		Next item
	End Sub
End Module
