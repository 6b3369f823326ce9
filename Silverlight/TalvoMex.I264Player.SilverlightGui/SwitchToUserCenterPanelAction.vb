' Switches to the user center page template through the base page-switch action. If PanelId is
' set, it then selects that panel in the imported user center.
Imports System.ComponentModel.Composition
Imports System.Windows
Imports TalvoMex.I264Player.Silverlight.InteropContracts

Public Class SwitchToUserCenterPanelAction
   Inherits V3SwitchPageAction

   ''' <summary>
   ''' AllowRecomposition lets the container replace this import later. Invoke runs composition only
   ''' while it is still Nothing.
   ''' </summary>
   <Import(AllowRecomposition:=True)>
   Public Property UserCenter As Lazy(Of UserCenter)

   Sub New()
      TemplateId = "PanelTemplate_UserCenter"
   End Sub

   Protected Overrides Sub Invoke(parameter As Object)
      ' The page switch comes first, then composition, then panel selection. With PanelId unset,
      ' only the page switch happens.
      MyBase.Invoke(parameter)
      If Me.UserCenter Is Nothing Then CompositionManager.SatisfyImports(Me)
      If Me.PanelId.HasValue Then Me.UserCenter.Value.SwitchToPanel(Me.PanelId.Value)
   End Sub

   ''' <summary>
   ''' A nullable enum. Its HasValue decides whether Invoke selects a panel at all.
   ''' </summary>
   Public Shared ReadOnly PanelIdProperty As DependencyProperty = DependencyProperty.Register("PanelId", GetType(UserCenterPanelId?), GetType(SwitchToUserCenterPanelAction), New PropertyMetadata(System.Windows.DependencyProperty.UnsetValue, New System.Windows.PropertyChangedCallback(AddressOf OnPanelIdChanged)))
   Private Shared Sub OnPanelIdChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
      Dim that = DirectCast(o, SwitchToUserCenterPanelAction)
      If that Is Nothing Then Return
      that.OnPanelIdChanged(CType(e.OldValue, UserCenterPanelId?), CType(e.NewValue, UserCenterPanelId?))
   End Sub
   Protected Overridable Sub OnPanelIdChanged(ByVal oldValue As UserCenterPanelId?, ByVal newValue As UserCenterPanelId?)
   End Sub
   Public Property PanelId As UserCenterPanelId?
      Get
         Return GetValue(PanelIdProperty)
      End Get
      Set(ByVal value As UserCenterPanelId?)
         Me.SetValue(PanelIdProperty, value)
      End Set
   End Property
End Class
