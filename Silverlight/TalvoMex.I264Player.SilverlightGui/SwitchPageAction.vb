' Replaces the main page's content with a cached instance of the page type named by PageClassName
' when triggered.
Imports System.Windows
Imports System.Windows.Interactivity

Public Class SwitchPageAction
   Inherits TriggerAction(Of DependencyObject)

   Public Shared ReadOnly PageClassNameProperty As DependencyProperty = DependencyProperty.Register("PageClassName", GetType(String), GetType(SwitchPageAction), New PropertyMetadata(Nothing, New System.Windows.PropertyChangedCallback(AddressOf OnPageClassNameChanged)))
   Private Shared Sub OnPageClassNameChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
      Dim that = DirectCast(o, SwitchPageAction)
      If that Is Nothing Then Return
      that.OnPageClassNameChanged(CType(e.OldValue, String), CType(e.NewValue, String))
   End Sub
   Protected Overridable Sub OnPageClassNameChanged(ByVal oldValue As String, ByVal newValue As String)
   End Sub
   Public Property PageClassName() As String
      Get
         Return GetValue(PageClassNameProperty)
      End Get
      Set(ByVal value As String)
         SetValue(PageClassNameProperty, value)
      End Set
   End Property

   Protected Overrides Sub Invoke(parameter As Object)
      ' throwOnError is True and ignoreCase is False, so an unresolvable or wrongly cased name
      ' throws here, outside the Try block.
      Dim pageType = Type.GetType(Me.PageClassName, True, False)
      Try
         ' The cast fails unless the root visual is a MainPage_2. Any failure from the cast, the
         ' cache or SwitchPage is caught below.
         CType(Application.Current.RootVisual, MainPage_2).SwitchPage(PageCache.GetOrCreate(pageType))
      Catch ex As Exception
         ' Asserts in debug builds with the full exception text, then rethrows unchanged, so
         ' callers still see the failure.
         Debug.Assert(False, ex.ToString)
         Throw
      End Try
   End Sub

End Class
