' Attached properties that let a context menu be declared as a DataTemplate. Setting MenuTemplate
' builds a ContextMenu from the template on a later dispatcher pass and installs it through
' ContextMenuService. It also stamps the menu with its owning element in MenuOwner and binds the
' owner's ContextMenuIsOpened to the menu's IsOpen. Clearing the template removes the menu and
' that binding, and a previously installed menu has its MenuOwner reset.
Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data


Public Class ContextMenuServiceExtensions


#Region "MenuTemplate"
  Public Shared ReadOnly MenuTemplateProperty As DependencyProperty = _
      DependencyProperty.RegisterAttached("MenuTemplate", GetType(DataTemplate), GetType(ContextMenuServiceExtensions), New PropertyMetadata(DependencyProperty.UnsetValue, New PropertyChangedCallback(AddressOf OnMenuTemplateChanged)))

  Private Shared Sub OnMenuTemplateChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
    OnMenuTemplateChanged(o, CType(e.OldValue, DataTemplate), CType(e.NewValue, DataTemplate))
  End Sub

  Private Shared Sub OnMenuTemplateChanged(o As DependencyObject, oldValue As DataTemplate, newValue As DataTemplate)
    ' Captured before any change so the menu from the previous template can be detached at the
    ' end, even though its replacement only appears later on the dispatcher.
    Dim menu As ContextMenu = ContextMenuService.GetContextMenu(o)

    If newValue Is Nothing Then
      ContextMenuService.SetContextMenu(o, Nothing)
      ' ClearValue drops the local value, including the IsOpen binding set below, so the property
      ' falls back to its default of False.
      o.ClearValue(ContextMenuIsOpenedProperty)
    Else
      ' The target object's context menu doesn't exist until after OnMenuTemplateChanged returns.
      ' So, we delay creating a ContextMenu.
      o.Dispatcher.BeginInvoke(Sub()
                                 ' LoadContent runs on each template change, so every assignment
                                 ' creates a fresh menu instance. A template whose root is not a
                                 ' ContextMenu throws here, on the dispatcher, not inside
                                 ' SetMenuTemplate.
                                 Dim contextMenu As ContextMenu = TryCast(newValue.LoadContent(), ContextMenu)
                                 If contextMenu Is Nothing Then
                                   Throw New InvalidOperationException("The template is invalid.")
                                 End If

                                 ContextMenuService.SetContextMenu(o, contextMenu)
                                 SetMenuOwner(contextMenu, o)
                                 ' A one-way binding with the menu as its source, so
                                 ' ContextMenuIsOpened on the owner tracks whether the menu is
                                 ' currently open.
                                 BindingOperations.SetBinding(o, ContextMenuIsOpenedProperty, New Binding("IsOpen") With {.Source = contextMenu})
                               End Sub)
    End If

    If menu IsNot Nothing Then
      ' Clearing the old owner link makes GetMenuOwner on the replaced menu return Nothing.
      SetMenuOwner(menu, Nothing)
    End If
  End Sub

  ''' <summary>
  ''' Both accessors for each attached property reject a null element before touching the dependency
  ''' property system.
  ''' </summary>
  Public Shared Function GetMenuTemplate(element As DependencyObject) As DataTemplate
    If element Is Nothing Then
      Throw New ArgumentNullException("element")
    End If
    Return CType(element.GetValue(MenuTemplateProperty), DataTemplate)
  End Function

  Public Shared Sub SetMenuTemplate(element As DependencyObject, value As DataTemplate)
    If element Is Nothing Then
      Throw New ArgumentNullException("element")
    End If
    element.SetValue(MenuTemplateProperty, value)
  End Sub
#End Region
#Region "MenuOwner"

  ''' <summary>
  ''' Stored on the ContextMenu itself and points back to the element it was created for, readable
  ''' through GetMenuOwner.
  ''' </summary>
  Public Shared ReadOnly MenuOwnerProperty As DependencyProperty = _
      DependencyProperty.RegisterAttached("MenuOwner", GetType(DependencyObject), GetType(ContextMenuServiceExtensions), New PropertyMetadata(DependencyProperty.UnsetValue, New PropertyChangedCallback(AddressOf OnMenuOwnerChanged)))

  Private Shared Sub OnMenuOwnerChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
    OnMenuOwnerChanged(o, CType(e.OldValue, DependencyObject), CType(e.NewValue, DependencyObject))
  End Sub

  Private Shared Sub OnMenuOwnerChanged(o As DependencyObject, oldValue As DependencyObject, newValue As DependencyObject)
  End Sub

  Public Shared Function GetMenuOwner(element As DependencyObject) As DependencyObject
    If element Is Nothing Then
      Throw New ArgumentNullException("element")
    End If
    Return CType(element.GetValue(MenuOwnerProperty), DependencyObject)
  End Function

  Public Shared Sub SetMenuOwner(element As DependencyObject, value As DependencyObject)
    If element Is Nothing Then
      Throw New ArgumentNullException("element")
    End If
    element.SetValue(MenuOwnerProperty, value)
  End Sub
#End Region

#Region "ContextMenuIsOpened"
  ''' <summary>
  ''' Holds False until a menu is attached, and afterwards follows the menu's IsOpen through the
  ''' binding set in OnMenuTemplateChanged.
  ''' </summary>
  Public Shared ReadOnly ContextMenuIsOpenedProperty As DependencyProperty = _
      DependencyProperty.RegisterAttached("ContextMenuIsOpened", GetType(Boolean), GetType(ContextMenuServiceExtensions), New PropertyMetadata(False, New PropertyChangedCallback(AddressOf OnContextMenuIsOpenedChanged)))

  Private Shared Sub OnContextMenuIsOpenedChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
    OnContextMenuIsOpenedChanged(o, CBool(e.OldValue), CBool(e.NewValue))
  End Sub

  Private Shared Sub OnContextMenuIsOpenedChanged(o As DependencyObject, oldValue As Boolean, newValue As Boolean)
  End Sub

  Public Shared Function GetContextMenuIsOpened(element As DependencyObject) As Boolean
    If element Is Nothing Then
      Throw New ArgumentNullException("element")
    End If
    Return CBool(element.GetValue(ContextMenuIsOpenedProperty))
  End Function

  Public Shared Sub SetContextMenuIsOpened(element As DependencyObject, value As Boolean)
    If element Is Nothing Then
      Throw New ArgumentNullException("element")
    End If
    element.SetValue(ContextMenuIsOpenedProperty, value)
  End Sub
#End Region
End Class
