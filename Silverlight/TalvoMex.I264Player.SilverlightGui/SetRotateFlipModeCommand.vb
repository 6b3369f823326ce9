' A command that writes the RotateFlipMode set from markup through Mode to the player view model
' when executed.
Imports System.Windows
Imports TalvoMex.I264Player.Silverlight.InteropContracts

Public Class SetRotateFlipModeCommand
   Inherits PlayerCoreViewModelCommandBase

   Public Sub New()
   End Sub

   Overrides Sub Execute(parameter As Object)
      ViewModel.RotateFlipMode = Mode
   End Sub

   ''' <summary>
   ''' Always executable, and nothing here raises CanExecuteChanged, because availability does not
   ''' depend on player state.
   ''' </summary>
   Public Overrides Function CanExecute(parameter As Object) As Boolean
      Return True
   End Function

   ''' <summary>
   ''' Defaults to RotateFlipMode.Default, so a command with no Mode set assigns that value.
   ''' </summary>
   Public Shared ReadOnly ModeProperty As DependencyProperty = DependencyProperty.Register("Mode", GetType(RotateFlipMode), GetType(SetRotateFlipModeCommand), New PropertyMetadata(RotateFlipMode.Default, AddressOf OnModeChanged))
   Private Shared Sub OnModeChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
      Dim that = DirectCast(o, SetRotateFlipModeCommand)
      If that Is Nothing Then Return
      that.OnModeChanged(CType(e.OldValue, RotateFlipMode), CType(e.NewValue, RotateFlipMode))
   End Sub
   Protected Overridable Sub OnModeChanged(ByVal oldValue As RotateFlipMode, ByVal newValue As RotateFlipMode)
   End Sub
   Public Property Mode() As RotateFlipMode
      Get
         Return GetValue(ModeProperty)
      End Get
      Set(ByVal value As RotateFlipMode)
         SetValue(ModeProperty, value)
      End Set
   End Property

End Class
