' Points the inherited Element at the nearest visual ancestor whose type name equals
' ContainerTypeName, so the base proxy can expose that container's size for binding. The lookup
' reruns whenever ContainerTypeName changes and once on Loaded, but only after Loaded has fired.
Imports System.Windows
Imports System.Windows.Media

Public Class ContainerActualSizePropertyProxy
  Inherits ActualSizePropertyProxy

#Region "DependencyProperty"

  Public Shared ReadOnly ContainerTypeNameProperty As DependencyProperty =
    DependencyProperty.Register("ContainerTypeName", GetType(String), GetType(ContainerActualSizePropertyProxy),
                                New PropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf OnContainerTypeNameChanged)))

#End Region

#Region "Property change event"

  Private Shared Sub OnContainerTypeNameChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    Dim bindableProxy As ContainerActualSizePropertyProxy = CType(o, ContainerActualSizePropertyProxy)
    If bindableProxy IsNot Nothing Then
      bindableProxy.OnContainerTypeNameChanged(CStr(e.OldValue), CStr(e.NewValue))
    End If
  End Sub

  Protected Overridable Sub OnContainerTypeNameChanged(ByVal oldValue As String, ByVal newValue As String)
    UpdateElement()
  End Sub

#End Region

#Region "Getter/setter"

  Public Property ContainerTypeName() As String
    Get
      Return CStr(GetValue(ContainerTypeNameProperty))
    End Get
    Set(ByVal value As String)
      SetValue(ContainerTypeNameProperty, value)
    End Set
  End Property

#End Region

#Region "Properties"

  ''' <summary>
  ''' Holds UpdateElement back until Loaded, because before that the visual parent chain may not be
  ''' connected yet.
  ''' </summary>
  Private _loaded As Boolean = False

#End Region

#Region "Constructors"

  Public Sub New()
  End Sub

#End Region

#Region "Private functions"

  Private Sub UpdateElement()
    If Not _loaded Then
      Return
    End If

    ' A null or empty type name clears Element instead of searching.
    If String.IsNullOrEmpty(ContainerTypeName) Then
      Element = Nothing
      Return
    End If

    Dim parent As DependencyObject = Me
    Do
      parent = VisualTreeHelper.GetParent(parent)
      If parent Is Nothing Then
        Element = Nothing
        Return
      End If
      ' Compares the short runtime type name exactly and case-sensitively. With ContainerTypeName
      ' "Grid", a Grid ancestor matches but a class derived from Grid does not, and reaching the
      ' root with no match sets Element to Nothing.
      If parent.GetType().Name.Equals(ContainerTypeName) Then
        Element = CType(parent, FrameworkElement)
        Return
      End If
    Loop
  End Sub

  Private Sub ContainerActualSizePropertyProperty_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles MyBase.Loaded
    _loaded = True
    UpdateElement()
  End Sub

#End Region

End Class
