' Shows a page inside a page container. It resolves a template ID, optionally maps it, finds a
' DataTemplate with that key by walking up the visual tree from the container, and sets the
' container's content to a page built from that template. Built pages, the current page ID and the
' PageSwitched event are shared, so all instances of the action reuse the same page objects and
' notify the same listeners, such as V3SwitchPageTrigger. Errors are logged and then rethrown or
' swallowed according to SkipErrors.
Imports System.Collections.Generic
Imports System.ComponentModel.Composition
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Interactivity
Imports System.Windows.Media

''' <summary>
''' Switch the displaying page in the scalable container (converted for V3).
''' </summary>
''' <remarks>
''' Usage: set "TemplateId" property to the key of a DataTemplate defined in a Resources,
'''        the page container can present the content defined in that template.
'''        A resource key can be attached to a control by property <seealso cref="TemplateResourceIdProperty"/>,
'''        the page will be determined by the resource key of the associated object.
'''        If you have more than one page for the same purpose (such as standard mode and
'''        compact mode), you can map the generic template IDs to the actual ones
'''        in the <seealso cref="TemplateIdMappings" /> property.
''' </remarks>
Public Class V3SwitchPageAction : Inherits TriggerAction(Of DependencyObject)

    ''' <summary>
    ''' Shared event raised after each successful switch, whichever action instance made it.
    ''' </summary>
    Public Shared Event PageSwitched As EventHandler

    ''' <summary>
    ''' ID of the last page shown, after mapping. It stays Nothing until the first successful
    ''' switch.
    ''' </summary>
    Private Shared _currentPage As String

#Region "Page & Page Id"


    ' CurrentPage

    Public Shared Property CurrentPage() As String
        Get
            Return _currentPage
        End Get
        Private Set(ByVal value As String)
            _currentPage = value
        End Set
    End Property

    ' TemplateResourceId

    Public Shared ReadOnly TemplateResourceIdProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("TemplateResourceId", GetType(String), GetType(V3SwitchPageAction), _
            New PropertyMetadata(DependencyProperty.UnsetValue, AddressOf OnTemplateResourceIdChanged))

    Private Shared Sub OnTemplateResourceIdChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub

    ''' <summary>
    ''' Invoke reads this from the associated object, or from the routed event source, when
    ''' TemplateId is empty. A null element throws instead of returning Nothing.
    ''' </summary>
    Public Shared Function GetTemplateResourceId(ByVal element As DependencyObject) As String
        If (element Is Nothing) Then
            Throw New ArgumentNullException("element")
        End If

        Return CStr(element.GetValue(TemplateResourceIdProperty))
    End Function

    Public Shared Sub SetTemplateResourceId(ByVal element As DependencyObject, ByVal value As String)
        If (element Is Nothing) Then
            Throw New ArgumentNullException("element")
        End If
        element.SetValue(TemplateResourceIdProperty, value)
    End Sub

    ' SkipErrors

    Public Shared ReadOnly SkipErrorsProperty As DependencyProperty =
        DependencyProperty.Register("SkipErrors", GetType(Boolean), GetType(V3SwitchPageAction), _
            New PropertyMetadata(False, AddressOf OnSkipErrorsChanged))

    ''' <summary>
    ''' Like the other changed callbacks here, it passes old and new values to an overridable hook
    ''' that is empty in this class.
    ''' </summary>
    Private Shared Sub OnSkipErrorsChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim a = DirectCast(o, V3SwitchPageAction)
        If (a IsNot Nothing) Then
            a.OnSkipErrorsChanged(CBool(e.OldValue), CBool(e.NewValue))
        End If
    End Sub

    Protected Overridable Sub OnSkipErrorsChanged(ByVal oldValue As Boolean, ByVal newValue As Boolean)
    End Sub

    ''' <summary>
    ''' When true, an exception in Invoke is logged and swallowed. When false, it is logged and
    ''' rethrown to the caller of Invoke.
    ''' </summary>
    Public Property SkipErrors() As Boolean
        Get
            Return CBool(GetValue(SkipErrorsProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(SkipErrorsProperty, value)
        End Set
    End Property

    ' SendBroadcastNotification

    Public Shared ReadOnly SendBroadcastNotificationProperty As DependencyProperty =
        DependencyProperty.Register("SendBroadcastNotification", GetType(Boolean), GetType(V3SwitchPageAction), _
            New PropertyMetadata(False, AddressOf OnSendBroadcastNotificationChanged))

    Private Shared Sub OnSendBroadcastNotificationChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim a = DirectCast(o, V3SwitchPageAction)
        If (a IsNot Nothing) Then
            a.OnSendBroadcastNotificationChanged(CBool(e.OldValue), CBool(e.NewValue))
        End If
    End Sub

    Protected Overridable Sub OnSendBroadcastNotificationChanged(ByVal oldValue As Boolean, ByVal newValue As Boolean)
    End Sub

    ''' <summary>
    ''' When true, a notification named "V3SwitchPageAction_" plus the resolved ID is sent before
    ''' the template lookup, so it goes out even if that lookup then fails.
    ''' </summary>
    Public Property SendBroadcastNotification() As Boolean
        Get
            Return CBool(GetValue(SendBroadcastNotificationProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(SendBroadcastNotificationProperty, value)
        End Set
    End Property

    ' TemplateId

    Private Shared ReadOnly _pageCache As New Dictionary(Of DataTemplate, Object)()

    Public Shared ReadOnly TemplateIdProperty As DependencyProperty =
        DependencyProperty.Register("TemplateId", GetType(String), GetType(V3SwitchPageAction), _
            New PropertyMetadata(DependencyProperty.UnsetValue, AddressOf OnTemplateIdChanged))

    Private Shared Sub OnTemplateIdChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim a = DirectCast(o, V3SwitchPageAction)
        If (a IsNot Nothing) Then
            a.OnTemplateIdChanged(CType(e.OldValue, String), CType(e.NewValue, String))
        End If
    End Sub

    Protected Overridable Sub OnTemplateIdChanged(ByVal oldValue As String, ByVal newValue As String)
    End Sub

    ''' <summary>
    ''' Fixed page key. When it is empty, Invoke falls back to the attached TemplateResourceId.
    ''' </summary>
    Public Property TemplateId() As String
        Get
            Return CType(GetValue(TemplateIdProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(TemplateIdProperty, value)
        End Set
    End Property

    ' TemplateIdMappings

    Public Shared ReadOnly TemplateIdMappingsProperty As DependencyProperty =
        DependencyProperty.Register("TemplateIdMappings", GetType(IDictionary), GetType(V3SwitchPageAction), _
            New PropertyMetadata(Nothing, AddressOf OnTemplateIdMappingsChanged))

    Private Shared Sub OnTemplateIdMappingsChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim a = DirectCast(o, V3SwitchPageAction)
        If (a IsNot Nothing) Then
            a.OnTemplateIdMappingsChanged(CType(e.OldValue, IDictionary), CType(e.NewValue, IDictionary))
        End If
    End Sub

    Protected Overridable Sub OnTemplateIdMappingsChanged(ByVal oldValue As IDictionary, ByVal newValue As IDictionary)
    End Sub

    ''' <summary>
    ''' When set, every resolved ID is looked up here. If the entry is not a non-empty string,
    ''' Invoke returns quietly without switching pages.
    ''' </summary>
    Public Property TemplateIdMappings() As IDictionary
        Get
            Return CType(GetValue(TemplateIdMappingsProperty), IDictionary)
        End Get
        Set(ByVal value As IDictionary)
            SetValue(TemplateIdMappingsProperty, value)
        End Set
    End Property

    ' GetTemplateIdFromRoutedEventSource

    Public Shared ReadOnly GetTemplateIdFromRoutedEventSourceProperty As DependencyProperty =
        DependencyProperty.Register("GetTemplateIdFromRoutedEventSource", GetType(Boolean), GetType(V3SwitchPageAction), _
            New PropertyMetadata(False, AddressOf OnGetTemplateIdFromRoutedEventSourceChanged))

    Private Shared Sub OnGetTemplateIdFromRoutedEventSourceChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim a = DirectCast(o, V3SwitchPageAction)
        If (a IsNot Nothing) Then
            a.OnGetTemplateIdFromRoutedEventSourceChanged(CBool(e.OldValue), CBool(e.NewValue))
        End If
    End Sub

    Protected Overridable Sub OnGetTemplateIdFromRoutedEventSourceChanged(ByVal oldValue As Boolean, ByVal newValue As Boolean)
    End Sub

    ''' <summary>
    ''' When true, the resource ID comes from the OriginalSource of the routed event passed as the
    ''' trigger parameter, instead of from the associated object.
    ''' </summary>
    Public Property GetTemplateIdFromRoutedEventSource() As Boolean
        Get
            Return CBool(GetValue(GetTemplateIdFromRoutedEventSourceProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(GetTemplateIdFromRoutedEventSourceProperty, value)
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Imported under the contract name "PageContainer". Invoke tries to fill it again whenever it
    ''' is still Nothing.
    ''' </summary>
    <Import("PageContainer")> _
    Public Property PageContainer As ContentControl

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The steps run in order: fill imports, resolve the ID, map it, broadcast, find the template,
    ''' get or build the page, show it, and raise PageSwitched.
    ''' </summary>
    Protected Overrides Sub Invoke(ByVal parameter As Object)
        Try
            ' Not found, try update imports.
            If (PageContainer Is Nothing) Then
                ' If the container is still Nothing after this, FindResource returns Nothing and
                ' the "Can't find specified template" exception follows.
                CompositionManager.SatisfyImports(Me)
            End If

            ' Find out the page ID
            Dim templateId As String = Me.TemplateId
            ' TemplateId wins when set. Otherwise the attached TemplateResourceId of the chosen
            ' source object is used, and an empty value there throws.
            If (String.IsNullOrEmpty(templateId)) Then
                Dim sourceObj As DependencyObject
                If Not (GetTemplateIdFromRoutedEventSource) Then
                    sourceObj = Me.AssociatedObject
                Else
                    ' The trigger must pass RoutedEventArgs. An OriginalSource that is not a
                    ' DependencyObject fails at the next check.
                    Dim args As RoutedEventArgs = TryCast(parameter, RoutedEventArgs)
                    If (args Is Nothing) Then
                        Throw New ArgumentException("Invalid OriginalSource.", "parameter")
                    End If
                    sourceObj = TryCast(args.OriginalSource, DependencyObject)
                End If

                If (sourceObj Is Nothing) Then
                    Throw New InvalidOperationException("Can't find source to get template ID.")
                End If

                templateId = GetTemplateResourceId(sourceObj)
                If (String.IsNullOrEmpty(templateId)) Then
                    Throw New InvalidOperationException("Null template ID.")
                End If
            End If
            If (Me.TemplateIdMappings IsNot Nothing) Then
                ' Example: with a mapping from "Settings" to "SettingsCompact", the ID "Settings"
                ' shows the template keyed "SettingsCompact", and CurrentPage becomes
                ' "SettingsCompact".
                templateId = TryCast(Me.TemplateIdMappings(templateId), String)
                If (String.IsNullOrEmpty(templateId)) Then
                    Return
                End If
            End If

            If (SendBroadcastNotification) Then
                BroadcastNotification.SendNotification("V3SwitchPageAction_" & templateId)
            End If

            ' find out the root parent
            Dim parent = Me.AssociatedObject
            ' Climbs from the associated object through nested attached objects to the first
            ' object that is not one.
            While TypeOf parent Is IAttachedObject
                parent = DirectCast(parent, IAttachedObject).AssociatedObject
            End While

            Dim pc As ContentControl = PageContainer

            ' find out the DataTemplate
            Dim template As DataTemplate = TryCast(FindResource(pc, templateId), DataTemplate)
            ' The search starts at the container, not the associated object. The template must
            ' therefore sit in the resources of the container or one of its visual ancestors.
            If (template Is Nothing) Then
                Throw New InvalidOperationException("Can't find specified template: " & templateId)
            End If

            ' find out the page instance

            Dim page As Object = Nothing
            ' The cache is keyed by DataTemplate instance and shared by all actions. Each template
            ' is loaded once, and later switches show the same page object again with its state
            ' kept.
            If Not _pageCache.TryGetValue(template, page) Then
                page = template.LoadContent()
                _pageCache.Add(template, page)
            End If

            ' set page content and raise finished event

            ' updaing page content
            pc.ContentTemplate = Nothing ' Required for changing template on same control
            pc.Content = page
            ' Stores the mapped ID, not the ID the action was configured with.
            CurrentPage = templateId

            ' Raised only after the new content is in place, so listeners see the new page.
            RaiseEvent PageSwitched(Me, EventArgs.Empty)

        Catch ex As Exception
            ' The full exception is written to debug output whether or not SkipErrors is set.
            Debug.WriteLine("V3SwitchPageAction: {0}", ex.ToString())
            If Me.SkipErrors Then
                Return
            Else
                ' A bare Throw keeps the original stack trace.
                Throw
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Checks each FrameworkElement's Resources for the key, then recurses to its visual parent,
    ''' and returns Nothing once the root is passed. Example: for a container inside a Grid inside a
    ''' UserControl whose Resources hold the key, the container and the Grid miss and the
    ''' UserControl hits.
    ''' </summary>
    Private Shared Function FindResource(ByVal obj As DependencyObject, ByVal resourceKey As String) As Object
        If (obj Is Nothing) Then
            Return Nothing
        End If
        Dim fe As FrameworkElement = TryCast(obj, FrameworkElement)
        If (fe IsNot Nothing) Then
            If fe.Resources.Contains(resourceKey) Then
                Return fe.Resources(resourceKey)
            End If
        End If
        Return FindResource(VisualTreeHelper.GetParent(obj), resourceKey)
    End Function


End Class
