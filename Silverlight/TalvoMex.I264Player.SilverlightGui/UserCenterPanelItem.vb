' Describes one panel entry as a DependencyObject with three bindable properties: an Id of type
' UserCenterPanelId, a DisplayName string and a DataTemplate. Each property is a registered
' dependency property. Its shared change callback casts the sender and passes the old and new
' values to an overridable instance hook, which is empty here, so subclasses can react to changes
' without registering their own callbacks. The CLR properties at the end only wrap GetValue and
' SetValue, so values set by bindings and values set in code go through the same store and raise
' the same callbacks.
Imports System.Windows
Imports TalvoMex.I264Player.SilverlightGui.Controls

Public Class UserCenterPanelItem
    Inherits DependencyObject

#Region "Private Backing Store/Property Changed Callbacks"

#Region "Id Property Backing Definitions/Property Changed Callbacks"

    ''' <summary>
    ''' Registered with UnsetValue as the default and OnIdChanged as the callback. The property
    ''' system calls it only when the value actually changes.
    ''' </summary>
    Public Shared ReadOnly IdProperty As DependencyProperty = DependencyProperty.Register("Id", GetType(UserCenterPanelId), GetType(UserCenterPanelItem), New PropertyMetadata(DependencyProperty.UnsetValue, AddressOf OnIdChanged))
    Private Shared Sub OnIdChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim userCenterPanelItem As UserCenterPanelItem
        userCenterPanelItem = DirectCast(o, UserCenterPanelItem)
        If userCenterPanelItem IsNot Nothing Then userCenterPanelItem.OnIdChanged(CType(e.OldValue, UserCenterPanelId), CType(e.NewValue, UserCenterPanelId))
    End Sub
    ''' <summary>
    ''' Empty hook; override it to respond to Id changes.
    ''' </summary>
    Protected Overridable Sub OnIdChanged(ByVal oldValue As UserCenterPanelId, ByVal newValue As UserCenterPanelId)
    End Sub

#End Region

#Region "DisplayName Property Backing Definitions/Property Changed Callbacks"

    ''' <summary>
    ''' Same pattern as Id, for the DisplayName string.
    ''' </summary>
    Public Shared ReadOnly DisplayNameProperty As DependencyProperty = DependencyProperty.Register("DisplayName", GetType(String), GetType(UserCenterPanelItem), New PropertyMetadata(DependencyProperty.UnsetValue, AddressOf OnDisplayNameChanged))
    Private Shared Sub OnDisplayNameChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim userCenterPanelItem As UserCenterPanelItem
        userCenterPanelItem = DirectCast(o, UserCenterPanelItem)
        If userCenterPanelItem IsNot Nothing Then userCenterPanelItem.OnDisplayNameChanged(CStr(e.OldValue), CStr(e.NewValue))
    End Sub
    Protected Overridable Sub OnDisplayNameChanged(ByVal oldValue As String, ByVal newValue As String)
    End Sub

#End Region

#Region "Template Property Backing Definitions/Property Changed Callbacks"

    ''' <summary>
    ''' Same pattern as Id, holding a DataTemplate.
    ''' </summary>
    Public Shared ReadOnly TemplateProperty As DependencyProperty = DependencyProperty.Register("Template", GetType(DataTemplate), GetType(UserCenterPanelItem), New PropertyMetadata(DependencyProperty.UnsetValue, AddressOf OnTemplateChanged))
    Private Shared Sub OnTemplateChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim userCenterPanelItem As UserCenterPanelItem
        userCenterPanelItem = DirectCast(o, UserCenterPanelItem)
        If userCenterPanelItem IsNot Nothing Then userCenterPanelItem.OnTemplateChanged(DirectCast(e.OldValue, DataTemplate), DirectCast(e.NewValue, DataTemplate))
    End Sub
    ''' <summary>
    ''' Empty hook; override it to respond when the template is replaced.
    ''' </summary>
    Protected Overridable Sub OnTemplateChanged(ByVal oldValue As DataTemplate, ByVal newValue As DataTemplate)
    End Sub

#End Region

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' These wrappers add no logic, so any validation or reaction belongs in the On...Changed
    ''' overrides.
    ''' </summary>
    Public Property Template() As DataTemplate
        Get
            Return DirectCast(GetValue(TemplateProperty), DataTemplate)
        End Get
        Set(ByVal value As DataTemplate)
            SetValue(TemplateProperty, value)
        End Set
    End Property

    Public Property DisplayName() As String
        Get
            Return CStr(GetValue(DisplayNameProperty))
        End Get
        Set(ByVal value As String)
            SetValue(DisplayNameProperty, value)
        End Set
    End Property

    Public Property Id() As UserCenterPanelId
        Get
            Return CType(GetValue(IdProperty), UserCenterPanelId)
        End Get
        Set(ByVal value As UserCenterPanelId)
            SetValue(IdProperty, value)
        End Set
    End Property

#End Region

End Class
