' Scrolls the selected item of the nearest ancestor ListBox into view. The walk up the visual tree
' starts from the control whose visual state changed, or from the associated object for any other
' trigger.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Interactivity
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media

Public Class ScrollSelectedItemInParentListBoxIntoViewAction
   Inherits TargetedTriggerAction(Of UIElement)

   Protected Overrides Sub Invoke(ByVal o As Object)
      Dim cur As DependencyObject
      Dim vscea = TryCast(o, VisualStateChangedEventArgs)
      If vscea IsNot Nothing Then
         cur = vscea.Control
      Else
         cur = Me.AssociatedObject
      End If
      ' Starts with the parent, so the start element itself is never tested. An ancestor ListBox
      ' with no selection ends the search without scrolling.
      Do
         cur = VisualTreeHelper.GetParent(cur)
         If TypeOf cur Is ListBox Then
            Dim lb = CType(cur, ListBox)
            If lb.SelectedItem Is Nothing Then Return
            lb.ScrollIntoView(lb.SelectedItem)
            Return
         End If
      Loop While cur IsNot Nothing
      Debug.Assert(False, "Can't find ListBox.")
   End Sub

End Class
