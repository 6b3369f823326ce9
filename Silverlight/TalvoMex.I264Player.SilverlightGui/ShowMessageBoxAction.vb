' Shows the imported message box when triggered, after copying the action's Message,
' VisibleButtons and CustomButtonContents onto it, and forwards the user's result through
' MessageBoxClosed. Imports are satisfied in the constructor. Lazy creates the message box on
' first use and then caches it, so every invocation of one action reuses one box and overwrites
' its settings. The Closed handler removes itself, so each Show yields a single MessageBoxClosed.
Imports System.ComponentModel.Composition
Imports System.Windows
Imports System.Windows.Interactivity

Public Class ShowMessageBoxAction
   Inherits TriggerAction(Of DependencyObject)

   <Import()>
   Public Property MessageBox As Lazy(Of MessageBox)

   Public Shared ReadOnly VisibleButtonsProperty As DependencyProperty = DependencyProperty.Register("VisibleButtons", GetType(MessageBoxButtons), GetType(ShowMessageBoxAction), New PropertyMetadata(MessageBoxButtons.OK, New System.Windows.PropertyChangedCallback(AddressOf OnVisibleButtonsChanged)))
   Private Shared Sub OnVisibleButtonsChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
      Dim that = DirectCast(o, ShowMessageBoxAction)
      If that Is Nothing Then Return
      that.OnVisibleButtonsChanged(CType(e.OldValue, MessageBoxButtons), CType(e.NewValue, MessageBoxButtons))
   End Sub
   Protected Overridable Sub OnVisibleButtonsChanged(ByVal oldValue As MessageBoxButtons, ByVal newValue As MessageBoxButtons)
   End Sub
   Public Property VisibleButtons() As MessageBoxButtons
      Get
         Return GetValue(VisibleButtonsProperty)
      End Get
      Set(ByVal value As MessageBoxButtons)
         SetValue(VisibleButtonsProperty, value)
      End Set
   End Property

   Public Shared ReadOnly CustomButtonContentsProperty As DependencyProperty = DependencyProperty.Register("CustomButtonContents", GetType(System.Collections.IList), GetType(ShowMessageBoxAction), New PropertyMetadata(System.Windows.DependencyProperty.UnsetValue, New System.Windows.PropertyChangedCallback(AddressOf OnCustomButtonContentsChanged)))
   Private Shared Sub OnCustomButtonContentsChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
      Dim that = DirectCast(o, ShowMessageBoxAction)
      If that Is Nothing Then Return
      that.OnCustomButtonContentsChanged(CType(e.OldValue, System.Collections.IList), CType(e.NewValue, System.Collections.IList))
   End Sub
   Protected Overridable Sub OnCustomButtonContentsChanged(oldValue As System.Collections.IList, newValue As System.Collections.IList)
   End Sub
   Public Property CustomButtonContents() As System.Collections.IList
      Get
         Return GetValue(CustomButtonContentsProperty)
      End Get
      Set(ByVal value As System.Collections.IList)
         SetValue(CustomButtonContentsProperty, value)
      End Set
   End Property

   Public Shared ReadOnly MessageProperty As DependencyProperty = DependencyProperty.Register("Message", GetType(Object), GetType(ShowMessageBoxAction), New PropertyMetadata(System.Windows.DependencyProperty.UnsetValue, New System.Windows.PropertyChangedCallback(AddressOf OnMessageChanged)))
   Private Shared Sub OnMessageChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
      Dim that = DirectCast(o, ShowMessageBoxAction)
      If that Is Nothing Then Return
      that.OnMessageChanged(e.OldValue, e.NewValue)
   End Sub
   Protected Overridable Sub OnMessageChanged(ByVal oldValue As Object, ByVal newValue As Object)
   End Sub
   Public Property Message() As Object
      Get
         Return GetValue(MessageProperty)
      End Get
      Set(ByVal value As Object)
         SetValue(MessageProperty, value)
      End Set
   End Property

   ''' <summary>
   ''' Raised once per closing of a box shown by this action, and carries the box's MessageBoxResult
   ''' as read at close time.
   ''' </summary>
   Public Event MessageBoxClosed As EventHandler(Of MessageBoxClosedEventArgs)

   Protected Overrides Sub Invoke(parameter As Object)
      Dim msgbox = Me.MessageBox.Value
      msgbox.Message = Me.Message
      msgbox.VisibleButtons = Me.VisibleButtons
      msgbox.CustomButtonContents = Me.CustomButtonContents
      ' The lambda receives the handler it builds as self, so it can unsubscribe on the first
      ' Closed. Without this, each Invoke on the reused box would add another handler and raise
      ' MessageBoxClosed several times.
      AddHandler msgbox.Closed, FixedPoint.Create(Of EventHandler)(
         Function(self As EventHandler)
            Return Sub()
                      RemoveHandler msgbox.Closed, self
                      RaiseEvent MessageBoxClosed(Me, New MessageBoxClosedEventArgs(msgbox.MessageBoxResult))
                   End Sub
         End Function)
      ' The handler is attached before Show, so even a box that closes at once still reports its
      ' result.
      msgbox.Show()
   End Sub

   ''' <summary>
   ''' Runs composition immediately, so MessageBox is set before any trigger can call Invoke.
   ''' </summary>
   Public Sub New()
      CompositionManager.SatisfyImports(Me)
   End Sub

End Class
