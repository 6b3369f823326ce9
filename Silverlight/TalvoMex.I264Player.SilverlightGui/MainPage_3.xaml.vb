' Hosts the main page container and an announcement container control, and publishes both to
' CompositionManager. The constructor exports PageContainer under the contract name
' "PageContainer" as soon as the XAML is loaded, so the container is available before the page is
' shown. The announcement control and the page itself are created and composed later, in a
' callback queued on the dispatcher from Loaded. Right-button presses on the page are marked
' handled.
Imports System.Windows
Imports System.Windows.Controls
Imports System.ComponentModel.Composition

Partial Public Class MainPage_3

    Public Shared ReadOnly AnnouncementContainerControlProperty As DependencyProperty =
       DependencyProperty.Register("AnnouncementContainerControl",
       GetType(AnnouncementContainerControl), GetType(MainPage_3), New PropertyMetadata(
                                            Nothing,
                                            AddressOf OnAnnouncementContainerControlChanged))

    Private Shared Sub OnAnnouncementContainerControlChanged(ByVal o As DependencyObject,
                                              ByVal e As DependencyPropertyChangedEventArgs)
        Dim target As MainPage_3 = CType(o, MainPage_3)

        If target IsNot Nothing Then
            target.OnAnnouncementContainerControlChanged(CType(e.OldValue, AnnouncementContainerControl),
                         CType(e.NewValue, AnnouncementContainerControl))
        End If
    End Sub


    ''' <summary>
    ''' Empty by default; the shared callback above forwards here, so a derived page can override
    ''' this to react when an announcement control is assigned, such as the one created after
    ''' Loaded.
    ''' </summary>
    Protected Overridable Sub OnAnnouncementContainerControlChanged(
            ByVal oldValue As AnnouncementContainerControl,
            ByVal newValue As AnnouncementContainerControl)
    End Sub


    Public Property AnnouncementContainerControl() As AnnouncementContainerControl
        Get
            Return CType(GetValue(AnnouncementContainerControlProperty), AnnouncementContainerControl)
        End Get
        Set(ByVal value As AnnouncementContainerControl)
            SetValue(AnnouncementContainerControlProperty, value)
        End Set
    End Property


    <Export("PageContainer")>
    Public ReadOnly Property PageContainerInstance As ContentControl
        Get
            Return PageContainer
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
        ' Bindings inside SelfBinder resolve against this page's own properties, such as
        ' AnnouncementContainerControl.
        SelfBinder.DataContext = Me
        CompositionManager.ComposeExportedValue(Of ContentControl)("PageContainer", PageContainerInstance)
    End Sub


    Private Sub MainPage_3_Loaded(sender As Object, e As RoutedEventArgs) _
                    Handles Me.Loaded

        ' Queuing on the dispatcher lets the Loaded handler return before the new control is
        ' assigned and this page is composed.
        Dispatcher.BeginInvoke(Sub()
                                   AnnouncementContainerControl = _
                                       New AnnouncementContainerControl()
                                   CompositionManager.ComposeExportedValue(Me)
                               End Sub)
    End Sub

    Private Sub MainPage_3_MouseRightButtonDown(
                ByVal sender As Object,
                ByVal e As System.Windows.Input.MouseButtonEventArgs) _
                        Handles Me.MouseRightButtonDown

        ' Prevent Safari users from using the Silverlight menu.
        e.Handled = True
    End Sub


End Class
